''' <summary>
''' Which mark a mail was caught by, and what was marked.
''' </summary>
Public Class SpamMarkHit
    Public Property Kind As SpamMark = SpamMark.Address

    ''' <summary>The address, the domain, or the phrase.</summary>
    Public Property What As String = ""

    ''' <summary>Words on why the mail was caught, for the user.</summary>
    Public ReadOnly Property Because() As String
        Get
            Select Case Kind
                Case SpamMark.Domain : Return $"{What} is a domain you marked as spam"
                Case SpamMark.Subject : Return $"the subject has ""{What}"" in it, which you marked as spam"
                Case Else : Return $"{What} is a sender you marked as spam"
            End Select
        End Get
    End Property
End Class

''' <summary>
''' The senders, domains and subject words the user has marked as spam,
''' kept in the settings.
''' </summary>
Public Class SpamMarks
    Private Const SectionName = "Spam"
    Private ReadOnly Store As Settings
    Private ReadOnly Senders, Places, Words As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(Marks As Settings)
        Store = Marks
        Recall()
    End Sub

    ''' <summary>Nothing is marked at all — the rule that asks steps out.</summary>
    Public ReadOnly Property Empty() As Boolean
        Get
            Return Senders.Count + Places.Count + Words.Count = 0
        End Get
    End Property

    ''' <summary>Names of one kind, for the user to see.</summary>
    Public Function Listed(Kind As SpamMark) As IEnumerable(Of String)
        Dim Found = Kept(Kind)
        ' The sort is lazy over the live set, so marks added before it's read show up.
        Return Found.OrderBy(Function(S) S)
    End Function

    Private Function Kept(Kind As SpamMark) As HashSet(Of String)
        Select Case Kind
            Case SpamMark.Domain : Return Places
            Case SpamMark.Subject : Return Words
            Case Else : Return Senders
        End Select
    End Function

    Private Shared Function KeyFor(Kind As SpamMark) As String
        Select Case Kind
            Case SpamMark.Domain : Return "Domains"
            Case SpamMark.Subject : Return "Subjects"
            Case Else : Return "Addresses"
        End Select
    End Function

    ''' <summary>
    ''' Marks one address, domain or phrase as spam, as Kind says, and saves
    ''' the settings. Gives yes for a new mark, no for one already on the
    ''' lists or one with nothing in it.
    ''' </summary>
    Public Function Accuse(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False

        Dim Clean = What.Trim()
        ' A domain is kept as given, not cut to its registrable part. "mail.site.example" covers
        ' only itself and its subdomains.
        If Kind = SpamMark.Domain AndAlso Clean.Contains("@") Then Clean = DomainFold.HostOf(Clean)   ' an address given for a domain is cut down to its host
        If Clean = "" Then Return False

        ' The semicolon divides the kept lists in the settings, so it can't be part of a mark.
        Clean = Clean.Replace(";", " ").Trim()
        If Clean = "" Then Return False
        ' A duplicate, in any case, saves nothing.
        If Not Kept(Kind).Add(Clean) Then Return False
        Persist(Kind)                                           ' saved, so the marking survives a restart
        Return True
    End Function

    ''' <summary>Unmarks it and saves the settings. Gives yes if it was on the lists.</summary>
    Public Function Excuse(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False
        ' This is only trimmed. Unlike Accuse, an address isn't cut to its host, so the mark must
        ' be named exactly as it's kept.
        If Not Kept(Kind).Remove(What.Trim()) Then Return False
        Persist(Kind)
        Return True
    End Function

    ''' <summary>
    ''' The user says this mail is fine: the mark that caught it — on the
    ''' sender's address, the domain or a phrase in the subject — comes off,
    ''' so the next one gets through. Gives back the mark taken off, or
    ''' nothing if no mark caught it.
    ''' </summary>
    Public Function Pardon(FromAddress As String, Subject As String) As SpamMarkHit
        ' Only the first mark found comes off, in Matched's order. A mail caught by both its
        ' sender and a phrase is still caught by the phrase next time.
        Dim Hit = Matched(FromAddress, Subject)
        If Hit Is Nothing Then Return Nothing
        Excuse(Hit.Kind, Hit.What)
        Return Hit
    End Function

    ''' <summary>
    ''' The mark that catches this mail, if any — first the address, then
    ''' the domain, then a phrase in the subject.
    ''' </summary>
    Public Function Matched(FromAddress As String, Subject As String) As SpamMarkHit
        Dim Sender = If(FromAddress, "").Trim()
        If Sender <> "" AndAlso Senders.Contains(Sender) Then Return New SpamMarkHit With {.Kind = SpamMark.Address, .What = Sender}

        If Sender <> "" AndAlso Places.Count > 0 Then
            Dim Host = DomainFold.HostOf(Sender)
            If Host <> "" Then
                ' The dot is needed: "site.example" covers "mail.site.example" but not
                ' "badsite.example". When two marks cover the host, which one is named follows set
                ' order and isn't fixed.
                For Each Name In Places                                    ' a marked domain covers its subdomains too
                    If String.Equals(Host, Name, StringComparison.OrdinalIgnoreCase) OrElse
                   Host.EndsWith("." & Name, StringComparison.OrdinalIgnoreCase) Then Return New SpamMarkHit With {.Kind = SpamMark.Domain, .What = Name}
                Next
            End If
        End If

        ' One marked phrase anywhere in the subject is enough for a hit.
        Dim Title = If(Subject, "")
        If Title <> "" Then
            For Each Name In Words
                ' This match is culture-aware, while the sets are ordinal. An empty phrase would
                ' match every subject, but Accuse and Recall never keep one.
                If Title.IndexOf(Name, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return New SpamMarkHit With {.Kind = SpamMark.Subject, .What = Name}
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The sender offered to the marks form as an address to mark.
    ''' </summary>
    Public Shared Function Suggested(FromAddress As String) As String
        Return If(FromAddress, "").Trim()
    End Function

    ''' <summary>
    ''' The sender's registrable domain, offered to the marks form as a
    ''' domain to mark; empty if the address has no host.
    ''' </summary>
    Public Shared Function SuggestedDomain(FromAddress As String) As String
        Dim Host = DomainFold.HostOf(If(FromAddress, ""))
        If Host = "" Then Return ""
        Return DomainFold.Registrable(Host)
    End Function

    ''' <summary>Reads the marks back from the settings, clearing them first.</summary>
    Private Sub Recall()
        ' The sets are cleared first, so a repeat read doesn't pile up. With no Store, the marks
        ' live only in memory.
        For Each Kind In {SpamMark.Address, SpamMark.Domain, SpamMark.Subject}
            Kept(Kind).Clear()
            If Store Is Nothing Then
                Continue For
            End If
            Try
                ' The split is on the ";" that Persist joins with.
                For Each Line In Store.GetValue(SectionName, KeyFor(Kind), "").Split(";"c)
                    Dim Name = Line.Trim()
                    If Name.Length > 0 Then Kept(Kind).Add(Name)
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>Writes the kept marks of one kind out, to the settings file.</summary>
    Private Sub Persist(Kind As SpamMark)
        If Store Is Nothing Then Return
        Try
            ' The marks are sorted, so the saved line doesn't shift with set order. A failed save
            ' is swallowed: the mark stays in memory and Accuse still answers yes.
            Store.SetValue(SectionName, KeyFor(Kind), String.Join(";", Kept(Kind).OrderBy(Function(S) S)))
            Store.Save(False)
        Catch ex As Exception
        End Try
    End Sub

End Class
