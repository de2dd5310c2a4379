''' <summary>
''' Drives a PlaylistBox on a shown form with short real audio files made by Sounded, whose second
''' argument is the length in seconds. Playback runs asynchronously, so state is polled with Until
''' and a timeout in milliseconds rather than read at once. Playing is the current row, or -1 when
''' no row is current, and Elapsed is the position in milliseconds within it. Files are moved and
''' deleted through FileChanges, and the box's Tracks follow them.
''' </summary>
Public Class PlaylistTests

    ''' <summary>Copies of a tone under new names in a new folder.</summary>
    Private Shared Function Copies(Source As String, ParamArray Names() As String) As String()
        ' One scratch folder per call, so every copy shares it and its path serves as an album.
        Dim Folder = Scratch()
        Return Names.Select(Function(N)
                                Dim Target = Path.Combine(Folder, N)
                                File.Copy(Source, Target)
                                Return Target
                            End Function).ToArray()
    End Function

    <Fact>
    Public Sub QueuesEachWayAndPlaysEachKind()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Dim Wav = Sounded("q.wav", 2), Ogg = Sounded("q.ogg", 2), Mp3 = Sounded("q.mp3", 2)
            Box.PlayNow({Wav})
            Assert.Equal(0, Box.Playing)
            Assert.True(Box.IsPlaying)
            Box.PlayLast({Ogg})
            Box.PlayNext({Mp3})
            ' PlayNext puts the mp3 right after the playing row, ahead of the ogg that PlayLast
            ' appended.
            Assert.Equal({Wav, Mp3, Ogg}, Box.Tracks)
            Box.Insert({Ogg}, 0)
            ' Inserting above the playing row shifts Playing from 0 to 1.
            Assert.Equal(1, Box.Playing)
            ' A folder is scanned in the background and lands at its row.
            Dim Album = Path.GetDirectoryName(Copies(Wav, "01 Opening.wav", "02 Closing.mp3")(0))
            ' Gather lands at row 2 in the background; the queue grows from 4 to 6 once both
            ' copies are read.
            Box.Gather({Album}, 2)
            Assert.True(Until(Function() Box.Tracks.Count = 6, 6000))
            Assert.Equal(Path.Combine(Album, "01 Opening.wav"), Box.Tracks(2))
            ' The title of "01 Opening.wav" is "Opening", without the number and the extension.
            Assert.Equal("Opening", Box.Titles(2))
            ' The queue is now ogg, wav, Opening, Closing, mp3, ogg, so rows 0, 4 and 1 try one
            ' file of each kind.
            For Each Row In {0, 4, 1}
                Box.GoTo_(Row)
                Assert.Equal(Row, Box.Playing)
                Assert.True(Box.IsPlaying)
                Assert.True(Until(Function() Box.Elapsed > 300, 3000), Box.Tracks(Row) & " does not play")
            Next
            ' A row that cannot be decoded is passed over.
            Dim Bad = Path.Combine(Album, "broken.mp3")
            File.WriteAllText(Bad, "not audio")
            Box.PlayNow({Bad, Mp3})
            Assert.Equal(1, Box.Playing)
            Assert.True(Box.IsPlaying)
        End Using
    End Sub

    <Fact>
    Public Sub TransportPlaysPausesSkipsAndNudges()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Dim Rows = Copies(Sounded("t.wav", 3), "one.wav", "two.wav")
            Box.PlayLast(Rows)
            Assert.False(Box.IsPlaying)
            Box.Play()
            Assert.Equal(0, Box.Playing)
            Assert.True(Box.IsPlaying)
            Box.Pause()
            ' The pause fades out first, then the deck stops.
            Assert.True(Until(Function() Not Box.IsPlaying, 2000))
            Dim Held = Box.Elapsed
            Threading.Thread.Sleep(300)
            ' While paused, Elapsed must stay within 50 ms over a 300 ms wait.
            Assert.InRange(Box.Elapsed, Held - 50, Held + 50)
            Box.Toggle()
            Assert.True(Box.IsPlaying)
            Box.Nudge(1500)
            Assert.True(Until(Function() Box.Elapsed >= 1500, 1000))
            ' Back past the first 3 s of the first row goes to its start.
            Box.Back()
            Assert.True(Until(Function() Box.Elapsed < 600, 1000))
            Box.Ahead()
            Assert.Equal(1, Box.Playing)
            ' Right after Ahead, Back goes to the previous row rather than restarting row 1.
            Box.Back()
            Assert.Equal(0, Box.Playing)
            Box.Toggle()
            Assert.True(Until(Function() Not Box.IsPlaying, 2000))
            Box.Ahead()
            Box.Ahead()
            Assert.Equal(-1, Box.Playing)
        End Using
    End Sub

    <Fact>
    Public Sub TheNextTrackFollowsAfterAGapOrWithinACrossFade()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            ' A negative Join leaves a silent gap between tracks, which the loop below must catch.
            Box.Join = -0.5
            Box.PlayNow(Copies(Sounded("g.wav", 1), "a.wav", "b.wav"))
            Dim Rested = False
            Assert.True(Until(Function()
                                  If Box.Playing = 0 AndAlso Not Box.IsPlaying Then Rested = True
                                  Return Box.Playing = 1 AndAlso Box.IsPlaying
                              End Function, 5000))
            Assert.True(Rested, "no gap between the tracks")

            ' A 1 s cross-fade starts the second 2.5 s track a second before the first ends.
            Box.Join = 1
            Box.Fades = PlaylistBox.Crossings.Always
            Dim Clock = Stopwatch.StartNew()
            Box.PlayNow(Copies(Sounded("x.wav", 2.5), "c.wav", "d.wav"))
            Assert.True(Box.NextCued)
            Assert.True(Until(Function() Box.Playing = 1, 4000))
            ' With 2.5 s tracks and a 1 s join the second should start about 1.5 s in; the window
            ' of 1000 to 2300 ms leaves room for timing.
            Assert.InRange(Clock.ElapsedMilliseconds, 1000L, 2300L)
            Assert.True(Box.IsPlaying)
            Assert.True(Until(Function() Box.Playing = -1, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub AutoFadesAllButPartsOfOneWork()
        Dim Box As New PlaylistBox() With {.Join = 1, .Fades = PlaylistBox.Crossings.Auto}
        Using Shown(Box, 500, 600)
            Box.PlayLast(Copies(Sounded("w.wav", 1), "Suite I.wav", "Suite II.wav", "Other.wav"))
            Box.CueAt(0, 0)
            Assert.Equal(0.0, Box.OverlapTo(1))
            Assert.Equal(1.0, Box.OverlapTo(2))
            Box.Genres = Function(P) "Classical"
            Assert.Equal(0.0, Box.OverlapTo(2))
            Box.Fades = PlaylistBox.Crossings.Never
            Box.Genres = Nothing
            Assert.Equal(0.0, Box.OverlapTo(2))
        End Using
    End Sub

    <Fact>
    Public Sub TheLastTrackStopsOrRepeats()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Dim Rows = Copies(Sounded("r.wav", 1), "r1.wav", "r2.wav")
            Box.PlayNow({Rows(0)})
            Assert.True(Until(Function() Box.Playing = -1, 4000))
            Assert.False(Box.IsPlaying)

            Box.Repeat = PlaylistBox.Repeats.One
            Box.PlayNow({Rows(0)})
            Assert.True(Until(Function() Box.Elapsed > 600, 3000))
            ' The first wait makes sure playback got past 600 ms, so a later Elapsed under 400
            ' shows a restart.
            Assert.True(Until(Function() Box.IsPlaying AndAlso Box.Elapsed < 400, 3000), "one track does not start again")
            Assert.Equal(0, Box.Playing)

            Box.Repeat = PlaylistBox.Repeats.All
            Box.PlayNow(Rows)
            Assert.True(Until(Function() Box.Playing = 1, 4000))
            Assert.True(Until(Function() Box.Playing = 0, 4000), "the queue does not wrap")
            Assert.True(Box.IsPlaying)
        End Using
    End Sub

    <Fact>
    Public Sub ShufflesUndoesRemovesAndRearranges()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Dim Rows = Copies(Sounded("s.wav", 2), "s1.wav", "s2.wav", "s3.wav", "s4.wav", "s5.wav", "s6.wav")
            Box.PlayLast(Rows)
            Box.PlayAt(2)
            Box.Shuffle()
            Assert.True(Box.CanUndo)
            Assert.Equal(Rows.OrderBy(Function(P) P), Box.Tracks.OrderBy(Function(P) P))
            ' Shuffle keeps the same tracks and keeps the playing one playing under its new row.
            Assert.Equal(Rows(2), Box.Tracks(Box.Playing))
            Box.Undo()
            Assert.False(Box.CanUndo)
            Assert.Equal(Rows, Box.Tracks)
            Assert.Equal(2, Box.Playing)

            Box.Remove(0)
            Assert.Equal(Rows.Skip(1), Box.Tracks)
            ' Removing a row above the playing one moves Playing down from 2 to 1.
            Assert.Equal(1, Box.Playing)
            ' s4 moves to the top, then the playing s3 below s5.
            Box.Rearrange({2}, 0)
            ' After the removal the queue is s2 to s6; moving row 2 (s4) to the top puts the
            ' playing s3 at row 2.
            Assert.Equal({Rows(3), Rows(1), Rows(2), Rows(4), Rows(5)}, Box.Tracks)
            Assert.Equal(2, Box.Playing)
            ' Target 4 is counted before the row leaves its place, so s3 from row 2 ends at row 3,
            ' below s5.
            Box.Rearrange({2}, 4)
            Assert.Equal({Rows(3), Rows(1), Rows(4), Rows(2), Rows(5)}, Box.Tracks)
            Assert.Equal(3, Box.Playing)
            Assert.True(Box.IsPlaying)
            Box.Remove(3)
            Assert.Equal(-1, Box.Playing)
            Assert.False(Box.IsPlaying)
        End Using
    End Sub

    <Fact>
    Public Sub FollowsFilesMovedOrDeletedThroughFileChanges()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Dim Rows = Copies(Sounded("f.wav", 4), "f1.wav", "f2.wav")
            Dim Folder = Path.GetDirectoryName(Rows(0))
            Box.PlayNow(Rows)
            ' Waiting past 1300 ms first lets the range below show that playback resumed near the
            ' same spot after the move.
            Assert.True(Until(Function() Box.Elapsed > 1300, 3000))
            ' The playing file is let go, moved, and picked up again where it was.
            Dim Renamed = Path.Combine(Folder, "moved.wav")
            Assert.True(FileChanges.Move(Rows(0), Renamed))
            Assert.Equal({Renamed, Rows(1)}, Box.Tracks)
            Assert.True(Box.IsPlaying)
            Assert.InRange(Box.Elapsed, 1100L, 3500L)
            ' A move that fails leaves it playing.
            Assert.False(FileChanges.Move(Renamed, Path.Combine(Folder, "missing", "x.wav")))
            Assert.True(Box.IsPlaying)
            ' A folder moved carries its tracks along; a deleted file leaves the queue.
            Dim Elsewhere = Folder & "-moved"
            Assert.True(FileChanges.Move(Folder, Elsewhere))
            Assert.Equal({Path.Combine(Elsewhere, "moved.wav"), Path.Combine(Elsewhere, "f2.wav")}, Box.Tracks)
            Assert.True(Box.IsPlaying)
            Assert.True(FileChanges.Delete(Path.Combine(Elsewhere, "f2.wav")))
            Assert.Equal({Path.Combine(Elsewhere, "moved.wav")}, Box.Tracks)
            Assert.True(Box.IsPlaying)
        End Using
    End Sub

    <Fact>
    Public Sub GoesFullScreenFromTheBarsButton()
        Dim Box As New PlaylistBox()
        Using Shown(Box, 500, 600)
            Box.FullScreen()
            Assert.True(Box.IsFullScreen)
            Application.OpenForms.OfType(Of Stage)().Single().Close()
            Application.DoEvents()
            Assert.False(Box.IsFullScreen)
            ' Find with True searches nested controls, so the "Wide" button is found inside the
            ' box's bar.
            Dim Wide = DirectCast(Box.Controls.Find("Wide", True).Single(), Button)
            Wide.PerformClick()
            Assert.True(Box.IsFullScreen)
            Application.OpenForms.OfType(Of Stage)().Single().Close()
        End Using
    End Sub

End Class
