' Re-sorts stored mail under a brief mailbox lock and tallies each outcome in a SortReport.
' Promote lifts Unknown messages into the Inbox when the sender is the account's own or is vouched
' for, checking that again against the message file's header verdict. Rejudge walks the Unknown,
' Newsletters and Inbox baskets and sends each message through Decide. Decide runs the header
' filter and a content scan and picks the destination basket. A lock that is refused, or any
' exception, marks the report Busy.
Imports System.IO

''' <summary>Moves mail between the Unknown, Newsletters, Inbox and Spam
''' baskets once a sender turns out to be wanted or the filters judge a
''' message again. The figures come back as a SortReport.</summary>
Public NotInheritable Class MailSort
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Files longer than this many bytes skip the content scan in Decide and are judged on headers
    ''' alone.
    ''' </summary>
    Private Const TooBigToRead As Long = 3145728L

    Public Shared Function Promote(Box As Mailbox, Judged As MailJudgment, Optional Only As String = "") As SortReport
        Dim R As New SortReport

        ' Missing inputs return an empty report with Busy left false, so callers cannot tell this
        ' apart from a pass that found nothing.
        If Box Is Nothing OrElse Judged Is Nothing Then Return R

        Try
            Using L As MailLock = Box.Locked(Mailbox.Brief)
                If Not L.Granted Then
                    R.Busy = True
                    Return R
                End If

                Dim Mine As String = If(Judged.Account Is Nothing, "", Judged.Account.Host)

                ' Only the Unknown basket is searched, so messages already filed elsewhere are
                ' never promoted.
                For Each M In Box.Index.Rows(MailBasket.Unknown, "")
                    If M.FromAddress = "" Then Continue For
                    If Only <> "" AndAlso Not String.Equals(M.FromAddress, Only, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If (M.Flags And MailMark.Cleared) <> 0 Then Continue For

                    Dim FromMe As Boolean = (Judged.Account IsNot Nothing AndAlso Judged.Account.Mine(M.FromAddress))
                    ' This check uses an empty verdict and does not open the file, so unknown
                    ' senders are dropped cheaply before any disk read.
                    If Not FromMe AndAlso Judged.Vouched(M.FromAddress, "") = "" Then Continue For
                    If Not M.Present OrElse M.Path = "" Then Continue For

                    Dim Full As String = System.IO.Path.Combine(Box.Root, M.Path)

                    ' The sender is vouched for a second time, now against the verdict read from
                    ' the file's headers, so a vouched address whose headers fail is held back.
                    Dim ByHeaders As String = Judged.Vouched(M.FromAddress, MailStore.VerdictOf(Full, Mine))

                    If ByHeaders = "" Then
                        ' Only foreign senders count as Doubtful, because the account's own mail
                        ' failing here is not treated as suspect.
                        If Not FromMe Then R.Doubtful += 1
                        Continue For
                    End If

                    If Box.Move(M.Print, MailBasket.Inbox) Then
                        R.Moved += 1
                    Else
                        R.Stuck += 1
                    End If
                Next
            End Using
        Catch ex As Exception
            ' A pass cut short is not finished either.
            R.Busy = True
        End Try

        Return R
    End Function

    Public Shared Function Rejudge(Box As Mailbox, Judged As MailJudgment, Optional Prints As ICollection(Of String) = Nothing) As SortReport
        Dim R As New SortReport
        If Box Is Nothing OrElse Judged Is Nothing Then Return R

        Try
            Using L As MailLock = Box.Locked(Mailbox.Brief)
                If Not L.Granted Then
                    R.Busy = True
                    Return R
                End If

                Dim A As MailAccount = Judged.Account
                Dim Mine As String = If(A Is Nothing, "", A.Host)
                ' Bitcoin counting in the content scan stays on unless an account exists and has
                ' it switched off.
                Dim Counting As Boolean = (A Is Nothing OrElse A.SpamBitcoin)
                ' A Nothing Feeds value keeps the scan from consulting scam feeds when the account
                ' disables them.
                Dim Feeds As ScamFeeds = If(A IsNot Nothing AndAlso Not A.SpamFeeds, Nothing, Judged.Feeds)

                For Each Current In {MailBasket.Unknown, MailBasket.Newsletters, MailBasket.Inbox}
                    ' The rows are copied to a list first because Box.Move changes the index while
                    ' the loop is running.
                    For Each M In Box.Index.Rows(Current, "").ToList()
                        If M.FromAddress = "" Then Continue For
                        ' A Nothing Prints rejudges every message, while an empty collection
                        ' matches none.
                        If Prints IsNot Nothing AndAlso Not Prints.Contains(M.Print) Then Continue For
                        If Not M.Present OrElse M.Path = "" Then Continue For
                        If (M.Flags And MailMark.Cleared) <> 0 Then Continue For

                        Dim Full As String = System.IO.Path.Combine(Box.Root, M.Path)
                        Dim Heads As MailSummary = MailStore.HeadsOf(Full, Mine)
                        If Heads Is Nothing Then Continue For

                        Dim Dest As MailBasket = Decide(Judged, Heads, Current, Full, Counting, Feeds, R)
                        ' Unchanged destinations cost no move and add nothing to the report.
                        If Dest = Current Then Continue For

                        If Box.Move(M.Print, Dest) Then
                            Select Case Dest
                                Case MailBasket.Inbox : R.Moved += 1
                                Case MailBasket.Spam : R.Spammed += 1
                                Case MailBasket.Newsletters : R.Filed += 1
                            End Select
                        Else
                            R.Stuck += 1
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
            ' A pass cut short is not finished either.
            R.Busy = True
        End Try

        Return R
    End Function

    Private Shared Function Decide(Judged As MailJudgment, Heads As MailSummary, Current As MailBasket, Full As String, Counting As Boolean, Feeds As ScamFeeds, Report As SortReport) As MailBasket
        ' Classify runs first because Basket, Decisive and SpamScore on Heads are read only after
        ' it.
        Judged.Filter.Classify(Heads)
        If Heads.Basket = MailBasket.Spam AndAlso Heads.Decisive Then Return MailBasket.Spam

        Dim Content As New ContentVerdict()
        Try
            ' A file that cannot be read, or that is too large, keeps the default ContentVerdict,
            ' so the decision falls back to headers alone.
            If New FileInfo(Full).Length <= TooBigToRead Then Content = MailContent.Scan(Full, Counting, Feeds)
        Catch ex As Exception

        End Try
        If Content.Scam Then Return MailBasket.Spam

        ' A filter verdict of Inbox can lift a message out of Unknown or Newsletters.
        If Heads.Basket = MailBasket.Inbox Then Return MailBasket.Inbox

        If Current <> MailBasket.Inbox AndAlso Judged.KnowsSender(Heads.FromAddress) AndAlso MailAuth.Forged(Heads.Verdict) Then
            Report.Doubtful += 1
        End If

        ' Inbox messages are demoted only by the decisive or scam checks above, never by score.
        If Current = MailBasket.Inbox Then Return MailBasket.Inbox
        ' For example, with SpamScore 3, Points 2 and SpamAt 5, the sum 5 reaches the threshold
        ' and the result is Spam.
        If Heads.Basket = MailBasket.Spam OrElse Heads.SpamScore + Content.Points >= Judged.Filter.SpamAt Then Return MailBasket.Spam

        ' Only Unknown mail is filed as a newsletter, so an existing Newsletters message stays
        ' where it is.
        If Current = MailBasket.Unknown AndAlso MailKind.Newsletter(Heads) Then Return MailBasket.Newsletters

        Return Current
    End Function
End Class
