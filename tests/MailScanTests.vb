Imports System.Threading

''' <summary>
''' Runs MailScan, MailSort and MailTidy against the test POP3 server and checks where each message
''' lands on disk, what the reports count, and that a later check neither fetches a message twice
''' nor loses one.
''' </summary>
Public Class MailScanTests

    ''' <summary>
    ''' Each message is built by Pop3Server.Mail from a From line and a subject; Ann is in no
    ''' contacts file, so she counts as a stranger.
    ''' </summary>
    Private Shared ReadOnly Plain As String = Pop3Server.Mail("Ann Stranger <ann@strangers.example>", "Lunch next week")
    ''' <summary>
    ''' The List-Unsubscribe and "Precedence: bulk" headers mark this message as a newsletter, and
    ''' it is stored under Newsletters.
    ''' </summary>
    Private Shared ReadOnly Letter As String = Pop3Server.Mail("Weekly News <news@weekly.example>", "This week in gardening",
        "List-Unsubscribe: <mailto:leave@weekly.example>" & vbLf & "Precedence: bulk" & vbLf)
    ''' <summary>
    ''' A sender domain one character away from paypal.com, with the greeting replaced by a request
    ''' to pay to a bitcoin address, so its body also weighs against it.
    ''' </summary>
    Private Shared ReadOnly Lookalike As String = Pop3Server.Mail("PayPal Service <service@paypa1.com>", "Your account is on hold").Replace("Hello,", "Pay the fee to 1BvBMSEYstWetqTFn5Au4m4GFg7xJaNVN2 today.")
    Private Shared ReadOnly OldLetter As String = Letter.Replace("14 Dec 2026", "7 Dec 2026").Replace("@test.example>", "@old.example>")
    ''' <summary>
    ''' Bob is the contact written next to the mailbox by Opened, so his mail goes to the Inbox.
    ''' </summary>
    Private Shared ReadOnly Friendly As String = Pop3Server.Mail("Bob Known <bob@friends.example>", "Photos from Saturday")

    ''' <summary>A mailbox on the test server with MyContacts.vcf (Bob) beside it.</summary>
    Private Shared Function Opened(Optional Secret As String = Pop3Server.Password) As Mailbox
        ' The account points at the test server; a wrong Secret gives an account whose login is
        ' refused.
        Dim Account As MailAccount = Pop3Server.Account(Secret)
        File.WriteAllText(Path.Combine(Account.Root, "MyContacts.vcf"),
            "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Bob Known" & vbCrLf & "EMAIL:bob@friends.example" & vbCrLf & "END:VCARD" & vbCrLf)
        Return New Mailbox(Account)
    End Function

    Private Shared Function Scanner(Box As Mailbox, Optional Judged As Boolean = True) As MailScan
        ' The judgment is built for the account in a fresh scratch folder; with Judged False the
        ' scan gets an empty SpamFilter and no Judgment, so nothing is sorted by content.
        Dim Judgment As MailJudgment = MailScan.Judging(Box.Account, Scratch())
        Return New MailScan(Box, Box.Account.Opened(), If(Judged, Judgment.Filter, New SpamFilter())) With {.Judgment = If(Judged, Judgment, Nothing)}
    End Function

    Private Shared Function Stored(Box As Mailbox, Basket As MailBasket) As String()
        ' Reads the text of every .eml in the basket's folder, or gives an empty array when the
        ' folder was never made.
        Dim Folder As String = Path.Combine(Box.Root, Mailbox.FolderOf(Basket))
        If Not Directory.Exists(Folder) Then Return {}
        Return (From F In Directory.GetFiles(Folder, "*.eml") Select File.ReadAllText(F)).ToArray()
    End Function

    <Fact>
    Public Sub CheckStoresJudgesAndReportsThenFetchesNothingTwice()
        Pop3Server.Fill(Plain, Letter, Lookalike, Friendly)
        Using Box As Mailbox = Opened()
            Dim Said As New List(Of String)
            Dim Report As ScanReport = Scanner(Box).Check(AddressOf Said.Add)
            Assert.True(Report.Ok, Report.Trouble)
            ' The lookalike sender scores below SpamAt on its headers; its body, read when it is judged again, sends it to Spam.
            Assert.Equal({4, 4, 2, 1, 0, 1}, {Report.Found, Report.Stored, Report.Strangers, Report.Newsletters, Report.Scams, Report.Sorted.Spammed})
            Assert.Contains("Lunch next week", Stored(Box, MailBasket.Unknown).Single())
            Assert.Contains("gardening", Stored(Box, MailBasket.Newsletters).Single())
            Assert.Contains("paypa1.com", Stored(Box, MailBasket.Spam).Single())
            Assert.Contains("Photos from Saturday", Stored(Box, MailBasket.Inbox).Single())
            ' The last progress message is the summary of what was collected.
            Assert.StartsWith("4 new messages collected", Said.Last())
            Dim Row As MailRow = Box.Index.Rows(MailBasket.Spam, "").Single()
            ' The spam row keeps its score, its reason and the server's UID, which later checks
            ' use to tell the message was already collected.
            Assert.True(Row.Present AndAlso Row.SpamScore > 0 AndAlso Row.ServerUid <> "")
            Assert.Contains("paypal.com", Row.SpamReason)
            ' A new MailScan on the same Box sees the index left by the first run, so nothing is
            ' found or stored again.
            Dim Again As ScanReport = Scanner(Box).Check()
            Assert.True(Again.Ok, Again.Trouble)
            Assert.Equal({0, 0}, {Again.Found, Again.Stored})
            ' Across the four baskets there are still exactly four rows, none of them repeated.
            Assert.Equal(4, Box.Index.Rows(MailBasket.Unknown, "").Count + Box.Index.Rows(MailBasket.Newsletters, "").Count +
                            Box.Index.Rows(MailBasket.Spam, "").Count + Box.Index.Rows(MailBasket.Inbox, "").Count)
        End Using
    End Sub

    <Fact>
    Public Sub MailOnDiskIsFoundAgainByAFreshIndex()
        Pop3Server.Fill(Plain, Friendly)
        Dim Root As String
        Using Box As Mailbox = Opened()
            Assert.Equal(2, Scanner(Box).Check().Stored)
            Root = Box.Root
        End Using
        ' Another Id gives another, empty index: Reconcile finds the stored mail by its print.
        Dim Again As MailAccount = MailAccount.Read(Root)
        ' A new Id gives this account an empty index over the same folder.
        Again.Id = MailAccount.Fresh()
        ' The password is set again on the re-read account before the mailbox is opened.
        Again.Remember(Pop3Server.Password)
        Using Box As New Mailbox(Again)
            Dim Report As ScanReport = Scanner(Box).Check()
            ' Both messages on the server are matched to the files already on disk and counted
            ' under Already, so none is fetched again.
            Assert.Equal({0, 2, 0}, {Report.Found, Report.Already, Report.Stored})
            Assert.Equal(2, Box.Collected().Count)
        End Using
    End Sub

    <Fact>
    Public Sub SweepPreviewCountsAndLiveRemovesAfterGraceDays()
        Pop3Server.Fill(Plain, Friendly, Letter)
        Using Box As Mailbox = Opened()
            ' With LeaveOnServer off, collected messages become candidates for sweeping once their
            ' grace days have passed.
            Box.Account.LeaveOnServer = False
            Box.Account.GraceDays = 5
            Dim Scan As MailScan = Scanner(Box)
            Scan.Sweeping = SweepMode.Preview
            Assert.Equal(3, Scan.Check().Stored)
            ' Within their grace days nothing would go.
            Assert.Equal(0, Scan.Check().Sweep.Would)
            Box.Account.GraceDays = 0
            Dim Preview As ScanReport = Scan.Check()
            Assert.Equal(3, Preview.Sweep.Would)
            Assert.Contains("3 messages already collected would be taken off the host.", MailScan.Summed(Preview))
            Dim Port As IMailPort = Box.Account.Opened()
            ' A preview only counts: the host still holds all three messages.
            Assert.Equal(3, Port.Uids().Count)
            ' A stored copy changed or gone since it was collected keeps its message on the host, and is not fetched again.
            File.AppendAllText(Path.Combine(Box.Root, Box.Index.Rows(MailBasket.Inbox, "").Single().Path), "edited")
            File.Delete(Path.Combine(Box.Root, Box.Index.Rows(MailBasket.Unknown, "").Single().Path))
            Scan.Sweeping = SweepMode.Live
            Dim Live As ScanReport = Scan.Check()
            ' The live sweep asks the host to remove only the newsletter; the changed and the
            ' missing copies are each kept for their own reason, and the deleted one is not
            ' fetched back.
            Assert.Equal({0, 1, 1, 1}, {Live.Found, Live.Sweep.Asked, Live.Sweep.KeptFor("changed"), Live.Sweep.KeptFor("missing")})
            Assert.Contains("2 were left on the host: it is not safely the same here.", MailScan.Summed(Live))
            ' One of the three is gone from the host.
            Assert.Equal(2, Port.Uids().Count)
            Dim After As ScanReport = Scan.Check()
            ' The next check confirms the earlier request was carried out and asks for nothing
            ' new.
            Assert.Equal({0, 1, 0}, {After.Found, After.Sweep.Confirmed, After.Sweep.Asked})
        End Using
    End Sub

    <Fact>
    Public Sub PromoteAndRejudgeMoveStoredMailThenTidyClearsIt()
        Pop3Server.Fill(Plain, Lookalike, Friendly, Letter, OldLetter)
        Using Box As Mailbox = Opened()
            ' Collected without a judgment, and sorted by an empty filter, everything rests in Unknown Senders.
            Box.Account.LeaveOnServer = False
            Box.Account.GraceDays = 0
            Box.Account.SpamKeepDays = 0
            Dim Unsorted As MailScan = Scanner(Box, False)
            Assert.Equal(5, Unsorted.Check().Stored)
            ' Plain, Lookalike and Friendly are in Unknown; the other two stored messages are the
            ' newsletters.
            Assert.Equal(3, Stored(Box, MailBasket.Unknown).Length)
            Dim Judgment As MailJudgment = MailScan.Judging(Box.Account, Scratch())
            ' Promote moves only Bob's message, since he is in the contacts file.
            Dim Promoted As SortReport = MailSort.Promote(Box, Judgment)
            Assert.Equal(1, Promoted.Moved)
            Assert.Contains("Photos from Saturday", Stored(Box, MailBasket.Inbox).Single())
            Dim Rejudged As SortReport = MailSort.Rejudge(Box, Judgment)
            ' Rejudging sends the lookalike to Spam; that is counted under Spammed, not Moved.
            Assert.Equal({1, 0}, {Rejudged.Spammed, Rejudged.Moved})
            Assert.Contains("paypa1.com", Stored(Box, MailBasket.Spam).Single())
            ' Tidying touches only mail the host has let go of.
            Dim Discard As Func(Of String, Boolean) = Function(F)
                                                          File.Delete(F)
                                                          Return True
                                                      End Function
            ' No sweep has been confirmed yet, so the host still holds every message and nothing
            ' is purged.
            Assert.Equal(0, MailTidy.Run(Box, Box.Account, Discard).Purged)
            Unsorted.Sweeping = SweepMode.Live
            Assert.Equal(5, Unsorted.Check().Sweep.Asked)
            ' The first live check asks for all five messages to be removed, and the next one
            ' confirms all five.
            Assert.Equal(5, Unsorted.Check().Sweep.Confirmed)
            Dim Tidied As TidyReport = MailTidy.Run(Box, Box.Account, Discard)
            ' The older newsletter is replaced by the newer one, and the spam copy is purged.
            Assert.Equal({1, 1}, {Tidied.Replaced, Tidied.Purged})
            Assert.Empty(Stored(Box, MailBasket.Spam))
            Assert.DoesNotContain("7 Dec 2026", Stored(Box, MailBasket.Newsletters).Single())
            ' Swept messages are not collected again.
            Assert.Equal(0, Unsorted.Check().Found)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginStoresNothing()
        Pop3Server.Fill(Plain)
        Using Box As Mailbox = Opened("wrong password")
            Dim Report As ScanReport = Scanner(Box).Check()
            ' A refused login stops the check before anything is stored, with its reason kept in
            ' Trouble.
            Assert.False(Report.Ok)
            Assert.NotEqual("", Report.Trouble)
            Assert.Equal(0, Report.Stored)
            Assert.StartsWith("Could not check mail: ", MailScan.Summed(Report))
        End Using
    End Sub

    <Fact>
    Public Sub MessageGoneBeforeCollectionIsLeftForTheNextCheck()
        Dim Names As List(Of String) = Pop3Server.Fill(Plain, Friendly)
        Using Box As Mailbox = Opened()
            ' When progress reaches "Collecting 1 of", the second message is removed from the
            ' server, so it is already gone when its turn comes.
            Dim Report As ScanReport = Scanner(Box).Check(Sub(Said) If Said.StartsWith("Collecting 1 of") Then Pop3Server.Vanish(Names(1)))
            Assert.True(Report.Ok, Report.Trouble)
            ' Both were found, Plain was stored, and Friendly's fetch was refused.
            Assert.Equal({2, 1, 1}, {Report.Found, Report.Stored, Report.Refused})
            Assert.Contains("1 could not be collected and is still on the server", MailScan.Summed(Report))
            Assert.Empty(Stored(Box, MailBasket.Inbox))
            Dim NextCheck As ScanReport = Scanner(Box).Check()
            ' The vanished message is no longer listed, so the next check neither finds nor
            ' refuses it.
            Assert.Equal({0, 0}, {NextCheck.Found, NextCheck.Refused})
        End Using
    End Sub

    <Fact>
    Public Sub LockedMailboxIsNotChecked()
        Pop3Server.Fill(Plain)
        Using Box As Mailbox = Opened()
            Dim Taken As New ManualResetEventSlim(), Done As New ManualResetEventSlim()
            ' A named mutex is reentrant on the thread that owns it, so it is taken on another
            ' thread; otherwise the check on this thread could enter it.
            Dim Holder As New Thread(Sub()
                                         ' The mutex is created already owned, under the name the
                                         ' check takes for this account's Id.
                                         Using Gate As New Mutex(True, "Local\Zenratro.Mail." & Box.Account.Id)
                                             Taken.Set()
                                             Done.Wait()
                                             Gate.ReleaseMutex()
                                         End Using
                                     End Sub)
            Holder.Start()
            ' Waits until the holder owns the mutex before checking.
            Taken.Wait()
            Dim Report As ScanReport = Scanner(Box).Check()
            Dim Sorted As SortReport = MailSort.Promote(Box, MailScan.Judging(Box.Account, Scratch()))
            ' Lets the holder release the mutex on its own thread, then joins it before the
            ' assertions.
            Done.Set()
            Holder.Join()
            Assert.Equal("Another check of this mailbox is still running.", Report.Trouble)
            Assert.True(Sorted.Busy)
            ' Once the lock is free, the same mailbox checks normally and stores its one message.
            Assert.Equal(1, Scanner(Box).Check().Stored)
        End Using
    End Sub

End Class
