Imports System.IO
Imports System.Threading

''' <summary>
''' What one Check of one mailbox did. The thing a person reads after they
''' press the check button: how many messages came down, where they went.
''' It records the run; it never holds a Message.
''' </summary>
Public Class ScanReport

    Public Property Found As Integer = 0
    Public Property Stored As Integer = 0
    Public Property Refused As Integer = 0
    Public Property Strangers As Integer = 0
    Public Property Newsletters As Integer = 0
    Public Property Scams As Integer = 0
    Public Property Already As Integer = 0
    Public Property Twins As Integer = 0
    Public Property Unreadable As Integer = 0
    ''' <summary>
    ''' Replaced by the promotion's result when judging runs.
    ''' </summary>
    Public Property Sorted As SortReport = New SortReport()
    Public Property Tidied As TidyReport = New TidyReport()
    ''' <summary>
    ''' One instance for the whole run; the sweep steps write into it.
    ''' </summary>
    Public ReadOnly Property Sweep As SweepReport = New SweepReport()
    ''' <summary>
    ''' Why the check could not run at all, if it could not. Empty when it
    ''' ran, even when it found nothing.
    ''' </summary>
    Public Property Trouble As String = ""

    ''' <summary>
    ''' Ok depends only on Trouble; a run that found nothing is still Ok.
    ''' </summary>
    Public ReadOnly Property Ok As Boolean
        Get
            Return Trouble = ""
        End Get
    End Property

End Class

''' <summary>
''' The whole progress of one check of one mailbox. A message already on
''' disk is matched by the print MailStore.Printed gives it and is never
''' fetched a second time; every new summary is sorted onto a basket
''' (SpamFilter.Classify) and then collected to disk.
''' </summary>
Public Class MailScan

    ''' <summary>
    ''' Index setting that holds the judgment revision last applied to the mail on disk.
    ''' </summary>
    Private Const WatchKey As String = "SpamWatchRev"

    ''' <summary>
    ''' Refusals in a row that end the collecting.
    ''' </summary>
    Private Const GivingUp As Integer = 5

    Private ReadOnly Box As Mailbox

    Private ReadOnly Port As IMailPort

    Private ReadOnly Filter As SpamFilter

    ''' <summary>
    ''' How this check clears the host of mail already collected: off by
    ''' default.
    ''' </summary>
    Public Property Sweeping As SweepMode = SweepMode.Off

    ''' <summary>
    ''' The judgment this check sorts new mail by; nothing moves without it.
    ''' When NOT set, nothing is promoted and nothing judged: the mail rests
    ''' at the inbox, for the manual sorting.
    ''' </summary>
    Public Property Judgment As MailJudgment = Nothing
    ''' <summary>
    ''' Given the print of a message, says whether it is to be discarded.
    ''' Handed to the tidy pass after a clean check, and only when a
    ''' judgment is set.
    ''' </summary>
    Public Property Discard As Func(Of String, Boolean) = Nothing
    ''' <summary>
    ''' How many age questions the judging may ask in one check, when the
    ''' account allows them.
    ''' </summary>
    Public Property AgeQuestions As Integer = 40

    Public Sub New(NewBox As Mailbox, NewPort As IMailPort, NewFilter As SpamFilter)
        Me.Box = NewBox
        Me.Port = NewPort
        Me.Filter = NewFilter
    End Sub

    ''' <summary>
    ''' Runs a whole check and says what happened.
    ''' </summary>
    Public Function Check(Optional Saying As Action(Of String) = Nothing,
                          Optional Stopping As CancellationToken = Nothing) As ScanReport
        Dim Report As New ScanReport()
        If Box Is Nothing OrElse Port Is Nothing Then
            Report.Trouble = "This mailbox has no way to reach its server."
            Return Report
        End If
        If Not Port.IsConfigured Then
            Report.Trouble = "This mailbox has not been told where its mail lives."
            Return Report
        End If
        Try
            ' Tidy runs before the lock is taken.
            MailStore.Tidy(Box.Root)
            Using Lock As MailLock = Box.Locked()
                If Not Lock.Granted Then
                    Report.Trouble = "Another check of this mailbox is still running."
                    Return Report
                End If
                ' First the index is checked against the store, before the
                ' host is asked for anything.
                Box.Reconcile()
                ' A mailbox that has asked for the judging applies what it
                ' already knows to the mail that is already here, so a
                ' stranger already on disk is not left where it was parked.
                If Not IsNothing(Judgment) Then
                    Me.Judging(Report, Saying)
                End If
                ' One session covers listing, reading, collecting, sweeping and tidying.
                Using Port.Session()
                    Told(Saying, "Looking for new mail...")
                    Dim Live As HashSet(Of String) = Port.Uids()
                    Dim Held As HashSet(Of String) = Box.Collected()
                    ' Owed is a copy, so Held stays whole for the sweep further down. Uids
                    ' already swept are taken out of the copy only, and the ordinal comparer
                    ' makes uids match exactly, case included.
                    Dim Owed As New HashSet(Of String)(Held, StringComparer.Ordinal)
                    Owed.ExceptWith(Box.Index.SweptUids())
                    ' This runs on every check, even with sweeping Off, since it sits outside
                    ' the Select.
                    MailSweep.Confirm(Box, Live, Report.Sweep)
                    Dim Read As List(Of MailSummary) = Port.Summaries(Owed)
                    Report.Unreadable = Port.Unreadable
                    Dim Fresh As New List(Of MailSummary)()
                    Dim Pending As New HashSet(Of String)(StringComparer.Ordinal)
                    For Each One As MailSummary In Read
                        If Stopping.IsCancellationRequested Then
                            Exit For
                        End If
                        ' A message with no Message-ID whose print is already taken, in this
                        ' check or in the index under another uid the host still holds, gets a
                        ' print built from its uid instead. Two header-identical messages at
                        ' uids 7 and 9 then stay two messages rather than one being counted as
                        ' a twin.
                        One.Print = MailStore.Printed(One)
                        If One.MessageId = "" AndAlso One.Uid <> "" AndAlso Me.Another(One, Pending, Live) Then
                            One.Print = MailStore.Printed(One, One.Uid)
                        End If
                        ' The disk is tested before Pending, so a message already stored never
                        ' enters Pending and is counted as Already, not Twins.
                        If Box.OnDisk(One) <> "" Then
                            Box.Index.Heard(One.Print, One.Uid, Live)
                            Report.Already += 1
                        ElseIf Not Pending.Add(One.Print) Then
                            Report.Twins += 1
                        Else
                            Fresh.Add(One)
                        End If
                    Next One
                    ' Found counts only distinct new messages; Already and Twins are not part
                    ' of it.
                    Report.Found = Fresh.Count
                    If Fresh.Count = 0 Then
                        Told(Saying, Leader(Report))
                    Else
                        Me.Gathered(Fresh, Report, Saying, Stopping)
                        If Not IsNothing(Judgment) Then
                            ' Only this check's new prints are judged here; older mail was
                            ' judged before the session.
                            Report.Sorted.Absorb(MailSort.Rejudge(Box, Judgment, (From O In Fresh Select O.Print).ToList()))
                        End If
                    End If
                    Select Case Sweeping
                        Case SweepMode.Off
                            ' Nothing: a mailbox as it always was.
                        Case Else
                            ' Gathered sets Trouble after repeated refusals, so a check that
                            ' gave up never deletes from the host.
                            If Report.Ok AndAlso Not Stopping.IsCancellationRequested Then
                                MailSweep.Run(Box, Port, Sweeping, Held, Live, Report.Sweep, Saying, Stopping, (From O In Fresh Select O.Print).ToList())
                            ElseIf Report.Sweep.Note = "" AndAlso Not Box.Account.LeaveOnServer Then
                                Report.Sweep.Note = "Nothing was taken off the host: this check did not go cleanly."
                            End If
                    End Select
                    ' Tidying runs only after a clean, uncancelled check, and only with both a
                    ' judgment and a discard rule set.
                    If Report.Ok AndAlso Not Stopping.IsCancellationRequested AndAlso Not IsNothing(Judgment) AndAlso Not IsNothing(Discard) Then
                        Report.Tidied = MailTidy.Run(Box, Box.Account, Discard)
                    End If
                End Using
            End Using
            Told(Saying, Me.Summed(Report))
            Return Report
        Catch Blown As Exception
            ' Counts gathered before the failure stay in the report; Ok is now False.
            Report.Trouble = Blown.Message
            If Sweeping <> SweepMode.Off AndAlso Report.Sweep.Note = "" AndAlso Not IsNothing(Box) AndAlso Not Box.Account.LeaveOnServer Then
                Report.Sweep.Note = "Nothing was taken off the host: this check did not go cleanly."
            End If
            Told(Saying, "Could not check mail: " & Blown.Message)
            Return Report
        End Try
    End Function

    ''' <summary>
    ''' Whether the summary is another copy of a message already seen in
    ''' this check, or of a message the index tracks under a different uid
    ''' that the host still holds.
    ''' </summary>
    Private Function Another(One As MailSummary, Seen As HashSet(Of String),
                             Live As HashSet(Of String)) As Boolean
        ' A print already pending in this check is another copy.
        If Seen.Contains(One.Print) Then
            Return True
        End If
        Dim Row As MailRow = Box.Index.Row(One.Print)
        ' A row under a different uid counts only while the host still lists that uid; with no
        ' Live set it never counts.
        Return Not IsNothing(Row) AndAlso Row.ServerUid <> "" AndAlso
            Not String.Equals(Row.ServerUid, One.Uid, StringComparison.Ordinal) AndAlso
            Not IsNothing(Live) AndAlso Live.Contains(Row.ServerUid)
    End Function

    ''' <summary>
    ''' Sorts each owed message onto a basket, then brings each down to
    ''' disk one at a time. After five refusals in a row the pass gives up,
    ''' keeping what it already has; the rest stays on the server for the
    ''' next check.
    ''' </summary>
    Private Sub Gathered(Owed As List(Of MailSummary), Report As ScanReport,
                         Saying As Action(Of String), Stopping As CancellationToken)
        For Each One As MailSummary In Owed
            If Stopping.IsCancellationRequested Then
                Exit For
            End If
            One.Received = DateTime.Now
            Filter.Classify(One)
            ' Only mail the filter left Unknown can become a newsletter; Spam stays Spam.
            If One.Basket = MailBasket.Unknown AndAlso MailKind.Newsletter(One) Then
                One.Basket = MailBasket.Newsletters
            End If
            If One.Basket = MailBasket.Unknown Then
                Report.Strangers += 1
            End If
            If One.Basket = MailBasket.Newsletters Then
                Report.Newsletters += 1
            End If
            If One.Basket = MailBasket.Spam Then
                Report.Scams += 1
            End If
            ' Every message is classified and noted before any is downloaded.
            Box.Noted(One)
        Next One
        Dim Done As Integer = 0
        Dim Failed As Integer = 0
        For Each One As MailSummary In Owed
            If Stopping.IsCancellationRequested Then
                Exit For
            End If
            ' Done counts attempts, refused ones included, so the progress reaches Owed.Count.
            Done += 1
            Told(Saying, "Collecting " & Done.ToString() & " of " & Owed.Count.ToString() & "...")
            Dim Got As StoreResult = Box.Keep(One, Function(Into As Stream) Port.Collect(One.Uid, Into))
            If Got.Ok Then
                ' Stored by another route between noting and keeping; counted as Already, not
                ' Stored.
                If Got.Already Then
                    Report.Already += 1
                Else
                    Report.Stored += 1
                End If
                ' Any success resets the run, so only five refusals in a row give up: four
                ' refusals, one success and four more never stop the pass.
                Failed = 0
            Else
                Report.Refused += 1
                Failed += 1
                If Failed >= GivingUp Then
                    Report.Trouble = "The server stopped handing over messages (" & FirstLine(Got.Trouble) & "). Nothing is lost; check again in a little while."
                    Exit For
                End If
            End If
        Next One
    End Sub

    ''' <summary>
    ''' Says, in one short paragraph, what a check did.
    ''' </summary>
    Public Shared Function Summed(Report As ScanReport) As String
        If IsNothing(Report) Then
            Return ""
        End If
        If Not Report.Ok Then
            ' A failed check still reports any sorting that ran before it stopped.
            Dim After As String = Sorting(Report).Trim()
            If After <> "" Then
                After &= " "
            End If
            If Report.Stored > 0 Then
                Return After & Report.Stored.ToString() & If(Report.Stored = 1, " message", " messages") & " collected, then the check stopped: " & Report.Trouble
            End If
            Return After & "Could not check mail: " & Report.Trouble
        End If
        If Report.Found = 0 Then
            Return Leader(Report) & Sorting(Report) & Unread(Report) & Doubled(Report) & Hosted(Report.Sweep)
        End If
        Dim Text As String = Report.Stored.ToString() & If(Report.Stored = 1, " new message", " new messages") & " collected"
        If Report.Strangers > 0 Then
            Text &= ", " & Report.Strangers.ToString() & " from senders you do not know yet"
        End If
        If Report.Newsletters > 0 Then
            Text &= ", " & Report.Newsletters.ToString() & If(Report.Newsletters = 1, " newsletter", " newsletters")
        End If
        If Report.Scams > 0 Then
            Text &= ", " & Report.Scams.ToString() & " sent to Spam"
        End If
        ' Starts with ". " because it ends the collected sentence and opens a new one.
        If Report.Refused > 0 Then
            Text &= ". " & Report.Refused.ToString() & If(Report.Refused = 1, " could not be collected and is still on the server", " could not be collected and are still on the server")
        End If
        Return Text & "." & Sorting(Report) & Unread(Report) & Doubled(Report) & Hosted(Report.Sweep)
    End Function

    Private Shared Function Sorting(Report As ScanReport) As String
        Dim Newer As String = If(IsNothing(Report.Sorted), "", Report.Sorted.Summary)
        Dim Tidy As String = If(IsNothing(Report.Tidied), "", Report.Tidied.Summary)
        ' Each part carries its own leading space so it can be appended to a finished
        ' sentence.
        Return (If(Newer = "", "", " " & Newer)) & (If(Tidy = "", "", " " & Tidy))
    End Function

    ''' <summary>
    ''' Applies the judgment's rules to the mail already on disk, and looks
    ''' through that mail again when the judgment has changed since the
    ''' last look.
    ''' </summary>
    Private Sub Judging(Report As ScanReport, Saying As Action(Of String))
        Dim Account As MailAccount = Judgment.Account
        ' An account that turns age questions off gets a budget of 0; with no account the full
        ' AgeQuestions applies.
        Judgment.Ages.Budget = If(Not IsNothing(Account) AndAlso Not Account.SpamAge, 0, AgeQuestions)
        Report.Sorted = MailSort.Promote(Box, Judgment)
        Dim Revision As String
        If Not IsNothing(Account) AndAlso Account.SpamFeeds Then
            ' A failed feed refresh is ignored, and the judging goes on with what it already
            ' has.
            Try
                Judgment.Feeds.Refresh()
            Catch Ignored As Exception
            End Try
        End If
        Revision = Judgment.Revision()
        If Box.Index.Setting(WatchKey) <> Revision Then
            Told(Saying, "Looking through the mail already here for scams and newsletters...")
            Dim Rethink As SortReport = MailSort.Rejudge(Box, Judgment)
            Report.Sorted.Absorb(Rethink)
            ' The revision is stored only when the rethink was not busy, so a busy pass is
            ' retried at the next check.
            If Not Rethink.Busy Then
                Box.Index.SetSetting(WatchKey, Revision)
            End If
        End If
    End Sub

    Private Shared Function Leader(Report As ScanReport) As String
        Return If(Report.Unreadable > 0, "No new mail that could be read.", "No new mail.")
    End Function

    Private Shared Function Unread(Report As ScanReport) As String
        If Report.Unreadable = 0 Then
            Return ""
        End If
        Return " " & Report.Unreadable.ToString() & If(Report.Unreadable = 1, " message", " messages") & " the host would not give the headers of " & If(Report.Unreadable = 1, "was", "were") & " left for the next check."
    End Function

    Private Shared Function Doubled(Report As ScanReport) As String
        If Report.Twins = 0 Then
            Return ""
        End If
        Return " " & Report.Twins.ToString() & If(Report.Twins = 1, " more copy", " more copies") & " of a message the host holds twice " & If(Report.Twins = 1, "was", "were") & " not collected again."
    End Function

    ''' <summary>
    ''' Says in plain words what the check did about the host's own copies.
    ''' "" when there is nothing to report.
    ''' </summary>
    Public Shared Function Hosted(Sweep As SweepReport) As String
        If IsNothing(Sweep) Then
            Return ""
        End If
        Dim Parts As New List(Of String)()
        If Sweep.Asked > 0 Then
            Parts.Add("The host was asked to delete " & Sweep.Asked.ToString() & " already collected " & If(Sweep.Asked = 1, "message", "messages") & ".")
        End If
        If Sweep.Confirmed > 0 Then
            Parts.Add(Sweep.Confirmed.ToString() & If(Sweep.Confirmed = 1, " earlier request is", " earlier requests are") & " confirmed: gone from the host.")
        End If
        If Sweep.Would > 0 Then
            Parts.Add(Sweep.Would.ToString() & If(Sweep.Would = 1, " message", " messages") & " already collected would be taken off the host.")
        End If
        ' Counts are looked up by these exact reason texts, so they have to match the reasons
        ' the sweep records.
        Dim Past As Integer = Sweep.KeptFor("over the limit")
        If Past > 0 Then
            Parts.Add(Past.ToString() & " more will follow at the next check.")
        End If
        ' These three reasons are told as one group.
        Dim Unsafe As Integer = Sweep.KeptFor("changed") + Sweep.KeptFor("missing") + Sweep.KeptFor("different message")
        If Unsafe > 0 Then
            Parts.Add(Unsafe.ToString() & If(Unsafe = 1, " was", " were") & " left on the host: it is not safely the same here.")
        End If
        Dim Gone As Integer = Sweep.KeptFor("not on the host")
        If Gone > 0 Then
            Parts.Add(Gone.ToString() & If(Gone = 1, " was", " were") & " not on the host any more.")
        End If
        Dim Refused As Integer = Sweep.KeptFor("refused by the host")
        If Refused > 0 Then
            Parts.Add("The host refused to delete " & Refused.ToString() & ".")
        End If
        Dim Blind As Integer = Sweep.KeptFor("could not be checked")
        If Blind > 0 Then
            Parts.Add(Blind.ToString() & If(Blind = 1, " message", " messages") & " could not be checked against the host just now, and " & If(Blind = 1, "was", "were") & " left on it.")
        End If
        If Sweep.Note <> "" Then
            Parts.Add(Sweep.Note)
        End If
        If Parts.Count = 0 Then
            Return ""
        End If
        ' A leading space lets the text follow a finished sentence.
        Return " " & String.Join(" ", Parts)
    End Function

    Public Shared Function Filtering(Known As MailAccount) As SpamFilter
        ' A whole judgment is built only to hand back its filter.
        Return Judging(Known).Filter
    End Function

    Public Shared Function Judging(Known As MailAccount, Optional Working As String = "") As MailJudgment
        Dim List As ContactList = Nothing
        Try
            If Not IsNothing(Known) Then
                Dim Found As String = MailJudgment.ContactsNear(Known.Root)
                If Found <> "" Then
                    List = New ContactList(Found)
                    List.Load()
                End If
            End If
        Catch Ignored As Exception
        End Try
        Return New MailJudgment(Known, List, Working)
    End Function

    Private Shared Function FirstLine(Said As String) As String
        Dim Words As String = If(Said, "").Trim()
        Dim Cut As Integer = Words.IndexOfAny({ChrW(13), ChrW(10)})
        If Cut > 0 Then
            Words = Words.Substring(0, Cut)
        End If
        ' A reason of 200 characters becomes its first 120 plus "...".
        If Words.Length > 120 Then
            Words = Words.Substring(0, 120).TrimEnd() & "..."
        End If
        ' An empty or missing reason reads as "no reason given".
        Return If(Words = "", "no reason given", Words)
    End Function

    Private Shared Sub Told(Saying As Action(Of String), What As String)
        ' A failing progress callback never stops the check.
        Try
            Saying?.Invoke(What)
        Catch Ignored As Exception
        End Try
    End Sub

End Class
