Imports System.Net

''' <summary>A small web server on 127.0.0.1 for the tests, answering each path as Answer says (Nothing is 404).</summary>
Friend NotInheritable Class LocalServer : Implements IDisposable
    ''' <summary>
    ''' Closed by Dispose, which makes the blocked GetContext throw and ends the serving loop
    ''' through the empty Catch.
    ''' </summary>
    Private ReadOnly Listener As New HttpListener()
    Public ReadOnly Url As String
    ''' <summary>
    ''' The number of requests served so far, raised on the serving thread and read by tests to tell
    ''' whether a fetch happened.
    ''' </summary>
    Public Asked As Integer

    Public Sub New(Answer As Func(Of String, String))
        ' Port 0 lets the system choose a free port; the probe is stopped at once so the
        ' HttpListener can bind that port.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Url = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
        Probe.Stop()
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Dim Serving As New Threading.Thread(
            Sub()
                Try
                    While Listener.IsListening
                        Dim C = Listener.GetContext()
                        Threading.Interlocked.Increment(Asked)
                        ' The path alone, without the query, picks the answer.
                        Dim Body = Answer(C.Request.Url.AbsolutePath)
                        ' Nothing gives a 404 with an empty body.
                        If Body Is Nothing Then C.Response.StatusCode = 404
                        Dim Bytes = Text.Encoding.UTF8.GetBytes(If(Body, ""))
                        C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                        C.Response.Close()
                    End While
                Catch
                End Try
            End Sub) With {.IsBackground = True}
        Serving.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

''' <summary>The user's marks and allowlist in their INI files, the scam feeds, a body's content, addresses and bitcoin.</summary>
Public Class MarksTests

    <Fact>
    Public Sub SpamMarksAreKeptInTheirIniFile()
        Dim Ini = Path.Combine(Scratch(), "Zenratro Spam.ini")
        Dim Marks As New SpamMarks(New Settings(Ini))
        ' A new file holds no marks.
        Assert.True(Marks.Empty)
        Assert.True(Marks.Accuse(SpamMark.Address, " pest@nuisance.example "))
        ' An address already marked, differing only in case, is refused as a duplicate.
        Assert.False(Marks.Accuse(SpamMark.Address, "PEST@nuisance.example"))
        ' Given a whole address, the domain mark keeps only "spam.example", as the read-back below
        ' shows.
        Assert.True(Marks.Accuse(SpamMark.Domain, "anyone@spam.example"))
        Assert.True(Marks.Accuse(SpamMark.Subject, "act now"))
        ' A blank subject is refused.
        Assert.False(Marks.Accuse(SpamMark.Subject, "  "))

        ' Read back from the file by a new instance.
        Dim Again As New SpamMarks(New Settings(Ini))
        Assert.Equal({"spam.example"}, Again.Listed(SpamMark.Domain).ToArray())
        Assert.Equal(SpamMark.Address, Again.Matched("pest@nuisance.example", "hello").Kind)
        ' A subdomain of a marked domain matches, with a reason naming the domain.
        Dim Hit = Again.Matched("x@mail.spam.example", "")
        Assert.Equal(SpamMark.Domain, Hit.Kind)
        Assert.Equal("spam.example is a domain you marked as spam", Hit.Because)
        ' "badspam.example" only ends with the same letters and is not a subdomain, so it does not
        ' match.
        Assert.Null(Again.Matched("x@badspam.example", "hello"))
        ' Subject marks are found inside the subject regardless of case.
        Assert.Equal(SpamMark.Subject, Again.Matched("friend@ok.example", "Please ACT NOW").Kind)

        ' Pardon takes off the first mark that caught the mail, and only that one.
        Assert.Equal(SpamMark.Address, Again.Pardon("pest@nuisance.example", "act now").Kind)
        Assert.Equal(SpamMark.Subject, Again.Matched("pest@nuisance.example", "act now").Kind)
        ' Excusing a domain needs the domain itself; a whole address does not remove it.
        Assert.False(Again.Excuse(SpamMark.Domain, "x@spam.example"))
        Assert.True(Again.Excuse(SpamMark.Domain, "spam.example"))
        Dim Third As New SpamMarks(New Settings(Ini))
        Assert.Empty(Third.Listed(SpamMark.Address))
        Assert.Empty(Third.Listed(SpamMark.Domain))
        Assert.Equal({"act now"}, Third.Listed(SpamMark.Subject).ToArray())

        Assert.Equal("a@b.example", SpamMarks.Suggested(" a@b.example "))
        ' Keeps "shop.co.uk" rather than "co.uk", so two-part endings are treated as one.
        Assert.Equal("shop.co.uk", SpamMarks.SuggestedDomain("deals@mail.shop.co.uk"))
        ' Without an "@" there is no domain to suggest.
        Assert.Equal("", SpamMarks.SuggestedDomain("nobody"))
    End Sub

    <Fact>
    Public Sub AllowlistIsKeptInItsIniFile()
        Dim Ini = Path.Combine(Scratch(), "Zenratro Allowlist.ini")
        Dim Allowed As New Allowlist(New Settings(Ini))
        ' Stored trimmed and lowercased; the blank entry below is not added.
        Allowed.Add(" Friend@Example.com ")
        Allowed.Add("other@example.com")
        Allowed.Add("")
        Dim Again As New Allowlist(New Settings(Ini))
        Assert.True(Again.Contains("friend@example.com"))
        Assert.False(Again.Contains(""))
        ' Removal ignores case.
        Again.Remove("FRIEND@example.com")
        Assert.Equal({"other@example.com"}, New Allowlist(New Settings(Ini)).Items.ToArray())
    End Sub

    <Fact>
    Public Sub ScamFeedsRefreshFromASourceAndCatchALinkInABody()
        ' Serves two scam URLs at /feed.txt and a 404 for any other path.
        Using Server As New LocalServer(Function(P) If(P = "/feed.txt",
            "http://phish.example/login?id=7" & vbLf & "https://www.fake-bank.example/verify/" & vbLf, Nothing))
            Dim Folder = Scratch()
            Dim Feeds As New ScamFeeds(Folder, {New FeedSource With {.Name = "local", .Url = Server.Url & "feed.txt"}})
            Assert.True(Feeds.Refresh())
            Assert.Equal(2, Feeds.Count)
            Assert.True(Feeds.Listed("https://fake-bank.example/verify"))
            Assert.True(Feeds.Listed("http://phish.example/login?id=7"))
            ' A different path on a listed host is not listed.
            Assert.False(Feeds.Listed("http://phish.example/other"))

            ' A fresh copy on disk is read again without asking the server.
            Dim Before = Server.Asked
            Dim Later As New ScamFeeds(Folder, {New FeedSource With {.Name = "local", .Url = Server.Url & "feed.txt"}})
            Assert.True(Later.Refresh())
            ' The second instance reads the copy saved in the same folder, so the request count
            ' stays the same.
            Assert.Equal(Before, Server.Asked)

            ' A body linking to a listed site is a scam; one asking for bitcoin weighs points.
            Dim Mail = Path.Combine(Folder, "a.eml")
            File.WriteAllText(Mail, "From: a@b.example" & vbCrLf & "Subject: hi" & vbCrLf & vbCrLf &
                "Sign in at https://www.fake-bank.example/verify. Or pay 1A1zP1eP5QGefi2DMPTfTL5SLmv7DivfNa now." & vbCrLf)
            Dim Verdict = MailContent.Scan(Mail, True, Feeds)
            Assert.True(Verdict.Scam)
            ' The full stop after the link in the body is not part of the URL.
            Assert.Equal({"https://www.fake-bank.example/verify"}, Verdict.Links.ToArray())
            Assert.Equal(1, Verdict.Addresses)
            ' The listed link makes the message a scam, and one bitcoin address is found; together
            ' they give 5 points.
            Assert.Equal(5.0, Verdict.Points)
            ' Without content scanning and without feeds, the same mail is neither a scam nor
            ' weighed.
            Dim Quiet = MailContent.Scan(Mail, False, Nothing)
            Assert.False(Quiet.Scam)
            Assert.Equal(0.0, Quiet.Points)
        End Using
    End Sub

    <Fact>
    Public Sub MailAddressesParseAndWriteLines()
        Dim Line = """Dana Morrow"" <Dana@Cox.net>, group: pat@example.com;"
        ' Addresses come out lowercased, including the one inside the "group: ...;" list.
        Assert.Equal({"dana@cox.net", "pat@example.com"}, MailAddresses.Listed(Line).ToArray())
        ' The display name is the Key where there is one; otherwise the Key is the address itself.
        Assert.Equal("Dana Morrow", MailAddresses.Named(Line)(0).Key)
        Assert.Equal("pat@example.com", MailAddresses.Named(Line)(1).Key)
        Assert.Equal("dana@cox.net", MailAddresses.First(Line))
        Assert.Equal("", MailAddresses.First(""))
        ' Only keeps the address's original case and gives Nothing for a blank line.
        Assert.Equal("Dana@Cox.net", MailAddresses.Only(Line).Address)
        Assert.Null(MailAddresses.Only(" "))
        Dim Written = MailAddresses.Written({New KeyValuePair(Of String, String)("Dana Morrow", "dana@cox.net"),
                                             New KeyValuePair(Of String, String)("skip", " ")})
        ' The pair with a blank address is left out of the written line.
        Assert.Equal({"dana@cox.net"}, MailAddresses.Listed(Written).ToArray())
        Assert.Contains("Dana Morrow", Written)
    End Sub

    <Fact>
    Public Sub BitcoinAddressesAreFoundByShapeAndChecksum()
        Dim Text = "pay 1A1zP1eP5QGefi2DMPTfTL5SLmv7DivfNa or 3J98t1WpEZ73CNmQviecrnyiWrnqRhWNLy or " &
            "bc1qw508d6qejxtdg4y5r3zarvary0c5xw7kv8f3t4 or bc1p0xlxvlhemja6c4dqv22uapctqupfhlxm9h8z3k2e72q4k9hcz7vqzk5jj0, " &
            "not 1A1zP1eP5QGefi2DMPTfTL5SLmv7DivfNb nor x1A1zP1eP5QGefi2DMPTfTL5SLmv7DivfNa"
        ' Five strings have the right shape: the four real addresses and the one with its last
        ' character changed; the one preceded by "x" is not matched.
        Assert.Equal(5, BitcoinAddress.Looking(Text).Count)
        ' The checksum rejects the changed address, leaving four.
        Assert.Equal(4, BitcoinAddress.Found(Text).Count)
        Assert.False(BitcoinAddress.IsValid("1A1zP1eP5QGefi2DMPTfTL5SLmv7DivfNb"))
        ' A bech32 address is valid in upper case, but a single changed character breaks its
        ' checksum.
        Assert.True(BitcoinAddress.IsValid("BC1QW508D6QEJXTDG4Y5R3ZARVARY0C5XW7KV8F3T4"))
        Assert.False(BitcoinAddress.IsValid("bc1qw508d6qejxtdg4y5r3zarvary0c5xw7kv8f3t5"))
        Assert.False(BitcoinAddress.IsValid(""))
    End Sub

End Class
