Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports FenreVel.SuperAudio

''' <summary>
''' Contains Norbenia audio quality counts by AudioQuality, which returns 0 for XQ, 1 for HQ, 2 for SQ, and 3 for LQ.
''' </summary>
Public Class QualityTally
    ''' <summary>
    ''' Name of the INI section that stores the AudioQuality counts
    ''' </summary>
    Public Const TallySection As String = "NamtiraAudio"
    ''' <summary>
    ''' Name of the desktop Ini file in folders which hold quality tallies
    ''' </summary>
    Public Const DesktopIni As String = "desktop.ini"
    ''' <summary>
    ''' Name of the pseudo-icon that shows the quality tallies in folders with one or more audio files
    ''' </summary>
    Public Const IconFile As String = "Folder.ico"
    ''' <summary>
    ''' Accounts for AudioQuality counts in files
    ''' </summary>
    Public ReadOnly Property Chart As PieChart = Nothing
    Sub New()
        ' Shimmer may be Nothing when the resource cannot be loaded; the chart then has no
        ' overlay.
        _Chart = New PieChart(Shimmer)
        ' Slices are added in AudioQuality order (XQ 0, HQ 1, SQ 2, LQ 3), because Add, ReadTally
        ' and WriteMetadata index Slices by the grade value. Reordering these lines mixes up the
        ' counts.
        Chart.Add(Color.Gold, "XQ")
        Chart.Add(Color.Silver, "HQ")
        Chart.Add(Color.Black, "SQ")
        Chart.Add(Color.SandyBrown, "LQ")
    End Sub
    ''' <summary>
    ''' Increases count of the specified AudioQuality by Count or one.
    ''' </summary>
    ''' <param name="Grade">Quality level to increase</param>
    ''' <param name="Count">Optional amount to take into account</param>
    Public Sub Add(Grade As SuperAudio.AudioQuality, Optional Count As Single = 1)
        ' A grade outside 0 to 3 throws from the list indexer.
        Chart.Slices(Grade).Value += Count
    End Sub
    ''' <param name="Kbps">An audio bit rate</param>
    ''' <remarks>Increases count for the corresponding quality level</remarks>
    Public Sub AddBitrate(Kbps As Integer)
        ' Zero or negative bit rates are not counted.
        If Kbps <= 0 Then Return
        Add(Kbps.QualityOf)
    End Sub
    ''' <param name="File">An audio file to be analyzed</param>
    ''' <remarks>
    ''' Increases the count of the quality level given by the file's bit rate, lossless kind, sample rate and bit depth.
    ''' No change if the file cannot be read or has no bit rate.
    ''' </remarks>
    Public Sub AddTrack(File As IO.FileInfo)
        ' A file that cannot be opened or parsed is skipped silently, and the folder tally goes on
        ' without it.
        Try
            Using Recording = TagLib.File.Create(File.FullName)
                Dim Kbps As Integer = File.BitrateOf(Recording.Properties)
                If Kbps <= 0 Then Return
                Dim SampleHz As Integer = 0, BitDepth As Integer = 0
                ' When Properties is Nothing, sample rate and bit depth stay 0 for the grading.
                If Recording.Properties IsNot Nothing Then
                    SampleHz = Recording.Properties.AudioSampleRate
                    BitDepth = Recording.Properties.BitsPerSample
                End If
                Add(Kbps.QualityOf(File.LosslessKind(Recording.Properties), SampleHz, BitDepth))
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <param name="Folder">A folder containing subfolders with desktop.ini</param>
    ''' <remarks>
    ''' Includes AudioQuality counts from subfolders of the specified one.
    ''' </remarks>
    Public Sub AddSubfolderTallies(Folder As IO.DirectoryInfo)
        Dim List As IEnumerable(Of IO.DirectoryInfo)
        Try
            ' ToList forces the lazy enumeration inside the Try, so an unreadable folder stops
            ' here instead of in the loop.
            List = Folder.EnumerateDirectories.ToList
        Catch ex As Exception : Return
        End Try
        For Each Subfolder In List
            ' Only the counts saved in each subfolder's desktop.ini are added; the subfolders'
            ' files are not scanned.
            Dim Tallied = ReadTally(Subfolder)
            If Tallied Is Nothing Then Continue For
            For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
                Chart.Slices(Grade).Value += Tallied.Chart.Slices(Grade).Value
            Next
        Next
    End Sub
    ''' <returns>Total of all quality counts</returns>
    Public ReadOnly Property Total As Single
        Get
            Return Chart.Total
        End Get
    End Property
    ''' <returns>A legend for a quality tally</returns>
    ''' <remarks>Suitable for use with InfoTip key in desktop.ini</remarks>
    Public Overrides Function ToString() As String
        Return Chart.ToString()
    End Function
    ''' <param name="File">An existing file</param>
    ''' <returns>True if a supported audio file</returns>
    Public Shared Function IsAudioFile(File As IO.FileInfo) As Boolean
        ' Matching is case-insensitive and includes the dot, so a file without an extension never
        ' counts.
        Return AudioExtensions.Contains(File.Extension)
    End Function
    ''' <param name="Folder">Folder containing audio files</param>
    ''' <param name="IncludeSubfolders">Whether to include subfolders of the provided folder in the tally</param>
    ''' <returns>An instance with relative counts of each AudioQuality started, not saved</returns>
    ''' <remarks>For each audio file in the folder, increases the count of its AudioQuality.</remarks>
    Public Shared Function GradeFolder(Folder As IO.DirectoryInfo, Optional IncludeSubfolders As Boolean = False) As QualityTally
        Dim Result As New QualityTally()
        Try
            ' If enumeration fails partway, the counts gathered so far are kept.
            For Each File In Folder.EnumerateFiles
                If IsAudioFile(File) Then Result.AddTrack(File)
            Next
        Catch ex As Exception
        End Try
        If IncludeSubfolders Then Result.AddSubfolderTallies(Folder)
        Return Result
    End Function
    ''' <param name="Folder">Folder containing desktop.ini</param>
    ''' <returns>A QualityTally with counts as specified in the INI file</returns>
    Public Shared Function ReadTally(Folder As IO.DirectoryInfo) As QualityTally
        Dim FileName As String = IO.Path.Combine(Folder.FullName, DesktopIni)
        ' A folder without desktop.ini has no tally.
        If Not IO.File.Exists(FileName) Then Return Nothing
        Try
            Using Settings As New Settings(FileName)
                Dim Tally As New QualityTally(), Stamped As Boolean = False, Number As Single
                For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
                    ' A missing key reads as "0". Unparsable, zero or negative values are ignored.
                    ' Parsing uses the current culture.
                    If Single.TryParse(Settings.GetValue(TallySection, Grade.ToString(), "0"), Number) AndAlso Number > 0 Then
                        Tally.Chart.Slices(Grade).Value += Number : Stamped = True
                    End If
                Next
                ' Nothing, rather than an empty tally, marks a desktop.ini that holds no positive
                ' count.
                Return If(Stamped, Tally, Nothing)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets folder attributes, stamps the desktop.ini, and writes the cover with tally slices to Folder.ico in the specified folder
    ''' </summary>
    ''' <param name="Folder">Existing folder to stamp. Must not be read-only.</param>
    ''' <remarks>
    ''' Sets the system flag on the indicated folder
    ''' Writes IconResource and InfoTip contents to desktop.ini file in the indicated folder, marking the pie Image of quality tallies as the desktop icon.
    ''' Writes AudioQuality tallies to desktop.ini.
    ''' </remarks>
    Public Sub Stamp(Folder As IO.DirectoryInfo)
        ' Nothing is written for an empty tally, so existing files stay as they are.
        If Total = 0 Then Return
        ' The icon is written before desktop.ini points to it. Attributes come last, because
        ' Windows applies desktop.ini customization only to folders marked System or ReadOnly.
        SaveIcon(IO.Path.Combine(Folder.FullName, IconFile), Folder)
        WriteMetadata(Folder)
        ApplyAttributes(Folder)
    End Sub
    Private Sub WriteMetadata(Folder As IO.DirectoryInfo)
        Using S As New Settings(IO.Path.Combine(Folder.FullName, DesktopIni))
            ' This path is relative to the folder and must match IconFile; the ",0" selects the
            ' first icon in the file.
            S.SetValue(".ShellClassInfo", "IconResource", "Folder.ico,0")
            S.SetValue(".ShellClassInfo", "InfoTip", ToString())
            For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
                ' Counts are stored as whole numbers, with fractions rounded half to even. CInt
                ' throws OverflowException past the Integer range.
                S.SetValue(TallySection, Grade.ToString(), CInt(Chart.Slices(Grade).Value).ToString())
            Next
            S.Save(False)
        End Using
    End Sub
    Private Shared Sub ApplyAttributes(Folder As IO.DirectoryInfo)
        Try
            Dim IconPath = IO.Path.Combine(Folder.FullName, IconFile)
            ' SetAttributes replaces every attribute, so the icon ends up with Hidden only.
            If IO.File.Exists(IconPath) Then IO.File.SetAttributes(IconPath, IO.FileAttributes.Hidden)
            ' Refresh discards cached attributes, and the Or keeps the folder's existing flags.
            ' Any failure is ignored and can leave the folder without the System flag.
            Folder.Refresh() : Folder.Attributes = Folder.Attributes Or IO.FileAttributes.System
        Catch ex As Exception
        End Try
    End Sub
    Private Sub SaveIcon(IconPath As String, Folder As IO.DirectoryInfo)
        Dim Frames As New List(Of Bitmap)
        Dim Cover As Image = CoverArt(Folder)
        For Each Pixels In IconSizes
            ' With IconSizes as they stand, only the 256-pixel frame shows cover art; smaller
            ' frames show the pie chart.
            If (Pixels >= CoverFromEdge) AndAlso (Cover IsNot Nothing) Then
                Frames.Add(CoverFrame(Cover, Pixels))
            Else
                Frames.Add(Chart(New Size(Pixels, Pixels), Chart.Overlay))
            End If
        Next
        Try
            ' This clears the Hidden flag from an earlier stamp before the icon is overwritten;
            ' ApplyAttributes hides it again.
            If IO.File.Exists(IconPath) Then IO.File.SetAttributes(IconPath, IO.FileAttributes.Normal)
            Using Icon As New IconStreamWriter(IconPath)
                For Each Frame In Frames : Icon.Add(Frame)
                Next : Icon.Write()
            End Using
        Finally
            ' Cover and frames are disposed even when writing fails; the exception still reaches
            ' the caller of Stamp.
            If Cover IsNot Nothing Then Cover.Dispose()
            For Each Frame In Frames : Frame.Dispose()
            Next
        End Try
    End Sub
    ''' <param name="Cover">Image to compose</param>
    ''' <param name="Edge">Pixel length of a side of the square frame to return</param>
    ''' <returns>Image of the largest centered square that fits in the cover, scaled to the provided edge length</returns>
    Private Shared Function CoverFrame(Cover As Image, Edge As Integer) As Bitmap
        Dim I As New Bitmap(Edge, Edge, PixelFormat.Format32bppArgb)
        I.SetResolution(96, 96)
        Using Canvas As Graphics = Graphics.FromImage(I)
            Canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
            Canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
            Canvas.CompositingQuality = CompositingQuality.HighQuality
            ' For example, a 600×400 cover crops its centred 400×400 square, starting at x 100 and
            ' y 0.
            Dim SourceEdge As Integer = Math.Min(Cover.Width, Cover.Height)
            Canvas.DrawImage(Cover,
                             New Rectangle(0, 0, Edge, Edge),
                             (Cover.Width - SourceEdge) \ 2,
                             (Cover.Height - SourceEdge) \ 2,
                             SourceEdge,
                             SourceEdge,
                             GraphicsUnit.Pixel)
        End Using : Return I
    End Function
    ''' <param name="Folder">Directory containing a cover image</param>
    ''' <returns>Image of the probable cover art jpg or png, or Nothing if not one found</returns>
    Private Shared Function CoverArt(Folder As IO.DirectoryInfo) As Image
        Try
            Dim CoverFile As IO.FileInfo = CoverFileIn(Folder)
            If CoverFile Is Nothing Then Return Nothing
            ' The bytes are read first so the file is not locked. The image is copied into a new
            ' Bitmap because Image.FromStream needs its stream for the image's lifetime.
            Using Memory As New IO.MemoryStream(IO.File.ReadAllBytes(CoverFile.FullName))
                Using Jpg = Image.FromStream(Memory)
                    Return New Bitmap(Jpg)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <returns>The probable cover art file in the folder, or Nothing if not one found</returns>
    Friend Shared Function CoverFileIn(Folder As IO.DirectoryInfo) As IO.FileInfo
        Try
            ' Images named folder, albumart or albumartsmall, in any case, are never chosen as the
            ' cover.
            Dim ImageFiles = Folder.EnumerateFiles.Where(Function(F) ImageExtensions.Contains(F.Extension, StringComparer.OrdinalIgnoreCase)),
                ImageList = ImageFiles.Where(Function(F) Not NotACover.Contains(IO.Path.GetFileNameWithoutExtension(F.Name), StringComparer.OrdinalIgnoreCase)).ToList
            If ImageList.Count = 0 Then Return Nothing
            Dim CoverFile As IO.FileInfo = Nothing
            ' "cover" is preferred over "front". Among same-named files with different extensions,
            ' enumeration order decides.
            For Each CoverName In CoverNames
                CoverFile = ImageList.FirstOrDefault(Function(F) String.Equals(IO.Path.GetFileNameWithoutExtension(F.Name), CoverName, StringComparison.OrdinalIgnoreCase))
                If CoverFile IsNot Nothing Then Exit For
            Next
            ' When no cover name matches, the largest image file by byte size is chosen.
            If CoverFile Is Nothing Then CoverFile = ImageList.OrderByDescending(Function(F) F.Length).First
            Return CoverFile
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Const CoverFromEdge As Integer = 256
    Private Shared _Shimmer As Image
    Private Shared ReadOnly AudioExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".mp3", ".mp2",
        ".flac",
        ".ogg", ".oga", ".opus",
        ".m4a", ".mp4", ".m4b", ".aac",
        ".ac3", ".wma",
        ".wav", ".aiff", ".aif", ".aifc",
        ".wv", ".ape", ".mpc", ".tak"
    },
    IconSizes As Integer() = {256, 128, 64, 48, 32, 16},
    CoverNames As String() = {"cover", "front"},
    NotACover As String() = {"folder", "albumart", "albumartsmall"}
    Private Shared ReadOnly ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif"}
    ''' <returns>A hopefully pleasant all-purpose background image for quality icons</returns>
    Private Shared ReadOnly Property Shimmer As Image
        Get
            If _Shimmer Is Nothing Then
                Try
                    ' The resource name is case-sensitive and returns Nothing when absent. A
                    ' failed load leaves _Shimmer as Nothing, so the load is tried again on the
                    ' next access.
                    Using Resource = GetType(QualityTally).Assembly.GetManifestResourceStream("FenreVel.Shimmer.jpg")
                        If Resource IsNot Nothing Then
                            Using Jpg = Image.FromStream(Resource)
                                ' The copy outlives the resource stream disposed just after.
                                _Shimmer = New Bitmap(Jpg)
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    _Shimmer = Nothing
                End Try
            End If
            Return _Shimmer
        End Get
    End Property
End Class
