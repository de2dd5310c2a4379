Imports System.Reflection

''' <summary>VideoConvert and VideoConvertDialog with Debian's ffmpeg, found through the links
''' ffmpeg.exe and ffprobe.exe in LocalApplicationData/Zenratro/ffmpeg (.ci/run makes them).</summary>
Public Class FilmTests

    ''' <summary>
    ''' Two one-second cues in SRT form. Film writes them beside the video, and the extraction test
    ''' looks for the second cue's text.
    ''' </summary>
    Private Const Lines As String = "1" & vbLf & "00:00:00,000 --> 00:00:01,000" & vbLf & "Hello there" & vbLf & vbLf &
                                    "2" & vbLf & "00:00:01,000 --> 00:00:02,000" & vbLf & "Good bye" & vbLf

    ''' <summary>A film made by ffmpeg: test pattern, a sine tone, and an English .srt beside it
    ''' that is also muxed in as a subtitle stream.</summary>
    Private Shared Function Film(ByVal Dir As String, Optional ByVal Seconds As Integer = 2, Optional ByVal Size As String = "160x120") As String
        Dim Srt As String = Path.Combine(Dir, "film.srt"), Mkv As String = Path.Combine(Dir, "film.mkv")
        File.WriteAllText(Srt, Lines)
        ' Test pattern and sine tone both last Seconds. The three -map options keep video, audio
        ' and subtitle in that order, so the subtitle is stream index 2 and is tagged eng.
        Using P As Process = Process.Start(New ProcessStartInfo("ffmpeg", $"-v error -y -f lavfi -i testsrc=duration={Seconds}:size={Size}:rate=25 -f lavfi -i sine=duration={Seconds} -i ""{Srt}"" -map 0 -map 1 -map 2 -c:v libx264 -preset ultrafast -c:a aac -c:s srt -metadata:s:s:0 language=eng ""{Mkv}""") With {.UseShellExecute = False})
            P.WaitForExit()
        End Using
        ' The assertion makes a failed ffmpeg run show here rather than in a later, less clear
        ' check.
        Assert.True(File.Exists(Mkv))
        Return Mkv
    End Function

    <Fact>
    Sub DescribeListsTheStreamsAndLength()
        Dim Said = VideoConvert.Describe(Film(Scratch()))
        ' Each stream prints as its codec followed by its main detail: "H264, 160x120" for the
        ' video, and "AAC, mono" for the sine tone's audio.
        Assert.Equal("H264, 160x120", Said.Video.Single().ToString())
        Assert.Equal("AAC, mono", Said.Audio.Single().ToString())
        Dim S = Said.Subtitles.Single()
        Assert.Equal("subrip", S.Codec) : Assert.Equal("eng", S.Language) : Assert.Equal(2, S.Index)
        ' The range allows for container rounding around the two seconds asked for.
        Assert.InRange(Said.Seconds, 1.9, 2.2)
    End Sub

    <Fact>
    Sub ArgumentsMapKeptThenAddedSubtitlesInOrder()
        ' A hand-built description with video at index 0, subtitles at 3 and 4, and no audio
        ' stream.
        Dim Told As New VideoConvert.Description
        Told.Streams.Add(New VideoConvert.Stream_ With {.Index = 0, .Kind = VideoConvert.StreamKind.Video})
        Told.Streams.Add(New VideoConvert.Stream_ With {.Index = 3, .Kind = VideoConvert.StreamKind.Subtitle})
        Told.Streams.Add(New VideoConvert.Stream_ With {.Index = 4, .Kind = VideoConvert.StreamKind.Subtitle})
        Dim O As New VideoConvert.Options With {.Video = VideoConvert.Treatment.Encode, .Audio = VideoConvert.Treatment.Encode, .AudioCodec = "libopus"}
        ' Only subtitle 4 is kept, renamed French, and a.srt is added with the name German.
        O.KeptSubtitles.Add(4) : O.Renamed(4) = "French" : O.AddedSubtitles.Add("a.srt") : O.AddedNames.Add("German")
        Dim A = VideoConvert.Arguments("in.mkv", O, Told, VideoConvert.ContainerOf("x.MP4"), "out.mp4")
        ' Added files become inputs after the source, so a.srt is input 1 and is mapped as 1:s.
        ' Kept subtitles come before added ones, so French is s:0 and German s:1, and each name is
        ' turned into a three-letter language code. MP4 gets mov_text subtitles and faststart.
        Assert.Equal("-y -hide_banner -nostdin -i ""in.mkv"" -i ""a.srt"" -map 0:v -map 0:a? -map 0:4 -map 1:s " &
                     "-c:v libx264 -crf 23 -preset medium -pix_fmt yuv420p -c:a libopus -b:a 192k -c:s mov_text " &
                     "-metadata:s:s:0 title=""French"" -metadata:s:s:0 language=fre -metadata:s:s:1 title=""German"" -metadata:s:s:1 language=ger " &
                     "-movflags +faststart -progress pipe:1 -loglevel error ""out.mp4""", A)
        ' AVI takes no subtitles; a dropped list maps none of the film's own.
        O.DropSubtitles = True
        ' The AVI run drops subtitles with -sn and has no faststart; those assertions follow on
        ' the next line.
        Dim Avi = VideoConvert.Arguments("in.mkv", O, Told, VideoConvert.ContainerOf("x.avi"), "out.avi")
        Assert.DoesNotContain("-map 0:4", Avi) : Assert.Contains(" -sn ", Avi) : Assert.DoesNotContain("faststart", Avi)
        ' Dropped pictures and sound are not mapped at all.
        O.Video = VideoConvert.Treatment.Drop : O.Audio = VideoConvert.Treatment.Drop
        ' With both Treatments set to Drop, no video or audio map is written.
        Dim Bare = VideoConvert.Arguments("in.mkv", O, Told, VideoConvert.ContainerOf("x.mkv"), "out.mkv")
        Assert.DoesNotContain("-map 0:v", Bare) : Assert.DoesNotContain("-map 0:a", Bare)
    End Sub

    <Fact>
    Sub ConvertReportsProgressAndWritesTheTarget()
        Dim Dir = Scratch(), Source = Film(Dir)
        Dim O As New VideoConvert.Options With {.Target = Path.Combine(Dir, "out.mp4"), .Audio = VideoConvert.Treatment.Encode}
        ' The film's own subtitle (index 2) is kept, and the same SRT is added again under the
        ' name Spanish.
        O.KeptSubtitles.Add(2) : O.AddedSubtitles.Add(Path.Combine(Dir, "film.srt")) : O.AddedNames.Add("Spanish")
        Dim Seen As New List(Of Integer)
        ' The callback receives percentages, and the highest one reported must reach 100.
        Assert.True(VideoConvert.Convert(Source, O, Sub(P) Seen.Add(P)))
        Assert.Equal(100, Seen.Max())
        ' No temporary file named after the target with .part.mp4 remains once the conversion
        ' succeeds.
        Assert.False(File.Exists(O.Target & ".part.mp4"))
        Dim Subs = VideoConvert.Describe(O.Target).Subtitles.ToList()
        ' MP4 stores both subtitles as mov_text. The added one comes second and is tagged spa, the
        ' code for Spanish.
        Assert.Equal({"mov_text", "mov_text"}, Subs.Select(Function(S) S.Codec))
        Assert.Equal("spa", Subs(1).Language)
    End Sub

    <Fact>
    Sub ExtractSubtitleWritesTheTextBesideTheFilm()
        Dim Dir = Scratch(), Source = Film(Dir)
        Dim S = VideoConvert.Describe(Source).Subtitles.Single()
        Assert.True(VideoConvert.IsText(S))
        ' The subtitle file sits beside the film, named film.<language>.srt, so film.mkv with an
        ' eng track gives film.eng.srt.
        Dim Into = VideoConvert.SubtitleFileFor(Source, S)
        Assert.Equal(Path.Combine(Dir, "film.eng.srt"), Into)
        Assert.True(VideoConvert.ExtractSubtitle(Source, S, Into))
        Assert.Contains("Good bye", File.ReadAllText(Into))
        ' A second English track takes its number too, so its file doesn't overwrite the first's.
        Dim Second As New VideoConvert.Stream_ With {.Kind = VideoConvert.StreamKind.Subtitle, .Language = "eng", .Ordinal = 1}
        ' Ordinal 1 gives the suffix .2, while the first track, checked above, gets no number.
        Assert.Equal(Path.Combine(Dir, "film.eng.2.srt"), VideoConvert.SubtitleFileFor(Source, Second))
    End Sub

    <Fact>
    Sub AFilmFfprobeRefusesIsNotDescribedNorConverted()
        Dim Dir = Scratch(), Bad = Path.Combine(Dir, "bad.mkv")
        File.WriteAllText(Bad, "not a film")
        ' ffprobe answers an empty JSON object: no streams, no length.
        Dim Said = VideoConvert.Describe(Bad)
        Assert.Empty(Said.Streams) : Assert.Equal(0, Said.Seconds)
        Dim O As New VideoConvert.Options With {.Target = Path.Combine(Dir, "out.mkv")}
        ' Converting fails, leaves a non-empty LastComplaint, and writes no out* file.
        Assert.False(VideoConvert.Convert(Bad, O))
        Assert.NotEqual("", VideoConvert.LastComplaint)
        Assert.Empty(Directory.GetFiles(Dir, "out*"))
    End Sub

    <Fact>
    Sub WithoutFfmpegNothingRuns()
        Dim Remember = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Try
            ' LocalApplicationData moves to an empty folder and the remembered search is forgotten.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Scratch())
            ' Forget clears the cached tool lookup, so Ready searches again in the moved folder.
            Forget()
            Assert.False(VideoConvert.Ready)
            Assert.Equal("ffmpeg", VideoConvert.Missing)
            Dim Source = Path.Combine(Scratch(), "film.mkv")
            File.WriteAllText(Source, "")
            ' Without the tools, Describe gives Nothing; a film ffprobe refuses gives an empty
            ' description instead.
            Assert.Null(VideoConvert.Describe(Source))
            Assert.False(VideoConvert.Convert(Source, New VideoConvert.Options With {.Target = Source & ".mp4"}))
            Assert.False(VideoConvert.ExtractSubtitle(Source, New VideoConvert.Stream_ With {.Kind = VideoConvert.StreamKind.Subtitle}, Source & ".srt"))
        Finally
            ' Restoring the variable and forgetting again lets the final Ready find the real
            ' links.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Remember)
            Forget()
        End Try
        Assert.True(VideoConvert.Ready)
    End Sub

    Private Shared Sub Forget()
        ' Reflection sets VideoConvert's private static fields Found and Probe_ to Nothing. If a
        ' name no longer matches a field, GetField returns Nothing and SetValue throws.
        For Each Name In {"Found", "Probe_"}
            GetType(VideoConvert).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
    End Sub

    <Fact>
    Sub DialogConvertsStopsAndConvertsAgain()
        ' A 40-second 640x480 film makes the H.265 encode run long enough to be stopped.
        Dim Dir = Scratch(), Source = Film(Dir, 40, "640x480")
        ' Began, Target and the other fields are shared with the Answer handler, which drives the
        ' dialog.
        Began = DateTime.Now : Target = Path.Combine(Dir, "film.mp4")
        Dim T As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler T.Tick, AddressOf Answer
        T.Start()
        ' As in a program's Application.Run, the dialog's awaits come back on its own thread.
        ' Mono's WindowsFormsSynchronizationContext, which each new control installs, posts to
        ' the first thread that made one, and tests run on several threads: so one that posts here.
        Dim Was = Threading.SynchronizationContext.Current
        ' AutoInstall False keeps new controls from replacing the context that is set next.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Threading.SynchronizationContext.SetSynchronizationContext(New OnThisThread())
        ' Ask blocks until the dialog closes; all the while the Answer timer ticks inside its loop
        ' and drives it.
        Dim Written = VideoConvertDialog.Ask(Nothing, Source)
        Threading.SynchronizationContext.SetSynchronizationContext(Was)
        WindowsFormsSynchronizationContext.AutoInstall = True
        T.Stop()
        ' Said stays empty only if no modal message ever appeared over the dialog.
        Assert.Equal("", Said)
        Assert.True(Stopped)
        Assert.Equal(3, Step_)
        Assert.True(Written)
        ' The final run copied the pictures, so the file keeps the source's H.264 video rather
        ' than H.265.
        Assert.Equal("h264", VideoConvert.Describe(Target).Video.Single().Codec)
    End Sub

    ''' <summary>
    ''' Step_ tracks which stage the dialog has reached, Began bounds the whole run, and Said
    ''' collects any messages answered.
    ''' </summary>
    Private Stopped As Boolean, Step_ As Integer, Began As DateTime, Target As String, Said As String = ""

    ''' <summary>Answers the dialog: choices, Convert, Stop, then Convert again.</summary>
    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim D = Application.OpenForms.OfType(Of VideoConvertDialog)().FirstOrDefault()
        If D Is Nothing Then Return
        ' A message over the dialog is noted and answered, and the test ends in time, not hangs.
        For Each F In Application.OpenForms.Cast(Of Form)().Where(Function(X) X IsNot D AndAlso X.Modal).ToList()
            Said &= F.Text & ": " & String.Join(" ", Every(F).Select(Function(C) C.Text)) & vbLf
            Every(F).OfType(Of Button)().First().PerformClick()
        Next
        ' After 150 seconds the dialog is closed, so Ask returns and the assertions fail instead
        ' of hanging the run.
        If (DateTime.Now - Began).TotalSeconds > 150 Then D.Close() : Return
        Dim All = Every(D)
        Dim Go = All.OfType(Of Button)().First(Function(B) B.Text = "Convert")
        ' The buttons are looked up again on every tick because the dialog's Cancel button reads
        ' Stop while a conversion runs.
        Dim Leave = All.OfType(Of Button)().First(Function(B) B.Text = "Cancel" OrElse B.Text = "Stop")
        Dim Encode = All.OfType(Of RadioButton)().First(Function(R) R.Text = "Re-encode as")
        Select Case Step_
            Case 0 ' Choices: MP4, pictures re-encoded as H.265 (slow enough to stop).
                ' The container combo is the one whose item count matches Containers, and it is
                ' set to the kind that Target's extension names.
                All.OfType(Of ComboBox)().First(Function(C) C.Items.Count = VideoConvert.Containers.Count).SelectedItem = VideoConvert.ContainerOf(Target)
                ' The choices are made only after the dialog has filled in the target path and
                ' listed three streams.
                If Not All.OfType(Of TextBox)().Any(Function(X) X.Text = Target) OrElse All.OfType(Of ListBox)().First().Items.Count <> 3 Then Return
                Encode.Checked = True
                All.OfType(Of ComboBox)().First(Function(C) C.Items.Contains("H.265")).SelectedItem = "H.265"
                Go.PerformClick() : Step_ = 1
            Case 1 ' Running: the bar moves, then Stop.
                ' Stop is pressed only once the bar shows progress above 0, which shows that the
                ' run had started.
                If Leave.Text = "Stop" AndAlso All.OfType(Of ProgressBar)().Single().Value > 0 Then Leave.PerformClick() : Step_ = 2
            Case 2 ' Stopped: the dialog stays open, nothing written; the pictures copied this time.
                ' The button reading Cancel again is the sign that the stopped run has ended.
                If Leave.Text <> "Cancel" Then Return
                Stopped = Not File.Exists(Target) AndAlso D.Visible
                All.OfType(Of RadioButton)().First(Function(R) R.Text = "Copy").Checked = True
                Go.PerformClick() : Step_ = 3
        End Select
    End Sub
End Class
