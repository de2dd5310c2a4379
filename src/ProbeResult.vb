''' <summary>
''' The outcome of one connection test to a mail host
''' </summary>
Public Class ProbeResult
    Public Property Reached As Boolean = False        ' True when a connection answered at all
    Public Property Certified As Boolean = False      ' True when the certificate was good
    Public Property Greeting As String = ""           ' What was said when it was reached
    Public Property GoodFor As String = ""            ' A short word for what the certificate covers
    ''' <summary>
    ''' Left at the earliest Date when no certificate was read
    ''' </summary>
    Public Property Expires As Date                   ' When the certificate runs out
    Public Property Trouble As String = ""            ' A short word for what went wrong
    Public Property Instead As String = ""            ' The house shown in place of the one named, if it was not to be had
    Public ReadOnly Property Ok As Boolean
        Get
            ' Reached without a good certificate is not Ok
            Return Reached AndAlso Certified          ' Both times, the one that matters
        End Get
    End Property
End Class
