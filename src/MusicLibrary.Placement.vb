Imports System.IO

Partial Public Class MusicLibrary

    ' ===== PLACEMENT =====

    ' One home = one file. The path is fixed; it is never chosen by hand.
    Public Shared Function At(Root As String) As String
        If String.IsNullOrWhiteSpace(Root) Then Return ""
        Return Path.Combine(Root, FileName)
    End Function

    Public Shared Function Exists(Root As String) As Boolean
        Try
            Return At(Root) <> "" AndAlso File.Exists(At(Root))
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' A root counts as a library when its non-library subfolders look like artist folders: as soon as
    ' Needed of them do, the answer is yes. Otherwise, after all subfolders or after Sample tested ones,
    ' at least two must look like artists and they must make up at least half of those tested.
    Public Shared Function Eligible(Root As String, Optional Sample As Integer = 12, Optional Needed As Integer = 3) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse Not Directory.Exists(Root) Then Return False

            Dim Tested As Integer = 0
            Dim Artists As Integer = 0

            For Each Folder In Directory.EnumerateDirectories(Root)
                ' Skipped folders do not count toward Sample.
                If Overlooked(Folder) Then Continue For

                Tested += 1
                If IsArtist(Folder) Then Artists += 1

                If Artists >= Needed Then Return True
                If Tested >= Sample Then Exit For
            Next

            ' Example with the defaults: three artist folders found at any point return True
            ' at once; 2 of 4 tested gives True, while 2 of 12 gives False because 4 < 12.
            Return Artists >= 2 AndAlso Artists * 2 >= Tested
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' A folder looks like an artist when it holds an album: at least one subfolder of music
    Friend Shared Function IsArtist(Folder As String) As Boolean
        ' An unreadable folder counts as not an artist.
        Try
            For Each Under In Directory.EnumerateDirectories(Folder)
                If Overlooked(Under) Then Continue For
                If AlbumArt.HoldsMusic(Under) Then Return True
            Next
        Catch Ex As Exception
        End Try
        Return False
    End Function

    Friend Shared Function Overlooked(Folder As String) As Boolean
        ' Trimming keeps a trailing separator from giving an empty name; a name that is still
        ' empty, such as a drive root, is skipped.
        Dim Name As String = Path.GetFileName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        If Name = "" Then Return True
        If Name.StartsWith(".") OrElse Name.StartsWith("$") Then Return True
        If Name.Equals("System Volume Information", StringComparison.OrdinalIgnoreCase) Then Return True
        If Name.Equals("(Playlists)", StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            ' If the attributes cannot be read, the folder is not treated as hidden.
            If (File.GetAttributes(Folder) And FileAttributes.Hidden) = FileAttributes.Hidden Then Return True
        Catch Ex As Exception
        End Try
        Return False
    End Function

End Class
