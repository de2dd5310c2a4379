''' <summary>An RSS/Atom source the client chose: a label and the address it comes from.</summary>
Public Class FeedSource
    ''' <summary>
    ''' Both properties start empty rather than Nothing.
    ''' </summary>
    Public Property Name As String = ""
    Public Property Url As String = ""
End Class
