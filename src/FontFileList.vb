''' <summary>
''' The font files FontListbox.LoadFonts lists.
''' </summary>
Public Class FontFileList
    Inherits List(Of FontFileInfo)
End Class
