Public Class ListBuilder

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Const DragFormatText As String = "ListBuilderItem"

    ''' <summary>
    ''' Set at the press that may start a drag and cleared after a drop. RemoveItemByText skips
    ''' it when it is Nothing.
    ''' </summary>
    Private _dragSourceList As ListBox = Nothing

    ''' <summary>
    ''' The box of SystemInformation.DragSize around the press; the drag starts once the pointer
    ''' leaves it, so a double-click still arrives. Empty when no drag is pending.
    ''' </summary>
    Private _dragFrom As Rectangle = Rectangle.Empty

    ' Populates both lists at once.
    Public Sub SetLists(Available As IEnumerable(Of String), Chosen As IEnumerable(Of String))
        lst_Available.Items.Clear()
        lst_Chosen.Items.Clear()
        ' Chosen keeps the caller's order. Available sorts itself, so its input order does not
        ' matter. Duplicates are not checked.
        For Each Item As String In Chosen
            lst_Chosen.Items.Add(Item)
        Next
        For Each Item As String In Available
            lst_Available.Items.Add(Item)
        Next
    End Sub
    Public ReadOnly Property ChosenItems As List(Of String)
        Get
            ' Builds a new list on every call, so changes to it do not reach the control.
            Return lst_Chosen.Items.Cast(Of Object).Select(Function(O) O.ToString).ToList
        End Get
    End Property
    Public ReadOnly Property AvailableItems As List(Of String)
        Get
            Return lst_Available.Items.Cast(Of Object).Select(Function(O) O.ToString).ToList
        End Get
    End Property

#Region "Move Buttons"

    Private Sub cmd_MoveRight_Click(Sender As Object, E As EventArgs) _
        Handles cmd_MoveRight.Click
        TransferSelected(lst_Available, lst_Chosen)
    End Sub

    Private Sub cmd_MoveLeft_Click(Sender As Object, E As EventArgs) _
        Handles cmd_MoveLeft.Click
        TransferSelected(lst_Chosen, lst_Available)
    End Sub

    Private Sub cmd_MoveUp_Click(Sender As Object, E As EventArgs) _
        Handles cmd_MoveUp.Click
        MoveSelectedItem(lst_Chosen, -1)
    End Sub

    Private Sub cmd_MoveDown_Click(Sender As Object, E As EventArgs) _
        Handles cmd_MoveDown.Click
        MoveSelectedItem(lst_Chosen, 1)
    End Sub

#End Region

#Region "Custom Item Entry"

    Private Sub cmd_Add_Click(Sender As Object, E As EventArgs) _
        Handles cmd_Add.Click
        Dim NewText As String = txt_Custom.Text.Trim()
        ' Empty or whitespace-only input is ignored and the box is not cleared.
        If NewText.Length = 0 Then Return
        ' Silently ignore if already chosen (case-insensitive).
        If lst_Chosen.Items.Cast(Of Object).Any(Function(O) O.ToString.Equals(NewText, StringComparison.OrdinalIgnoreCase)) Then
            ' The typed text stays in the box so the user sees it was not added.
            Return
        End If
        If lst_Available.Items.Cast(Of Object).Any(Function(O) O.ToString.Equals(NewText, StringComparison.OrdinalIgnoreCase)) Then
            Dim Idx As Integer = FindItem(lst_Available, NewText)
            If Idx >= 0 Then
                lst_Available.Items.RemoveAt(Idx)
                ' The typed casing is added, not the casing of the removed Available entry.
                lst_Chosen.Items.Add(NewText)
            End If
        Else
            lst_Chosen.Items.Add(NewText)
        End If
        txt_Custom.Clear()
    End Sub

    Private Sub txt_Custom_KeyDown(Sender As Object, E As KeyEventArgs) _
        Handles txt_Custom.KeyDown
        If E.KeyCode = Keys.Enter Then
            cmd_Add_Click(Sender, EventArgs.Empty)
            ' Stops Enter from being passed on to the text box after the add.
            E.SuppressKeyPress = True
        End If
    End Sub

#End Region

#Region "Drag and Drop"

    ' Double-click: transfer selected item
    Private Sub lst_Available_DoubleClick(Sender As Object, E As EventArgs) _
        Handles lst_Available.DoubleClick
        TransferSelected(lst_Available, lst_Chosen)
    End Sub

    Private Sub lst_Chosen_DoubleClick(Sender As Object, E As EventArgs) _
      Handles lst_Chosen.DoubleClick
        TransferSelected(lst_Chosen, lst_Available)
    End Sub

    ' Mouse-down: begin drag only on left-button press over a valid item.
    Private Sub lst_Available_MouseDown(Sender As Object, E As MouseEventArgs) _
       Handles lst_Available.MouseDown
        BeginDragFromList(lst_Available, E)
    End Sub

    Private Sub lst_Chosen_MouseDown(Sender As Object, E As MouseEventArgs) _
        Handles lst_Chosen.MouseDown
        BeginDragFromList(lst_Chosen, E)
    End Sub

    ' DragEnter: accept text drops as a move.
    Private Sub lst_Available_DragEnter(Sender As Object, E As DragEventArgs) _
        Handles lst_Available.DragEnter
        If E.Data.GetDataPresent(DataFormats.Text) Then E.Effect = DragDropEffects.Move
    End Sub

    Private Sub lst_Chosen_DragEnter(Sender As Object, E As DragEventArgs) _
        Handles lst_Chosen.DragEnter
        If E.Data.GetDataPresent(DataFormats.Text) Then E.Effect = DragDropEffects.Move
    End Sub

    ' DragDrop on Available: remove from source, add to Available.
    ' Dropping back onto the same list is a no-op (source == target).
    Private Sub lst_Available_DragDrop(Sender As Object, E As DragEventArgs) _
        Handles lst_Available.DragDrop
        Dim DroppedText As String = E.Data.GetData(DataFormats.Text).ToString()
        If _dragSourceList Is lst_Available Then
            ' Dropped back where it came from, the drag is over, so a later drop from outside has no source here.
            _dragSourceList = Nothing
            Return
        End If
        RemoveItemByText(_dragSourceList, DroppedText)
        ' Available is sorted, so the entry takes its sorted place.
        lst_Available.Items.Add(DroppedText)
        _dragSourceList = Nothing
    End Sub

    ' DragDrop on Chosen: handle insert-at-position for both intra-list
    ' reordering and cross-list moves.
    Private Sub lst_Chosen_DragDrop(Sender As Object, E As DragEventArgs) _
     Handles lst_Chosen.DragDrop
        Dim DroppedText As String = E.Data.GetData(DataFormats.Text).ToString()
        ' DragEventArgs gives screen coordinates, so they must be converted before hit-testing.
        ' IndexFromPoint returns -1 when the drop lands below the last entry.
        Dim DropPoint As Point = lst_Chosen.PointToClient(New Point(E.X, E.Y))
        Dim InsertAt As Integer = lst_Chosen.IndexFromPoint(DropPoint)

        ' The drag data holds only text, so the source list is known only from _dragSourceList.
        ' Nothing means the text came from outside this control.
        If _dragSourceList Is lst_Chosen Then
            ' Intra-list reorder: move the item to the drop position.
            Dim FromIdx As Integer = FindItem(lst_Chosen, DroppedText)
            ' A drop below the last entry (-1) does not reorder.
            If FromIdx >= 0 AndAlso InsertAt >= 0 AndAlso FromIdx <> InsertAt Then
                lst_Chosen.Items.RemoveAt(FromIdx)
                ' Example: [A,B,C,D,E], dragging B onto D removes index 1 and inserts at 3, giving
                ' [A,C,D,B,E]. A downward drag lands after the target entry.
                If InsertAt > lst_Chosen.Items.Count Then InsertAt = lst_Chosen.Items.Count
                lst_Chosen.Items.Insert(InsertAt, DroppedText)
                lst_Chosen.SelectedIndex = InsertAt
            End If
        Else
            ' Cross-list move: remove from source, insert here.
            RemoveItemByText(_dragSourceList, DroppedText)
            ' Inserts before the entry under the pointer. Below the last entry it appends.
            If InsertAt >= 0 Then
                lst_Chosen.Items.Insert(InsertAt, DroppedText)
                lst_Chosen.SelectedIndex = InsertAt
            Else
                lst_Chosen.Items.Add(DroppedText)
                lst_Chosen.SelectedIndex = lst_Chosen.Items.Count - 1
            End If
        End If

        _dragSourceList = Nothing
    End Sub

    ' Validates the mouse-down target and readies a drag operation.
    Private Sub BeginDragFromList(Source As ListBox, E As MouseEventArgs)
        _dragFrom = Rectangle.Empty
        If E.Button <> MouseButtons.Left Then Return
        Dim ItemIndex As Integer = Source.IndexFromPoint(E.Location)
        If ItemIndex < 0 Then Return
        _dragSourceList = Source
        _dragFrom = New Rectangle(E.X - SystemInformation.DragSize.Width \ 2, E.Y - SystemInformation.DragSize.Height \ 2, SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
    End Sub

    ' Begins the drag of the pressed item once the pointer has moved past the drag box.
    Private Sub List_MouseMove(Sender As Object, E As MouseEventArgs) Handles lst_Available.MouseMove, lst_Chosen.MouseMove
        If E.Button <> MouseButtons.Left OrElse _dragFrom.IsEmpty OrElse _dragFrom.Contains(E.Location) Then Return
        Dim ItemIndex As Integer = _dragSourceList.IndexFromPoint(_dragFrom.X + _dragFrom.Width \ 2, _dragFrom.Y + _dragFrom.Height \ 2)
        _dragFrom = Rectangle.Empty
        ' DoDragDrop returns only when the drag ends.
        If ItemIndex >= 0 Then _dragSourceList.DoDragDrop(_dragSourceList.Items(ItemIndex).ToString(), DragDropEffects.Move)
    End Sub

#End Region

#Region "Helper Methods"

    ' Moves the selected item from Source to Target and selects it in Target.
    Private Sub TransferSelected(Source As ListBox, Target As ListBox)
        If Source.SelectedIndex < 0 Then Return
        Dim Text As String = Source.SelectedItem.ToString()
        Dim Idx As Integer = Source.SelectedIndex
        Source.Items.RemoveAt(Idx)
        Target.Items.Add(Text)
        Target.SelectedIndex = Target.Items.IndexOf(Text)
        ' Keep the source selection nearby.
        If Source.Items.Count > 0 Then
            ' Example: removing index 4 of 5 leaves 4 entries, so index 3 is selected.
            Source.SelectedIndex = Math.Min(Idx, Source.Items.Count - 1)
        End If
    End Sub

    ' Moves the selected item within Lst by Offset positions (-1 = up, +1 = down).
    Private Sub MoveSelectedItem(Lst As ListBox, Offset As Integer)
        Dim Idx As Integer = Lst.SelectedIndex
        If Idx < 0 Then Return
        Dim NewIdx As Integer = Idx + Offset
        ' Up on the first entry or down on the last does nothing.
        If NewIdx < 0 OrElse NewIdx >= Lst.Items.Count Then Return
        Dim Item = Lst.Items(Idx)
        Lst.Items.RemoveAt(Idx)
        Lst.Items.Insert(NewIdx, Item)
        ' RemoveAt drops the selection, so it is set again on the moved entry.
        Lst.SelectedIndex = NewIdx
    End Sub

    ' Returns the zero-based index of the first item in Lst whose text matches Text (case-insensitive),
    ' or -1 if not found.
    Private Function FindItem(Lst As ListBox, Text As String) As Integer
        For Idx As Integer = 0 To Lst.Items.Count - 1
            If Lst.Items(Idx).ToString().Equals(Text, StringComparison.OrdinalIgnoreCase) Then
                Return Idx
            End If
        Next
        Return -1
    End Function

    ' Removes the first item whose text matches Text from Lst (no-op if not found).
    Private Sub RemoveItemByText(Lst As ListBox, Text As String)
        ' Nothing when the dropped text did not come from either list.
        If Lst Is Nothing Then Return
        Dim Idx As Integer = FindItem(Lst, Text)
        If Idx >= 0 Then Lst.Items.RemoveAt(Idx)
    End Sub

#End Region

End Class
