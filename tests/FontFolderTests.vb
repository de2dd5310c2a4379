''' <summary>
''' Drives FontListbox and FolderTreeView on a real display. FontFileInfo reads family names and
''' styles from the system's font files, and real mouse clicks through xdotool must make the listbox
''' report the clicked row's style. Two FolderTreeView instances over scratch folders are compared
''' and synchronised, while Answering clicks through the confirmation boxes on a timer; it is Friend
''' Shared so other test classes can answer message boxes the same way. The unreadable-folder check
''' switches this thread's file-system user with setfsuid around one reload and restores it in
''' Finally.
''' </summary>
Public Class FontFolderTests

    Private Const DejaVu As String = "/usr/share/fonts/truetype/dejavu/"

    <Fact>
    Sub FontListboxListsAStyleARowAndReportsThatRowsStyle()
        Dim Fonts As New FontFileList From {
            New FontFileInfo(DejaVu & "DejaVuSans.ttf"), New FontFileInfo(DejaVu & "DejaVuSerif.ttf"),
            New FontFileInfo(DejaVu & "DejaVuSansMono.ttf"), New FontFileInfo(Path.Combine(Scratch(), "none.ttf"))}
        ' Each file names its own family, whatever order the collection keeps; a missing file offers no style.
        Assert.Equal({"DejaVu Sans", "DejaVu Serif", "DejaVu Sans Mono", "none"}, Fonts.Select(Function(F) F.DisplayName).ToArray())
        ' The missing file's display name falls back to its file name, and it offers no styles.
        Assert.Empty(Fonts(3).AvailableStyles)
        ' So too over the whole folder, where many files share a family name.
        For Each Face In Directory.GetFiles(DejaVu, "DejaVuS*.ttf")
            ' The expected family comes from the file name: DejaVuSansMono-Bold.ttf gives
            ' DejaVuSansMono. It is compared with the display name once spaces are removed, and
            ' Condensed is dropped because condensed faces share the family name.
            Assert.Equal(Path.GetFileNameWithoutExtension(Face).Split("-"c)(0).Replace("Condensed", ""), New FontFileInfo(Face).DisplayName.Replace(" ", ""))
        Next
        Assert.Contains(FontStyle.Bold, Fonts(0).AvailableStyles)

        Dim Box As New FontListbox With {.Dock = DockStyle.Fill}
        Dim Picked As New List(Of Tuple(Of String, FontStyle))
        AddHandler Box.FontSelected, Sub(Info) Picked.Add(Tuple.Create(Info.DisplayName, Info.FontStyle))
        Using F As Form = Shown(Box)
            Box.LoadFonts(Fonts)
            Dim List = CType(Box.Controls(0), ListBox)
            ' The list shows one row per style of each file.
            Assert.Equal(Fonts.Sum(Function(I) I.AvailableStyles.Count), List.Items.Count)
            ' File 0's rows come first, so the index of Bold among its styles is also that row's
            ' index in the list.
            Dim BoldAt = Fonts(0).AvailableStyles.IndexOf(FontStyle.Bold)
            ' Real clicks through X: a drag begun on the press would swallow the selection.
            For Each Index In {BoldAt, 0}
                ' A point 20 pixels into the row is converted to screen coordinates for xdotool.
                Dim At = List.PointToScreen(List.GetItemRectangle(Index).Location + New Size(20, 20))
                Process.Start("xdotool", $"mousemove {At.X} {At.Y} click 1").WaitForExit()
                Dim Seen = Picked.Count, Clock = Stopwatch.StartNew()
                ' Messages are pumped for up to three seconds until FontSelected fires for this
                ' click.
                While Picked.Count = Seen AndAlso Clock.ElapsedMilliseconds < 3000
                    Application.DoEvents()
                End While
            Next
            Assert.Equal({Tuple.Create("DejaVu Sans", FontStyle.Bold), Tuple.Create("DejaVu Sans", Fonts(0).AvailableStyles(0))}, Picked.ToArray())
            Dim Row As FontFileInfo = List.Items(BoldAt)
            Using Preview = Row.GetPreviewFont(14, Row.FontStyle)
                Assert.Equal({"DejaVu Sans", "Bold"}, {Preview.FontFamily.Name, Preview.Style.ToString()})
            End Using
        End Using
    End Sub

    ''' <summary>Answers every message box with the button of this text (Yes, OK) while Body runs.</summary>
    Friend Shared Function Answering(ByVal Text As String, ByVal Body As Action) As List(Of String)
        Dim Seen As New List(Of String)
        ' This is a Windows Forms timer, so it ticks inside the modal loops that Body's message
        ' boxes run.
        Using T As New Timer With {.Interval = 50}
            AddHandler T.Tick, Sub()
                                   For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       ' Ampersands are removed before comparing, so a mnemonic
                                       ' such as "&Yes" still matches; any OK button is pressed as
                                       ' well. Only the form's direct child buttons are searched.
                                       Dim B = Box.Controls.OfType(Of Button).FirstOrDefault(Function(X) X.Text.Replace("&", "") = Text OrElse X.Text = "OK")
                                       If B Is Nothing Then Continue For
                                       Seen.Add(Box.Text)
                                       B.PerformClick()
                                   Next
                               End Sub
            T.Start()
            Body()
        End Using
        Return Seen
    End Function

    <Fact>
    Sub FolderTreeViewLoadsComparesAndSyncsTwoTrees()
        Dim A = Scratch(), B = Scratch()
        For Each Root In {A, B}
            Directory.CreateDirectory(Path.Combine(Root, "sub"))
            File.WriteAllText(Path.Combine(Root, "sub", "x.txt"), Root)
            File.WriteAllText(Path.Combine(Root, "a.txt"), Root)
        Next
        ' A.txt exists only in A and is a separate file from a.txt on a case-sensitive file
        ' system.
        File.WriteAllText(Path.Combine(A, "A.txt"), "upper")
        ' The two timestamps make B's sub/x.txt older than A's and A's a.txt older than B's.
        File.SetLastWriteTime(Path.Combine(B, "sub", "x.txt"), Now.AddHours(-1))
        File.SetLastWriteTime(Path.Combine(A, "a.txt"), Now.AddHours(-1))
        ' Both sub folders get the same time, so they compare as a match.
        Directory.SetLastWriteTime(Path.Combine(A, "sub"), #2025-01-02#)
        Directory.SetLastWriteTime(Path.Combine(B, "sub"), #2025-01-02#)

        Dim TA As New FolderTreeView With {.Dock = DockStyle.Left}
        Dim TB As New FolderTreeView
        Using F As Form = Shown(TA)
            F.Controls.Add(TB)
            TA.StartFolderPath = A
            TB.StartFolderPath = B
            ' Keys are relative paths joined with "/". Ordinal ordering puts A.txt before a.txt.
            Assert.Equal({"A.txt", "a.txt", "sub", "sub/x.txt"}, TA.Items.Keys.OrderBy(Function(K) K, StringComparer.Ordinal).ToArray())
            Assert.Equal(Path.GetFileName(A), TA.Nodes(0).Text)
            Assert.Equal(3, TA.Nodes(0).Nodes.Count)

            TA.Items.CompareTo(TB.Items)
            Assert.Equal(FolderTreeItem.StatusTypes.Newer, TA.Items("sub/x.txt").Status)
            Assert.Equal(FolderTreeItem.StatusTypes.Older, TB.Items("sub/x.txt").Status)
            Assert.Equal(FolderTreeItem.StatusTypes.Newer, TB.Items("a.txt").Status)
            Assert.Equal(FolderTreeItem.StatusTypes.NoMatch, TA.Items("A.txt").Status)
            Assert.Equal(FolderTreeItem.StatusTypes.Match, TA.Items("sub").Status)

            ' Only files newer in TA reach TB: sub/x.txt is copied to B. A's a.txt keeps its own
            ' text, and A.txt, which has no match, is not copied.
            Dim Boxes = Answering("Yes", Sub() TA.Items.SyncNewer(TB.Items))
            Assert.Equal({"Synchronization Confirmation", "Synchronization Success"}, Boxes.ToArray())
            Assert.Equal(A, File.ReadAllText(Path.Combine(B, "sub", "x.txt")))
            Assert.Equal(A, File.ReadAllText(Path.Combine(A, "a.txt")))
            Assert.False(File.Exists(Path.Combine(B, "A.txt")))

            ' TA's older a.txt is overwritten with B's copy, so A's file now holds B's text.
            Answering("Yes", Sub() TB.Items.ReplaceOlderFrom(TA.Items))
            Assert.Equal(B, File.ReadAllText(Path.Combine(A, "a.txt")))

            ' A subfolder the user may not read is listed empty and the rest still loads. The tests
            ' run as root, whom no folder refuses, so this thread reads the disk as nobody.
            Dim Shut = Path.Combine(A, "shut")
            Directory.CreateDirectory(Shut)
            Process.Start("chmod", "000 " & Shut).WaitForExit()
            setfsuid(65534)
            Try
                ' The reload runs while this thread reads files as the other user.
                TA.StartFolderPath = A
            Finally
                setfsuid(0)
            End Try
            ' shut is still listed even though it cannot be read, and every other key loads as
            ' before.
            Assert.Equal({"A.txt", "a.txt", "shut", "sub", "sub/x.txt"}, TA.Items.Keys.OrderBy(Function(K) K, StringComparer.Ordinal).ToArray())
        End Using
    End Sub

    ''' <summary>Sets the user this thread reads and writes files as (Linux).</summary>
    Private Declare Function setfsuid Lib "libc" (ByVal Uid As Integer) As Integer

End Class
