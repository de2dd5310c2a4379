Imports System.IO
Imports System.Threading

''' <summary>
''' Takes mail already collected off the host, for an account that does not leave it there: a
''' message goes once its grace days are over, at most SweepBatch in one check, and only when the
''' copy here is whole and the host still holds that same message. Preview only counts; Live
''' marks them on the held session, and the host deletes them when the session ends.
''' </summary>
Public NotInheritable Class MailSweep

    Private Sub New()
    End Sub

    ''' <summary>Earlier delete requests the host has carried out, and messages the host let go of by itself.</summary>
    Public Shared Sub Confirm(Box As Mailbox, Live As HashSet(Of String), Report As SweepReport)
        If Box Is Nothing OrElse Live Is Nothing Then Return
        For Each Row As MailRow In Box.Index.All()
            If Row.ServerUid = "" OrElse Live.Contains(Row.ServerUid) Then Continue For
            If Row.ServerState = HostState.Asked Then
                Box.Index.Hosted(Row.Print, HostState.Gone)
                Report.Confirmed += 1
            ElseIf Row.ServerState = HostState.Held Then
                Box.Index.Hosted(Row.Print, HostState.Gone)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sweeps the Held uids (collected before this check) that are due; Fresh are the prints this
    ''' check brought in, which stay on the host until a later one.
    ''' </summary>
    Public Shared Sub Run(Box As Mailbox, Port As IMailPort, Mode As SweepMode, Held As HashSet(Of String),
                          Live As HashSet(Of String), Report As SweepReport, Saying As Action(Of String),
                          Stopping As CancellationToken, Fresh As ICollection(Of String))
        If Mode = SweepMode.Off OrElse Box Is Nothing OrElse Port Is Nothing OrElse Held Is Nothing Then Return
        Dim Account As MailAccount = Box.Account
        If Account.LeaveOnServer Then Return
        If Not Port.CanDelete Then
            Report.Note = "This host does not let collected mail be deleted from it, so all of it was left there."
            Return
        End If
        If Live Is Nothing Then
            Report.Note = "This host does not name its messages, so none could safely be taken off it."
            Return
        End If
        Dim Due As List(Of MailRow) = (From R In Box.Index.All()
                                       Where R.ServerUid <> "" AndAlso Held.Contains(R.ServerUid) AndAlso R.ServerState = HostState.Held AndAlso
                                             (Fresh Is Nothing OrElse Not Fresh.Contains(R.Print)) AndAlso R.Received.AddDays(Account.GraceDays) <= Date.Now
                                       Order By R.Received).ToList()
        If Due.Count = 0 Then Return
        Try
            Saying?.Invoke(If(Mode = SweepMode.Live, "Taking collected mail off the host...", "Looking at what could be taken off the host..."))
        Catch Ignored As Exception
        End Try
        Dim Taken As Integer = 0
        For Each Row As MailRow In Due
            If Stopping.IsCancellationRequested Then Exit For
            Dim Why As String = Reason(Box, Port, Row, Live, Taken >= Account.SweepBatch)
            If Why <> "" Then
                Report.Keep(Why)
                Continue For
            End If
            Taken += 1
            If Mode = SweepMode.Preview Then
                Report.Would += 1
            ElseIf Port.Mark(Row.ServerUid) Then
                Box.Index.Hosted(Row.Print, HostState.Asked)
                Report.Asked += 1
            Else
                Report.Keep("refused by the host")
            End If
        Next
    End Sub

    ''' <summary>Why a due message stays on the host; "" when it may go.</summary>
    Private Shared Function Reason(Box As Mailbox, Port As IMailPort, Row As MailRow, Live As HashSet(Of String), Full As Boolean) As String
        If Not Live.Contains(Row.ServerUid) Then Return "not on the host"
        If Full Then Return "over the limit"
        Dim Stored As String = If(Row.Path = "", "", Path.Combine(Box.Root, Row.Path))
        If Not Row.Present OrElse Stored = "" OrElse Not File.Exists(Stored) Then Return "missing"
        Dim Kept As MailKept = Box.Index.Kept(Row.Print)
        If Kept Is Nothing OrElse Kept.Sha = "" OrElse Mailbox.Hashed(Stored) <> Kept.Sha Then Return "changed"
        Dim There As MailSummary = Port.Identify(Row.ServerUid)
        If There Is Nothing Then Return "could not be checked"
        If MailStore.Printed(There) <> Row.Print AndAlso MailStore.Printed(There, Row.ServerUid) <> Row.Print Then Return "different message"
        Return ""
    End Function

End Class
