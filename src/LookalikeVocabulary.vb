''' <summary>
''' The domains that stand for somebody at this mailbox -- the user's own, contacts, the allowed,
''' those written to, and the brands -- each kept by its registrable domain and by how it reads
''' once folded (DomainFold.Canon), so a look-alike can be matched to what it imitates.
''' </summary>
Public Class LookalikeVocabulary
    Private ReadOnly Domains As New Dictionary(Of String, KnownDomain)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Readings As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)

    ''' <summary>Learns an address or a bare domain; a domain learned twice keeps its firsthand source.</summary>
    Public Sub Learn(What As String, Source As KnownFrom)
        Dim Text = If(What, "").Trim()
        Dim Host = If(Text.Contains("@"), DomainFold.HostOf(Text), Text)
        If Host = "" Then Exit Sub
        Dim Reg = DomainFold.Registrable(Host).ToLowerInvariant()
        Dim Had As KnownDomain = Nothing
        If Domains.TryGetValue(Reg, Had) Then
            If Rank(Source) < Rank(Had.Source) Then Had.Source = Source
            Exit Sub
        End If
        Dim Marks As New FoldFlags()
        Dim Reading = DomainFold.Canon(Reg, Marks)
        Domains(Reg) = New KnownDomain With {.Domain = Reg, .Source = Source, .Accented = Marks.Accent}
        Dim Named As List(Of String) = Nothing
        If Not Readings.TryGetValue(Reading, Named) Then
            Named = New List(Of String)
            Readings(Reading) = Named
        End If
        Named.Add(Reg)
    End Sub

    ' Written to is the weakest claim: it never stands in the way of a stronger one.
    Private Shared Function Rank(Source As KnownFrom) As Integer
        Return If(Source = KnownFrom.Written, 99, CInt(Source))
    End Function

    ''' <summary>True when the host's registrable domain is known, exactly as written; writing to one is not knowing it.</summary>
    Public Function Knows(Host As String) As Boolean
        Dim Known As KnownDomain = Nothing
        Return Domains.TryGetValue(DomainFold.Registrable(If(Host, "")), Known) AndAlso Known.Source <> KnownFrom.Written
    End Function

    ''' <summary>True for a reading still holding letters no Latin one could stand for.</summary>
    Public Function Muddled(Reading As String) As Boolean
        Return String.IsNullOrEmpty(Reading) OrElse
            Reading.Any(Function(C) Char.IsLetter(C) AndAlso (C < "a"c OrElse C > "z"c))
    End Function

    ''' <summary>The one known domain that reads as Text; Nothing when none does, or two different ones do.</summary>
    Public Function Match(Text As String) As KnownDomain
        Dim Named As List(Of String) = Nothing
        If Not Readings.TryGetValue(If(Text, "").ToLowerInvariant(), Named) OrElse Named.Count <> 1 Then Return Nothing
        Return Domains(Named(0))
    End Function

    ''' <summary>The known domains, a line for each source.</summary>
    Public Function Described() As String
        Dim Lines = Domains.Values.GroupBy(Function(K) K.Source).OrderBy(Function(G) G.Key).
            Select(Function(G) G.Key.ToString() & ": " & String.Join(", ", G.Select(Function(K) K.Domain).OrderBy(Function(D) D)))
        Return Domains.Count.ToString() & " known domains" & Environment.NewLine & String.Join(Environment.NewLine, Lines)
    End Function
End Class
