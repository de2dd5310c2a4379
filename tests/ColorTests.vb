Imports System.Reflection

Public Class ColorTests

    ''' <summary>Calls a control's protected handler (OnMouseDown, ProcessCmdKey, ...) as input would.</summary>
    Friend Shared Function Send(ByVal C As Object, ByVal Name As String, ParamArray Args() As Object) As Object
        ' The method is found by name on the runtime type, public or not, so protected handlers
        ' can be called without a subclass. Invoke returns Nothing for a Sub.
        Return C.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(C, Args)
    End Function

    Friend Shared Sub Click(ByVal C As Control, ByVal X As Integer, ByVal Y As Integer)
        ' Down and up use the same point, so a click never passes through a move.
        Dim E As New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
        Send(C, "OnMouseDown", E)
        Send(C, "OnMouseUp", E)
    End Sub

    <Fact>
    Sub SuperColorsConvertAdjustCompareAndWriteHex()
        Dim Red = Color.FromArgb(204, 0, 0)
        Dim Hsl = Red.ToHSL()
        ' 204 of 255 is 0.8, so L is (0.8 + 0) / 2 = 0.4, and S is 1 because the channels reach 0.
        Assert.Equal({0.0, 1.0, 0.4}, {Hsl.H, Hsl.S, Math.Round(Hsl.L, 3)})
        Dim Hsv = Color.FromArgb(0, 128, 255).ToHSV()
        ' Blue is the largest channel: H = 60 × (4 + (0 − 128/255)) ≈ 209.9, which rounds to 210.
        Assert.Equal({210.0, 1.0, 1.0}, {Math.Round(Hsv.H), Hsv.S, Hsv.V})
        Dim Hcl = Color.Red.ToHCL()
        Assert.Equal({40.0, 1.046, 53.24}, {Math.Round(Hcl.H), Math.Round(Hcl.C, 3), Math.Round(Hcl.L, 2)})

        ' Lighten(0.5) moves L halfway to 1, from 0.4 to 0.7, giving 255,102,102. Darken(0.5)
        ' halves L to 0.2, giving 102,0,0.
        Assert.Equal(Color.FromArgb(255, 102, 102).ToArgb(), Red.Lighten(0.5).ToArgb())
        Assert.Equal(Color.FromArgb(102, 0, 0).ToArgb(), Red.Darken(0.5).ToArgb())
        ' Hue 0 minus 240 wraps to 120, which is green at the same saturation and lightness.
        Assert.Equal(Color.FromArgb(0, 204, 0).ToArgb(), Red.RotateHue(-240).ToArgb())
        ' Halfway between 0 and 255 is 127.5, which comes out as 128.
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb(), Color.Black.Blend(Color.White, 0.5).ToArgb())

        Assert.Equal(21.0, Color.Black.ContrastRatio(Color.White), 6)
        Assert.Equal(Color.Black, Color.Yellow.BestForeground())
        Dim Readable = Color.LightGray.MakeReadable(Color.White)
        Assert.True(Readable.ContrastRatio(Color.White) >= 4.5)

        Assert.Equal("#CC0000", Red.ToHex())
        Assert.Equal("#80CC0000", Red.WithAlpha(128).ToHex(True))
        Assert.Equal(Color.FromArgb(128, 204, 0, 0).ToArgb(), SuperColors.FromHex(" #80CC0000").ToArgb())
        ' Each of the three digits is doubled, so a becomes AA, which is 170. Five digits match
        ' neither short form nor long form, so they throw.
        Assert.Equal(Color.FromArgb(170, 187, 204).ToArgb(), SuperColors.FromHex("abc").ToArgb())
        Assert.Throws(Of FormatException)(Function() SuperColors.FromHex("#12345"))
    End Sub

    ''' <summary>Every sextant of the hue circle, greys and odd colours come back unchanged from each space.</summary>
    <Fact>
    Sub EachColourSpaceRoundTrips()
        Dim Colours = {Color.Red, Color.Yellow, Color.Lime, Color.Cyan, Color.Blue, Color.Magenta, Color.Black,
                       Color.White, Color.Gray, Color.FromArgb(51, 102, 153), Color.FromArgb(250, 7, 130), Color.FromArgb(3, 200, 90)}
        For Each C In Colours
            Assert.Equal(C.ToArgb(), C.ToHSL().FromHSL().ToArgb())
            Assert.Equal(C.ToArgb(), C.ToHSV().FromHSV().ToArgb())
            Assert.Equal(C.ToArgb(), C.ToHCL().FromHCL().ToArgb())
        Next
        ' Out of gamut: clipped, not thrown. Alpha is clamped.
        Dim Vivid = New HclColor(0, 2.0, 50).FromHCL(300)
        ' Chroma 2.0 at hue 0 lies outside RGB, so red clips to 255 and green to 0.
        Assert.Equal({255, 255, 0}, {CInt(Vivid.A), CInt(Vivid.R), CInt(Vivid.G)})
        ' A hue of −30 wraps to 330.
        Assert.Equal(330.0, New HsvColor(-30, 1, 1).H)
    End Sub

    <Fact>
    Sub ColorWheelClickPicksHueAndSaturationWithHarmonies()
        Dim W As New ColorWheel With {.Size = New Size(200, 200)}
        Dim Changed As Integer = 0
        AddHandler W.ColorChanged, Sub() Changed += 1
        Using F As Form = Shown(W, 300, 300)
            ' Below the centre: hue grows clockwise, so straight down is 90 degrees.
            Click(W, 100, 150)
            ' The wheel's centre is (100,100) and its radius 100. A click 50 pixels straight down
            ' lands at 90 degrees and half the radius, so saturation is 0.5.
            Assert.Equal(90.0, W.Hue, 3)
            Assert.Equal(0.5, W.Saturation, 3)
            Assert.True(Changed >= 1)
            ' Hue 90 at S 0.5 and V 1 gives G 255, B 128 and R 0.75 × 255 ≈ 191.
            Assert.Equal(Color.FromArgb(191, 255, 128).ToArgb(), W.SelectedColor.ToArgb())

            W.Harmony = HarmonyMode.Triadic
            ' Triadic adds 120 and 240 degrees to the primary hue of 90.
            Assert.Equal({90.0, 210.0, 330.0}, W.HarmonyColors.Select(Function(C) Math.Round(C.ToHSV().H)).ToArray())
            W.Harmony = HarmonyMode.Complementary
            Assert.Equal(2, W.HarmonyColors.Count)

            ' Dragging the primary marker to the rim moves its peer with it.
            Dim Before = Changed
            Send(W, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 150, 0))
            Send(W, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 200, 100, 0))
            Send(W, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 200, 100, 0))
            ' (200,100) is 100 pixels right of centre: angle 0 on the rim, so hue 0 and saturation
            ' 1. The complement follows to 180.
            Assert.Equal({0.0, 1.0}, {W.Hue, W.Saturation})
            Assert.Equal(180.0, Math.Round(W.HarmonyColors(1).ToHSV().H))
            Assert.True(Changed > Before)
        End Using
    End Sub

End Class
