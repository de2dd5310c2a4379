''' <summary>vCard ADR property (RFC 6350 section 6.3.1).</summary>
Public Class ContactAddress
    Inherits ContactField

    ''' <summary>
    ''' Each component defaults to an empty string, and both formatters skip any component that is
    ''' empty, whitespace-only or Nothing.
    ''' </summary>
    Public Property PoBox As String = ""
    Public Property Extended As String = ""   ' Extended address (apartment, suite)
    Public Property Street As String = ""
    Public Property Locality As String = ""   ' City
    Public Property Region As String = ""
    Public Property PostalCode As String = ""
    Public Property Country As String = ""

    ''' <summary>Single-line formatted address, suitable for compact display.</summary>
    Public ReadOnly Property OneLine As String
        Get
            Dim parts As New List(Of String)
            ' Components appear in this fixed order, each trimmed, so Street "1 Main St", Locality
            ' "Springfield" and Country " US " give "1 Main St, Springfield, US".
            For Each p In {PoBox, Extended, Street, Locality, Region, PostalCode, Country}
                If Not String.IsNullOrWhiteSpace(p) Then parts.Add(p.Trim())
            Next
            Return String.Join(", ", parts)
        End Get
    End Property

    ''' <summary>Multi-line formatted address, suitable for display / mailing labels.</summary>
    Public ReadOnly Property Lines As String
        Get
            Dim sb As New Text.StringBuilder
            For Each p In {PoBox, Extended, Street}
                If Not String.IsNullOrWhiteSpace(p) Then sb.AppendLine(p.Trim())
            Next
            ' Locality, Region and PostalCode share one line joined by spaces; if all three are
            ' blank, the join is "" and no line is added.
            Dim cityLine = String.Join(" ", {Locality, Region, PostalCode}.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Select(Function(P) P.Trim))
            If cityLine <> "" Then sb.AppendLine(cityLine)
            If Not String.IsNullOrWhiteSpace(Country) Then sb.AppendLine(Country.Trim())
            ' TrimEnd drops the newline left by the last AppendLine, so an address with no
            ' components yields "".
            Return sb.ToString().TrimEnd()
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' OneLine is "" exactly when every component is blank.
            Return OneLine = ""
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return OneLine
    End Function
End Class
