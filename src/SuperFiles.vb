Imports System.IO

''' <summary>
''' File and folder helpers.
''' </summary>
Public Module SuperFiles

    ''' <summary>
    ''' The item's path below Root, without a leading separator ("sub/a.txt"), with its case kept,
    ''' so the same item in two trees gives the same key. The root itself gives "". An item
    ''' outside Root gives its full path.
    ''' </summary>
    Public Function RelativePath(ByVal Item As FileSystemInfo, ByVal Root As String) As String
        Dim Full As String = Path.GetFullPath(Item.FullName).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim Base As String = Path.GetFullPath(Root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If Full = Base Then Return ""
        If Full.StartsWith(Base & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Return Full.Substring(Base.Length + 1)
        Return Full
    End Function

    ''' <summary>
    ''' Creates (if needed) and returns the folder Name under the user's Personal folder. If it
    ''' cannot be made, Message (or the error's own text) is shown over Owner and the error is
    ''' thrown on.
    ''' </summary>
    Public Function EnsurePersonalFolder(ByVal Name As String, ByVal Owner As Form, ByVal Message As String) As DirectoryInfo
        Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Name)
        Try
            Return Directory.CreateDirectory(Folder)
        Catch Ex As Exception
            MessageBox.Show(Owner, If(Message, Ex.Message), Folder, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try
    End Function

End Module
