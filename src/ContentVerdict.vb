''' <summary>the content scorer's result: a plain box the scorer fills in and
''' the mailbox reads.</summary>
Public Class ContentVerdict

    ''' <summary>
    ''' until the scorer fills these in, the result reads as not a scam, with no reason and zero
    ''' points.
    ''' </summary>
    Public Property Scam As Boolean = False
    Public Property Reason As String = ""
    Public Property Points As Double = 0

    ''' <summary>the web addresses found in the body.</summary>
    Public Property Links As New List(Of String)

    Public Property Addresses As Integer = 0

End Class
