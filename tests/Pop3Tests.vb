Imports System.Net.Sockets

''' <summary>The tests' POP3 server (dovecot, tests/dovecot): started when not running, its one maildir filled by the tests.</summary>
Friend NotInheritable Class Pop3Server

    ''' <summary>
    ''' The account Account logs in with; the server started by Ensure has to accept this user and
    ''' password for any test here to connect.
    ''' </summary>
    Friend Const Port As Integer = 11110
    Friend Const User As String = "fenrevel"
    Friend Const Password As String = "letmein"
    ''' <summary>
    ''' Fill and Vanish write and delete files here directly, in its new and cur subfolders, so this
    ''' has to be the mailbox the server serves for User.
    ''' </summary>
    Private Const Maildir As String = "/tmp/fenrevel-pop3/mail/fenrevel"

    ''' <summary>
    ''' Counts the server as running if a TCP connect to the port succeeds. Any exception, such as a
    ''' refused connection, gives False. The probe connection is closed at once by the Using block.
    ''' </summary>
    Private Shared Function Listening() As Boolean
        Try
            Using Probe As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Starts dovecot by tests/dovecot/start.sh unless it listens already.</summary>
    Friend Shared Sub Ensure()
        ' When nothing listens, walks up from the test binaries' folder to the first ancestor that
        ' holds the start script in a subfolder of that name.
        If Listening() Then Return
        Dim Dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(Dir.FullName, "dovecot", "start.sh"))
            Dir = Dir.Parent
        End While
        ' Runs the script through bash without the shell, quoting the path so spaces survive. It
        ' waits at most 20 seconds, then asserts the port answers, so a slow or failed start fails
        ' here rather than in a later protocol call.
        Using Run As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Dir.FullName, "dovecot", "start.sh") & """") With {.UseShellExecute = False})
            Run.WaitForExit(20000)
        End Using
        Assert.True(Listening(), "dovecot is not listening on 127.0.0.1:" & Port)
    End Sub

    ''' <summary>Empties the server's mailbox and puts these messages in it, in order; gives their file names.</summary>
    Friend Shared Function Fill(ParamArray Messages As String()) As List(Of String)
        Ensure()
        ' Both new and cur are cleared, so messages the server moved to cur in earlier runs are
        ' gone too.
        For Each Old As String In Directory.GetFiles(Path.Combine(Maildir, "new")).Concat(Directory.GetFiles(Path.Combine(Maildir, "cur")))
            File.Delete(Old)
        Next
        Dim Names As New List(Of String)
        For I As Integer = 0 To Messages.Length - 1
            ' Builds a maildir-style name that does not repeat: whole seconds from the ticks
            ' (10,000,000 per second), the message index, and the first 8 hex digits of a fresh
            ' GUID.
            Dim Name As String = (DateTime.UtcNow.Ticks \ 10000000).ToString() & ".M" & I.ToString() & "P" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".fenrevel"
            ' Mail builds messages with LF endings; here they become CRLF, the line ending the
            ' mail protocol carries.
            File.WriteAllText(Path.Combine(Maildir, "new", Name), Messages(I).Replace(vbLf, vbCrLf))
            ' Back-dates each file by its distance from the end. With 2 messages the first is set
            ' 2 seconds ago and the second 1 second ago, so the argument order is also the order
            ' of the times.
            File.SetLastWriteTimeUtc(Path.Combine(Maildir, "new", Name), DateTime.UtcNow.AddSeconds(I - Messages.Length))
            Names.Add(Name)
        Next
        Return Names
    End Function

    ''' <summary>Takes a message away from the server behind its back.</summary>
    Friend Shared Sub Vanish(Name As String)
        ' Matches by name prefix in every subfolder, since a message the server has seen may sit
        ' in cur with maildir flags after its name.
        For Each Found As String In Directory.GetFiles(Maildir, Name & "*", SearchOption.AllDirectories)
            File.Delete(Found)
        Next
    End Sub

    ''' <summary>
    ''' Builds a plain-text message with LF endings, which Fill turns into CRLF. Extra is placed
    ''' just before Content-Type, so it has to end in its own LF. Each call gets a new Message-ID.
    ''' </summary>
    Friend Shared Function Mail(From As String, Subject As String, Optional Extra As String = "") As String
        Return "From: " & From & vbLf & "To: Me <fenrevel@mail.example>" & vbLf & "Subject: " & Subject & vbLf &
            "Date: Mon, 14 Dec 2026 09:00:00 +0000" & vbLf & "Message-ID: <" & Guid.NewGuid().ToString("N") & "@test.example>" & vbLf &
            Extra & "Content-Type: text/plain; charset=utf-8" & vbLf & vbLf & "Hello, this is " & Subject & "." & vbLf
    End Function

    ''' <summary>A saved mailbox in a new folder, pointed at the test server, with its password kept.</summary>
    Friend Shared Function Account(Optional Secret As String = Password) As MailAccount
        ' Each account gets its own scratch folder.
        Dim Made As New MailAccount(Path.Combine(Scratch(), "Mail")) With {
            .Host = "127.0.0.1", .Port = Port, .Ssl = False, .Username = User, .Address = "fenrevel@mail.example",
            .SpamAge = False, .SpamFeeds = False}
        ' Saves the account, then stores the password, then reads the account back from its
        ' folder, so the tests work on what was stored rather than on the object made here.
        Assert.True(Made.Save())
        Assert.True(Made.Remember(Secret))
        Return MailAccount.Read(Made.Root)
    End Function

End Class

Public Class Pop3Tests

    <Fact>
    Public Sub TransportListsSummarizesCollectsAndRemoves()
        Pop3Server.Fill(Pop3Server.Mail("Ann <ann@one.example>", "First"), Pop3Server.Mail("Bob <bob@two.example>", "Second"))
        Dim Port As IMailPort = Pop3Server.Account().Opened()
        Dim Uids As HashSet(Of String) = Port.Uids()
        Assert.Equal(2, Uids.Count)
        Dim All As List(Of MailSummary) = Port.Summaries(Nothing)
        ' Summaries come back in the order Fill gave the messages: Ann's first, then Bob's.
        Assert.Equal({"ann@one.example", "bob@two.example"}, All.Select(Function(S) S.FromAddress).ToArray())
        Assert.Equal("Second", All(1).Subject)
        Assert.True(All(0).MessageId <> "" AndAlso All(0).Bytes > 0 AndAlso Uids.Contains(All(0).Uid))
        ' Known uids are passed over.
        Assert.Equal("Second", Port.Summaries({All(0).Uid}).Single().Subject)
        Using Into As New MemoryStream()
            ' Collect writes the raw message into the stream and returns how many bytes it wrote.
            ' An unknown uid gives -1 instead.
            Dim Copied As Long = Port.Collect(All(1).Uid, Into)
            Assert.Equal(Into.Length, Copied)
            Assert.Contains("Subject: Second", Text.Encoding.UTF8.GetString(Into.ToArray()))
        End Using
        Assert.Equal(-1L, Port.Collect("no-such-uid", New MemoryStream()))
        ' Asked holds only the uids that were put to the server, so the unknown one is left out.
        ' Committed is True because the deletion took effect.
        Dim Gone As DeleteReport = Port.Remove({All(0).Uid, "no-such-uid"})
        Assert.True(Gone.Committed)
        Assert.Equal({All(0).Uid}, Gone.Asked.ToArray())
        ' Only the second message is left.
        Assert.Equal({All(1).Uid}, Port.Uids().ToArray())
    End Sub

    <Fact>
    Public Sub MarksTakeEffectOnlyWhenTheSessionEndsCleanly()
        Pop3Server.Fill(Pop3Server.Mail("Ann <ann@one.example>", "First"), Pop3Server.Mail("Bob <bob@two.example>", "Second"))
        Dim Port As IMailPort = Pop3Server.Account().Opened()
        Dim First As String = Port.Summaries(Nothing)(0).Uid
        ' Outside a session nothing can be marked.
        Assert.False(Port.Mark(First))
        Using Port.Session()
            Assert.True(Port.Mark(First))
            Assert.False(Port.Mark("no-such-uid"))
            ' Abandon before the session ends drops the mark, so both messages are still there
            ' afterwards.
            Port.Abandon()
        End Using
        Assert.Equal(2, Port.Uids().Count)
        Using Port.Session()
            ' Inside a session the live count and the lookup by uid both answer for the message
            ' marked earlier and then let go.
            Assert.Equal(2, Port.HostCount())
            Assert.Equal("First", Port.Identify(First).Subject)
            Assert.True(Port.Mark(First))
        End Using
        ' This session ends without Abandon, so the mark takes effect and First is deleted.
        Assert.False(Port.Uids().Contains(First))
        Assert.Equal(1, Port.Uids().Count)
    End Sub

End Class
