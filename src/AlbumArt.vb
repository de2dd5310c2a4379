Imports System.IO

''' <summary>
''' Where a folder's music and its cover picture are. The cover is chosen the way
''' QualityTally chooses it, and music is what Playback.IsSound knows.
''' </summary>
Public NotInheritable Class AlbumArt

    ''' <summary>The cover picture for a folder, or for a music file's folder; "" when none.</summary>
    Public Shared Function In_(ByVal FileOrFolder As String) As String
        If String.IsNullOrEmpty(FileOrFolder) Then Return ""
        If Directory.Exists(FileOrFolder) Then Return Named(FileOrFolder)
        If File.Exists(FileOrFolder) AndAlso IsMusic(FileOrFolder) Then Return Named(Path.GetDirectoryName(FileOrFolder))
        Return ""
    End Function

    ''' <summary>The folder's cover picture by its name (cover, front, else the largest); "" when none.</summary>
    Public Shared Function Named(ByVal Folder As String) As String
        If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then Return ""
        Dim Cover As FileInfo = QualityTally.CoverFileIn(New DirectoryInfo(Folder))
        Return If(Cover Is Nothing, "", Cover.FullName)
    End Function

    Public Shared Function IsMusic(ByVal FullPath As String) As Boolean
        Return Playback.IsSound(FullPath)
    End Function

    ''' <summary>Whether music lies directly in the folder.</summary>
    Public Shared Function HoldsMusic(ByVal Folder As String) As Boolean
        Try
            Return Directory.EnumerateFiles(Folder).Any(AddressOf IsMusic)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Music files in the folder, then in its subfolders down to Deep levels, in name order,
    ''' at most Most of them.
    ''' </summary>
    Public Shared Function MusicUnder(ByVal Folder As String, Optional ByVal Deep As Integer = 0,
                                      Optional ByVal Most As Integer = 500) As List(Of String)
        Dim Found As New List(Of String)
        Gather(Folder, Deep, Most, Found)
        Return Found
    End Function

    Private Shared Sub Gather(ByVal Folder As String, ByVal Deep As Integer, ByVal Most As Integer, ByVal Found As List(Of String))
        Try
            For Each F In Directory.EnumerateFiles(Folder).Where(AddressOf IsMusic).OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase)
                If Found.Count >= Most Then Return
                Found.Add(F)
            Next
            If Deep <= 0 Then Return
            For Each D In Directory.EnumerateDirectories(Folder).OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase)
                If Found.Count >= Most Then Return
                Gather(D, Deep - 1, Most, Found)
            Next
        Catch Ex As Exception
        End Try
    End Sub

End Class
