Imports Microsoft.Data.Sqlite

''' <summary>
''' One mailbox's index: a card (MailRow) for each message by its print, where its file lies,
''' what the host calls it and what became of it there, and a few settings. Opened the way
''' MusicLibrary opens its database; a writable open creates the schema.
''' </summary>
Public Class MailIndex
    Implements IDisposable

    Private ReadOnly Link As SqliteConnection

    Private Const Columns As String = "Id, Print, ServerUid, Basket, Path, Present, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, Flags, SpamScore, SpamReason, ServerState, Filed"

    Public Sub New(DbPath As String, Optional Writable As Boolean = True)
        Dim Builder As New SqliteConnectionStringBuilder With {
            .DataSource = DbPath,
            .Mode = If(Writable, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadOnly),
            .Pooling = False
        }
        Link = New SqliteConnection(Builder.ConnectionString)
        Link.Open()
        If Writable Then Prepare()
    End Sub

    Private Sub Prepare()
        Run("PRAGMA journal_mode = DELETE")
        Run("CREATE TABLE IF NOT EXISTS Settings (Key TEXT PRIMARY KEY, Value TEXT)")
        Run("CREATE TABLE IF NOT EXISTS Mail (Id INTEGER PRIMARY KEY, Print TEXT NOT NULL UNIQUE, ServerUid TEXT NOT NULL DEFAULT '', Basket INTEGER NOT NULL DEFAULT 0, Path TEXT NOT NULL DEFAULT '', Present INTEGER NOT NULL DEFAULT 0, FromName TEXT NOT NULL DEFAULT '', FromAddress TEXT NOT NULL DEFAULT '', ToLine TEXT NOT NULL DEFAULT '', CcLine TEXT NOT NULL DEFAULT '', Subject TEXT NOT NULL DEFAULT '', Sent INTEGER NOT NULL DEFAULT 0, Received INTEGER NOT NULL DEFAULT 0, Bytes INTEGER NOT NULL DEFAULT 0, Flags INTEGER NOT NULL DEFAULT 0, SpamScore REAL NOT NULL DEFAULT 0, SpamReason TEXT NOT NULL DEFAULT '', ServerState INTEGER NOT NULL DEFAULT 0, Filed INTEGER NOT NULL DEFAULT 0, Sha TEXT NOT NULL DEFAULT '', MessageId TEXT NOT NULL DEFAULT '')")
        Run("CREATE INDEX IF NOT EXISTS Mail_Uid ON Mail (ServerUid)")
        Run("CREATE INDEX IF NOT EXISTS Mail_Basket ON Mail (Basket)")
    End Sub

    Friend Sub Run(Sql As String, ParamArray Args As Object())
        Using Cmd As SqliteCommand = Made(Sql, Args)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Made(Sql As String, ParamArray Args As Object()) As SqliteCommand
        Dim Cmd As SqliteCommand = Link.CreateCommand()
        Cmd.CommandText = Sql
        For I As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("@" & I.ToString, If(Args(I), DBNull.Value))
        Next
        Return Cmd
    End Function

    Private Function Read(Sql As String, ParamArray Args As Object()) As List(Of MailRow)
        Dim Found As New List(Of MailRow)
        Using Cmd As SqliteCommand = Made("SELECT " & Columns & " FROM Mail " & Sql, Args)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    Found.Add(New MailRow With {
                        .Id = Reader.GetInt64(0), .Print = Reader.GetString(1), .ServerUid = Reader.GetString(2),
                        .Basket = CType(Reader.GetInt32(3), MailBasket), .Path = Reader.GetString(4), .Present = Reader.GetInt32(5) <> 0,
                        .FromName = Reader.GetString(6), .FromAddress = Reader.GetString(7), .ToLine = Reader.GetString(8),
                        .CcLine = Reader.GetString(9), .Subject = Reader.GetString(10),
                        .Sent = New Date(Reader.GetInt64(11), DateTimeKind.Utc), .Received = New Date(Reader.GetInt64(12), DateTimeKind.Local),
                        .Bytes = Reader.GetInt64(13), .Flags = Reader.GetInt32(14), .SpamScore = Reader.GetDouble(15),
                        .SpamReason = Reader.GetString(16), .ServerState = Reader.GetInt32(17), .Filed = New Date(Reader.GetInt64(18), DateTimeKind.Local)})
                End While
            End Using
        End Using
        Return Found
    End Function

    ''' <summary>A snapshot of the basket's rows; a Folder other than "" keeps only the rows filed directly in it.</summary>
    Public Function Rows(Basket As MailBasket, Folder As String) As List(Of MailRow)
        Dim Found As List(Of MailRow) = Read("WHERE Basket = @0 ORDER BY Id", CInt(Basket))
        If String.IsNullOrEmpty(Folder) Then Return Found
        Return Found.Where(Function(R) String.Equals(IO.Path.GetDirectoryName(R.Path), Folder, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>The row of a print; Nothing when the index has none.</summary>
    Public Function Row(Print As String) As MailRow
        Return Read("WHERE Print = @0", Print).FirstOrDefault()
    End Function

    Friend Function All() As List(Of MailRow)
        Return Read("ORDER BY Id")
    End Function

    ''' <summary>What was kept of the stored copy: its hash, Message-ID and size.</summary>
    Friend Function Kept(Print As String) As MailKept
        Using Cmd As SqliteCommand = Made("SELECT Sha, MessageId, Bytes FROM Mail WHERE Print = @0", Print)
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                If Not Reader.Read() Then Return Nothing
                Return New MailKept With {.Sha = Reader.GetString(0), .MessageId = Reader.GetString(1), .Bytes = Reader.GetInt64(2)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The host still holds a message already here, under Uid. The row takes the uid unless the
    ''' uid it has is one the host still lists (a second copy); a message the host lists again is
    ''' held there again.
    ''' </summary>
    Public Sub Heard(Print As String, Uid As String, Live As HashSet(Of String))
        Dim Known As MailRow = Row(Print)
        If Known Is Nothing OrElse String.IsNullOrEmpty(Uid) Then Return
        Dim Keeps As Boolean = Known.ServerUid <> "" AndAlso Known.ServerUid <> Uid AndAlso Live IsNot Nothing AndAlso Live.Contains(Known.ServerUid)
        If Keeps Then Return
        Run("UPDATE Mail SET ServerUid = @1, ServerState = @2 WHERE Print = @0", Print, Uid, HostState.Held)
    End Sub

    ''' <summary>The uids the sweep has asked the host to delete, or seen gone.</summary>
    Public Function SweptUids() As HashSet(Of String)
        Return New HashSet(Of String)((From R In Read("WHERE ServerUid <> '' AND ServerState IN (@0, @1)", HostState.Asked, HostState.Gone) Select R.ServerUid), StringComparer.Ordinal)
    End Function

    ''' <summary>The uids of messages once stored here, whether their copy is still here or not.</summary>
    Friend Function Collected() As HashSet(Of String)
        Return New HashSet(Of String)((From R In Read("WHERE ServerUid <> '' AND Sha <> ''") Select R.ServerUid), StringComparer.Ordinal)
    End Function

    Public Function Setting(Key As String) As String
        Try
            Using Cmd As SqliteCommand = Made("SELECT Value FROM Settings WHERE Key = @0", Key)
                Dim Found As Object = Cmd.ExecuteScalar()
                Return If(Found IsNot Nothing AndAlso Found IsNot DBNull.Value, CStr(Found), "")
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Sub SetSetting(Key As String, Value As String)
        Run("INSERT INTO Settings (Key, Value) VALUES (@0, @1) ON CONFLICT (Key) DO UPDATE SET Value = excluded.Value", Key, Value)
    End Sub

    ''' <summary>The message's local file is gone for good: the row stays, so it is never fetched again.</summary>
    Public Sub Lost(Print As String)
        Run("UPDATE Mail SET Present = 0, Path = '', Flags = Flags | @1 WHERE Print = @0", Print, MailMark.Cleared)
    End Sub

    ''' <summary>A new message judged and about to be collected: its card, not yet present.</summary>
    Friend Sub Note(One As MailSummary)
        Run("INSERT INTO Mail (Print, ServerUid, Basket, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, SpamScore, SpamReason, MessageId) VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @13) " &
            "ON CONFLICT (Print) DO UPDATE SET ServerUid = excluded.ServerUid, Basket = excluded.Basket, SpamScore = excluded.SpamScore, SpamReason = excluded.SpamReason WHERE Present = 0",
            One.Print, One.Uid, CInt(One.Basket), One.FromName, One.FromAddress, One.ToLine, One.CcLine, One.Subject,
            One.Date.ToUniversalTime().Ticks, One.Received.Ticks, One.Bytes, One.SpamScore, One.ScoreReason, One.MessageId)
    End Sub

    ''' <summary>The message is on disk at Path (relative to the mailbox).</summary>
    Friend Sub Stored(Print As String, Path As String, Got As StoreResult)
        Run("UPDATE Mail SET Path = @1, Present = 1, Bytes = @2, Sha = @3, MessageId = @4, ServerState = @5, Filed = @6, Flags = (Flags & ~@8) | @7 WHERE Print = @0",
            Print, Path, Got.Bytes, Got.Sha, Got.MessageId, HostState.Held, Date.Now.Ticks, If(Got.HasAttachment, MailMark.HasAttachment, 0), MailMark.Cleared)
    End Sub

    ''' <summary>A message found on disk where the index had none present: a present card, with no uid when new.</summary>
    Friend Sub Found(One As MailSummary, Path As String, Sha As String)
        Run("INSERT INTO Mail (Print, Basket, Path, Present, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, Sha, MessageId, Filed) VALUES (@0, @1, @2, 1, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @9) " &
            "ON CONFLICT (Print) DO UPDATE SET Basket = excluded.Basket, Path = excluded.Path, Present = 1, Sha = excluded.Sha WHERE Present = 0",
            One.Print, CInt(One.Basket), Path, One.FromName, One.FromAddress, One.ToLine, One.CcLine, One.Subject,
            One.Date.ToUniversalTime().Ticks, One.Received.Ticks, One.Bytes, Sha, One.MessageId)
    End Sub

    Friend Sub Filed(Print As String, Basket As MailBasket, Path As String)
        Run("UPDATE Mail SET Basket = @1, Path = @2, Filed = @3 WHERE Print = @0", Print, CInt(Basket), Path, Date.Now.Ticks)
    End Sub

    Friend Sub Missing(Print As String)
        Run("UPDATE Mail SET Present = 0 WHERE Print = @0", Print)
    End Sub

    Friend Sub Hosted(Print As String, State As Integer)
        Run("UPDATE Mail SET ServerState = @1 WHERE Print = @0", Print, State)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Link.Dispose()
        Catch Ex As Exception
        End Try
    End Sub

End Class
