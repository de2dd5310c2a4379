Imports System.ComponentModel
Imports System.Windows.Forms

Public Class BetterTextbox
    Inherits TextBox

    Public Sub New()
        MyBase.New()
        Me.BorderStyle = BorderStyle.FixedSingle

        Dim cm As ContextMenuStrip = New ContextMenuStrip()
        AddHandler cm.Opening, AddressOf OnContextMenuOpening
        Me.ContextMenuStrip = cm
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef Msg As Message, ByVal KeyData As Keys) As Boolean
        ' Holding Shift or Alt too changes the value, so only plain Ctrl+V matches.
        Const CtrlV As Keys = Keys.Control Or Keys.V

        If KeyData = CtrlV Then
            If Clipboard.ContainsText(TextDataFormat.Text) Then
                PasteFromClipboard()
            End If
            ' Handled even without clipboard text, so Ctrl+V never reaches default handling.
            Return True
        End If

        Return MyBase.ProcessCmdKey(Msg, KeyData)
    End Function

    Private Sub PasteFromClipboard()
        ' A read-only box takes no paste, as with the default paste.
        If Me.ReadOnly Then Return
        Dim pasteText = Clipboard.GetText(TextDataFormat.Text)
        ' Kept to MaxLength, as the default paste keeps it: only what fits is inserted.
        Dim room = Math.Max(0, Me.MaxLength - (Me.TextLength - Me.SelectionLength))
        If pasteText.Length > room Then pasteText = pasteText.Substring(0, room)
        Dim selectionIndex = MyBase.SelectionStart
        Me.Text = Me.Text.Remove(selectionIndex, Me.SelectionLength).Insert(selectionIndex, pasteText)
        MyBase.SelectionStart = selectionIndex + pasteText.Length
        Me.SelectionLength = 0
    End Sub

    Private Sub OnContextMenuOpening(sender As Object, e As CancelEventArgs)
        Dim cm = DirectCast(sender, ContextMenuStrip)
        ' Rebuilt each opening so Paste follows the current clipboard and items never pile up.
        cm.Items.Clear()

        If Clipboard.ContainsText(TextDataFormat.Text) Then
            Dim pasteItem As New ToolStripMenuItem("Paste")
            AddHandler pasteItem.Click, Sub(s, ev) PasteFromClipboard()
            cm.Items.Add(pasteItem)
        End If

        ' Cancels rather than show an empty menu.
        If cm.Items.Count = 0 Then e.Cancel = True
    End Sub
End Class
