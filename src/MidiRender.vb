' Renders MIDI files to audio by running an external FluidSynth executable with a soundfont, both
' located once on first use and cached under a shared lock until LookAgain clears the flags. A
' render runs FluidSynth to a raw WAV, rescales it so its peak sits at NormalPeakDb, and for flac
' or ogg targets encodes it through VideoConvert.Tool, falling back to FluidSynth's own output
' type if that fails. Work goes into ".part" files that replace the target only on success. Render
' and RenderAsync keep results in a per-user Rendered folder keyed by a hash of the source's path,
' size and write time, and RenderAsync shares one in-flight task per path; Convert writes to a
' caller-chosen target instead.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Public NotInheritable Class MidiRender

    ''' <summary>
    ''' Every member is Shared, and the private constructor keeps the class from being instantiated
    ''' outside itself.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Decides by extension alone, case-insensitively, so "Song.MID" gives True; file content is
    ''' never examined, and a null or empty path gives False.
    ''' </summary>
    Public Shared Function IsMidi(FullPath As String) As Boolean
        If String.IsNullOrEmpty(FullPath) Then Return False
        Select Case Path.GetExtension(FullPath).ToLowerInvariant()
            Case ".mid", ".midi", ".rmi"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Target peak in dB full scale for Normalized: -1.0 becomes a linear peak of 10^(-1/20), about
    ''' 0.891.
    ''' </summary>
    Public Const NormalPeakDb As Double = -1.0

    ''' <summary>
    ''' Set by Look so the search for the synth and soundfont runs once; LookAgain resets it.
    ''' </summary>
    Private Shared Looked As Boolean = False
    Private Shared _Synth As String = ""
    Private Shared _SoundFont As String = ""
    Private Shared ReadOnly Gate As New Object()
    ''' <summary>
    ''' Nothing means the version has not been asked for yet; "" means it was asked and nothing was
    ''' read, which is also cached.
    ''' </summary>
    Private Shared _Version As String = Nothing

    ''' <summary>
    ''' Reading this triggers the one-time lookup; "" means no executable was found.
    ''' </summary>
    Public Shared ReadOnly Property Synth As String
        Get
            Look()
            Return _Synth
        End Get
    End Property

    Public Shared ReadOnly Property SoundFont As String
        Get
            Look()
            Return _SoundFont
        End Get
    End Property

    ''' <summary>
    ''' Both Synth and SoundFont must be found; reading them runs the lookup if needed.
    ''' </summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return Synth <> "" AndAlso SoundFont <> ""
        End Get
    End Property

    ''' <summary>
    ''' Human-readable text naming whichever of the two is still missing, or "" when both were
    ''' found.
    ''' </summary>
    Public Shared ReadOnly Property Missing As String
        Get
            Look()
            If _Synth = "" AndAlso _SoundFont = "" Then Return "FluidSynth and a General MIDI soundfont (.sf2)"
            If _Synth = "" Then Return "FluidSynth (fluidsynth.exe)"
            If _SoundFont = "" Then Return "a General MIDI soundfont (.sf2)"
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Clears the flags only; the old paths stay in the fields until the next read of Synth,
    ''' SoundFont or Missing reruns Look and overwrites them.
    ''' </summary>
    Public Shared Sub LookAgain()
        SyncLock Gate
            Looked = False
            _Version = Nothing
        End SyncLock
    End Sub

    ' The bundled FluidSynth build string, read from `fluidsynth --version` on first call and cached.
    Public Shared ReadOnly Property Version As String
        Get
            ' Synth is read outside the lock; it takes Gate itself through Look.
            If Synth = "" Then Return ""
            SyncLock Gate
                If _Version IsNot Nothing Then Return _Version
                ' Set to "" before launching, so a failed or silent launch is cached and the
                ' process is not started again on every read.
                _Version = ""
                Try
                    Dim Info As New ProcessStartInfo(_Synth, "--version") With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True}
                    Using Proc = Process.Start(Info)
                        Dim Output As String = Proc.StandardOutput.ReadToEnd()
                        ' Output is read to the end before waiting, so the child cannot stall on a
                        ' full pipe; the wait is capped at 5000 ms.
                        Proc.WaitForExit(5000)
                        Dim First As String = Output.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                        ' Takes the last space-separated word of the first non-empty line, so a
                        ' first line "A B C" yields "C".
                        If First IsNot Nothing Then _Version = First.Trim().Split(" "c).Last()
                    End Using
                Catch Ex As Exception
                End Try
                Return _Version
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Check and set happen under Gate, so concurrent first reads search only once; the soundfont
    ''' search runs second because it uses the synth's location.
    ''' </summary>
    Private Shared Sub Look()
        SyncLock Gate
            If Looked Then Return
            Looked = True
            _Synth = FindSynth()
            _SoundFont = FindSoundFont(_Synth)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Search order is the NAMTIRA_FLUIDSYNTH variable, each PATH entry, a fixed list of folders,
    ''' then a recursive scan of LocalApplicationData\Namtira; the first existing file wins, else
    ''' "".
    ''' </summary>
    Private Shared Function FindSynth() As String
        Dim Given As String = Environment.GetEnvironmentVariable("NAMTIRA_FLUIDSYNTH")
        ' An unset variable is Nothing, which VB compares equal to "", so it is skipped.
        If Given <> "" AndAlso File.Exists(Given) Then Return Given

        Try
            ' PATH is split on ";" and blank entries are skipped; because the Try wraps the whole
            ' loop, an entry that makes Path.Combine throw ends the PATH scan.
            For Each Part As String In (If(Environment.GetEnvironmentVariable("PATH"), "")).Split(";"c)
                Dim Candidate As String = Path.Combine(Part.Trim(), "fluidsynth.exe")
                If Part.Trim() <> "" AndAlso File.Exists(Candidate) Then Return Candidate
            Next
        Catch Ex As Exception
        End Try

        Dim Local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim Programs As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        For Each Root As String In {
            Path.Combine(Local, "Namtira", "FluidSynth"),
            Path.Combine(Local, "Programs", "FluidSynth"),
            Path.Combine(Programs, "FluidSynth"),
            "C:\FluidSynth",
            "C:\Tools\FluidSynth"
        }
            ' Within each root, the bin subfolder is tried before the root itself.
            For Each Candidate As String In {Path.Combine(Root, "bin", "fluidsynth.exe"), Path.Combine(Root, "fluidsynth.exe")}
                If File.Exists(Candidate) Then Return Candidate
            Next
        Next

        ' Fall back to scanning the Namtira folder for a FluidSynth bin directory.
        Try
            Dim Shelf As String = Path.Combine(Local, "Namtira")
            If Directory.Exists(Shelf) Then
                ' Returns the first match in the enumeration order the file system gives.
                For Each Match As String In Directory.EnumerateFiles(Shelf, "fluidsynth.exe", SearchOption.AllDirectories)
                    Return Match
                Next
            End If
        Catch Ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' After the NAMTIRA_SOUNDFONT variable, folders are tried in list order and the first folder
    ''' holding any .sf2 decides: preferred names in order, then the alphabetically first file
    ''' starting with FluidR3, then with GeneralUser, then the alphabetically first .sf2.
    ''' </summary>
    Private Shared Function FindSoundFont(SynthPath As String) As String
        Dim Given As String = Environment.GetEnvironmentVariable("NAMTIRA_SOUNDFONT")
        If Given <> "" AndAlso File.Exists(Given) Then Return Given

        Dim Local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim Common As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim Programs As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim User As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        ' Uses the OneDrive variable when set, else a OneDrive folder under the user profile.
        Dim OneDrive As String = If(Environment.GetEnvironmentVariable("OneDrive"), Path.Combine(User, "OneDrive"))

        Dim Folders As New List(Of String) From {
            Path.Combine(Local, "Namtira", "SoundFonts"),
            Path.Combine(Local, "Namtira"),
            Path.Combine(OneDrive, "Soundfonts"),
            Path.Combine(User, "Soundfonts"),
            "C:\soundfonts",
            Path.Combine(Common, "soundfonts"),
            Path.Combine(Programs, "FluidSynth", "share", "soundfonts"),
            Path.Combine(Programs, "FluidSynth", "sf2")
        }
        If SynthPath <> "" Then
            Try
                ' Two levels up from the executable, so C:\FluidSynth\bin\fluidsynth.exe gives
                ' C:\FluidSynth; at a drive root GetDirectoryName gives Nothing, which compares
                ' equal to "" and skips these three.
                Dim Root As String = Path.GetDirectoryName(Path.GetDirectoryName(SynthPath))
                If Root <> "" Then
                    Folders.Add(Path.Combine(Root, "share", "soundfonts"))
                    Folders.Add(Path.Combine(Root, "sf2"))
                    Folders.Add(Root)
                End If
                ' The executable's own folder is searched last.
                Folders.Add(Path.GetDirectoryName(SynthPath))
            Catch Ex As Exception
            End Try
        End If

        Dim Preferred As String() = {"FluidR3_GM.sf2", "FluidR3_GM2-2.sf2", "GeneralUser GS.sf2", "GeneralUser-GS.sf2", "default.sf2"}

        For Each Folder As String In Folders
            ' Each folder has its own Try, so an unreadable folder moves on to the next.
            Try
                If Not Directory.Exists(Folder) Then Continue For
                For Each Name As String In Preferred
                    Dim Candidate As String = Path.Combine(Folder, Name)
                    If File.Exists(Candidate) Then Return Candidate
                Next
                ' Example: with only "Arachno.sf2" and "GeneralUser v1.sf2", no preferred name
                ' matches, FluidR3 finds nothing, and "GeneralUser v1.sf2" is returned ahead of
                ' the alphabetically first file.
                Dim Pool As List(Of String) = Directory.EnumerateFiles(Folder, "*.sf2", SearchOption.TopDirectoryOnly).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase).ToList()
                For Each Key As String In {"FluidR3", "GeneralUser"}
                    For Each Found As String In Pool
                        If Path.GetFileName(Found).StartsWith(Key, StringComparison.OrdinalIgnoreCase) Then Return Found
                    Next
                Next
                If Pool.Count > 0 Then Return Pool(0)
            Catch Ex As Exception
            End Try
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Recomputed on every read; nothing here creates the folder except Render.
    ''' </summary>
    Public Shared ReadOnly Property Shelf As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Namtira", "Rendered")
        End Get
    End Property

    ' Leveled = True  -> the loudness-normalised version (name ends in "n.wav")
    ' Leveled = False -> the same name without the "n" mark
    Private Shared Function ShelfPath(FullPath As String, Optional Leveled As Boolean = True) As String
        ' The identity is the lowercased path plus size and UTC write ticks when the file exists,
        ' so editing the MIDI changes the cache name; if the file is missing or unreadable, the
        ' path alone decides.
        Dim Identity As String = FullPath.ToLowerInvariant()
        Try
            Dim Info As New FileInfo(FullPath)
            If Info.Exists Then Identity &= "|" & Info.Length & "|" & Info.LastWriteTimeUtc.Ticks
        Catch Ex As Exception
        End Try
        Dim Key As String
        Using Hash As SHA1 = SHA1.Create()
            ' SHA1 as hex without dashes, cut to 12 lowercase characters, so "Song.mid" maps to
            ' "Song-" plus 12 hex digits plus "n.wav" in Shelf.
            Key = BitConverter.ToString(Hash.ComputeHash(Encoding.UTF8.GetBytes(Identity))).Replace("-", "").Substring(0, 12).ToLowerInvariant()
        End Using
        Dim Title As String = Path.GetFileNameWithoutExtension(FullPath)
        For Each Invalid As Char In Path.GetInvalidFileNameChars()
            ' Each invalid file-name character in the title becomes "_".
            Title = Title.Replace(Invalid, "_"c)
        Next
        Return Path.Combine(Shelf, Title & "-" & Key & If(Leveled, "n", "") & ".wav")
    End Function

    ''' <summary>
    ''' Returns the cached leveled file only if it is larger than 44 bytes, the size of a bare WAV
    ''' header, so a header-only file counts as absent; non-MIDI paths and errors give "".
    ''' </summary>
    Public Shared Function Rendered(FullPath As String) As String
        If Not IsMidi(FullPath) Then Return ""
        Try
            Dim FinalPath As String = ShelfPath(FullPath, True)
            If File.Exists(FinalPath) AndAlso New FileInfo(FinalPath).Length > 44 Then Return FinalPath
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' A cache hit returns at once; otherwise the shelf is created and the result goes to the
    ''' leveled name as WAV, with "" on any failure.
    ''' </summary>
    Public Shared Function Render(FullPath As String) As String
        Dim Existing As String = Rendered(FullPath)
        If Existing <> "" Then Return Existing

        Dim FinalPath As String = ShelfPath(FullPath, True)
        Try
            Directory.CreateDirectory(Shelf)
            ' A file under the unmarked name is deleted first; if creating the folder or deleting
            ' fails, nothing is rendered.
            Dim Pending As String = ShelfPath(FullPath, False)
            If File.Exists(Pending) Then File.Delete(Pending)
        Catch Ex As Exception
            Return ""
        End Try

        Return If(Perform(FullPath, FinalPath, "wav"), FinalPath, "")
    End Function

    ''' <summary>
    ''' Two passes over the source: the first finds the largest absolute sample, the second writes
    ''' 16-bit PCM scaled so that peak lands at PeakDb. A peak of 0.5 with the default gives a gain
    ''' of 0.891 / 0.5, about 1.78, so quiet renders are raised and loud ones lowered.
    ''' </summary>
    Public Shared Function Normalized(Source As String, Target As String, Optional PeakDb As Double = NormalPeakDb) As Boolean
        Try
            Dim Peak As Single = 0
            Using Reader As New WaveFileReader(Source)
                Dim Samples As ISampleProvider = Reader.ToSampleProvider()
                ' One second of interleaved samples per read, such as 44100 × 2 = 88200 floats for
                ' stereo.
                Dim Buffer(Reader.WaveFormat.SampleRate * Reader.WaveFormat.Channels - 1) As Single
                Dim Read As Integer
                Do
                    Read = Samples.Read(Buffer, 0, Buffer.Length)
                    For i As Integer = 0 To Read - 1
                        Dim Level As Single = Math.Abs(Buffer(i))
                        If Level > Peak Then Peak = Level
                    Next
                Loop While Read > 0
            End Using

            Dim Linear As Double = Math.Pow(10.0, PeakDb / 20.0)
            ' Silence, a peak of 0, keeps a gain of 1 instead of dividing by zero.
            Dim Scale As Single = If(Peak <= 0, 1.0F, CSng(Linear / Peak))

            ' The source is opened again because the first reader was read to its end.
            Using Reader As New WaveFileReader(Source)
                Dim Volume As New VolumeSampleProvider(Reader.ToSampleProvider()) With {.Volume = Scale}
                WaveFileWriter.CreateWaveFile16(Target, Volume)
            End Using

            ' Success means the target exists with more than a header; any exception gives False.
            Return File.Exists(Target) AndAlso New FileInfo(Target).Length > 44
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only "flac" and "ogg" or "oga" are handled; any other kind returns False before the external
    ''' tool is started, as does VideoConvert not being Ready.
    ''' </summary>
    Private Shared Function Encoded(Source As String, Target As String, Kind As String) As Boolean
        Try
            If Not VideoConvert.Ready Then Return False
            Dim Info As New ProcessStartInfo(VideoConvert.Tool) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Info.Arguments &= " """ & "-y" & """"
            Info.Arguments &= " """ & "-hide_banner" & """"
            Info.Arguments &= " """ & "-loglevel" & """"
            Info.Arguments &= " """ & "error" & """"
            Info.Arguments &= " """ & "-i" & """"
            ' Every argument is wrapped in double quotes so paths with spaces stay whole.
            Info.Arguments &= " """ & Source & """"
            Select Case Kind
                Case "flac"
                    Info.Arguments &= " """ & "-f" & """"
                    Info.Arguments &= " """ & "flac" & """"
                Case "ogg", "oga"
                    Info.Arguments &= " """ & "-f" & """"
                    Info.Arguments &= " """ & "ogg" & """"
                    Info.Arguments &= " """ & "-c:a" & """"
                    Info.Arguments &= " """ & "libvorbis" & """"
                    Info.Arguments &= " """ & "-q:a" & """"
                    Info.Arguments &= " """ & "6" & """"
                Case Else
                    Return False
            End Select
            Info.Arguments &= " """ & Target & """"

            Using Proc As Process = Process.Start(Info)
                ' Both streams are drained in the background so the child cannot block on a full
                ' pipe; the text is discarded.
                Proc.StandardOutput.ReadToEndAsync()
                Proc.StandardError.ReadToEndAsync()
                ' 300000 ms is five minutes; a process still running then is killed and the call
                ' fails.
                If Not Proc.WaitForExit(300000) Then
                    Try
                        Proc.Kill()
                    Catch Ex As Exception
                    End Try
                    Return False
                End If
            End Using
            ' Success is judged by the output file's size, not the exit code.
            Return File.Exists(Target) AndAlso New FileInfo(Target).Length > 44
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' Render a MIDI through FluidSynth to Target, the kind taken from its extension
    ' (wav when it has none).
    Public Shared Function Convert(FullPath As String, Target As String) As Boolean
        ' The kind is the lowercased extension, so "out.FLAC" gives "flac" and "out" gives "wav";
        ' a blank target returns False.
        If String.IsNullOrWhiteSpace(Target) Then Return False
        Dim Kind As String = Path.GetExtension(Target).TrimStart("."c).ToLowerInvariant()
        If Kind = "" Then Kind = "wav"
        Return Perform(FullPath, Target, Kind)
    End Function

    ' Render a MIDI through FluidSynth to a temp file, normalise it to NormalPeakDb,
    ' then encode to the requested kind as the final step. If normalising or encoding
    ' fails for an encoded kind, FluidSynth writes that kind directly. Temp files are
    ' always removed.
    Private Shared Function Perform(FullPath As String, Target As String, Kind As String) As Boolean
        ' Temp names hang off Target, so "x.ogg" uses "x.ogg.part", "x.ogg.raw.part" and
        ' "x.ogg.level.part"; leftovers are removed before starting.
        If Not Ready OrElse Not File.Exists(FullPath) Then Return False
        Dim Part As String = Target & ".part"
        Dim Raw As String = Target & ".raw.part"
        Dim Leveled As String = Target & ".level.part"
        Try
            Tidy(Part)
            Tidy(Raw)
            Tidy(Leveled)

            ' The first render is always WAV, whatever the final kind.
            If Not Played(FullPath, Raw, "wav") Then Return False

            Dim Done As Boolean
            If Kind = "wav" Then
                Done = Normalized(Raw, Part, NormalPeakDb)
            Else
                ' For any kind other than wav, a failure in either step sends the job back to
                ' FluidSynth with that kind as its output type, so the fallback file is not
                ' normalised.
                Done = Normalized(Raw, Leveled, NormalPeakDb) AndAlso Encoded(Leveled, Part, Kind)
                If Not Done Then
                    Tidy(Part)
                    Done = Played(FullPath, Part, Kind)
                End If
            End If

            ' Target is replaced only by a Part larger than a bare header; an existing Target is
            ' deleted just before the move.
            If Done AndAlso File.Exists(Part) AndAlso New FileInfo(Part).Length > 44 Then
                If File.Exists(Target) Then File.Delete(Target)
                File.Move(Part, Target)
                Return True
            End If
            Return False
        Catch Ex As Exception
            Return False
        Finally
            Tidy(Part)
            Tidy(Raw)
            Tidy(Leveled)
        End Try
    End Function

    ''' <summary>
    ''' Best-effort delete: a missing file or a failed delete is ignored.
    ''' </summary>
    Private Shared Sub Tidy(Part As String)
        Try
            If File.Exists(Part) Then File.Delete(Part)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs FluidSynth with no MIDI driver or shell, quietly, at 44100 Hz, writing Kind to the file
    ''' Into, with the soundfont ahead of the MIDI file; success is judged by Into's size, under the
    ''' same five-minute limit.
    ''' </summary>
    Private Shared Function Played(FullPath As String, Into As String, Kind As String) As Boolean
        Try
            Dim Info As New ProcessStartInfo(Synth) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Info.Arguments &= " """ & "-ni" & """"
            Info.Arguments &= " """ & "-q" & """"
            Info.Arguments &= " """ & "-r" & """"
            Info.Arguments &= " """ & "44100" & """"
            Info.Arguments &= " """ & "-T" & """"
            Info.Arguments &= " """ & Kind & """"
            Info.Arguments &= " """ & "-F" & """"
            Info.Arguments &= " """ & Into & """"
            Info.Arguments &= " """ & SoundFont & """"
            Info.Arguments &= " """ & FullPath & """"

            Using Proc As Process = Process.Start(Info)
                Proc.StandardOutput.ReadToEndAsync()
                Proc.StandardError.ReadToEndAsync()
                If Not Proc.WaitForExit(300000) Then
                    Try
                        Proc.Kill()
                    Catch Ex As Exception
                    End Try
                    Return False
                End If
            End Using

            Return File.Exists(Into) AndAlso New FileInfo(Into).Length > 44
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renders in flight, keyed by path without regard to case; each entry lives only while its
    ''' task runs.
    ''' </summary>
    Private Shared ReadOnly InHand As New Dictionary(Of String, Task(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Cached results and a missing synth are answered without the lock; otherwise callers asking
    ''' for the same path share one task and one render.
    ''' </summary>
    Public Shared Function RenderAsync(FullPath As String) As Task(Of String)
        Dim Existing As String = Rendered(FullPath)
        If Existing <> "" Then Return Task.FromResult(Existing)
        If Not Ready Then Return Task.FromResult("")

        SyncLock InHand
            Dim Pending As Task(Of String) = Nothing
            If InHand.TryGetValue(FullPath, Pending) Then Return Pending
            ' The task's cleanup takes the same lock, so even a render that finishes at once
            ' cannot remove its entry before it is stored.
            Pending = Task.Run(Function()
                                   Try
                                       Return Render(FullPath)
                                   Finally
                                       SyncLock InHand
                                           InHand.Remove(FullPath)
                                       End SyncLock
                                   End Try
                               End Function)
            InHand(FullPath) = Pending
            Return Pending
        End SyncLock
    End Function
End Class
