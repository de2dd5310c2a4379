' Shows what a film holds and lets the user choose the output container, whether picture and sound
' are copied or re-encoded, which embedded subtitles to keep, which subtitle files to add, and
' where to save, then runs the conversion. Ask describes the film before the form is built, shows
' the form modally and returns Written. Went turns the controls into Options through Asked and
' runs VideoConvert.Convert on a worker task, which reports percentages back to the progress bar.
' While Working is set, Cancel and closing the window only request a stop. Extracted writes ticked
' text subtitles to files and also sets Written.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Threading

''' <summary>The window where you ask to convert a film, and where the
''' work is done.</summary>
<DesignerCategory("Code")>
Public Class VideoConvertDialog
    Inherits Form

    Private ReadOnly Source As String
    ''' <summary>
    ''' Description of the film from VideoConvert.Describe; it may be Nothing, so every use checks
    ''' it first.
    ''' </summary>
    Private ReadOnly Told As VideoConvert.Description

    Private ReadOnly Streams As New ListBox With {.Height = 70, .IntegralHeight = False}
    Private ReadOnly Wrapper As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private ReadOnly VideoCopy As New RadioButton With {.Text = "Copy", .AutoSize = True, .Checked = True}
    Private ReadOnly VideoEncode As New RadioButton With {.Text = "Re-encode as", .AutoSize = True}
    Private ReadOnly VideoCodec As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    ''' <summary>
    ''' The value is sent as Options.Quality; the label beside it reads 16 as best and 32 as
    ''' smallest.
    ''' </summary>
    Private ReadOnly VideoQuality As New NumericUpDown With {.Minimum = 16, .Maximum = 32, .Value = 23, .Width = 55}
    Private ReadOnly AudioCopy As New RadioButton With {.Text = "Copy", .AutoSize = True, .Checked = True}
    Private ReadOnly AudioEncode As New RadioButton With {.Text = "Re-encode as", .AutoSize = True}
    Private ReadOnly AudioCodec As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    Private ReadOnly AudioKbps As New NumericUpDown With {.Minimum = 64, .Maximum = 512, .Increment = 32, .Value = 192, .Width = 60}
    ''' <summary>
    ''' Holds the film's subtitle streams as Stream_ objects, and a ticked one is kept. With no
    ''' streams it holds one placeholder string instead, which the OfType filters elsewhere skip.
    ''' </summary>
    Private ReadOnly Kept As New CheckedListBox With {.Height = 60, .IntegralHeight = False, .CheckOnClick = True}
    Private ReadOnly Added As New ListBox With {.Height = 44, .IntegralHeight = False}
    Private ReadOnly AddOne As New Button With {.Text = "Add file...", .AutoSize = True}
    Private ReadOnly Rename As New Button With {.Text = "Name...", .AutoSize = True}
    Private ReadOnly TakeOut As New Button With {.Text = "Extract ticked to .srt", .AutoSize = True}
    ''' <summary>
    ''' AddedFiles and AddedNames run in parallel: entry i of each matches line i of Added, and Take
    ''' and Renaming keep all three in step.
    ''' </summary>
    Private ReadOnly AddedFiles As New List(Of String)
    Private ReadOnly AddedNames As New List(Of String)
    ''' <summary>
    ''' New names for embedded subtitle streams, keyed by stream Index, passed on through Asked.
    ''' </summary>
    Private ReadOnly Renamed As New Dictionary(Of Integer, String)
    Private ReadOnly Where As New TextBox With {.Width = 380}
    Private ReadOnly Browse As New Button With {.Text = "Browse...", .AutoSize = True}
    Private ReadOnly Bar As New ProgressBar With {.Minimum = 0, .Maximum = 100, .Height = 14, .Visible = False}
    Private ReadOnly Go As New Button With {.Text = "Convert", .AutoSize = True}
    Private ReadOnly Leave As New Button With {.Text = "Cancel", .AutoSize = True, .DialogResult = DialogResult.Cancel}

    ''' <summary>
    ''' While True, choosing a container rewrites the save path. It turns False once the user types
    ''' in the path box or picks a file with Browse.
    ''' </summary>
    Private NameFollows As Boolean = True
    ''' <summary>
    ''' Not Nothing only while a conversion runs; Left_ and OnFormClosing use it to stop the work
    ''' instead of closing.
    ''' </summary>
    Private Working As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Set by a successful conversion or by any written subtitle file, and never cleared again.
    ''' </summary>
    Public ReadOnly Property Written As Boolean

    Private Sub New(ByVal NewSource As String, ByVal NewTold As VideoConvert.Description)
        Source = NewSource
        Told = NewTold
        Text = "Convert " & Path.GetFileName(Source)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(600, 520)
        CancelButton = Leave

        Dim Grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 2}
        Grid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Row counter, passed ByRef to Put so that each Put call takes the next row.
        Dim R = 0

        If Told IsNot Nothing Then
            For Each S In Told.Streams : Streams.Items.Add(S.Kind.ToString & ": " & S.ToString()) : Next
        End If
        Streams.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Put(Grid, R, "Holds:", Streams)

        For Each C In VideoConvert.Containers : Wrapper.Items.Add(C) : Next
        ' Starts with the container matching the film's own extension, or the first container when
        ' none matches.
        Wrapper.SelectedItem = If(VideoConvert.ContainerOf(Source), VideoConvert.Containers(0))
        Put(Grid, R, "Wrap in:", Wrapper)

        VideoCodec.Items.AddRange(New Object() {"H.264", "H.265"}) : VideoCodec.SelectedIndex = 0
        Dim Pic = Line_(VideoCopy, VideoEncode, VideoCodec,
            New Label With {.Text = "quality", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)}, VideoQuality,
            New Label With {.Text = "(16 best, 32 smallest)", .AutoSize = True, .ForeColor = SystemColors.GrayText, .Margin = New Padding(6, 6, 0, 0)})
        Put(Grid, R, "Picture:", Pic)

        AudioCodec.Items.AddRange(New Object() {"AAC", "Opus"}) : AudioCodec.SelectedIndex = 0
        Dim Snd = Line_(AudioCopy, AudioEncode, AudioCodec,
            New Label With {.Text = "at", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)}, AudioKbps,
            New Label With {.Text = "kbps", .AutoSize = True, .Margin = New Padding(4, 6, 0, 0)})
        Put(Grid, R, "Sound:", Snd)

        If Told IsNot Nothing Then
            For Each U In Told.Subtitles : Kept.Items.Add(U, True) : Next
        End If
        ' With no display member, each item is shown through its ToString, so Renaming reinserts
        ' an item to refresh its text.
        Kept.DisplayMember = ""
        Kept.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Dim SubGrid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Right, .Margin = New Padding(0)}
        SubGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : SubGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim Stack As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Margin = New Padding(0), .WrapContents = False}
        Stack.Controls.Add(TakeOut) : Stack.Controls.Add(Rename)
        SubGrid.Controls.Add(Kept, 0, 0) : SubGrid.Controls.Add(Stack, 1, 0)
        SubGrid.Controls.Add(Added, 0, 1) : SubGrid.Controls.Add(AddOne, 1, 1)
        Added.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Stack.Anchor = AnchorStyles.Top
        AddOne.Anchor = AnchorStyles.Top
        Put(Grid, R, "Subtitles:", SubGrid)
        ' Runs after the list is filled, so the placeholder only appears when the film has no
        ' subtitles or Told is Nothing, and the list is then disabled.
        If Kept.Items.Count = 0 Then
            TakeOut.Enabled = False
            Kept.Items.Add("(none in the film)", False) : Kept.Enabled = False
        End If

        Dim WhereGrid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Right, .Margin = New Padding(0)}
        WhereGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : WhereGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Where.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        WhereGrid.Controls.Add(Where, 0, 0) : WhereGrid.Controls.Add(Browse, 1, 0)
        Put(Grid, R, "Save as:", WhereGrid)

        Bar.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Put(Grid, R, "", Bar)
        Dim Set_ As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right, .Margin = New Padding(0)}
        Set_.Controls.Add(Leave) : Set_.Controls.Add(Go)
        Put(Grid, R, "", Set_)
        Controls.Add(Grid)

        AddHandler Wrapper.SelectedIndexChanged, Sub() WrapperChanged()
        AddHandler VideoCopy.CheckedChanged, Sub() Modes()
        AddHandler AudioCopy.CheckedChanged, Sub() Modes()
        ' Only typing while the box has focus counts, so the path set by WrapperChanged or Browsed
        ' does not stop the name from following the container.
        AddHandler Where.TextChanged, Sub() If Where.Focused Then NameFollows = False
        AddHandler Browse.Click, Sub() Browsed()
        AddHandler AddOne.Click, Sub() AddedOne()
        ' The form and the three lists all accept drops; Dragged decides whether a given drag is
        ' allowed.
        For Each Box As Control In New Control() {Me, Added, Kept, Streams}
            Box.AllowDrop = True
            AddHandler Box.DragEnter, AddressOf Dragged
            AddHandler Box.DragDrop, AddressOf Dropped
        Next
        AddHandler Rename.Click, Sub() Renaming()
        AddHandler Added.DoubleClick, Sub() Renaming()
        AddHandler Kept.DoubleClick, Sub() Renaming()
        AddHandler TakeOut.Click, Sub() Extracted()
        AddHandler Go.Click, Sub() Went()
        AddHandler Leave.Click, Sub() Left_()

        ' Run once by hand so the save path and the enabled state of the controls match the first
        ' container and the checked Copy buttons.
        WrapperChanged()
        Modes()
    End Sub

    Private Shared Function Line_(ByVal ParamArray Parts() As Control) As FlowLayoutPanel
        Dim Line As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        For Each P In Parts
            ' Radio buttons get their own margin so they line up with the labels and boxes on the
            ' same line.
            If TypeOf P Is RadioButton Then P.Margin = New Padding(0, 4, 8, 0)
            Line.Controls.Add(P)
        Next
        Return Line
    End Function

    ''' <summary>
    ''' Adds an auto-sized row with the caption in column 0 (skipped when empty) and the control in
    ''' column 1, then moves Row on by one.
    ''' </summary>
    Private Shared Sub Put(ByVal Grid As TableLayoutPanel, ByRef Row As Integer, ByVal Caption As String, ByVal What As Control)
        Grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        If Caption <> "" Then Grid.Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Margin = New Padding(0, 6, 8, 0)}, 0, Row)
        Grid.Controls.Add(What, 1, Row) : Row += 1
    End Sub

    Private ReadOnly Property Chosen As VideoConvert.Container
        Get
            ' Nothing when no container is selected.
            Return TryCast(Wrapper.SelectedItem, VideoConvert.Container)
        End Get
    End Property

    Private Sub WrapperChanged()
        Dim Here = Chosen
        If Here Is Nothing Then Exit Sub
        If NameFollows Then
            ' If only the extension changes, e.g. C:\v\a.mkv with .mkv, the name would be the film
            ' itself, so it becomes C:\v\a (converted).mkv instead.
            Dim Name = Path.ChangeExtension(Source, Here.Extension)
            If String.Equals(Name, Source, StringComparison.OrdinalIgnoreCase) Then Name = Path.Combine(Path.GetDirectoryName(Source), Path.GetFileNameWithoutExtension(Source) & " (converted)" & Here.Extension)
            Where.Text = Name
        End If
        ' An empty SubtitleCodec disables the kept list, the added list and the Add button; the
        ' kept list also needs the film to have subtitles.
        Dim Soft = Here.SubtitleCodec <> ""
        Kept.Enabled = Soft AndAlso Told IsNot Nothing AndAlso Told.Subtitles.Any() : Added.Enabled = Soft : AddOne.Enabled = Soft
    End Sub

    Private Sub Modes()
        ' Wired only to the Copy buttons, which is enough because checking Re-encode unchecks Copy
        ' in the same group and raises its event.
        VideoCodec.Enabled = VideoEncode.Checked : VideoQuality.Enabled = VideoEncode.Checked
        AudioCodec.Enabled = AudioEncode.Checked : AudioKbps.Enabled = AudioEncode.Checked
    End Sub

    Private Sub Browsed()
        ' The filter is built as Caption|*extension pairs, e.g. a container with .mp4 gives a
        ' pattern of *.mp4. OverwritePrompt is off because Went asks about overwriting itself.
        Using Save As New SaveFileDialog With {.Title = "Convert to", .InitialDirectory = Path.GetDirectoryName(Where.Text), .FileName = Path.GetFileName(Where.Text),
                .Filter = String.Join("|", VideoConvert.Containers.Select(Function(C) C.Caption & "|*" & C.Extension)), .OverwritePrompt = False}
            ' FilterIndex counts from 1, hence the +1 on the list position.
            If Chosen IsNot Nothing Then Save.FilterIndex = VideoConvert.Containers.IndexOf(Chosen) + 1
            If Save.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            NameFollows = False : Where.Text = Save.FileName
            ' A file picked with a known extension also switches the container. The WrapperChanged
            ' this raises leaves the path alone because NameFollows is already False.
            Dim Asked = VideoConvert.ContainerOf(Save.FileName)
            If Asked IsNot Nothing Then Wrapper.SelectedItem = Asked
        End Using
    End Sub

    Private Sub AddedOne()
        Using Ask As New OpenFileDialog With {.Title = "Add subtitles", .InitialDirectory = Path.GetDirectoryName(Source),
                .Filter = "Subtitle files (*.srt;*.ass;*.ssa;*.vtt)|*.srt;*.ass;*.ssa;*.vtt|All files|*.*", .Multiselect = True}
            ' Several files may be picked at once; Take handles each one.
            If Ask.ShowDialog(Me) = DialogResult.OK Then Take(Ask.FileNames)
        End Using
    End Sub

    ''' <summary>The subtitle files named in a drag or drop, without the rest.</summary>
    Private Shared Function SubtitleFiles(ByVal e As DragEventArgs) As List(Of String)
        ' Keeps only existing files with a subtitle extension, including .sub, which the Add
        ' dialog's filter does not offer. If reading the drop fails, whatever was collected so far
        ' is returned.
        Dim Out As New List(Of String)
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return Out
            Dim Dropped = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If Dropped Is Nothing Then Return Out
            For Each P In Dropped
                Select Case Path.GetExtension(P).ToLowerInvariant()
                    Case ".srt", ".ass", ".ssa", ".vtt", ".sub" : If File.Exists(P) Then Out.Add(P)
                End Select
            Next
        Catch
        End Try
        Return Out
    End Function

    Private Sub Dragged(ByVal sender As Object, ByVal e As DragEventArgs)
        ' A copy is shown only when the drag holds a subtitle file and the chosen container can
        ' take added subtitles.
        e.Effect = If(SubtitleFiles(e).Count > 0 AndAlso AddOne.Enabled, DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub Dropped(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Checked again because Dragged only sets the drag effect.
        If Not AddOne.Enabled Then Exit Sub
        Take(SubtitleFiles(e))
    End Sub

    Private Sub Take(ByVal Files As IEnumerable(Of String))
        For Each F In Files
            ' A file already added is skipped; the comparison ignores case, so C:\S\A.SRT matches
            ' c:\s\a.srt.
            If AddedFiles.Contains(F, StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim Guess = Languages.Guess(F)
            Dim Name = NameBox.Ask(Me, Path.GetFileName(F), Guess)
            ' Cancelling the name box keeps the guessed name instead of dropping the file.
            If Name Is Nothing Then Name = Guess
            AddedFiles.Add(F) : AddedNames.Add(Name) : Added.Items.Add(Listed(Name, F))
        Next
    End Sub

    Private Shared Function Listed(ByVal Name As String, ByVal FileName As String) As String
        ' E.g. name English and file C:\s\a.srt give "English  --  a.srt"; an empty name gives
        ' "(unnamed)  --  a.srt".
        Return If(Name = "", "(unnamed)", Name) & "  --  " & Path.GetFileName(FileName)
    End Function

    Private Sub Renaming()
        ' The added list is meant when it has focus, or when neither list has focus, as after
        ' pressing the Name button, and only it has a selection. Every other case goes to the kept
        ' list.
        If Added.Focused OrElse (Not Kept.Focused AndAlso Added.SelectedIndex >= 0 AndAlso Kept.SelectedIndex < 0) Then
            Dim I = Added.SelectedIndex : If I < 0 Then Exit Sub
            Dim Name = NameBox.Ask(Me, Path.GetFileName(AddedFiles(I)), AddedNames(I))
            If Name Is Nothing Then Exit Sub
            AddedNames(I) = Name : Added.Items(I) = Listed(Name, AddedFiles(I))
        Else
            Dim S = TryCast(Kept.SelectedItem, VideoConvert.Stream_) : If S Is Nothing Then Exit Sub
            ' The prefilled name is the stream's title, or else the name of its language.
            Dim Now = If(S.Title <> "", S.Title, Languages.Named(S.Language))
            Dim Name = NameBox.Ask(Me, S.ToString(), Now)
            If Name Is Nothing Then Exit Sub
            ' The name is recorded by stream Index for Options and also set on the stream itself.
            ' When the name is a known language, that language's code replaces the stream's
            ' language.
            Renamed(S.Index) = Name : S.Title = Name
            Dim Code = Languages.CodeOf(Name) : If Code <> "" Then S.Language = Code
            Dim Slot = Kept.SelectedIndex, Checked As Boolean = Kept.GetItemChecked(Slot)
            ' Remove and reinsert so the list shows the new text, then restore the tick and the
            ' selection.
            Kept.Items.RemoveAt(Slot) : Kept.Items.Insert(Slot, S) : Kept.SetItemChecked(Slot, Checked) : Kept.SelectedIndex = Slot
        End If
    End Sub

    Private Sub Extracted()
        ' OfType skips the placeholder string, so with no real streams nothing happens.
        Dim Ticked = Kept.CheckedItems.OfType(Of VideoConvert.Stream_)().ToList()
        If Ticked.Count = 0 Then Exit Sub
        Dim WrittenFiles As New List(Of String), Failed As New List(Of String)
        Using New Busy()
            For Each S In Ticked
                ' Picture subtitles are listed as failures without trying to write them.
                If Not VideoConvert.IsText(S) Then Failed.Add(S.ToString() & " (a picture subtitle; only text can be written as .srt)") : Continue For
                Dim Into = VideoConvert.SubtitleFileFor(Source, S)
                ' An existing file is overwritten only on Yes, which is not the default button. A
                ' file that is skipped appears in neither list of the report.
                If File.Exists(Into) AndAlso MessageBox.Show(Me, Path.GetFileName(Into) & " already exists." & vbCrLf & vbCrLf & "Overwrite it?", "Extract subtitles", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Continue For
                If VideoConvert.ExtractSubtitle(Source, S, Into) Then WrittenFiles.Add(Path.GetFileName(Into)) Else Failed.Add(S.ToString())
            Next
        End Using
        Dim Report = ""
        If WrittenFiles.Count > 0 Then Report = "Written:" & vbCrLf & String.Join(vbCrLf, WrittenFiles)
        ' Both parts are joined with a blank line between them, and a warning icon is used if
        ' anything failed.
        If Failed.Count > 0 Then Report &= If(Report = "", "", vbCrLf & vbCrLf) & "Could not write:" & vbCrLf & String.Join(vbCrLf, Failed)
        If Report <> "" Then MessageBox.Show(Me, Report, "Extract subtitles", MessageBoxButtons.OK, If(Failed.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        _Written = _Written OrElse WrittenFiles.Count > 0
    End Sub

    Public Function Asked() As VideoConvert.Options
        ' Codec choice index 1 means libx265 or libopus; any other index means libx264 or aac.
        Dim Choice As New VideoConvert.Options With {.Target = Where.Text.Trim(), .Video = If(VideoCopy.Checked, VideoConvert.Treatment.Copy, VideoConvert.Treatment.Encode),
            .VideoCodec = If(VideoCodec.SelectedIndex = 1, "libx265", "libx264"), .Quality = CInt(VideoQuality.Value),
            .Audio = If(AudioCopy.Checked, VideoConvert.Treatment.Copy, VideoConvert.Treatment.Encode),
            .AudioCodec = If(AudioCodec.SelectedIndex = 1, "libopus", "aac"), .AudioKbps = CInt(AudioKbps.Value)}
        For Each S As VideoConvert.Stream_ In Kept.CheckedItems.OfType(Of VideoConvert.Stream_)() : Choice.KeptSubtitles.Add(S.Index) : Next
        ' Subtitles are dropped only when the list is usable and nothing is ticked. A disabled
        ' list, whether from no subtitles or from the container, never asks for a drop.
        Choice.DropSubtitles = Kept.Enabled AndAlso Choice.KeptSubtitles.Count = 0
        For I = 0 To AddedFiles.Count - 1 : Choice.AddedSubtitles.Add(AddedFiles(I)) : Choice.AddedNames.Add(AddedNames(I)) : Next
        For Each P In Renamed : Choice.Renamed(P.Key) = P.Value : Next
        Return Choice
    End Function

    Private Sub Left_()
        ' During a conversion this only requests a stop and the window stays open; Went restores
        ' the controls when the task ends.
        If Working IsNot Nothing Then Working.Cancel() Else DialogResult = DialogResult.Cancel : Close()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Closing during a conversion requests a stop and refuses to close; the user can close
        ' again once Went has finished.
        If Working IsNot Nothing Then Working.Cancel() : e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Opens the form; True if anything was written.</summary>
    Public Shared Function Ask(ByVal Owner As IWin32Window, ByVal Source As String) As Boolean
        Dim Told As VideoConvert.Description = Nothing
        ' The film is described before the form exists, so the form is built from a finished
        ' description.
        Using New Busy()
            Told = VideoConvert.Describe(Source)
        End Using
        Using Dialog As New VideoConvertDialog(Source, Told)
            Dialog.ShowDialog(Owner)
            ' True if a conversion or any subtitle extraction wrote a file.
            Return Dialog.Written
        End Using
    End Function

    ''' <summary>A window to take a name for subtitles, offering the known languages.</summary>
    Private NotInheritable Class NameBox
        Inherits Form

        ''' <summary>
        ''' A drop-down with free text, so a name need not be one of the listed languages.
        ''' </summary>
        Private ReadOnly Choice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 240}

        Private Sub New(ByVal About As String, ByVal Prefilled As String)
            Text = "Name the subtitles" : FormBorderStyle = FormBorderStyle.FixedDialog : StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False : AutoScaleMode = AutoScaleMode.Font : ClientSize = New Size(300, 110)
            Dim Grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 1, .RowCount = 3}
            Grid.Controls.Add(New Label With {.Text = About, .AutoSize = True, .AutoEllipsis = True, .Width = 270}, 0, 0)
            For Each Lang In Languages.Names : Choice.Items.Add(Lang) : Next
            ' Set after the languages are added, so the prefilled text stays in the box.
            Choice.Text = Prefilled
            Grid.Controls.Add(Choice, 0, 1)
            Dim Take As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .AutoSize = True}
            Dim Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim Set_ As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right}
            Set_.Controls.Add(Leave) : Set_.Controls.Add(Take)
            Grid.Controls.Add(Set_, 0, 2) : Controls.Add(Grid)
            AcceptButton = Take : CancelButton = Leave
        End Sub

        Public Shared Function Ask(ByVal Owner As IWin32Window, ByVal About As String, ByVal Prefilled As String) As String
            Using Box As New NameBox(About, Prefilled)
                ' Nothing on cancel, otherwise the trimmed text, which may be empty.
                If Box.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
                Return Box.Choice.Text.Trim()
            End Using
        End Function
    End Class

    '''<summary>Makes the film.</summary>
    Private Async Sub Went()
        Dim Choice = Asked()
        ' An empty path does nothing, with no message.
        If Choice.Target = "" Then Exit Sub
        ' A path whose extension matches no container gets the chosen container's extension
        ' instead.
        If VideoConvert.ContainerOf(Choice.Target) Is Nothing AndAlso Chosen IsNot Nothing Then Choice.Target = Path.ChangeExtension(Choice.Target, Chosen.Extension)
        ' Compared again after the extension change, ignoring case, so the film can never be the
        ' output.
        If String.Equals(Choice.Target, Source, StringComparison.OrdinalIgnoreCase) Then MessageBox.Show(Me, "That would write the film over itself. Give the copy another name.", "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If File.Exists(Choice.Target) Then
            Dim Sure = MessageBox.Show(Me, Path.GetFileName(Choice.Target) & " already exists." & vbCrLf & vbCrLf & "Overwrite it?", "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If Sure <> DialogResult.Yes Then Exit Sub
        End If
        ' Set before any await, so Cancel and closing see the conversion as running from here on.
        Working = New CancellationTokenSource()
        Dim Token = Working.Token
        Go.Enabled = False : Bar.Value = 0 : Bar.Visible = True : Leave.Text = "Stop"
        Dim Yes As Boolean = False
        Try
            ' Convert runs on a pool thread. Progress is sent to the UI thread with BeginInvoke
            ' and clamped to 0 to 100, e.g. 104 shows as 100. Errors while sending are ignored,
            ' since the form may be closing.
            Yes = Await Task.Run(Function()
                                     Return VideoConvert.Convert(Source, Choice, Sub(Percent As Integer)
                                                                                     Try
                                                                                         If Not IsDisposed Then BeginInvoke(New Action(Sub() Bar.Value = Math.Max(0, Math.Min(100, Percent))))
                                                                                     Catch
                                                                                     End Try
                                                                                 End Sub, Token)
                                 End Function)
        Catch Ex As Exception
            ' Any exception from the conversion counts as a failure and is shown as one below.
            Yes = False
        End Try
        ' If the form is already gone after the await, its controls must not be touched.
        If IsDisposed Then Exit Sub
        Working = Nothing : Leave.Text = "Cancel" : Go.Enabled = True : Bar.Visible = False
        ' A stopped conversion ends quietly, without the failure message.
        If Token.IsCancellationRequested Then Exit Sub
        If Yes Then
            ' Success closes the dialog with OK; Ask then returns True.
            _Written = True : DialogResult = DialogResult.OK : Close()
        Else
            ' The reason shown is whatever VideoConvert.LastComplaint holds after the failed run.
            MessageBox.Show(Me, "The film could not be written." & vbCrLf & vbCrLf & VideoConvert.LastComplaint, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Class
