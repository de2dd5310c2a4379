''' <summary>
''' Builds a small music folder tree, runs LibraryScan over it and checks both the counts the scan
''' reports and what a MusicLibrary opened on the result reads back. Tagged writes TagLib tags into
''' files made by the Flac, Mp3 and Wav helpers, and Tree lays those files out with a cover, a loose
''' track, an unreadable file, an empty folder and a dot folder. The second test runs the scan again
''' and again over one tree, deleting or moving files between runs, so that each report reflects
''' only what changed since the run before. Each test starts from its own Scratch folder.
''' </summary>
Public Class LibraryScanTests

    ''' <summary>
    ''' Opens the file with TagLib, sets title, track number and a single genre, saves it, and
    ''' returns the same path so it can wrap a call to Flac, Mp3 or Wav.
    ''' </summary>
    Private Shared Function Tagged(ByVal FullPath As String, ByVal Title As String, ByVal Number As UInteger, ByVal Genre As String) As String
        Using T = TagLib.File.Create(FullPath)
            T.Tag.Title = Title : T.Tag.Track = Number : T.Tag.Genres = {Genre}
            T.Save()
        End Using
        Return FullPath
    End Function

    ''' <summary>Root/Artist/(Year) Album/NN - Title.ext, with a cover, a loose track, an unreadable file and folders to pass over.</summary>
    Private Shared Function Tree() As String
        Dim Root = Scratch()
        Dim First = Path.Combine(Root, "Alpha Band", "(2001) First Light")
        Tagged(Flac(Path.Combine(First, "01 - Dawn.flac")), "Dawn", 1, "Ambient")
        Tagged(Mp3(Path.Combine(First, "02 - Noon.mp3"), 192), "Noon", 2, "Ambient")
        Picture(Path.Combine(First, "cover.jpg"), Color.Red)
        Tagged(Wav(Path.Combine(Root, "Alpha Band", "(2005) Second", "01 - Dusk.wav")), "Dusk", 1, "Rock")
        ' Sits directly in the artist folder with no album folder and carries no tags, so it ends
        ' up in Beta's "(Loose Tracks)" album.
        Mp3(Path.Combine(Root, "Beta", "Loose.mp3"), 96)
        Directory.CreateDirectory(Path.Combine(Root, "Beta", "Album X"))
        ' Plain text under an .mp3 name, which TagLib cannot read; its title and the number 3 can
        ' come only from the file name.
        File.WriteAllText(Path.Combine(Root, "Beta", "Album X", "03 - Broken Song.mp3"), "TagLib cannot read this")
        ' An artist folder whose album folder is empty; the expected two artists show it adds
        ' nothing.
        Directory.CreateDirectory(Path.Combine(Root, "Empty Artist", "Nothing Here"))
        ' Under a folder whose name starts with a dot; the counts below show this wav is passed
        ' over.
        Wav(Path.Combine(Root, ".hidden", "Album", "x.wav"))
        Return Root
    End Function

    <Fact>
    Sub LibraryScanFillsTheLibrary()
        Dim Root = Tree()
        Dim Told As New List(Of String)
        ' The callback receives each artist's name once, in order, and only for artists that have
        ' tracks.
        Dim Report = LibraryScan.Run(Root, AddressOf Told.Add)
        Assert.True(Report.Published, Report.ToString())
        Assert.Equal({"Alpha Band", "Beta"}, Told.ToArray())
        ' Five tracks are Dawn, Noon, Dusk, Loose and Broken Song; four albums are First Light,
        ' Second, Beta's "(Loose Tracks)" and Album X; all four were read on this first run.
        Assert.Equal({2, 4, 5, 4}, {Report.Artists, Report.Albums, Report.Tracks, Report.AlbumsRead})
        ' Once the run has published, no file named like the library with ".part" added remains
        ' beside it.
        Assert.False(File.Exists(MusicLibrary.At(Root) & ".part"))

        Using Book As New MusicLibrary(MusicLibrary.Mirror(MusicLibrary.At(Root)))
            Assert.Equal(Root, Book.Root)
            Assert.Equal(5L, Book.Count("Tracks"))
            Assert.Equal(0L, Book.Count("Words"))
            Dim Artists = Book.Artists()
            Assert.Equal({"Alpha Band", "Beta"}, Artists.Select(Function(A) A.Name).ToArray())
            ' Alpha Band holds two albums and three tracks: Dawn, Noon and Dusk.
            Assert.Equal({2, 3}, {Artists(0).Albums, Artists(0).Tracks})

            Dim Albums = Book.Albums(Artists(0).Id)
            Assert.Equal({"First Light", "Second"}, Albums.Select(Function(B) B.Title).ToArray())
            ' "(2001) First Light" is split into year 2001 and title "First Light".
            Assert.Equal({2001, 2005}, Albums.Select(Function(B) B.Year).ToArray())
            ' Cover holds the file name of the picture in the album folder, or an empty string
            ' where there is none.
            Assert.Equal({"cover.jpg", ""}, Albums.Select(Function(B) B.Cover).ToArray())
            ' Sorted here because the test does not rely on the order of Beta's albums.
            Assert.Equal({"(Loose Tracks)", "Album X"}, Book.Albums(Artists(1).Id).Select(Function(B) B.Title).OrderBy(Function(T) T).ToArray())
            Assert.Equal(4, Book.Albums().Count)

            Dim Tracks = Book.Tracks(Albums(0).Id)
            Assert.Equal({"Dawn", "Noon"}, Tracks.Select(Function(T) T.Title).ToArray())
            Assert.Equal({"FLAC", "MP3"}, Tracks.Select(Function(T) T.Codec).ToArray())
            ' Duration of the Flac helper's file, compared to one decimal place.
            Assert.Equal(1.0, Tracks(0).Seconds, 1)
            Assert.Equal(192, Tracks(1).Bitrate)
            Assert.Equal("Alpha Band", Tracks(1).Artist)

            ' The file TagLib can't read is still listed, named and numbered from its file name.
            Dim Broken = Book.AllTracks().Single(Function(T) T.Path.EndsWith("Broken Song.mp3"))
            ' Title is the file name run through PlaylistBox.Tidied, and the "03 - " prefix
            ' supplies the track number.
            Assert.Equal(PlaylistBox.Tidied(Broken.Path), Broken.Title)
            Assert.Equal(3, Broken.Number)
            Assert.Equal("", Broken.Genre)

            ' "daw" finds Dawn from part of a word.
            Assert.Equal({"Dawn"}, Book.Search("daw").Select(Function(T) T.Title).ToArray())
            ' Comma-separated terms must all match: "alpha" covers three tracks, and "noon"
            ' narrows them to one.
            Assert.Equal({"Noon"}, Book.Search("alpha, noon").Select(Function(T) T.Title).ToArray())
            Assert.Equal(3, Book.Search("alpha").Count)
            ' Quotes, a star and brackets give an empty result rather than an error.
            Assert.Empty(Book.Search("""*()"))
            ' Genres with their track counts: Dawn and Noon are Ambient, Dusk is Rock; "rock"
            ' below matches regardless of case.
            Assert.Equal({"Ambient=2", "Rock=1"}, Book.Genres().Select(Function(G) G.Key & "=" & G.Value).ToArray())
            Assert.Equal({"Dusk"}, Book.TracksInGenre("rock").Select(Function(T) T.Title).ToArray())

            ' Read from elsewhere, the stored paths are seen under the new root.
            Book.ViewedFrom = "/elsewhere"
            ' With ViewedFrom set, stored paths are returned under "/elsewhere" in place of the
            ' scanned root.
            Assert.StartsWith("/elsewhere/Alpha Band/", Book.Tracks(Albums(0).Id)(0).Path)
        End Using
    End Sub

    <Fact>
    Sub LibraryScanRescansOnlyWhatChangedAndSweepsWhatWent()
        Dim Root = Tree()
        LibraryScan.Run(Root)
        Dim Again = LibraryScan.Run(Root)
        ' With nothing changed, the second run reads no album, skips all four and removes nothing.
        Assert.Equal({0, 4, 0}, {Again.AlbumsRead, Again.AlbumsSkipped, Again.Removed})

        ' A loose track gone takes its "(Loose Tracks)" album with it, though the artist's folder stays.
        File.Delete(Path.Combine(Root, "Beta", "Loose.mp3"))
        Dim Unloosed = LibraryScan.Run(Root)
        ' Three albums and four tracks remain once Loose.mp3 is gone.
        Assert.Equal({1, 3, 4}, {Unloosed.Removed, Unloosed.Albums, Unloosed.Tracks})

        Directory.Delete(Path.Combine(Root, "Beta"), True)
        Directory.Delete(Path.Combine(Root, "Alpha Band", "(2005) Second"), True)
        Dim Swept = LibraryScan.Run(Root)
        Assert.True(Swept.Published, Swept.ToString())
        ' Only Alpha Band remains, with First Light and its two tracks, Dawn and Noon.
        Assert.Equal({3, 1, 1, 2}, {Swept.Removed, Swept.Artists, Swept.Albums, Swept.Tracks})
        Using Book As New MusicLibrary(MusicLibrary.At(Root))
            Assert.Empty(Book.Search("dusk"))
            ' Rock is gone together with Dusk, its only track.
            Assert.Equal({"Ambient=2"}, Book.Genres().Select(Function(G) G.Key & "=" & G.Value).ToArray())
        End Using

        ' Loose tracks gathered into a folder of their own leave no "(Loose Tracks)" album behind.
        Dim Loose = Mp3(Path.Combine(Root, "Alpha Band", "Loose.mp3"), 96)
        ' The new loose file adds a "(Loose Tracks)" album next to First Light.
        Assert.Equal(2, LibraryScan.Run(Root).Albums)
        Directory.CreateDirectory(Path.Combine(Root, "Alpha Band", "Gathered"))
        File.Move(Loose, Path.Combine(Root, "Alpha Band", "Gathered", "Loose.mp3"))
        Dim Gathered = LibraryScan.Run(Root)
        ' After the move the albums are First Light and Gathered, with three tracks between them.
        Assert.Equal({1, 2, 3}, {Gathered.Removed, Gathered.Albums, Gathered.Tracks})

        ' A root that does not exist is not published and is reported through Trouble.
        Dim Missing = LibraryScan.Run(Path.Combine(Root, "gone"))
        Assert.False(Missing.Published)
        Assert.Equal("No such folder.", Missing.Trouble)
    End Sub

End Class
