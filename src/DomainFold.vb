Imports System.Globalization
Imports System.Text

''' <summary>
''' Reads a mail domain the way the eye reads it: punycode decoded, invisible characters dropped,
''' compatibility letterforms and accents folded, letters of other scripts drawn like Latin ones
''' taken for those, all lower-cased. Each step that changes something says so in FoldFlags.
''' </summary>
Public NotInheritable Class DomainFold
    Private Sub New()
    End Sub

    ' Cyrillic and Greek small letters drawn like a Latin one, beside the Latin letter they pass for.
    Private Const Foreign As String = "аеорсхуіјѕԁһԛԝкмтвгпьӏαβεικνορτυχγωη"
    Private Const Latin As String = "aeopcxyijsdhqwkmtbrnblabeikvoptuxywn"

    ' Second-level labels under a country ending that are sold like endings of their own (co.uk, com.au).
    Private Shared ReadOnly SecondLevels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "co", "com", "net", "org", "gov", "edu", "ac", "or", "ne", "go", "gob", "mil", "ltd", "plc", "sch", "nic"}

    ' A letter as the name is drawn: how it reads, and what else it may be taken for ({text, swap}).
    Private Class Slot
        Public Text As String = ""
        Public ReadOnly Others As New List(Of String())
    End Class

    ''' <summary>The part after the "@", case kept; "" when there is no "@".</summary>
    Public Shared Function HostOf(Address As String) As String
        Dim A = If(Address, "").Trim().Trim("<"c, ">"c)
        Dim At = A.LastIndexOf("@"c)
        If At < 0 Then Return ""
        Return A.Substring(At + 1).Trim().TrimEnd("."c)
    End Function

    ''' <summary>The domain a host was bought as: its last two labels, or three under co.uk and the like.</summary>
    Public Shared Function Registrable(Host As String) As String
        Dim H = If(Host, "").Trim().TrimEnd("."c)
        Dim Labels = H.Split("."c)
        If Labels.Length <= 2 Then Return H
        Dim Keep = If(Labels(Labels.Length - 1).Length = 2 AndAlso SecondLevels.Contains(Labels(Labels.Length - 2)), 3, 2)
        Return String.Join(".", Labels.Skip(Labels.Length - Keep))
    End Function

    ''' <summary>The first label of a domain, punycode decoded.</summary>
    Public Shared Function FirstLabel(Domain As String) As String
        Return Decoded(If(Domain, ""), New FoldFlags()).Split("."c)(0)
    End Function

    ''' <summary>The canonical reading of a name, with what it took to get there set in Flags.</summary>
    Public Shared Function Canon(Text As String, Flags As FoldFlags) As String
        Return String.Concat(Slots(Text, If(Flags, New FoldFlags())).Select(Function(S) S.Text))
    End Function

    ''' <summary>
    ''' The readings of a registrable domain: the canonical one first, then those with digits and
    ''' look-alike letters read as the letters they stand for (0 as o, 1 as l or i, 3 as e, rn as m,
    ''' a capital I as l), fewest swaps first. Marks, as Canon left them for Reg, are not changed.
    ''' </summary>
    Public Shared Function Variants(Reg As String, Marks As FoldFlags) As List(Of FoldVariant)
        Dim Built As New List(Of FoldVariant) From {New FoldVariant("")}
        Dim Folds = 0
        For Each S In Slots(Reg, New FoldFlags())
            ' Only the first six foldable letters are tried, so a long run of digits stays cheap.
            Dim Choices = If(S.Others.Count > 0 AndAlso Folds < 6, S.Others, New List(Of String()))
            If Choices.Count > 0 Then Folds += 1
            Dim Grown As New List(Of FoldVariant)
            For Each V In Built
                Grown.Add(Extended(V, S.Text, Nothing))
                For Each C In Choices
                    Grown.Add(Extended(V, C(0), C(1)))
                Next
            Next
            Built = Grown
        Next
        Return Built.OrderBy(Function(V) V.Swaps.Count).ToList()
    End Function

    Private Shared Function Extended(V As FoldVariant, Piece As String, Swap As String) As FoldVariant
        Dim Out As New FoldVariant(V.Text & Piece)
        Out.Swaps.AddRange(V.Swaps)
        If Swap IsNot Nothing Then Out.Swaps.Add(Swap)
        Return Out
    End Function

    ''' <summary>The script other than Latin written inside a Latin-led label of the host, or "".</summary>
    Public Shared Function IntruderScript(Host As String) As String
        For Each Label In Decoded(If(Host, ""), New FoldFlags()).Split("."c)
            Dim Lead = ""
            For Each Ch In Label
                If Not Char.IsLetter(Ch) Then Continue For
                Dim Script = ScriptOf(Ch)
                If Lead = "" Then
                    Lead = Script
                ElseIf Lead = "Latin" AndAlso Script <> "Latin" Then
                    Return Script
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>The writing system a character belongs to; "Common" for digits, marks and signs.</summary>
    Public Shared Function ScriptOf(Ch As Char) As String
        Dim C = AscW(Ch)
        If Not Char.IsLetter(Ch) Then Return "Common"
        Select Case C
            Case < &H250, &H1E00 To &H1EFF, &H2C60 To &H2C7F, &HA720 To &HA7FF, &HFF21 To &HFF5A : Return "Latin"
            Case &H370 To &H3FF, &H1F00 To &H1FFF : Return "Greek"
            Case &H400 To &H52F, &H1C80 To &H1C8F, &H2DE0 To &H2DFF, &HA640 To &HA69F : Return "Cyrillic"
            Case &H530 To &H58F : Return "Armenian"
            Case &H590 To &H5FF : Return "Hebrew"
            Case &H600 To &H6FF, &H750 To &H77F : Return "Arabic"
            Case &HE00 To &HE7F : Return "Thai"
            Case &H10A0 To &H10FF : Return "Georgian"
            Case &H3040 To &H30FF : Return "Japanese"
            Case &H4E00 To &H9FFF : Return "Han"
            Case &HAC00 To &HD7AF : Return "Hangul"
            Case Else : Return "other"
        End Select
    End Function

    ' Every "xn--" label turned back into the letters it encodes.
    Private Shared Function Decoded(Text As String, Flags As FoldFlags) As String
        Dim Labels = Text.Split("."c)
        For I = 0 To Labels.Length - 1
            If Not Labels(I).StartsWith("xn--", StringComparison.OrdinalIgnoreCase) Then Continue For
            Try
                Labels(I) = New IdnMapping().GetUnicode(Labels(I))
                Flags.Puny = True
            Catch ex As Exception
            End Try
        Next
        Return String.Join(".", Labels)
    End Function

    ' The name split into what is drawn, the invisible left out; rn is one slot that may read m.
    Private Shared Function Slots(Text As String, Flags As FoldFlags) As List(Of Slot)
        Dim Seen As New StringBuilder()
        For Each Ch In Decoded(If(Text, "").Trim(), Flags)
            If CharUnicodeInfo.GetUnicodeCategory(Ch) = UnicodeCategory.Format OrElse AscW(Ch) = &H180E Then
                Flags.Invisible = True
                Dim Name = Unseen(Ch)
                If Not Flags.Hidden.Contains(Name) Then Flags.Hidden.Add(Name)
            Else
                Seen.Append(Ch)
            End If
        Next

        Dim Out As New List(Of Slot)
        Dim Drawn = StringInfo.GetTextElementEnumerator(Seen.ToString())
        While Drawn.MoveNext()
            Dim Element = CStr(Drawn.Current)
            Dim Compat = Element.Normalize(NormalizationForm.FormKC)
            If Compat <> Element.Normalize(NormalizationForm.FormC) Then Flags.Compatible = True
            Dim Read As New StringBuilder()
            For Each Ch In Compat.Normalize(NormalizationForm.FormD).ToLowerInvariant()
                If CharUnicodeInfo.GetUnicodeCategory(Ch) = UnicodeCategory.NonSpacingMark Then
                    Flags.Accent = True
                    Continue For
                End If
                Dim At = Foreign.IndexOf(Ch)
                If Char.IsLetter(Ch) AndAlso ScriptOf(Ch) <> "Latin" Then Flags.NonLatin = True
                If At >= 0 Then Flags.Swaps.Add(ScriptOf(Ch) & " " & Ch & " for " & Latin(At))
                Read.Append(If(At >= 0, Latin(At), Ch))
            Next
            Dim One As New Slot With {.Text = Read.ToString()}
            Select Case If(Element = "I", "I", One.Text)
                Case "I" : One.Others.Add({"l", "a capital I for l"})
                Case "0" : One.Others.Add({"o", "0 for o"})
                Case "1" : One.Others.Add({"l", "1 for l"}) : One.Others.Add({"i", "1 for i"})
                Case "3" : One.Others.Add({"e", "3 for e"})
            End Select
            If One.Text = "n" AndAlso Out.Count > 0 AndAlso Out(Out.Count - 1).Text = "r" Then
                Out(Out.Count - 1).Text = "rn"
                Out(Out.Count - 1).Others.Add({"m", "rn for m"})
            ElseIf One.Text <> "" Then
                Out.Add(One)
            End If
        End While
        Return Out
    End Function

    ' What a hidden character is called in a reason.
    Private Shared Function Unseen(Ch As Char) As String
        Select Case AscW(Ch)
            Case &H200B : Return "a zero-width space"
            Case &H200C : Return "a zero-width non-joiner"
            Case &H200D : Return "a zero-width joiner"
            Case &H2060 : Return "a word joiner"
            Case &HAD : Return "a soft hyphen"
            Case &HFEFF : Return "a byte-order mark"
            Case Else : Return "an invisible character (U+" & AscW(Ch).ToString("X4") & ")"
        End Select
    End Function
End Class
