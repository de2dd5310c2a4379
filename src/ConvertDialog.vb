' Shows a modal dialog that asks where and how to convert one picture file, and hands the answers
' back as a Choice. Ask builds the dialog from a source path, and the constructor fills the kind
' list from PictureConvert.Kinds and suggests a target name beside the source. KindChanged and
' Browsed keep the kind, quality state and target name in step. OnFormClosing checks and
' normalises the name before the dialog may close with OK, so Ask reads the final target straight
' from the text box.
Imports System.ComponentModel

<DesignerCategory("Code")>
Public Class ConvertDialog : Inherits Form

    Private ReadOnly Source As String

    Private ReadOnly Kinds As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    ''' <summary>
    ''' Quality stays within 10 to 100 and starts at PictureConvert.DefaultQuality.
    ''' </summary>
    Private ReadOnly Quality As New NumericUpDown() With {.Minimum = 10, .Maximum = 100, .Value = PictureConvert.DefaultQuality, .Width = 70}
    Private ReadOnly QualityNote As New Label() With {.AutoSize = True, .ForeColor = SystemColors.GrayText}
    Private ReadOnly Stripped As New CheckBox With {.Text = "Drop the metadata (camera, date, location)", .AutoSize = True}
    Private ReadOnly Where As New TextBox() With {.Width = 360}
    Private ReadOnly Browse As New Button() With {.Text = "Browse...", .AutoSize = True}
    Private ReadOnly Go As New Button() With {.Text = "Convert", .DialogResult = DialogResult.OK, .AutoSize = True}
    Private ReadOnly Leave As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
    ''' <summary>
    ''' True while the target name is still the suggested one, so a kind change rewrites it. Typing
    ''' in the box or picking a file through Browse turns it off for good.
    ''' </summary>
    Private NameFollows As Boolean = True

    Private Sub New(NewSource As String)
        Source = NewSource
        Text = "Convert " & System.IO.Path.GetFileName(Source)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font

        ClientSize = New Size(560, 210)
        AcceptButton = Go
        CancelButton = Leave

        Dim Body As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 3, .RowCount = 5}
        Body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        For Each K As PictureConvert.Kind In PictureConvert.Kinds
            Kinds.Items.Add(K)
        Next K

        ' The list holds Kind objects and shows each one's Caption property.
        Kinds.DisplayMember = "Caption"

        Dim Current As PictureConvert.Kind = PictureConvert.KindOf(Source)
        ' A source whose kind KindOf cannot tell (it returns Nothing) starts on the first listed
        ' kind.
        Kinds.SelectedItem = If(Current, PictureConvert.Kinds(0))

        Body.Controls.Add(New Label() With {.Text = "Kind:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
        Body.Controls.Add(Kinds, 1, 0)

        Dim QualityRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        QualityRow.Controls.Add(Quality)
        QualityRow.Controls.Add(QualityNote)
        QualityNote.Margin = New Padding(8, 6, 0, 0)
        Body.Controls.Add(New Label() With {.Text = "Quality:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
        Body.Controls.Add(QualityRow, 1, 1)

        Body.Controls.Add(Stripped, 1, 2)

        Body.Controls.Add(New Label() With {.Text = "Save as:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 3)
        Where.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Body.Controls.Add(Where, 1, 3)
        Body.Controls.Add(Browse, 2, 3)

        ' Right-to-left flow puts Leave, added first, at the far right and Go to its left.
        Dim Cells As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right}
        Cells.Controls.Add(Leave)
        Cells.Controls.Add(Go)
        Body.Controls.Add(Cells, 1, 4)
        Body.SetColumnSpan(Cells, 2)

        Controls.Add(Body)

        AddHandler Kinds.SelectedIndexChanged, Sub() KindChanged()
        AddHandler Where.TextChanged, Sub()
                                          ' Only text typed while the box has focus counts as the
                                          ' user's own name. The assignment in KindChanged does
                                          ' not clear the flag, unless the box happens to have
                                          ' focus at that moment.
                                          If Where.Focused Then NameFollows = False
                                      End Sub
        AddHandler Browse.Click, Sub() Browsed()

        ' Setting SelectedItem above ran before this handler was attached, so this call sets the
        ' first quality state and suggested name.
        KindChanged()
    End Sub

    Private ReadOnly Property Chosen As PictureConvert.Kind
        Get
            ' Nothing when no item is selected.
            Return TryCast(Kinds.SelectedItem, PictureConvert.Kind)
        End Get
    End Property

    Private Sub KindChanged()
        Dim K As PictureConvert.Kind = Chosen
        If K Is Nothing Then Return

        Quality.Enabled = K.Lossy
        QualityNote.Text = If(K.Lossy, "10 smallest, 100 best", K.Caption & " loses nothing; quality does not apply")

        If NameFollows Then Where.Text = PictureConvert.Beside(Source, K)
    End Sub

    Private Sub Browsed()
        ' OverwritePrompt is off because OnFormClosing asks about overwriting itself, after it has
        ' fixed up the extension.
        Using Box As New SaveFileDialog() With {
            .Title = "Convert to",
            .InitialDirectory = System.IO.Path.GetDirectoryName(Where.Text),
            .FileName = System.IO.Path.GetFileName(Where.Text),
            .Filter = String.Join("|", PictureConvert.Kinds.Select(
                Function(K) K.Caption & " (*" & K.Extension & ")|*" & K.Extension)),
            .OverwritePrompt = False
        }
            Dim Current As PictureConvert.Kind = Chosen
            ' FilterIndex counts from 1, so the kind at list index 0 selects filter 1.
            If Current IsNot Nothing Then Box.FilterIndex = PictureConvert.Kinds.IndexOf(Current) + 1
            If Box.ShowDialog(Me) <> DialogResult.OK Then Return

            NameFollows = False
            Where.Text = Box.FileName
            Dim ByName As PictureConvert.Kind = PictureConvert.KindOf(Box.FileName)
            ' A picked name whose extension maps to a kind switches the list to that kind.
            ' NameFollows is already False, so KindChanged keeps the picked name.
            If ByName IsNot Nothing Then Kinds.SelectedItem = ByName
        End Using
    End Sub

    ''' <summary>
    ''' Runs for every close. Only an OK close is checked, and setting e.Cancel keeps the dialog
    ''' open.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        If DialogResult <> DialogResult.OK Then Return
        Dim K As PictureConvert.Kind = Chosen
        Dim Name As String = Where.Text.Trim()
        ' No kind or a blank name keeps the dialog open without a message.
        If K Is Nothing OrElse Name = "" Then
            e.Cancel = True
            Return
        End If

        ' A name that KindOf cannot map to a kind gets the chosen kind's extension.
        If PictureConvert.KindOf(Name) Is Nothing Then Name = System.IO.Path.ChangeExtension(Name, K.Extension)
        ' Writing over the source itself is not asked about. Paths are compared without regard to
        ' case, so any other existing file needs a Yes, and No is the default button.
        If System.IO.File.Exists(Name) AndAlso Not String.Equals(Name, Source, StringComparison.OrdinalIgnoreCase) Then
            Dim Sure As DialogResult = MessageBox.Show(Me, System.IO.Path.GetFileName(Name) & " already exists." & vbCrLf & vbCrLf & "Overwrite it?",
                                                       "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If Sure <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
        End If

        ' The final name goes back into the box, which is where Ask reads it.
        Where.Text = Name
    End Sub

    ''' <summary>
    ''' Returns Nothing when the dialog closes without OK. The values are read before the Using
    ''' block disposes the dialog.
    ''' </summary>
    Public Shared Function Ask(Owner As IWin32Window, Source As String) As Choice
        Using Dialog As New ConvertDialog(Source)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing

            Return New Choice With {
                .Target = Dialog.Where.Text,
                .Quality = Convert.ToInt32(Dialog.Quality.Value),
                .Strip = Dialog.Stripped.Checked
            }
        End Using
    End Function

    ''' <summary>
    ''' Holds the target path, quality and strip choice that Ask reads from an accepted dialog.
    ''' </summary>
    Public NotInheritable Class Choice
        Public Target As String
        Public Quality As Integer
        Public Strip As Boolean

        Public Sub New()
        End Sub
    End Class

End Class
