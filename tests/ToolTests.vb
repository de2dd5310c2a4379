Imports System.Drawing.Imaging

Public Class ToolTests

    <Fact>
    Sub BusyShowsTheWaitCursorAndNotesASlowBlock()
        ' Counts the lines already in the shared log, so the growth after this test can be
        ' measured.
        Dim Before As Integer = If(File.Exists(Busy.Log), File.ReadAllLines(Busy.Log).Length, 0)
        ' Patience 0 makes every block slow enough to be noted. It is set back to 1000 in Finally
        ' even if an assert fails.
        Busy.Patience = 0
        Try
            Using Outer As New Busy()
                Using Inner As New Busy()
                    ' Depth counts nested Busy blocks, and the wait cursor stays on until the
                    ' outermost block ends.
                    Assert.Equal(2, Busy.Depth)
                    Assert.True(Application.UseWaitCursor)
                End Using
                Assert.True(Application.UseWaitCursor)
            End Using
        Finally
            Busy.Patience = 1000
        End Try
        Assert.Equal(0, Busy.Depth)
        Assert.False(Application.UseWaitCursor)
        Dim Lines As String() = File.ReadAllLines(Busy.Log)
        ' Two new lines, one for each block. The last one names this test method.
        Assert.Equal(Before + 2, Lines.Length)
        Assert.Contains("ToolTests.BusyShowsTheWaitCursorAndNotesASlowBlock", Lines.Last())
    End Sub

    <Fact>
    Sub SettingsReadsWritesAndSavesANewIniFile()
        Dim Ini As String = Path.Combine(Scratch(), "conf", "app.ini")
        Using S As New Settings(Ini)
            ' The constructor creates the file, and with it the conf folder that did not exist.
            Assert.True(File.Exists(Ini))
            ' A missing key gives back the default that was passed.
            Assert.Equal("none", S.GetValue("Main", "Colour", "none"))
            S.SetValue("Main", "Colour", "Red")
            ' A value may hold = signs; the read-back has to return it whole.
            S.SetValue("Window", "Left", "u=a=b")
            S.Save()
        End Using
        Assert.Contains("[Main]", File.ReadAllText(Ini))
        Using S As New Settings(New FileInfo(Ini))
            ' Section and key names match regardless of case.
            Assert.Equal("Red", S.GetValue("MAIN", "colour"))
            Assert.Equal("u=a=b", S.GetValue("Window", "Left"))
            ' DeleteValue gives True for a key that existed.
            Assert.True(S.DeleteValue("Main", "Colour"))
        End Using
        ' Dispose saved the deletion.
        Using S As New Settings(Ini)
            Assert.Equal("", S.GetValue("Main", "Colour"))
            Assert.Equal("u=a=b", S.GetValue("Window", "Left"))
        End Using
    End Sub

    <Fact>
    Sub SystemRegistryKeepsPerApplicationValues()
        ' A fresh company name keeps this run apart from others, and Finally deletes the whole
        ' company.
        Dim Company As String = "FenreVelTest" & Guid.NewGuid().ToString("N")
        Try
            Using R As New SystemRegistry("Tool", Company)
                R("Name") = "Ada"
                R.SetValue("Count", 42)
                R.SetValue("On", True)
                R.SetValue("Tint", Color.FromArgb(255, 16, 32, 48))
            End Using
            Using R As New SystemRegistry("Tool", Company), Other As New SystemRegistry("Other", Company)
                Assert.Equal("Ada", R("Name"))
                Assert.Equal(42, R.IntValue("Count"))
                Assert.True(R.BoolValue("On"))
                Assert.Equal(Color.FromArgb(255, 16, 32, 48).ToArgb(), R.ColorValue("Tint", Color.Empty).ToArgb())
                ' A value that is not a number falls back to the default 7.
                Assert.Equal(7, R.IntValue("Name", 7))
                ' Values are kept per application, so another application under the same company
                ' sees none of them.
                Assert.Equal("", Other("Name"))
                R.DeleteValue("Name")
                Assert.Equal("", R("Name"))
            End Using
        Finally
            Using R As New SystemRegistry("Tool", Company)
                R.DeleteCompany()
            End Using
        End Try
    End Sub

    <Fact>
    Sub SystemToolsNamesTheUserAndFailsAsTheCodeLetsThem()
        ' The display name is checked against the plain user name.
        Assert.Equal(Environment.UserName, SystemTools.UserDisplayName())
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
        ' Mono's user32 lacks LockWorkStation and ExitWindowsEx: the calls throw as the code lets
        ' them. Restart and shutdown get past the shutdown privilege (no advapi32) to that point.
        Assert.StartsWith("LockWorkStation", Assert.Throws(Of EntryPointNotFoundException)(Sub() SystemTools.LockWorkstation()).Message)
        ' Sign-out, restart and shutdown all reach the same missing entry point.
        For Each Call_ As Action In {Sub() SystemTools.SignOutUser(), Sub() SystemTools.RestartComputer(), Sub() SystemTools.ShutDownComputer(True)}
            Assert.StartsWith("ExitWindowsEx", Assert.Throws(Of EntryPointNotFoundException)(Call_).Message)
        Next
        ' Starting the explorer shell fails here and is reported as False rather than thrown.
        Assert.False(SystemTools.StartExplorerShell())
    End Sub

    <Fact>
    Sub LanguagesTurnNamesAndCodes()
        ' Names are trimmed and matched regardless of case, and a two-letter code maps to the
        ' three-letter one.
        Assert.Equal("ger", Languages.CodeOf(" German "))
        Assert.Equal("ger", Languages.CodeOf("DE"))
        Assert.Equal("", Languages.CodeOf("Klingon"))
        Assert.Equal("Japanese", Languages.Named("JPN"))
        ' An unknown code comes back trimmed, as it was given.
        Assert.Equal("xx", Languages.Named(" xx "))
        Assert.Equal(30, Languages.Names.Count())
    End Sub

    <Fact>
    Sub PercentageKeepsValueInRange()
        ' A value of 50 against a maximum of 200 is 25 percent.
        Dim P As New Percentage(50, 200)
        Assert.Equal(25.0F, P.Percent)
        ' 150 percent is clamped to the maximum, so Value becomes 200.
        P.Percent = 150
        Assert.Equal(200.0F, P.Value)
        ' Lowering the maximum pulls Value down to 80.
        P.MaxValue = 80
        Assert.Equal(80.0F, P.Value)
        P.Value = -5
        Assert.Equal(0.0F, P.Value)
        ' CalcValue gives 15 percent of 200, which is 30.
        Assert.Equal(30.0F, Percentage.CalcValue(15, 200))
        ' A negative maximum is clamped at 0 from the start, as the setter clamps it.
        Dim Below As New Percentage(5, -10)
        Assert.Equal({0.0F, 0.0F}, {Below.MaxValue, Below.Value})
    End Sub

    <Fact>
    Sub LayoutMapsChannelCountsAndMasks()
        ' Six channels in Windows order match the 5.1 layout.
        Assert.True(Layout.Windows(6).SameAs(Layout.Surround51))
        ' In Vorbis order, the low-frequency channel of six sits at index 5.
        Assert.Equal(5, Layout.Vorbis(6).ChannelOf(Speaker.LowFrequency))
        ' With three channels the two orders differ.
        Assert.False(Layout.Vorbis(3).SameAs(Layout.Windows(3)))
        ' A mask naming as many places as channels wins; one that doesn't is ignored.
        Assert.Equal("FrontCenter BackCenter", Layout.Windows(2, (1 << Speaker.FrontCenter) Or (1 << Speaker.BackCenter)).ToString())
        ' A mask with one bit for two channels is ignored, giving plain stereo.
        Assert.True(Layout.Windows(2, 1 << Speaker.FrontCenter).SameAs(Layout.Stereo))
        ' The 5.1 mask &H3F sets the low six bits.
        Assert.Equal(&H3F, Layout.Surround51.Mask)
        Assert.Equal("FrontLeft FrontRight FrontLeft", String.Join(" ", Enumerable.Range(0, 3).Select(Function(I) Layout.Vorbis(9)(I))))
    End Sub

    <Fact>
    Sub LedgerTalliesTimingsAndResets()
        ' Since returns the report and resets the ledger, so this call clears whatever earlier
        ' code noted.
        Ledger.Since()
        Using Ledger.Timing("Load")
        End Using
        ' The Timing block and this Note both count toward Load, giving x2.
        Ledger.Note("Load", 40)
        ' A negative time is recorded as 0 ms.
        Ledger.Note("Save", -3)
        Dim Report As String = Ledger.Since()
        Assert.StartsWith("Load x2 (", Report)
        Assert.Contains("Save x1 (0 ms)", Report)
        ' Once a report has been taken, the ledger is empty.
        Assert.Equal("(nothing noted)", Ledger.Since())
    End Sub

    <Fact>
    Sub SuperImagesCropFitCoverAndFlatten()
        ' 200 by 100: the left half is opaque red and the right half transparent.
        Using Wide As New Bitmap(200, 100, PixelFormat.Format32bppArgb)
            Using G As Graphics = Graphics.FromImage(Wide)
                G.Clear(Color.Transparent)
                G.FillRectangle(Brushes.Red, 0, 0, 100, 100)
            End Using
            Assert.True(SuperImages.HasTransparency(Wide))
            ' The result is 20 wide and 30 high and starts at x 90, so column 0 (x 90) is red and
            ' column 19 (x 109) is transparent.
            Using Part As Image = SuperImages.Crop(Wide, 90S, 0S, 30S, 20S)
                Assert.Equal(New Size(20, 30), Part.Size)
                Assert.Equal(Color.Red.ToArgb(), DirectCast(Part, Bitmap).GetPixel(0, 0).ToArgb())
                Assert.Equal(0, DirectCast(Part, Bitmap).GetPixel(19, 0).A)
            End Using
            Using Fitted As Bitmap = DirectCast(SuperImages.Fit(Wide, 80S, 40S), Bitmap)
                ' Fitted into 40 wide and 80 high: 40x20, centred from row 30.
                Assert.Equal(New Size(40, 80), Fitted.Size)
                ' Row 10 falls in the transparent band above the picture; row 40 falls in the red
                ' part, at x 5 in its left half.
                Assert.Equal(0, Fitted.GetPixel(5, 10).A)
                Assert.Equal(255, Fitted.GetPixel(5, 40).A)
            End Using
            Using Covered As Bitmap = DirectCast(SuperImages.Cover(Wide, 40S, 40S), Bitmap)
                ' Covering 40x40 scales to 80x40 and centres it: the red left half reaches x 19.
                Assert.Equal(255, Covered.GetPixel(10, 20).A)
                Assert.Equal(0, Covered.GetPixel(30, 20).A)
            End Using
            Using Flat As Image = SuperImages.Flatten(Wide, Color.Blue)
                Assert.False(SuperImages.HasTransparency(Flat))
                ' The transparent right half takes the blue background.
                Assert.Equal(Color.Blue.ToArgb(), DirectCast(Flat, Bitmap).GetPixel(150, 50).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Sub SuperImagesCopyResizedKeepsTheRatio()
        Dim Dir As String = Scratch()
        Dim Source As String = Path.Combine(Dir, "big.png")
        Using Big As New Bitmap(400, 200)
            Big.Save(Source, ImageFormat.Png)
        End Using
        ' 400 by 200 kept at 2:1 within 150 wide and 100 high gives 150 by 75. The copy was asked
        ' for as .jpeg but is read back as small.jpg.
        SuperImages.CopyResized(New FileInfo(Source), Path.Combine(Dir, "small.jpeg"), 100S, 150S)
        Using Small As Image = Image.FromFile(Path.Combine(Dir, "small.jpg"))
            Assert.Equal(New Size(150, 75), Small.Size)
            Assert.Equal(ImageFormat.Jpeg.Guid, Small.RawFormat.Guid)
        End Using
        ' With Stretch the ratio gives way: 100 high by 150 wide.
        SuperImages.CopyResized(New FileInfo(Source), Path.Combine(Dir, "stretched.jpg"), 100S, 150S, Stretch:=True)
        Using Stretched As Image = Image.FromFile(Path.Combine(Dir, "stretched.jpg"))
            Assert.Equal(New Size(150, 100), Stretched.Size)
        End Using
    End Sub

    <Fact>
    Sub IconStreamWriterWritesARealIcon()
        Dim Ico As String = Path.Combine(Scratch(), "app.ico")
        Using Writer As New IconStreamWriter(Ico), Small As New Bitmap(32, 32), Large As New Bitmap(256, 256)
            Using G As Graphics = Graphics.FromImage(Small) : G.Clear(Color.Green) : End Using
            Writer.Add(Small)
            Writer.Add(Large)
            Writer.Write()
        End Using
        Dim Bytes As Byte() = File.ReadAllBytes(Ico)
        ' Reserved 0, then type 1 for an icon, then a count of 2 images, each a little-endian
        ' 16-bit value.
        Assert.Equal({0, 0, 1, 0, 2, 0}, Bytes.Take(6).Select(Function(B) CInt(B)).ToArray())
        ' Offset 6 + 16 skips the 6-byte header and the first 16-byte entry; this byte is the
        ' width of the second image, the 256 one.
        Assert.Equal(0, CInt(Bytes(6 + 16)))    ' 256 is stored as 0
        ' Asks for the 32 by 32 image, which has to be the green one.
        Using I As New Icon(Ico, 32, 32), B As Bitmap = I.ToBitmap()
            Assert.Equal(32, I.Width)
            Assert.Equal(Color.Green.ToArgb(), B.GetPixel(16, 16).ToArgb())
        End Using
    End Sub

    <Fact>
    Sub ThumbnailsAreNothingWithoutTheShell()
        Dim Picture As String = Path.Combine(Scratch(), "p.png")
        Using B As New Bitmap(8, 8) : B.Save(Picture, ImageFormat.Png) : End Using
        ' Without the shell, both forms of Of_ give Nothing rather than throwing, and so does
        ' OrIcon.
        Assert.Null(Thumbnails.Of_(Picture, 64))
        Assert.Null(Thumbnails.Of_(Picture, 64, True))
        Assert.Null(Thumbnails.OrIcon(Picture, 64))
    End Sub

End Class
