Imports System.IO
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces
Imports NAudio.Vorbis
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

''' <summary>
''' Audio output with two decks. Each deck is an independent pipeline (an <see cref="Arm"/>),
''' and the decks are mixed on one table feeding a single WaveOutEvent.
''' </summary>
''' <remarks>
''' Thread safety. A WaveOutEvent renders on its own thread. Each Arm primes a short buffer
''' of decoded audio (see <see cref="Arm"/>); the render thread reads it under a lock shared
''' with the API thread. Callers use these methods from various threads; Ended fires
''' on the render thread.
''' </remarks>
Public Class Decks
    Implements IDisposable

    ' The output format and channel layout. Defaults to 44.1 kHz, left / right.
    Private Shape As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, 2)
    Private Places As Layout = Layout.Stereo

    Private Table As MixingSampleProvider       ' The armed decks are mixed here.
    Private Loudness As VolumeSampleProvider    ' The master level, set by the volume knob.
    Private Speaker As WaveOutEvent            ' The WaveOutEvent.
    Private Level_ As Single = 0.8F ' this is the actual loudness

    Private ReadOnly Arms(1) As Arm                 ' The decks.
    Private ReadOnly Gate As New Object()           ' Guards the arms, the table, loudness and Speaker.

    ' The device format actually opened by Awake() (it may differ from the preferred
    ' format when that is not accepted). Nothing if the output is not open.
    Private Opened As WaveFormat = Nothing

    ' Count every time a read of the output takes over 40 milliseconds. See Labeled.
    Private Starvings As Integer = 0

    ' Watches the user's default audio output device, if that can be done.
    Private Finder As MMDeviceEnumerator = Nothing
    Private Watcher As Ears = Nothing

    ' The delayed restarter of the output triggered by a device change, see Later.
    Private Soon As System.Threading.Timer = Nothing

    ''' <summary>
    ''' Raised (on a background thread) with the index of a deck whose file reaches
    ''' its end.
    ''' </summary>
    Public Event Ended(Deck As Integer)

    ''' <summary>
    ''' Base construction: builds the decks and starts watching the default device.
    ''' </summary>
    Public Sub New()
        Build()
        Listen()
    End Sub

    ''' <summary>
    ''' (Re)builds the table and the master volume for the current format. Every other
    ''' change (playing, pausing, unloading a deck), is adding or removing decks.
    ''' </summary>
    Private Sub Build()
        ' The discarded table is unhooked so it can no longer report Ended.
        If Table IsNot Nothing Then RemoveHandler Table.MixerInputEnded, AddressOf Arm_Ended
        ' ReadFully makes the table always return the full count, silence included, so the output
        ' never ends when no deck is on.
        Table = New MixingSampleProvider(Shape) With {.ReadFully = True}
        AddHandler Table.MixerInputEnded, AddressOf Arm_Ended
        Loudness = New VolumeSampleProvider(Table) With {.Volume = Level_}

        ' Every deck that should be on the table (OnTable = True) is added again. See
        ' Arm.OnTable.
        For Each Arm As Arm In Arms
            If Arm Is Nothing Then Continue For
            ' .Reshape() sets the deck's channels and sample rate to those of the table,
            ' which is Shape.
            Arm.Reshape(Shape, Places)
            ' Decks that were playing go back onto the new table. Decks that are not playing are
            ' still reshaped, so a later Play can add them directly.
            If Arm.OnTable Then Table.AddMixerInput(Arm)
        Next
    End Sub

    ''' <summary>
    ''' If there is not one (Speaker = Nothing), open the output of the mix. Ideally
    ''' the preferred format is used, then stereo and then stereo 44.1k (as last resort).
    ''' Returns "true" if the output is open, and "false" if it could not be.
    ''' </summary>
    Private Function Awake() As Boolean
        ' Monitor locks are reentrant, so Reshape and Reopen call this while already holding Gate.
        SyncLock Gate
            If Speaker IsNot Nothing Then Return True
            ' The ladder of formats to try: first the exact one, then stereo at 
            ' that rate, then stereo at 44.1 kHz.
            Dim Tries As New List(Of (Format As WaveFormat, Target As Layout))
            Tries.Add((ChannelMap.Format(Shape.SampleRate, Places), Places))
            Tries.Add((WaveFormat.CreateIeeeFloatWaveFormat(Shape.SampleRate, 2), Layout.Stereo))
            Tries.Add((WaveFormat.CreateIeeeFloatWaveFormat(44100, 2), Layout.Stereo))
            For Each Try_ In Tries
                Dim Launch As WaveOutEvent = Nothing
                Try
                    Dim Wired = Wire(Try_.Format, Try_.Target)
                    Launch = New WaveOutEvent() With {.DesiredLatency = 120,
                                                      .NumberOfBuffers = 3}
                    Launch.Init(Wired)
                    Launch.Play()
                    ' The handler is added only once Init and Play have succeeded.
                    AddHandler Launch.PlaybackStopped, AddressOf Speaker_Stopped
                    Speaker = Launch
                    ' Opened records only a format that actually opened.
                    Opened = Try_.Format
                    Return True
                Catch Ex As Exception
                    ' This combination fails at the moment; its output is released and the next
                    ' one tried.
                    If Launch IsNot Nothing Then Launch.Dispose()
                End Try
            Next
            Speaker = Nothing
            Logged($"the output could not be opened at {Shape.SampleRate} Hz {Places.ToString}, nor in stereo, nor at 44100 stereo")
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Maps the output of the table (Loudness) to the given Target layout and Format:
    ''' mapping channels and resampling as needed. The reads are timed, to detect stalls.
    ''' </summary>
    Private Function Wire(Format As WaveFormat, Target As Layout) As IWaveProvider
        Dim Audio As ISampleProvider = Loudness
        ' Channels are mapped only when the device layout differs from the mix's, and resampling
        ' happens only when the rates differ.
        If Not Target.SameAs(Places) Then Audio = New ChannelMap(Audio, Places, Target)
        If Format.SampleRate <> Audio.WaveFormat.SampleRate Then Audio = New WdlResamplingSampleProvider(Audio, Format.SampleRate)
        ' The device is told Format, and every read is timed through Took.
        Return New Labeled(New SampleToWaveProvider(Audio), Format, AddressOf Took)
    End Function

    ''' <summary>
    ''' Times that a read of the output took too long.
    ''' </summary>
    Public ReadOnly Property Starved As Integer
        Get
            Return Starvings
        End Get
    End Property

    ''' <summary>
    ''' Receives the duration of each read of the output; a slow read is recorded.
    ''' </summary>
    Private Sub Took(Milliseconds As Long)
        ' 40 ms is one buffer's worth at the latency Awake sets (120 ms over 3 buffers), so a read
        ' slower than that has outlasted a whole buffer of playback.
        If Milliseconds > 40 Then
            Interlocked.Increment(Starvings)
            Ledger.Note("output starved", Milliseconds)
        End If
    End Sub

    ''' <summary>
    ''' Writes a line into the log file.
    ''' </summary>
    Private Shared Sub Logged(Line As String)
        Try
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Busy.Log))
            System.IO.File.AppendAllText(Busy.Log,
                                         $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  Decks: {Line}{Environment.NewLine}")
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reopens the output device, if it is already open.
    ''' </summary>
    Public Sub Reopen()
        SyncLock Gate
            If Speaker Is Nothing Then Return
            Hush()
            Awake()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops and disposes the output device, only when it is already open.
    ''' </summary>
    Private Sub Hush()
        Dim Launch As WaveOutEvent = Speaker
        ' Speaker is cleared first, so Awake sees the output as closed even if Stop or Dispose
        ' throws.
        Speaker = Nothing
        If Launch Is Nothing Then Return
        Try
            ' Unhooking before Stop keeps this deliberate stop from ever reaching Later.
            RemoveHandler Launch.PlaybackStopped, AddressOf Speaker_Stopped
            Launch.Stop()
            Launch.Dispose()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the mix format and the channel layout: rebuilds the table and the decks only
    ''' if that combination changes. An open output is closed and opened again in the new
    ''' shape.
    ''' </summary>
    Private Sub Reshape(Rate As Integer, Target As Layout)
        SyncLock Gate
            ' Nothing happens when neither the rate nor the layout changes, so Play in the same
            ' format does not interrupt the output.
            If Rate = Shape.SampleRate AndAlso Target.SameAs(Places) Then Return
            Dim WasOpen As Boolean = Speaker IsNot Nothing
            ' The output is closed before the table is rebuilt, so the render thread never reads a
            ' table being replaced.
            Hush()
            Shape = WaveFormat.CreateIeeeFloatWaveFormat(Rate, Target.Count)
            Places = Target
            Build()
            If WasOpen Then Awake()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the current format of the mix and, if the output is open, the format of the
    ''' device.
    ''' </summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock Gate
                Return $"{Shape.SampleRate} Hz {Places.ToString}" &
                    If(Opened Is Nothing, "", $" (device: {Opened.SampleRate} Hz, {Opened.Channels} channels)")
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Reports stops of the output due to error.
    ''' </summary>
    Private Sub Speaker_Stopped(sender As Object, e As StoppedEventArgs)
        ' A normal stop is ignored. A stop with an error schedules a reopen, which works because
        ' Speaker is still set.
        If e.Exception Is Nothing Then Return
        Logged($"output stopped: {e.Exception.GetType.Name}: {e.Exception.Message}{Environment.NewLine}{e.Exception.StackTrace}")
        Later()
    End Sub

    ''' <summary>
    ''' Subscribes to changes of the user's audio devices, so that the output can follow
    ''' the default device.
    ''' </summary>
    Private Sub Listen()
        Try
            Finder = New MMDeviceEnumerator()
            Watcher = New Ears(Me)
            Finder.RegisterEndpointNotificationCallback(Watcher)
        Catch Ex As Exception
            ' Without notifications, device changes are simply not followed.
            Finder = Nothing
            Watcher = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Debounces the reopening of the output: several device events fire at once.
    ''' </summary>
    Private Sub Later()
        SyncLock Gate
            If Soon Is Nothing Then
                ' A one-shot timer: Reopen runs on a pool thread 400 ms later.
                Soon = New System.Threading.Timer(Sub(State) Reopen(), Nothing, 400, Timeout.Infinite)
            Else
                ' Each new event pushes the reopen back 400 ms, so a burst ends in a single reopen
                ' 400 ms after its last event.
                Soon.Change(400, Timeout.Infinite)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The master level as a percentage, from 0 to 100.
    ''' </summary>
    Public Property Volume As Integer
        Get
            Return CInt(Level_ * 100)
        End Get
        Set(Value As Integer)
            ' Values are clamped to 0..100. Example: 150 gives 1.0 and 65 gives 0.65.
            Level_ = Math.Max(0, Math.Min(100, Value)) / 100.0F
            SyncLock Gate
                Loudness.Volume = Level_
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Loads a file into a deck. The previous file of the deck is unloaded.
    ''' </summary>
    Public Function Load(Deck As Integer, FullPath As String) As Boolean
        ' Only this method checks the deck range; the others index Arms directly.
        If Deck < 0 OrElse Deck > 1 Then Return False
        Dim New_ As Arm
        Try
            ' The file is opened outside Gate, so slow opening does not block the other calls. If
            ' it fails, the deck keeps its previous file.
            New_ = New Arm(FullPath)
            SyncLock Gate
                ' The new deck is matched to the table before it replaces the old one.
                New_.Reshape(Shape, Places)
                Unload(Deck)
                Arms(Deck) = New_
            End SyncLock
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Plays (on the table) the deck. Re-shapes the table to the deck's native format.
    ''' </summary>
    Public Function Play(Deck As Integer) As Boolean
        SyncLock Gate
            Dim Arm = Arms(Deck)
            If Arm Is Nothing Then Return False
            ' The table takes this deck's native format. Build then reshapes the other deck to it
            ' as well.
            Reshape(Arm.NativeRate, Arm.NativePlaces)
        End SyncLock
        If Not Awake() Then Return False
        SyncLock Gate
            ' The deck is read again because another thread may have unloaded it between the two
            ' locks.
            Dim Arm = Arms(Deck)
            If Arm Is Nothing Then Return False
            ' A deck is added only once. OnTable is cleared again in Arm_Ended when the table
            ' drops it.
            If Not Arm.OnTable Then
                Table.AddMixerInput(Arm)
                Arm.OnTable = True
            End If
            Arm.Paused = False
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Pauses the deck: it stays on the table, producing silence. 
    ''' </summary>
    Public Sub Pause(Deck As Integer)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Paused = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the deck: takes it off the table and releases its file.
    ''' </summary>
    Public Sub Stop_(Deck As Integer)
        SyncLock Gate
            Unload(Deck)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the deck off the table and releases it. Does nothing on an empty deck.
    ''' </summary>
    Private Sub Unload(Deck As Integer)
        Dim Arm = Arms(Deck)
        If Arm Is Nothing Then Return
        Arms(Deck) = Nothing
        Try
            ' The gain drops to 0 first, because the render thread reads the deck without Gate and
            ' may still be inside Read.
            Arm.Set_(0)
        Catch Ex As Exception
        End Try
        Try
            If Arm.OnTable Then Table.RemoveMixerInput(Arm)
        Catch Ex As Exception
        End Try
        ' The reader is released only after the deck has left the table.
        Arm.Dispose()
    End Sub

    ''' <summary>
    ''' Checks if the deck is on the table (playing).
    ''' </summary>
    Public Function IsPlaying(Deck As Integer) As Boolean
        SyncLock Gate
            Return Arms(Deck) IsNot Nothing AndAlso Arms(Deck).OnTable AndAlso
                   Not Arms(Deck).Paused
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks if the deck has a file loaded.
    ''' </summary>
    Public Function HasFile(Deck As Integer) As Boolean
        SyncLock Gate
            Return Arms(Deck) IsNot Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Gives back the path of the file of the deck. If there is no file loaded, then "".
    ''' </summary>
    Public Function FileOn(Deck As Integer) As String
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return ""
            Return Arms(Deck).FullPath
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the play time of the deck, in milliseconds.
    ''' </summary>
    Public Function Position(Deck As Integer) As Long
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return 0
            Return Arms(Deck).Position
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the length of the deck, in milliseconds, as measured at the time of loading. 
    ''' </summary>
    Public Function Length(Deck As Integer) As Long
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return 0
            Return Arms(Deck).Length
        End SyncLock
    End Function

    ''' <summary>
    ''' Describes the deck's native shape as decoded, readable before playing.
    ''' </summary>
    Public Function Shape_(Deck As Integer) As String
        SyncLock Gate
            If Arms(Deck) Is Nothing Then Return ""
            Return $"{Arms(Deck).NativeRate} Hz {Arms(Deck).NativePlaces.ToString}"
        End SyncLock
    End Function

    ''' <summary>
    ''' Repositions the reader of the deck to a fraction of its file, between 0 and 1.
    ''' </summary>
    Public Sub Seek(Deck As Integer, Fraction As Single)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Seek(Fraction)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the level of the deck at once.
    ''' </summary>
    Public Sub Level(Deck As Integer, Gain As Single)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Set_(Gain)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Changes the level of the deck smoothly over the course of a number of milliseconds.
    ''' </summary>
    Public Sub Slide(Deck As Integer, Gain As Single, Milliseconds As Integer)
        SyncLock Gate
            If Arms(Deck) IsNot Nothing Then Arms(Deck).Slide(Gain, Milliseconds)
        End SyncLock
    End Sub

    ''' <summary>
    ''' When an arm (deck) runs out of data, the table removes it; report it through Ended.
    ''' </summary>
    Private Sub Arm_Ended(sender As Object, e As SampleProviderEventArgs)
        Dim Arm = TryCast(e.SampleProvider, Arm)
        If Arm Is Nothing Then Return
        Dim Deck As Integer = -1
        For I As Integer = 0 To 1
            ' The match is by reference. A deck already replaced by Load is not found, and no
            ' Ended is raised for it.
            If ReferenceEquals(Arms(I), Arm) Then Deck = I
        Next
        ' This runs on the render thread, without Gate. Clearing OnTable lets Play add the deck
        ' again.
        Arm.OnTable = False
        If Deck >= 0 Then RaiseEvent Ended(Deck)
    End Sub

    ''' <summary>
    ''' Stops watching devices, releases all the decks and closes the output.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The callback is unregistered before the enumerator is disposed.
            If Finder IsNot Nothing AndAlso Watcher IsNot Nothing Then Finder.UnregisterEndpointNotificationCallback(Watcher)

            If Finder IsNot Nothing Then Finder.Dispose()
        Catch Ex As Exception
        End Try
        Finder = Nothing
        Watcher = Nothing
        SyncLock Gate
            ' The timer goes first, so a pending reopen cannot open the output again after
            ' disposal.
            If Soon IsNot Nothing Then
                Soon.Dispose()
                Soon = Nothing
            End If
            Unload(0)
            Unload(1)
            Hush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Times each read of the output and presents the output under the opened format.
    ''' </summary>
    Private NotInheritable Class Labeled
        Implements IWaveProvider

        Private ReadOnly Inner As IWaveProvider
        Private ReadOnly Label As WaveFormat
        Private ReadOnly Timed As Action(Of Long)

        Public Sub New(NewInner As IWaveProvider, NewLabel As WaveFormat, NewTimed As Action(Of Long))
            Inner = NewInner
            Label = NewLabel
            Timed = NewTimed
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return Label
            End Get
        End Property

        Public Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer Implements IWaveProvider.Read
            Dim Start As Long = Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency
            Try
                Dim Returned As Integer = Inner.Read(Buffer, Offset, Count)
                ' Only successful reads are timed.
                Timed(Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency - Start)
                Return Returned
            Catch Ex As Exception
                Logged($"output read failed: {Ex.GetType.Name}: {Ex.Message}{Environment.NewLine}{Ex.StackTrace}")
                ' A full buffer of silence keeps WaveOutEvent running; returning 0 would stop
                ' playback.
                Array.Clear(Buffer, Offset, Count)
                Return Count
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Forwards each change of the default audio output device to the decks. 
    ''' </summary>
    Private NotInheritable Class Ears
        Implements IMMNotificationClient

        Private ReadOnly Owner As Decks

        Public Sub New(NewOwner As Decks)
            Owner = NewOwner
        End Sub

        Public Sub OnDefaultDeviceChanged(Flow As DataFlow, Role As Role, DefaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
            ' Only the default multimedia render device is followed; other changes are ignored.
            If Flow = DataFlow.Render AndAlso Role = NAudio.CoreAudioApi.Role.Multimedia Then Owner.Later()
        End Sub

        Public Sub OnDeviceStateChanged(DeviceId As String, NewState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
        End Sub

        Public Sub OnDeviceAdded(DeviceId As String) Implements IMMNotificationClient.OnDeviceAdded
        End Sub

        Public Sub OnDeviceRemoved(DeviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
        End Sub

        Public Sub OnPropertyValueChanged(DeviceId As String, Key As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
        End Sub
    End Class

    ''' <summary>
    ''' One deck: a file decoded, matched to the table's format and given a level. A short
    ''' stock of decoded audio is primed ahead, so that the output's first reads are quick.
    ''' </summary>
    Private NotInheritable Class Arm
        Implements ISampleProvider, IDisposable

        ' The raw reader of the file, its sample decoder, and the format it is on the
        ' table at the moment.
        Private ReadOnly Reader As WaveStream
        Private ReadOnly Decoded As ISampleProvider
        Private Source_ As ISampleProvider          ' The decoded input matched to the table's format and layout.
        Private Shape As WaveFormat                 ' Format of the table, with channel map included.
        Public ReadOnly NativeRate As Integer, NativePlaces As Layout  ' as decoded, utilized in Play()
        Private ReadOnly Came As Layout             ' The channel layout as decoded.

        Public Property OnTable As Boolean = False          ' If the deck is in the table or not.
        Public Property Paused As Boolean = False           ' If the deck is paused (producing silence).

        ' The level
        Private Gain As Single = 0F                      ' The current level.
        Private Target As Single = 0F                    ' The level the ramp ends at.
        Private Step_ As Single = 0F
        Private From_ As Single = 0F                     ' Ramp's origin.
        Private Along As Single = 1F                     ' Progress in the current ramp
        Private StepAlong As Single = 0F                 ' Progress per frame.

        Public ReadOnly FullPath As String
        Private Whole As Long = 0L   ' Total duration in milliseconds
        Private Primed() As Single = Array.Empty(Of Single)()     ' Stock of decoded samples.
        Private PrimedAt As Integer = 0
        Private Pending As Long = -1L       ' Seek petitions.
        Private ReadOnly Gate As New Object()               ' Guards the stock, the source and the seek state.

        Private Seeking As Boolean = False
        Private Aimed As Long = -1L     ' The place pointed to the seek


        ''' <summary>
        ''' Opens the decoder and measures the file.
        ''' </summary>
        Public Sub New(NewFullPath As String)
            FullPath = NewFullPath
            Reader = Opened(FullPath)
            Decoded = Reader.ToSampleProvider()
            Whole = Measured(FullPath, Reader)
            NativeRate = Decoded.WaveFormat.SampleRate
            If TypeOf Reader Is VorbisWaveReader Then
                Came = Layout.Vorbis(Decoded.WaveFormat.Channels)
            Else
                Came = Layout.Of_(Decoded.WaveFormat)
            End If
            Dim Fits = Layout.Windows(Came.Count, Came.Mask)
            ' The layout is kept only if the Windows layout matches both count and mask exactly;
            ' otherwise the deck is mixed as stereo.
            NativePlaces = If(Fits.Count = Came.Count AndAlso Fits.Mask = Came.Mask, Fits, Layout.Stereo)
            Shape = WaveFormat.CreateIeeeFloatWaveFormat(NativeRate, NativePlaces.Count)

            ' This primes at the native format. Decks.Load reshapes again to the table's format.
            Reshape(Shape, NativePlaces)
        End Sub

        Private Shared Function Measured(FullPath As String, Reader As WaveStream) As Long
            ' For Vorbis files, the TagLib duration is used when positive. Otherwise the reader's
            ' TotalTime is used, or 0 if that throws.
            If TypeOf Reader Is VorbisWaveReader Then
                Try
                    Using Meta = TagLib.File.Create(FullPath, TagLib.ReadStyle.Average)
                        Dim Whole = CLng(Meta.Properties.Duration.TotalMilliseconds)
                        If Whole > 0 Then Return Whole
                    End Using
                Catch Ex As Exception
                End Try
            End If
            Try
                Return CLng(Reader.TotalTime.TotalMilliseconds)
            Catch Ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Matches the decoded audio to the wanted format and layout, and primes the decoder.
        ''' </summary>
        Public Sub Reshape(Wanted As WaveFormat, Target As Layout)
            ' The place heard so far, taken while the old stock still counts.
            Dim Heard As Long = Position
            Dim Audio As ISampleProvider = Decoded
            ' The new chain is built outside the lock and swapped in under it. The old stock is
            ' discarded because it was decoded in the previous format, and the reader goes back
            ' to the place heard, so that what it held is decoded again rather than skipped.
            If Not Came.SameAs(Target) Then Audio = New ChannelMap(Audio, Came, Target)
            If Audio.WaveFormat.SampleRate <> Wanted.SampleRate Then Audio = New WdlResamplingSampleProvider(Audio, Wanted.SampleRate)

            SyncLock Gate
                Shape = Wanted
                Source_ = Audio
                Primed = Array.Empty(Of Single)()
                PrimedAt = 0
            End SyncLock
            Moved(Heard)
        End Sub

        ''' <summary>
        ''' Runs the work on the current thread, or on a pool thread when the current one
        ''' is in a single-threaded apartment.
        ''' </summary>
        Private Shared Sub OnMta(Work As Action)
            ' Thread-pool threads are in the multithreaded apartment. The caller waits for the
            ' work, so it is done on return either way. Exceptions from Work are swallowed only in
            ' the pool branch.
            If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
                Work()
            Else
                Try
                    Task.Run(Work).Wait()
                Catch Ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Decodes ahead a short stock (a quarter of a second's worth of samples).
        ''' </summary>
        Private Sub Priming()
            Try
                ' At 44100 Hz stereo this is 44100 \ 8 = 5512 samples, that is 2756 frames.
                Dim N As Integer = Shape.SampleRate \ (4 * Shape.Channels)
                Dim Buffer(N - 1) As Single
                Dim Did As Integer = Source_.Read(Buffer, 0, N)
                SyncLock Gate
                    If Did > 0 Then
                        ReDim Preserve Buffer(Did - 1)
                        Primed = Buffer
                    Else
                        Primed = Array.Empty(Of Single)()
                    End If
                    PrimedAt = 0
                End SyncLock
            Catch Ex As Exception
                SyncLock Gate
                    Primed = Array.Empty(Of Single)()
                    PrimedAt = 0
                End SyncLock
            End Try
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Shape
            End Get
        End Property

        ''' <summary>
        ''' Opens the reader for the file: .ogg and .oga files are read by the Vorbis reader;
        ''' other files, or Vorbis files that fail, by Media Foundation, from the file stream
        ''' if it opened and else from the path.
        ''' </summary>
        Private Shared Function Opened(FullPath As String) As WaveStream
            Dim Bound As FileStream = Nothing
            Try
                ' Sharing ReadWrite and Delete lets others write, rename or delete the file while
                ' it is being played. The buffer is 1 MiB.
                Bound = New FileStream(FullPath,
                                       FileMode.Open, FileAccess.Read,
                                       FileShare.ReadWrite Or FileShare.Delete, 1 << 20)
            Catch Ex As Exception
                Bound = Nothing
            End Try

            If FullPath.EndsWith(".ogg", StringComparison.OrdinalIgnoreCase) OrElse
               FullPath.EndsWith(".oga", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' True gives the Vorbis reader ownership of the stream.
                    If Bound IsNot Nothing Then Return New VorbisWaveReader(Bound, True)
                Catch Ex As Exception
                    ' The failed reader may have moved or closed the stream, so Media Foundation
                    ' gets a freshly opened one.
                    Bound.Dispose()
                    Bound = Nothing
                    Try
                        Bound = New FileStream(FullPath,
                                               FileMode.Open, FileAccess.Read,
                                               FileShare.ReadWrite Or FileShare.Delete, 1 << 20)
                    Catch Ex2 As Exception
                        Bound = Nothing
                    End Try
                End Try
            End If

            If Bound IsNot Nothing Then
                Try
                    ' HeldReader owns Bound from here on and closes it on Dispose.
                    Return New HeldReader(Bound)
                Catch Ex As Exception
                    Bound.Dispose()
                End Try
            End If
            ' Reached when no stream could be opened or wrapped: Media Foundation opens the path
            ' itself.
            Return New MediaFoundationReader(FullPath)
        End Function

        ''' <summary>
        ''' The position of what is currently being heard: a pending or running seek's target,
        ''' or the reader's position less the stock decoded but not yet heard.
        ''' </summary>
        Public ReadOnly Property Position As Long
            Get
                Dim Buffered As Long = 0L       ' The stock not yet heard, in milliseconds
                SyncLock Gate
                    ' Pending is checked before Seeking, so the newest requested place is
                    ' reported.
                    If Pending >= 0L Then Return Pending
                    If Seeking Then Return Aimed
                    If Primed.Length > PrimedAt AndAlso Shape.SampleRate > 0 Then
                        ' Example: 4410 samples left in stereo at 44100 Hz is 4410 / 2 * 1000 /
                        ' 44100 = 50 ms.
                        Buffered = CLng((Primed.Length - PrimedAt) / Shape.Channels * 1000.0 / Shape.SampleRate)
                    End If
                End SyncLock
                Try
                    Return Math.Max(0L, CLng(Reader.CurrentTime.TotalMilliseconds) - Buffered)
                Catch Ex As Exception
                    Return 0L
                End Try
            End Get
        End Property

        Public ReadOnly Property Length As Long
            Get
                Return Whole
            End Get
        End Property

        ''' <summary>
        ''' Moves the reader at once when the deck is off the table and no seek runs;
        ''' otherwise the seek is left pending, for the next read to carry out.
        ''' </summary>
        Public Sub Seek(Fraction As Single)
            Dim Total As Long = Length
            ' A length of 0 (unmeasured) makes seeking do nothing.
            If Total <= 0 Then Return
            ' The fraction is clamped to 0..1. Example: 200000 ms at 0.25 gives 50000 ms.
            Dim Wanted As Long = CLng(Total * Math.Max(0.0F, Math.Min(1.0F, Fraction)))
            Dim Runs As Boolean
            SyncLock Gate
                ' While the deck is on the table, the render thread may be reading the source, so
                ' the seek is deferred to Read through Settle. A seek that arrives during another
                ' seek becomes Pending and runs after it ends.
                Runs = Not OnTable AndAlso Not Seeking
                If Runs Then
                    Seeking = True
                    Aimed = Wanted
                    Primed = Array.Empty(Of Single)()
                    PrimedAt = 0
                Else
                    Pending = Wanted
                End If
            End SyncLock
            If Runs Then
                Try
                    Moved(Wanted)
                Finally
                    ' Seeking is cleared even when Moved throws, so later reads do not stay
                    ' silent.
                    SyncLock Gate
                        Seeking = False
                    End SyncLock
                End Try
            End If
        End Sub

        Private Sub Moved(Wanted As Long)
            OnMta(Sub()
                      Try
                          ' If the move fails, the reader stays where it was. The stock is still
                          ' refilled from there.
                          Reader.CurrentTime = TimeSpan.FromMilliseconds(Wanted)
                      Catch Ex As Exception
                      End Try
                      Priming()
                  End Sub)
        End Sub

        ''' <summary>
        ''' Starts, in the background, a seek left pending by Seek.
        ''' </summary>
        Private Sub Settle()
            Dim Wanted As Long
            SyncLock Gate
                ' Only one seek runs at a time. A newer Pending simply replaces an older one that
                ' has not started.
                If Pending < 0L OrElse Seeking Then Return
                Wanted = Pending
                Pending = -1L
                Seeking = True
                Aimed = Wanted
                Primed = Array.Empty(Of Single)()
                PrimedAt = 0
            End SyncLock
            Task.Run(Sub()
                         Try
                             Moved(Wanted)
                         Finally
                             SyncLock Gate
                                 Seeking = False
                             End SyncLock
                         End Try
                     End Sub)
        End Sub

        ''' <summary>
        ''' Sets the level at once, ending any ramp.
        ''' </summary>
        Public Sub Set_(Wanted As Single)
            Gain = Clamp(Wanted)
            Target = Gain
            From_ = Gain
            Along = 1.0F
            StepAlong = 0.0F
        End Sub

        ''' <summary>
        ''' Ramps the level towards the target over the given milliseconds, along a quarter
        ''' of a sine or cosine curve.
        ''' </summary>
        Public Sub Slide(Wanted As Single, Milliseconds As Integer)
            From_ = Gain
            Target = Clamp(Wanted)
            ' The ramp length counts frames. Example: 44100 Hz over 500 ms gives 22050 frames, a
            ' step of 1/22050. The minimum of 1 keeps 0 ms from dividing by zero and makes the
            ' change take one frame.
            Dim Length = Math.Max(1, CInt(Shape.SampleRate * (Milliseconds / 1000.0)))
            Along = 0.0F
            StepAlong = 1.0F / Length
        End Sub

        ''' <summary>
        ''' Keeps a level between 0 and 1.
        ''' </summary>
        Private Shared Function Clamp(Value As Single) As Single
            Return Math.Max(0.0F, Math.Min(1.0F, Value))
        End Function

        ''' <summary>
        ''' The level at the current point of the ramp, from one gain to the other.
        ''' </summary>
        Private Function Curved() As Single
            If Along >= 1.0F Then Return Target
            ' Rising ramps follow a sine and falling ones a cosine, so both start at From_ and end
            ' at Target. Example: from 0.2 to 0.8 at Along 0.5 gives 0.2 + 0.6 * 0.707, which is
            ' about 0.624.
            Dim Bend As Single = If(Target >= From_,
                                     CSng(Math.Sin(Along * Math.PI / 2)),
                                     CSng(Math.Cos(Along * Math.PI / 2)))
            Dim Low As Single = Math.Min(From_, Target)
            Dim High As Single = Math.Max(From_, Target)
            Return Low + (High - Low) * Bend
        End Function

        ''' <summary>
        ''' Gives silence while paused or seeking. Otherwise copies from the primed stock and
        ''' decodes the rest from the source, then applies the level.
        ''' </summary>
        Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            If Paused Then
                Array.Clear(Buffer, Offset, Count)
                Return Count
            End If
            ' Runs before the lock is taken. A seek left pending while the deck was on the table
            ' starts here, on a pool thread, so the render thread is not blocked by the decoder.
            Settle()
            Dim Audio As ISampleProvider
            Dim Channels As Integer
            Dim Filled As Integer = 0       ' Samples given so far
            Dim F As Integer
            Dim Until As Integer
            SyncLock Gate
                If Seeking Then
                    Array.Clear(Buffer, Offset, Count)
                    Return Count
                End If
                Audio = Source_
                Channels = Shape.Channels
                Dim Stock As Integer = Primed.Length - PrimedAt
                If Stock > 0 Then
                    Filled = Math.Min(Stock, Count)
                    Array.Copy(Primed, PrimedAt, Buffer, Offset, Filled)
                    PrimedAt += Filled
                    If PrimedAt >= Primed.Length Then
                        Primed = Array.Empty(Of Single)()
                        PrimedAt = 0
                    End If
                End If
            End SyncLock

            If Filled < Count Then
                Dim Read_ = Audio.Read(Buffer, Offset + Filled, Count - Filled)
                If Read_ > 0 Then Filled += Read_
            End If
            ' A read shorter than Count lets the table take this deck off and raise
            ' MixerInputEnded. Paused and seeking reads return Count with silence, so they keep
            ' the deck on.
            If Filled <= 0 Then Return 0

            ' The level is applied per frame, following the ramp.
            F = Offset
            Until = Offset + Filled
            Do While F < Until
                ' Along advances before the gain is taken, once per frame, and Curved returns
                ' exactly Target once Along reaches 1.
                If Along < 1.0F Then Along = Math.Min(1.0F, Along + StepAlong) : Gain = Curved()
                For C As Integer = 0 To Channels - 1
                    ' This guards a last partial frame when Filled is not a multiple of Channels.
                    If F + C < Until Then Buffer(F + C) *= Gain
                Next
                F += Channels
            Loop
            Return Filled
        End Function

        ''' <summary>
        ''' Releases the reader.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Reader.Dispose()
            Catch Ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' A Media Foundation reader over a file stream, which also closes that stream when
        ''' it is disposed.
        ''' </summary>
        Private NotInheritable Class HeldReader
            Inherits StreamMediaFoundationReader

            Private ReadOnly Held As FileStream

            Public Sub New(Stream As FileStream)
                ' Nothing leaves the reader settings at their defaults.
                MyBase.New(Stream, Nothing)
                Held = Stream
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                ' The stream is closed after the base reader has released it.
                MyBase.Dispose(disposing)
                If disposing Then
                    Try
                        Held.Dispose()
                    Catch Ex As Exception
                    End Try
                End If
            End Sub
        End Class
    End Class
End Class
