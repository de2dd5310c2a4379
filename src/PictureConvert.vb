Imports System.IO
Imports ImageMagick

''' <summary>
''' Picture conversion - thin wrapper over Magick.NET. One job: take an image in any
''' format and write it out in another.
''' </summary>
Public NotInheritable Class PictureConvert

    ''' <summary>
    ''' Shared members only; no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ' An output format. Each carries its ImageMagick format, whether it's lossy,
    ' and the extensions that identify it.
    Public NotInheritable Class Kind

        Public ReadOnly Extension As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Format As MagickFormat
        Public ReadOnly Lossy As Boolean
        Public ReadOnly Aliases As String()

        Public Sub New(ByVal NewExtension As String, ByVal NewCaption As String, ByVal NewFormat As MagickFormat, ByVal NewLossy As Boolean, ByVal ParamArray NewAliases As String())
            Extension = NewExtension
            Caption = NewCaption
            Format = NewFormat
            Lossy = NewLossy
            ' A caller can pass Nothing explicitly for the ParamArray. An empty array keeps
            ' Aliases.Any in Claims from failing on it.
            Aliases = If(NewAliases, Array.Empty(Of String)())
        End Sub

        Public Function Claims(ByVal Extension_ As String) As Boolean

            ' Null or empty never matches, so a path with no extension gets no kind.
            If String.IsNullOrEmpty(Extension_) Then Return False
            If Extension_.Equals(Extension, StringComparison.OrdinalIgnoreCase) Then Return True

            Return Aliases.Any(Function(A As String) A.Equals(Extension_, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    ' A modest quality default. The lossy formats use it; the others ignore it.
    Public Const DefaultQuality As Integer = 90

    ' All output formats.
    Public Shared ReadOnly Kinds As New List(Of Kind) From {
        New Kind(".jpg", "JPEG", MagickFormat.Jpeg, True, ".jpeg", ".jpe", ".jfif"),
        New Kind(".png", "PNG", MagickFormat.Png, False),
        New Kind(".gif", "GIF", MagickFormat.Gif, False),
        New Kind(".bmp", "Bitmap", MagickFormat.Bmp, False, ".dib"),
        New Kind(".tif", "TIFF", MagickFormat.Tiff, False, ".tiff"),
        New Kind(".webp", "WebP", MagickFormat.WebP, True),
        New Kind(".avif", "AVIF", MagickFormat.Avif, True),
        New Kind(".ico", "Icon", MagickFormat.Ico, False),
        New Kind(".tga", "Targa", MagickFormat.Tga, False)
    }

    ' Standard icon square sizes, largest first. A good icon carries several of these
    ' so Windows can pick whichever fits.
    Public Shared ReadOnly IconSizes() As Integer = {256, 64, 48, 40, 32, 24, 16}

    ''' <summary>
    ''' The kind a target path calls for, or Nothing if its extension isn't one ours
    ''' knows.
    ''' </summary>
    Public Shared Function KindOf(ByVal FullPath As String) As Kind

        ' Only the last extension counts: "a.png.jpg" is JPEG.
        Dim EX As String = Path.GetExtension(If(FullPath, ""))

        Return Kinds.FirstOrDefault(Function(K As Kind) K.Claims(EX))
    End Function

    ' Find the kind that claims EXT, whether it's canonical or an alias. Nothing if the
    ' extension isn't one of those we write.
    Public Shared Function ByExtension(ByVal Extension As String) As Kind

        ' Extension must carry its leading dot: ".jpeg" finds JPEG, "jpeg" finds nothing.
        Return Kinds.FirstOrDefault(Function(K As Kind) K.Claims(Extension))
    End Function

    ''' <summary>
    ''' Convert Source to Target. The output format follows Target's extension, so the
    ''' caller decides where the file lands. Returns whether Target got written.
    ''' </summary>
    Public Shared Function Convert(ByVal Source As String, ByVal Target As String, Optional ByVal Quality As Integer = PictureConvert.DefaultQuality, Optional ByVal Strip As Boolean = False) As Boolean

        Try
            Dim KD As Kind = KindOf(Target)
            ' An unknown target extension fails before the source is even opened.
            If KD Is Nothing Then Return False

            ' Decode-agnostic: ImageMagick reads any format on the way in. For a
            ' multi-frame source such as an animated GIF, the first frame is the one
            ' that gets written.
            Using M As New MagickImage(Source)

                If Strip Then M.Strip()
                ' Clamped to 1-100: 150 becomes 100, and 0 or a negative becomes 1.
                If KD.Lossy Then M.Quality = CUInt(Math.Max(1, Math.Min(100, Quality)))
                ' An icon entry holds each side in one byte (1 to 256), so a larger picture is fitted
                ' within 256 by 256, its shape kept.
                If KD.Format = MagickFormat.Ico AndAlso (M.Width > 256 OrElse M.Height > 256) Then M.Resize(New MagickGeometry(256UI, 256UI))

                ' Writing to a side file and then moving it over Target means an existing
                ' Target is replaced only after a complete encode. A failed write leaves it as
                ' it was.
                Dim Part As String = Target & ".part"

                M.Write(Part, KD.Format)

                File.Copy(Part, Target, True) : IO.File.Delete(Part)
            End Using

            Return File.Exists(Target)
        Catch ex As Exception

            Try

                ' Remove any half-written side file. A failure here is swallowed, so the
                ' method still answers False instead of throwing.
                File.Delete(Target & ".part")

            Catch
            End Try

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Write Source out as a multi-size .ico. Sizes are capped at 256 and must be at
    ''' least 1; the image is squared and scaled per size with a Lanczos filter, each
    ''' size going in as a frame of the one icon.
    ''' </summary>
    Public Shared Function ToIcon(ByVal Source As String, ByVal Target As String, Optional ByVal Sizes As IEnumerable(Of Integer) = Nothing) As Boolean

        Try
            Dim Liked As IEnumerable(Of Integer) = If(Sizes, IconSizes)
            ' Out-of-range sizes are dropped, repeats merged, largest first: {16, 300, 32, 16,
            ' 0} gives {32, 16}.
            Dim Picked As List(Of Integer) = Liked.Where(Function(S As Integer) S >= 1 AndAlso S <= 256).Distinct().OrderByDescending(Function(S As Integer) S).ToList()

            ' Nothing usable is left, so fail without reading the source.
            If Picked.Count = 0 Then Return False

            ' A source may carry more than one image, so we read the collection and take
            ' its first frame - icons here come from a still, not a cel.
            Using Frames As New MagickImageCollection(Source)

                If Frames.Count = 0 Then Return False

                ' A clone, so the edits below stay off the collection's own frame.
                Using Squared As IMagickImage(Of Byte) = Frames(0).Clone()

                    ' Orientation is applied before squaring, so the square is taken of the
                    ' picture as it is shown.
                    Squared.AutoOrient()
                    ' Alpha plus a transparent background make the padding Extent adds
                    ' see-through instead of a solid colour.
                    Squared.Alpha(AlphaOption.Set)
                    Squared.BackgroundColor = MagickColors.Transparent

                    ' Square the canvas, the larger side wins, anchored to the center so
                    ' the picture sits where it was.
                    Dim Side As UInteger = Math.Max(Squared.Width, Squared.Height)

                    ' A 300x200 source becomes 300x300, with 50-pixel bands above and below.
                    If Squared.Width <> Squared.Height Then Squared.Extent(Side, Side, Gravity.Center)

                    Dim Ico As New MagickImageCollection

                    Try

                        For Each S As Integer In Picked

                            ' Each size is cloned from the full-size square, so small frames
                            ' aren't scaled down from already reduced ones.
                            Dim Frame As IMagickImage(Of Byte) = Squared.Clone()

                            Frame.FilterType = FilterType.Lanczos
                            ' The canvas is square, so every frame comes out exactly S by S.
                            Frame.Resize(CUInt(S), CUInt(S))

                            ' Reduce to 8 bits for reasonable sizes.
                            Frame.Depth = 8

                            Ico.Add(Frame)
                        Next

                        Dim Part As String = Target & ".part"

                        Ico.Write(Part, MagickFormat.Ico)
                        File.Copy(Part, Target, True) : IO.File.Delete(Part)

                    Finally
                        ' Ico is disposed even when the write or the move throws.
                        If Ico IsNot Nothing Then Ico.Dispose()
                    End Try
                End Using
            End Using

            Return File.Exists(Target)
        Catch ex As Exception

            Try

                File.Delete(Target & ".part")

            Catch
            End Try

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decode an image on disk into something GDI+ can draw. Magick.NET reads formats
    ''' Windows' own decoder balks at (WebP, AVIF among them), so we hand it the work and
    ''' hand the result back in the shape the rest of the program already knows.
    ''' </summary>
    Public Shared Function Decoded(ByVal FullPath As String) As Image

        Try
            ' A missing or empty path returns Nothing without going to ImageMagick.
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return Nothing

            Using M As New MagickImage(FullPath)

                ' Applies the stored orientation so the picture displays upright.
                M.AutoOrient()

                ' PNG round trip beats copying the pixel buffer by hand: GDI+ decodes
                ' it like any other picture. The cost is one in-memory re-encode of an
                ' already-decoded frame - cheap next to the format decoder doing the
                ' real work.
                M.Format = MagickFormat.Png

                Using Bytes As New MemoryStream

                    M.Write(Bytes)
                    ' Rewind, since FromStream reads from the current position.
                    Bytes.Position = 0

                    Using Raw As Image = Image.FromStream(Bytes)

                        ' The decode stream goes once this scope ends, so the caller
                        ' gets a Bitmap of its own.
                        Return New Bitmap(Raw)
                    End Using
                End Using
            End Using
        Catch ex As Exception

            ' Any decode failure yields Nothing, so callers must check before drawing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The path a conversion result is written to: Source's name under Wanted's extension,
    ''' right next to the original.
    ''' </summary>
    Public Shared Function Beside(ByVal Source As String, ByVal Wanted As Kind) As String

        ' Only the last extension is replaced: "a.b.png" as JPEG gives "a.b.jpg". A source
        ' already ending in Wanted's extension gets its own path back.
        Return Path.ChangeExtension(Source, Wanted.Extension)
    End Function

End Class
