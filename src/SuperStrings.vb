''' <summary>
''' Small text helpers.
''' </summary>
Public Module SuperStrings

    ''' <summary>
    ''' Removes one pair of Quote wrapping the whole text: "a b" gives a b, ""a"" gives "a".
    ''' Text not wrapped is returned as it is; Nothing gives "".
    ''' </summary>
    Public Function Dequote(ByVal Text As String, ByVal Quote As String) As String
        If Text Is Nothing Then Return ""
        If String.IsNullOrEmpty(Quote) Then Return Text
        If Text.Length >= 2 * Quote.Length AndAlso Text.StartsWith(Quote, StringComparison.Ordinal) AndAlso Text.EndsWith(Quote, StringComparison.Ordinal) Then
            Return Text.Substring(Quote.Length, Text.Length - 2 * Quote.Length)
        End If
        Return Text
    End Function

End Module
