''' <summary>
''' What one delete pass did, kept even when it stopped partway
''' </summary>
Public Class DeleteReport
    Public Property Committed As Boolean = False                      ' True once a flush told the host to expunge
    Public ReadOnly Property Asked As New List(Of String)      ' The UIDs that were acted on
    Public Property Trouble As String = ""                            ' What went wrong, if a flush failed partway
End Class
