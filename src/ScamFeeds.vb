''' <summary>
''' Freely downloadable lists of known scam sites and phishing links —
''' the thing free antivirus software uses, only here it flags the
''' mail that carries the link. The lists come straight off the list's
''' own export, online, as plain text, every line a web address.
''' Each gets fetched once in a while at most, kept on disk, and
''' read from there whenever it's needed any more.
''' </summary>
Public Class ScamFeeds

    ''' <summary>How long after a list was fetched it is old enough to fetch again.</summary>
    Public Shared Property Stale As TimeSpan = TimeSpan.FromHours(20)

    Private ReadOnly Folder As String
    Private ReadOnly Gate As New Object
    Private ReadOnly Sources As FeedSource()
    ''' <summary>
    ''' Only Refresh assigns this. It swaps in a whole new set under Gate, so Listed and Count never
    ''' see a half-filled one.
    ''' </summary>
    Private Listed_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private LoadedAt As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Lists used when nothing else is asked for.
    ''' </summary>
    Public Shared ReadOnly Property Usual() As FeedSource() =
        {New FeedSource With {.Name = "openphish",
                              .Url = "https://openphish.com/feed.txt"}}

    Public Sub New(Where As String, Optional From_ As IEnumerable(Of FeedSource) = Nothing)
        Folder = Where
        Sources = If(From_ Is Nothing, Usual, From_.ToArray)
    End Sub

    ''' <summary>The usual home of the lists, in the local application data.</summary>
    Public Shared Function Usually() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                               "Zenratro", "Desktop Minder", "Feeds")
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            SyncLock Gate
                Return Listed_.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Fetches any list that's stale, down from the net — or leaves a
    ''' fresh copy alone — then reloads it all and gives back yes if
    ''' anything was loaded. A list that fails to download falls back on
    ''' the copy already on disk, if there is one.
    ''' </summary>
    Public Function Refresh(Optional Force As Boolean = False) As Boolean
        Try
            IO.Directory.CreateDirectory(Folder)
        Catch ex As Exception
        End Try
        ' The new set is built apart and swapped in at the end, so lookups keep answering from the
        ' old set while lists download. A source that yields nothing this time drops out. If no
        ' source yields anything, the set comes up empty, and the return value is the only sign of
        ' it.
        Dim Loaded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each One In Sources
            ' One source failing doesn't stop the others.
            Try
                Dim File_ = IO.Path.Combine(Folder, Safe(One.Name) & ".txt")
                Dim Stamp = IO.Path.Combine(Folder, Safe(One.Name) & ".stamp")
                ' Force skips both the freshness check and the one-hour hold. A failed download
                ' leaves the old copy, which is still read below.
                If Force OrElse Old(File_, Stamp) Then Download(One, File_, Stamp)
                If Not IO.File.Exists(File_) Then Continue For
                ' List lines keep their query, and Listed looks up both forms of a mail's address
                ' to match them.
                For Each Line In IO.File.ReadLines(File_)
                    Dim Url = Normal(Line, True)
                    If Url <> "" Then Loaded.Add(Url)
                Next
            Catch ex As Exception
            End Try
        Next
        SyncLock Gate
            Listed_ = Loaded
            LoadedAt = DateTime.UtcNow
        End SyncLock
        Return Loaded.Count > 0
    End Function

    ''' <summary>
    ''' True if the address is on one of the lists — matched both on
    ''' its own and with its query kept on the end.
    ''' </summary>
    Public Function Listed(Url As String) As Boolean
        Dim Clean = Normal(Url)
        If Clean = "" Then Return False
        SyncLock Gate
            Return Listed_.Contains(Clean) OrElse Listed_.Contains(Normal(Url, True))
        End SyncLock
    End Function

    Private Shared Function Old(File_ As String, Stamp As String) As Boolean
        Try
            ' A fetch turned down is not fetched again for an hour — so
            ' a source with no copy of its own is not asked again on the
            ' next pass when nothing can come of it.
            Dim Tried = File_ & ".tried"
            Dim Asked As Long
            ' The hold runs from the last refusal. Ticks out of DateTime's range throw and land in
            ' the catch, which asks for a fetch. Ticks ahead of now keep the hold on.
            If IO.File.Exists(Tried) AndAlso
               Long.TryParse(IO.File.ReadAllText(Tried).Trim(), Asked) AndAlso
               DateTime.UtcNow - New DateTime(Asked, DateTimeKind.Utc) < TimeSpan.FromHours(1) Then Return False
            If Not IO.File.Exists(File_) OrElse Not IO.File.Exists(Stamp) Then Return True
            Dim Fetched As Long
            ' An unreadable stamp counts as stale.
            If Not Long.TryParse(IO.File.ReadAllText(Stamp).Trim(), Fetched) Then Return True
            ' With Stale at 20 hours, a list stamped 08:00 UTC is due again after 04:00 the next
            ' day.
            Return DateTime.UtcNow - New DateTime(Fetched, DateTimeKind.Utc) > Stale
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Optional stand-in for the download: given an address, it hands back the text found there.
    ''' </summary>
    Public Property Fetch As Func(Of String, String) = Nothing

    ''' <summary>
    ''' Carries the list down off the net and leaves a copy on disk.
    ''' A page handed back instead of a list is not kept.
    ''' </summary>
    Private Sub Download(One As FeedSource, File_ As String, Stamp As String)
        Dim Got As String = Nothing
        Try
            ' An exception here leaves Got at Nothing, which is handled as a refusal.
            Got = If(Fetch IsNot Nothing, Fetch.Invoke(One.Url), Fetched(One.Url))
        Catch ex As Exception
        End Try
        ' Text starting with "<" is taken for an HTML page rather than a list. Neither case
        ' touches the copy or stamp already on disk.
        If String.IsNullOrWhiteSpace(Got) OrElse
           Got.TrimStart().StartsWith("<", StringComparison.Ordinal) Then
            ' Refused or handed back a page — say so, so a list that's
            ' simply gone won't be knocking at the door every pass.
            Try : IO.File.WriteAllText(File_ & ".tried", DateTime.UtcNow.Ticks.ToString()) : Catch ex As Exception : End Try
            Return
        End If
        Try
            ' The text goes to a side file first and is then moved over, so a failed write leaves
            ' the previous copy whole.
            Dim Part = File_ & ".part"
            IO.File.WriteAllText(Part, Got)
            IO.File.Copy(Part, File_, True) : IO.File.Delete(Part)
            ' The stamp is written only after the move. If it fails, the new copy stays but is
            ' fetched again next pass.
            IO.File.WriteAllText(Stamp, DateTime.UtcNow.Ticks.ToString())
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function Fetched(Url As String) As String
        Using Web As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
            Web.DefaultRequestHeaders.UserAgent.ParseAdd("DesktopMinder/1.0 (+personal mail filter)")
            Using Answer = Web.GetAsync(Url, Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                If Not Answer.IsSuccessStatusCode Then Return Nothing
                ' A list has no business being anywhere near this big — turn
                ' the page down rather than hold it.
                If Answer.Content.Headers.ContentLength.HasValue AndAlso
                   Answer.Content.Headers.ContentLength.Value > 20 * 1024 * 1024 Then Return Nothing
                Dim Text = Answer.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                Return If(Text.Length > 20 * 1024 * 1024, Nothing, Text)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Boils an address down to its host, without a leading www., and its
    ''' path. KeepQuery keeps the query too, for a line of a list, where
    ''' it's part of the entry; it's dropped for an address out of a mail.
    ''' </summary>
    Friend Shared Function Normal(Url As String, Optional KeepQuery As Boolean = False) As String
        Try
            Dim Clean = If(Url, "").Trim()
            If Clean = "" Then Return ""
            If Not Clean.Contains("://") Then Clean = "http://" & Clean
            Dim Parsed As Uri = Nothing
            If Not Uri.TryCreate(Clean, UriKind.Absolute, Parsed) OrElse Parsed.Host = "" Then Return ""
            ' Scheme, port, user info and fragment are all dropped, so http and https entries
            ' match alike.
            Dim Addr = Parsed.Host.ToLowerInvariant()
            If Addr.StartsWith("www.") Then Addr = Addr.Substring(4)
            Dim Path = Parsed.AbsolutePath.TrimEnd("/"c)
            Return Addr & Path & If(KeepQuery, Parsed.Query, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function Safe(Name As String) As String
        ' Anything but a letter, digit or hyphen becomes "_", so "open.phish" gives "open_phish".
        ' Names that fold alike share a file.
        Dim S = "" : For Each Ch In If(Name, "") : S &= If(Char.IsLetterOrDigit(Ch) OrElse Ch = "-"c, Ch, "_"c) : Next
        Return If(S = "", "list", S)
    End Function

End Class
