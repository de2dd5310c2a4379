''' <summary>
''' Plain data holders for library listings: an artist with its folder, cover and album and track
''' counts, and an album carrying both an ArtistId and an Artist name string.
''' </summary>
Public Class LibraryArtist
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property Folder As String = ""
    Public Property Cover As String = ""
    Public Property Albums As Integer
    Public Property Tracks As Integer
End Class

Public Class LibraryAlbum
    Public Property Id As Long
    ''' <summary>
    ''' The album keeps both the numeric ArtistId and the Artist name string.
    ''' </summary>
    Public Property ArtistId As Long
    Public Property Artist As String = ""
    Public Property Title As String = ""
    Public Property Year As Integer
    Public Property Folder As String = ""
    Public Property Cover As String = ""
    Public Property Tracks As Integer
End Class
