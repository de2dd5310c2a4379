''' <summary>
''' Media-type detection by extension. "Playback" means the sound or film can be rendered
''' inline in NORBENIA rather than handed to the Windows shell.
''' </summary>
Public NotInheritable Class Playback

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Is this file of a kind NORBENIA can play back inline: music or film.
    ''' </summary>
    Public Shared Function Inline(ByVal FullPath As String) As Boolean

        ' A file counts if either list has its extension. The two lists share no entry.
        Return IsFilm(FullPath) OrElse IsSound(FullPath)
    End Function

    ''' <summary>
    ''' Music or sound.
    ''' </summary>
    Public Shared Function IsSound(ByVal FullPath As String) As Boolean

        Select Case Extension(FullPath)
            ' Matched exactly against the lowercased, dotted extension, so entries here must
            ' be lowercase with the dot.
            Case ".mp3", ".wav", ".flac", ".ogg", ".oga", ".m4a", ".aac", ".wma", ".aif", ".aiff", ".ape", ".opus", ".mid", ".midi", ".rmi"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Film or moving image.
    ''' </summary>
    Public Shared Function IsFilm(ByVal FullPath As String) As Boolean

        Select Case Extension(FullPath)
            Case ".mp4", ".mkv", ".avi", ".mov", ".wmv", ".m4v", ".mpg", ".mpeg", ".webm", ".ogv", ".flv", ".ts", ".m2ts", ".divx", ".vob"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Film or music: we can play it.
    ''' </summary>
    Public Shared Function IsMedia(ByVal FullPath As String) As Boolean

        ' Same answer as Inline.
        Return Inline(FullPath)
    End Function

    ' The lowercased extension of FullPath, or empty when it hasn't one, or the path is
    ' missing.
    Private Shared Function Extension(ByVal FullPath As String) As String

        ' Nothing or blank gives "", which no Case matches, so every check answers False.
        If String.IsNullOrWhiteSpace(FullPath) Then Return ""

        Try

            ' Keeps the dot: "Song.MP3" gives ".mp3".
            Return System.IO.Path.GetExtension(FullPath).ToLowerInvariant()

        Catch ex As Exception

            ' Any failure reads as no extension rather than throwing.
            Return ""
        End Try

    End Function

End Class
