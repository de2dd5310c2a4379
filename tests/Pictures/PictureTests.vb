Imports ImageMagick

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>PictureConvert through Magick.NET, in this test process of its own: Magick's native
''' library loads here before System.Drawing's libgdiplus (Decoded loads it last).</summary>
Public Class PictureTests

    ''' <summary>
    ''' A GUID in the name gives each call its own folder, so tests never see one another's files.
    ''' </summary>
    Private Shared Function Scratch() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "fenrevel-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    ''' <summary>A 300x200 PNG with a comment in it.</summary>
    Private Shared Function Picture(ByVal Dir As String) As String
        Dim Made As String = Path.Combine(Dir, "shot.png")
        ' A built-in gradient gives a 300x200 picture, and the comment is written so tests can
        ' check it is carried over or stripped.
        Using M As New MagickImage("gradient:red-blue", 300, 200)
            M.Comment = "Taken at home"
            M.Write(Made)
        End Using
        Return Made
    End Function

    <Fact>
    Public Sub ConvertWritesTheTargetsKind()
        Dim Dir = Scratch(), Source = Picture(Dir)
        For Each Wanted In {"jpg", "webp", "tif", "gif"}
            Dim Target = Path.Combine(Dir, "out." & Wanted)
            Assert.True(PictureConvert.Convert(Source, Target))
            ' The format read back from the written file must match the kind the target's
            ' extension names.
            Assert.Equal(PictureConvert.KindOf(Target).Format, New MagickImageInfo(Target).Format)
        Next
        ' No *.part file remains in the folder after the four conversions.
        Assert.Empty(Directory.GetFiles(Dir, "*.part"))
        Assert.Equal("Taken at home", New MagickImage(Path.Combine(Dir, "out.jpg")).Comment)
    End Sub

    <Fact>
    Public Sub QualityIsClampedAndStripDropsTheMetadata()
        Dim Dir = Scratch(), Source = Picture(Dir)
        Dim Best = Path.Combine(Dir, "best.jpg"), Worst = Path.Combine(Dir, "worst.jpeg")
        Assert.True(PictureConvert.Convert(Source, Best, 150, Strip:=True))
        Assert.True(PictureConvert.Convert(Source, Worst, -5))
        ' Quality 150 is clamped to 100 and -5 to 1; the .jpeg extension is taken like .jpg.
        Assert.Equal(100UI, New MagickImageInfo(Best).Quality)
        Assert.Equal(1UI, New MagickImageInfo(Worst).Quality)
        Assert.Null(New MagickImage(Best).Comment)
    End Sub

    <Fact>
    Public Sub ToIconSquaresEachSizeLargestFirst()
        Dim Dir = Scratch(), Source = Picture(Dir), Icon = Path.Combine(Dir, "shot.ico")
        Assert.True(PictureConvert.ToIcon(Source, Icon, {16, 300, 32, 16, 0}))
        Using Frames As New MagickImageCollection(Icon)
            ' 300 and 0 are dropped, the repeated 16 is kept once, and the frames come largest
            ' first: 32, then 16.
            Assert.Equal({32UI, 16UI}, Frames.Select(Function(F) F.Width))
            Assert.Equal({32UI, 16UI}, Frames.Select(Function(F) F.Height))
            ' The 300x200 picture is padded above and below with see-through bands.
            Assert.Equal(0, Frames(0).GetPixels().GetPixel(16, 1).ToColor().A)
        End Using
        ' No usable size among 0 and 257 means failure, and no file is created.
        Assert.False(PictureConvert.ToIcon(Source, Path.Combine(Dir, "none.ico"), {0, 257}))
        Assert.False(File.Exists(Path.Combine(Dir, "none.ico")))
    End Sub

    <Fact>
    Public Sub ConvertFitsALargePictureIntoAnIconsEntry()
        Dim Dir = Scratch(), Icon = Path.Combine(Dir, "out.ico")
        Assert.True(PictureConvert.Convert(Picture(Dir), Icon))
        ' The entry's width and height bytes (0 for 256) match the 300x200 picture fitted within 256.
        Dim Entry = File.ReadAllBytes(Icon)
        ' 200 scaled by 256/300 is 170.67, which rounds to 171; the width of 256 is stored as the
        ' byte 0.
        Assert.Equal({0, 171}, {CInt(Entry(6)), CInt(Entry(7))})
        Assert.Equal({256UI, 171UI}, {New MagickImageInfo(Icon).Width, New MagickImageInfo(Icon).Height})
    End Sub

    <Fact>
    Public Sub DecodedGivesABitmapOfAWebP()
        Dim Dir = Scratch(), Web = Path.Combine(Dir, "shot.webp")
        Assert.True(PictureConvert.Convert(Picture(Dir), Web))
        Using B As Image = PictureConvert.Decoded(Web)
            Assert.Equal(New Size(300, 200), B.Size)
        End Using
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(PictureConvert.Decoded(Path.Combine(Dir, "gone.png")))
    End Sub

    <Fact>
    Public Sub APictureMagickCannotReadFailsAndLeavesTheTarget()
        Dim Dir = Scratch(), Bad = Path.Combine(Dir, "bad.png"), Target = Path.Combine(Dir, "kept.jpg")
        File.WriteAllText(Bad, "not a picture")
        File.WriteAllText(Target, "earlier")
        Assert.False(PictureConvert.Convert(Bad, Target))
        ' A failed conversion leaves the existing target as it was.
        Assert.Equal("earlier", File.ReadAllText(Target))
        Assert.False(PictureConvert.ToIcon(Bad, Path.Combine(Dir, "bad.ico")))
        Assert.Null(PictureConvert.Decoded(Bad))
        ' Neither output nor partial files are left behind by the failed calls.
        Assert.Equal({"bad.png", "kept.jpg"}, Directory.GetFiles(Dir).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F))
        ' An unknown target kind fails before the source is read.
        Assert.False(PictureConvert.Convert(Picture(Dir), Path.Combine(Dir, "out.xyz")))
    End Sub

End Class
