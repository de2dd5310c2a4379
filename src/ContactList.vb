Option Explicit On
Option Strict On
Imports System.Text
Public Class ContactList

    ''' <summary>the name of our vCard file</summary>
    Public Const FileName As String = "MyContacts.vcf"

    ''' <summary>the name of the pictures folder</summary>
    Public Const ImagesFolderName As String = "Images"

    ''' <summary>the name of the category that includes all contacts</summary>
    Public Const Everyone As String = "Everyone"

    ''' <summary>Contents of our vCard file
    ''' </summary>
    Private _Contacts As New List(Of Contact)

    ''' <summary>The full path of the vCard file.</summary>
    Public ReadOnly Property FullPath As String = ""

    ''' <summary>Raised after the in-memory collection changes.
    ''' </summary>
    ''' <remarks>Never raised during Load or Save, so listeners that reload
    ''' the file settle in one pass. A listener that changes the list in
    ''' response will be notified once more—make handlers tolerant.</remarks>
    Public Event Changed()

    ''' <summary>Increments whenever the collection changes — a revision stamp that
    ''' lets a view cheaply know whether it is already current, and that its
    ''' cached address book is still good.</summary>
    Private _Revision As Integer = 0
    Public ReadOnly Property Revision As Integer
        Get
            Return Threading.Volatile.Read(_Revision)
        End Get
    End Property

    Private Sub Announce()
        Threading.Interlocked.Increment(_Revision)
        RaiseEvent Changed()
    End Sub

    ''' <summary>Serializes write operations (Save, Merge) so two calls never both
    ''' work from the same snapshot and double up a file replacement.
    ''' Mutating the contact list itself is the caller's job, as it is for any
    ''' List(Of T) — this lock guards only against a file being written twice.</summary>
    Private ReadOnly Writing As New Object

    Public Sub New(ByVal NewPath As String)
        FullPath = If(NewPath, "")
    End Sub

    ''' <summary>the contents of our vCard list, read-only</summary>
    Public ReadOnly Property Contacts As IReadOnlyList(Of Contact)
        Get
            Return _Contacts
        End Get
    End Property

    ''' <summary>how many entries are in our vCard list</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _Contacts.Count
        End Get
    End Property

    ''' <summary>where a contact list keeps the pictures of the people in it,
    ''' given the path of the .vcf itself. A static helper: where a card's
    ''' picture lives is arithmetic on the path, and a caller that merely asks
    ''' can find out without loading a whole list.</summary>
    Public Shared Function ImagesFolderFor(ByVal ListPath As String) As String
        If String.IsNullOrEmpty(ListPath) Then Return ""
        Return IO.Path.Combine(IO.Path.GetDirectoryName(ListPath), ImagesFolderName)
    End Function

    ''' <summary>the Images folder beside this list's .vcf</summary>
    Public ReadOnly Property ImagesFolder As String
        Get
            Return ImagesFolderFor(FullPath)
        End Get
    End Property

    ''' <summary>does FullPath NAME a list file? The extension counts; the
    ''' content is Sniffed's problem. A missing or empty path names nothing.</summary>
    Public Shared Function IsVCard(ByVal FullPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            Dim Ext As String = IO.Path.GetExtension(FullPath).ToLowerInvariant
            Return Ext = ".vcf" OrElse Ext = ".vcard"
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>does FullPath point to an actual vCard file — the file exists
    ''' and begins with a BEGIN:VCARD line?</summary>
    Public Shared Function Sniffed(ByVal FullPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            If Not IO.File.Exists(FullPath) Then Return False
            Using Reader As New IO.StreamReader(FullPath, Encoding.UTF8, True)
                Dim Buffer(15) As Char
                Dim Read As Integer = Reader.Read(Buffer, 0, Buffer.Length)
                Return New String(Buffer, 0, Read).TrimStart.StartsWith("BEGIN:VCARD", StringComparison.OrdinalIgnoreCase)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>makes sure a list's folders exist and returns ListPath —
    ''' or "" if this goes wrong.</summary>
    Public Shared Function Ready(ByVal ListPath As String) As String
        Try
            If String.IsNullOrEmpty(ListPath) Then Return ""
            Dim Folder As String = IO.Path.GetDirectoryName(ListPath)
            If Folder <> "" AndAlso Not IO.Directory.Exists(Folder) Then
                IO.Directory.CreateDirectory(Folder)
            End If
            ' an empty file is a valid, empty list
            If Not IO.File.Exists(ListPath) Then _
                IO.File.WriteAllText(ListPath, "", New UTF8Encoding(False))
            Return ListPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>does the list have no contacts in it?</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _Contacts.Count = 0
        End Get
    End Property

    ''' <summary>Replaces the in-memory collection with reloaded values</summary>
    ''' <remarks>Silent by design: no Changed event, so a listener that reloads
    ''' the file and renders in a Changed handler settles in one pass instead
    ''' of looping.</remarks>
    Public Sub Load()
        _Contacts = VCard.ReadFile(FullPath)
        Threading.Interlocked.Increment(_Revision)

        ' Every card gets a uid, embedded pictures move into the Images folder
        ' beside the .vcf, and what we do not keep is cleared. If anything
        ' changed, the file is saved again.
        Dim Repaired As Integer = 0
        For Each Card As Contact In _Contacts
            If Card.Uid = "" Then
                Card.Uid = Contact.NewUid()
                Repaired += 1
            End If
            If HousePhoto(Card) Then Repaired += 1
            If Tidied(Card) Then Repaired += 1
        Next
        If Repaired > 0 Then Save()
    End Sub

    ''' <summary>Clears the system categories from a card, and the
    ''' X-ABLABEL/X-ABADR extras. Returns whether anything was removed.</summary>
    Private Shared Function Tidied(ByVal Card As Contact) As Boolean
        Dim Cleared As Integer = Card.Categories.RemoveAll(AddressOf VCard.IsSystemCategory)
        Return Cleared + Card.Extras.RemoveAll(Function(X) X.Name.Equals("X-ABLABEL", StringComparison.OrdinalIgnoreCase) _
                           OrElse X.Name.Equals("X-ABADR", StringComparison.OrdinalIgnoreCase)) > 0
    End Function

    Public Sub Save()
        SyncLock Writing
            Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
            If Folder <> "" AndAlso Not IO.Directory.Exists(Folder) Then
                IO.Directory.CreateDirectory(Folder)
            End If
            Dim Temp As String = FullPath & ".writing"
            IO.File.WriteAllText(Temp, VCard.Written(_Contacts, Nothing), New UTF8Encoding(False))
            If IO.File.Exists(FullPath) Then
                IO.File.Replace(Temp, FullPath, Nothing)
            Else
                IO.File.Move(Temp, FullPath)
            End If
        End SyncLock
    End Sub

    ''' <summary>Marks this card as changed right now.</summary>
    Public Sub Touch(ByVal Card As Contact)
        If Card Is Nothing Then Return
        Card.Revision = DateTime.UtcNow
        Announce()
    End Sub

    ''' <summary>Finds the card with that exact uid in our list, or
    ''' nothing if not found</summary>
    Public Function Find(ByVal Uid As String) As Contact
        If String.IsNullOrEmpty(Uid) Then Return Nothing
        Return _Contacts.FirstOrDefault(Function(C) C.Uid.Equals(Uid, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Adds a card to our contact list</summary>
    Public Sub Add(ByVal Card As Contact)
        If Card Is Nothing Then Return
        If Card.Uid = "" Then Card.Uid = Contact.NewUid()
        If Not Card.Revision.HasValue Then Card.Revision = DateTime.UtcNow
        HousePhoto(Card)
        _Contacts.Add(Card)
        Announce()
    End Sub

    ''' <summary>Removes one card</summary>
    ''' <remarks>Matches the list's own by identity (Find or the record found in Contacts).
    ''' Removes the match and announces if it was there.</remarks>
    Public Function Remove(ByVal Card As Contact) As Boolean
        If Card Is Nothing OrElse Not _Contacts.Remove(Card) Then Return False
        DropPhoto(Card)
        Announce()
        Return True
    End Function

    ''' <summary>Removes each of these cards from the list. Cards not in the
    ''' list are skipped; Changed is raised once, only if any card left.</summary>
    ''' <returns>How many were removed.</returns>
    Public Function Remove(ByVal Cards As IEnumerable(Of Contact)) As Integer
        Dim Removed As Integer = 0
        For Each Card As Contact In If(Cards, Array.Empty(Of Contact)()).ToList
            If _Contacts.Remove(Card) Then
                DropPhoto(Card)
                Removed += 1
            End If
        Next
        If Removed > 0 Then Announce()
        Return Removed
    End Function

    ''' <summary>Returns the contact holding this address, or Nothing.
    ''' An address in angle brackets or with a mailto: prefix is stripped
    ''' before the lookup.</summary>
    Public Function WithEmail(ByVal Address As String) As Contact
        Dim Bare As String = FenreVel.ContactList.Bare(Address)
        If Bare = "" Then Return Nothing
        Dim C As Contact = Nothing
        Emails().TryGetValue(Bare, C)
        Return C
    End Function

    ''' <summary>Reduces an email address to compare-able form.</summary>
    Private Shared Function Bare(ByVal Address As String) As String
        Dim Text As String = (If(Address, "")).Trim.Trim("<"c, ">"c).Trim
        If Text.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then
            If Text.Length > 7 Then Text = Text.Substring(7).Trim Else Text = ""
        End If
        Return Text
    End Function

    ''' <summary>Holds every lookup address cached by the last call until the
    ''' list changes.</summary>
    Private AddressBook As Dictionary(Of String, Contact) = Nothing
    Private AddressBookRevision As Integer = -1
    Private AddressBookCount As Integer = -1
    Private ReadOnly Addressing As New Object

    ''' <summary>The built address book, rebuilt only when the list changes.</summary>
    Private Function Emails() As Dictionary(Of String, Contact)
        SyncLock Addressing
            Dim Now As Integer = Revision
            If AddressBook IsNot Nothing AndAlso AddressBookRevision = Now AndAlso
                    AddressBookCount = _Contacts.Count Then Return AddressBook
            Dim Built As Dictionary(Of String, Contact) = Nothing
            For Attempt As Integer = 1 To 4
                Try
                    Dim Map As New Dictionary(Of String, Contact)(StringComparer.OrdinalIgnoreCase)
                    For Each Card As Contact In _Contacts.ToArray
                        For Each Address As ContactField In Card.Emails.ToArray
                            Dim Bare As String = ContactList.Bare(Address.Value)
                            If Bare <> "" AndAlso Not Map.ContainsKey(Bare) Then Map(Bare) = Card
                        Next
                    Next
                    Built = Map : Exit For
                Catch ex As InvalidOperationException
                Catch ex As ArgumentException
                End Try
            Next
            If Built Is Nothing Then Return If(AddressBook, New Dictionary(Of String, Contact)(StringComparer.OrdinalIgnoreCase))
            AddressBook = Built
            AddressBookRevision = Now
            AddressBookCount = _Contacts.Count
            Return Built
        End SyncLock
    End Function

    ''' <summary>A fresh, alphabetical snapshot of the list.</summary>
    Public Function Sorted() As List(Of Contact)
        Return _Contacts.OrderBy(Function(C) C.SortName, StringComparer.CurrentCultureIgnoreCase).ToList
    End Function

    ''' <summary>The cards that match the text we are searching for, sorted.</summary>
    Public Function Search(ByVal Text As String) As List(Of Contact)
        Dim Wanted As String = If(Text, "").Trim
        If Wanted = "" Then Return Sorted()
        Return Sorted().Where(Function(C) ContactList.Matches(C, Wanted)).ToList
    End Function

    ''' <summary>Does the card match any text we are searching for?</summary>
    Private Shared Function Matches(ByVal Card As Contact, ByVal Wanted As String) As Boolean
        Dim Fields As New List(Of String) From {
            Card.DisplayName, Card.Nickname, Card.Organization,
            Card.Title, Card.Note, Card.CategoryList}
        Fields.AddRange(Card.Emails.Select(Function(F) F.Value))
        Fields.AddRange(Card.Phones.Select(Function(F) F.Value))
        Fields.AddRange(Card.Urls.Select(Function(F) F.Value))
        Fields.AddRange(Card.Addresses.Select(Function(A) A.OneLine))
        Return Fields.Any(Function(F) F IsNot Nothing AndAlso
                          F.IndexOf(Wanted, StringComparison.CurrentCultureIgnoreCase) >= 0)
    End Function

    ''' <summary>Returns a list of categories in our list with counts</summary>
    Public Function Categories() As List(Of KeyValuePair(Of String, Integer))
        Dim Counts As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim Names As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each Card As Contact In _Contacts
            For Each Name As String In Card.Categories
                If Not Counts.ContainsKey(Name) Then
                    Counts(Name) = 0
                    Names(Name) = Name
                End If
                Counts(Name) += 1
            Next
        Next
        Dim Result As New List(Of KeyValuePair(Of String, Integer))
        Result.Add(New KeyValuePair(Of String, Integer)(Everyone, _Contacts.Count))
        For Each Key As String In Counts.Keys.OrderBy(Function(N) N, StringComparer.CurrentCultureIgnoreCase)
            Result.Add(New KeyValuePair(Of String, Integer)(Names(Key), Counts(Key)))
        Next
        Return Result
    End Function

    ''' <summary>Merely a list of categories in our list by name</summary>
    Public Function CategoryNames() As List(Of String)
        Return Categories().Skip(1).Select(Function(P) P.Key).ToList
    End Function

    ''' <summary>Returns a list of cards in a category</summary>
    ''' <remarks>Everyone, blank, and no category at all mean every card.</remarks>
    Public Function InCategory(ByVal Name As String) As List(Of Contact)
        If String.IsNullOrWhiteSpace(Name) OrElse
                Name.Equals(Everyone, StringComparison.OrdinalIgnoreCase) Then Return Sorted()
        Return Sorted().Where(Function(C) C.HasCategory(Name)).ToList
    End Function

    ''' <summary>Adds a category to the selected contacts</summary>
    Public Function Categorize(ByVal Cards As IEnumerable(Of Contact), ByVal Name As String) As Integer
        Dim Changed As Integer = 0
        For Each Card As Contact In If(Cards, Array.Empty(Of Contact)())
            If Card.AddCategory(Name) Then
                Card.Revision = DateTime.UtcNow
                Changed += 1
            End If
        Next
        If Changed > 0 Then Announce()
        Return Changed
    End Function

    ''' <summary>removes a category from selected contacts</summary>
    Public Function Uncategorize(ByVal Cards As IEnumerable(Of Contact), ByVal Name As String) As Integer
        Dim Changed As Integer = 0
        For Each Card As Contact In If(Cards, Array.Empty(Of Contact)())
            If Card.RemoveCategory(Name) Then
                Card.Revision = DateTime.UtcNow
                Changed += 1
            End If
        Next
        If Changed > 0 Then Announce()
        Return Changed
    End Function

    ''' <summary>Merges cards from another vCard file. Each card is matched
    ''' against ours; matched cards fold in whatever we never had, and
    ''' nothing of ours is ever taken away.</summary>
    Public Function MergeFile(ByVal OtherPath As String) As MergeReport
        Return Merge(IO.File.ReadAllText(OtherPath, Encoding.UTF8), OtherPath)
    End Function

    Public Function Merge(ByVal Text As String, Optional ByVal FromPath As String = "") As MergeReport
        SyncLock Writing
            Return Merged(Text, FromPath)
        End SyncLock
    End Function

    Private Function Merged(ByVal Text As String, ByVal FromPath As String) As MergeReport
        Dim Report As New MergeReport
        Dim Incoming As List(Of Contact)
        Try
            Incoming = VCard.Parse(Text)
        Catch ex As Exception
            Report.Skipped = 1
            Return Report
        End Try
        For Each Card As Contact In Incoming
            If Card.DisplayName = "" AndAlso Card.Emails.Count = 0 AndAlso Card.Phones.Count = 0 Then
                Report.Skipped += 1
                Continue For
            End If
            ' A picture path relative to the other file resolves against that file's folder.
            If FromPath <> "" AndAlso Card.Photo <> "" AndAlso Not PhotoIsWeb(Card) Then Card.Photo = New ContactList(FromPath).PhotoPath(Card)
            Dim Home As Contact = Match(Card)
            If Home Is Nothing Then
                Add(Card)
                Report.Added += 1
            ElseIf Folded(Home, Card) Then
                Home.Revision = DateTime.UtcNow
                Report.Updated += 1
            Else
                Report.Unchanged += 1
            End If
        Next
        If Report.Added + Report.Updated > 0 Then Announce()
        Return Report
    End Function

    ''' <summary>Finds the contact in our list that matches an incoming one</summary>
    Public Function Match(ByVal Incoming As Contact) As Contact
        If Incoming Is Nothing Then Return Nothing
        If Incoming.Uid <> "" Then
            Dim FoundByUid As Contact = Find(Incoming.Uid)
            If FoundByUid IsNot Nothing Then Return FoundByUid
        End If
        Dim Name As String = Incoming.DisplayName
        If Name = "" Then Return _Contacts.FirstOrDefault(Function(C) C.SharesContactWith(Incoming))
        Dim SameName As List(Of Contact) = _Contacts.Where(Function(C) _
            C.DisplayName.Equals(Name, StringComparison.CurrentCultureIgnoreCase)).ToList
        If SameName.Count = 0 Then Return Nothing
        Dim Agreed As Contact = SameName.FirstOrDefault(Function(C) _
            C.SharesContactWith(Incoming))
        If Agreed IsNot Nothing Then Return Agreed
        If SameName.Count = 1 AndAlso Incoming.Emails.Count = 0 AndAlso
            Incoming.Phones.Count = 0 Then Return SameName(0)
        Return Nothing
    End Function

    ''' <summary>Merges an incoming card into the card we already own.</summary>
    Private Function Folded(ByVal Mine As Contact, ByVal Incoming As Contact) As Boolean
        Dim Changed As Boolean = Filled(Mine.FormattedName, Incoming.FormattedName, Sub(V) Mine.FormattedName = V)
        Changed = Filled(Mine.Family, Incoming.Family, Sub(V) Mine.Family = V) OrElse Changed
        Changed = Filled(Mine.Given, Incoming.Given, Sub(V) Mine.Given = V) OrElse Changed
        Changed = Filled(Mine.Additional, Incoming.Additional, Sub(V) Mine.Additional = V) OrElse Changed
        Changed = Filled(Mine.Prefix, Incoming.Prefix, Sub(V) Mine.Prefix = V) OrElse Changed
        Changed = Filled(Mine.Suffix, Incoming.Suffix, Sub(V) Mine.Suffix = V) OrElse Changed
        Changed = Filled(Mine.Nickname, Incoming.Nickname, Sub(V) Mine.Nickname = V) OrElse Changed
        Changed = Filled(Mine.Organization, Incoming.Organization, Sub(V) Mine.Organization = V) OrElse Changed
        Changed = Filled(Mine.Department, Incoming.Department, Sub(V) Mine.Department = V) OrElse Changed
        Changed = Filled(Mine.Title, Incoming.Title, Sub(V) Mine.Title = V) OrElse Changed
        Changed = Filled(Mine.Role, Incoming.Role, Sub(V) Mine.Role = V) OrElse Changed
        Changed = Filled(Mine.Birthday, Incoming.Birthday, Sub(V) Mine.Birthday = V) OrElse Changed
        Changed = Filled(Mine.Anniversary, Incoming.Anniversary, Sub(V) Mine.Anniversary = V) OrElse Changed
        Changed = Filled(Mine.Gender, Incoming.Gender, Sub(V) Mine.Gender = V) OrElse Changed
        Changed = Filled(Mine.Note, Incoming.Note, Sub(V) Mine.Note = V) OrElse Changed
        If Mine.Kind = "individual" AndAlso Incoming.Kind <> "individual" AndAlso Incoming.Kind <> "" Then
            Mine.Kind = Incoming.Kind
            Changed = True
        End If
        Changed = Listed(Of ContactField)(Mine.Phones, Incoming.Phones,
                                          Function(A, B) Contact.Digits(A.Value) = Contact.Digits(B.Value) _
                                          AndAlso Contact.Digits(A.Value) <> "") OrElse Changed
        Changed = Listed(Of ContactField)(Mine.Emails, Incoming.Emails,
                                          Function(A, B) A.Value.Equals(B.Value, StringComparison.OrdinalIgnoreCase)) OrElse Changed
        Changed = Listed(Of ContactField)(Mine.Urls, Incoming.Urls,
                                          Function(A, B) A.Value.Equals(B.Value, StringComparison.OrdinalIgnoreCase)) OrElse Changed
        Changed = Listed(Of ContactAddress)(Mine.Addresses, Incoming.Addresses,
                                          Function(A, B) A.OneLine.Equals(B.OneLine, StringComparison.CurrentCultureIgnoreCase)) OrElse Changed
        For Each Name As String In Incoming.Categories
            If Mine.AddCategory(Name) Then Changed = True
        Next
        For Each Extra As ContactExtra In Incoming.Extras
            If Not Mine.Extras.Any(Function(X) X.Name.Equals(Extra.Name, StringComparison.OrdinalIgnoreCase) _
                AndAlso X.Value = Extra.Value) Then
                Mine.Extras.Add(Extra)
                Changed = True
            End If
        Next
        If Mine.Photo = "" AndAlso Mine.PhotoBytes Is Nothing Then
            If Incoming.PhotoBytes IsNot Nothing Then
                Mine.PhotoBytes = Incoming.PhotoBytes
                Mine.PhotoType = Incoming.PhotoType
                HousePhoto(Mine)
                Changed = True
            ElseIf Incoming.Photo <> "" Then
                Mine.Photo = Incoming.Photo
                Changed = True
            End If
        End If
        Return Changed
    End Function

    ''' <summary>Sets a thing on a card only if ours is empty and the offered
    ''' value is not. Incoming data never removes or replaces a field we have.</summary>
    Private Shared Function Filled(ByVal Had As String, ByVal Offered As String,
        ByVal Setter As Action(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(Had) AndAlso Not String.IsNullOrWhiteSpace(Offered) Then
            Setter(Offered.Trim()) : Return True
        End If
        Return False
    End Function

    ''' <summary>Adds each incoming field to the list of ours that it does not have,
    ''' using the given test of "the same thing". Nothing already carried is replaced.</summary>
    Private Shared Function Listed(Of T As ContactField)(
        ByVal Had As List(Of T), ByVal Offered As List(Of T),
        ByVal Same As Func(Of T, T, Boolean)) As Boolean
        Dim Changed As Boolean = False
        For Each Field As T In Offered
            If Field.Value.Trim() = "" Then Continue For
            If Not Had.Any(Function(H) Same(H, Field)) Then
                Had.Add(Field) : Changed = True
            End If
        Next
        Return Changed
    End Function

    ''' <summary>where a picture of a contact is kept on disk. Relative picture
    ''' paths resolve against the folder of the .vcf. "" if there is none or
    ''' the picture is a web address.</summary>
    Public Function PhotoPath(ByVal Card As Contact) As String
        If Card Is Nothing OrElse Card.Photo = "" Then Return ""
        Dim Path As String = Card.Photo
        Try
            If Path.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                    Path.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return ""
            If Path.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then _
                Return New Uri(Path).LocalPath
            If IO.Path.IsPathRooted(Path) Then Return Path
            Return IO.Path.GetFullPath(IO.Path.Combine(
                IO.Path.GetDirectoryName(FullPath), Path.Replace("/"c, IO.Path.DirectorySeparatorChar)))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>is this card's photo a web address — something to fetch and
    ''' keep, never to write into.</summary>
    Public Shared Function PhotoIsWeb(ByVal Card As Contact) As Boolean
        If Card Is Nothing Then Return False
        Return Card.Photo.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               Card.Photo.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>gives a card a picture. An empty byte array clears it.</summary>
    Public Sub SetPhoto(ByVal Card As Contact, ByVal Bytes() As Byte,
                        Optional ByVal TypeWord As String = "")
        If Card Is Nothing Then Return
        DropPhoto(Card)
        If Bytes Is Nothing OrElse Bytes.Length = 0 Then
            Card.Photo = "" : Card.PhotoBytes = Nothing : Card.PhotoType = ""
        Else
            Card.PhotoBytes = Bytes
            Card.PhotoType = If(TypeWord = "", VCard.Sniffed(Bytes), TypeWord)
            HousePhoto(Card)
        End If
        Card.Revision = DateTime.UtcNow
        Announce()
    End Sub

    ''' <summary>reads a file from disk and gives the card those bytes</summary>
    Public Sub SetPhotoFile(ByVal Card As Contact, ByVal PicturePath As String)
        If Card Is Nothing OrElse String.IsNullOrEmpty(PicturePath) OrElse
           Not IO.File.Exists(PicturePath) Then Return
        SetPhoto(Card, IO.File.ReadAllBytes(PicturePath),
                 VCard.TypeWord(IO.Path.GetExtension(PicturePath).TrimStart("."c)))
    End Sub

    ''' <summary>gives this card a web address as its picture, the kind that
    ''' is held in the Photo and fetched when it is shown.</summary>
    Public Sub SetPhotoUrl(ByVal Card As Contact, ByVal Address As String)
        If Card Is Nothing Then Return
        DropPhoto(Card)
        Card.Photo = If(Address, "").Trim
        Card.PhotoBytes = Nothing : Card.PhotoType = ""
        Card.Revision = DateTime.UtcNow
        Announce()
    End Sub

    ''' <summary>the bytes of the card's picture, held in memory or on disk;
    ''' Nothing if there are none.</summary>
    Public Function PhotoBytesOf(ByVal Card As Contact) As Byte()
        If Card Is Nothing Then Return Nothing
        If Card.PhotoBytes IsNot Nothing Then Return Card.PhotoBytes
        Dim Path As String = PhotoPath(Card)
        Try
            If Path <> "" AndAlso IO.File.Exists(Path) Then Return IO.File.ReadAllBytes(Path)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>Moves an embedded photo into this list's images folder.</summary>
    Private Function HousePhoto(ByVal Card As Contact) As Boolean
        If Card.PhotoBytes Is Nothing OrElse Card.PhotoBytes.Length = 0 Then Return False
        If FullPath = "" Then Return False
        Try
            Dim Ext As String = If(Card.PhotoType = "", VCard.Sniffed(Card.PhotoBytes), Card.PhotoType)
            If Ext = "" Then Ext = "jpeg"
            Dim File_Ext As String = If(Ext = "jpeg", "jpg", Ext)
            Dim Folder As String = ImagesFolder
            If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
            If Card.Uid = "" Then Card.Uid = Contact.NewUid()
            Dim PhotoName As String = SafeName(Card.Uid) & "." & File_Ext
            IO.File.WriteAllBytes(IO.Path.Combine(Folder, PhotoName), Card.PhotoBytes)
            Card.Photo = ImagesFolderName & "/" & PhotoName
            Card.PhotoBytes = Nothing : Card.PhotoType = ""
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>this removes any existing photo file for the card
    ''' If the card's old photo was a pictures-folder file, that file goes away</summary>
    Private Sub DropPhoto(ByVal Card As Contact)
        Try
            If Card.Photo = "" OrElse PhotoIsWeb(Card) Then Return
            If Not Card.Photo.StartsWith(ImagesFolderName & "/",
                                         StringComparison.OrdinalIgnoreCase) Then Return
            Dim OldFile As String = PhotoPath(Card)
            If OldFile = "" Then Return
            Dim Base As String = IO.Path.GetFullPath(ImagesFolder)
            If Not Base.EndsWith(IO.Path.DirectorySeparatorChar) Then Base &= IO.Path.DirectorySeparatorChar
            OldFile = IO.Path.GetFullPath(OldFile)
            If Not OldFile.StartsWith(Base, StringComparison.OrdinalIgnoreCase) Then Return
            If IO.File.Exists(OldFile) Then IO.File.Delete(OldFile)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>turns a card's Uid into a safe file name.</summary>
    Private Shared Function SafeName(ByVal Uid As String) As String
        Dim Stem As String = Uid
        If Stem.StartsWith("urn:uuid:", StringComparison.OrdinalIgnoreCase) Then Stem = Stem.Substring(9)
        Dim Builder As New StringBuilder
        For Each C As Char In Stem
            If Char.IsLetterOrDigit(C) OrElse C = "-"c Then
                Builder.Append(C)
            ElseIf C = "_"c Then
                Builder.Append(C)
            Else
                Builder.Append("-"c)
            End If
        Next
        Dim Name As String = Builder.ToString.Trim("-"c)
        Return If(Name = "", Guid.NewGuid().ToString("D"), Name)
    End Function

    ''' <summary>Writes cards to a vCard file for taking things to a phone.
    ''' Pictures embed unless Embed is set to false — a portable file borrows
    ''' no neighbours. Only the cards you pass are exported.</summary>
    Public Function Export(ByVal Cards As IEnumerable(Of Contact), ByVal ToPath As String, Optional ByVal Embed As Boolean = True) As Integer
        Dim List As List(Of Contact) = If(Cards, Array.Empty(Of Contact)()).ToList
        Dim PhotosOf As Func(Of Contact, Byte()) = Nothing
        If Embed Then PhotosOf = Function(C) If(PhotoIsWeb(C), Nothing, PhotoBytesOf(C))
        IO.File.WriteAllText(ToPath, VCard.Written(List, PhotosOf), New UTF8Encoding(False))
        Return List.Count
    End Function
End Class
