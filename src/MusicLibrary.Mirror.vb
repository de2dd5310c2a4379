Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class MusicLibrary

    ''' <summary>
    '''   Gives the database file to read for a shared Library. A local file is read in place. A file on a
    '''   network share is copied to a private local copy beside the settings (Namtira\Libraries), only
    '''   when that copy is missing or differs in size or time. When the shared file is gone, an earlier
    '''   copy is used if there is one. On failure the result is empty.
    ''' </summary>
    Public Shared Function Mirror(SharedDb As String) As String
        If String.IsNullOrWhiteSpace(SharedDb) Then Return ""

        Try
            Dim Source As New FileInfo(SharedDb)
            Dim Copy As String = Path.Combine(Shelf, Stamp(SharedDb) & ".db")
            Dim Info As New FileInfo(Copy)

            ' This runs before the local check, so a missing source falls back to an earlier
            ' copy even for a local path.
            If Not Source.Exists Then Return If(Info.Exists, Copy, "")

            If Not IsRemote(SharedDb) Then Return SharedDb

            ' The same size and write time mean the copy is current, so nothing is copied.
            If Info.Exists AndAlso Info.Length = Source.Length AndAlso Info.LastWriteTimeUtc = Source.LastWriteTimeUtc Then Return Copy

            Directory.CreateDirectory(Shelf)

            ' Copying to a .part file first means a failed copy leaves the previous copy, if
            ' any, under its own name.
            Dim Part As String = Copy & ".part"
            File.Copy(SharedDb, Part, True)
            ' Carries the source time over so the size and time test above matches next time.
            File.SetLastWriteTimeUtc(Part, Source.LastWriteTimeUtc)
            If File.Exists(Copy) Then File.Delete(Copy)
            File.Move(Part, Copy)

            Return Copy
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    Public Shared ReadOnly Property Shelf As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Namtira", "Libraries")
        End Get
    End Property

    ' A UNC path or a network drive is a share; anything else is a local folder.
    Public Shared Function IsRemote(FullPath As String) As Boolean
        Try
            ' A UNC path has no drive letter for DriveInfo, so it is caught here.
            If FullPath.StartsWith("\\") Then Return True
            Dim Root As String = Path.GetPathRoot(FullPath)
            If String.IsNullOrEmpty(Root) Then Return False
            Return New DriveInfo(Root).DriveType = DriveType.Network
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' A different share or library keeps its own copy, never shared between the two.
    Private Shared Function Stamp(FullPath As String) As String
        Using Hash As SHA1 = SHA1.Create()
            ' Lowercasing makes spellings that differ only in case share one copy; 16 hex
            ' characters keep 64 bits of the SHA-1.
            Dim Bytes As Byte() = Hash.ComputeHash(Encoding.UTF8.GetBytes(FullPath.ToLowerInvariant()))
            Dim Text As String = BitConverter.ToString(Bytes).Replace("-", "").ToLowerInvariant()
            Return Text.Substring(0, 16)
        End Using
    End Function

End Class
