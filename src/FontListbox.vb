' Shows fonts as an owner-drawn list with one row per font and style, each row painting the font's
' display name in bold above a sample line drawn with that font. LoadFonts fills the list from a
' FontFileList and stores each item's style in its Tag. Selecting a row raises FontSelected with
' the item and then copies the Tag back into the item's FontStyle. Dragging the selected row out
' of the small box around the press point starts a copy drag that carries the FontFileInfo itself.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class FontListbox
    Inherits UserControl

    Private MyFonts As FontFileList

    Private MySampleText As String = "AaBbCc The quick brown fox"

    Public Event FontSelected(Font As FontFileInfo)


    <Browsable(True)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SampleText As String
        Get
            Return MySampleText
        End Get
        Set(value As String)
            MySampleText = value
            ' Only the list is repainted, because the sample text is read in DrawItem rather than
            ' stored per item.
            lst_Fonts.Invalidate()
        End Set
    End Property


    Public Sub LoadFonts(fonts As FontFileList)
        MyFonts = fonts
        lst_Fonts.Items.Clear()
        For Each Font As FontFileInfo In fonts
            ' Each available style adds its own entry for that style, so a font with no styles is
            ' not listed.
            For Each style In Font.AvailableStyles
                ' Add returns the new item's index, which is used at once to reach that item and
                ' store its style in Tag, to be read back on selection.
                lst_Fonts.Items(lst_Fonts.Items.Add(New FontFileInfo(Font.FullPath, style))).tag = style
            Next
        Next

    End Sub

    ReadOnly Property SelectedItem As FontFileInfo
        Get
            Return TryCast(lst_Fonts.SelectedItem, FontFileInfo)
        End Get
    End Property

    Private DragFrom As Rectangle

    Private Sub lst_Fonts_MouseDown(sender As Object, e As MouseEventArgs) Handles lst_Fonts.MouseDown
        ' The drag starts only once the pointer leaves this box with the button held, so a plain
        ' click still selects (a drag begun here swallows the click and its selection).
        DragFrom = New Rectangle(e.Location - New Size(SystemInformation.DragSize.Width \ 2, SystemInformation.DragSize.Height \ 2), SystemInformation.DragSize)
    End Sub

    Private Sub lst_Fonts_MouseMove(sender As Object, e As MouseEventArgs) Handles lst_Fonts.MouseMove
        ' Nothing happens until the left button is held and the pointer has left the DragFrom box
        ' set on press.
        If e.Button <> MouseButtons.Left OrElse DragFrom.Contains(e.Location) Then Exit Sub
        ' The dragged row is the selected one, which is not necessarily the row under the pointer.
        Dim index As Integer = lst_Fonts.SelectedIndex


        If index >= 0 Then
            Dim itemDto As FontFileInfo = CType(lst_Fonts.Items(index), FontFileInfo)


            ' We pass the DTO object itself as the data payload
            Me.DoDragDrop(itemDto, DragDropEffects.Copy)
        End If
    End Sub


    Private Sub lstFonts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_Fonts.SelectedIndexChanged
        Dim info As FontFileInfo = TryCast(lst_Fonts.SelectedItem, FontFileInfo)
        If info IsNot Nothing Then
            RaiseEvent FontSelected(info)
            ' This runs after FontSelected is raised, so handlers see the FontStyle the item held
            ' before this assignment.
            info.FontStyle = lst_Fonts.Items(lst_Fonts.SelectedIndex).Tag
        End If
    End Sub

    Public ReadOnly Property SelectedFontInfo As FontFileInfo
        Get
            Return lst_Fonts.SelectedItem
        End Get
    End Property

    ' ------------------------------
    ' Measure item height
    ' ------------------------------
    Private Sub lstFonts_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles lst_Fonts.MeasureItem
        If e.Index < 0 Then Exit Sub
        e.ItemHeight = 40 ' enough space for title + sample
    End Sub

    ' ------------------------------
    ' Draw item
    ' ------------------------------
    Private Sub lstFonts_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lst_Fonts.DrawItem
        If e.Index < 0 Then Exit Sub

        Dim g As Graphics = e.Graphics
        Dim info As FontFileInfo = CType(lst_Fonts.Items(e.Index), FontFileInfo)

        e.DrawBackground()

        Dim y As Integer = e.Bounds.Top + 2

        ' Title
        Using titleFont As New Font("Segoe UI", 10, FontStyle.Bold)
            g.DrawString(info.DisplayName, titleFont, Brushes.Black, e.Bounds.Left + 4, y)
        End Using

        ' The sample starts 18 pixels below the title's top, at Bounds.Top + 20, inside the
        ' 40-pixel row height.
        y += 18

        ' Sample text
        Using previewFont As Font = info.GetPreviewFont(14, info.FontStyle)
            g.DrawString(MySampleText, previewFont, Brushes.Gray, e.Bounds.Left + 8, y)
        End Using

        e.DrawFocusRectangle()
    End Sub

End Class
