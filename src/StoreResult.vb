''' <summary>
''' Holds the outcome of storing one message: whether it succeeded, where the file lives, its size,
''' hashes, identifiers, extracted text and any trouble.
''' </summary>
Public Class StoreResult
    Public Property Ok As Boolean = False
    Public Property RelativePath As String = ""
    Public Property Bytes As Long = 0
    Public Property Sha As String = ""
    Public Property MessageId As String = ""
    Public Property ThreadKey As String = ""
    Public Property HasAttachment As Boolean = False
    Public Property TextBody As String = ""
    Public Property Trouble As String = ""
    Public Property Already As Boolean = False
End Class
