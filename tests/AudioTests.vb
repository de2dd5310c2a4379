Imports FenreVel.SuperAudio

''' <summary>Sound files made by Debian's sox (and its mp3 format) for the audio tests.</summary>
Friend Module Sox

    ''' <summary>A one-second tone at FullPath; Options go before the name (rate, bits, channels, -C kbps).</summary>
    Function Tone(ByVal FullPath As String, ByVal Options As String) As String
        ' Creating the folder first lets callers name nested paths, such as an album folder or a
        ' subfolder B, that nothing else has made yet.
        Directory.CreateDirectory(Path.GetDirectoryName(FullPath))
        ' With -n sox reads no input file and synth makes the sound: one second of a 440 Hz sine
        ' at half volume. Options sits before the output name, so it sets that file's rate, bits,
        ' channels or mp3 bitrate.
        Dim Info As New ProcessStartInfo("sox", $"-n {Options} ""{FullPath}"" synth 1 sine 440 vol 0.5") With {.UseShellExecute = False, .RedirectStandardError = True}
        Using P = Process.Start(Info)
            ' Standard error is read to its end before the wait, so sox cannot stall on a full
            ' pipe while the test waits for it to exit.
            Dim Said = P.StandardError.ReadToEnd()
            P.WaitForExit()
            ' A failed run stops the test here with sox's own message, not later on a missing or
            ' empty file.
            Assert.True(P.ExitCode = 0, "sox: " & Said)
        End Using
        Return FullPath
    End Function

    ''' <summary>A solid picture saved as JPEG.</summary>
    Function Picture(ByVal FullPath As String, ByVal Paint As Color, Optional ByVal Width As Integer = 300, Optional ByVal Height As Integer = 300) As String
        Using B As New Bitmap(Width, Height)
            Using G = Graphics.FromImage(B)
                G.Clear(Paint)
            End Using
            ' The format is always JPEG, whatever the extension, so a name ending in .png still
            ' holds JPEG data.
            B.Save(FullPath, Imaging.ImageFormat.Jpeg)
        End Using
        Return FullPath
    End Function

    ''' <summary>
    ''' 44.1 kHz, 16-bit stereo, which the tests expect to grade HQ.
    ''' </summary>
    Function Wav(ByVal FullPath As String) As String
        Return Tone(FullPath, "-r 44100 -b 16 -c 2")
    End Function
    ''' <summary>
    ''' 96 kHz, 24-bit stereo, which the tests expect to grade XQ.
    ''' </summary>
    Function Flac(ByVal FullPath As String) As String
        Return Tone(FullPath, "-r 96000 -b 24 -c 2")
    End Function
    ''' <summary>
    ''' -C sets the mp3 bitrate in kbps: 96 is expected to grade LQ and 192 SQ.
    ''' </summary>
    Function Mp3(ByVal FullPath As String, ByVal Kbps As Integer) As String
        Return Tone(FullPath, $"-r 44100 -c 2 -C {Kbps}")
    End Function

End Module

Public Class AudioTests

    <Fact>
    Sub AudioGradesWavFlacAndMp3()
        Dim Dir = Scratch()
        Dim W As New Audio(Wav(Path.Combine(Dir, "a.wav")))
        Dim F As New Audio(Flac(Path.Combine(Dir, "b.flac")))
        Dim Low As New Audio(Mp3(Path.Combine(Dir, "c.mp3"), 96))
        Dim Mid As New Audio(Mp3(Path.Combine(Dir, "d.mp3"), 192))
        Assert.True(W.IsReadable AndAlso W.IsLossless)
        Assert.Equal(AudioQuality.HQ, W.Quality)
        Assert.Equal(96000, F.Frequency)
        Assert.Equal(24, F.BitsPerSample)
        Assert.Equal(AudioQuality.XQ, F.Quality)
        Assert.False(Low.IsLossless)
        Assert.Equal(96, Low.BitRate)
        Assert.Equal(AudioQuality.LQ, Low.Quality)
        ' The same grade is reached from a FileInfo, without building an Audio first.
        Assert.Equal(AudioQuality.SQ, New IO.FileInfo(Path.Combine(Dir, "d.mp3")).Quality)
        Assert.Equal(2S, Mid.Channels)
    End Sub

    <Fact>
    Sub AudioOfAFileTagLibCannotReadOrOfNoFileIsNotReadable()
        Dim Dir = Scratch()
        Dim Broken = Path.Combine(Dir, "broken.mp3")
        ' The file exists but holds text, so it cannot be read as sound.
        File.WriteAllText(Broken, "not a sound at all")
        Dim B As New Audio(Broken)
        Assert.True(B.Exists)
        Assert.False(B.IsReadable)
        Dim Gone As New Audio(Path.Combine(Dir, "gone.flac"))
        Assert.False(Gone.Exists)
        Assert.False(Gone.IsReadable)
    End Sub

    <Fact>
    Sub QualityTallyGradesAFolderStampsItAndReadsItBack()
        Dim Parent = Scratch()
        Dim Dir = Path.Combine(Parent, "Album")
        ' One file for each grade: the wav is HQ, the flac XQ, the 96 kbps mp3 LQ and the 192 kbps
        ' mp3 SQ.
        Wav(Path.Combine(Dir, "1.wav")) : Flac(Path.Combine(Dir, "2.flac"))
        Mp3(Path.Combine(Dir, "3.mp3"), 96) : Mp3(Path.Combine(Dir, "4.mp3"), 192)
        ' Of the seven files only these four count: the text-filled mp3 cannot be read, and the
        ' notes and the cover are not audio, so Total is 4.
        File.WriteAllText(Path.Combine(Dir, "5.mp3"), "unreadable, so not counted")
        File.WriteAllText(Path.Combine(Dir, "notes.txt"), "not audio")
        Picture(Path.Combine(Dir, "cover.jpg"), Color.Red)
        Dim Tally = QualityTally.GradeFolder(New DirectoryInfo(Dir))
        Assert.Equal(4.0F, Tally.Total)
        For Each Grade In {AudioQuality.XQ, AudioQuality.HQ, AudioQuality.SQ, AudioQuality.LQ}
            Assert.Equal(1.0F, Tally.Chart.Slices(Grade).Value)
        Next

        ' Stamping writes desktop.ini, pointing at the folder icon and holding the tally section,
        ' and it writes the icon file itself.
        Tally.Stamp(New DirectoryInfo(Dir))
        Dim Ini = File.ReadAllText(Path.Combine(Dir, QualityTally.DesktopIni))
        Assert.Contains("IconResource=Folder.ico,0", Ini)
        Assert.Contains("[" & QualityTally.TallySection & "]", Ini)
        ' The cover is solid red and JPEG shifts it only a little, so a middle pixel with R over
        ' 200 and G under 60 shows it is drawn in the 256-pixel frame.
        Using Big = FirstFrame(Path.Combine(Dir, QualityTally.IconFile))
            Assert.Equal(256, Big.Width)
            Dim Middle = Big.GetPixel(128, 128)
            Assert.True(Middle.R > 200 AndAlso Middle.G < 60, "the 256 frame shows the cover: " & Middle.ToString())
        End Using

        Dim Back = QualityTally.ReadTally(New DirectoryInfo(Dir))
        Assert.Equal(4.0F, Back.Total)
        Assert.Equal(1.0F, Back.Chart.Slices(AudioQuality.XQ).Value)
        ' The parent holds no audio of its own: its tally is the sum of its subfolders' stamps.
        Assert.Equal(4.0F, QualityTally.GradeFolder(New DirectoryInfo(Parent), True).Total)
    End Sub

    <Fact>
    Sub QualityTallyWithoutCoverOrAudio()
        Dim Dir = Scratch()
        ' No picture is made here, so the icon's middle must not come out red.
        Mp3(Path.Combine(Dir, "1.mp3"), 96)
        Dim Tally = QualityTally.GradeFolder(New DirectoryInfo(Dir))
        Tally.Stamp(New DirectoryInfo(Dir))
        Using Big = FirstFrame(Path.Combine(Dir, QualityTally.IconFile))
            Dim Middle = Big.GetPixel(128, 128)
            Assert.False(Middle.R > 200 AndAlso Middle.G < 60)
        End Using
        Assert.Equal(1.0F, QualityTally.ReadTally(New DirectoryInfo(Dir)).Chart.Slices(AudioQuality.LQ).Value)

        ' A folder with no audio stamps nothing and has no tally.
        Dim Empty = Scratch()
        ' A folder with nothing to grade is stamped anyway, to show that Stamp then writes no
        ' file.
        QualityTally.GradeFolder(New DirectoryInfo(Empty)).Stamp(New DirectoryInfo(Empty))
        Assert.False(File.Exists(Path.Combine(Empty, QualityTally.DesktopIni)))
        Assert.Null(QualityTally.ReadTally(New DirectoryInfo(Empty)))
    End Sub

    <Fact>
    Sub AlbumArtFindsTheCoverAndTheMusic()
        Dim Dir = Scratch()
        Dim Song = Wav(Path.Combine(Dir, "B", "01 - Song.wav"))
        ' A 600-pixel big.jpg is chosen over a 900-pixel folder.jpg, so size alone does not
        ' decide.
        Picture(Path.Combine(Dir, "B", "big.jpg"), Color.Blue, 600, 600)
        Picture(Path.Combine(Dir, "B", "folder.jpg"), Color.Blue, 900, 900)
        Assert.Equal(Path.Combine(Dir, "B", "big.jpg"), AlbumArt.In_(Song))
        ' A small Front.png then wins over the bigger big.jpg. In_ gives the same answer whether
        ' it is given the folder or a song inside it.
        Dim Front = Picture(Path.Combine(Dir, "B", "Front.png"), Color.Green, 20, 20)
        Assert.Equal(Front, AlbumArt.In_(Path.Combine(Dir, "B")))
        Assert.Equal(Front, AlbumArt.In_(Song))

        ' Only folder.jpg, which is never a cover: none.
        Wav(Path.Combine(Dir, "A", "x.wav"))
        Picture(Path.Combine(Dir, "A", "folder.jpg"), Color.Blue)
        Assert.Equal("", AlbumArt.Named(Path.Combine(Dir, "A")))
        Assert.Equal("", AlbumArt.In_(Path.Combine(Dir, "A", "folder.jpg")))

        ' Dir holds only the folders A and B, no sound files of its own.
        Assert.False(AlbumArt.HoldsMusic(Dir))
        Assert.True(AlbumArt.HoldsMusic(Path.Combine(Dir, "A")))
        ' With no depth nothing is found under Dir. With depth 1 both songs are found, A's before
        ' B's, and a third argument of 1 keeps just one.
        Assert.Empty(AlbumArt.MusicUnder(Dir))
        Assert.Equal({Path.Combine(Dir, "A", "x.wav"), Song}, AlbumArt.MusicUnder(Dir, 1).ToArray())
        Assert.Equal(1, AlbumArt.MusicUnder(Dir, 1, 1).Count)
    End Sub

    ''' <summary>The first picture in an .ico file (IconStreamWriter writes the 256 frame first, as PNG).</summary>
    Private Shared Function FirstFrame(ByVal IcoPath As String) As Bitmap
        Dim Bytes = File.ReadAllBytes(IcoPath)
        ' An .ico starts with a 6-byte header, then one 16-byte entry per image. Entry bytes 8 and
        ' 12 hold the image's size and offset, so the first frame's values sit at file bytes 14
        ' and 18.
        Dim Size = BitConverter.ToInt32(Bytes, 6 + 8), Offset = BitConverter.ToInt32(Bytes, 6 + 12)
        Using S As New MemoryStream(Bytes, Offset, Size)
            Using I = Image.FromStream(S)
                ' The Bitmap is copied out because an image read by FromStream needs its stream
                ' open for as long as it is used, and both are disposed here.
                Return New Bitmap(I)
            End Using
        End Using
    End Function

End Class

Public Class MusicLibraryTests

    <Fact>
    Sub MusicLibraryOpensItsSqliteBookWithFts5AndMirrorsALocalFile()
        Dim Dir = Scratch()
        Dim Db = MusicLibrary.At(Dir)
        Using Book As New MusicLibrary(Db, True)
            Assert.Equal(0L, Book.Count("Tracks"))
            Assert.Empty(Book.Search("anything"))
            ' A fresh book starts empty, and searching it returns nothing instead of failing.
            Assert.Equal("1", Book.Setting("SchemaVersion"))
        End Using
        Using Book As New MusicLibrary(Db)
            Assert.Empty(Book.Artists())
            Assert.Equal("", Book.Root)
        End Using
        Assert.True(MusicLibrary.Exists(Dir))
        ' Mirror gives a local file's own path back, and an empty string for a file that does not
        ' exist.
        Assert.Equal(Db, MusicLibrary.Mirror(Db))
        Assert.Equal("", MusicLibrary.Mirror(Path.Combine(Dir, "none.db")))
    End Sub

    <Fact>
    Sub MusicLibraryEligibleWhenArtistFoldersHoldAlbums()
        Dim Root = Scratch()
        Wav(Path.Combine(Root, "Alpha", "(2001) One", "01 - A.wav"))
        Wav(Path.Combine(Root, "Beta", "Two", "01 - B.wav"))
        Directory.CreateDirectory(Path.Combine(Root, "Notes"))
        Wav(Path.Combine(Root, ".hidden", "X", "x.wav"))
        ' Two artist folders that hold albums outweigh one empty folder and one hidden folder.
        Assert.True(MusicLibrary.Eligible(Root))
        ' An artist folder holds albums, not artists, so it is not a library root.
        Assert.False(MusicLibrary.Eligible(Path.Combine(Root, "Alpha")))
        Directory.CreateDirectory(Path.Combine(Root, "Letters"))
        Directory.CreateDirectory(Path.Combine(Root, "Photos"))
        ' With two more empty folders the default test fails, yet Needed:=2 still passes with the
        ' two album-holding artists.
        Assert.False(MusicLibrary.Eligible(Root))
        Assert.True(MusicLibrary.Eligible(Root, Needed:=2))
    End Sub

End Class
