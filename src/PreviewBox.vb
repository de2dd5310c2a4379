Imports System.IO

''' <summary>
''' Renders a preview of a file. A text file shows its first characters on a white slip. Any other file shows a thumbnail, or its album art if it is a media file that has some. When no preview can be made, the control shows a message instead. Use <c>Present</c> to set the file and <c>Clear</c> to remove it.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
<System.ComponentModel.DefaultProperty("Caption")>
Public Class PreviewBox : Inherits Control

    Private _Path As String = ""
    Private _Caption As String = ""
    Private _ShowCaption As Boolean = True
    Private Picture As Image = Nothing
    Private Words As String = ""
    Private Asked As Integer = 0

    Private Const CaptionRoom As Integer = 34
    Private Const TextRoom As Integer = 8192

    ''' <summary>
    ''' Optional test for text files. When it is set and <c>AsText(FullPath)</c> returns True, the head of the file is drawn as text. In every other case a thumbnail is fetched. An exception counts as False.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AsText As Func(Of String, Boolean) = Nothing

    ''' <summary>
    ''' Optional gate that runs before anything is fetched. When it is set and <c>Previewable(FullPath)</c> returns False, nothing is fetched and the <c>Unavailable</c> message is shown. An exception counts as True.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Previewable As Func(Of String, Boolean) = Nothing

    ''' <summary>
    ''' Optional thumbnail provider, called as <c>Pictures(path, edge)</c>. The edge is the smaller side of the control, kept between 64 and 512. The returned image is copied. When no provider is set, <c>Thumbnails.Of_</c> is used instead. For a media file with album art from <c>AlbumArt.In_</c>, the art's path is passed rather than the file's.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Pictures As Func(Of String, Integer, Image) = Nothing

    ''' <summary>
    ''' Text drawn faint and centered when the file is refused or no thumbnail could be made for it.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue("Preview unavailable for the selected document type.")>
    Public Property Unavailable As String = "Preview unavailable for the selected document type."

    Private _Refused As Boolean = False

    ''' <summary>
    ''' True when the current file was refused by <c>Previewable</c>, or when no thumbnail could be made for it. It is reset whenever a new file is presented.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Refused As Boolean
        Get
            Return _Refused
        End Get
    End Property

    ''' <summary>
    ''' Font used to draw the head of a text file.
    ''' </summary>
    Private ReadOnly ReadingFont As New Font("Consolas", 7.5!)

    Public Sub New()
        ' Double buffering with all painting in WM_PAINT avoids flicker. ResizeRedraw repaints on
        ' every resize because the layout depends on the size.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        BackColor = SystemColors.Window
        ForeColor = SystemColors.WindowText
        Size = New Size(260, 260)
    End Sub

    ''' <summary>
    ''' Full path of the file that is shown. It is empty when nothing is selected.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Source As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>
    ''' Head of the text that is drawn now. It is empty when the control shows a picture, a message or nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Showing As String
        Get
            Return Words
        End Get
    End Property

    ''' <summary>
    ''' True while a thumbnail is held for the current file.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasPicture As Boolean
        Get
            Return Picture IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shows the file at <c>FullPath</c>. Passing the same path again, in any letter case, does nothing. An empty path clears the control. The text or thumbnail is made on a background task, and results that arrive for an earlier file are thrown away.
    ''' </summary>
    Public Sub Present(FullPath As String)
        ' A Nothing path is treated as empty and clears the control.
        Dim AskedFor As String = If(FullPath, "")
        ' Paths that differ only in letter case count as the same file, so such a call keeps the
        ' current preview and starts no request.
        If String.Equals(AskedFor, _Path, StringComparison.OrdinalIgnoreCase) Then Return
        _Path = AskedFor
        _Caption = SafeName(AskedFor) ' the caption shows the file's name before any preview arrives
        Hand(Nothing) ' the old picture does not belong to the new file
        Words = "" ' drop the old text before asking for the new file
        _Refused = False
        If _Path = "" Then
            Asked += 1 ' answers still coming for the old file are ignored
            Invalidate() ' nothing to ask about - just plain slip
        ElseIf Not Allowed(_Path) Then
            Asked += 1 ' answers still coming for the old file are ignored
            _Refused = True ' the file is not previewed - the Unavailable message is shown
            Invalidate()
        Else
            Fetch() ' make the preview in the background
            Invalidate() ' show the box right away so the preview appears when it is ready
        End If
    End Sub

    Private Function Allowed(FullPath As String) As Boolean
        Dim Gate As Func(Of String, Boolean) = Previewable
        If Gate Is Nothing Then Return True
        Try
            Return Gate.Invoke(FullPath)
        Catch ex As Exception
            ' A gate that throws does not block the preview.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Removes what is shown. This is the same as calling <c>Present</c> with an empty path.
    ''' </summary>
    Public Sub Clear()
        Present("")
    End Sub

    Private Sub Fetch()
        ' Each request takes a new number, and a result is applied only if its number is still
        ' current when it reaches the UI thread. This way a slow answer for an earlier file cannot
        ' overwrite a newer one.
        Asked += 1 ' answers to earlier requests are ignored
        Dim AskedFor As Integer = Asked
        ' For example, a 260 by 200 control asks for a 200 edge, a 40 by 600 control asks for 64,
        ' and a 1000 by 900 control asks for 512.
        Dim Edge As Integer = Math.Max(64, Math.Min(512, Math.Min(Width, Height)))
        If AsText IsNot Nothing AndAlso Asks(_Path) Then
            ' The path is copied so the task keeps the file it was started for, even if _Path
            ' changes meanwhile.
            Dim FullPath As String = _Path
            Task.Run(Sub()
                         Dim Slip As String = Head(FullPath)
                         ' BeginInvoke throws if the handle is destroyed between the check and the
                         ' call. The text is then simply dropped.
                         Try
                             If IsDisposed OrElse Not IsHandleCreated Then Return
                             BeginInvoke(Sub()
                                             If AskedFor <> Asked OrElse IsDisposed Then Return
                                             Words = Slip : Invalidate()
                                         End Sub)
                         Catch ex As Exception
                         End Try
                     End Sub)
            Return
        End If
        Dim Source As String = _Path ' thumbnail routing
        Dim Cover As String = AlbumArt.In_(_Path) ' a media file may carry album art, which is shown instead
        If Cover <> "" Then Source = Cover
        ' The provider is read once on the UI thread, so replacing Pictures later does not change
        ' a request already under way.
        Dim Make As Func(Of String, Integer, Image) = Pictures
        Task.Run(Sub()
                     Dim Made As Image = Nothing
                     If Make IsNot Nothing Then
                         Try
                             Dim Supplied = Make.Invoke(Source, Edge)
                             ' The provider's image is copied into a Bitmap the control owns. The
                             ' control disposes only that copy and leaves the provider's image
                             ' alone.
                             If Supplied IsNot Nothing Then Made = New Bitmap(Supplied)
                         Catch ex As Exception
                             Made = Nothing
                         End Try
                     Else
                         Made = Thumbnails.Of_(Source, Edge, False)
                     End If
                     ' From here on, the image made above is disposed on every path that does not
                     ' end in Hand, so nothing is leaked when the result is dropped.
                     Try
                         If IsDisposed OrElse Not IsHandleCreated Then
                             If Made IsNot Nothing Then Made.Dispose()
                             Return
                         End If
                         BeginInvoke(Sub()
                                         If AskedFor <> Asked OrElse IsDisposed Then
                                             If Made IsNot Nothing Then Made.Dispose()
                                             Return
                                         End If
                                         If Made Is Nothing Then
                                             ' No thumbnail counts as refused, so the Unavailable
                                             ' message replaces the "..." placeholder.
                                             _Refused = True
                                         Else
                                             Hand(Made)
                                         End If
                                         Invalidate() ' a new thing to show
                                     End Sub)
                     Catch ex As Exception
                         If Made IsNot Nothing Then Made.Dispose()
                     End Try
                 End Sub)
    End Sub

    Private Function Asks(FullPath As String) As Boolean
        Try
            Return AsText.Invoke(FullPath)
        Catch ex As Exception
            ' A test that throws sends the file down the thumbnail path instead.
            Return False
        End Try
    End Function

    Private Shared Function Head(FullPath As String) As String
        Try
            ' The encoding is taken from a byte order mark when there is one. At most TextRoom
            ' characters, 8192, are read in one call.
            Using Reader As New StreamReader(FullPath, True)
                Dim Read As Char() = New Char(TextRoom - 1) {}
                Dim Count As Integer = Reader.Read(Read, 0, Read.Length)
                If Count <= 0 Then Return "(empty)"
                Return New String(Read, 0, Count)
            End Using
        Catch ex As Exception
            ' A read failure is shown as text on the slip, not as the Unavailable message.
            Return "(could not be read)"
        End Try
    End Function

    ''' <summary>
    ''' The new image is stored before the old one is disposed, so Picture never refers to a
    ''' disposed image. Passing Nothing only releases the current picture.
    ''' </summary>
    Private Sub Hand(Fresh As Image)
        Dim Old As Image = Picture
        Picture = Fresh
        If Old IsNot Nothing Then Old.Dispose()
    End Sub

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(True)>
    <System.ComponentModel.Description("Show the file's name under the picture.")>
    Public Property ShowCaption As Boolean
        Get
            Return _ShowCaption
        End Get
        Set(Value As Boolean)
            _ShowCaption = Value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue("")>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(Value As String)
            _Caption = If(Value, "")
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Surface = e.Graphics
        Surface.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using Fill As New SolidBrush(BackColor)
            Surface.FillRectangle(Fill, ClientRectangle)
        End Using

        If _Path = "" Then
            Middle(Surface, "Nothing selected.") ' the blank slip is the thing we started with
            Return
        End If

        ' The caption band is taken off the bottom. For a 260 by 260 control with a caption, the
        ' room is 244 by 210.
        Dim Room As New Rectangle(8, 8, Width - 16, Height - 16 - If(_ShowCaption, CaptionRoom, 0))
        ' When the control is too small for a room, only the caption is drawn.
        If Room.Width > 8 AndAlso Room.Height > 8 Then Draw(Surface, Room)

        If _ShowCaption Then Underneath(Surface) ' show where the view is from
    End Sub

    Private Sub Draw(Surface As Graphics, Room As Rectangle)
        ' Text comes first, then the refusal message, then the placeholder while a thumbnail is
        ' still pending.
        If Words <> "" Then
            Read_(Surface, Room)
            Return
        End If
        If _Refused Then
            Middle(Surface, Unavailable)
            Return
        End If
        If Picture Is Nothing Then
            Middle(Surface, "...")
            Return
        End If

        ' The picture is shrunk to fit the room but never enlarged. For example, a 400 by 200
        ' picture in the 244 by 210 room of a 260 by 260 control gets scale 0.61. It is drawn 244
        ' by 122 at (8, 52).
        Dim Scale As Double = Math.Min(Room.Width / Picture.Width, Room.Height / Picture.Height)
        Scale = Math.Min(1.0, Scale)
        Dim Wide As Integer = Math.Max(1, CInt(Picture.Width * Scale))
        Dim Tall As Integer = Math.Max(1, CInt(Picture.Height * Scale))
        Dim Shown As New Rectangle(Room.Left + (Room.Width - Wide) \ 2,
                                   Room.Top + (Room.Height - Tall) \ 2,
                                   Wide,
                                   Tall)
        ' The previous mode is restored so later drawing on this Graphics is not affected.
        Dim Previous = Surface.InterpolationMode
        Surface.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        Surface.DrawImage(Picture, Shown)
        Surface.InterpolationMode = Previous
        Using Edge As New Pen(Color.FromArgb(40, ForeColor))
            Surface.DrawRectangle(Edge, Shown)
        End Using
    End Sub

    Private Sub Read_(Surface As Graphics, Room As Rectangle)
        Using Paper As New SolidBrush(Color.White)
            Surface.FillRectangle(Paper, Room)
        End Using
        Using Edge As New Pen(Color.FromArgb(40, ForeColor))
            Surface.DrawRectangle(Edge, Room)
        End Using
        Dim Inset As New RectangleF(Room.Left + 7, Room.Top + 6, Room.Width - 14, Room.Height - 12)
        ' LineLimit draws only whole lines. Text longer than the room is cut at the last line that
        ' fits, with no ellipsis.
        Using Format As New StringFormat(StringFormatFlags.LineLimit) With {.Trimming = StringTrimming.None},
              Ink As New SolidBrush(Color.FromArgb(210, 20, 20, 20))
            Surface.DrawString(Words, ReadingFont, Ink, Inset, Format)
        End Using
    End Sub

    Private Sub Underneath(Surface As Graphics)
        ' The caption sits in the bottom CaptionRoom band on a single line, and a long name ends
        ' in an ellipsis.
        Dim Plate As New RectangleF(8, Height - CaptionRoom + 2, Width - 16, 30)
        Using Format As New StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.NoWrap
        }, Ink As New SolidBrush(ForeColor)
            Surface.DrawString(_Caption, Font, Ink, Plate, Format)
        End Using
    End Sub

    Private Sub Middle(Surface As Graphics, Says As String)
        Using Format As New StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }, Ink As New SolidBrush(Color.FromArgb(140, ForeColor))
            Surface.DrawString(Says, Font, Ink, New RectangleF(0, 0, Width, Height), Format)
        End Using
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If Words <> "" Then Return
        ' A held picture smaller than the room means the control has grown past the thumbnail, so
        ' a larger one is fetched. Text does not depend on the control's size, so it is never
        ' fetched again here.
        If _Path <> "" AndAlso Picture IsNot Nothing AndAlso Picture.Width < Width - 32 AndAlso Picture.Height < Height - 80 Then Fetch()
    End Sub

    Private Shared Function SafeName(FullPath As String) As String
        Try
            If FullPath = "" Then Return ""
            ' Trailing separators are removed first, so a folder path gives the folder's name
            ' instead of an empty string.
            Return Path.GetFileName(FullPath.TrimEnd(Path.DirectorySeparatorChar))
        Catch ex As Exception
            ' If the name cannot be taken, the whole path becomes the caption.
            Return FullPath
        End Try
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Tasks still running check IsDisposed and dispose their own results.
            Hand(Nothing)
            ReadingFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
