''' <summary>
''' Drives each custom WinForms control the way a user would: it is shown on a form, then clicked,
''' keyed or fed mouse events through its protected handlers via ColorTests.Send, and its size,
''' value, pixels and raised events are checked. Every test builds its own control, so nothing
''' carries between tests. The grip drags also set the real Cursor.Position before each sent event,
''' so the screen pointer and the event coordinates move by the same 50 pixels.
''' </summary>
Public Class PanelTests

    Private Shared Function Send(ByVal C As Object, ByVal Name As String, ParamArray Args() As Object) As Object
        Return ColorTests.Send(C, Name, Args)
    End Function

    Private Shared Function Mouse(ByVal X As Integer, ByVal Y As Integer) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
    End Function

    <Fact>
    Sub SlideBoxOpensTogglesCollapsesAndResizes()
        Dim Box As New SlideBox
        Dim Changes As Integer = 0, Resized As Integer = 0
        AddHandler Box.SelectionChanged, Sub() Changes += 1
        AddHandler Box.Resized, Sub() Resized += 1
        Using F As Form = Shown(Box, 800, 400)
            For Each Caption In {"One", "Two", "Three"}
                Box.AddPanel(Caption)
            Next
            Assert.Equal({0}, Box.OpenIndices.ToArray())
            ' One open panel makes the box 310 wide, two make it 470, and a collapsed box is 30
            ' wide.
            Assert.Equal(310, Box.Width)

            Box.ToggleOpen(2)
            Application.DoEvents()
            Assert.Equal({0, 2}, Box.OpenIndices.ToArray())
            Assert.Equal(470, Box.Width)
            Assert.Equal({True, False, True}, Box.Panels.Select(Function(P) P.Visible).ToArray())
            Assert.True(Box.Panels(0).Left < Box.Panels(2).Left)

            ' OpenOnly ignores the repeated 1 and the out-of-range 9.
            Box.OpenOnly({1, 1, 9})
            Assert.Equal({1}, Box.OpenIndices.ToArray())
            ' A click on the sole open tab collapses; a click on another opens it alone.
            Dim Strip = Box.Controls.OfType(Of Panel).First(Function(P) P.Width = 20)
            ColorTests.Click(Strip.Controls(1), 2, 2)
            Assert.True(Box.IsCollapsed)
            Assert.Equal(30, Box.Width)
            ColorTests.Click(Strip.Controls(2), 2, 2)
            Assert.Equal(2, Box.SelectedIndex)

            Dim Grip = Box.Controls.OfType(Of Panel).First(Function(P) P.Width = 10)
            Cursor.Position = New Point(300, 200)
            Send(Grip, "OnMouseDown", Mouse(1, 1))
            Cursor.Position = New Point(350, 200)
            Send(Grip, "OnMouseMove", Mouse(51, 1))
            Send(Grip, "OnMouseUp", Mouse(51, 1))
            ' One down, move and up sequence raises Resized once, and the 50-pixel move shows up
            ' as a PanelExtent of 330.
            Assert.Equal(1, Resized)
            Assert.Equal(330, Box.PanelExtent)

            Box.AllowCollapse = False
            Box.Collapse()
            Assert.Equal(2, Box.SelectedIndex)
            ' Collapse does nothing while AllowCollapse is off, so the selection stays at 2 and no
            ' further SelectionChanged is counted.
            Assert.Equal(5, Changes)

            ' With two panels open, the grip drag widens the box by the pointer's move.
            Box.ToggleOpen(0)
            Cursor.Position = New Point(300, 200)
            Send(Grip, "OnMouseDown", Mouse(1, 1))
            Cursor.Position = New Point(350, 200)
            Send(Grip, "OnMouseMove", Mouse(51, 1))
            Send(Grip, "OnMouseUp", Mouse(51, 1))
            Assert.Equal(520, Box.Width)
        End Using
    End Sub

    <Fact>
    Sub GlassScrollBarClampsPagesAndDrags()
        Dim Bar As New GlassScrollBar With {.Size = New Size(12, 200)}
        Dim Changes As Integer = 0
        AddHandler Bar.ValueChanged, Sub() Changes += 1
        Using F As Form = Shown(Bar)
            Bar.Value = 200
            ' The highest reachable value is 91 here and 81 once LargeChange is 20, so the cap
            ' drops by one for each unit added to LargeChange.
            Assert.Equal(91, Bar.Value)
            Bar.Value = 91
            Bar.Value = 0
            Assert.Equal(2, Changes)
            ColorTests.Click(Bar, 6, 150)
            ' A click below the thumb pages down by LargeChange, 0 to 10; the click above it pages
            ' back to 0.
            Assert.Equal(10, Bar.Value)
            ColorTests.Click(Bar, 6, 5)
            Assert.Equal(0, Bar.Value)

            Send(Bar, "OnMouseDown", Mouse(6, 10))
            Send(Bar, "OnMouseMove", Mouse(6, 190))
            Send(Bar, "OnMouseUp", Mouse(6, 190))
            Assert.Equal(91, Bar.Value)
            Bar.SmallChange = 3
            Bar.Nudge(-2)
            ' Nudge counts in SmallChange steps: -2 times 3 takes 91 to 85, and raising
            ' LargeChange next pulls 85 down to the new cap of 81.
            Assert.Equal(85, Bar.Value)
            Bar.LargeChange = 20
            Assert.Equal(81, Bar.Value)
        End Using
    End Sub

    <Fact>
    Sub PieChartDrawsSlicesAndWritesItsLegend()
        Dim Chart As New PieChart
        Chart.Add(Color.Gold, "Gold", 3)
        Chart.Add(Color.Silver, "Silver", 1)
        Using Pic As Bitmap = Chart.Image(New Size(100, 100))
            Assert.Equal(Color.Gold.ToArgb(), Pic.GetPixel(90, 55).ToArgb())
            Assert.Equal(Color.Silver.ToArgb(), Pic.GetPixel(75, 25).ToArgb())
            Assert.Equal(0, Pic.GetPixel(1, 1).A)
        End Using
        ' Each share is a percentage of the total: 3 of 4 is 75% and 1 of 4 is 25%; a chart with
        ' no slices writes an empty legend.
        Assert.Equal("Gold: 75%; Silver: 25%", Chart.ToString())
        Assert.Equal("", New PieChart().ToString())
    End Sub

    <Fact>
    Sub RingGaugeFillsItsShareOfTheRing()
        Dim Gauge As New RingGauge With {.Value = 30}
        Using F As Form = Shown(Gauge), Pic As New Bitmap(120, 120)
            Gauge.DrawToBitmap(Pic, New Rectangle(0, 0, 120, 120))
            ' With Value 30, the upper-right point lies in the filled share and the left-edge
            ' point in the bare track.
            Assert.Equal(Gauge.RingColor.ToArgb(), Pic.GetPixel(97, 23).ToArgb())
            Assert.Equal(Gauge.TrackColor.ToArgb(), Pic.GetPixel(8, 60).ToArgb())
        End Using
        Gauge.SetRange(100, 0, 25)
        Assert.Equal(0.75, Gauge.Fraction)
        Gauge.Value = 150
        Assert.Equal(0.0, Gauge.Fraction)
    End Sub

    <Fact>
    Sub RailReportsClicksAndDragsOnlyWhenSliding()
        Dim R As New Rail With {.Size = New Size(200, 20)}
        Dim Moves As New List(Of Single)
        AddHandler R.Moved, Sub(Fr) Moves.Add(Fr)
        Using F As Form = Shown(R)
            ColorTests.Click(R, 50, 10)
            Send(R, "OnMouseMove", Mouse(120, 10))
            R.Slides = True
            Send(R, "OnMouseDown", Mouse(100, 10))
            Send(R, "OnMouseMove", Mouse(300, 10))
            Send(R, "OnMouseUp", Mouse(300, 10))
            Send(R, "OnMouseMove", Mouse(20, 10))
            ' The click at 50 of 200 reports 0.25 and the move without Slides reports nothing;
            ' with Slides the press at 100 reports 0.5, the drag to 300 is clamped to 1.0, and the
            ' move after the release reports nothing.
            Assert.Equal({0.25F, 0.5F, 1.0F}, Moves.ToArray())
            Assert.Equal(0.0F, R.Fraction)
        End Using
    End Sub

    <Fact>
    Sub BetterTextboxPastesClipboardTextOverTheSelection()
        Dim T As New BetterTextbox With {.Text = "Hello World"}
        Using F As Form = Shown(T)
            T.Select(6, 5)
            Clipboard.SetText("There")
            ' ProcessCmdKey returns True for Ctrl+V, so the key is handled there; "There" replaces
            ' the selected "World" and the caret lands after it at 11.
            Assert.True(CBool(Send(T, "ProcessCmdKey", New Message(), Keys.Control Or Keys.V)))
            Assert.Equal("Hello There", T.Text)
            Assert.Equal(11, T.SelectionStart)
            ' A paste keeps to MaxLength, and a read-only box takes none.
            T.MaxLength = 13
            Send(T, "ProcessCmdKey", New Message(), Keys.Control Or Keys.V)
            ' With the caret at 11 and MaxLength 13, only the first two characters of "There" fit.
            Assert.Equal("Hello ThereTh", T.Text)
            T.ReadOnly = True
            T.SelectAll()
            Send(T, "ProcessCmdKey", New Message(), Keys.Control Or Keys.V)
            Assert.Equal("Hello ThereTh", T.Text)
        End Using
    End Sub

    <Fact>
    Sub OrientationGridRaisesChangedOnlyOnChangeAndClickedOnEveryClick()
        Dim G As New OrientationGrid
        Dim Changed As Integer = 0, Clicked As Integer = 0
        AddHandler G.OrientationChanged, Sub() Changed += 1
        AddHandler G.OrientationClicked, Sub() Clicked += 1
        Using F As Form = Shown(G)
            CType(G.Controls(8), Button).PerformClick()
            CType(G.Controls(8), Button).PerformClick()
            Assert.Equal(Orientations.BottomRight, G.Orientation)
            ' Clicking the already chosen BottomRight button again raises OrientationClicked but
            ' not OrientationChanged.
            Assert.Equal({1, 2}, {Changed, Clicked})
            ' The chosen button takes the grid's ForeColor as its BackColor; the others, such as
            ' Controls(4), do not.
            Assert.Equal(G.ForeColor.ToArgb(), G.Controls(8).BackColor.ToArgb())
            Assert.NotEqual(G.ForeColor.ToArgb(), G.Controls(4).BackColor.ToArgb())
        End Using
    End Sub

    <Fact>
    Sub WallpaperControlsShowTheAncestorsPictureTinted()
        Using Wall As New Bitmap(200, 100), F As New Form With {.StartPosition = FormStartPosition.Manual}
            Using G = Graphics.FromImage(Wall)
                G.Clear(Color.Red)
                G.FillRectangle(Brushes.Lime, 100, 0, 100, 100)
            End Using
            F.ClientSize = New Size(200, 100)
            F.BackgroundImage = Wall
            Dim Holder As New Panel With {.Bounds = New Rectangle(50, 0, 150, 100)}
            Dim Pane As New WallpaperPanel With {.Bounds = New Rectangle(40, 10, 40, 40), .BackColor = Color.Blue, .Translucent = True, .Opacity = 0}
            Dim List As New WallpaperListView With {.Bounds = New Rectangle(90, 50, 40, 40), .BackColor = Color.Blue, .Translucent = True, .Opacity = 0}
            Holder.Controls.Add(Pane)
            F.Controls.AddRange({Holder, List})
            F.Show()
            Application.DoEvents()
            WallpaperBackground.Reset()
            Using Pic As New Bitmap(40, 40), PG = Graphics.FromImage(Pic)
                Send(Pane, "OnPaintBackground", New PaintEventArgs(PG, New Rectangle(0, 0, 40, 40)))
                ' Pane sits at x 40 inside Holder at x 50, so its pixels 5 and 15 map to form x 95
                ' (red) and 105 (lime, which starts at 100).
                Assert.Equal({Color.Red.ToArgb(), Color.Lime.ToArgb()}, {Pic.GetPixel(5, 5).ToArgb(), Pic.GetPixel(15, 5).ToArgb()})
                Pane.Opacity = 50
                Send(Pane, "OnPaintBackground", New PaintEventArgs(PG, New Rectangle(0, 0, 40, 40)))
                Dim Tinted = Pic.GetPixel(5, 5)
                ' At Opacity 50 blue is laid half over red: half of 255 is 127.5, which comes out
                ' as 127 red and 128 blue.
                Assert.Equal({127, 0, 128}, {CInt(Tinted.R), CInt(Tinted.G), CInt(Tinted.B)})
            End Using
            Dim Slice = CType(List.BackgroundImage, Bitmap)
            ' List sits directly on the form at x 90, so the same two pixels of its background
            ' slice fall on red and lime.
            Assert.Equal({Color.Red.ToArgb(), Color.Lime.ToArgb()}, {Slice.GetPixel(5, 5).ToArgb(), Slice.GetPixel(15, 5).ToArgb()})
            List.Opacity = 100
            Assert.Equal(Color.Blue.ToArgb(), CType(List.BackgroundImage, Bitmap).GetPixel(5, 5).ToArgb())
        End Using
    End Sub

End Class
