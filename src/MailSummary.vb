''' <summary>
''' One message of interest in the mailbox.
''' </summary>
Public Class MailSummary

    ''' <summary>The message as it is displayed for confirmation.</summary>
    Public Property Print As String = ""

    ''' <summary>The server's ID for the message.</summary>
    Public Property Uid As String = ""

    ''' <summary>The server that holds the message.</summary>
    Public Property ServerIndex As Integer

    ''' <summary>The message's RFC 5322 Message-ID.</summary>
    Public Property MessageId As String = ""

    ''' <summary>The address that sent the message.</summary>
    Public Property FromAddress As String = ""

    ''' <summary>The display name on the sender.</summary>
    Public Property FromName As String = ""

    ''' <summary>The To recipients.</summary>
    Public Property ToLine As String = ""

    ''' <summary>The cc recipients.</summary>
    Public Property CcLine As String = ""

    ''' <summary>The bcc recipients.</summary>
    Public Property BccLine As String = ""

    ''' <summary>The message's subject.</summary>
    Public Property Subject As String = ""

    ''' <summary>The verdict reached on the message.</summary>
    Public Property Verdict As String = ""

    ''' <summary>Whether the message is bulk mail.</summary>
    Public Property Bulk As Boolean = False

    ''' <summary>Whether the message is transactional mail.</summary>
    Public Property Transactional As Boolean = False

    ''' <summary>The date of the message as stamped in the message.</summary>
    Public Property [Date] As Date

    ''' <summary>The date the server says the message came in on.</summary>
    Public Property Received As Date

    ''' <summary>The size of the message in bytes.</summary>
    Public Property Bytes As Long

    ''' <summary>Where the message is filed.</summary>
    Public Property Basket As MailBasket = FenreVel.MailBasket.Unknown

    ''' <summary>The score of suspicion that the message is spam.</summary>
    Public Property SpamScore As Double = 0.0

    ''' <summary>The reason for the message's score.</summary>
    Public Property ScoreReason As String = ""

    ''' <summary>Whether the verdict was decisive.</summary>
    Public Property Decisive As Boolean = False

    ''' <summary>The message body, read as text; Nothing if not read.</summary>
    Public Property BodyText As String = Nothing

    ''' <summary>Whether the body of the message has been read.</summary>
    Public ReadOnly Property HasBody As Boolean
        Get
            ' Only Nothing means the body was not read, so a body read as an empty string still
            ' counts as read.
            Return Me.BodyText IsNot Nothing
        End Get
    End Property

    ''' <summary>Whether the message can be deleted.</summary>
    Public ReadOnly Property Deletable As Boolean
        Get
            ' Only the server ID is checked, not ServerIndex or Basket. The VB string comparison
            ' treats Nothing like "", so a Nothing ID also makes the message not deletable.
            Return Me.Uid <> ""
        End Get
    End Property

    ''' <summary>The message as it is displayed.</summary>
    Public Overrides Function ToString() As String
        Return $"{Me.FromAddress} - {Me.Subject}"
    End Function

End Class
