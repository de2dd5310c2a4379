Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public NotInheritable Class VideoConvert

    'Converts a whole movie file with one ffmpeg run: the chosen sound,
    'the chosen subtitles and the pictures go into a fresh file.  The
    'file is scanned with ffprobe (Describe), the command line is built
    'from the chosen options (Arguments) and ffmpeg is run (Convert).

    'The kind of a stream inside a movie file.
    Public Enum StreamKind
        Video
        Audio
        Subtitle
        Other
    End Enum

    'What is done with the pictures or the sound: copied as they are,
    'or encoded with a codec of the user's choosing.
    Public Enum Treatment
        Copy
        Encode
        Drop
    End Enum

    'One stream inside the movie file, as reported by ffprobe.  'Index'
    'is the stream's number within the file; 'Ordinal' is its place
    'among the streams of its own kind.
    Public NotInheritable Class Stream_
        Public Index As Integer
        Public Kind As StreamKind
        Public Codec As String = ""
        Public Language As String = ""
        Public Title As String = ""
        Public Width As Integer
        Public Height As Integer
        Public Channels As Integer
        Public Ordinal As Integer

        Public Overrides Function ToString() As String
            Dim Lines As New List(Of String)
            Lines.Add(Codec.ToUpperInvariant())
            If Kind = StreamKind.Video AndAlso Width > 0 Then Lines.Add($"{Width}x{Height}")
            ' One channel reads "mono", two read "stereo", and more read "N channels".
            If Kind = StreamKind.Audio AndAlso Channels > 0 Then Lines.Add(If(Channels = 1, "mono", If(Channels = 2, "stereo", $"{Channels} channels")))
            If Language <> "" Then Lines.Add(Language)
            If Title <> "" Then Lines.Add($"""{Title}""")
            Return String.Join(", ", Lines)
        End Function
    End Class

    'The streams of a file and its length; the views by kind are filters
    'over the one 'Streams' list.
    Public NotInheritable Class Description
        ''' <summary>
        ''' Cover images are left out of this list.
        ''' </summary>
        Public ReadOnly Streams As New List(Of Stream_)
        Public Seconds As Double

        ''' <summary>
        ''' The views filter lazily, so they reflect later changes to Streams.
        ''' </summary>
        Public ReadOnly Property Video As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Video)
            End Get
        End Property

        Public ReadOnly Property Audio As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Audio)
            End Get
        End Property

        Public ReadOnly Property Subtitles As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Subtitle)
            End Get
        End Property
    End Class

    'A container the file can be written to:
    ''Extension' - its extension; 'Caption' - its name to be shown;
    ''SubtitleCodec' - the codec its subtitles are written with.
    Public NotInheritable Class Container
        Public ReadOnly Extension As String
        Public ReadOnly Caption As String
        Public ReadOnly SubtitleCodec As String

        Public Sub New(ByVal NewExtension As String, ByVal NewCaption As String, ByVal NewSubtitleCodec As String)
            Extension = NewExtension
            Caption = NewCaption
            SubtitleCodec = NewSubtitleCodec
        End Sub

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    'The chosen options of a conversion:
    ''Target' - the path of the new file;
    ''Video', 'VideoCodec' and 'Quality' - the treatment of the pictures ('Quality' on the crf scale);
    ''Audio', 'AudioCodec' and 'AudioKbps' - the treatment of the sound;
    ''KeptSubtitles' - the indexes of the subtitle streams to keep;
    ''AddedSubtitles' - the paths of subtitle files to add;
    ''AddedNames' - the names of the added subtitles, in the order of 'AddedSubtitles';
    ''Renamed' - new names of kept subtitles, by index;
    ''DropSubtitles' - keep none of the file's subtitles.
    Public NotInheritable Class Options
        Public Target As String = ""
        Public Video As Treatment = Treatment.Copy
        Public VideoCodec As String = "libx264"
        Public Quality As Integer = 23
        Public Audio As Treatment = Treatment.Copy
        Public AudioCodec As String = "aac"
        Public AudioKbps As Integer = 192
        ''' <summary>
        ''' This holds stream Index values, not Ordinal values.
        ''' </summary>
        Public ReadOnly KeptSubtitles As New List(Of Integer)
        Public ReadOnly AddedSubtitles As New List(Of String)
        Public ReadOnly AddedNames As New List(Of String)
        Public ReadOnly Renamed As New Dictionary(Of Integer, String)
        Public DropSubtitles As Boolean = False
    End Class

    'The containers a movie can be converted to.
    Public Shared ReadOnly Containers As New List(Of Container) From {
        New Container(".mkv", "Matroska (.mkv)", "copy"),
        New Container(".mp4", "MP4 (.mp4)", "mov_text"),
        New Container(".mov", "QuickTime (.mov)", "mov_text"),
        New Container(".webm", "WebM (.webm)", "webvtt"),
        New Container(".avi", "AVI (.avi)", "")}

    ''' <summary>
    ''' Nothing means the tool has not been searched for yet; "" means it was searched for and not
    ''' found.
    ''' </summary>
    Private Shared Found As String = Nothing
    Private Shared Probe_ As String = Nothing

    ''' <summary>
    ''' The class has only shared members, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    'The paths of ffmpeg and ffprobe, empty if they cannot be found.
    Public Shared ReadOnly Property Tool As String
        Get
            ' Find returns "" rather than Nothing, so a failed search is remembered and not
            ' repeated.
            If Found Is Nothing Then Found = Find("ffmpeg.exe")
            Return Found
        End Get
    End Property

    Public Shared ReadOnly Property Prober As String
        Get
            If Probe_ Is Nothing Then Probe_ = Find("ffprobe.exe")
            Return Probe_
        End Get
    End Property

    'Whether both ffmpeg and ffprobe were found.
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return Tool <> "" AndAlso Prober <> ""
        End Get
    End Property

    Public Shared ReadOnly Property Missing As String
        Get
            If Ready Then Return ""
            ' This names ffmpeg whichever of the two tools is absent.
            Return "ffmpeg"
        End Get
    End Property

    'Looks for a program along 'PATH', then in the usual install places.
    Private Shared Function Find(ByVal Name As String) As String
        Try
            ' PATH folders are tried before the fixed install folders, and the first hit wins.
            ' Blank entries are skipped, and any exception ends the whole search with "".
            For Each Dir As String In If(Environment.GetEnvironmentVariable("PATH"), "").Split(";"c)
                If Dir.Trim = "" Then Continue For
                Dim Candidate As String = Path.Combine(Dir.Trim, Name)
                If File.Exists(Candidate) Then Return Candidate
            Next
            For Each Dir As String In {
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "ffmpeg"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "ffmpeg", "bin"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "ffmpeg"),
                "C:\\ffmpeg\\bin"}
                Dim Candidate As String = Path.Combine(Dir, Name)
                If File.Exists(Candidate) Then Return Candidate
            Next
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    'Reads the streams of a movie file with ffprobe, which answers in JSON.
    Public Shared Function Describe(ByVal FullPath As String) As Description
        ' Nothing is returned when ffprobe is missing or the file does not exist.
        If Prober = "" OrElse Not File.Exists(FullPath) Then Return Nothing
        Try
            ' "-v error" keeps warnings out, so the reply is the JSON alone. ffprobe is given 30
            ' seconds.
            Dim Reply As String = Ran(Prober, $"-v error -show_entries format=duration:stream=index,codec_type,codec_name,width,height,channels:stream_tags=language,title -of json ""{FullPath}""", 30000)
            If Reply = "" Then Return Nothing
            Dim Said As New Description
            Dim PerKind As New Dictionary(Of StreamKind, Integer)
            Using Doc As JsonDocument = JsonDocument.Parse(Reply)
                Dim Format As JsonElement
                If Doc.RootElement.TryGetProperty("format", Format) Then
                    Dim Duration As JsonElement
                    If Format.TryGetProperty("duration", Duration) Then
                        ' ffprobe gives the duration as a JSON string, and InvariantCulture reads
                        ' "12.345" the same under any locale. On a missing or bad value Seconds
                        ' stays 0, which turns progress off.
                        Double.TryParse(Duration.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, Said.Seconds)
                    End If
                End If
                Dim Streams As JsonElement
                If Doc.RootElement.TryGetProperty("streams", Streams) Then
                    For Each Entry As JsonElement In Streams.EnumerateArray()
                        Dim Stream As New Stream_ With {.Index = Number(Entry, "index")}
                        Select Case Text(Entry, "codec_type")
                            Case "video"
                                Stream.Kind = StreamKind.Video
                            Case "audio"
                                Stream.Kind = StreamKind.Audio
                            Case "subtitle"
                                Stream.Kind = StreamKind.Subtitle
                            Case Else
                                Stream.Kind = StreamKind.Other
                        End Select
                        Stream.Codec = Text(Entry, "codec_name")
                        Stream.Width = Number(Entry, "width")
                        Stream.Height = Number(Entry, "height")
                        Stream.Channels = Number(Entry, "channels")
                        Dim Tags As JsonElement
                        If Entry.TryGetProperty("tags", Tags) Then
                            Stream.Language = Text(Tags, "language")
                            Stream.Title = Text(Tags, "title")
                        End If
                        ' Ordinal is zero-based per kind and is counted before cover images are
                        ' skipped, so it keeps the stream's place among all streams of its kind in
                        ' the file.
                        Dim Known As Integer = 0
                        PerKind.TryGetValue(Stream.Kind, Known)
                        Stream.Ordinal = Known
                        PerKind(Stream.Kind) = Known + 1
                        'Cover images (jpg and png) are counted but not listed.
                        If Stream.Kind = StreamKind.Video AndAlso (Stream.Codec = "mjpeg" OrElse Stream.Codec = "png") Then Continue For
                        Said.Streams.Add(Stream)
                    Next
                End If
            End Using
            Return Said
        Catch Ex As Exception
            ' Any failure, including malformed JSON, gives Nothing rather than a partial
            ' description.
            Return Nothing
        End Try
    End Function

    Private Shared Function Text(ByVal From_ As JsonElement, ByVal Name As String) As String
        Dim Known As JsonElement
        If Not From_.TryGetProperty(Name, Known) Then Return ""
        ' A non-string value, such as a number, comes back in its JSON text form.
        Return If(Known.ValueKind = JsonValueKind.String, Known.GetString(), Known.ToString())
    End Function

    Private Shared Function Number(ByVal From_ As JsonElement, ByVal Name As String) As Integer
        Dim Known As JsonElement
        If Not From_.TryGetProperty(Name, Known) Then Return 0
        Dim Value As Integer
        ' A number given as text, such as "1920", is parsed from its text form, and anything
        ' unreadable gives 0.
        If Known.ValueKind = JsonValueKind.Number AndAlso Known.TryGetInt32(Value) Then Return Value
        Integer.TryParse(Known.ToString(), Value)
        Return Value
    End Function

    'The 'Containers' entry keyed by 'Path''s extension, given through 'OrdinalIgnoreCase'.
    Public Shared Function ContainerOf(ByVal FullPath As String) As Container
        ' The result is Nothing for an unlisted or absent extension. A Nothing path is read as "".
        Return Containers.FirstOrDefault(Function(C) C.Extension.Equals(IO.Path.GetExtension(If(FullPath, "")), StringComparison.OrdinalIgnoreCase))
    End Function

    'Converts 'Source' with the given 'Options', reporting 'Progress' and honouring 'Cancel'.
    Public Shared Function Convert(ByVal Source As String, ByVal Options As Options, Optional ByVal Progress As Action(Of Integer) = Nothing, Optional ByVal Cancel As CancellationToken = Nothing) As Boolean
        If Tool = "" OrElse Options Is Nothing OrElse String.IsNullOrEmpty(Options.Target) Then Return False
        Dim Told As Description = Describe(Source)
        Dim Wanted As Container = ContainerOf(Options.Target)
        If Wanted Is Nothing Then Return False
        ' ffmpeg writes to a side file that keeps the target's extension, since ffmpeg picks the
        ' container from it. For example, "film.mp4" is written as "film.mp4.part.mp4", and the
        ' real target is replaced only after a clean run.
        Dim Target As String = Options.Target & ".part" & Wanted.Extension
        Dim Args As String = Arguments(Source, Options, Told, Wanted, Target)
        ' Without a description the length is 0, so no progress is reported and the source's
        ' subtitles are not mapped.
        Dim Secs As Double = If(Told Is Nothing, 0, Told.Seconds)
        Dim Success As Boolean = Run(Args, Secs, Progress, Cancel)
        Try
            If Success AndAlso File.Exists(Target) Then
                ' An existing file at the target is overwritten.
                File.Copy(Target, Options.Target, True) : IO.File.Delete(Target)
                Return True
            End If
        Catch Ex As Exception
        End Try
        ' This is reached on any failure. The side file may not exist, and errors while deleting
        ' it are ignored.
        Try : File.Delete(Target) : Catch Ex As Exception : End Try
        Return False
    End Function

    'The command line given to ffmpeg.
    Public Shared Function Arguments(ByVal Source As String, ByVal Options As Options, ByVal Told As Description, ByVal Wanted As Container, ByVal Target As String) As String
        Dim Lines As New List(Of String)
        Lines.Add("-y -hide_banner -nostdin")
        Lines.Add("-i """ & Source & """")
        For Each Added As String In Options.AddedSubtitles
            Lines.Add("-i """ & Added & """")
        Next
        ' Dropped pictures or sound are left unmapped, so ffmpeg writes none.
        If Options.Video <> Treatment.Drop Then Lines.Add("-map 0:v")
        ' The "?" lets a file with no sound convert. "0:v" has no "?", so the source needs at
        ' least one picture stream, and cover images are mapped too.
        If Options.Audio <> Treatment.Drop Then Lines.Add("-map 0:a?")
        If Not Options.DropSubtitles AndAlso Told IsNot Nothing Then
            For Each Subtitle As Stream_ In Told.Subtitles
                ' Kept streams are mapped by their file Index, not by Ordinal.
                If Options.KeptSubtitles.Contains(Subtitle.Index) Then Lines.Add("-map 0:" & Subtitle.Index)
            Next
        End If
        ' Input 0 is the source, so the added files are inputs 1 to Count. ":s" takes every
        ' subtitle stream of each.
        For Input As Integer = 1 To Options.AddedSubtitles.Count
            Lines.Add("-map " & Input & ":s")
        Next
        Select Case Options.Video
            Case Treatment.Copy
                Lines.Add("-c:v copy")
            Case Treatment.Encode
                Lines.Add("-c:v " & Options.VideoCodec & " -crf " & Options.Quality & " -preset medium")
                ' yuv420p forces 8-bit 4:2:0 pictures whatever the source holds.
                If Options.VideoCodec = "libx264" Then Lines.Add("-pix_fmt yuv420p")
        End Select
        Select Case Options.Audio
            Case Treatment.Copy
                Lines.Add("-c:a copy")
            Case Treatment.Encode
                Lines.Add("-c:a " & Options.AudioCodec & " -b:a " & Options.AudioKbps & "k")
        End Select
        ' An empty subtitle codec, as in the AVI entry, turns subtitle output off with "-sn".
        If Wanted.SubtitleCodec = "" Then
            Lines.Add("-sn")
        Else
            ' "copy" keeps subtitles as they are, while the other entries re-encode them into the
            ' container's text format.
            Lines.Add("-c:s " & Wanted.SubtitleCodec)
        End If
        'The '-metadata' flags follow the order of the subtitle maps: kept ones first, then added ones.
        Dim Slot As Integer = 0
        If Not Options.DropSubtitles AndAlso Told IsNot Nothing Then
            For Each Subtitle As Stream_ In Told.Subtitles
                If Not Options.KeptSubtitles.Contains(Subtitle.Index) Then Continue For
                Dim NewName As String = ""
                If Options.Renamed.TryGetValue(Subtitle.Index, NewName) Then Lines.Add(Named(Slot, NewName))
                Slot += 1
            Next
        End If
        For I As Integer = 0 To Options.AddedSubtitles.Count - 1
            ' Names missing from the end of AddedNames count as empty, so that file gets no tags
            ' but still takes its slot.
            Dim Name As String = If(I < Options.AddedNames.Count, Options.AddedNames(I), "")
            If Name <> "" Then Lines.Add(Named(Slot, Name))
            Slot += 1
        Next
        ' faststart moves the index of MP4 and QuickTime files to the front, so playback can start
        ' before the whole file is read.
        If Wanted.Extension = ".mp4" OrElse Wanted.Extension = ".mov" Then Lines.Add("-movflags +faststart")
        ' "-progress pipe:1" sends key=value lines to standard output for Run to parse. "-loglevel
        ' error" limits standard error to errors, which become LastComplaint.
        Lines.Add("-progress pipe:1 -loglevel error")
        Lines.Add("""" & Target & """")
        Return String.Join(" ", Lines)
    End Function

    Private Shared Function Named(ByVal Ordinal As Integer, ByVal Name As String) As String
        Dim Lines As New List(Of String)
        ' Quotes are removed because the title is wrapped in quotes on the command line. A blank
        ' name yields "".
        Dim Piece As String = Name.Trim().Replace("""", "")
        If Piece = "" Then Return ""
        Lines.Add("-metadata:s:s:" & Ordinal & " title=""" & Piece & """")
        Dim Language As String = Languages.CodeOf(Piece)
        ' A language tag is added only when Languages.CodeOf gives a code for the name.
        If Language <> "" Then Lines.Add("-metadata:s:s:" & Ordinal & " language=" & Language)
        Return String.Join(" ", Lines)
    End Function

    'Writes one subtitle stream of a movie to its own file.
    Public Shared Function ExtractSubtitle(ByVal Source As String, ByVal Stream As Stream_, ByVal Target As String) As Boolean
        If Tool = "" OrElse Stream Is Nothing OrElse Stream.Kind <> StreamKind.Subtitle Then Return False
        ' This uses the same side-file scheme as Convert: "film.eng.srt" is written as
        ' "film.eng.srt.part.srt".
        Dim Part As String = Target & ".part" & Path.GetExtension(Target)
        Dim Args As String = "-y -hide_banner -nostdin -i """ & Source & """ -map 0:" & Stream.Index & " -loglevel error """ & Part & """"
        ' Seconds of 0 turns progress reporting off.
        Dim Result As Boolean = Run(Args, 0, Nothing, Nothing)
        Try
            If Result AndAlso File.Exists(Part) Then
                File.Copy(Part, Target, True) : IO.File.Delete(Part)
                Return True
            End If
        Catch Ex As Exception
        End Try
        Try : File.Delete(Part) : Catch Ex As Exception : End Try
        Return False
    End Function

    'The file name for an extracted subtitle: suffixed by its language, else by its number, else nothing.
    Public Shared Function SubtitleFileFor(ByVal Source As String, ByVal Stream As Stream_) As String
        Dim Stem As String = Path.Combine(Path.GetDirectoryName(Source), Path.GetFileNameWithoutExtension(Source))
        ' "+" binds tighter than "&", so Ordinal 2 gives ".3". A stream with no language and
        ' Ordinal 0 gets no suffix, while "film.mkv" with language "eng" gives "film.eng.srt",
        ' and a later "eng" stream at Ordinal 1 gives "film.eng.2.srt", so the two never share a name.
        Dim Suffix As String = If(Stream.Language <> "", "." & Stream.Language, "") & If(Stream.Ordinal > 0, "." & Stream.Ordinal + 1, "")
        Return Stem & Suffix & ".srt"
    End Function

    'Whether the stream holds text subtitles rather than pictures.
    Public Shared Function IsText(ByVal Stream As Stream_) As Boolean
        If Stream Is Nothing Then Return False
        Select Case Stream.Codec.ToLowerInvariant()
            ' Only these codec names count as text; any other name gives False.
            Case "subrip", "srt", "ass", "ssa", "webvtt", "mov_text", "text"
                Return True
        End Select
        Return False
    End Function

    'Runs ffmpeg with the given arguments, reporting progress.
    Private Shared Function Run(ByVal Args As String, ByVal Seconds As Double, ByVal Progress As Action(Of Integer), ByVal Cancel As CancellationToken) As Boolean
        Try
            Dim Info As New ProcessStartInfo(Tool, Args) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True}
            Using ffmpeg As Process = Process.Start(Info)
                Dim Complaints As New StringBuilder
                AddHandler ffmpeg.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Complaints.AppendLine(e.Data)
                ffmpeg.BeginErrorReadLine()
                ' Standard error is drained on another thread while standard output is read here,
                ' so neither pipe can fill and stall ffmpeg.
                Dim Out As String = ffmpeg.StandardOutput.ReadLine()
                Do While Out IsNot Nothing
                    ' Cancellation is seen only when ffmpeg writes a line. The killed run returns
                    ' False, and Convert then deletes the side file.
                    If Cancel.IsCancellationRequested Then
                        Try : ffmpeg.Kill() : Catch Ex As Exception : End Try
                        Return False
                    End If
                    If Out.StartsWith("out_time_ms=", StringComparison.Ordinal) AndAlso Seconds > 0 AndAlso Progress IsNot Nothing Then
                        Dim Microseconds As Long
                        ' 12 is the length of "out_time_ms=". A value that is not a whole number
                        ' is skipped.
                        If Long.TryParse(Out.Substring(12), Microseconds) Then
                            ' out_time_ms is read as microseconds, so 30000000 in a 120-second
                            ' file gives 30 / 120 * 100 = 25. The result is clamped to 0..100.
                            Progress(CInt(Math.Max(0, Math.Min(100, (Microseconds / 1000000.0) / Seconds * 100))))
                        End If
                    End If
                    Out = ffmpeg.StandardOutput.ReadLine()
                Loop
                ' The parameterless WaitForExit also waits for the asynchronous error reading to
                ' end, so Complaints is whole when it is copied.
                ffmpeg.WaitForExit()
                ' This value is shared across all runs, and the cancelled path leaves the previous
                ' value in place.
                LastComplaint = Complaints.ToString().Trim()
                Return ffmpeg.ExitCode = 0
            End Using
        Catch Ex As Exception
            LastComplaint = Ex.Message
            Return False
        End Try
    End Function

    'The error output of the last ffmpeg run.
    Public Shared Property LastComplaint As String = ""

    'Runs a program and returns what it wrote, or "" if it did not finish in time.
    Private Shared Function Ran(ByVal Program As String, ByVal Args As String, ByVal Milliseconds As Integer) As String
        Try
            Dim Info As New ProcessStartInfo(Program, Args) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True}
            Using Running As Process = Process.Start(Info)
                ' Both pipes are read in the background, so the limit below holds while they fill.
                Dim Spoken As Tasks.Task(Of String) = Running.StandardOutput.ReadToEndAsync()
                Running.StandardError.ReadToEndAsync()
                ' A run still going after the limit is killed and gives "".
                If Not Running.WaitForExit(Milliseconds) Then
                    Running.Kill()
                    Return ""
                End If
                Return Spoken.Result
            End Using
        Catch Ex As Exception
            Return ""
        End Try
    End Function
End Class
