Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class LibraryScan
    Private Const LooseTitle = "(Loose Tracks)"
    Private Shared ReadOnly Dated As New Regex("^\((\d{4})\)\s*", RegexOptions.Compiled)
    Private Shared ReadOnly Leading As New Regex("^\[?(\d{1,3})\]?[\s.\-_]", RegexOptions.Compiled)

    'Walks Root into a fresh library book beside the standing one, then swaps it in; on any trouble the real
    'library is left exactly as it was.
    Public Shared Function Run(Root As String, Optional Progress As Action(Of String) = Nothing, Optional Cancel As Threading.CancellationToken = Nothing) As Report
        Dim Told As New Report
        Dim Clock = Stopwatch.StartNew
        Dim Standing = MusicLibrary.At(Root)
        ' Kept in the same folder as the library, so publishing is a rename beside it.
        Dim Fresh = Standing & ".part"
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse Not Directory.Exists(Root) Then
                Told.Trouble = "No such folder."
                Return Told
            End If
            ' A .part left by an earlier run is cleared so it can't seed this one.
            If File.Exists(Fresh) Then File.Delete(Fresh)
            'Carry over the standing library when it's of this schema so a rescan reads only what
            'changed; an older one's left behind and filled in again.
            If File.Exists(Standing) AndAlso Fits(Standing) Then File.Copy(Standing, Fresh, True)
            Using Book As New MusicLibrary(Fresh, True)
                Walk(Book, Root, Told, Progress, Cancel)
                If Cancel.IsCancellationRequested Then
                    Told.Trouble = "Canceled."
                    Return Told
                End If
                Book.SetSetting("Root", Root)
                Book.SetSetting("ScannedAt", DateTime.UtcNow.ToString("o"))
                ' Must match the value Fits checks, or the next rescan starts from nothing.
                Book.SetSetting("SchemaVersion", MusicLibrary.SchemaVersion.ToString)
                ' SQLite can't VACUUM inside a transaction; every batch in Walk has committed by
                ' now. It also shrinks the file after the sweep's deletes.
                Book.Run("VACUUM")
                Told.Artists = CInt(Book.Count("Artists"))
                Told.Albums = CInt(Book.Count("Albums"))
                Told.Tracks = CInt(Book.Count("Tracks"))
            End Using
            ' Five tries half a second apart give a reader holding the library about 2.5 s to let
            ' go. Only an IOException is retried; anything else goes to the outer Catch.
            For Attempt = 1 To 5
                Try
                    ' File.Move without overwrite throws if the target exists, hence Replace,
                    ' which swaps the standing library out only as the fresh one takes its place.
                    If File.Exists(Standing) Then File.Replace(Fresh, Standing, Nothing) Else File.Move(Fresh, Standing)
                    Told.Published = True
                    Exit For
                Catch Shut As IOException
                    Threading.Thread.Sleep(500)
                End Try
            Next
            If Not Told.Published Then Told.Trouble = "The library file is in use."
        Catch Trouble As Exception
            Told.Trouble = Trouble.Message
        Finally
            If Not Told.Published Then
                Try
                    ' When publishing failed only because the library file was locked, the
                    ' finished .part is kept on disk; any other failure or a cancel deletes it,
                    ' and the next run clears a leftover one anyway.
                    If Told.Trouble <> "The library file is in use." AndAlso File.Exists(Fresh) Then File.Delete(Fresh)
                Catch
                End Try
            End If
            Told.Seconds = Clock.Elapsed.TotalSeconds
        End Try
        Return Told
    End Function

    'True when the standing library is from this schema; an older one is left to be filled in fresh.
    Private Shared Function Fits(DbPath As String) As Boolean
        Try
            Using Book As New MusicLibrary(DbPath, False)
                Return Book.Setting("SchemaVersion") = MusicLibrary.SchemaVersion.ToString
            End Using
        Catch
            Return False
        End Try
    End Function

    'Reads Root's tree into Book, reusing a standing album's rows when its stamp hasn't changed; the
    'artists and albums that weren't reached are swept away at the end.
    Private Shared Sub Walk(Book As MusicLibrary, Root As String, Told As Report, Progress As Action(Of String), Cancel As Threading.CancellationToken)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Folder In Directory.EnumerateDirectories(Root).OrderBy(Function(F) F, StringComparer.CurrentCultureIgnoreCase)
            If Cancel.IsCancellationRequested Then Exit For
            If MusicLibrary.Overlooked(Folder) Then Continue For
            Dim ArtistName = Path.GetFileName(Folder)
            Dim Release As New List(Of String)
            Try
                For Each Under In Directory.EnumerateDirectories(Folder)
                    If Not MusicLibrary.Overlooked(Under) AndAlso AlbumArt.HoldsMusic(Under) Then Release.Add(Under)
                Next
            Catch Trouble As Exception
                ' An artist folder that can't be listed keeps its stored albums rather than losing them to the sweep.
                Seen.UnionWith(Book.Albums().Select(Function(B) B.Folder).Where(Function(F) F = Folder OrElse F.StartsWith(Folder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)))
            End Try
            Dim Loose = AlbumArt.HoldsMusic(Folder)
            ' An artist folder with no music is not marked seen, so its old rows are swept.
            If Release.Count = 0 AndAlso Not Loose Then Continue For
            If Progress IsNot Nothing Then Progress.Invoke(ArtistName)
            ' One transaction per artist keeps the many small inserts fast and each artist whole.
            Using Batch As SqliteTransaction = Book.Connection.BeginTransaction
                Dim Maker = Artist(Book, ArtistName, Folder)
                For Each Album In Release.OrderBy(Function(F) F, StringComparer.CurrentCultureIgnoreCase)
                    Seen.Add(Album)
                    ReadAlbum(Book, Maker, Album, Told)
                Next
                If Loose Then
                    Seen.Add(Folder)
                    ReadAlbum(Book, Maker, Folder, Told, LooseTitle)
                End If
                Batch.Commit()
            End Using
        Next
        ' On cancel the sweep is skipped, since every folder not yet reached would look gone and
        ' be deleted.
        If Cancel.IsCancellationRequested Then Return
        'Sweep what this one didn't reach.
        Using Batch As SqliteTransaction = Book.Connection.BeginTransaction
            For Each Gone As Long In Rows(Book, "SELECT Id FROM Albums WHERE Folder NOT IN (" & Quoted(Seen) & ")")
                DropAlbum(Book, Gone)
                Told.Removed += 1
            Next
            ' Artists are swept after albums, so an artist whose last album just went is caught in
            ' the same pass.
            For Each Gone As Long In Rows(Book, "SELECT Id FROM Artists WHERE Id NOT IN (SELECT DISTINCT ArtistId FROM Albums)")
                Book.Run("DELETE FROM Artists WHERE Id = @0", New Object() {Gone})
                Told.Removed += 1
            Next
            Batch.Commit()
        End Using
    End Sub

    'The paths as one SQL list of quoted strings. An empty list hands back a quoted nothing that matches no folder.
    Private Shared Function Quoted(Paths As IEnumerable(Of String)) As String
        ' Single quotes are doubled for SQL, so a folder named It's becomes 'It''s'.
        Dim Many = Paths.Select(Function(P) "'" & P.Replace("'", "''") & "'").ToList
        Return If(Many.Count = 0, "''", String.Join(",", Many))
    End Function

    'The value of column zero down one query's rows.
    Private Shared Function Rows(Book As MusicLibrary, Sql As String) As List(Of Long)
        Dim Held As New List(Of Long)
        Using Pull = Book.Made(Sql)
            Using Read = Pull.ExecuteReader
                While Read.Read
                    Held.Add(Read.GetInt64(0))
                End While
            End Using
        End Using
        Return Held
    End Function

    'Takes the artist as the scan reads it, within the open transaction, and hands back its id.
    Private Shared Function Artist(Book As MusicLibrary, Name As String, Folder As String) As Long
        Dim Cover = Path.GetFileName(AlbumArt.Named(Folder))
        ' The upsert keyed on Folder keeps an artist's Id stable across rescans, so existing
        ' albums' ArtistId stays valid. The Id is selected afterwards because an update inserts no
        ' row.
        Book.Run("INSERT INTO Artists (Name, Folder, Cover) VALUES (@0, @1, @2) ON CONFLICT (Folder) DO UPDATE SET Name = excluded.Name, Cover = excluded.Cover", New Object() {Name, Folder, If(Cover, "")})
        Return CLng(Book.Scalar("SELECT Id FROM Artists WHERE Folder = @0", New Object() {Folder}))
    End Function

    'Reads one album's tracks under the artist's id, unless the stamp says they're already here.
    Private Shared Sub ReadAlbum(Book As MusicLibrary, ArtistId As Long, Folder As String, Told As Report, Optional TitleOverride As String = "")
        Dim Files = Music(Folder)
        ' A folder that can't be listed keeps the tracks already stored for it.
        If Files Is Nothing Then Return
        Dim Stamp = Stamped(Folder, Files)
        Dim Done = Book.Scalar("SELECT Stamp FROM Albums WHERE Folder = @0", New Object() {Folder})
        If Done IsNot Nothing AndAlso Done IsNot DBNull.Value AndAlso CStr(Done) = Stamp Then
            Told.AlbumsSkipped += 1
            Return
        End If
        Dim What = Path.GetFileName(Folder)
        Dim Year = 0
        Dim Title As String = TitleOverride
        If Title = "" Then
            ' "(1999) Blue" gives Year 1999 and Title "Blue"; without the four-digit prefix the
            ' whole name is the title and Year stays 0.
            Dim [When] = Dated.Match(What)
            If [When].Success Then
                Year = Integer.Parse([When].Groups(1).Value)
                Title = What.Substring([When].Length).Trim
            Else
                Title = What
            End If
        End If
        Dim Cover = Path.GetFileName(AlbumArt.Named(Folder))
        Book.Run("INSERT INTO Albums (ArtistId, Title, Year, Folder, Cover, Stamp) VALUES (@0, @1, @2, @3, @4, @5) ON CONFLICT (Folder) DO UPDATE SET ArtistId = excluded.ArtistId, Title = excluded.Title, Year = excluded.Year, Cover = excluded.Cover, Stamp = excluded.Stamp", New Object() {ArtistId, Title, Year, Folder, If(Cover, ""), Stamp})
        ' Selected rather than taken from the insert, because on conflict the existing row is
        ' updated and no new rowid is made.
        Dim AlbumId = CLng(Book.Scalar("SELECT Id FROM Albums WHERE Folder = @0", New Object() {Folder}))
        ' A changed album's old tracks go first so rereading it doesn't leave duplicates.
        DropTracks(Book, AlbumId)
        Dim ArtistName = CStr(Book.Scalar("SELECT Name FROM Artists WHERE Id = @0", New Object() {ArtistId}))
        For Each Track In Files
            ReadTrack(Book, ArtistId, ArtistName, AlbumId, Title, Track)
        Next
        Told.AlbumsRead += 1
    End Sub

    'The track files a folder holds, or Nothing when the folder can't be listed.
    Private Shared Function Music(Folder As String) As List(Of FileInfo)
        Try
            Return New DirectoryInfo(Folder).EnumerateFiles _
                .Where(Function(F) Playback.IsSound(F.FullName)).OrderBy(Function(F) F.Name, StringComparer.CurrentCultureIgnoreCase).ToList
        Catch Trouble As Exception
            Return Nothing
        End Try
    End Function

    'The album folder's fingerprint: the folder's own time, how many files, the newest file write and
    'their bytes together.
    Private Shared Function Stamped(Folder As String, Files As List(Of FileInfo)) As String
        Dim Latest As Long = 0, Weight As Long = 0
        For Each It In Files
            Latest = Math.Max(Latest, It.LastWriteTimeUtc.Ticks)
            Weight += It.Length
        Next
        Dim Here As Long = 0
        Try
            ' An unreadable folder time counts as 0 rather than failing the album.
            Here = Directory.GetLastWriteTimeUtc(Folder).Ticks
        Catch
        End Try
        ' For example "638000000000000000|12|638100000000000000|98304000". A change in the
        ' folder's time, the file count, the newest write or the total size forces a reread.
        Return Here & "|" & Files.Count & "|" & Latest & "|" & Weight
    End Function

    'Drops an album's tracks and their words; the album row stays.
    Private Shared Sub DropTracks(Book As MusicLibrary, AlbumId As Long)
        For Each Id As Long In Rows(Book, "SELECT Id FROM Tracks WHERE AlbumId = " & AlbumId)
            ' Words rows share their rowid with the track's id, so they are removed by those ids
            ' while the tracks still exist; deleting the tracks first would lose the ids.
            Book.Run("DELETE FROM Words WHERE rowid = @0", New Object() {Id})
        Next
        Book.Run("DELETE FROM Tracks WHERE AlbumId = @0", New Object() {AlbumId})
    End Sub

    'Drops one album and its tracks.
    Private Shared Sub DropAlbum(Book As MusicLibrary, AlbumId As Long)
        DropTracks(Book, AlbumId)
        Book.Run("DELETE FROM Albums WHERE Id = @0", New Object() {AlbumId})
    End Sub

    'One track's tag and properties, then a row and its words under the album and artist ids.
    Private Shared Sub ReadTrack(Book As MusicLibrary, ArtistId As Long, ArtistName As String, AlbumId As Long, AlbumTitle As String, Track As FileInfo)
        Dim Title = ""
        Dim Number = 0, DiscNo = 0
        Dim Genre = ""
        Dim Runtime As Double = 0
        Dim Bitrate = 0
        Dim Codec = Track.Extension.TrimStart("."c).ToUpperInvariant
        Dim HasArt = False
        Try
            ' An unreadable tag leaves the defaults, and the track is still recorded with the name
            ' and number taken from its file.
            Using What = TagLib.File.Create(Track.FullName)
                Title = If(What.Tag.Title, "").Trim
                Number = CInt(What.Tag.Track)
                DiscNo = CInt(What.Tag.Disc)
                Genre = If(What.Tag.FirstGenre, "").Trim
                HasArt = What.Tag.Pictures IsNot Nothing AndAlso What.Tag.Pictures.Length > 0
                If What.Properties IsNot Nothing Then
                    Runtime = What.Properties.Duration.TotalSeconds
                    Bitrate = What.Properties.AudioBitrate
                End If
            End Using
        Catch Trouble As Exception
        End Try
        If Title = "" Then Title = PlaylistBox.Tidied(Track.FullName)
        If Number = 0 Then Number = Numbered(Track.Name)
        Book.Run("INSERT INTO Tracks (AlbumId, ArtistId, Path, Title, Number, Disc, Genre, Seconds, Bitrate, Codec, Size, Modified, HasCover) VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12)",
                 New Object() {AlbumId, ArtistId, Track.FullName, Title, Number, DiscNo, Genre, Runtime, Bitrate, Codec, Track.Length, Track.LastWriteTimeUtc.Ticks, If(HasArt, 1, 0)})
        ' Read on the same connection right after the insert, this is the new track's id, which
        ' becomes the Words rowid that pairs the two.
        Dim TrackId = CLng(Book.Scalar("SELECT last_insert_rowid()"))
        Book.Run("INSERT INTO Words (rowid, Title, Album, Artist, Genre) VALUES (@0, @1, @2, @3, @4)", New Object() {TrackId, Title, AlbumTitle, ArtistName, Genre})
    End Sub

    'The leading 1-3-digit track number on a file name, zero if there's no such.
    Private Shared Function Numbered(FileName As String) As Integer
        ' "07 - Song.mp3" gives 7 and "[12] Song.flac" gives 12; "1999 Song.mp3" gives 0, since
        ' the digits must end within three and be followed by a space, dot, dash or underscore.
        Dim Found = Leading.Match(FileName)
        If Not Found.Success Then Return 0
        Dim Pick As Integer
        Return If(Integer.TryParse(Found.Groups(1).Value, Pick), Pick, 0)
    End Function

    ''' <summary>
    ''' What one Run did. Removed counts swept albums and artists together, and Trouble is empty
    ''' unless something stopped the run.
    ''' </summary>
    Public Class Report
        Public Property Artists As Integer
        Public Property Albums As Integer
        Public Property Tracks As Integer
        Public Property AlbumsRead As Integer
        Public Property AlbumsSkipped As Integer
        Public Property Removed As Integer
        Public Property Seconds As Double
        Public Property Published As Boolean
        Public Property Trouble As String = ""
        Public Overrides Function ToString() As String
            Return $"{Artists} artists, {Albums} albums, {Tracks} tracks; {AlbumsRead} albums read, {AlbumsSkipped} unchanged, {Removed} removed; {Seconds.ToString("0.0")} s{If(Published, "", " (not published: " & Trouble & ")")}"
        End Function
    End Class
End Class
