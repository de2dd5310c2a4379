Imports System.Text

''' <summary>
''' An address-book Contact: a person, a company, or any other card.
''' A thin vCard-flavoured record with a deliberately small, opinionated
''' schema - a formatted name, a family/given/other/prefix/suffix name
''' decomposition, simple single-value properties, and lists for the
''' multi-valued ones.
''' </summary>
Public Class Contact
    Public Property Uid As String = ""             '  vCard UID, the stable identity (a URN)
    Public Sub New()
    End Sub
#Region "Fields"
    Public Property Kind As String = "individual"  '  vCard KIND: individual | org | group | location
    Public Property FormattedName As String = ""   '  FN - what the humans see ("Dr. Alice Smith")
    '  Structured name (vCard N): Family, Given, Additional, Prefix, Suffix.
    Public Property Family As String = ""
    Public Property Given As String = ""
    Public Property Additional As String = ""
    Public Property Prefix As String = ""
    Public Property Suffix As String = ""
    Public Property Nickname As String = ""
    Public Property Organization As String = ""    '  ORG, the first component
    Public Property Department As String = ""      '  ORG, the second component
    Public Property Title As String = ""           '  TITLE
    Public Property Role As String = ""            '  ROLE
    Public Property Birthday As String = ""        '  BDAY - near-free text
    Public Property Anniversary As String = ""     '  ANNIVERSARY - near-free text
    Public Property Gender As String = ""          '  GENDER
    Public Property Note As String = ""            '  NOTE - free text
    Public Property Photo As String = ""           '  PHOTO
    '  The portrait, in memory, for an editor: bytes plus MIME type.
    Public Property PhotoBytes As Byte() = Nothing
    Public Property PhotoType As String = ""       '  MIME type, e.g. "image/png"
    Public Property Revision As DateTime? = Nothing '  REV
#End Region

#Region "Lists"
    '  Multi-valued properties.  Each element of Phones, Emails and Urls is a
    '  (Value, Kinds, Preferred) record; Addresses and Extras are richer
    '  structures (see ContactAddress and ContactExtra).
    Public Property Phones As New List(Of ContactField)    '  TEL
    Public Property Emails As New List(Of ContactField)    '  EMAIL
    Public Property Addresses As New List(Of ContactAddress)   '  ADR
    Public Property Urls As New List(Of ContactField)      '  URL
    Public Property Categories As New List(Of String)      '  CATEGORIES
    Public Property Extras As New List(Of ContactExtra)    '  X-... vendor extensions and anything not modelled above
#End Region

    ''' <summary>
    ''' Where did this Contact come from?  Not a vCard field - it records
    ''' how the Contact was acquired.  Empty by default.
    ''' </summary>
    Public Property ReadFrom As String = ""
#Region "Derived names"
    ''' <summary>The name for lists and titles - formatted when present, otherwise composed.</summary>
    Public ReadOnly Property DisplayName As String
    Get
        ' The fallback order is formatted name, composed name, organisation, first email, first
        ' phone. The result is "" only when all of these are empty.
        If FormattedName.Trim() <> "" Then Return FormattedName.Trim()
        Dim Composed As String = ComposedName
        If Composed <> "" Then Return Composed
        If Organization.Trim() <> "" Then Return Organization.Trim()
        If Emails.Count > 0 Then Return Emails(0).Value
        If Phones.Count > 0 Then Return Phones(0).Value
        Return ""
    End Get
    End Property

    ''' <summary>The name composed from the structured components.</summary>
    Public ReadOnly Property ComposedName As String
    Get
        Dim Parts As New List(Of String)
        For Each P As String In {Prefix, Given, Additional, Family}
            If Not String.IsNullOrWhiteSpace(P) Then Parts.Add(P.Trim())
        Next
        Dim Result As String = String.Join(" ", Parts)
        ' A suffix follows a comma, e.g. "Dr Alice Smith, Jr."; on its own it stands alone.
        If Not String.IsNullOrWhiteSpace(Suffix) Then
            Result = If(Result = "", Suffix.Trim(), Result & ", " & Suffix.Trim())
        End If
        Return Result
    End Get
    End Property

    ''' <summary>A sort key: family name first, for people.</summary>
    Public ReadOnly Property SortName As String
    Get
        ' "Smith, Alice" for people. Contacts without a family name sort by DisplayName.
        If Family.Trim() <> "" Then Return If(Given.Trim() = "", Family.Trim(), Family.Trim() & ", " & Given.Trim())
        Return DisplayName
    End Get
    End Property

    Public ReadOnly Property IsOrganization As Boolean
    Get
        ' An org Kind, in any case, counts as an organisation. So does a card whose only name is
        ' an Organization.
        Return Kind.Equals("org", StringComparison.OrdinalIgnoreCase) OrElse
               (Family.Trim() = "" AndAlso Given.Trim() = "" AndAlso
                FormattedName.Trim() = "" AndAlso Organization.Trim() <> "")
    End Get
    End Property

    ''' <summary>
    ''' A slab of typed text - the thing an editor shows as "Name" - becomes
    ''' the name fields.  Prefix, Suffix and comma-style names are understood
    ''' where they are present; anything else is split as best we can.
    ''' </summary>
    Public Sub SetName(ByVal Typed As String)
        FormattedName = If(Typed, "").Trim()
        ' Every name part is cleared first, so parts from an earlier name never survive a shorter
        ' new one.
        Family = "" : Given = "" : Additional = "" : Prefix = "" : Suffix = ""
        If FormattedName = "" Then Return
        ' A comma means "Family, Given [Additional]". Prefixes and suffixes are not looked for in
        ' this form, and text after a second comma is dropped.
        If FormattedName.Contains(","c) Then
            '  Last, First [Additional]
            Dim Halves() As String = FormattedName.Split(","c)
            ' Halves has at least two elements here, because the text holds a comma.
            Family = Halves(0).Trim()
            Dim Rest() As String = Halves(1).Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If Rest.Length > 0 Then Given = Rest(0)
            If Rest.Length > 1 Then Additional = String.Join(" ", Rest.Skip(1))
            ' FormattedName is rebuilt in reading order, so "Smith, Alice Jane" becomes "Alice
            ' Jane Smith".
            FormattedName = ComposedName
            Return
        End If
        Dim Words As List(Of String) = FormattedName.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        ' The Count > 1 guard keeps a lone word such as "Dr" as the Given name rather than
        ' emptying the name.
        If Words.Count > 1 AndAlso IsPrefix(Words(0)) Then
            ' The word keeps its own spelling, dot included; only the test ignores the dot and
            ' case.
            Prefix = Words(0) : Words.RemoveAt(0)
        End If
        ' This runs after the prefix is taken, so "Dr. Alice Smith Jr." gives Prefix "Dr.", Suffix
        ' "Jr.", Given "Alice" and Family "Smith".
        If Words.Count > 1 AndAlso IsSuffix(Words(Words.Count - 1)) Then
            Suffix = Words(Words.Count - 1) : Words.RemoveAt(Words.Count - 1)
        End If
        If Words.Count = 1 Then
            Given = Words(0)
        ElseIf Words.Count >= 2 Then
            Given = Words(0)
            Family = Words(Words.Count - 1)
            If Words.Count > 2 Then Additional = String.Join(" ", Words.Skip(1).Take(Words.Count - 2))
        End If
    End Sub

    Private Shared Function IsPrefix(ByVal Word As String) As Boolean
        Dim W As String = Word.TrimEnd("."c).ToLowerInvariant()
        Return {"mr", "mrs", "ms", "miss", "dr", "prof", "rev", "sir", "dame", "hon", "capt", "col", "sgt", "lt"}.Contains(W)
    End Function
    Private Shared Function IsSuffix(ByVal Word As String) As Boolean
        Dim W As String = Word.TrimEnd("."c).ToLowerInvariant()
        Return {"jr", "sr", "ii", "iii", "iv", "esq", "phd", "md", "dds", "cpa"}.Contains(W)
    End Function
#End Region

#Region "Categories"
    ''' <summary>Does the Contact belong to this Category already?</summary>
    Public Function HasCategory(ByVal Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) Then Return False
        ' Both sides are compared trimmed and case-insensitively, so " work" and "Work" are the
        ' same Category.
        Return Categories.Any(Function(C) C.Equals(Name.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Record membership in a Category; returns false if already a member.</summary>
    Public Function AddCategory(ByVal Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) OrElse HasCategory(Name) Then Return False
        Categories.Add(Name.Trim())
        Return True
    End Function

    ''' <summary>Giving up a membership.</summary>
    Public Function RemoveCategory(ByVal Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) Then Return False
        Return Categories.RemoveAll(Function(C) C.Equals(Name.Trim(), StringComparison.OrdinalIgnoreCase)) > 0
    End Function

    ''' <summary>The Categories set from a comma-separated slab of typed text.</summary>
    Public Sub SetCategories(ByVal Typed As String)
        ' The list is replaced, not merged. Blank parts are skipped, and duplicates are dropped
        ' ignoring case, keeping the first spelling.
        Categories = New List(Of String)
        For Each Part As String In If(Typed, "").Split(","c)
            AddCategory(Part)
        Next
    End Sub

    Public ReadOnly Property CategoryList As String
    Get
        Return String.Join(", ", Categories)
    End Get
    End Property
#End Region

#Region "Contact details"
    Public ReadOnly Property MainPhone As String
    Get
        Return First(Phones)
    End Get
    End Property

    Public ReadOnly Property MainEmail As String
    Get
        Return First(Emails)
    End Get
    End Property

    Public ReadOnly Property MainUrl As String
    Get
        Return First(Urls)
    End Get
    End Property

    ''' <summary>The Address an editor shows when working with one Address at a time.</summary>
    Public ReadOnly Property MainAddress As ContactAddress
    Get
        If Addresses.Count = 0 Then Return Nothing
        ' Nothing when there are no Addresses; otherwise the preferred Address, or else the first.
        Return If(Addresses.FirstOrDefault(Function(A) A.Preferred), Addresses(0))
    End Get
    End Property

    Private Shared Function First(ByVal Fields As List(Of ContactField)) As String
        If Fields Is Nothing OrElse Fields.Count = 0 Then Return ""
        ' A Preferred entry wins; otherwise the first entry is used.
        Dim F As ContactField = If(Fields.FirstOrDefault(Function(P) P.Preferred), Fields(0))
        Return F.Value
    End Function

    ''' <summary>An editor changing a Contact's Contact details sets them from a line of typed values, separated by commas or semicolons.</summary>
    Public Sub SetPhones(ByVal Typed As String)
        Phones = Relisted(Phones, Typed)
    End Sub
    Public Sub SetEmails(ByVal Typed As String)
        Emails = Relisted(Emails, Typed)
    End Sub
    Public Sub SetUrls(ByVal Typed As String)
        Urls = Relisted(Urls, Typed)
    End Sub

    ''' <summary>
    ''' A typed value that matches an existing entry, ignoring case, reuses that entry, so its Kinds
    ''' and Preferred survive retyping. New values start with no kinds and are not preferred.
    ''' </summary>
    Private Shared Function Relisted(ByVal Had As List(Of ContactField), ByVal Typed As String) As List(Of ContactField)
        Dim Result As New List(Of ContactField)
        ' Commas and semicolons both separate values, so a single value cannot contain either.
        For Each T As String In If(Typed, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Value As String = T.Trim()
            If Value = "" Then Continue For
            Dim Existing As ContactField =
                Had.FirstOrDefault(Function(F) F.Value.Equals(Value, StringComparison.OrdinalIgnoreCase))
            Result.Add(If(Existing, New ContactField(Value, New String() {})))
        Next
        Return Result
    End Function

    ''' <summary>A phone number stripped of everything but its Digits, for two Contact details that look alike.</summary>
    Public Shared Function Digits(ByVal Phone As String) As String
        If Phone Is Nothing Then Return ""
        Dim SB As New StringBuilder()
        For Each C As Char In Phone
            ' Char.IsDigit also accepts Unicode decimal digits from other scripts, not only 0-9.
            If Char.IsDigit(C) Then SB.Append(C)
        Next
        Return SB.ToString()
    End Function

    ''' <summary>
    ''' Do the two Contacts have anything in common?  Probably the same
    ''' person when an Email or a Phone number matches.
    ''' </summary>
    Public Function SharesContactWith(ByVal Other As Contact) As Boolean
        If Other Is Nothing Then Return False
        ' Emails match ignoring case but are otherwise compared as typed, with no trimming.
        For Each E As ContactField In Emails
            If Other.Emails.Any(Function(O) O.Value.Equals(E.Value, StringComparison.OrdinalIgnoreCase)) Then Return True
        Next
        For Each P As ContactField In Phones
            Dim D As String = Digits(P.Value)
            ' The seven-digit floor stops short numbers and extensions from making unrelated
            ' Contacts match. Digits must match exactly: "+1 555 123 4567" gives "15551234567",
            ' which does not equal "5551234567".
            If D.Length >= 7 AndAlso Other.Phones.Any(Function(O) Digits(O.Value) = D) Then Return True
        Next
        Return False
    End Function
#End Region

#Region "Housekeeping"
    Public Shared Function NewUid() As String
        ' The result is "urn:uuid:" followed by a 36-character hyphenated GUID.
        Return "urn:uuid:" & System.Guid.NewGuid().ToString("D")
    End Function

    Public Function Clone() As Contact
        ' MemberwiseClone copies the strings and Revision. The lists and the photo are then
        ' replaced with fresh copies, so editing the clone never alters this Contact's lists or
        ' photo array.
        Dim C As Contact = DirectCast(MemberwiseClone(), Contact)
        C.Phones = Phones.Select(Function(F) New ContactField() With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList()
        C.Emails = Emails.Select(Function(F) New ContactField() With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList()
        C.Urls = Urls.Select(Function(F) New ContactField() With {.Kinds = New List(Of String)(F.Kinds), .Value = F.Value, .Preferred = F.Preferred}).ToList()
        C.Addresses = Addresses.Select(Function(A) New ContactAddress() With {.Kinds = New List(Of String)(A.Kinds), .Value = A.Value, .Preferred = A.Preferred,
            .PoBox = A.PoBox, .Extended = A.Extended, .Street = A.Street, .Locality = A.Locality, .Region = A.Region, .PostalCode = A.PostalCode, .Country = A.Country}).ToList()
        C.Categories = New List(Of String)(Categories)
        C.Extras = Extras.Select(Function(X) New ContactExtra() With {.Name = X.Name, .Parameters = X.Parameters, .Value = X.Value}).ToList()
        ' Without this, the clone would share the photo array with this Contact.
        If PhotoBytes IsNot Nothing Then C.PhotoBytes = DirectCast(PhotoBytes.Clone(), Byte())
        Return C
    End Function
#End Region

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class
