Imports System.IO
Imports LibVLCSharp.Shared
Imports LibVLCSharp.Shared.Structures
Imports LibVLCSharp.WinForms

''' <summary>An embeddable player: a video screen, a sleeve picture for music, and a transport bar under them.</summary>
Partial Public Class MediaBox
    Inherits UserControl

#Region "Parts"

    Private ReadOnly Screen_ As New VideoView
    Private ReadOnly Sleeve As New PictureBox()
    Private ReadOnly Bar As New TransportBar
    Private ReadOnly Trouble As New Label()

    ' The engine, made once, lazily. Nothing until Present finds a file to play.
    Private Engine As LibVLC
    Private Player As MediaPlayer
    ' The single loaded clip.
    Private Loaded As Media
    Private Wanted As String = ""

    ''' <summary>
    ''' Guarded by SyncLock on Parsing, which covers Spent too. A Media is disposed once: by Retire
    ''' if no parse is running, otherwise by its parse when it finishes.
    ''' </summary>
    Private ReadOnly Parsing As New HashSet(Of Media)()   ' Media still being parsed.
    Private ReadOnly Spent As New HashSet(Of Media)()   ' Media retired while still being parsed.
    Private Held As Busy = Nothing

    ''' <summary>Start playing as soon as a file is presented.</summary>
    <ComponentModel.DefaultValue(False)>
    Public Property AutoPlay As Boolean = False

    ''' <summary>The picture shown for music that has no album art.</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property NoCover As Image = Nothing

#End Region

#Region "Shape"

    Public Sub New()
        BackColor = Color.Black
        With Trouble
            .Dock = DockStyle.Fill
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = Color.Gainsboro
            .BackColor = Color.Black
            .Font = New Font("Segoe UI", 8.5F)
            .Visible = False
        End With
        With Screen_
            .Dock = DockStyle.Fill
            .BackColor = Color.Black
        End With
        With Sleeve   ' The picture for music.
            .Dock = DockStyle.Fill
            .BackColor = Color.Black
            .SizeMode = PictureBoxSizeMode.Zoom
            .Visible = False   ' Hidden until a sleeve is asked for, so it doesn't bury the video.
        End With
        With Bar
            .Dock = DockStyle.Bottom
            .Height = 100
        End With
        ' Controls added first sit on top of the z-order, so Screen_ covers Sleeve and Trouble
        ' until one of them is brought to the front. Bar, added last, docks first and keeps its
        ' bottom strip.
        Controls.Add(Screen_)
        Controls.Add(Sleeve)
        Controls.Add(Trouble)
        Controls.Add(Bar)
        AddHandler Bar.Pressed, AddressOf Toggle
        AddHandler Bar.Sought, AddressOf SeekTo
        AddHandler Bar.Turned, AddressOf SetLoudness
        AddHandler Bar.Hushed, AddressOf ToggleMute
        AddHandler Bar.Captioned, AddressOf Captions
        AddHandler Bar.Widened, AddressOf FullScreen
        AddHandler Bar.Rewound, Sub() Nudge(-5000)    ' Small rewind.
        AddHandler Bar.Forwarded, Sub() Nudge(5000)   ' Small forward.
        AddHandler Bar.StepAsked, AddressOf Stepping  ' Step the held frame.
        AddHandler Screen_.SizeChanged, Sub() RaiseEvent PictureResized()
        AddHandler Bar.MouseDown, Sub() Bar.Focus()   ' Clicking the bar gives it the keys.
        Keys_.Start()
    End Sub

    ''' <summary>The clip you last handed us.</summary>
    Public ReadOnly Property Source() As String
        Get
            Return Wanted
        End Get
    End Property

    ''' <summary>Whether a player exists.</summary>
    Public ReadOnly Property Ready() As Boolean
        Get
            Return Player IsNot Nothing
        End Get
    End Property

#End Region

#Region "Presenting"

    ''' <summary>Present this file to play; "" or a vanished file just leaves nothing presented.</summary>
    Public Function Present(ByVal FullPath As String) As Boolean
        Quiet()   ' Stand the last clip down first.
        Wanted = If(FullPath, "")
        If Wanted = "" OrElse Not File.Exists(Wanted) Then Return False
        ' If the engine isn't warmed yet, warm it and come back to load this clip once it's ready.
        If Player Is Nothing AndAlso Not Warmed Then
            Trouble.Text = "Starting the player..."
            Trouble.Visible = True
            Trouble.BringToFront()
            ' The path is captured now because Wanted can change before the engine is ready.
            ' Another Present or a Quiet, which sets Wanted to "", makes the check below drop this
            ' load.
            Dim Pending As String = Wanted
            Warm().ContinueWith(Sub()
                                    ' The continuation runs on the thread pool; get back onto the UI thread before touching any control.
                                    Try
                                        ' The Try below covers the handle going away between this
                                        ' check and BeginInvoke.
                                        If IsDisposed OrElse Not IsHandleCreated Then Return
                                        BeginInvoke(New Action(Sub()
                                                                   ' Load it only if the same clip is still the one wanted.
                                                                   If IsDisposed OrElse Wanted <> Pending Then Return
                                                                   ' Quiet, called at the top of Present, resets
                                                                   ' StartingAt to -1, so a StartAt made while the
                                                                   ' engine was warming would be lost. It is held here
                                                                   ' and put back afterwards. StartTimer keeps running
                                                                   ' through this, so it still sees the restored value.
                                                                   Dim HeldStart As Long = StartingAt   ' Present clears the start position, so keep it
                                                                   Present(Pending)
                                                                   If HeldStart >= 0 Then StartingAt = HeldStart  ' and restore it after.
                                                               End Sub))
                                    Catch Ex As Exception
                                    End Try
                                End Sub)
            ' True means the clip will be loaded once the engine is up, not that it is loaded now.
            Return True
        End If
        If Not Start() Then
            Trouble.Text = "The player could not be started."
            Trouble.Visible = True
            Return False
        End If
        Dim Freed As Media = Nothing
        Try
            Trouble.Visible = False
            Freed = Loaded
            Loaded = New Media(Engine, New Uri(Wanted))
            For Each Sidecar As String In Sidecars(Wanted)
                Try
                    Loaded.AddSlave(MediaSlaveType.Subtitle, 4, New Uri(Sidecar).AbsoluteUri)  ' Subtitle files beside the clip, at high priority.
                Catch Ex As Exception   ' A subtitle file that won't load is skipped.
                End Try
            Next
            Chose = False   ' A new clip hasn't had its subtitle track chosen yet.
            Player.Media = Loaded
            ' Retired only after the player has the new Media, so the player never points at a
            ' disposed one.
            Retire(Freed)
            Bar.Reset()
            Cover()   ' Show the sleeve if it's music.
            Offer()   ' Offer the step buttons if it's a film.
            ' Together with the Apply in Report, this sends the levels to the player for the new
            ' clip.
            Told = -1  ' A newly loaded clip gets its levels afresh.
            Waiting(True)
            Ask(Loaded)  ' Parse it in the background to learn its length.
            If AutoPlay Then Player.Play()
            Return True
        Catch Ex As Exception
            Trouble.Text = "That could not be opened for playing." & vbCrLf & vbCrLf & Ex.Message
            Trouble.Visible = True
            Return False
        End Try
    End Function

    ' Parse a clip in the background, so its length is known before it plays.
    Private Sub Ask(ByVal Item As Media)
        If Item Is Nothing Then Return
        SyncLock Parsing
            Parsing.Add(Item)
        End SyncLock
        Task.Run(Async Function()
                     Try
                         ' Parse failures and timeouts are swallowed so the Media always leaves
                         ' Parsing. Otherwise Retire would hand it over and it would never be
                         ' disposed.
                         Await Item.Parse(MediaParseOptions.ParseLocal, 10000)
                     Catch Ex As Exception
                     End Try
                     Dim Last As Boolean
                     SyncLock Parsing
                         Parsing.Remove(Item)
                         ' Remove returns True only if Retire handed this Media over while it was
                         ' parsing. Then nothing else holds it, and it must be disposed here.
                         Last = Spent.Remove(Item)
                     End SyncLock
                     If Last Then   ' It was retired while parsing; dispose it now.
                         Try : Item.Dispose() : Catch Ex As Exception : End Try
                     Else
                         ' Runs on the thread pool; Report moves itself onto the UI thread.
                         Report()   ' Refresh the bar after parsing.
                     End If
                 End Function)
    End Sub

    ' Dispose a clip we're done with, or leave that to its parse if one is still running.
    Private Sub Retire(ByVal Item As Media)
        If Item Is Nothing Then Return
        SyncLock Parsing
            If Parsing.Contains(Item) Then
                Spent.Add(Item)   ' The parse disposes it when it finishes.
                Return
            End If
        End SyncLock
        Try : Item.Dispose() : Catch Ex As Exception : End Try
    End Sub

    ' Show or clear the busy indicator.
    Private Sub Waiting(ByVal Yes As Boolean)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Return
            If InvokeRequired Then
                ' Called from the thread pool; it reruns itself on the UI thread.
                BeginInvoke(New Action(Of Boolean)(AddressOf Waiting), Yes)
                Return
            End If
            If Yes Then
                ' Only one Busy is held, so repeated calls do not stack.
                If Held Is Nothing Then Held = New Busy()
            Else
                If Held IsNot Nothing Then
                    Held.Dispose()
                    Held = Nothing
                End If
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>The player's state, position and length, in words.</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Said() As String
        Get
            Try
                If Player Is Nothing Then Return "no player (warmed=" & Warmed & ")"
                Return "state=" & Player.State.ToString & " playing=" & Player.IsPlaying & " time=" & Player.Time & " length=" & Player.Length & " source=" & Wanted
            Catch Ex As Exception
                Return "(" & Ex.Message & ")"
            End Try
        End Get
    End Property

#End Region

#Region "Play"

    ''' <summary>Stand what's playing down now. The shared engine is left alone.</summary>
    Public Sub Quiet()
        Wanted = ""
        Try
            ' Stop mutes, stops, and then restores the player's own mute as it was. Silenced is
            ' not touched.
            If Player IsNot Nothing AndAlso (Player.IsPlaying OrElse Player.State = VLCState.Paused OrElse Player.Media IsNot Nothing) Then
                ' Stop it muted, so stopping makes no sound, then put the mute back as it was.
                Dim WasMuted As Boolean = Player.Mute
                Try : Player.Mute = True : Catch ex As Exception : End Try
                Player.Stop()
                Try : Player.Mute = WasMuted : Catch ex As Exception : End Try
            End If
        Catch Ex As Exception
        End Try
        Try   ' Retire our own copy of the clip.
            If Loaded IsNot Nothing Then
                Retire(Loaded)
                Loaded = Nothing
            End If
        Catch Ex As Exception
        End Try
        Bar.Reset()
        Trouble.Visible = False
        Waiting(False)
        Parked = -1
        Sleeve.ContextMenuStrip = Nothing
        Bar.Caption = ""
        ResumeAt = -1
        StartingAt = -1
        StillAt = -1
        Heard = Nothing
        ' Callers can compare Moves before and after to tell whether the user moved play in
        ' between.
        Moves_ += 1   ' A stand down is a move.
        RaiseEvent MovedOn()
        LetGo()
        Sleeve.Visible = False
        Offer()
    End Sub

    ' Drop the sleeve picture, disposing it unless it's the shared NoCover picture.
    Private Sub LetGo()
        ' The image is taken off the PictureBox before it is disposed, so the PictureBox never
        ' paints a disposed image.
        Dim Recalled As Image = Sleeve.Image
        Sleeve.Image = Nothing
        If Recalled IsNot Nothing AndAlso Recalled IsNot NoCover Then Recalled.Dispose()
    End Sub

#End Region

#Region "Transport"

    ''' <summary>Play or pause, whichever it isn't.</summary>
    Public Sub Toggle()
        If Player Is Nothing OrElse Wanted = "" Then Return
        Moves_ += 1
        RaiseEvent MovedOn()
        Dim WasStillAt As Long = StillAt
        Dim Snapped As Boolean = False
        StillAt = -1
        ' If the parked picture's time differs from where play was paused, play resumes from the
        ' picture's time. ResumeAt repeats the seek once playing, in case a seek before play does
        ' not take.
        If Parked >= 0 Then   ' Leaving a parked picture: go to its time if it differs from where we stood still.
            Dim Parking As Long = Parked
            Snapped = (Parking <> WasStillAt)
            Unpark()
            If Snapped Then
                ResumeAt = Parking
                Try : Player.Time = Parking : Catch Ex As Exception : End Try
            End If
        End If
        Try
            If Player.IsPlaying Then
                ' Recorded before pausing, so Position reports where play stopped rather than
                ' whatever the player reports while paused.
                StillAt = Math.Max(0L, Running())
                Player.Pause()
                If Playback.IsFilm(Wanted) Then RaiseEvent Stilled()
                Return
            End If
            Heard = Nothing
            Dim Ended As Boolean = False, Kept As Boolean = False
            Try
                ' In these states, play would not continue from the current clip. The media is set
                ' again so it restarts from the beginning.
                Ended = (Player.State = VLCState.Ended OrElse Player.State = VLCState.Stopped OrElse Player.State = VLCState.NothingSpecial)
                Kept = (Player.State = VLCState.Paused)
            Catch Ex As Exception
            End Try
            If Ended AndAlso Loaded IsNot Nothing Then
                Player.Stop()
                Player.Media = Loaded
                Bar.Reset()
            ElseIf Loaded IsNot Nothing AndAlso Player.Media Is Nothing Then
                Player.Media = Loaded
            ElseIf Kept AndAlso Not Snapped Then
                ' Resuming from a plain pause continues where it is, so a leftover jump is
                ' dropped. A jump just set for a parked picture's time stays.
                ResumeAt = -1
            End If
            Player.Play()
        Catch Ex As Exception
            Trouble.Text = "That would not play." & vbCrLf & vbCrLf & Ex.Message
            Trouble.Visible = True
        End Try
    End Sub

    Private Sub Cover()
        LetGo()
        If Wanted = "" OrElse Not Playback.IsSound(Wanted) Then Sleeve.Visible = False : Return   ' No sleeve for films.
        Try
            Dim CoverFile As String = AlbumArt.In_(Path.GetDirectoryName(Wanted))
            If CoverFile <> "" Then   ' Take a copy, so the file isn't held open.
                Using Sleeved As Image = Image.FromFile(CoverFile)
                    Sleeve.Image = New Bitmap(Sleeved)
                End Using
            End If
        Catch Ex As Exception
            Sleeve.Image = Nothing
        End Try
        ' The NoCover picture is centred, not zoomed, and LetGo never disposes it.
        If Sleeve.Image Is Nothing AndAlso NoCover IsNot Nothing Then
            Sleeve.Image = NoCover
            Sleeve.SizeMode = PictureBoxSizeMode.CenterImage
        Else
            Sleeve.SizeMode = PictureBoxSizeMode.Zoom
        End If
        Sleeve.Visible = (Sleeve.Image IsNot Nothing)
        If Sleeve.Visible Then Sleeve.BringToFront()
    End Sub

#End Region

#Region "Volume"

    ''' <summary>The loudness, 0 to 100.</summary>
    <ComponentModel.DefaultValue(80)>
    Public Property Volume() As Integer
        Get
            Return Loudness
        End Get
        Set(ByVal value As Integer)
            ' Clamped: 150 becomes 100 and -5 becomes 0.
            Loudness = Math.Max(0, Math.Min(100, value))
            Apply()
            Bar.Loud(Loudness, Silenced)
        End Set
    End Property
    Private Loudness As Integer = 80

    ''' <summary>Is the sound muted?</summary>
    <ComponentModel.DefaultValue(False)>
    Public Property Muted() As Boolean
        Get
            Return Silenced
        End Get
        Set(ByVal value As Boolean)
            Silenced = value
            Apply()
            Bar.Loud(Loudness, Silenced)
        End Set
    End Property
    Private Silenced As Boolean = False

    ''' <summary>
    ''' Cleared before setting Volume, so the Apply in that setter sends the unmute too.
    ''' </summary>
    Private Sub SetLoudness(ByVal Level As Integer)   ' Turning the dial unmutes.
        Silenced = False
        Volume = Level
    End Sub

    Private Sub ToggleMute()
        Muted = Not Silenced
    End Sub

    Private Sub Apply()   ' Tell the player the levels, only when they changed.
        Try
            If Player Is Nothing Then Return
            ' Told is -1 after a new clip, and Loudness is always 0 to 100, so the first Apply
            ' after a load always sends both levels.
            If Told = Loudness AndAlso ToldMute = Silenced Then Return
            Told = Loudness
            ToldMute = Silenced
            Player.Volume = Loudness
            Player.Mute = Silenced
        Catch Ex As Exception
        End Try
    End Sub

    Private Told As Integer = -1  ' The loudness last told to the player.
    Private ToldMute As Boolean = False  ' The mute last told to the player.

#End Region

#Region "Seek"

    Private Sub SeekTo(ByVal Fraction As Single)
        If Player Is Nothing Then Return
        Moves_ += 1
        RaiseEvent MovedOn()
        ResumeAt = -1
        StillAt = -1
        Unpark()
        Try
            Player.Position = Math.Max(0.0F, Math.Min(1.0F, Fraction))
            Resync()
        Catch Ex As Exception
        End Try
    End Sub

    ' After a jump, the subtitle track is switched off and on again to resync it.
    Private WithEvents Resyncing As New Timer() With {.Interval = 350}

    Private Sub Resync()
        ' Restarting the timer means several seeks within 350 ms give a single resync.
        Resyncing.Stop()
        Resyncing.Start()
    End Sub

    Private Sub Resyncing_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Resyncing.Tick
        Resyncing.Stop()
        Try
            If Player Is Nothing OrElse Not Player.IsPlaying Then Return
            Dim Track As Integer = Player.Spu
            ' A negative Spu means no subtitle track is showing, so there is nothing to resync.
            If Track < 0 Then Return
            Player.SetSpu(-1)
            Player.SetSpu(Track)
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Engine"

    Private Shared Starting As Task(Of LibVLC) = Nothing  ' The shared engine, started once.
    Private Shared ReadOnly StartGate As New Object

    ''' <summary>Start the VLC engine in the background, once.</summary>
    Public Shared Function Warm() As Task(Of LibVLC)
        SyncLock StartGate
            ' Made under the lock, so concurrent callers share one start. A failed start gives
            ' Nothing, and that result is kept for later calls.
            If Starting Is Nothing Then Starting = Task.Run(Function()
                                                                Try
                                                                    Core.Initialize()
                                                                    Return New LibVLC("--quiet", "--no-video-title-show")
                                                                Catch Ex As Exception
                                                                    Return Nothing
                                                                End Try
                                                            End Function)
            Return Starting
        End SyncLock
    End Function

    ''' <summary>Has the engine finished starting?</summary>
    Public Shared ReadOnly Property Warmed() As Boolean
        Get
            ' True once the start has finished, whether or not it produced an engine.
            Return Starting IsNot Nothing AndAlso Starting.IsCompleted
        End Get
    End Property

    Private Function Start() As Boolean  ' Make the player on first use, once the engine is ready.
        If Player IsNot Nothing Then Return True
        Dim Warming As Task(Of LibVLC) = Warm()
        ' Start returns False while the engine is still starting.
        If Not Warming.IsCompleted Then Return False
        Try
            Engine = Warming.Result
            If Engine Is Nothing Then Return False
            Player = New MediaPlayer(Engine)
            Screen_.MediaPlayer = Player
            AddHandler Player.LengthChanged, AddressOf Grew
            AddHandler Player.TimeChanged, AddressOf Moved
            ' Playing has two handlers: one refreshes the bar, one raises Sounding.
            AddHandler Player.Playing, AddressOf Changed
            AddHandler Player.Playing, AddressOf Began
            AddHandler Player.Paused, AddressOf Changed
            AddHandler Player.Stopped, AddressOf Changed
            AddHandler Player.EndReached, AddressOf Finished
            Return True
        Catch Ex As Exception
            Player = Nothing
            Engine = Nothing
            Return False
        End Try
    End Function

#End Region

#Region "Reporting"

    Private Sub Moved(ByVal sender As Object, ByVal e As MediaPlayerTimeChangedEventArgs)
        ' The time and its timestamp are replaced as one Tuple, so a reader on another thread
        ' never pairs one report's time with another's timestamp.
        Heard = Tuple.Create(e.Time, Stopwatch.GetTimestamp)   ' The time heard, and when.
        Report()
    End Sub

    Private Sub Grew(ByVal sender As Object, ByVal e As MediaPlayerLengthChangedEventArgs)
        Report()
    End Sub

    Private Sub Changed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Return
            BeginInvoke(New Action(AddressOf Report))
        Catch Ex As Exception
        End Try
    End Sub

    Public Event Sounding()

    Private Sub Began(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Return
            BeginInvoke(New Action(Sub() RaiseEvent Sounding()))
        Catch Ex As Exception
        End Try
    End Sub

    Private ReachedEnd As Boolean = False

    Private Sub Finished(ByVal sender As Object, ByVal e As EventArgs)
        ' EndReached arrives off the UI thread; Report closes the full screen on the UI thread.
        ReachedEnd = True  ' Dealt with in Report.
        Report()
    End Sub

    Private Sub Report()   ' Bring the bar up to date with the player, on the UI thread.
        ' BeginInvoke on a disposed control, or one without a handle, throws, so those cases stop
        ' here.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            If InvokeRequired Then
                BeginInvoke(New Action(AddressOf Report))
                Return
            End If
            If Player Is Nothing Then Return
            Apply()
            ' A pending seek is applied only once the player is playing, and only once.
            If ResumeAt >= 0 AndAlso Player.IsPlaying Then
                Dim Target As Long = ResumeAt
                ResumeAt = -1
                Try : Player.Time = Target : Catch Ex As Exception : End Try
            End If
            ' Another Play, for example from the player, must not show video over a parked
            ' picture.
            If Parked >= 0 AndAlso Player.IsPlaying Then    ' A parked picture keeps the player paused.
                Try : Player.SetPause(True) : Catch Ex As Exception : End Try
            End If
            Dim Whole_ As Long = Player.Length
            ' Before the player knows the length, the length learned by the background parse is
            ' used.
            If Whole_ <= 0 AndAlso Loaded IsNot Nothing Then Whole_ = Loaded.Duration
            ' The busy indicator, set in Present, is cleared once a length is known or play has
            ' begun.
            If Whole_ > 0 OrElse Player.IsPlaying Then Waiting(False)
            ' While parked, the bar shows the picture's time, not the player's.
            Bar.Show_(Player.IsPlaying, If(Parked >= 0, Parked, Player.Time), Whole_)
            Bar.Loud(Loudness, Silenced)
            Subtitled()
            If ReachedEnd Then
                ReachedEnd = False
                If IsFullScreen Then Stage_.Close()   ' Leave full screen at the end.
            End If
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Keys"

    ' Space and the arrows are polled, so they work while the video window has the focus.
    Private WithEvents Keys_ As New Timer() With {.Interval = 100}
    Private ReadOnly KeysDown As New HashSet(Of Integer)
    <System.Runtime.InteropServices.DllImport("user32.dll")> Private Shared Function GetAsyncKeyState(ByVal Key As Integer) As Short
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    Private Const VK_SPACE As Integer = &H20, VK_LEFT As Integer = &H25, VK_RIGHT As Integer = &H27

    Private Sub Keys_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Keys_.Tick
        Try
            ' Held keys are forgotten here, so a key still down when listening resumes counts as a
            ' fresh press.
            If Not Listening() Then KeysDown.Clear() : Return
            For Each Key As Integer In {VK_LEFT, VK_RIGHT, VK_SPACE}
                Dim State As Integer = GetAsyncKeyState(Key)
                ' The high bit means the key is down now. The low bit means it was pressed since
                ' the last query. Together they catch a press and release that falls between two
                ' ticks, while a held key fires only once.
                Dim Pressed As Boolean = (State And &H8000) <> 0
                Dim Fresh As Boolean = (Pressed AndAlso Not KeysDown.Contains(Key)) OrElse (State And &H1) <> 0
                If Pressed Then KeysDown.Add(Key) Else KeysDown.Remove(Key)
                If Not Fresh Then Continue For
                Select Case Key
                    Case VK_LEFT : Nudge(-5000)
                    Case VK_RIGHT : Nudge(5000)
                    ' Space acts only when the focus is inside this control. The arrows act
                    ' whenever listening.
                    Case VK_SPACE : If ContainsFocus Then Toggle()
                End Select
            Next
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Should the polled keys act now: handle made, shown, not on a Stage (its own keys rule there), its form in front.</summary>
    Private Function Listening() As Boolean
        If IsDisposed OrElse Not IsHandleCreated OrElse Not Visible OrElse IsFullScreen Then Return False
        Dim Owner As Form = FindForm()
        Return Owner IsNot Nothing AndAlso Owner.IsHandleCreated AndAlso GetForegroundWindow() = Owner.Handle
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' The polling handles these keys; don't let them act twice.
        Select Case keyData
            ' Keys.Space, Keys.Left and Keys.Right have the same values as these VK codes. A key
            ' with a modifier carries extra bits, so it does not match. In full screen these keys
            ' are passed on.
            Case VK_SPACE, VK_LEFT, VK_RIGHT
                If ContainsFocus AndAlso Not IsFullScreen Then Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "Stepping"

    ''' <summary>A frame step was asked for.</summary>
    Public Event StepAsked(ByVal Forward As Boolean)
    ''' <summary>A film was paused.</summary>
    Public Event Stilled()

#End Region

#Region "Moves"

    Private Moves_ As Integer = 0
    ''' <summary>A running count of moves.</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Moves() As Integer
        Get
            Return Moves_
        End Get
    End Property
    Public Event MovedOn()

#End Region

#Region "Offer"

    Private _Steps As Boolean = False
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Steps() As Boolean
        Get
            Return _Steps
        End Get
        Set(ByVal Value As Boolean)
            _Steps = Value
            Offer()
        End Set
    End Property

    ''' <summary>Are the step buttons shown?</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property StepsShown() As Boolean
        Get
            Return Bar.Steps
        End Get
    End Property

    ''' <summary>Is a subtitle track showing?</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ShowsWords() As Boolean
        Get
            Try
                Return Player IsNot Nothing AndAlso Player.Spu >= 0
            Catch Ex As Exception
                Return False
            End Try
        End Get
    End Property

    Private Sub Offer()   ' Step buttons only for films.
        Bar.Steps = (_Steps AndAlso Wanted <> "" AndAlso Playback.IsFilm(Wanted))
    End Sub

#End Region

#Region "World"

    Private Heard As Tuple(Of Long, Long) = Nothing   ' The last time the player reported, and the timestamp when it did.
    Private StillAt As Long = -1   ' Where we stood still when paused.
    Private WithEvents StartTimer As New Timer() With {.Interval = 100}
    Private StartingAt As Long = -1   ' Where to start once playing.
    Private ResumeAt As Long = -1   ' Where to go once playing again.

#End Region

#Region "Position"

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Position() As Long
        Get
            If Parked >= 0 Then Return Parked
            If StillAt >= 0 Then Return StillAt
            Try
                If Player IsNot Nothing Then Return Math.Max(0L, Running())
            Catch Ex As Exception
            End Try
            Return 0L
        End Get
    End Property

    Private Function Running() As Long
        Dim Now As Long = Player.Time
        Dim Heard_ As Tuple(Of Long, Long) = Heard
        ' Estimates between the player's coarse time reports. Take a report of 12000 and a Time
        ' still 12000 some 250 ms later: the result is 12250. A stale report adds at most 600,
        ' giving 12600. If Time has moved on, it is used as is.
        If Player.IsPlaying AndAlso Heard_ IsNot Nothing AndAlso Heard_.Item1 = Now Then  ' Add the time since the player last reported, at most 600 ms.
            Dim Elapsed As Long = (Stopwatch.GetTimestamp() - Heard_.Item2) * 1000 \ Stopwatch.Frequency
            Return Now + Math.Max(0L, Math.Min(Elapsed, 600L))
        Else
            Return Now
        End If
    End Function

    ''' <summary>Jump to this time once the clip is playing.</summary>
    Public Sub StartAt(ByVal Milliseconds As Long)
        StartingAt = Math.Max(0L, Milliseconds)
        StartTimer.Start()
    End Sub

    Private Sub StartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StartTimer.Tick
        Try
            ' Quiet and the warm-up reload set StartingAt to -1, which ends the polling.
            If StartingAt < 0 Then StartTimer.Stop() : Return
            ' Polls until the clip plays and its length is known, since a seek before that may not
            ' take.
            If Player Is Nothing OrElse Not Player.IsPlaying OrElse Player.Length <= 0 Then Return
            ' Keeps the start at least 1 s before the end. With a length of 60000 and a start of
            ' 75000 it seeks to 59000. With a length of 500 it seeks to 0.
            Dim Seek_ As Long = Math.Min(StartingAt, Math.Max(0L, Player.Length - 1000))
            StartingAt = -1
            StartTimer.Stop()
            Player.Time = Seek_
        Catch Ex As Exception
        End Try
    End Sub

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Length() As Long
        Get
            Return Whole()
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasEnded() As Boolean
        Get
            Try : Return Player IsNot Nothing AndAlso Player.State = VLCState.Ended : Catch Ex As Exception : Return False : End Try
        End Get
    End Property

#End Region

#Region "Parked"

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsParked() As Boolean
        Get
            Return Parked >= 0
        End Get
    End Property
    Private Parked As Long = -1   ' The time of the parked picture, or -1.
    Private _ParkedMenu As ContextMenuStrip = Nothing
    Private WithEvents TellTimer As New Timer() With {.Interval = 2000}

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ParkedMenu() As ContextMenuStrip
        Get
            Return _ParkedMenu
        End Get
        Set(ByVal Value As ContextMenuStrip)
            _ParkedMenu = Value
            If Parked >= 0 Then Sleeve.ContextMenuStrip = _ParkedMenu
        End Set
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ParkedMenuShown() As Boolean
        Get
            Return Parked >= 0 AndAlso Sleeve.ContextMenuStrip IsNot Nothing
        End Get
    End Property

    ''' <summary>Show a message on the bar for a moment while parked.</summary>
    Public Sub Tell(ByVal Message As String)
        If Parked < 0 Then Return
        ' While a message is still showing, the caption from before it is kept.
        If Not TellTimer.Enabled Then TellBack = Bar.Caption
        TellTimer.Stop()
        Bar.Caption = If(Message, "")
        TellTimer.Start()
    End Sub
    Private TellBack As String = ""  ' The caption to put back afterwards.

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ParkedPicture() As Image
        Get
            Return If(Parked >= 0, Sleeve.Image, Nothing)
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ParkedCaption() As String
        Get
            Return If(Parked >= 0, Bar.Caption, "")
        End Get
        Set(ByVal Value As String)
            If Parked < 0 Then Return
            Bar.Caption = If(Value, "")
        End Set
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ClockShows() As String
        Get
            Return Bar.ClockText
        End Get
    End Property

#End Region

#Region "Picture"

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PictureSize() As Size
        Get
            Dim Framed As Size = Screen_.ClientSize
            ' A screen under 16 pixels either way gives no useful size, so the whole control's
            ' size is used.
            If Framed.Width < 16 OrElse Framed.Height < 16 Then Framed = ClientSize
            Return Framed
        End Get
    End Property

    Public Event PictureResized()

#End Region

#Region "Stepping II"

    Public Sub StepForward()
        Stepping(True)
    End Sub

    Public Sub StepBack()
        Stepping(False)
    End Sub

    Private Sub Stepping(ByVal Forward As Boolean)
        ' Frame steps only happen while the step buttons are shown.
        If Player Is Nothing OrElse Wanted = "" OrElse Not Bar.Steps Then Return
        Try
            If Player.IsPlaying Then   ' Pause first, remembering where.
                StillAt = Math.Max(0L, Running())
                ' The paused time is recorded first, so the StepAsked handler can read it from
                ' Position.
                Player.SetPause(True)
            End If
        Catch ex As Exception
        End Try
        RaiseEvent StepAsked(Forward)
    End Sub

#End Region

#Region "Parking Lot"

    ''' <summary>Show Picture in place of the video, paused at the given time.</summary>
    Public Sub Park(ByVal Picture As Image, ByVal At As Long)
        If Picture Is Nothing OrElse Wanted = "" Then Return
        Try
            If Player IsNot Nothing AndAlso Player.IsPlaying Then Player.SetPause(True)
        Catch Ex As Exception
        End Try
        LetGo()
        ' A copy is shown, so the caller keeps its own image and LetGo disposes only the copy.
        Sleeve.Image = New Bitmap(Picture)
        Sleeve.SizeMode = PictureBoxSizeMode.Zoom
        Sleeve.Visible = True
        Sleeve.ContextMenuStrip = _ParkedMenu
        Sleeve.BringToFront()
        ' In full screen the bar floats, so it is raised above the picture.
        If IsFullScreen Then Bar.BringToFront()
        ' A negative time parks at 0.
        Parked = Math.Max(0L, At)
        Bar.Caption = ""
        Bar.Show_(False, Parked, Whole())
    End Sub

    Private Sub Unpark()
        If Parked < 0 Then Return
        Parked = -1
        TellTimer.Stop()
        Bar.Caption = ""
        LetGo()
        Sleeve.Visible = False
        Sleeve.ContextMenuStrip = Nothing
    End Sub

    Private Sub TellTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TellTimer.Tick
        TellTimer.Stop()
        If Parked >= 0 Then Bar.Caption = TellBack
    End Sub

    Private Function Whole() As Long
        Try
            If Player IsNot Nothing AndAlso Player.Length > 0 Then Return Player.Length
            If Loaded IsNot Nothing Then Return Loaded.Duration
        Catch Ex As Exception
        End Try
        Return 0L
    End Function

#End Region

#Region "Stage"

    ''' <summary>Is the clip on full screen?</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsFullScreen() As Boolean
        Get
            Return Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed
        End Get
    End Property
    Private Stage_ As Stage = Nothing
    Private Chose As Boolean = False  ' Has a subtitle track been chosen for this clip?

    Public Sub FullScreen()
        If IsFullScreen Then Stage_.Close() : Return
        Dim Staging As New Stage(Me)
        ' These parts move to the Stage while in full screen; Home, run when it closes, takes them
        ' back.
        Staging.Host(New Control() {Screen_, Sleeve, Trouble})
        Staging.Float(Bar)
        If Parked >= 0 Then Sleeve.BringToFront() : Bar.BringToFront()
        AddHandler Staging.Toggled, Sub() Toggle()
        AddHandler Staging.Skipped, Sub(ByVal Forward As Boolean) Nudge(If(Forward, 5000, -5000))
        AddHandler Staging.FormClosed, Sub() Home()
        Stage_ = Staging
        Bar.OnStage = True
        Staging.Show(FindForm())
        Bar.Focus()
    End Sub

    Private Sub Home()  ' Take the parts back from the full screen.
        Stage_ = Nothing
        Try
            If IsDisposed Then Return
            ' Added in the constructor's order, so docking and layering come back the same.
            Controls.Add(Screen_)
            Controls.Add(Sleeve)
            Controls.Add(Trouble)
            Bar.Visible = True
            Bar.Dock = DockStyle.Bottom
            Controls.Add(Bar)
            Bar.OnStage = False
            If Parked >= 0 Then Sleeve.BringToFront()
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Nudging"

    ''' <summary>Move a little forwards or backwards.</summary>
    Public Sub Nudge(ByVal Milliseconds As Long)
        Moves_ += 1
        RaiseEvent MovedOn()
        Try
            ' Starts from the parked time, or from the stilled time when Steps is on, or otherwise
            ' from the player's time. The result is clamped to the clip: at 3000, a nudge of -5000
            ' lands on 0.
            Dim Origin As Long = If(Parked >= 0, Parked, If(_Steps, StillAt, -1))  ' Start from the parked or stilled time if there is one.
            ResumeAt = -1
            StillAt = -1
            Unpark()
            ' Without a known length there is no bound for the jump, so nothing moves.
            If Player Is Nothing OrElse Not Player.Length > 0 Then Return
            If Origin < 0 Then Origin = Player.Time
            Player.Time = Math.Max(0L, Math.Min(Player.Length, Origin + Milliseconds))
            Resync()
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Captioning"

    Private Sub Subtitled()   ' Tell the bar about subtitles, and pick the first track once per clip.
        If Player Is Nothing Then Return
        Dim TrackCount As Integer = 0
        Try
            TrackCount = Player.SpuCount
        Catch Ex As Exception
        End Try
        Bar.HasWords = TrackCount > 0
        ' The first real track is chosen once per clip, and only while playing, once the tracks
        ' are known. Chose is set even if a track is already on, so a track picked later from the
        ' menu is not overridden.
        If Not Chose AndAlso TrackCount > 0 AndAlso Player.IsPlaying Then
            Try
                If Player.Spu < 0 Then
                    ' Cast to a nullable type so FirstOrDefault yields Nothing when no track fits,
                    ' rather than an empty TrackDescription. An Id below 0 is the entry that turns
                    ' subtitles off.
                    Dim Preferred As TrackDescription? = Player.SpuDescription.Cast(Of TrackDescription?)().FirstOrDefault(Function(T) T.Value.Id >= 0)
                    If Preferred.HasValue Then Player.SetSpu(Preferred.Value.Id)
                End If
                Chose = True
            Catch Ex As Exception
            End Try
        End If
    End Sub

    Private Sub Captions()  ' A menu of the subtitle tracks.
        If Player Is Nothing Then Return
        Dim Menu As New ContextMenuStrip()
        Dim Selected As Integer = -1
        Try : Selected = Player.Spu : Catch Ex As Exception : End Try
        Try
            For Each Descriptor As TrackDescription In Player.SpuDescription
                Dim Id As Integer = Descriptor.Id
                ' Id is declared per iteration, so each menu item's handler sets its own track.
                Dim Item As New ToolStripMenuItem(If(Id < 0, "None", If(String.IsNullOrEmpty(Descriptor.Name), "Track " & Id, Descriptor.Name))) With {.Checked = (Id = Selected)}
                AddHandler Item.Click, Sub()
                                           Try
                                               Player.SetSpu(Id)
                                               Chose = True
                                           Catch Ex As Exception
                                           End Try
                                       End Sub
                Menu.Items.Add(Item)
            Next
        Catch Ex As Exception
        End Try
        ' The menu always has at least one item, even when the player lists no tracks.
        If Menu.Items.Count = 0 Then Menu.Items.Add(New ToolStripMenuItem("No subtitles in this film") With {.Enabled = False})
        ' The menu is disposed once it has closed and its click has run.
        AddHandler Menu.Closed, Sub() BeginInvoke(New Action(AddressOf Menu.Dispose))
        Menu.Show(Bar, New Point(Bar.WordsAt, 0))
    End Sub

    ''' <summary>Subtitle files beside the film with the same name.</summary>
    Private Shared Function Sidecars(ByVal Film As String) As List(Of String)
        Dim Found As New List(Of String)()
        Try
            Dim Folder As String = Path.GetDirectoryName(Film)
            Dim Stem As String = Path.GetFileNameWithoutExtension(Film)
            ' Errors such as a missing folder leave the list empty, so the clip loads without
            ' subtitles.
            For Each Candidate As String In Directory.EnumerateFiles(Folder, Stem & "*.*")
                Select Case Path.GetExtension(Candidate).ToLowerInvariant
                    Case ".srt", ".ass", ".ssa", ".vtt"
                        ' With the film "Movie.mkv", "Movie.en.srt" has the remainder ".en" and is
                        ' kept, while "Movie2.srt" has "2" and is dropped.
                        Dim Remainder As String = Path.GetFileNameWithoutExtension(Candidate).Substring(Stem.Length)
                        If Remainder = "" OrElse Remainder.StartsWith(".") Then Found.Add(Candidate)  ' The same name, or the same name with a suffix such as ".en".
                End Select
            Next
        Catch Ex As Exception
        End Try
        Return Found
    End Function

#End Region

#Region "Internal"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                Keys_.Stop() : Keys_.Dispose()
                Resyncing.Dispose()
                TellTimer.Stop() : TellTimer.Dispose()
                StartTimer.Stop() : StartTimer.Dispose()
                If Player IsNot Nothing Then
                    ' The view lets go of the player before the player is disposed.
                    Screen_.MediaPlayer = Nothing
                    Player.Dispose()
                    Player = Nothing
                End If
                ' Retire leaves a clip that is still parsing to its parse to dispose.
                If Loaded IsNot Nothing Then Retire(Loaded) : Loaded = Nothing
                Engine = Nothing
            Catch Ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
