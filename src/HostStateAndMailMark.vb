''' <summary>
''' Named integer codes, with private constructors so neither class is ever instantiated; a
''' HostState value stands alone as one row's ServerState.
''' </summary>
Public NotInheritable Class HostState
    Public Const Held As Integer = 0
    Public Const Asked As Integer = 1
    Public Const Gone As Integer = 2
    Public Const Learned As Integer = 3

    Private Sub New()
    End Sub
End Class

Public NotInheritable Class MailMark
    ''' <summary>
    ''' Each mark is its own bit, so Flags And Read is nonzero exactly when this mark is set.
    ''' </summary>
    Public Const Read As Integer = 1
    Public Const Flagged As Integer = 2
    Public Const Answered As Integer = 4
    Public Const Forwarded As Integer = 8
    Public Const HasAttachment As Integer = 16
    Public Const RemoteAllowed As Integer = 32
    Public Const Draft As Integer = 64
    Public Const Cleared As Integer = 128

    Private Sub New()
    End Sub
End Class
