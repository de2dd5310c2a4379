''' <summary>one letter in the mail database – the index card, not the letter itself.</summary>
Public Class MailRow

    Public Property Id As Long
    Public Property Print As String = ""
    Public Property ServerUid As String = ""
    ''' <summary>
    ''' a new row starts in the inbox with empty strings, not Nothing, in its text fields.
    ''' </summary>
    Public Property Basket As MailBasket = MailBasket.Inbox
    Public Property Path As String = ""
    Public Property Present As Boolean = False
    Public Property FromName As String = ""
    Public Property FromAddress As String = ""
    Public Property ToLine As String = ""
    Public Property CcLine As String = ""
    Public Property Subject As String = ""
    Public Property Sent As Date
    Public Property Received As Date
    Public Property Bytes As Long

    ''' <summary>the marks of <see cref="MailMark"/> – read, answered, forwarded and so on.</summary>
    Public Property Flags As Integer
    Public Property SpamScore As Double
    Public Property SpamReason As String = ""
    ''' <summary>one of <see cref="HostState"/>.</summary>
    Public Property ServerState As Integer
    Public Property Filed As Date

    ReadOnly Property Read As Boolean
        Get
            ' only the Read bit matters here. Flags 5 (Read and Answered) gives True, and Flags 4
            ' gives False.
            Return (Me.Flags And MailMark.Read) <> 0
        End Get
    End Property
End Class
