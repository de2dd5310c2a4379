''' <summary>The spam filter through MailJudgment: each kind of sender, teaching, and the throwaway rule's ages.</summary>
Public Class SpamTests

    ' An account at homestead.example with a contact, an allowed sender and a marked one, kept in Folder.
    Private Shared Function Judging(Folder As String, Optional Self As Boolean = True) As MailJudgment
        ' SpamSelf decides what happens to mail that claims to be from the owner's own address
        ' when the host does not vouch for it.
        Dim Account As New MailAccount(Folder) With {.Address = "owner@homestead.example", .Host = "mail.homestead.example", .SpamSelf = Self}
        ' The allowlist and the spam marks go through Settings files at the account's paths in
        ' Folder. Every Judging on the same Folder builds them afresh.
        Dim Allowed As New Allowlist(New Settings(Account.AllowlistPath))
        Allowed.Add("friend@allowed.example")
        Dim Marks As New SpamMarks(New Settings(Account.SpamPath))
        Marks.Accuse(SpamMark.Address, "pest@taught.example")
        ' The contact book is a vCard file in the same folder.
        Dim Book As New ContactList(Path.Combine(Folder, "MyContacts.vcf"))
        Dim Dana As New Contact With {.FormattedName = "Dana Morrow"}
        Dana.Emails.Add(New ContactField("dana@cox.net"))
        Book.Add(Dana)
        ' Folder is also handed to MailJudgment; the teaching and age tests expect pardons and
        ' domain ages kept there to be found by a later Judging.
        Return New MailJudgment(Account, Book, Folder)
    End Function

    ' A hand-made summary, classified; the basket, score and reasons it got.
    Private Shared Function Judged(J As MailJudgment, From As String, Optional Verdict As String = "", Optional Bulk As Boolean = False) As String
        ' Verdict carries the host's authentication results as text for the filter to read; Bulk
        ' marks mail sent to a list.
        Dim M As New MailSummary With {.FromAddress = From, .Verdict = Verdict, .Subject = "hello", .Bulk = Bulk}
        J.Filter.Classify(M)
        ' Joins basket, score and reason with spaces. The invariant culture writes 4.5 rather than
        ' 4,5, and an empty reason leaves a trailing space, as in "Unknown 0 ".
        Return M.Basket.ToString() & " " & M.SpamScore.ToString(Globalization.CultureInfo.InvariantCulture) & " " & M.ScoreReason
    End Function

    <Fact>
    Public Sub JudgmentClassifiesEachKindOfSender()
        Dim J = Judging(Scratch())
        Assert.Equal("Inbox -1000 Allowlist: known sender", Judged(J, "friend@allowed.example"))
        ' A dmarc failure for the sender's domain overrides the allowlist and leaves a neutral 0.
        Assert.Equal("Unknown 0 Allowlist: friend@allowed.example is on your allowlist, but the host says this message was not really from them",
                     Judged(J, "friend@allowed.example", "mx.example; spf=pass; dmarc=fail header.from=allowed.example"))
        ' The own address: an empty verdict vouches for nothing, so it is spam while SpamSelf is on.
        Assert.Equal("Spam 1000 Own address: it says it is from you, and your host does not vouch that it was", Judged(J, "owner@homestead.example"))
        ' The address matches regardless of case, and spf, dkim and dmarc all pass for the owner's
        ' domain, so the mail is vouched for.
        Assert.Equal("Inbox -1000 Own address: from you, and your host vouches that it was",
                     Judged(J, "Owner@Homestead.example", "mx.homestead.example; spf=pass smtp.mailfrom=homestead.example; dkim=pass; dmarc=pass header.from=homestead.example"))
        Assert.Equal("Inbox -1000 Own address: from your own address, which you have said to let through",
                     Judged(Judging(Scratch(), False), "owner@homestead.example"))
        Assert.Equal("Inbox -1000 Contacts: in your contacts: Dana Morrow", Judged(J, "dana@cox.net"))
        ' A passing dkim for the contact's domain is enough even though spf fails.
        Assert.Equal("Inbox -1000 Contacts: in your contacts: Dana Morrow", Judged(J, "dana@cox.net", "mx; spf=fail; dkim=pass header.d=cox.net"))
        ' With spf failing for the contact's domain and no dkim, the contact no longer counts, and
        ' the score drops to 0.
        Assert.Equal("Unknown 0 Contacts: Dana Morrow is in your contacts, but the host says this message was not really from them",
                     Judged(J, "dana@cox.net", "mx; spf=fail smtp.mailfrom=cox.net; dkim=none"))
        Assert.Equal("Spam 1000 Marked: pest@taught.example is a sender you marked as spam", Judged(J, "pest@taught.example"))
        ' A domain written to look like a known brand scores 4.5, which still leaves it in
        ' Unknown.
        Assert.Equal("Unknown 4.5 Look-alike: paypa1.com is written to look like paypal.com -- 1 for l. paypal.com is on the known-brands list, and this is not it.",
                     Judged(J, "service@paypa1.com"))
        ' A single Cyrillic letter in the domain is caught and named in the reason.
        Assert.Equal("Unknown 4.5 Look-alike: paypal.com here is not paypal.com -- Cyrillic " & ChrW(&H430) & " for a. paypal.com is on the known-brands list, and this is not it.",
                     Judged(J, "service@p" & ChrW(&H430) & "ypal.com"))
        Assert.Equal("Unknown 3 Throwaway domain: a cheap ending (.top), nothing to unsubscribe from", Judged(J, "win@prize-draw.top"))
        ' The same .top domain sent as bulk mail scores 2 instead of 3 and loses the
        ' nothing-to-unsubscribe part.
        Assert.Equal("Unknown 2 Throwaway domain: a cheap ending (.top)", Judged(J, "news@prize-draw.top", "", True))
        Assert.Equal("Unknown 0 ", Judged(J, "someone@ordinary.example"))

        ' Vouched gives the reason a sender is trusted, or empty. The own address with no verdict
        ' is not vouched for, and a contact is vouched for only when dmarc passes.
        Assert.Equal("on your allowed list", J.Vouched("friend@allowed.example"))
        Assert.Equal("", J.Vouched("owner@homestead.example"))
        Assert.Equal("in your contacts: Dana Morrow", J.Vouched("dana@cox.net", "dmarc=pass"))
        Assert.Equal("", J.Vouched("dana@cox.net", "dmarc=fail"))
    End Sub

    <Fact>
    Public Sub TeachingMarksPardonsAndForgivesAndIsKept()
        Dim Folder = Scratch()
        Dim J = Judging(Folder)
        Dim Stranger As New MailSummary With {.FromAddress = "new@stranger.example"}
        ' Teaching True marks the sender. A fresh Judging over the same Folder still finds the
        ' mark, so marks are kept.
        J.Filter.Teach(Stranger, True)
        Assert.Equal("Spam 1000 Marked: new@stranger.example is a sender you marked as spam", Judged(Judging(Folder), "new@stranger.example"))
        ' Teaching False takes the mark away again.
        J.Filter.Teach(Stranger, False)
        Assert.Equal("Unknown 0 ", Judged(Judging(Folder), "new@stranger.example"))

        ' Mail from a look-alike the user says is fine forgives its domain, for good.
        J.Filter.Teach(New MailSummary With {.FromAddress = "service@paypa1.com"}, False)
        Assert.Equal("Unknown 0 ", Judged(Judging(Folder), "billing@paypa1.com"))
        ' Both domains taught as fine are pardoned, including stranger.example. They come back
        ' alphabetically here, not in the order they were taught.
        Assert.Equal({"paypa1.com", "stranger.example"}, Judging(Folder).Lookalikes.Pardoned.ToArray())
    End Sub

    <Fact>
    Public Sub ThrowawayWeighsADomainsAgeFromTheRegistry()
        ' A registration 10 days ago, plus an old last-changed event that the age must not be
        ' taken from.
        Dim Fresh = "{""events"":[{""eventAction"":""registration"",""eventDate"":""" &
            DateTime.UtcNow.AddDays(-10).ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture) & """},{""eventAction"":""last changed"",""eventDate"":""2001-01-01T00:00:00Z""}]}"
        ' The local server answers paths containing /fresh or /old; any other path gets Nothing.
        Using Server As New LocalServer(Function(P) If(P.Contains("/fresh"), Fresh,
            If(P.Contains("/old"), "{""events"":[{""eventAction"":""registration"",""eventDate"":""2001-05-01T00:00:00Z""}]}", Nothing)))
            Dim Folder = Scratch()
            Dim J = Judging(Folder)
            ' Domain ages are looked up at this local server.
            J.Ages.Registry = Server.Url & "domain/"
            ' No budget, no question: a cheap domain of unknown age.
            Assert.Equal("Unknown 3 Throwaway domain: a cheap ending (.top), nothing to unsubscribe from", Judged(J, "win@fresh-prize.top"))
            ' With no budget, no request is made at all.
            Assert.Equal(0, Server.Asked)

            ' Five domains are judged below, but only four requests reach the server, and the
            ' budget ends at 0.
            J.Ages.Budget = 4
            ' The registration 10 days ago adds 3 to the .top score's 3; the total of 6 puts the
            ' mail in Spam.
            Assert.Equal("Spam 6 Throwaway domain: a cheap ending (.top), nothing to unsubscribe from, a domain registered 10 days ago", Judged(J, "win@fresh-prize.top"))
            ' A domain registered long ago adds nothing, so its score stays at 3.
            Assert.Equal("Unknown 3 Throwaway domain: a cheap ending (.top), nothing to unsubscribe from", Judged(J, "sales@old-shop.top"))
            ' An ordinary .com scores nothing alone, but a registration 10 days ago gives it 3.
            Assert.Equal("Unknown 3 Throwaway domain: a domain registered 10 days ago", Judged(J, "hello@fresh-brand.com"))
            ' The server has no answer for this domain, so no age is added and the score is 0.
            Assert.Equal("Unknown 0 ", Judged(J, "hello@unheard.com"))
            Assert.Equal("Unknown 0 ", Judged(J, "news@fresh-list.com", "", True))
            Assert.Equal(0, J.Ages.Budget)
            Assert.Equal(4, Server.Asked)

            ' The ages are kept in the folder: a new judgment with no budget still knows them.
            Assert.Equal("Spam 6 Throwaway domain: a cheap ending (.top), nothing to unsubscribe from, a domain registered 10 days ago",
                         Judged(Judging(Folder), "win@fresh-prize.top"))
            ' No new request is made: the ages were read back from Folder.
            Assert.Equal(4, Server.Asked)
        End Using
    End Sub

    <Fact>
    Public Sub NewslettersAreBulkMailThatIsNoReceipt()
        ' A newsletter is bulk mail that is neither transactional nor has a receipt-like subject
        ' such as a shipping notice.
        Assert.True(MailKind.Newsletter(New MailSummary With {.Bulk = True, .Subject = "Our spring collection"}))
        Assert.False(MailKind.Newsletter(New MailSummary With {.Bulk = True, .Subject = "Your order has shipped"}))
        Assert.False(MailKind.Newsletter(New MailSummary With {.Bulk = True, .Transactional = True, .Subject = "News"}))
        ' The same subject without Bulk is not a newsletter.
        Assert.False(MailKind.Newsletter(New MailSummary With {.Subject = "Our spring collection"}))
    End Sub

End Class
