' Runs a track queue shown in an owner-drawn list and plays it on the two decks of a Decks engine,
' so one track can fade into the next. Paths come in through Gather, PlayNow/PlayNext/PlayLast,
' ShowFolder(s) and drag-drop; folders are expanded on a worker thread and marshalled back, then
' Keep filters to media, inserts the paths and keeps At on the same track. PlayAt, Begin_ and the
' Cue, Ticks, Rest and Hush timers drive playback: Schedule arms Cue so a cross-fade starts before
' the end, Begin_ swaps Side, and Engine_Ended waits out a gap or moves on through Following.
' FileChanges events rename, drop or briefly release queued files, and the Join, Fades and Repeat
' settings are mirrored into the slider, radio buttons and skip bar.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions

Public Class PlaylistBox

    Private WithEvents Engine As Decks

    ''' <summary>
    ''' Index, 0 or 1, of the deck that holds the current track. Begin_ flips it, and the other deck
    ''' is always 1 - Side.
    ''' </summary>
    Private Side As Integer = 0
    ''' <summary>
    ''' Set on the first Wake call even if creating the engine fails, so creation is tried only
    ''' once.
    ''' </summary>
    Private Started As Boolean = False
    ''' <summary>
    ''' Full paths in play order. Every index-based member (At, Aiming, SelectedRows, Moved.Rows)
    ''' refers to positions in this list.
    ''' </summary>
    Private ReadOnly Queue As New List(Of String)
    ''' <summary>
    ''' Position of the current track in Queue, or -1 when nothing is current. Every insert, remove,
    ''' shuffle and rearrange adjusts it so it follows the same path.
    ''' </summary>
    Private At As Integer = -1

    ''' <summary>
    ''' Display names from the Naming delegate, keyed by path. Ask writes it from a worker thread,
    ''' so every access locks the dictionary itself.
    ''' </summary>
    Private ReadOnly Named As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Event Woke()
    Public Event Changed_()
    Public Event SettingsChanged()

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Describing As Func(Of String, String) = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Naming As Func(Of String, String) = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Unfolds As Func(Of String, String) = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Choosing As Func(Of List(Of String), List(Of String)) = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property NoCover As Image = Nothing

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Sleeves As Func(Of String, Image) = Nothing

    ''' <summary>
    ''' Non-null while a folder scan is running. Waiting creates it and disposes it.
    ''' </summary>
    Private Held_ As Busy = Nothing
    ''' <summary>
    ''' Pending background load started by Preload. Loaded waits on it before touching a deck, so
    ''' two loads never run on a deck at once.
    ''' </summary>
    Private Ahead_ As Task = Nothing
    ''' <summary>
    ''' Track that Ahead_ is loading. Preload uses it to skip starting the same load twice.
    ''' </summary>
    Private AheadFor As String = ""
    ''' <summary>
    ''' Queue snapshot taken by Shuffle for Undo. Forget clears it whenever paths are added, so Undo
    ''' can never restore a list that is missing newer tracks.
    ''' </summary>
    Private Was As List(Of String) = Nothing
    Private WasAt As Integer = -1

    ''' <summary>
    ''' Path whose release made the decks stop. The three fields below it hold the index, position
    ''' and play state to restore when the file is back.
    ''' </summary>
    Private LetGo As String = ""
    Private LetGoAt As Integer = -1
    Private LetGoMs As Long = 0
    Private LetGoPlaying As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Verbs As Action(Of ToolStripItemCollection, IList(Of String)) = Nothing

    Private WithEvents Clock As New Timer With {.Interval = 200}

    ''' <summary>
    ''' Counts consecutive tracks that failed to load, so PlayAt stops skipping forward after it has
    ''' tried as many tracks as the queue holds.
    ''' </summary>
    Private Passed As Integer = 0

    ''' <summary>
    ''' MIDI tracks whose render failed or threw. Unmade treats these as not needing a render, so
    ''' they are not retried on every play.
    ''' </summary>
    Private ReadOnly Unmakeable As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' True after CueAt, while the deck only holds a preload. Play then goes through PlayAt, which
    ''' applies Resume_ and starts the track properly.
    ''' </summary>
    Private Cued As Boolean = False
    ''' <summary>
    ''' Start position in milliseconds that the next PlayAt seeks to. PlayAt resets it to 0 once
    ''' used, and Elapsed reports it while the track is cued but not yet playing.
    ''' </summary>
    Private Resume_ As Long = 0

    ''' <summary>
    ''' Milliseconds for the level ramp on pause and resume. Hush waits 360 ms, a little longer than
    ''' this, before it really pauses.
    ''' </summary>
    Private Const Dip As Integer = 300

    ''' <summary>
    ''' Fires once after a pause ramp so the decks are paused only after their level has slid to
    ''' zero. While it is enabled, a pause is still in progress.
    ''' </summary>
    Private WithEvents Hush As New Timer With {.Interval = 360}

    Private _Repeat As Repeats = Repeats.Off

    Private _Fades As Crossings = Crossings.Auto
    ''' <summary>
    ''' Seconds in the range -2 to 2. A positive value is the cross-fade length and a negative value
    ''' is a silent gap between tracks (see Gap).
    ''' </summary>
    Private _Join As Double = 0
    Private Quiet_ As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Genres As Func(Of String, String) = Nothing

    ''' <summary>
    ''' True from Begin_ until Ticks_Tick or Engine_Ended, while both decks sound. Coming holds the
    ''' outgoing deck that must be stopped afterwards.
    ''' </summary>
    Private Crossing_ As Boolean = False
    Private Coming As Integer = -1

    ''' <summary>
    ''' Ticks ends a cross-fade, Cue starts one before the end of a track, and Rest waits out the
    ''' gap. Their intervals are set each time they are started.
    ''' </summary>
    Private WithEvents Ticks As New Timer With {.Interval = 1000}
    Private WithEvents Cue As New Timer With {.Interval = 1000}
    Private WithEvents Rest As New Timer With {.Interval = 1000}

    <DefaultValue(80)>
    Public Property Volume As Integer = 80

    <DefaultValue(False)>
    Public Property Muted As Boolean = False

    Private Stage_ As Stage = Nothing

    ''' <summary>
    ''' Insertion index shown as a drop marker while dragging. It can equal Queue.Count for after
    ''' the last row, and -1 hides the marker.
    ''' </summary>
    Private Aiming As Integer = -1
    Private BoldSong As Font = Nothing
    ''' <summary>
    ''' Row under the left button press that may become a drag, or -1. Pressed holds the point where
    ''' the press happened.
    ''' </summary>
    Private Carrying As Integer = -1
    Private Pressed As Point = Point.Empty

    Private WithEvents Creeping As New Timer With {.Interval = 120}
    ''' <summary>
    ''' Auto-scroll direction during a drag: -1 up, 1 down, 0 none.
    ''' </summary>
    Private Creep As Integer = 0

    ''' <summary>
    ''' Pixel gap between the cross-fade radio buttons. Spread_ adds it twice as 28.
    ''' </summary>
    Private Const Between_ As Integer = 14

    Public Sub New()
        InitializeComponent()
        ' FileChanges reports moves, deletions and lock releases of files. The four handlers
        ' marshal these to the UI thread before changing Queue.
        FileChanges.Listening()
        AddHandler FileChanges.Moved, AddressOf Track_Moved
        AddHandler FileChanges.Gone, AddressOf Track_Gone
        AddHandler FileChanges.Releasing, AddressOf Track_Releasing
        AddHandler FileChanges.Stayed, AddressOf Track_Stayed
        AddHandler Joins.Resize, Sub() Spread_()
        ' Lays out and labels the cross-fade panel once at start, so the label and positions are
        ' correct before any setting changes.
        Told_()
        Spread_()
        AddHandler Sleeve.DoubleClick, Sub() FullScreen()
        AddHandler Bar.Widened, AddressOf FullScreen
        AddHandler Bar.Pressed, AddressOf Toggle
        AddHandler Bar.Sought, AddressOf SeekTo
        AddHandler Bar.Turned, AddressOf SetLoudness
        AddHandler Bar.Hushed, AddressOf ToggleMute
        AddHandler Bar.Rewound, Sub() Nudge(-5000)
        AddHandler Bar.Forwarded, Sub() Nudge(5000)
        Menu_()
    End Sub

    ''' <summary>
    ''' Shows the current track's name, and the Describing text on a second line when it gives any.
    ''' With nothing current it shows the first queued track, and it clears the label when the queue
    ''' is empty.
    ''' </summary>
    Private Sub Said()
        Try
            Dim Path_ = If(At >= 0 AndAlso At < Queue.Count, Queue(At),
                           If(Queue.Count > 0, Queue(0), ""))
            If Path_ = "" Then
                Playing_.Text = ""
                Exit Sub
            End If

            Dim Name_ = Calls(Path_)
            Dim Says_ = ""
            If Describing IsNot Nothing Then
                Try
                    ' A failing or null description falls back to name only, so a faulty delegate
                    ' never blanks the label.
                    Says_ = If(Describing.Invoke(Path_), "")
                Catch ex As Exception
                End Try
            End If
            Playing_.Text = If(Says_ = "", Name_, Name_ & Environment.NewLine & Says_)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds playable files for a folder. A folder with music in it returns that music plus any
    ''' films beside it, sorted and passed through Choosing, and its subfolders are not searched.
    ''' Otherwise it recurses into subfolders in sorted order, handing each call the remaining
    ''' budget. Gathered passes Deep 2, so the folder, its children and its grandchildren are
    ''' checked, and deeper folders are not.
    ''' </summary>
    Private Function Under(FolderPath As String, Optional Deep As Integer = 2,
                           Optional Most As Integer = 500) As List(Of String)
        Dim Direct As List(Of String) = AlbumArt.MusicUnder(FolderPath, 0, 500)
        If Direct.Count > 0 Then
            Try
                Direct.AddRange(Directory.EnumerateFiles(FolderPath).Where(AddressOf Playback.IsFilm))
            Catch ex As Exception
            End Try
            Direct = Direct.OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase).ToList()
            Return Chosen(Direct)
        End If

        ' Reached only when the folder had no direct music, so Direct is empty here and an empty
        ' list is returned.
        If Deep <= 0 OrElse Most <= 0 Then Return Direct

        Dim Got As New List(Of String)

        Try
            For Each Folder As String In Directory.EnumerateDirectories(FolderPath).OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase)
                ' The budget shrinks as results come in. For example, with Most 500 and 480 found,
                ' the next subfolder may add up to 20, and the trim below cuts any overshoot from
                ' a folder that returned its direct music untrimmed.
                Got.AddRange(Under(Folder, Deep - 1, Most - Got.Count))
                If Got.Count >= Most Then Exit For
            Next
        Catch ex As Exception
        End Try

        If Got.Count > Most Then Got.RemoveRange(Most, Got.Count - Most)
        Return Got
    End Function

    ''' <summary>
    ''' Lets the Choosing delegate filter or reorder a folder's files. It gets a copy, so it cannot
    ''' change Gathered, and a null result or an exception keeps the original list.
    ''' </summary>
    Private Function Chosen(Gathered As List(Of String)) As List(Of String)
        Dim By = Choosing
        If By Is Nothing Then Return Gathered
        Try
            Dim Back = By(New List(Of String)(Gathered))
            Return If(Back, Gathered)
        Catch ex As Exception
            Return Gathered
        End Try
    End Function

    Public Function Gathered(FolderPath As String) As List(Of String)
        Return If(Directory.Exists(FolderPath), Under(FolderPath, 2, 500), New List(Of String))
    End Function

    ''' <summary>
    ''' Maps a path through the Unfolds delegate, for example to resolve a shortcut. Null or empty
    ''' results and exceptions keep the input path.
    ''' </summary>
    Private Function Stood(Path_ As String) As String
        Dim By = Unfolds
        If By Is Nothing OrElse String.IsNullOrEmpty(Path_) Then Return Path_
        Try
            Dim Back = By(Path_)
            Return If(String.IsNullOrEmpty(Back), Path_, Back)
        Catch ex As Exception
            Return Path_
        End Try
    End Function

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Tracks As IReadOnlyList(Of String)
        Get
            ' Exposes the live list as read-only, so callers see later changes without being able
            ' to make them.
            Return Queue
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Titles As IReadOnlyList(Of String)
        Get
            Return Queue.Select(AddressOf Calls).ToList()
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Playing As Integer
        Get
            Return At
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Busy As Boolean
        Get
            ' True while a valid track is current. ShowAlbum and ShowFolders refuse to replace the
            ' queue while it holds.
            Return At >= 0 AndAlso At < Queue.Count
        End Get
    End Property

    ''' <summary>
    ''' Replaces the queue only when nothing is current and returns whether it did. Keep starts
    ''' preloading the first track because At is -1.
    ''' </summary>
    Public Function ShowAlbum(Paths As IEnumerable(Of String)) As Boolean
        If Me.Busy Then Return False
        Queue.Clear()
        At = -1
        Keep(Paths, Queue.Count)
        Cover()
        Return True
    End Function

    Public Sub Insert(Paths As IEnumerable(Of String), Where As Integer)
        Keep(Paths, Where)
    End Sub

    Public Sub Gather(Paths As IEnumerable(Of String), Where As Integer)
        Gather(Paths, Where, False)
    End Sub

    ''' <summary>
    ''' Without a directory among the inputs, the paths are added at once. Otherwise the whole list
    ''' is expanded on a worker thread with Spread and then added on the UI thread through
    ''' BeginInvoke, so the queue is changed only on the UI thread.
    ''' </summary>
    Private Sub Gather(Paths As IEnumerable(Of String), Where As Integer, ThenPlay As Boolean)
        If Paths Is Nothing Then Exit Sub
        ' Each input goes through Unfolds first, so a shortcut is judged by its target and dropped
        ' if it resolves to nothing.
        Dim Wanted = Paths.Select(AddressOf Stood).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
        If Wanted.Count = 0 Then Exit Sub

        If Not Wanted.Any(AddressOf Directory.Exists) Then
            Landed(Wanted, Where, ThenPlay)
        Else
            Waiting(True)
            Task.Run(Sub()
                         Dim Found = Spread(Wanted)
                         Try
                             ' The control may have been closed during the scan, and BeginInvoke
                             ' on a control without a handle would throw, so the result is dropped
                             ' instead.
                             If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                             BeginInvoke(New Action(Sub()
                                                        Waiting(False)
                                                        Landed(Found, Where, ThenPlay)
                                                    End Sub))
                         Catch ex As Exception
                         End Try
                     End Sub)
        End If
    End Sub

    Private Sub Landed(Found As List(Of String), Where As Integer, ThenPlay As Boolean)
        ' Clamps the insertion point. PlayLast passes Integer.MaxValue, which becomes Queue.Count,
        ' an append.
        Dim Spot = Math.Max(0, Math.Min(Queue.Count, Where))
        Dim Before = Queue.Count
        Keep(Found, Spot)
        ' Plays only when Keep really added something, since Keep drops paths that are not media.
        If ThenPlay AndAlso Queue.Count > Before Then PlayAt(Spot)
    End Sub

    Public Sub PlayNow(Paths As IEnumerable(Of String))
        ' Clears first, so insertion at 0 makes the new tracks the whole queue and PlayAt(0)
        ' starts the first of them.
        Clear()
        Gather(Paths, 0, True)
    End Sub

    Public Sub PlayNext(Paths As IEnumerable(Of String))
        ' Inserts after the current track, or at the top when none is current.
        Gather(Paths, If(Me.Busy, At + 1, 0), False)
    End Sub

    Public Sub PlayLast(Paths As IEnumerable(Of String))
        Gather(Paths, Integer.MaxValue, False)
    End Sub

    Public Function ShowFolder(FolderPath As String) As Boolean
        Return ShowFolders(New String() {FolderPath})
    End Function

    Public Function ShowFolders(Folders As IEnumerable(Of String)) As Boolean
        If Me.Busy Then Return False
        If Folders Is Nothing Then Return False

        ' Keeps only folders that exist, and reports False when none are left, so the queue is not
        ' cleared for nothing.
        Dim Wanted = Folders.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Where(AddressOf Directory.Exists).ToList()
        If Wanted.Count = 0 Then Return False

        Queue.Clear()
        At = -1
        Redraw()
        Waiting(True)
        Task.Run(Sub()
                     Dim Found As New List(Of String)
                     For Each Folder In Wanted
                         Found.AddRange(Under(Folder, 2, 500))
                     Next
                     Try
                         If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                         BeginInvoke(New Action(Sub()
                                                    Waiting(False)
                                                    ' Checked again because a track may have started
                                                    ' during the scan, and the found folders must not be
                                                    ' added to a queue that is now in use.
                                                    If Me.Busy Then Exit Sub
                                                    Keep(Found, Queue.Count)
                                                    Cover()
                                                End Sub))
                     Catch ex As Exception
                     End Try
                 End Sub)
        Return True
    End Function

    ''' <summary>
    ''' Shows or hides the busy indicator from any thread by re-posting itself to the UI thread.
    ''' Repeated calls with True keep a single instance.
    ''' </summary>
    Private Sub Waiting(Yes As Boolean)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            If InvokeRequired Then
                BeginInvoke(New Action(Of Boolean)(AddressOf Waiting), Yes)
                Exit Sub
            End If
            If Yes Then
                If Held_ Is Nothing Then Held_ = New Busy()
            ElseIf Held_ IsNot Nothing Then
                Held_.Dispose()
                Held_ = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops playback, empties the queue and drops the shuffle snapshot, then refreshes the list
    ''' and cover.
    ''' </summary>
    Public Sub Clear()
        Quiet()
        Queue.Clear()
        At = -1
        Forget()
        Redraw()
        Cover()
    End Sub

    Private Sub Forget()
        Was = Nothing
        WasAt = -1
    End Sub

    ''' <summary>
    ''' Central insert path. It drops blank and non-media paths, inserts at a clamped index and
    ''' shifts At when the current track sits at or after the insert point. For example, with At 2
    ''' and three tracks inserted at 2, At becomes 5. It then requests display names and, when
    ''' nothing is current, starts preloading the first track.
    ''' </summary>
    Private Sub Keep(Paths As IEnumerable(Of String), Where As Integer)
        If Paths Is Nothing Then Exit Sub
        Dim Wanted = Paths.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Where(AddressOf Playback.IsMedia).ToList()
        If Wanted.Count = 0 Then Exit Sub

        Dim Spot = Math.Max(0, Math.Min(Queue.Count, Where))
        Queue.InsertRange(Spot, Wanted)
        Forget()
        If At >= Spot Then At += Wanted.Count
        Redraw()
        Ask(Wanted)
        If At < 0 Then Preload(0, 0)
    End Sub

    ''' <summary>
    ''' Loads a track into the active deck in the background so a later play starts quickly,
    ''' optionally seeking to Milliseconds. It does nothing while playing or cross-fading, for
    ''' tracks that still need rendering, or when the engine cannot start.
    ''' </summary>
    Private Sub Preload(Which As Integer, Milliseconds As Long)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        If IsPlaying OrElse Crossing_ Then Exit Sub
        If Unmade(Queue(Which)) Then Exit Sub
        If Not Wake() Then Exit Sub

        Dim Track = Source(Queue(Which))
        ' Nothing to do if the same file is already on the deck or a load for it is still pending.
        If String.Equals(Engine.FileOn(Side), Track, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If Ahead_ IsNot Nothing AndAlso Not Ahead_.IsCompleted AndAlso
           String.Equals(AheadFor, Track, StringComparison.OrdinalIgnoreCase) Then Exit Sub

        ' Copies Side and the position into locals, so the task uses the values from the time it
        ' was queued even if Side changes later.
        Dim Deck = Side
        Dim Ms = Milliseconds
        AheadFor = Track
        Ahead_ = Task.Run(Sub()
                              Try
                                  If Engine.Load(Deck, Track) AndAlso Ms > 0 Then
                                      Dim L = Engine.Length(Deck)
                                      ' The engine seeks by fraction. For example, 30000 ms into a
                                      ' 120000 ms track seeks to 0.25, and a position beyond the
                                      ' length is ignored.
                                      If L > 0 AndAlso Ms < L Then Engine.Seek(Deck, CSng(Ms / L))
                                  End If
                              Catch ex As Exception
                              End Try
                          End Sub)
    End Sub

    ''' <summary>
    ''' Makes sure Track is on Deck before playing it, showing a wait cursor meanwhile. It first
    ''' waits for any pending preload, then reuses a file already loaded and idle on that deck, for
    ''' example from Preload, and only loads it anew otherwise.
    ''' </summary>
    Private Function Loaded(Deck As Integer, Track As String) As Boolean
        Dim Before = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            If Ahead_ IsNot Nothing AndAlso Not Ahead_.IsCompleted Then
                Try
                    Ahead_.Wait()
                Catch ex As Exception
                End Try
            End If
            Ahead_ = Nothing
            If String.Equals(Engine.FileOn(Deck), Track, StringComparison.OrdinalIgnoreCase) AndAlso
               Not Engine.IsPlaying(Deck) Then Return True
            Return Engine.Load(Deck, Track)
        Finally
            Me.Cursor = Before
        End Try
    End Function

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanUndo As Boolean
        Get
            Return Was IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shuffles the indices with a Fisher-Yates pass and builds the new queue from them, saving the
    ''' old order for Undo. Because Order(newIndex) holds the old index, IndexOf(At) is the current
    ''' track's new place. For example, Order = {2, 0, 1} with At 0 gives At 1.
    ''' </summary>
    Public Sub Shuffle()
        If Queue.Count < 2 Then Exit Sub
        Was = New List(Of String)(Queue)
        WasAt = At

        Dim Order As New List(Of Integer)(Enumerable.Range(0, Queue.Count))
        Dim Shuffled As List(Of String)
        ' Static, so one generator serves every call and quick successive shuffles do not reuse a
        ' seed.
        Static Dice As New Random()
        For I = Order.Count - 1 To 1 Step -1
            Dim J = Dice.Next(I + 1)
            Dim T = Order(I)
            Order(I) = Order(J)
            Order(J) = T
        Next
        Shuffled = Order.Select(Function(From_) Queue(From_)).ToList()

        Queue.Clear()
        Queue.AddRange(Shuffled)
        If At >= 0 Then At = Order.IndexOf(At)
        Redraw()
    End Sub

    ''' <summary>
    ''' Restores the queue and current index saved by the last Shuffle. The snapshot is used once.
    ''' </summary>
    Public Sub Undo()
        If Was Is Nothing Then Exit Sub
        Queue.Clear()
        Queue.AddRange(Was)
        At = WasAt
        Was = Nothing
        WasAt = -1
        Redraw()
    End Sub

    ''' <summary>
    ''' The move handlers run on whatever thread FileChanges raises them on. They post to the UI
    ''' thread because Queue and the list are changed only there.
    ''' </summary>
    Private Sub Track_Moved(OldPath As String, NewPath As String)
        If IsDisposed Then Exit Sub

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Relocated(OldPath, NewPath)))
        Else
            Relocated(OldPath, NewPath)
        End If
    End Sub

    Private Sub Track_Gone(FullPath As String)
        If IsDisposed Then Exit Sub

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Removed(FullPath)))
        Else
            Removed(FullPath)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every queued path inside OldPath, whether a file or a folder, to its new location.
    ''' Each cached display name moves with its path so the title stays. A file released earlier
    ''' that has now reappeared under the new location is restored through Resumed.
    ''' </summary>
    Public Sub Relocated(OldPath As String, NewPath As String)
        Dim Changed = False
        For I = 0 To Queue.Count - 1
            Dim Track = Queue(I)
            If Not FileChanges.Within(Track, OldPath) Then Continue For
            Dim NewTrack = FileChanges.Rebased(Track, OldPath, NewPath)
            Queue(I) = NewTrack
            Dim Given As String = Nothing
            ' Ask writes Named from a worker thread, so this takes its lock too.
            SyncLock Named
                If Named.TryGetValue(Track, Given) Then
                    Named.Remove(Track)
                    Named(NewTrack) = Given
                End If
            End SyncLock
            Changed = True
        Next
        If Changed Then Redraw()
        If LetGo <> "" AndAlso FileChanges.Within(LetGo, OldPath) Then Resumed()
    End Sub

    ''' <summary>
    ''' Uses Invoke rather than BeginInvoke, so the raising thread waits until Releasing has stopped
    ''' the decks.
    ''' </summary>
    Private Sub Track_Releasing(FullPath As String)
        If IsDisposed Then Exit Sub

        If InvokeRequired Then
            Invoke(New Action(Sub() Releasing(FullPath)))
        Else
            Releasing(FullPath)
        End If
    End Sub

    Private Sub Track_Stayed(FullPath As String)
        If IsDisposed Then Exit Sub

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Stayed(FullPath)))
        Else
            Stayed(FullPath)
        End If
    End Sub

    ''' <summary>
    ''' Called when a file is about to be changed elsewhere. If either deck holds a file at or under
    ''' FullPath, it records the current index, position and play state in the LetGo fields and
    ''' stops both decks. Stayed or Relocated later call Resumed to restore them.
    ''' </summary>
    Public Sub Releasing(FullPath As String)
        If Engine Is Nothing OrElse String.IsNullOrWhiteSpace(FullPath) Then Exit Sub
        Dim Holding As Boolean = False
        For I = 0 To 1
            Try
                If FileChanges.Within(Engine.FileOn(I), FullPath) Then Holding = True
            Catch ex As Exception
            End Try
        Next
        If Not Holding Then Exit Sub

        LetGo = FullPath
        If At >= 0 AndAlso At < Queue.Count Then
            LetGoAt = At
            LetGoMs = Elapsed
            LetGoPlaying = IsPlaying
        Else
            LetGoAt = -1
            LetGoMs = 0
            LetGoPlaying = False
        End If
        Stopping()
    End Sub

    Public Sub Stayed(FullPath As String)
        If LetGo <> "" AndAlso FileChanges.Within(LetGo, FullPath) Then Resumed()
    End Sub

    ''' <summary>
    ''' Restores the state saved by Releasing: it cues the saved track at the saved position and
    ''' plays it if it was playing. With no valid saved track it only preloads the first track when
    ''' nothing is current. The saved fields are cleared either way.
    ''' </summary>
    Private Sub Resumed()
        LetGo = ""
        Try
            If LetGoAt >= 0 AndAlso LetGoAt < Queue.Count Then
                CueAt(LetGoAt, LetGoMs)
                If LetGoPlaying Then Play()
            ElseIf At < 0 AndAlso Queue.Count > 0 Then
                Preload(0, 0)
            End If
        Catch ex As Exception
        End Try
        LetGoAt = -1
        LetGoMs = 0
        LetGoPlaying = False
    End Sub

    ''' <summary>
    ''' Drops every queued path at or under FullPath. Removal goes from the highest index down so
    ''' lower indices stay valid. If the current track was removed while playing, playback goes on
    ''' with the track that slid into its place. For example, with rows 1 and 3 gone and At 3, Then_
    ''' becomes 2, the track that was at 4.
    ''' </summary>
    Public Sub Removed(FullPath As String)
        Dim Gone = Enumerable.Range(0, Queue.Count).Where(Function(R) FileChanges.Within(Queue(R), FullPath)).ToList()
        If Gone.Count = 0 Then Exit Sub

        Dim Hit = Gone.Contains(At)
        Dim WasPlaying = Hit AndAlso Engine IsNot Nothing AndAlso Engine.IsPlaying(Side)
        Dim Then_ = If(Hit, At, -1)
        ' Quiet sets At to -1, so the At adjustments in the loop only matter when the current
        ' track survives.
        If Hit Then Quiet()
        For Each R In Gone.OrderByDescending(Function(R2) R2)
            Queue.RemoveAt(R)
            If At > R Then At -= 1
            If Then_ > R Then Then_ -= 1
        Next
        Redraw()
        If WasPlaying AndAlso Then_ >= 0 AndAlso Then_ < Queue.Count Then PlayAt(Then_)
    End Sub

    ''' <summary>
    ''' Removing the current track stops playback and leaves nothing current. Removing an earlier
    ''' row shifts At down by one.
    ''' </summary>
    Public Sub Remove(Which As Integer)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        If Which = At Then Quiet()
        Queue.RemoveAt(Which)
        If At > Which Then At -= 1
        Redraw()
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SelectedPaths As IList(Of String)
        Get
            Return SelectedRows.Where(Function(R) R >= 0 AndAlso R < Queue.Count) _
                               .Select(Function(R) Queue(R)).ToList()
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SongMenu As ContextMenuStrip
        Get
            Return Songs.ContextMenuStrip
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedRows As IList(Of Integer)
        Get
            ' Sorted ascending, so callers can rely on order. Moved.Rows and RemoveSelected depend
            ' on it.
            Return Songs.SelectedIndices.Cast(Of Integer)().OrderBy(Function(R) R).ToList()
        End Get
        Set(Value As IList(Of Integer))
            ' Indices past the end of the list are skipped, so a stale selection cannot throw.
            Songs.ClearSelected()
            If Value Is Nothing Then Exit Property
            For Each R In Value
                If R >= 0 AndAlso R < Songs.Items.Count Then Songs.SetSelected(R, True)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Deletes the selected rows from the highest index down, stopping playback if the current
    ''' track is among them. It then selects the row now at the first removed index, or the last row
    ''' when the removal reached the end. The selection is set after Redraw because rebuilding the
    ''' items clears it.
    ''' </summary>
    Public Sub RemoveSelected()
        Dim Items_ = SelectedRows.Where(Function(R) R >= 0 AndAlso R < Queue.Count).ToList()
        If Items_.Count = 0 Then Exit Sub

        If Items_.Contains(At) Then Quiet()
        For Each R In Items_.OrderByDescending(Function(R2) R2)
            Queue.RemoveAt(R)
            If At > R Then At -= 1
        Next
        Redraw()
        Dim Next_ = Math.Min(Items_.Min(), Queue.Count - 1)
        If Next_ >= 0 Then Songs.SelectedIndex = Next_
    End Sub

    ''' <summary>
    ''' Moves the given rows as a block to insertion point Where, counted in positions before the
    ''' move. Example: queue A B C D E F, rows {1, 3}, Where 5, At 2 (C). Then At_ = 5 - 2 = 3,
    ''' removal leaves A C E F, insertion gives A C E B D F, and At becomes 1, still C.
    ''' </summary>
    Public Sub Rearrange(Rows As IEnumerable(Of Integer), Where As Integer)
        If Rows Is Nothing Then Exit Sub
        Dim Items_ = Rows.Where(Function(R) R >= 0 AndAlso R < Queue.Count).Distinct() _
                         .OrderBy(Function(R) R).ToList()
        If Items_.Count = 0 Then Exit Sub

        Dim Lifted = Items_.Select(Function(R) Queue(R)).ToList()
        ' Position of the current track inside the moved block, or -1 when it is not moved.
        Dim Mark = Items_.IndexOf(At)
        ' Subtracts the moved rows above Where, since removing them shifts the target up.
        Dim At_ = Where - Items_.Where(Function(R) R < Where).Count()

        For Each R In Items_.AsEnumerable().Reverse()
            Queue.RemoveAt(R)
        Next
        At_ = Math.Max(0, Math.Min(Queue.Count, At_))

        Queue.InsertRange(At_, Lifted)
        If Mark >= 0 Then
            At = At_ + Mark
        ElseIf At >= 0 Then
            ' A current track outside the block first shifts up by the moved rows above it, then
            ' down by the block's size if the block lands at or before it.
            Dim I = At - Items_.Where(Function(R) R < At).Count()
            If At_ <= I Then I += Lifted.Count
            At = I
        End If
        Redraw()

        ' Reselects the moved block after Redraw, which clears selection.
        SelectedRows = Enumerable.Range(At_, Lifted.Count).ToList()
    End Sub

    ''' <summary>
    ''' A cached display name wins when it is non-empty. Otherwise the name comes from the file
    ''' name.
    ''' </summary>
    Private Function Calls(FullPath As String) As String
        Dim Given As String = Nothing
        SyncLock Named
            If Named.TryGetValue(FullPath, Given) AndAlso Given <> "" Then Return Given
        End SyncLock

        Return Tidied(FullPath)
    End Function

    ''' <summary>
    ''' Strips a leading track number from the file name. For example, "03 - Intro" and "(12) Title"
    ''' become "Intro" and "Title". A name such as "1999" has no separator after at most three
    ''' digits and stays whole. If stripping leaves nothing, the unstripped name is kept.
    ''' </summary>
    Public Shared Function Tidied(FullPath As String) As String
        Try
            Dim Named_ = Path.GetFileNameWithoutExtension(FullPath)
            If Named_ = "" Then Return FullPath
            Dim Number As New Regex("^\s*[\[\(]?\d{1,3}[\]\)]?\s*[-.\s]\s*")
            Dim Went As String = Number.Replace(Named_, "")
            Return If(Went.Trim() = "", Named_, Went.Trim())
        Catch ex As Exception
            Return FullPath
        End Try
    End Function

    ''' <summary>
    ''' Fetches display names from the Naming delegate on a worker thread. It works on a copy of the
    ''' list and skips blank results or exceptions per file, then posts one Redraw so the list shows
    ''' the new names.
    ''' </summary>
    Private Sub Ask(Wanted As List(Of String))
        Dim By = Naming
        If By Is Nothing Then Exit Sub

        Dim Have = Wanted.ToList()

        Task.Run(Sub()
                     For Each File_ In Have
                         Try
                             Dim Got = By(File_)
                             If String.IsNullOrWhiteSpace(Got) Then Continue For
                             SyncLock Named
                                 Named(File_) = Got.Trim()
                             End SyncLock
                         Catch ex As Exception
                         End Try
                     Next

                     Try
                         If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                         BeginInvoke(New Action(AddressOf Redraw))
                     Catch ex As Exception
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Creates the engine on first use, applying volume or mute, and starts the 200 ms Clock that
    ''' updates the bar. Later calls only report whether an engine exists, so a failed creation is
    ''' not retried.
    ''' </summary>
    Private Function Wake() As Boolean
        If Started Then Return Engine IsNot Nothing
        Started = True
        Try
            Engine = New Decks With {.Volume = If(Muted, 0, Volume)}
            Clock.Start()
            Return True
        Catch ex As Exception
            Engine = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hard-starts a track: it stops both decks, makes Which current and updates the list and
    ''' cover. A MIDI track without a render is rendered first and played by Prepare_. A load
    ''' failure skips to the next track. On success it applies any Resume_ position, starts at full
    ''' level, arms the cross-fade cue and renders the following track ahead of time.
    ''' </summary>
    Public Sub PlayAt(Which As Integer)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        If Not Wake() Then Exit Sub
        Stopping()

        At = Which
        Cued = False
        Redraw()
        Cover()

        If Unmade(Queue(At)) Then
            Prepare_(At, Queue(At))
            Exit Sub
        End If

        If Not Loaded(Side, Source(Queue(At))) Then
            Passed += 1
            ' Skipping stops once as many consecutive failures as there are tracks have happened,
            ' or at the end of the queue. For example, in a queue of 3 where every load fails,
            ' PlayAt(0) tries 1 and 2 and then goes quiet.
            If Passed < Queue.Count AndAlso At + 1 < Queue.Count Then
                PlayAt(At + 1)
            Else
                Quiet()
            End If
            Exit Sub
        End If

        Passed = 0

        If Resume_ > 0 Then
            Dim L = Engine.Length(Side)
            ' Seeks only when the deck is more than a second before the target, since a preload
            ' from CueAt may already have put it there.
            If L > 0 AndAlso Resume_ < L AndAlso Engine.Position(Side) < Resume_ - 1000 Then
                Engine.Seek(Side, CSng(Resume_ / L))
            End If
            Resume_ = 0
        End If

        Bar.Reset()

        Engine.Level(Side, 1)
        Engine.Play(Side)
        Apply()
        RaiseEvent Woke()

        Schedule()
        Prefetch()
    End Sub

    ''' <summary>
    ''' Renders a MIDI track while showing the busy indicator, then replays it with PlayAt. The
    ''' replay is skipped if the control was disposed, the current index changed or the queue no
    ''' longer holds the same track there. A failed render is added to Unmakeable so PlayAt does not
    ''' start another render.
    ''' </summary>
    Private Async Sub Prepare_(Which As Integer, Track As String)
        Using Held As New Busy()
            Try
                Dim Made As String = Await MidiRender.RenderAsync(Track)
                If Made = "" Then Unmakeable.Add(Track)
            Catch ex As Exception
                Unmakeable.Add(Track)
            End Try
        End Using

        If IsDisposed Then Exit Sub
        If At <> Which OrElse Which >= Queue.Count Then Exit Sub
        If Not String.Equals(Queue(Which), Track, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        PlayAt(Which)
    End Sub

    ''' <summary>
    ''' The path actually given to the engine: the rendered file for a MIDI track when one exists,
    ''' otherwise the track itself.
    ''' </summary>
    Private Function Source(Track As String) As String
        If Not MidiRender.IsMidi(Track) Then Return Track
        Dim Out = MidiRender.Rendered(Track)
        Return If(Out = "", Track, Out)
    End Function

    ''' <summary>
    ''' True only for a MIDI track when the renderer is ready, no render has failed for it and no
    ''' rendered file exists yet. These are the cases where playback must wait for a render.
    ''' </summary>
    Private Function Unmade(Track As String) As Boolean
        If Not MidiRender.IsMidi(Track) Then Return False
        If Not MidiRender.Ready Then Return False
        If Unmakeable.Contains(Track) Then Return False
        Return MidiRender.Rendered(Track) = ""
    End Function

    ''' <summary>
    ''' Starts rendering the track that Following will play next, so a cross-fade does not stall on
    ''' it. It skips the work when there is no distinct next track or it needs no render.
    ''' </summary>
    Private Sub Prefetch()
        Try
            Dim Next_ = Following(At)
            If Next_ < 0 OrElse Next_ = At Then Exit Sub
            If Not Unmade(Queue(Next_)) Then Exit Sub
            Dim This = Queue(Next_)
            ' A render that fails or throws is remembered on the UI thread, which also reads
            ' Unmakeable.
            MidiRender.RenderAsync(This).ContinueWith(Sub(Done)
                                                          If Done.Status <> TaskStatus.RanToCompletion OrElse Done.Result = "" Then _
                                                              BeginInvoke(New Action(Sub() Unmakeable.Add(This)))
                                                      End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Makes Which current at a position without playing it: the decks stop, Resume_ and Cued are
    ''' set and the track is preloaded at that position. A later Play goes through PlayAt and seeks
    ''' there.
    ''' </summary>
    Public Sub CueAt(Which As Integer, Milliseconds As Long)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        Stopping()

        At = Which
        Resume_ = Math.Max(0L, Milliseconds)
        Cued = True

        Bar.Reset()
        Redraw()
        Cover()
        Preload(Which, Resume_)
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Elapsed As Long
        Get
            If At < 0 Then Return 0
            ' While cued and not yet playing, the saved start position is reported instead of the
            ' deck position.
            If Resume_ > 0 AndAlso Not IsPlaying Then Return Resume_
            If Engine Is Nothing OrElse Not Engine.HasFile(Side) Then Return Resume_
            Try
                Return Engine.Position(Side)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return At >= 0 AndAlso Engine IsNot Nothing AndAlso Engine.IsPlaying(Side)
        End Get
    End Property

    ''' <summary>
    ''' Starts from the top when nothing is current, hard-starts a cued or unloaded track, and
    ''' otherwise resumes the loaded deck. A stopped deck is resumed from level 0 and slid up over
    ''' Dip ms. During a cross-fade the outgoing deck resumes too, and outside one the cue is
    ''' re-armed because Pause cancelled it.
    ''' </summary>
    Public Sub Play()
        If Queue.Count = 0 Then Exit Sub
        If At < 0 Then
            PlayAt(0)
        Else
            If Not Wake() Then Exit Sub
            If Cued OrElse Not Engine.HasFile(Side) Then
                Cued = False
                PlayAt(At)
            Else
                If Engine.HasFile(Side) AndAlso Not Engine.IsPlaying(Side) Then
                    Engine.Level(Side, 0)
                    Engine.Play(Side)
                    Engine.Slide(Side, 1, Dip)
                Else
                    Engine.Play(Side)
                End If
                If Crossing_ Then Engine.Play(1 - Side)
                If Not Crossing_ Then Schedule()
                RaiseEvent Woke()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A press during the pause ramp cancels the pending pause and slides the level back up instead
    ''' of starting anything.
    ''' </summary>
    Public Sub Toggle()
        If Not Wake() Then Exit Sub
        If Hush.Enabled Then
            Hush.Stop()
            Engine.Slide(Side, 1, Dip)
            ' Pause stopped the cue, so the next track's cue is set again.
            If Not Crossing_ Then Schedule()
        ElseIf Engine.IsPlaying(Side) Then
            Pause()
        Else
            Play()
        End If
    End Sub

    ''' <summary>
    ''' Pauses gently: it slides both sounding decks to 0 over Dip ms and cancels the cue and gap
    ''' timers, then lets Hush pause the decks after 360 ms, once the ramp is done. A second call
    ''' during the ramp is ignored.
    ''' </summary>
    Public Sub Pause()
        If Engine Is Nothing OrElse Not Engine.IsPlaying(Side) Then Exit Sub
        If Hush.Enabled Then Exit Sub
        Engine.Slide(Side, 0, Dip)
        If Crossing_ Then Engine.Slide(1 - Side, 0, Dip)
        Cue.Stop()
        Rest.Stop()
        Hush.Interval = 360
        Hush.Start()
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property NextCued As Boolean
        Get
            Return Cue.Enabled
        End Get
    End Property

    Private Sub Hush_Tick(sender As Object, e As EventArgs) Handles Hush.Tick
        Hush.Stop()
        If Engine Is Nothing Then Exit Sub
        Engine.Pause(Side)
        If Crossing_ Then Engine.Pause(1 - Side)
    End Sub

    ''' <summary>
    ''' Manual skip forward. It always moves to At + 1, even under Repeat One, and wraps only under
    ''' Repeat All. With one track and Repeat All, Next_ equals At and the track restarts. Past the
    ''' end without wrapping, playback stops.
    ''' </summary>
    Public Sub Ahead()
        Dim Next_ = At + 1
        If Next_ >= Queue.Count Then Next_ = If(Repeat = Repeats.All AndAlso Queue.Count > 0, 0, -1)
        If Next_ < 0 Then
            Quiet()
        ElseIf Next_ = At Then
            PlayAt(At)
        Else
            GoTo_(Next_)
        End If
    End Sub

    <DefaultValue(Repeats.Off)>
    Public Property Repeat As Repeats
        Get
            Return _Repeat
        End Get
        Set(Value As Repeats)
            _Repeat = Value
            ' Pushes the mode to the skip bar as its integer value, so the enum order must match
            ' what the bar expects.
            Skips.Looping = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Track that plays after From when a track ends. Repeat One returns From, otherwise the next
    ''' index, wrapping to 0 only under Repeat All. For example, with 5 tracks and From 4, it gives
    ''' 0 under All and -1 otherwise. A From of -1 gives 0.
    ''' </summary>
    Private Function Following(From As Integer) As Integer
        If Queue.Count = 0 Then Return -1
        If Repeat = Repeats.One AndAlso From >= 0 AndAlso From < Queue.Count Then Return From
        If From + 1 < Queue.Count Then Return From + 1
        Return If(Repeat = Repeats.All, 0, -1)
    End Function

    Private Sub Skips_Looped() Handles Skips.Looped
        ' Cycles Off, One, All and back to Off through the enum values 0 to 2.
        Chosen(CType((CInt(Repeat) + 1) Mod 3, Repeats))
    End Sub

    Private Sub Chosen(Wanted As Repeats)
        Repeat = Wanted
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Skips_Emptied() Handles Skips.Emptied
        Clear()
    End Sub

    ''' <summary>
    ''' Within the first 3 seconds of any track but the first, it goes to the previous track.
    ''' Otherwise it restarts the current one through SeekTo(0), which may cross-fade into the
    ''' track's own start.
    ''' </summary>
    Public Sub Back()
        If Not Wake() Then Exit Sub
        If At > 0 AndAlso Engine.Position(Side) < 3000 Then
            PlayAt(At - 1)
        ElseIf At >= 0 Then
            SeekTo(0)
        End If
    End Sub

    ''' <summary>
    ''' Stops playback and leaves nothing current, resetting the failure count and the position bar.
    ''' </summary>
    Public Sub Quiet()
        Stopping()
        At = -1
        Passed = 0
        Bar.Reset()
        Redraw()
    End Sub

    ''' <summary>
    ''' Cancels every playback timer and any cross-fade, then silences and stops both decks. PlayAt,
    ''' CueAt, Quiet and Releasing all start from this clean state.
    ''' </summary>
    Private Sub Stopping()
        Ticks.Stop()
        Cue.Stop()
        Rest.Stop()
        Hush.Stop()
        Crossing_ = False
        Coming = -1
        If Engine Is Nothing Then Exit Sub
        Engine.Level(0, 0)
        Engine.Level(1, 0)
        Engine.Stop_(0)
        Engine.Stop_(1)
    End Sub

    ''' <summary>
    ''' The engine may raise this off the UI thread, so the work is posted. Only the end of the
    ''' active deck counts. After a cross-fade the outgoing deck is no longer Side, so its end is
    ''' ignored. If the new track ends while its cross-fade is still running, the cross-fade is
    ''' closed first.
    ''' </summary>
    Private Sub Engine_Ended(Deck As Integer) Handles Engine.Ended
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            If Deck <> Side Then Exit Sub
            BeginInvoke(New Action(Sub()
                                       If Crossing_ Then
                                           Ticks.Stop()
                                           Crossing_ = False
                                           If Engine IsNot Nothing AndAlso Coming >= 0 Then Engine.Stop_(Coming)
                                           Coming = -1
                                       End If
                                       Finished()
                                   End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a track ended without a cross-fade. A negative Join holds silence with the Rest
    ''' timer before moving on. For example, Join -1.5 gives a 1500 ms wait.
    ''' </summary>
    Private Sub Finished()
        Dim Next_ = Following(At)
        If Next_ < 0 Then
            Quiet()
        ElseIf Gap > 0 Then
            Rest.Interval = CInt(Math.Max(1, Gap * 1000))
            Rest.Start()
        Else
            Onward(Next_)
        End If
    End Sub

    ''' <summary>
    ''' Replays the current track when Which equals At, as under Repeat One, and otherwise goes to
    ''' Which, which may cross-fade.
    ''' </summary>
    Private Sub Onward(Which As Integer)
        If Which < 0 OrElse Which >= Queue.Count Then
            Quiet()
        ElseIf Which = At Then
            PlayAt(At)
        Else
            GoTo_(Which)
        End If
    End Sub

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
        Report()
    End Sub

    Private Sub Report()
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            If Engine Is Nothing Then Exit Sub
            If At < 0 Then
                Bar.Show_(False, 0, 0)
                Exit Sub
            End If
            Bar.Show_(Engine.IsPlaying(Side), Engine.Position(Side), Engine.Length(Side))
        Catch ex As Exception
        End Try
    End Sub

    <DefaultValue(Crossings.Auto)>
    Public Property Fades As Crossings
        Get
            Return _Fades
        End Get
        Set(Wanted As Crossings)
            _Fades = Wanted
            Shown_()
        End Set
    End Property

    <DefaultValue(0.0)>
    Public Property Join As Double
        Get
            Return _Join
        End Get
        Set(Wanted As Double)
            ' Clamped to the slider's range of -2 to 2 seconds. For example, 3 becomes 2.
            _Join = Math.Max(-2.0, Math.Min(2.0, Wanted))
            Shown_()
        End Set
    End Property

    ''' <summary>
    ''' Copies Fades and Join into the radio buttons, slider and label. Quiet_ makes the change
    ''' handlers ignore these writes, so they do not set the properties again or raise
    ''' SettingsChanged.
    ''' </summary>
    Private Sub Shown_()
        If Quiet_ Then Exit Sub
        Quiet_ = True

        Try
            Never_.Checked = (_Fades = Crossings.Never)
            Auto_.Checked = (_Fades = Crossings.Auto)
            Always_.Checked = (_Fades = Crossings.Always)

            ' The slider counts quarter seconds. For example, Join 1.25 gives 5 and -0.5 gives -2.
            Dim Turn = CInt(_Join * 4)
            Slider.Value = Math.Max(Slider.Minimum, Math.Min(Slider.Maximum, Turn))

            Told_()
        Catch ex As Exception
        Finally
            Quiet_ = False
        End Try
    End Sub

    Private ReadOnly Property Gap As Double
        Get
            Return If(Join < 0.0, -Join, 0.0)
        End Get
    End Property

    ''' <summary>
    ''' Cross-fade length into whatever plays next. Under Repeat One the track fades into itself, so
    ''' Rejoin decides. Nothing next means no fade.
    ''' </summary>
    Public Function Overlap() As Double
        Dim Next_ = Following(At)
        If Next_ < 0 Then Return 0.0
        If Next_ = At Then Return Rejoin()
        Return OverlapTo(Next_)
    End Function

    ''' <summary>
    ''' Never gives 0 and Always gives Join. Auto asks Crossing.Allows about this pair of tracks,
    ''' using their paths, genres and display names. A gap setting, no current track or Which equal
    ''' to At also give 0.
    ''' </summary>
    Public Function OverlapTo(Which As Integer) As Double
        If Join <= 0 Then Return 0.0
        If Fades = Crossings.Never Then Return 0.0
        If At < 0 OrElse At >= Queue.Count Then Return 0.0
        If Which < 0 OrElse Which >= Queue.Count OrElse Which = At Then Return 0.0

        If Fades = Crossings.Always Then Return Join

        Dim Out = Queue(At)
        Dim In_ = Queue(Which)

        If Crossing.Allows(Out, In_, GenreOf(Out), GenreOf(In_), Calls(Out), Calls(In_)) Then Return Join

        Return 0.0
    End Function

    ''' <summary>
    ''' Genre from the Genres delegate, with "" when there is no delegate, it returns null or it
    ''' throws.
    ''' </summary>
    Private Function GenreOf(Track As String) As String
        Dim By = Genres
        If By Is Nothing Then Return ""
        Try
            Return If(By(Track), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Arms Cue to fire Fade seconds before the active track ends, only while it plays outside a
    ''' cross-fade. Tracks shorter than twice the fade get no cue and simply end, for example a 3 s
    ''' track with a 2 s fade. For a 180000 ms track at 30000 ms with a 2 s fade, the cue fires in
    ''' 148000 ms.
    ''' </summary>
    Private Sub Schedule()
        Cue.Stop()
        If Crossing_ Then Exit Sub
        If Engine Is Nothing OrElse At < 0 Then Exit Sub
        If Not Engine.IsPlaying(Side) Then Exit Sub

        Dim Fade = Overlap()
        If Fade <= 0 Then Exit Sub

        Dim L = Engine.Length(Side)
        If L <= 0 Then Exit Sub
        If L < Fade * 2000 Then Exit Sub

        Dim Left = L - Engine.Position(Side) - CLng(Fade * 1000)
        ' A position already inside the fade window still fires the cue, after 1 ms.
        If Left < 1 Then Left = 1
        Cue.Interval = CInt(Math.Min(Left, Integer.MaxValue))
        Cue.Start()
    End Sub

    Private Sub Cue_Tick(sender As Object, e As EventArgs) Handles Cue.Tick
        Cue.Stop()
        Dim Next_ = Following(At)
        ' If the next track still needs a render, the cross-fade waits: the render is prompted and
        ' the check repeats every 500 ms.
        If Next_ >= 0 AndAlso Next_ <> At AndAlso Unmade(Queue(Next_)) Then
            Prefetch()
            Cue.Interval = 500
            Cue.Start()
            Exit Sub
        End If

        Dim Fade = Overlap()

        Try
            If Engine IsNot Nothing Then
                Dim Left = (Engine.Length(Side) - Engine.Position(Side)) / 1000.0
                ' Trims the fade to the time left, so it cannot outlast the outgoing track. For
                ' example, a 2 s fade with 1.3 s left becomes 1.3 s.
                If Left > 0 Then Fade = Math.Min(Fade, Left)
            End If
        Catch ex As Exception
        End Try

        Begin_(Next_, Fade, 0)
    End Sub

    ''' <summary>
    ''' Starts a cross-fade: it loads Which on the idle deck, optionally seeks it to fraction From,
    ''' then ramps the idle deck up and the active one down over the same time, at least 250 ms.
    ''' Side then points at the new deck and Coming at the old one. Ticks fires 100 ms after the
    ''' ramp to stop the old deck. A track that cannot load or needs rendering falls back to a hard
    ''' PlayAt.
    ''' </summary>
    Private Sub Begin_(Which As Integer, Seconds As Double, Optional From As Single = 0)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        If Seconds <= 0 Then Exit Sub
        If Crossing_ Then Exit Sub
        If Not Wake() Then Exit Sub

        If Unmade(Queue(Which)) OrElse Not Loaded(1 - Side, Source(Queue(Which))) Then
            PlayAt(Which)
            Exit Sub
        End If

        If From > 0 Then Engine.Seek(1 - Side, From)

        Dim Took = CInt(Math.Max(250, Seconds * 1000))

        Engine.Level(1 - Side, 0)
        Engine.Play(1 - Side)
        Engine.Slide(1 - Side, 1, Took)
        Engine.Slide(Side, 0, Took)

        Coming = Side
        Side = 1 - Side
        At = Which
        Crossing_ = True

        Redraw()
        Cover()

        Ticks.Interval = Took + 100
        Ticks.Start()
        Prefetch()
    End Sub

    ''' <summary>
    ''' Closes the cross-fade by stopping the outgoing deck, then arms the cue for the new track's
    ''' end.
    ''' </summary>
    Private Sub Ticks_Tick(sender As Object, e As EventArgs) Handles Ticks.Tick
        Ticks.Stop()
        If Not Crossing_ Then Exit Sub
        Crossing_ = False
        If Engine IsNot Nothing AndAlso Coming >= 0 Then Engine.Stop_(Coming)
        Coming = -1
        Schedule()
    End Sub

    Private Sub Rest_Tick(sender As Object, e As EventArgs) Handles Rest.Tick
        Rest.Stop()
        Onward(Following(At))
    End Sub

    ''' <summary>
    ''' Any change from the volume control also unmutes.
    ''' </summary>
    Private Sub SetLoudness(Level As Integer)
        Volume = Math.Max(0, Math.Min(100, Level))
        Muted = False
        Apply()
    End Sub

    Private Sub ToggleMute()
        Muted = Not Muted
        Apply()
    End Sub

    Private Sub Apply()
        Try
            ' Muting sends 0 to the engine but keeps Volume, so unmuting restores the previous
            ' level.
            If Engine IsNot Nothing Then Engine.Volume = If(Muted, 0, Volume)
            Bar.Loud(Volume, Muted)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves by a signed amount, clamped to the track. For example, at 3000 ms a nudge of -5000
    ''' goes to 0. The result is converted to the fraction SeekTo takes.
    ''' </summary>
    Public Sub Nudge(Milliseconds As Long)
        Try
            If Engine Is Nothing OrElse At < 0 Then Exit Sub
            Dim L = Engine.Length(Side)
            If L <= 0 Then Exit Sub
            Dim Where As Long = Math.Max(0L, Math.Min(L, Engine.Position(Side) + Milliseconds))
            SeekTo(CSng(Where / L))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SeekTo(Fraction As Single)
        Try
            If Engine Is Nothing OrElse At < 0 Then Exit Sub
            Dim Where As Single = Math.Max(0.0F, Math.Min(1.0F, Fraction))

            ' When the current track may cross-fade into itself and is playing, the seek becomes a
            ' cross-fade to the new spot on the other deck instead of a jump.
            Dim Fade = Rejoin()
            If Fade > 0 AndAlso Not Crossing_ AndAlso Engine.IsPlaying(Side) Then
                Cue.Stop()
                Begin_(At, Fade, Where)
                Exit Sub
            End If

            Engine.Seek(Side, Where)

            ' Re-arms the end cue because the time left has changed.
            If Not Crossing_ Then Schedule()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like OverlapTo, but asks whether the current track may fade into itself, for Repeat One and
    ''' seeking.
    ''' </summary>
    Private Function Rejoin() As Double
        If Join <= 0 Then Return 0.0
        If Fades = Crossings.Never Then Return 0.0
        If At < 0 OrElse At >= Queue.Count Then Return 0.0
        If Fades = Crossings.Always Then Return Join

        Dim Track = Queue(At)
        If Crossing.Allows(Track, Track, GenreOf(Track), GenreOf(Track), Calls(Track), Calls(Track)) _
                Then Return Join

        Return 0.0
    End Function

    ''' <summary>
    ''' Keeps a single full-screen window. A second call brings the open one forward, and closing it
    ''' clears the field so the next call builds a new one.
    ''' </summary>
    Public Sub FullScreen()
        If Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed Then
            Stage_.Activate()
            Exit Sub
        End If

        Dim Window As New Stage(Me) With {.Picture = Sleeve.Image}
        AddHandler Window.Toggled, Sub() Toggle()
        AddHandler Window.Skipped, Sub(Forward As Boolean)
                                       If Forward Then
                                           Ahead()
                                       Else
                                           Back()
                                       End If
                                   End Sub
        AddHandler Window.FormClosed, Sub() Stage_ = Nothing
        Stage_ = Window
        Window.Show(FindForm())
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsFullScreen As Boolean
        Get
            Return Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed
        End Get
    End Property

    Private Sub Staged()
        Try
            If IsFullScreen Then Stage_.Picture = Sleeve.Image
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes everything tied to the current track: the cover, the full-screen picture and the
    ''' title text, in that order so the picture copies the new cover.
    ''' </summary>
    Private Sub Cover()
        Covering()
        Staged()
        Said()
    End Sub

    ''' <summary>
    ''' Picks a cover for the current track, or the first track when none is current. The Sleeves
    ''' delegate is asked first, then the art file AlbumArt finds in the track's folder. Any failure
    ''' shows NoCover.
    ''' </summary>
    Private Sub Covering()
        Dim Track = If(At >= 0 AndAlso At < Queue.Count, Queue(At),
                       If(Queue.Count > 0, Queue(0), ""))
        If Track = "" Then
            Sleeve.Image = NoCover
            Exit Sub
        End If
        Try
            Dim UnderPic = SleeveOf(Track)
            If UnderPic IsNot Nothing Then
                Sleeve.Image = UnderPic
                Exit Sub
            End If

            Dim Cover_ = AlbumArt.In_(Path.GetDirectoryName(Track))
            If Cover_ = "" Then
                Sleeve.Image = NoCover
                Exit Sub
            End If

            ' A copy is shown, since Image.FromStream needs its stream for the image's lifetime.
            Using Stream As New MemoryStream(File.ReadAllBytes(Cover_))
                Using Art = Image.FromStream(Stream)
                    Sleeve.Image = New Bitmap(Art)
                End Using
            End Using
        Catch ex As Exception
            Sleeve.Image = NoCover
        End Try
    End Sub

    Private Function SleeveOf(Track As String) As Image
        Dim By = Sleeves
        If By Is Nothing Then Return Nothing
        Try
            Return By(Track)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds every row from Queue, which also clears the list's selection, then raises Changed_.
    ''' </summary>
    Private Sub Redraw()
        Try
            Songs.BeginUpdate()
            Songs.Items.Clear()
            For Each Track In Queue
                Songs.Items.Add(Calls(Track))
            Next
            Songs.EndUpdate()
            Songs.Invalidate()
            RaiseEvent Changed_()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True for MIDI tracks while the renderer is not ready, so the row is drawn greyed.
    ''' </summary>
    Private Function Voiceless(Index As Integer) As Boolean
        Try
            If Index < 0 OrElse Index >= Queue.Count Then Return False
            Return MidiRender.IsMidi(Queue(Index)) AndAlso Not MidiRender.Ready
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws a row with highlight when selected, grey text for MIDI that cannot play yet, and bold
    ''' for the current track, then the drop marker. The bold font is cached and rebuilt only when
    ''' the list font's name or size changes.
    ''' </summary>
    Private Sub Songs_DrawItem(sender As Object, e As DrawItemEventArgs) Handles Songs.DrawItem
        If e.Index < 0 OrElse e.Index >= Songs.Items.Count Then Exit Sub
        Dim Current = (e.Index = At)
        Dim Picked = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim Ink As Color

        Using Fill As New SolidBrush(If(Picked, SystemColors.Highlight, Songs.BackColor))
            e.Graphics.FillRectangle(Fill, e.Bounds)
        End Using

        Ink = If(Picked, SystemColors.HighlightText, Songs.ForeColor)
        If Not Picked AndAlso Voiceless(e.Index) Then Ink = SystemColors.GrayText

        If Current AndAlso (BoldSong Is Nothing OrElse BoldSong.Name <> Songs.Font.Name OrElse BoldSong.Size <> Songs.Font.Size) Then
            If BoldSong IsNot Nothing Then BoldSong.Dispose()
            BoldSong = New Font(Songs.Font, FontStyle.Bold)
        End If

        TextRenderer.DrawText(e.Graphics, CStr(Songs.Items(e.Index)), If(Current, BoldSong, Songs.Font),
                              New Rectangle(e.Bounds.Left + 6, e.Bounds.Top, e.Bounds.Width - 10, e.Bounds.Height),
                              Ink, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)

        If Aiming = e.Index Then Rule(e.Graphics, e.Bounds.Top)
        ' A marker at Queue.Count means after the last row, so it is drawn at that row's bottom
        ' edge.
        If Aiming = Songs.Items.Count AndAlso e.Index = Songs.Items.Count - 1 Then Rule(e.Graphics, e.Bounds.Bottom - 2)
    End Sub

    Private Shared Sub Rule(Canvas As Graphics, Y As Integer)
        Using Line As New Pen(SystemColors.Highlight, 2)
            Canvas.DrawLine(Line, 2, Y + 1, 400, Y + 1)
        End Using
    End Sub

    Private Sub Songs_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Songs.MouseDoubleClick
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' Clears the pending drag so the press of a double-click does not start one.
        Carrying = -1
        Dim Row = Songs.IndexFromPoint(e.Location)
        If Row < 0 OrElse Row >= Queue.Count Then Exit Sub
        GoTo_(Row)
    End Sub

    ''' <summary>
    ''' Changes track with a cross-fade when the pair allows one and a track is playing outside a
    ''' cross-fade, otherwise with a hard start.
    ''' </summary>
    Public Sub GoTo_(Which As Integer)
        If Which < 0 OrElse Which >= Queue.Count Then Exit Sub
        Dim Fade = OverlapTo(Which)
        If Fade > 0 AndAlso Not Crossing_ AndAlso Engine IsNot Nothing AndAlso Engine.IsPlaying(Side) Then
            Cue.Stop()
            Begin_(Which, Fade, 0)
        Else
            PlayAt(Which)
        End If
    End Sub

    Private Sub Songs_MouseDown(sender As Object, e As MouseEventArgs) Handles Songs.MouseDown
        If e.Button = MouseButtons.Right Then
            Dim Row = Songs.IndexFromPoint(e.Location)
            ' Right-clicking an unselected row selects only it, so the menu acts on that row.
            ' Right-clicking inside a multi-selection keeps it.
            If Row >= 0 AndAlso Not Songs.SelectedIndices.Contains(Row) Then Songs.SelectedIndex = Row
        ElseIf e.Button = MouseButtons.Left Then
            Carrying = Songs.IndexFromPoint(e.Location)
            Pressed = e.Location
        End If
    End Sub

    Private Sub Songs_MouseMove(sender As Object, e As MouseEventArgs) Handles Songs.MouseMove
        If e.Button <> MouseButtons.Left OrElse Carrying < 0 Then Exit Sub
        If Carrying >= Queue.Count Then Exit Sub
        ' A drag starts only after the pointer leaves the system drag rectangle, so ordinary
        ' clicks are not drags.
        If Math.Abs(e.X - Pressed.X) < SystemInformation.DragSize.Width AndAlso
           Math.Abs(e.Y - Pressed.Y) < SystemInformation.DragSize.Height Then Exit Sub

        Dim Row = Carrying
        Carrying = -1
        Dim Rows = SelectedRows.ToList()
        ' Drags the whole selection when the pressed row is part of it, otherwise just that row.
        If Not Rows.Contains(Row) Then Rows = New List(Of Integer) From {Row}
        Songs.DoDragDrop(New Moved(Rows), DragDropEffects.Move)
    End Sub

    Private Sub Songs_KeyDown(sender As Object, e As KeyEventArgs) Handles Songs.KeyDown
        If e.KeyCode = Keys.Delete Then
            e.Handled = True
            e.SuppressKeyPress = True
            RemoveSelected()
        End If
    End Sub

    Private Sub Songs_MouseUp(sender As Object, e As MouseEventArgs) Handles Songs.MouseUp
        Carrying = -1
    End Sub

    Private Sub Songs_DragEnter(sender As Object, e As DragEventArgs) Handles Songs.DragEnter
        e.Effect = Landing(e)
    End Sub

    Private Sub Songs_DragOver(sender As Object, e As DragEventArgs) Handles Songs.DragOver
        e.Effect = Landing(e)
    End Sub

    Private Sub Songs_DragLeave(sender As Object, e As EventArgs) Handles Songs.DragLeave
        Creeping.Stop()
        Aim(-1)
    End Sub

    ''' <summary>
    ''' Auto-scrolls while dragging within one and a half rows of the top or bottom edge. For
    ''' example, with 16 px rows the zone is 24 px.
    ''' </summary>
    Private Sub Crept(e As DragEventArgs)
        Try
            Dim Spot = Songs.PointToClient(New Point(e.X, e.Y))
            Dim Edge = CInt(Songs.ItemHeight * 1.5)
            If Spot.Y < Edge Then
                Creep = -1
            ElseIf Spot.Y > Songs.ClientSize.Height - Edge Then
                Creep = 1
            Else
                Creep = 0
            End If
            If Creep = 0 Then
                Creeping.Stop()
            ElseIf Not Creeping.Enabled Then
                Creeping.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls one row per tick and re-aims the marker, since the row under a still pointer changes
    ''' as the list moves.
    ''' </summary>
    Private Sub Creeping_Tick(sender As Object, e As EventArgs) Handles Creeping.Tick
        Try
            If Creep = 0 OrElse Songs.Items.Count = 0 Then
                Creeping.Stop()
                Exit Sub
            End If
            Dim First = Songs.TopIndex + Creep
            If First < 0 OrElse First >= Songs.Items.Count Then Exit Sub
            Songs.TopIndex = First
            Dim Spot = Songs.PointToClient(Control.MousePosition)
            Dim Row = Songs.IndexFromPoint(Spot)
            If Row >= 0 Then
                Dim Box = Songs.GetItemRectangle(Row)
                If Spot.Y > Box.Top + Box.Height \ 2 Then Row += 1
                Aim(Math.Max(0, Math.Min(Queue.Count, Row)))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Songs_DragDrop(sender As Object, e As DragEventArgs) Handles Songs.DragDrop
        Creeping.Stop()
        ' The drop point is read before Aim(-1) hides the marker.
        Dim Spot = Between(e)
        Aim(-1)
        Dim Carried = TryCast(Data(e, GetType(Moved)), Moved)
        If Carried IsNot Nothing Then
            Rearrange(Carried.Rows, Spot)
        Else
            Dim Dropped = Files(e)
            ' Dropped files are inserted but not played.
            If Dropped.Count > 0 Then Gather(Dropped, Spot)
        End If
    End Sub

    ''' <summary>
    ''' Rows dragged inside this list move, dropped files copy, and anything else is refused with
    ''' the marker hidden.
    ''' </summary>
    Private Function Landing(e As DragEventArgs) As DragDropEffects
        Dim Spot = Between(e)
        Crept(e)
        If Data(e, GetType(Moved)) IsNot Nothing Then
            Aim(Spot)
            Return DragDropEffects.Move
        ElseIf Files(e).Count = 0 Then
            Aim(-1)
            Return DragDropEffects.None
        Else
            Aim(Spot)
            Return DragDropEffects.Copy
        End If
    End Function

    ''' <summary>
    ''' Turns the pointer into an insertion index: the lower half of a row means after it, and below
    ''' all rows means the end. For example, with a row from 32 to 48, Y 41 is past the middle at
    ''' 40, so Row + 1.
    ''' </summary>
    Private Function Between(e As DragEventArgs) As Integer
        Try
            Dim Spot = Songs.PointToClient(New Point(e.X, e.Y))
            Dim Row = Songs.IndexFromPoint(Spot)
            If Row < 0 Then Return Queue.Count
            Dim Box = Songs.GetItemRectangle(Row)
            If Spot.Y > Box.Top + Box.Height \ 2 Then Row += 1
            Return Math.Max(0, Math.Min(Queue.Count, Row))
        Catch ex As Exception
            Return Queue.Count
        End Try
    End Function

    ''' <summary>
    ''' Repaints only when the marker really moves, which avoids flicker while DragOver repeats.
    ''' </summary>
    Private Sub Aim(Where As Integer)
        If Aiming = Where Then Exit Sub
        Aiming = Where
        Songs.Invalidate()
    End Sub

    Private Shared Function Data(e As DragEventArgs, Kind As Type) As Object
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(Kind) Then Return Nothing
            Return e.Data.GetData(Kind)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function Files(e As DragEventArgs) As List(Of String)
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return New List(Of String)
            Dim Names = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If Names Is Nothing Then Return New List(Of String)
            Return Names.ToList()
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Expands dropped items for the worker thread. A folder gives its music through Under, or its
    ''' shortcut targets when Under finds nothing. A file is kept as it is for Keep to filter, and a
    ''' missing item is skipped.
    ''' </summary>
    Private Function Spread(Dropped As IEnumerable(Of String)) As List(Of String)
        Dim Found As New List(Of String)
        For Each Item In Dropped
            Try
                If Directory.Exists(Item) Then
                    Dim Inside = Under(Item, 2, 500)
                    If Inside.Count = 0 Then Inside = StoodFor(Item)
                    Found.AddRange(Inside)
                ElseIf File.Exists(Item) Then
                    Found.Add(Item)
                End If
            Catch ex As Exception
            End Try
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Resolves the .lnk files in a folder through Stood. A target is kept only when it differs
    ''' from the link, exists and counts as music.
    ''' </summary>
    Private Function StoodFor(FolderPath As String) As List(Of String)
        Dim Found As New List(Of String)
        Try
            For Each Link In Directory.EnumerateFiles(FolderPath, "*.lnk").OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase)
                Dim Target = Stood(Link)
                If Target <> Link AndAlso File.Exists(Target) AndAlso AlbumArt.IsMusic(Target) Then Found.Add(Target)
            Next
        Catch ex As Exception
        End Try
        Return Found
    End Function

    Private Sub Spread_()
        ' 28 is two Between_ gaps, so the three buttons are centred with 14 px between them and at
        ' least 4 px from the left edge.
        Dim Wide = Never_.Width + Auto_.Width + Always_.Width + 28
        Dim X = Math.Max(4, (Joins.ClientSize.Width - Wide) \ 2)
        For Each Choice In New RadioButton() {Never_, Auto_, Always_}
            Choice.Left = X
            X += Choice.Width + Between_
        Next
        Slider.Left = 4
        Slider.Width = Math.Max(80, Joins.ClientSize.Width - 8)
        Says.Left = 4
        Says.Width = Slider.Width
    End Sub

    Private Sub Told_()
        Select Case True
            Case Join > 0
                Says.Text = Spelled(Join) & " cross-fade"
            Case Join < 0
                Says.Text = Spelled(-Join) & " gap"
            Case Else
                Says.Text = "no gap, no fade"
        End Select
    End Sub

    Private Shared Function Spelled(Seconds As Double) As String
        ' Up to two decimals without trailing zeros. For example, 1.25 gives "1.25s", 0.5 gives
        ' "0.5s" and 2 gives "2s".
        Return Seconds.ToString("0.##") & "s"
    End Function

    Private Sub Slider_Changed(sender As Object, e As EventArgs) Handles Slider.ValueChanged
        If Quiet_ Then Exit Sub
        ' Quarter-second steps. For example, slider -6 gives Join -1.5, a 1.5 s gap.
        Join = Slider.Value / 4
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Choice_Changed(sender As Object, e As EventArgs) Handles Never_.CheckedChanged, Auto_.CheckedChanged, Always_.CheckedChanged
        If Quiet_ Then Exit Sub
        Dim Wanted = If(Never_.Checked, Crossings.Never, If(Always_.Checked, Crossings.Always, Crossings.Auto))
        ' Checking one radio button also unchecks another, raising this more than once. This check
        ' lets only a real change raise SettingsChanged.
        If Wanted = Fades Then Exit Sub
        Fades = Wanted
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Menu_()
        Dim Strip As New ContextMenuStrip()
        ' The menu is rebuilt on every opening, so enabled states, loop checks and the Verbs items
        ' match the current queue and selection.
        AddHandler Strip.Opening,
            Sub()
                Strip.Items.Clear()

                Dim PlayItem As New ToolStripMenuItem("Play") With {.Enabled = Songs.SelectedIndex >= 0}
                AddHandler PlayItem.Click, Sub() GoTo_(Songs.SelectedIndex)
                Strip.Items.Add(PlayItem)

                Dim RemoveItem As New ToolStripMenuItem("Remove") With {.Enabled = Songs.SelectedIndices.Count > 0, .ShortcutKeyDisplayString = "Del"}
                AddHandler RemoveItem.Click, Sub() RemoveSelected()
                Strip.Items.Add(RemoveItem)

                Strip.Items.Add(New ToolStripSeparator())

                Dim ShuffleItem As New ToolStripMenuItem("Shuffle") With {.Enabled = Queue.Count > 1}
                AddHandler ShuffleItem.Click, Sub() Shuffle()
                Strip.Items.Add(ShuffleItem)

                Dim UndoItem As New ToolStripMenuItem("Undo Shuffle") With {.Enabled = CanUndo}
                AddHandler UndoItem.Click, Sub() Undo()
                Strip.Items.Add(UndoItem)

                Strip.Items.Add(New ToolStripSeparator())

                Dim FullItem As New ToolStripMenuItem("Full Screen") With {.ShortcutKeyDisplayString = "F11"}
                AddHandler FullItem.Click, Sub() FullScreen()
                Strip.Items.Add(FullItem)

                Strip.Items.Add(New ToolStripSeparator())

                Dim LoopItem As New ToolStripMenuItem("Loop")
                Dim NoneItem As New ToolStripMenuItem("None") With {.Checked = (Repeat = Repeats.Off)}
                AddHandler NoneItem.Click, Sub() Chosen(Repeats.Off)
                Dim OneItem As New ToolStripMenuItem("One Track") With {.Checked = (Repeat = Repeats.One)}
                AddHandler OneItem.Click, Sub() Chosen(Repeats.One)
                Dim AllItem As New ToolStripMenuItem("All") With {.Checked = (Repeat = Repeats.All)}
                AddHandler AllItem.Click, Sub() Chosen(Repeats.All)
                LoopItem.DropDownItems.AddRange(New ToolStripItem() {NoneItem, OneItem, AllItem})
                Strip.Items.Add(LoopItem)

                Strip.Items.Add(New ToolStripSeparator())

                Dim ClearItem As New ToolStripMenuItem("Clear") With {.Enabled = Queue.Count > 0}
                AddHandler ClearItem.Click, Sub() Clear()
                Strip.Items.Add(ClearItem)

                Dim Picked = SelectedPaths
                If Verbs IsNot Nothing AndAlso Picked.Count > 0 Then
                    Strip.Items.Add(New ToolStripSeparator())
                    Try
                        Verbs.Invoke(Strip.Items, Picked)
                    Catch ex As Exception
                    End Try
                End If
            End Sub
        Songs.ContextMenuStrip = Strip
    End Sub

    Private Sub Skips_Went(Forward As Boolean) Handles Skips.Went
        If Forward Then
            Ahead()
        Else
            Back()
        End If
    End Sub

    Private Sub Skips_Stirred() Handles Skips.Stirred
        Shuffle()
    End Sub

    ''' <summary>
    ''' Drag payload for rows moved inside the list. Its type tells internal moves from file drops.
    ''' It holds a copy of the row indices.
    ''' </summary>
    Public NotInheritable Class Moved
        Public ReadOnly Rows As List(Of Integer)

        Public Sub New(Which As IEnumerable(Of Integer))
            Rows = Which.ToList()
        End Sub
    End Class

    Public Enum Crossings As Integer
        Never = 0
        Auto = 1
        Always = 2
    End Enum

    ''' <summary>
    ''' The values 0 to 2 are used arithmetically by Skips_Looped and sent to the skip bar as
    ''' integers, so their order matters.
    ''' </summary>
    Public Enum Repeats As Integer
        Off = 0
        One = 1
        All = 2
    End Enum

End Class
