Imports System.Drawing.Imaging

Public Class ContactTests

    ''' <summary>
    ''' Tests compare the bytes of two calls, so they rely on a 4×4 blank PNG encoding the same way
    ''' each time.
    ''' </summary>
    Private Shared Function Png() As Byte()
        Using B As New Bitmap(4, 4), Stream As New MemoryStream()
            B.Save(Stream, ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    <Fact>
    Sub ContactListSavesLoadsSearchesAndKeepsPhotos()
        Dim Vcf As String = Path.Combine(Scratch(), "book", ContactList.FileName)
        Dim Book As New ContactList(Vcf)
        ' Loading from a file and folder that do not yet exist leaves an empty list.
        Book.Load()
        Assert.True(Book.IsEmpty)
        Dim Changes As Integer = 0
        AddHandler Book.Changed, Sub() Changes += 1
        Dim Ada As New Contact()
        Ada.SetName("Lovelace, Ada")
        Ada.Emails.Add(New ContactField("ada@example.org", "work"))
        Ada.SetCategories("Friends, Maths")
        ' Folded right where the emoji falls, the note must survive the file as it was.
        Ada.Note = New String("a"c, 67) & "😀 and 👍"
        Book.Add(Ada)
        Dim Bob As New Contact With {.FormattedName = "Bob Byte", .Organization = "Acme"}
        Bob.Phones.Add(New ContactField("+1 555 0100", "cell"))
        Bob.AddCategory("friends")
        Book.Add(Bob)
        Book.SetPhoto(Bob, Png())
        ' Two adds and one photo make three changes. The Load came before the handler was
        ' attached, so it does not count.
        Assert.Equal(3, Changes)
        ' The photo is kept under Images/, named by the Uid from its tenth character on.
        Assert.Equal("Images/" & Bob.Uid.Substring(9) & ".png", Bob.Photo)
        Book.Save()

        Dim Again As New ContactList(Vcf)
        Again.Load()
        Assert.Equal(2, Again.Count)
        ' The lookup still matches through angle brackets, a mailto: prefix and different letter
        ' case.
        Dim Read As Contact = Again.WithEmail("<mailto:ADA@example.org>")
        Assert.Equal("Ada Lovelace", Read.DisplayName)
        Assert.Equal(Ada.Note, Read.Note)
        ' This order is not alphabetical by DisplayName, which would put Ada first.
        Assert.Equal({"Bob Byte", "Ada Lovelace"}, Again.Sorted().Select(Function(C) C.DisplayName).ToArray())
        Assert.Equal({"Bob Byte"}, Again.Search("acme").Select(Function(C) C.DisplayName).ToArray())
        ' Everyone counts every contact, and the lower-case friends joins Friends, so it counts 2.
        Assert.Equal({"Everyone=2", "Friends=2", "Maths=1"}, Again.Categories().Select(Function(P) P.Key & "=" & P.Value).ToArray())
        ' The photo comes back from the Images folder beside the saved file.
        Assert.Equal(Png(), Again.PhotoBytesOf(Again.Find(Bob.Uid)))
        ' Export embeds the picture that the list keeps beside the file.
        Dim Exported As String = Path.Combine(Scratch(), "out.vcf")
        Again.Export(Again.Contacts, Exported)
        Assert.Contains("PHOTO:data:image/png;base64,", File.ReadAllText(Exported))
    End Sub

    <Fact>
    Sub ContactListMergesWithoutTakingAnythingAway()
        Dim Book As New ContactList(Path.Combine(Scratch(), ContactList.FileName))
        Dim Ada As New Contact With {.FormattedName = "Ada Lovelace", .Title = "Countess"}
        Ada.Emails.Add(New ContactField("ada@example.org"))
        Book.Add(Ada)
        ' The first card matches the existing contact by email despite its case, so it updates it.
        ' The second card is new. The third has no name, so it cannot be read.
        Dim Report As MergeReport = Book.Merge(
            "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Ada Lovelace" & vbCrLf & "TITLE:Engineer" & vbCrLf &
            "EMAIL:ADA@example.org" & vbCrLf & "TEL:+44 20 7946 0000" & vbCrLf & "END:VCARD" & vbCrLf &
            "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Charles Babbage" & vbCrLf & "END:VCARD" & vbCrLf &
            "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "NOTE:no name" & vbCrLf & "END:VCARD" & vbCrLf)
        Assert.Equal("1 added, 1 updated, 1 unreadable", Report.Summary)
        Assert.Equal(2, Book.Count)
        ' Merging only adds. The existing title stays, the missing phone is filled in, and the
        ' matching email is not added twice.
        Assert.Equal("Countess", Ada.Title)
        Assert.Equal("+44 20 7946 0000", Ada.MainPhone)
        Assert.Single(Ada.Emails)
        ' A picture kept beside another list's file is still found once its card is merged here.
        Dim Other As New ContactList(Path.Combine(Scratch(), ContactList.FileName))
        Dim Grace As New Contact With {.FormattedName = "Grace Hopper"}
        Other.Add(Grace)
        Other.SetPhoto(Grace, Png())
        Other.Save()
        ' The photo lives beside the other list's file, yet it is found here after MergeFile.
        Assert.Equal("1 added", Book.MergeFile(Other.FullPath).Summary)
        Assert.Equal(Png(), Book.PhotoBytesOf(Book.Find(Grace.Uid)))
    End Sub

    <Fact>
    Sub VCardReadsVersions21And30And40()
        Dim Photo As String = Convert.ToBase64String(Png())
        ' The first card ends its quoted-printable line with =, which joins it to the next line.
        ' The second card's PHOTO is folded, with a leading space on its continuation line. The
        ' third card escapes its comma, carries a tel: URI and puts the photo in a data: URI.
        Dim Cards As List(Of Contact) = VCard.Parse(
            "BEGIN:VCARD" & vbCrLf & "VERSION:2.1" & vbCrLf & "N:Doe;John;;Dr." & vbCrLf &
            "TEL;HOME;VOICE:555-1234" & vbCrLf &
            "NOTE;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8:Caf=C3=A9 =" & vbCrLf & "au lait" & vbCrLf & "END:VCARD" & vbCrLf &
            "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Jane Roe" & vbCrLf &
            "item1.EMAIL;TYPE=INTERNET,WORK:jane@example.org" & vbCrLf & "CATEGORIES:Friends,myContacts" & vbCrLf &
            "PHOTO;ENCODING=b;TYPE=PNG:" & Photo.Substring(0, 20) & vbCrLf & " " & Photo.Substring(20) & vbCrLf &
            "X-SKYPE:jane.roe" & vbCrLf & "END:VCARD" & vbCrLf &
            "BEGIN:VCARD" & vbCrLf & "VERSION:4.0" & vbCrLf & "UID:urn:uuid:1234" & vbCrLf & "KIND:org" & vbCrLf &
            "FN:Acme\, Inc." & vbCrLf & "TEL;TYPE=cell;PREF=1:tel:+1-555-0100" & vbCrLf &
            "ADR;TYPE=work:;;1 Main St;Springfield;;12345;USA" & vbCrLf &
            "PHOTO:data:image/png;base64," & Photo & vbCrLf & "REV:20240102T030405Z" & vbCrLf & "END:VCARD" & vbCrLf)
        Assert.Equal(3, Cards.Count)
        Assert.Equal({"2.1", "3.0", "4.0"}, Cards.Select(Function(C) C.ReadFrom).ToArray())
        Assert.Equal("Dr. John Doe", Cards(0).DisplayName)
        Assert.Equal("555-1234", Cards(0).MainPhone)
        Assert.Equal("Café au lait", Cards(0).Note)
        Assert.Equal("jane@example.org", Cards(1).MainEmail)
        ' Only Friends is kept from CATEGORIES; myContacts is dropped.
        Assert.Equal({"Friends"}, Cards(1).Categories.ToArray())
        Assert.Equal(Png(), Cards(1).PhotoBytes)
        Assert.Equal("X-SKYPE:jane.roe", Cards(1).Extras.Single().Line)
        Assert.Equal("Acme, Inc.", Cards(2).DisplayName)
        Assert.True(Cards(2).IsOrganization)
        Assert.True(Cards(2).Phones(0).Preferred)
        Assert.Equal("+1-555-0100", Cards(2).MainPhone)
        ' Locality is the fourth part of ADR, after two empty parts and the street.
        Assert.Equal("Springfield", Cards(2).MainAddress.Locality)
        Assert.Equal("png", Cards(2).PhotoType)
        Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), Cards(2).Revision.Value)
    End Sub

    <Fact>
    Sub VCardWritesVersion40ThatReadsBack()
        ' The name holds both a semicolon and a comma, which must be escaped on writing and
        ' unescaped on reading to come back equal.
        Dim Card As New Contact With {.Uid = Contact.NewUid(), .Kind = "org", .FormattedName = "Zoë; Co, Ltd",
                                      .Organization = "Zoë", .Department = "Sales", .Note = "Line one" & vbCrLf & "Line two 🎉",
                                      .Revision = New Date(2025, 5, 6, 7, 8, 9, DateTimeKind.Utc), .PhotoBytes = Png()}
        Card.Emails.Add(New ContactField("z@example.org", "work") With {.Preferred = True})
        Card.Addresses.Add(New ContactAddress With {.Street = "2 High St", .Locality = "Town", .Country = "UK"})
        Card.Extras.Add(New ContactExtra With {.Name = "X-SKYPE", .Value = "zoe"})
        Card.Categories.Add("Clients")
        Dim Text As String = VCard.Written({Card})
        Assert.StartsWith("BEGIN:VCARD" & vbCrLf & "VERSION:4.0" & vbCrLf, Text)
        ' Every written line must fit in 75 UTF-8 bytes once folded, the emoji in the note
        ' included.
        Assert.All(Text.Split({vbCrLf}, StringSplitOptions.None), Sub(L) Assert.InRange(System.Text.Encoding.UTF8.GetByteCount(L), 0, 75))
        Dim Back As Contact = VCard.Parse(Text).Single()
        Assert.Equal(Card.Uid, Back.Uid)
        Assert.Equal("org", Back.Kind)
        Assert.Equal(Card.FormattedName, Back.FormattedName)
        Assert.Equal("Sales", Back.Department)
        Assert.Equal(Card.Note, Back.Note)
        Assert.True(Back.Emails.Single().Preferred)
        Assert.Equal("Town", Back.Addresses.Single().Locality)
        Assert.Equal({"Clients"}, Back.Categories.ToArray())
        Assert.Equal("zoe", Back.Extras.Single().Value)
        Assert.Equal(Card.PhotoBytes, Back.PhotoBytes)
        ' The UTC revision must come back as the same moment.
        Assert.Equal(Card.Revision, Back.Revision)
    End Sub

End Class
