''' <summary>Faults seen in a try, each failing before its mend.</summary>
Public Class SlipTests

    <Fact>
    Sub ShadowLabelCentresItsTextByDefault()
        ' White text on black; pixels whose green channel is above 200 count as text. Each pixel
        ' is numbered I = y * 150 + x.
        Dim L As New ShadowLabel With {.Text = "II", .BackColor = Color.Black, .ShadowOffset = 0, .Size = New Size(150, 40)}
        Using F As Form = Shown(L), B As New Bitmap(150, 40)
            L.DrawToBitmap(B, New Rectangle(0, 0, 150, 40))
            Dim Lit = Enumerable.Range(0, 150 * 40).Where(Function(I) B.GetPixel(I Mod 150, I \ 150).G > 200).ToList()
            Assert.NotEmpty(Lit)
            ' The mean x of the lit pixels has to lie near 75, half of 150. The mean y has to lie
            ' near 20, half of 40.
            Assert.InRange(Lit.Average(Function(I) I Mod 150), 65, 85)
            Assert.InRange(Lit.Average(Function(I) I \ 150), 14, 26)
        End Using
    End Sub

    <Fact>
    Sub SliderItemWithoutALabelShowsItsValue()
        Dim S As New Slider With {.Maximum = 4}
        S.Items.Add(New Slider.SliderItem(2))
        S.Value = 2
        ' With no label, the item's value 2 is shown as the text "2".
        Assert.Equal("2", S.ValueDisplay)
    End Sub

    <Fact>
    Sub FoldSectionFilledBeforeTheFormShowsFitsItsContent()
        Dim Box As New FoldBox With {.Dock = DockStyle.Fill}
        Using F As New Form()
            F.Controls.Add(Box)
            Dim One As FoldSection = Box.AddSection("One")
            One.Body.Controls.Add(New Button With {.Location = New Point(10, 6), .Size = New Size(80, 40)})
            F.Show()
            Application.DoEvents()
            ' The expected height is 24 + 46 + 8. The 46 is the button's bottom edge, 6 + 40, so
            ' the section has to grow to its content even though it was filled before the form was
            ' shown.
            Assert.Equal(24 + 46 + 8, One.Height)
        End Using
    End Sub

    <Fact>
    Sub ListBuilderSelectsTheItemMovedIntoTheSortedList()
        Dim B As New ListBuilder()
        Using F As Form = Shown(B, 700, 200)
            B.SetLists({"Apple", "Cherry"}, {"Banana"})
            Dim Lists As ListBox() = B.Controls.OfType(Of ListBox)().OrderBy(Function(L) L.Left).ToArray()
            Lists(1).SelectedIndex = 0
            ' The < button moves the right list's selected item into the left list. Banana lands
            ' between Apple and Cherry, and it has to be the item selected there.
            B.Controls.OfType(Of Button)().Single(Function(C) C.Text = "<").PerformClick()
            Assert.Equal("Banana", Lists(0).SelectedItem)
        End Using
    End Sub

    <Fact>
    Sub SuperImagesSavesARealIcon()
        Dim Ico As String = Path.Combine(Scratch(), "a.ico")
        Using B As New Bitmap(48, 48)
            Using G As Graphics = Graphics.FromImage(B) : G.Clear(Color.Navy) : End Using
            SuperImages.SaveAsIcon(B, Ico)
        End Using
        ' An icon file begins with a reserved zero word and then type 1, each a little-endian
        ' 16-bit value.
        Assert.Equal({0, 0, 1, 0}, File.ReadAllBytes(Ico).Take(4).Select(Function(X) CInt(X)).ToArray())
        Using I As New Icon(Ico), Back As Bitmap = I.ToBitmap()
            Assert.Equal(48, I.Width)
            ' The centre pixel reads back as the navy fill, so the saved image is the picture
            ' itself.
            Assert.Equal(Color.Navy.ToArgb(), Back.GetPixel(24, 24).ToArgb())
        End Using
    End Sub

End Class
