''' <summary>The controls' jobs on a shown form: Slider, FoldBox, ShadowLabel, ListBuilder.</summary>
Public Class WidgetTests

    ''' <summary>Calls a control's protected On... handler, as Windows Forms does for real input.</summary>
    Friend Shared Sub Raise(ByVal Target As Control, ByVal Handler As String, ByVal E As EventArgs)
        ' GetMethod with Instance and NonPublic finds the protected handler by exact name; if no
        ' such method exists it returns Nothing and Invoke throws.
        Target.GetType().GetMethod(Handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Target, {E})
    End Sub

    ''' <summary>Real X pointer input through xdotool, with the form's events pumped meanwhile.</summary>
    Friend Shared Sub Pointer(ByVal Script As String)
        ' The loop pumps the form's message queue while xdotool runs, so the pointer input the
        ' form receives is handled during the script rather than after it.
        Using P As Process = Process.Start(New ProcessStartInfo("xdotool", Script) With {.UseShellExecute = False})
            While Not P.HasExited
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            End While
        End Using
        ' About 300 ms of further pumping after xdotool exits lets queued clicks, double-clicks
        ' and drag messages finish before the caller asserts.
        For I As Integer = 1 To 30
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    Friend Shared Function OnScreen(ByVal List As ListBox, ByVal Index As Integer) As String
        ' The point is 12 pixels right of and 5 below the item's top-left corner, inside the item,
        ' given in screen coordinates as "X Y" for xdotool's mousemove.
        Dim P As Point = List.PointToScreen(List.GetItemRectangle(Index).Location + New Size(12, 5))
        Return P.X & " " & P.Y
    End Function

    <Fact>
    Sub SliderMovesAcrossItemsByClickWheelAndKeys()
        Dim S As New Slider With {.Minimum = 0, .Maximum = 10, .Width = 200}
        S.Items.AddRange({New Slider.SliderItem(0, "Off"), New Slider.SliderItem(5, "Half"), New Slider.SliderItem(10, "Full")})
        Dim Seen As New List(Of String)
        ' Each ValueChanged records the displayed text, so Seen holds the values in the order they
        ' were reached.
        AddHandler S.ValueChanged, Sub() Seen.Add(S.ValueDisplay)
        Using F As Form = Shown(S)
            ' Near the right end of the track: snaps to the nearest item.
            Raise(S, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 170, 14, 0))
            Raise(S, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 170, 14, 0))
            ' A delta of -120 is one wheel notch down and takes the value from Full to Half.
            Raise(S, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
            ' &H100 is WM_KEYDOWN: Left steps Half to Off, then End jumps to Full.
            S.PreProcessMessage(Message.Create(S.Handle, &H100, New IntPtr(Keys.Left), IntPtr.Zero))
            S.PreProcessMessage(Message.Create(S.Handle, &H100, New IntPtr(Keys.End), IntPtr.Zero))
            S.Percentage = True
            ' Seen has four entries, so switching Percentage on raised no ValueChanged.
            Assert.Equal({"Full", "Half", "Off", "Full"}, Seen.ToArray())
            Assert.Equal("Full%", S.ValueDisplay)
        End Using
    End Sub

    <Fact>
    Sub FoldBoxFoldsASectionOnAHeaderClick()
        Dim Box As New FoldBox With {.Dock = DockStyle.Fill}
        Dim Toggles As Integer = 0
        AddHandler Box.SectionToggled, Sub() Toggles += 1
        Using F As Form = Shown(Box)
            Dim One As FoldSection = Box.AddSection("One")
            One.Body.Controls.Add(New Button With {.Location = New Point(10, 6), .Size = New Size(80, 40)})
            Dim Two As FoldSection = Box.AddSection("Two", False)
            ' The height is the 24-pixel header plus the button's bottom edge (6 + 40 = 46) plus
            ' 8.
            Assert.Equal(24 + 46 + 8, One.Height)
            Assert.Equal(24, Two.Height)
            Assert.Equal(0, Toggles)
            ' Besides Body the section has exactly one child, the header; Single throws otherwise.
            Dim Header As Control = One.Controls.Cast(Of Control)().Single(Function(C) C IsNot One.Body)
            Raise(Header, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Application.DoEvents()
            Assert.Equal(1, Toggles)
            Assert.False(One.Open)
            Assert.Equal(24, One.Height)
            ' With One folded to its header, Two stacks directly below it at 24.
            Assert.Equal(24, Two.Top)
            Raise(Header, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Assert.Equal(78, One.Height)
            ' "TWO" matches the caption "Two", so the match ignores case.
            Box.OpenOnly({"TWO"})
            Assert.Equal({"Two"}, Box.OpenCaptions.ToArray())
            ' Three toggles in all: two header clicks and one more from OpenOnly.
            Assert.Equal(3, Toggles)
        End Using
    End Sub

    <Fact>
    Sub ShadowLabelDrawsTextOverItsShadow()
        Dim L As New ShadowLabel With {.Text = "W", .BackColor = Color.Black, .ShadowColor = Color.Red, .ShadowOffset = 4, .TextAlign = ContentAlignment.TopLeft}
        Using F As Form = Shown(L), B As New Bitmap(L.Width, L.Height)
            L.DrawToBitmap(B, New Rectangle(Point.Empty, L.Size))
            Dim White = Enumerable.Range(0, B.Width * B.Height).Where(Function(I) B.GetPixel(I Mod B.Width, I \ B.Width).G > 200).ToList()
            ' Requiring low green keeps text pixels out of the red shadow set.
            Dim Red = Enumerable.Range(0, B.Width * B.Height).Where(Function(I) B.GetPixel(I Mod B.Width, I \ B.Width).R > 200 AndAlso B.GetPixel(I Mod B.Width, I \ B.Width).G < 60).ToList()
            Assert.NotEmpty(White)
            ' The shadow shows ShadowOffset pixels right of and below the text.
            Assert.InRange(Red.Min(Function(I) I Mod B.Width) - White.Min(Function(I) I Mod B.Width), 3, 5)
            Assert.InRange(Red.Min(Function(I) I \ B.Width) - White.Min(Function(I) I \ B.Width), 3, 5)
        End Using
    End Sub

    <Fact>
    Sub ListBuilderMovesItemsByButtonsEnterDoubleClickAndDrag()
        Dim B As New ListBuilder()
        Using F As Form = Shown(B, 700, 200)
            B.SetLists({"Cherry", "Apple", "Banana", "Fig"}, {"Zed"})
            ' Sorting by Left makes index 0 the left list and index 1 the right one.
            Dim Lists As ListBox() = B.Controls.OfType(Of ListBox)().OrderBy(Function(L) L.Left).ToArray()
            Dim Available As ListBox = Lists(0), Chosen As ListBox = Lists(1)
            Dim Press = Sub(Caption As String) B.Controls.OfType(Of Button)().Single(Function(C) C.Text = Caption).PerformClick()
            ' The available list comes back sorted even though it was set unsorted.
            Assert.Equal({"Apple", "Banana", "Cherry", "Fig"}, B.AvailableItems.ToArray())
            Available.SelectedItem = "Apple"
            Press(">")
            ' ">" appends Apple after Zed and "▲" moves it to the top.
            Press("▲")
            Assert.Equal({"Apple", "Zed"}, B.ChosenItems.ToArray())
            Dim Typed As TextBox = B.Controls.OfType(Of TextBox)().Single()
            Typed.Text = "fig"
            Raise(Typed, "OnKeyDown", New KeyEventArgs(Keys.Enter))
            Assert.Equal("", Typed.Text)
            ' Typed text is added as typed, in lower case, and the box is cleared.
            Assert.Equal({"Apple", "Zed", "fig"}, B.ChosenItems.ToArray())
            ' Double-click Banana, then drag Cherry onto the first chosen entry.
            Pointer("mousemove " & OnScreen(Available, 0) & " click --repeat 2 --delay 80 1")
            Assert.Equal({"Apple", "Zed", "fig", "Banana"}, B.ChosenItems.ToArray())
            Dim Target As String = OnScreen(Chosen, 0)
            ' The 20-pixel move after mousedown starts the drag; the 2-pixel nudge over the target
            ' gives a drag-over there before release.
            Pointer("mousemove " & OnScreen(Available, 0) & " mousedown 1 mousemove_relative 20 2 sleep 0.2 mousemove " & Target &
                    " sleep 0.2 mousemove_relative 2 0 sleep 0.2 mouseup 1")
            Assert.Equal({"Cherry", "Apple", "Zed", "fig", "Banana"}, B.ChosenItems.ToArray())
            ' The list ends empty, so adding "fig" also took Fig out of the available list.
            Assert.Empty(B.AvailableItems)
        End Using
    End Sub

End Class
