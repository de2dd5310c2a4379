' Opens a SQLite library of artists, albums and tracks, read-only or writable; only a writable
' open creates the schema through Prepare. Every query goes through Made, which binds arguments by
' position as @0, @1 and so on, with Run and Scalar as thin wrappers over it. The readers convert
' stored folder and track paths through Seen, so paths recorded under the stored Root appear under
' ViewedFrom when that is set. Root is read once and cached in RootSeen, which SetSetting keeps
' current when the Root key is written. Dispose closes the one connection that all members share.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>The shared Namtira Library database.</summary>
Partial Public Class MusicLibrary
    Implements IDisposable

    ''' <summary>
    ''' The fixed name that At appends to a library root, so each root has one database file at a
    ''' known place.
    ''' </summary>
    Public Const FileName As String = "Namtira Library.db"
    ''' <summary>
    ''' Written into the Library table only when no SchemaVersion key exists yet; an existing value
    ''' is never overwritten by Prepare.
    ''' </summary>
    Public Const SchemaVersion As Integer = 1

    Private ReadOnly Link As SqliteConnection

    Public ReadOnly Property Location As String

    ''' <summary>
    ''' Open throws when the file cannot be opened, and nothing here catches it, so callers see the
    ''' failure; in ReadOnly mode a missing file is not created. With pooling off, disposing the
    ''' connection closes the file instead of keeping it in a pool.
    ''' </summary>
    Public Sub New(DbPath As String, Optional Writable As Boolean = False)
        Location = DbPath

        Dim Builder As New SqliteConnectionStringBuilder With {
            .DataSource = DbPath,
            .Mode = If(Writable, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadOnly),
            .Pooling = False
        }

        Link = New SqliteConnection(Builder.ConnectionString)
        Link.Open()

        ' Prepare writes tables and settings, so it only runs on a writable open; a read-only open
        ' relies on the schema already being there.
        If Writable Then Prepare()
    End Sub

    Friend ReadOnly Property Connection As SqliteConnection
        Get
            Return Link
        End Get
    End Property

    ''' <summary>
    ''' Every statement is IF NOT EXISTS, so this is safe to repeat on each writable open. DELETE
    ''' journal mode removes the rollback journal after each transaction, so no WAL side files stay
    ''' beside the database.
    ''' </summary>
    Private Sub Prepare()
        Run("PRAGMA journal_mode = DELETE")
        Run("CREATE TABLE IF NOT EXISTS Library (Key TEXT PRIMARY KEY, Value TEXT)")
        Run("CREATE TABLE IF NOT EXISTS Artists (Id INTEGER PRIMARY KEY, Name TEXT NOT NULL, Folder TEXT NOT NULL UNIQUE, Cover TEXT NOT NULL DEFAULT '')")
        Run("CREATE TABLE IF NOT EXISTS Albums (Id INTEGER PRIMARY KEY, ArtistId INTEGER NOT NULL, Title TEXT NOT NULL, Year INTEGER NOT NULL DEFAULT 0, Folder TEXT NOT NULL UNIQUE, Cover TEXT NOT NULL DEFAULT '', Stamp TEXT NOT NULL DEFAULT '')")
        Run("CREATE TABLE IF NOT EXISTS Tracks (Id INTEGER PRIMARY KEY, AlbumId INTEGER NOT NULL, ArtistId INTEGER NOT NULL, Path TEXT NOT NULL UNIQUE, Title TEXT NOT NULL, Number INTEGER NOT NULL DEFAULT 0, Disc INTEGER NOT NULL DEFAULT 0, Genre TEXT NOT NULL DEFAULT '', Seconds REAL NOT NULL DEFAULT 0, Bitrate INTEGER NOT NULL DEFAULT 0, Codec TEXT NOT NULL DEFAULT '', Size INTEGER NOT NULL DEFAULT 0, Modified INTEGER NOT NULL DEFAULT 0, HasCover INTEGER NOT NULL DEFAULT 0)")

        Run("CREATE INDEX IF NOT EXISTS Albums_Artist ON Albums (ArtistId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Album ON Tracks (AlbumId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Artist ON Tracks (ArtistId)")
        Run("CREATE INDEX IF NOT EXISTS Tracks_Genre ON Tracks (Genre)")

        ' Search joins W.rowid to Tracks.Id, so a track is found only when its row here has a
        ' rowid equal to its track Id.
        Run("CREATE VIRTUAL TABLE IF NOT EXISTS Words USING fts5 (Title, Album, Artist, Genre, tokenize = 'unicode61')")

        If Setting("SchemaVersion") = "" Then SetSetting("SchemaVersion", SchemaVersion.ToString)
    End Sub

    Friend Sub Run(Sql As String, ParamArray Args As Object())
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Scalar(Sql As String, ParamArray Args As Object()) As Object
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Friend Function Made(Sql As String, ParamArray Args As Object()) As SqliteCommand
        Dim Cmd As SqliteCommand = Link.CreateCommand()
        Cmd.CommandText = Sql
        For I As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("@" & I.ToString, If(Args(I), DBNull.Value))
        Next
        Return Cmd
    End Function

    ''' <summary>
    ''' Nothing means Root has not been read yet; after the first read it holds the stored value, or
    ''' "" when there is none.
    ''' </summary>
    Private RootSeen As String

    ''' <summary>
    ''' Returns "" for a missing key, a null value or any error, such as a read-only file without a
    ''' Library table.
    ''' </summary>
    Public Function Setting(Key As String) As String
        Try
            Dim Found As Object = Scalar("SELECT Value FROM Library WHERE Key = @0", Key)
            Return If(Found IsNot Nothing AndAlso Found IsNot DBNull.Value, CStr(Found), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts or replaces the value in one statement; writing Root also refreshes the cache, so
    ''' Root and Seen use the new value at once.
    ''' </summary>
    Friend Sub SetSetting(Key As String, Value As String)
        Run("INSERT INTO Library (Key, Value) VALUES (@0, @1) ON CONFLICT (Key) DO UPDATE SET Value = excluded.Value", Key, Value)
        If Key = "Root" Then RootSeen = Value
    End Sub

    Public ReadOnly Property Root As String
        Get
            If RootSeen Is Nothing Then RootSeen = Setting("Root")
            Return RootSeen
        End Get
    End Property

    ' ===== ROOT RELOCATION =====
    ' The database holds the absolute paths recorded when it was built. On any other machine those paths point at
    ' a different drive or folder, so every read path is converted through ViewedFrom: if the stored Root lived at
    ' one location and the Root is now read elsewhere, stored paths under the stored Root are seen under the
    ' viewed Root. Nothing on disk is changed; only what is read out is converted. ViewedFrom is empty until set.
    Public Property ViewedFrom As String = ""

    ''' <summary>
    ''' Example: stored Root "D:\Music", ViewedFrom "\\nas\Music\" gives ViewedRoot "\\nas\Music",
    ''' so "D:\Music\Abba\Gold\01.flac" becomes "\\nas\Music\Abba\Gold\01.flac". Comparisons ignore
    ''' case, and paths outside the stored Root come back unchanged.
    ''' </summary>
    Private Function Seen(Stored As String) As String
        If String.IsNullOrEmpty(Stored) OrElse String.IsNullOrEmpty(ViewedFrom) Then Return Stored

        Dim Built As String = Root
        If String.IsNullOrEmpty(Built) Then Return Stored

        Dim StoredRoot As String = Built.TrimEnd(Path.DirectorySeparatorChar)
        Dim ViewedRoot As String = ViewedFrom.TrimEnd(Path.DirectorySeparatorChar)
        If String.Equals(StoredRoot, ViewedRoot, StringComparison.OrdinalIgnoreCase) Then Return Stored
        ' The root itself maps to the viewed root with one trailing separator, whether or not it
        ' was stored with one.
        If String.Equals(Stored.TrimEnd(Path.DirectorySeparatorChar), StoredRoot, StringComparison.OrdinalIgnoreCase) Then Return ViewedRoot & Path.DirectorySeparatorChar

        ' The separator in the prefix test keeps "D:\Musical\x" from matching a stored Root of
        ' "D:\Music".
        If Stored.StartsWith(StoredRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return ViewedRoot & Stored.Substring(StoredRoot.Length)
        End If

        Return Stored
    End Function

    ' ===== READING =====

    Public Function Artists() As List(Of LibraryArtist)
        Dim Result As New List(Of LibraryArtist)
        ' Album and track counts come from grouped subqueries joined with LEFT JOIN, so an artist
        ' with neither still appears with 0 and the two counts cannot multiply each other. Only
        ' Folder goes through Seen; Cover is returned as stored.
        Using Cmd As SqliteCommand = Made("SELECT A.Id, A.Name, A.Folder, A.Cover, IFNULL(BC.N, 0), IFNULL(TC.N, 0) FROM Artists A LEFT JOIN (SELECT ArtistId, COUNT(*) AS N FROM Albums GROUP BY ArtistId) BC ON BC.ArtistId = A.Id LEFT JOIN (SELECT ArtistId, COUNT(*) AS N FROM Tracks GROUP BY ArtistId) TC ON TC.ArtistId = A.Id ORDER BY A.Name COLLATE NOCASE")
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Result.Add(New LibraryArtist With {
                        .Id = Reader.GetInt64(0),
                        .Name = Reader.GetString(1),
                        .Folder = Seen(Reader.GetString(2)),
                        .Cover = Reader.GetString(3),
                        .Albums = Reader.GetInt32(4),
                        .Tracks = Reader.GetInt32(5)
                    })
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' An ArtistId of 0 or less returns every album. The inner JOIN to Artists drops any album
    ''' whose artist row does not exist.
    ''' </summary>
    Public Function Albums(Optional ArtistId As Long = 0) As List(Of LibraryAlbum)
        Dim Result As New List(Of LibraryAlbum)
        Dim Sql As String = "SELECT B.Id, B.ArtistId, A.Name, B.Title, B.Year, B.Folder, B.Cover, IFNULL(TC.N, 0) FROM Albums B JOIN Artists A ON A.Id = B.ArtistId LEFT JOIN (SELECT AlbumId, COUNT(*) AS N FROM Tracks GROUP BY AlbumId) TC ON TC.AlbumId = B.Id " &
            If(ArtistId > 0, "WHERE B.ArtistId = @0 ", "") &
            "ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE"
        ' ArtistId is bound as @0 whether or not the WHERE clause is part of the SQL.
        Using Cmd As SqliteCommand = Made(Sql, ArtistId)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Result.Add(New LibraryAlbum With {
                        .Id = Reader.GetInt64(0),
                        .ArtistId = Reader.GetInt64(1),
                        .Artist = Reader.GetString(2),
                        .Title = Reader.GetString(3),
                        .Year = Reader.GetInt32(4),
                        .Folder = Seen(Reader.GetString(5)),
                        .Cover = Reader.GetString(6),
                        .Tracks = Reader.GetInt32(7)
                    })
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Path is the last tiebreak, so tracks with the same disc and number, such as untagged ones at
    ''' 0, keep a stable order.
    ''' </summary>
    Public Function Tracks(AlbumId As Long) As List(Of LibraryTrack)
        Return Read("SELECT T.Id, T.AlbumId, T.ArtistId, T.Path, T.Title, B.Title, A.Name, T.Number, T.Disc, T.Genre, T.Seconds, T.Bitrate, T.Codec, T.Size, T.Modified, T.HasCover FROM Tracks T JOIN Albums B ON B.Id = T.AlbumId JOIN Artists A ON A.Id = T.ArtistId WHERE T.AlbumId = @0 ORDER BY T.Disc, T.Number, T.Path COLLATE NOCASE", AlbumId)
    End Function

    Public Function AllTracks() As List(Of LibraryTrack)
        Return Read("SELECT T.Id, T.AlbumId, T.ArtistId, T.Path, T.Title, B.Title, A.Name, T.Number, T.Disc, T.Genre, T.Seconds, T.Bitrate, T.Codec, T.Size, T.Modified, T.HasCover FROM Tracks T JOIN Albums B ON B.Id = T.AlbumId JOIN Artists A ON A.Id = T.ArtistId ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE, T.Disc, T.Number, T.Path COLLATE NOCASE")
    End Function

    ''' <summary>
    ''' An empty genre returns an empty list without querying; the match ignores case.
    ''' </summary>
    Public Function TracksInGenre(Genre As String) As List(Of LibraryTrack)
        If String.IsNullOrEmpty(Genre) Then Return New List(Of LibraryTrack)
        Return Read("SELECT T.Id, T.AlbumId, T.ArtistId, T.Path, T.Title, B.Title, A.Name, T.Number, T.Disc, T.Genre, T.Seconds, T.Bitrate, T.Codec, T.Size, T.Modified, T.HasCover FROM Tracks T JOIN Albums B ON B.Id = T.AlbumId JOIN Artists A ON A.Id = T.ArtistId WHERE T.Genre = @0 COLLATE NOCASE ORDER BY A.Name COLLATE NOCASE, B.Year, B.Title COLLATE NOCASE, T.Disc, T.Number, T.Path COLLATE NOCASE", Genre)
    End Function

    ''' <summary>
    ''' Results come in FTS5 rank order, best match first, capped at Most rows. A query that Phrased
    ''' reduces to "" returns an empty list without touching the database.
    ''' </summary>
    Public Function Search(Words As String, Optional Most As Integer = 200) As List(Of LibraryTrack)
        Dim Query As String = Phrased(Words)
        If Query = "" Then Return New List(Of LibraryTrack)
        Return Read("SELECT T.Id, T.AlbumId, T.ArtistId, T.Path, T.Title, B.Title, A.Name, T.Number, T.Disc, T.Genre, T.Seconds, T.Bitrate, T.Codec, T.Size, T.Modified, T.HasCover FROM Words W JOIN Tracks T ON T.Id = W.rowid JOIN Albums B ON B.Id = T.AlbumId JOIN Artists A ON A.Id = T.ArtistId WHERE Words MATCH @0 ORDER BY rank LIMIT @1", Query, Most)
    End Function

    ' Each typed word becomes a quoted prefix term, stripped of the characters the match syntax reserves.
    Private Shared Function Phrased(Words As String) As String
        ' Example: "abba, (gold*" splits into "abba" and "(gold*", which become "\"abba\"*
        ' \"gold\"*"; FTS5 requires every space-separated term, each as a prefix. Input made only
        ' of separators or reserved characters yields "".
        If String.IsNullOrWhiteSpace(Words) Then Return ""

        Dim Terms As New List(Of String)
        For Each Word As String In Words.Split(New Char() {" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Clean As String = Word.Replace("""", "").Replace("*", "").Replace("(", "").Replace(")", "").Trim()
            If Clean <> "" Then Terms.Add("""" & Clean & """*")
        Next
        Return String.Join(" ", Terms)
    End Function

    Public Function Genres() As List(Of KeyValuePair(Of String, Integer))
        Dim Result As New List(Of KeyValuePair(Of String, Integer))
        ' Grouping compares genres exactly, so "Rock" and "rock" are counted as separate entries,
        ' though TracksInGenre matches either. Most-used genres come first, with ties ordered by
        ' name.
        Using Cmd As SqliteCommand = Made("SELECT Genre, COUNT(*) FROM Tracks WHERE Genre <> '' GROUP BY Genre ORDER BY COUNT(*) DESC, Genre COLLATE NOCASE")
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Result.Add(New KeyValuePair(Of String, Integer)(Reader.GetString(0), Reader.GetInt32(1)))
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' The table name is placed directly into the SQL, so only the three listed names are queried;
    ''' any other name returns 0.
    ''' </summary>
    Public Function Count(Table As String) As Long
        Select Case Table
            Case "Artists", "Albums", "Tracks"
                Return CLng(Scalar("SELECT COUNT(*) FROM " & Table))
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Each query passed here must select these sixteen columns in exactly this order, as Tracks,
    ''' AllTracks, TracksInGenre and Search all do. A nonzero HasCover column becomes True.
    ''' </summary>
    Private Function Read(Sql As String, ParamArray Args As Object()) As List(Of LibraryTrack)
        Dim Result As New List(Of LibraryTrack)
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Result.Add(New LibraryTrack With {
                        .Id = Reader.GetInt64(0),
                        .AlbumId = Reader.GetInt64(1),
                        .ArtistId = Reader.GetInt64(2),
                        .Path = Seen(Reader.GetString(3)),
                        .Title = Reader.GetString(4),
                        .Album = Reader.GetString(5),
                        .Artist = Reader.GetString(6),
                        .Number = Reader.GetInt32(7),
                        .Disc = Reader.GetInt32(8),
                        .Genre = Reader.GetString(9),
                        .Seconds = Reader.GetDouble(10),
                        .Bitrate = Reader.GetInt32(11),
                        .Codec = Reader.GetString(12),
                        .Size = Reader.GetInt64(13),
                        .Modified = Reader.GetInt64(14),
                        .HasCover = Reader.GetInt32(15) <> 0
                    })
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Errors while closing are swallowed, so Dispose never throws; the connection cannot be used
    ''' afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Link.Dispose()
        Catch Ex As Exception
        End Try
    End Sub

End Class
