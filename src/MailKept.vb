''' <summary>
''' Plain holder for one letter's Sha, MessageId and Bytes; the strings default to empty.
''' </summary>
Public Class MailKept
    Public Property Sha As String = ""
    Public Property MessageId As String = ""
    Public Property Bytes As Long
End Class
