''' <summary>
''' Makes short media files with the ffmpeg command-line tool, hosts a MediaBox on a shown form, and
''' checks playback through the box's Said status text and its Position and Length in milliseconds.
''' Playback runs asynchronously, so each test polls with Until rather than checking straight away.
''' Boxed warms the engine before a box is made, so Present loads at once, and every test ends with
''' Quiet. The tests cover subtitles, pausing, volume bounds, seeking, cover art, full screen on a
''' Stage form, and missing or unplayable files.
''' </summary>
Public Class MediaTests

    ''' <summary>A 20 s test film with a tone and a subtitle file beside it, made by ffmpeg.</summary>
    Private Shared Function Film(ByVal Folder As String) As String
        Dim Clip As String = Path.Combine(Folder, "clip.mp4")
        ' A 160x120 test pattern at 25 frames per second with a 440 Hz tone, limited to 20
        ' seconds; -shortest ends the file with the shorter of the two streams.
        Made("-f lavfi -i testsrc=size=160x120:rate=25 -f lavfi -i sine=frequency=440 -t 20 -c:v libx264 -preset ultrafast -pix_fmt yuv420p -c:a aac -shortest", Clip)
        ' One cue over the whole clip, named to sit beside clip.mp4 so the box picks it up.
        File.WriteAllText(Path.Combine(Folder, "clip.srt"), "1" & vbLf & "00:00:00,000 --> 00:00:20,000" & vbLf & "Hello" & vbLf)
        Return Clip
    End Function

    Private Shared Sub Made(ByVal Args As String, ByVal Target As String)
        ' -y overwrites any earlier file and -loglevel error keeps ffmpeg quiet; ffmpeg must be on
        ' the path, and the file's existence is the only check that it worked.
        Using P As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -y " & Args & " """ & Target & """") With {.UseShellExecute = False})
            P.WaitForExit()
        End Using
        Assert.True(File.Exists(Target))
    End Sub

    ''' <summary>A box on a shown form, its engine warmed so Present loads at once.</summary>
    Private Shared Function Boxed(ByRef Box As MediaBox) As Form
        ' Blocks until the engine is ready, so the first Present is not slowed by loading it.
        Assert.NotNull(MediaBox.Warm().Result)
        Box = New MediaBox With {.Dock = DockStyle.Fill}
        Return Shown(Box, 640, 480)
    End Function

    Private Shared Function Playing(ByVal Box As MediaBox) As Boolean
        ' Said starts with the player's state, such as "state=Playing" or "state=Paused".
        Return Box.Said.StartsWith("state=Playing")
    End Function

    <Fact>
    Sub PlaysAFilmWithTheSubtitlesBesideIt()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Box.AutoPlay = True
            Dim Clip As String = Film(Scratch())
            Assert.True(Box.Present(Clip))
            Assert.True(Until(Function() Playing(Box) AndAlso Box.Length > 0), Box.Said)
            ' A 20-second clip gives a Length of about 20000 ms.
            Assert.InRange(Box.Length, 19000L, 21000L)
            Assert.Contains("source=" & Clip, Box.Said)
            Dim Was As Long = Box.Position
            ' Position moves on by more than 300 ms, so the clip is really playing.
            Assert.True(Until(Function() Box.Position > Was + 300), Box.Said)
            Assert.True(Until(Function() Box.ShowsWords), "no subtitle track from clip.srt")
            ' The cover picture stays hidden while a film plays.
            Assert.False(Box.Controls.OfType(Of PictureBox).Single().Visible)   ' No sleeve for a film.
            Box.Quiet()
        End Using
    End Sub

    <Fact>
    Sub TogglePausesAndVolumeKeepsItsBounds()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Assert.True(Box.Present(Film(Scratch())))
            ' With AutoPlay off, playing is not reached within 500 ms, so Until gives False.
            Assert.False(Until(Function() Playing(Box), 500))   ' AutoPlay is off.
            Box.Toggle()
            Assert.True(Until(Function() Playing(Box) AndAlso Box.Position > 500), Box.Said)
            Box.Toggle()
            Assert.True(Until(Function() Box.Said.StartsWith("state=Paused")), Box.Said)
            Dim Stood As Long = Box.Position
            ' A condition that never holds simply waits 600 ms; a paused Position does not move in
            ' that time.
            Until(Function() False, 600)
            Assert.Equal(Stood, Box.Position)
            Box.Toggle()
            Assert.True(Until(Function() Playing(Box) AndAlso Box.Position > Stood + 200), Box.Said)
            Box.Volume = 150
            Box.Muted = True
            ' 150 is held to 100, and setting Muted leaves the volume as it is.
            Assert.Equal(100, Box.Volume)
            Assert.True(Box.Muted)
            Box.Volume = -5
            Assert.Equal(0, Box.Volume)
            ' Changing volume or mute does not stop playback.
            Assert.True(Until(Function() Playing(Box), 500), Box.Said)
            Box.Quiet()
        End Using
    End Sub

    <Fact>
    Sub StartAtAndNudgeSeekWithinTheClip()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Assert.True(Box.Present(Film(Scratch())))
            ' Set before playing, so the first Toggle starts at 12 seconds.
            Box.StartAt(12000)
            Box.Toggle()
            Assert.True(Until(Function() Playing(Box) AndAlso Box.Position >= 12000), Box.Said)
            Box.Nudge(-5000)
            ' Going back 5 s from at least 12 s lands between 7 s and 10 s, allowing for playback
            ' in between.
            Assert.True(Until(Function() Box.Position >= 7000 AndAlso Box.Position < 10000), Box.Said)
            Box.Nudge(-60000)   ' Clamped to the start.
            Assert.True(Until(Function() Box.Position < 2000), Box.Said)
            Box.Quiet()
        End Using
    End Sub

    <Fact>
    Sub MusicShowsItsFolderCoverElseNoCover()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Dim Album As String = Scratch()
            Dim Song As String = Path.Combine(Album, "song.wav")
            ' A three-second tone saved as a wav beside the cover.
            Made("-f lavfi -i sine=frequency=440 -t 3", Song)
            Using Art As New Bitmap(30, 20)
                Art.Save(Path.Combine(Album, "cover.png"), Imaging.ImageFormat.Png)
            End Using
            Box.AutoPlay = True
            Assert.True(Box.Present(Song))
            Assert.True(Until(Function() Playing(Box) AndAlso Box.Length > 0), Box.Said)
            Assert.InRange(Box.Length, 2900L, 3100L)
            Dim Sleeve As PictureBox = Box.Controls.OfType(Of PictureBox).Single()
            Assert.True(Sleeve.Visible)
            ' The sleeve shows the 30x20 cover.png from the song's own folder.
            Assert.Equal(New Size(30, 20), Sleeve.Image.Size)
            File.Delete(Path.Combine(Album, "cover.png"))
            Box.NoCover = New Bitmap(8, 8)
            Assert.True(Box.Present(Song))
            ' With no cover file, the sleeve shows the very NoCover image and stays visible.
            Assert.Same(Box.NoCover, Sleeve.Image)
            Assert.True(Sleeve.Visible)
            Box.Quiet()
            ' Quiet hides the sleeve.
            Assert.False(Sleeve.Visible)
        End Using
    End Sub

    <Fact>
    Sub FullScreenHostsThePlayerOnAStageAndComesBack()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Box.AutoPlay = True
            Assert.True(Box.Present(Film(Scratch())))
            Assert.True(Until(Function() Playing(Box)), Box.Said)
            ' Remembers how many controls the box holds, so the same number can be checked after
            ' returning from full screen.
            Dim Parts As Integer = Box.Controls.Count
            Box.FullScreen()
            ' Lets the Stage form show before it is looked for.
            Application.DoEvents()
            Assert.True(Box.IsFullScreen)
            Dim Staged As Stage = Application.OpenForms.OfType(Of Stage).Single()
            Assert.Equal(Screen.PrimaryScreen.Bounds, Staged.Bounds)
            ' In full screen the box's controls move onto the Stage, including the video view, and
            ' the box is left empty.
            Assert.Equal(0, Box.Controls.Count)
            Assert.True(Staged.Controls.OfType(Of LibVLCSharp.WinForms.VideoView).Any())
            Dim Was As Long = Box.Position
            Assert.True(Until(Function() Box.Position > Was + 300), Box.Said)
            Box.FullScreen()
            ' The second call leaves full screen, gives the box its controls back and closes the
            ' Stage.
            Assert.True(Until(Function() Not Box.IsFullScreen))
            Assert.Equal(Parts, Box.Controls.Count)
            Assert.Empty(Application.OpenForms.OfType(Of Stage))
            Box.Quiet()
        End Using
    End Sub

    <Fact>
    Sub AMissingOrUnplayableFileLeavesNothingPlaying()
        Dim Box As MediaBox = Nothing
        Using F As Form = Boxed(Box)
            Dim Folder As String = Scratch()
            ' A file that does not exist is refused, and the box is not Ready.
            Assert.False(Box.Present(Path.Combine(Folder, "gone.mp4")))
            Assert.False(Box.Ready)
            Dim Junk As String = Path.Combine(Folder, "junk.mp4")
            ' 50000 bytes in a fixed repeating pattern, which is no playable media.
            File.WriteAllBytes(Junk, Enumerable.Range(0, 50000).Select(Function(I) CByte((I * 7919) Mod 251)).ToArray())
            Box.AutoPlay = True
            ' An existing file is accepted, but playback ends at once with Length and Position
            ' both at 0.
            Assert.True(Box.Present(Junk))
            Assert.True(Until(Function() Box.HasEnded), Box.Said)
            Assert.Equal(0L, Box.Length)
            Assert.Equal(0L, Box.Position)
            Box.Quiet()
        End Using
    End Sub

End Class
