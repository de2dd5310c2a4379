Imports System.IO

''' <summary>
''' What a sweep through a mailbox did: the old newsletter editions it
''' replaced, and the old spam it removed.
''' </summary>
Public Class TidyReport

    Public Property Replaced As Integer = 0
    Public Property Purged As Integer = 0

    ''' <summary>A short, human summary of what was done; empty if nothing happened.</summary>
    Public ReadOnly Property Summary As String
        Get
            Dim Bits As New List(Of String)
            If Replaced > 0 Then
                ' For example, Replaced 1 and Purged 3 give "1 old newsletter replaced by
                ' newer ones. 3 old spam messages deleted."
                Bits.Add(Replaced.ToString & If(Replaced = 1, " old newsletter", " old newsletters") & " replaced by newer ones.")
            End If
            If Purged > 0 Then
                Bits.Add(Purged.ToString & " old spam " & If(Purged = 1, "message", "messages") & " deleted.")
            End If
            ' Joining an empty list gives "", so the summary is empty when both counts are
            ' zero.
            Return String.Join(" ", Bits)
        End Get
    End Property

End Class

''' <summary>
''' Housekeeping after new mail is taken in. Of the newsletters from the same
''' sender with the same name, only the newest edition is kept; spam that came
''' in more than a set number of days ago is removed. Only messages the host
''' has let go of and that lie loose in their folder are touched.
''' </summary>
Public NotInheritable Class MailTidy

    ''' <summary>
    ''' Only shared members are used, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Run one sweep, removing a message's local file via Remove. Quiet by
    ''' nature; there is no dialog, only the TidyReport.
    ''' </summary>
    Public Shared Function Run(Box As Mailbox, Account As MailAccount,
                               Remove As Func(Of String, Boolean)) As TidyReport
        Dim Report As New TidyReport
        ' A missing box, account or remover yields an empty report, not an exception.
        If Box Is Nothing OrElse Account Is Nothing OrElse Remove Is Nothing Then Return Report
        ' Mail left on the server is not tidied.
        If Account.LeaveOnServer Then Return Report
        Try
            ' When the mailbox is busy, leave the work to a later sweep.
            Using Lock As MailLock = Box.Locked(Mailbox.Brief)
                ' A lock that is not granted returns an empty report, and Using still disposes
                ' the lock.
                If Not Lock.Granted Then Return Report
                If Account.NewsletterReplace Then
                    Report.Replaced = Replacing(Box, Remove)
                End If
                ' Purging runs whether or not newsletter replacing is on; only a negative
                ' SpamKeepDays stops it.
                Report.Purged = Purging(Box, Account.SpamKeepDays, Remove)
            End Using
        Catch ex As Exception
            ' Maintenance was skipped. The next sweep will try again.
        End Try
        ' If purging throws after replacing finished, the report keeps the Replaced count and
        ' Purged stays 0.
        Return Report
    End Function

    ''' <summary>The host gave up on this message.</summary>
    Private Shared Function HostLetGo(Row As MailRow) As Boolean
        ' Only a ServerState of Gone counts; every other value keeps the message.
        Return Row.ServerState = HostState.Gone
    End Function

    ''' <summary>True only on a message loose at the top of its folder, not one tucked into a subfolder.</summary>
    Private Shared Function Loose(Row As MailRow) As Boolean
        ' "a.eml" has 0 separators and "Inbox\a.eml" has 1, so both are loose;
        ' "Inbox\Sub\a.eml" has 2 and is not.
        Return Row.Path.Count(Function(C) C = "\"c OrElse C = "/"c) <= 1
    End Function

    ''' <summary>The day a message happened: when it was sent, or failing that when it was received.</summary>
    Private Shared Function DayOf(Row As MailRow) As Date
        ' A Sent date before 1990 or from tomorrow on falls back to Received. Sent is turned
        ' to local time before its day is taken, Received is not.
        Return If(Row.Sent > #1/1/1990# AndAlso Row.Sent < Date.Now.AddDays(1), Row.Sent.ToLocalTime().Date, Row.Received.Date)
    End Function

    ''' <summary>Replace old editions by the latest of the same name from the same sender.</summary>
    Private Shared Function Replacing(Box As Mailbox, Remove As Func(Of String, Boolean)) As Integer
        Dim Replaced As Integer = 0
        ' The candidates are listed before any deletion: present, with a path and a sender,
        ' loose, with a file on disk, and not transactional.
        Dim Candidates As List(Of MailRow) = (From R In Box.Index.Rows(MailBasket.Newsletters, "")
                                              Where R.Present AndAlso R.Path <> "" AndAlso R.FromAddress <> "" AndAlso
                                                    Loose(R) AndAlso File.Exists(Path.Combine(Box.Root, R.Path)) AndAlso
                                                    Not MailKind.Transactional(R.Subject)).ToList()
        ' The most recent day of every sender and every name.
        For Each Edition In Candidates.GroupBy(Function(R) R.FromAddress.ToLowerInvariant() & "|" & R.FromName.Trim().ToLowerInvariant())
            ' Sender address and trimmed name are matched without regard to case.
            Dim Latest As Date = Edition.Max(Function(R) DayOf(R))
            ' Remove the older editions.
            For Each Row In Edition
                ' The test is strictly earlier, so editions sharing the latest day are all
                ' kept.
                If DayOf(Row) < Latest Then
                    ' An older edition the host has not let go of stays.
                    If Not HostLetGo(Row) Then Continue For
                    If DeletedOne(Box, Row, Remove) Then Replaced += 1
                End If
            Next
        Next
        Return Replaced
    End Function

    ''' <summary>
    ''' Empty the spam folder of anything that came in more than KeepDays days ago.
    ''' </summary>
    Private Shared Function Purging(Box As Mailbox, KeepDays As Integer, Remove As Func(Of String, Boolean)) As Integer
        ' A negative KeepDays turns purging off.
        If KeepDays < 0 Then Return 0
        Dim Purged As Integer = 0
        ' KeepDays 30 puts the cutoff 30 days before now. KeepDays 0 puts it at now, so all
        ' eligible spam goes.
        Dim OldEnough As Date = Date.Now.AddDays(-KeepDays)
        ' The rows are copied to a list first, since each deletion tells the index while the
        ' loop runs.
        For Each Row As MailRow In Box.Index.Rows(MailBasket.Spam, "").ToList()
            ' No file check here; DeletedOne returns False when the file is absent.
            If Not (Row.Present AndAlso Row.Path <> "" AndAlso Loose(Row)) Then Continue For
            If Not HostLetGo(Row) Then Continue For
            ' The later of when the mail was filed and when it was received.
            Dim LastVisit As Date = If(Row.Filed > Row.Received, Row.Filed, Row.Received)
            ' Spam more recent than KeepDays is kept.
            If LastVisit > OldEnough Then Continue For
            If DeletedOne(Box, Row, Remove) Then Purged += 1
        Next
        Return Purged
    End Function

    ''' <summary>Remove one message's local file and tell the index. True when it is gone.</summary>
    Private Shared Function DeletedOne(Box As Mailbox, Row As MailRow, Remove As Func(Of String, Boolean)) As Boolean
        Try
            Dim Source As String = Path.Combine(Box.Root, Row.Path)
            ' A missing file returns False and leaves the index untouched.
            If Not File.Exists(Source) Then Return False
            If Not Remove(Source) Then Return False
            ' The index hears of the loss only after Remove reports success.
            Box.Index.Lost(Row.Print)
            Return True
        Catch ex As Exception
            ' Any failure counts as not deleted, and the sweep goes on.
            Return False
        End Try
    End Function

End Class
