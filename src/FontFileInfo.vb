''' <summary>
''' One font file, loaded through PrivateFonts. FontStyle is the style this entry shows;
''' FontListbox makes one entry per available style.
''' </summary>
Public Class FontFileInfo

    Public ReadOnly Property FullPath As String
    ''' <summary>The family name, or the file name when the file does not load.</summary>
    Public ReadOnly Property DisplayName As String
    ''' <summary>Regular, Bold, Italic and Bold Italic as the family offers them; empty when the file does not load.</summary>
    Public ReadOnly Property AvailableStyles As New List(Of FontStyle)
    Public Property FontStyle As FontStyle
    Public Property Tag As Object

    Public Sub New(ByVal FullPath As String, Optional ByVal Style As FontStyle = FontStyle.Regular)
        Me.FullPath = FullPath
        FontStyle = Style
        Dim Family As FontFamily = PrivateFonts.Load(FullPath)
        DisplayName = If(Family IsNot Nothing, Family.Name, IO.Path.GetFileNameWithoutExtension(FullPath))
        If Family Is Nothing Then Return
        For Each S As FontStyle In {FontStyle.Regular, FontStyle.Bold, FontStyle.Italic, FontStyle.Bold Or FontStyle.Italic}
            If Family.IsStyleAvailable(S) Then AvailableStyles.Add(S)
        Next
    End Sub

    ''' <summary>A new Font each call; the caller disposes it.</summary>
    Public Function GetPreviewFont(ByVal Size As Single, ByVal Style As FontStyle) As Font
        Return PrivateFonts.From(FullPath, Size, Style, DisplayName)
    End Function

End Class
