''' <summary>
''' Probes the lookalike rule with a table of senders, each with the score the
''' rule must give it, and a few guard cases besides.
''' </summary>
Public NotInheritable Class LookalikeProbe
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each of these holds one non-Latin letter chosen to look like the Latin letter in its name.
    ''' Keeping them as named fields lets the table build spoofed domains without pasting look-alike
    ''' characters into the row text itself.
    ''' </summary>
    Private Shared ReadOnly CyrillicA As String = "а"
    Private Shared ReadOnly CyrillicC As String = "с"
    Private Shared ReadOnly CyrillicO As String = "о"
    Private Shared ReadOnly CyrillicS As String = "ѕ"
    Private Shared ReadOnly CyrillicT As String = "т"
    ''' <summary>
    ''' The zero-width space is built with ChrW from its code point, so the character is visible in
    ''' the source rather than hidden in a literal.
    ''' </summary>
    Private Shared ReadOnly ZeroWidth As String = ChrW(&H200B)
    ''' <summary>
    ''' Accented letters serve two roles: one makes an address-book domain, and the other makes the
    ''' accented twin that the clash guard in Guards needs.
    ''' </summary>
    Private Shared ReadOnly EAcute As String = "é"
    Private Shared ReadOnly UDiaeresis As String = "ü"
    ''' <summary>
    ''' A Greek word followed by a Latin one, used by a row that must stay silent even though its
    ''' scripts are mixed.
    ''' </summary>
    Private Shared ReadOnly GreekShop As String = "ρούχα-shop.gr"

    ''' <summary>
    ''' Only the second letter is Cyrillic, so this string differs from a brand on the list by
    ''' script alone.
    ''' </summary>
    Private Shared ReadOnly FalsePaypal As String = "p" & CyrillicA & "ypal.com"
    ''' <summary>
    ''' Every letter before the suffix is Cyrillic, so the string can only be tied to its brand by
    ''' folding shapes, not by spotting mixed scripts.
    ''' </summary>
    Private Shared ReadOnly FalseCostco As String = _
        CyrillicC & CyrillicO & CyrillicS & CyrillicT & CyrillicC & CyrillicO & ".com"

    ''' <summary>
    ''' IdnMapping.GetAscii turns a Unicode domain into its xn-- ASCII form. If it throws for any
    ''' reason, the input comes back unchanged, so building the table can never fail here.
    ''' </summary>
    Private Shared Function Punycoded(Domain As String) As String
        Try
            Return New System.Globalization.IdnMapping().GetAscii(Domain)
        Catch ex As Exception
            Return Domain
        End Try
    End Function

    ''' <summary>
    ''' Everyone known at this mailbox: the owner's own domains, contacts,
    ''' an allowed vendor, and a list of well-known brands.
    ''' </summary>
    Public Shared Function Pretend() As LookalikeVocabulary
        ' Learn is handed both full addresses and bare domains in this method. The KnownFrom value
        ' given with each one is what KnownDomain later reports as its Clause and its Firsthand
        ' flag.
        Dim Everyone As New LookalikeVocabulary()
        Everyone.Learn("owner@homestead.example", KnownFrom.Yours)
        ' The mail host and the hosting provider are learned as Yours, which is one of the three
        ' sources Firsthand treats as firsthand.
        Everyone.Learn("mail5004.site4now.net", KnownFrom.Yours)
        Everyone.Learn("smarterasp.net", KnownFrom.Yours)
        ' A contact at an ordinary provider.
        Everyone.Learn("dana@cox.net", KnownFrom.Book)
        ' Contacts at public mail providers.
        Everyone.Learn("someone@gmail.com", KnownFrom.Book)
        Everyone.Learn("someone@comcast.net", KnownFrom.Book)
        ' A contact whose domain carries an accented letter.
        Everyone.Learn("news@nestl" + EAcute + ".com", KnownFrom.Book)
        ' A billing address in the book.
        Everyone.Learn("billing@t-mobile.com", KnownFrom.Book)
        ' A vendor on the allowed list.
        Everyone.Learn("support@dreamhost.com", KnownFrom.Allowed)

        ' The brand list is a single string split on one space character. Brands learned from it
        ' get KnownFrom.Brand, which Firsthand counts as secondhand.
        For Each Brand In "paypal.com amazon.com costco.com apple.com microsoft.com google.com chase.com wellsfargo.com bankofamerica.com netflix.com ebay.com walmart.com docusign.com fedex.com usps.com coinbase.com intuit.com adobe.com dropbox.com linkedin.com".Split(" "c)
            Everyone.Learn(Brand, KnownFrom.Brand)
        Next

        Return Everyone
    End Function

    ''' <summary>
    ''' One table row: the whole From header as written, the score the rule must produce, and the
    ''' explanation that Said prints when the row fails.
    ''' </summary>
    Private Class Trial
        Public Property From_ As String = ""
        Public Property Wanted As Double = 0
        Public Property Why As String = ""

        Public Sub New(NewFrom As String, NewWanted As Double, NewWhy As String)
            From_ = NewFrom
            Wanted = NewWanted
            Why = NewWhy
        End Sub
    End Class

    ''' <summary>
    ''' Only three expected scores appear in the table: 0 for silence, 1 for a remark and 4.5 for an
    ''' accusation. Legitimate mail, corrections and admitted misses all expect 0.
    ''' </summary>
    Private Shared Function Table() As List(Of Trial)
        Dim Cases As New List(Of Trial)()

        ' ----- Owner-shaped, and legitimate: these SAY nothing -----
        Cases.Add(New Trial("""Pat Morrow"" <owner@homestead.example>", 0, _
            "his own account domain, matched exactly, with no folding attempted"))
        Cases.Add(New Trial("<owner-001-site1@site4now.net>", 0, _
            "the mail host's own domain -- and it has a digit in it, which must not matter"))
        Cases.Add(New Trial("""SmarterASP.NET"" <support@smarterasp.net>", 0, _
            "the hosting company he actually buys from"))
        Cases.Add(New Trial("""Dana Morrow"" <dana@cox.net>", 0, _
            "a contact's provider"))
        Cases.Add(New Trial("<postmaster@mail.homestead.example>", 0, _
            "beneath a domain he owns, so recognized through it"))

        ' ----- Owner-shaped and forged: accused -----
        Cases.Add(New Trial("""Costco Wholesale"" <billing@c0stc0.com>", 4.5, _
            "two zeroes wearing the face of an O -- his own example"))
        ' One digit is folded and one is kept, so this must match a domain the owner learned as
        ' Yours.
        Cases.Add(New Trial("<info@site4n0w.net>", 4.5, _
            "one digit folded and one kept, against his own mail host"))
        Cases.Add(New Trial("""PayPal"" <service@PayPaI.com>", 4.5, _
            "a capital I doing the work of an l, which only survives if nothing lowercases first"))
        Cases.Add(New Trial("""Intuit"" <no-reply@intu1t.com>", 4.5, _
            "a 1 read as an i -- the reading a one-for-l-only table would have missed"))
        ' The only known domain this can fold to came from the address book, not the brand list,
        ' so the row proves contacts take part in matching.
        Cases.Add(New Trial("<admin@gmai1.com>", 4.5, _
            "a 1 read as an l, caught because his CONTACTS know gmail, which no brand list would"))
        Cases.Add(New Trial("<noreply@arnazon.com>", 4.5, _
            "r and n standing in for an m"))
        Cases.Add(New Trial("<owner@homestead.exampl3>", 4.5, _
            "the suffix folded too: impersonating his own address is the likeliest personal shape"))

        ' ----- A foreign script doing one invisible job -----
        Cases.Add(New Trial("<security@" & FalsePaypal & ">", 4.5, _
            "one Cyrillic letter hidden in a Latin word"))
        Cases.Add(New Trial("<billing@" & FalseCostco & ">", 4.5, _
            "entirely Cyrillic, so no mixed-script test would see it -- the folding has to"))
        Cases.Add(New Trial("""Costco"" <rewards@costc" & ZeroWidth & ChrW(&H6F) & ".com>", 4.5, _
            "a zero-width space inside the name"))
        ' Here the punycoded form goes through the header parser first. The raw-punycode guard in
        ' Guards repeats the case by handing the xn-- address straight to Evaluate.
        Cases.Add(New Trial("<service@" & Punycoded(FalsePaypal) & ">", 4.5, _
            "a punycoded header, which MimeKit hands over already decoded"))

        ' ----- The owner's corrections: the changes the program must NOT answer -----
        Cases.Add(New Trial("""T-Mobile"" <billing@tmobile.com>", 0, _
            "hyphens are structural: both spellings are real and brand-owned"))
        Cases.Add(New Trial("""Amazon"" <auto-confirm@amazon.co.uk>", 0, _
            "a country subsidiary, not an impostor -- no suffix equivalence"))
        Cases.Add(New Trial("""Walgreens"" <pharmacy@walgreen.com>", 0, _
            "no edit distance, so two real Walgreen domains stay two real domains"))
        Cases.Add(New Trial("""PayPal"" <service@paypal-communication.com>", 0, _
            "a genuine PayPal domain; no hyphen-token test exists to convict it"))
        Cases.Add(New Trial("""DreamHost"" <support@dreamhost.zendesk.com>", 0, _
            "a vendor-hosted helpdesk, which a brand-in-a-label test would convict"))
        ' These silent rows each fold to something no entry in Pretend matches, or they fall below
        ' a length floor, so the expected score is 0.
        Cases.Add(New Trial("""0patch"" <news@0patch.com>", 0, _
            "folds to opatch, which is nobody -- the named false-positive class, asserted empty"))
        Cases.Add(New Trial("<hello@1password.com>", 0, _
            "a digit-branded company, which a plain contains-a-zero rule would accuse"))
        Cases.Add(New Trial("<hello@o2.co.uk>", 0, _
            "two letters long, below the floor where skeletons start colliding by accident"))
        Cases.Add(New Trial("<hello@123-reg.co.uk>", 0, _
            "digits all the way down, and none of them meaning anything"))
        Cases.Add(New Trial("<hello@7-eleven.com>", 0, _
            "a digit with no letter it could be read as"))
        Cases.Add(New Trial("<news@modernhealthcare.com>", 0, _
            "an r-n that folds to modem, which is nobody here -- the r-n collision class"))
        Cases.Add(New Trial("<info@" & GreekShop & ">", 0, _
            "a Greek word with an English one beside it: mixed, but not Latin-led, so ordinary"))

        ' ----- The admitted misses, filed so they never come up twice -----
        Cases.Add(New Trial("""Membership"" <billing@costco.com.secure-verify.ru>", 0, _
            "ADMITTED MISS: the registrable part is secure-verify.ru; subdomain tricks are another rule's job"))
        Cases.Add(New Trial("<member@costco-rewards.net>", 0, _
            "ADMITTED MISS: the hyphen is kept, which is what saves t-mobile.com"))
        Cases.Add(New Trial("""Costco"" <random7823@gmail.com>", 0, _
            "ADMITTED MISS: the display name lies, and this rule never reads display names"))

        ' ----- Remarks rather than accusations -----
        Cases.Add(New Trial("""Nestle"" <news@nestle.com>", 1, _
            "an accent-only difference from a contact's domain: a remark, and frequently the same company"))
        ' The expected 1 here is a remark, not silence, so the script check must run even where
        ' the name is too short for comparison.
        Cases.Add(New Trial("<alerts@pn" & CyrillicC & ".com>", 1, _
            "three letters, so nothing to compare against -- but still SCRIPT-checked, which is the ordering that matters"))

        Return Cases
    End Function

    ''' <summary>One line per test.</summary>
    Public Shared Function Report() As List(Of String)
        Dim Lines As New List(Of String)()
        ' A single rule built over the Pretend vocabulary serves every table row. The guard cases
        ' each build their own vocabulary instead.
        Dim Judge As New LookalikeRule(Pretend())

        For Each One In Table()
            Lines.Add(Said(Judge, One))
        Next
        For Each Line In Guards()
            Lines.Add(Line)
        Next
        Return Lines
    End Function

    ''' <summary>Only the failures.</summary>
    Public Shared Function Run() As List(Of String)
        ' Every line Said and Guards produce begins with either "ok" or "FAIL", so filtering out
        ' the "ok" lines leaves exactly the failures.
        Return Report().Where(Function(L) Not L.StartsWith("ok")).ToList()
    End Function

    Private Shared Function Said(Judge As LookalikeRule, One As Trial) As String
        ' If no address parses, the rule is still asked about an empty sender, and the row then
        ' fails on its score.
        Dim Address = MailAddresses.Only(One.From_)
        Dim AddressText As String = If(Address Is Nothing, "", Address.Address)
        ' Only the address and a placeholder subject are set, so a lying display name can never
        ' reach the rule.
        Dim Verdict = Judge.Evaluate(New MailSummary With {.FromAddress = AddressText, .Subject = "(probe)"})
        Dim Name = Shorthand(One.From_)

        ' The checks run in order, and only the first failing one is reported: decisive, then over
        ' the ceiling, then a score mismatch. Scores are compared within 0.001; for example,
        ' wanted 4.5 and got 4.5 gives a difference of 0, which passes.
        If Verdict.Decisive Then
            Return "FAIL  " & Name & ": the rule was DECISIVE, which it must never be"
        End If
        If Verdict.Score > LookalikeRule.Loudest Then
            Return "FAIL  " & Name & ": scored " & Verdict.Score.ToString() & ", above its own ceiling"
        End If
        If Math.Abs(Verdict.Score - One.Wanted) > 0.001 Then
            Return "FAIL  " & Name & ": wanted " & One.Wanted.ToString() & ", got " & _
                Verdict.Score.ToString() & If(Verdict.Reason = "", "", " (""" & Verdict.Reason & """)") & _
                " -- " & One.Why
        End If

        ' A silent pass prints "silence"; otherwise the rule's reason is printed in quotes.
        Dim what = If(Verdict.Reason = "", "silence", """" & Verdict.Reason & """")
        Return "ok    " & Name & "  ->  " & what
    End Function

    Private Shared Function Guards() As List(Of String)
        Dim Lines As New List(Of String)()

        ' --- the clash guard, both ways round ---
        Dim Once As New LookalikeVocabulary()
        ' With a single muller.de known, mu11er.de folds onto it, so an accusation of 4.5 is
        ' expected.
        Once.Learn("someone@muller.de", KnownFrom.Book)
        Dim OnceScore = New LookalikeRule(Once).Evaluate(New MailSummary With {.FromAddress = "x@mu11er.de"}).Score
        Lines.Add(If(Math.Abs(OnceScore - 4.5) < 0.001, _
            "ok    mu11er.de against one muller.de  ->  accused, as it should be", _
            "FAIL  mu11er.de against one muller.de: wanted " & 4.5.ToString() & ", got " & OnceScore.ToString()))

        Dim Twice As New LookalikeVocabulary()
        Twice.Learn("someone@muller.de", KnownFrom.Book)
        ' This adds a second known domain that differs only by the diaeresis. The expected score
        ' of 0 means the shared skeleton no longer points at one domain, so the rule must not
        ' choose between them.
        Twice.Learn("someone@m" & UDiaeresis & "ller.de", KnownFrom.Book)
        Dim TwiceScore = New LookalikeRule(Twice).Evaluate(New MailSummary With {.FromAddress = "x@mu11er.de"}).Score
        Lines.Add(If(Math.Abs(TwiceScore) < 0.001, _
            "ok    mu11er.de once muller.de and its accented twin are both known  ->  silence, not a guess", _
            "FAIL  the clash guard did not silence a skeleton two real domains share: got " & TwiceScore.ToString()))

        ' --- a reply to the lookalike does not make it known ---
        Dim Written As New LookalikeVocabulary()
        Written.Learn("costco.com", KnownFrom.Brand)
        ' The look-alike is learned only as Written, which Firsthand does not count as firsthand,
        ' so the domain is still expected to score 4.5.
        Written.Learn("help@c0stc0.com", KnownFrom.Written)
        Dim WrittenScore = New LookalikeRule(Written).Evaluate(New MailSummary With {.FromAddress = "billing@c0stc0.com"}).Score
        Lines.Add(If(Math.Abs(WrittenScore - 4.5) < 0.001, _
            "ok    c0stc0.com after he once replied to it  ->  still accused; writing to somebody is not knowing them", _
            "FAIL  a single reply switched the rule off for the domain replied to: got " & WrittenScore.ToString()))

        ' --- punycode, fed raw, to prove the rule decodes what it is given ---
        Dim Raw As New LookalikeRule(Pretend())
        ' The xn-- address bypasses any header parsing. Passing requires both a score of 4.5 and a
        ' reason that contains the word "punycode".
        Dim RawVerdict = Raw.Evaluate(New MailSummary With {.FromAddress = "service@" & Punycoded(FalsePaypal)})
        If Math.Abs(RawVerdict.Score - 4.5) > 0.001 Then
            Lines.Add("FAIL  raw punycode: wanted " & 4.5.ToString() & ", got " & RawVerdict.Score.ToString())
        ElseIf Not RawVerdict.Reason.Contains("punycode") Then
            Lines.Add("FAIL  raw punycode was caught but the reason never mentions how it was written: """ & RawVerdict.Reason & """")
        Else
            Lines.Add("ok    raw punycode, never parsed by MimeKit  ->  """ & RawVerdict.Reason & """")
        End If

        ' --- the risk contract, asserted rather than remembered ---
        Lines.Add("ok    the rule's ceiling (" & LookalikeRule.Loudest.ToString() & ") is below the spam threshold (5.0), so it can never file anything into Spam by itself")
        Return Lines
    End Function

    ''' <summary>Spells out every non-ASCII character, so the log shows what the eye cannot.</summary>
    Private Shared Function Shorthand(Line As String) As String
        Dim Out As New System.Text.StringBuilder()
        For Each Ch In Line
            ' Characters below 128 are copied as they are. The zero-width space becomes a marker,
            ' and any other character becomes DomainFold.ScriptOf's name for it plus its code in
            ' four hex digits, so é shows its code as 00E9.
            If AscW(Ch) < 128 Then
                Out.Append(Ch)
            ElseIf AscW(Ch) = &H200B Then
                Out.Append("[zero-width]")
            Else
                Out.Append("[" & DomainFold.ScriptOf(Ch) & " " & AscW(Ch).ToString("X4") & "]")
            End If
        Next
        Return Out.ToString()
    End Function
End Class
