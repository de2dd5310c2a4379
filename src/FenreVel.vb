''' <summary>
''' Paints, as a control's background, the part of the nearest ancestor's BackgroundImage that lies
''' behind the control, then tints it with the control's BackColor. Scaled caches copies of that
''' wallpaper stretched to the ancestor's client size, keyed by image, and all cached copies share
''' the single size held in ScaledAt. WallpaperPanel calls Paint from its own background painting.
''' WallpaperListView instead renders Paint's output into a bitmap that it assigns as its
''' BackgroundImage, rebuilding it when its handle is created, it resizes or it moves. Reset drops
''' the cache and its size, so the next paint rescales the wallpaper.
''' </summary>
Public Module WallpaperBackground

    ''' <summary>
    ''' When the cache reaches this count, the whole cache is cleared rather than dropping a single
    ''' entry.
    ''' </summary>
    Private Const KeepAtMost As Integer = 2

    ''' <summary>
    ''' Keyed by image reference; the bitmaps belong to this module and are disposed only by Forget.
    ''' </summary>
    Private ReadOnly Scaled As New Dictionary(Of Image, Bitmap)
    Private ScaledAt As Size = Size.Empty

    Public Sub Paint(ByVal Target As Control, ByVal e As PaintEventArgs, ByVal Opacity As Integer)
        If Target Is Nothing OrElse e Is Nothing Then Return
        Dim op As Integer = System.Math.Max(0, System.Math.Min(100, Opacity))

        ' Adds up each control's offset within its parent until reaching the ancestor with a
        ' wallpaper. A target at (10,20) inside a panel at (5,5) on such a form gives (15,25), so
        ' the wallpaper is drawn starting at (-15,-25).
        Dim ox As Integer = Target.Left
        Dim oy As Integer = Target.Top
        Dim Source As Control = Target.Parent
        Do While Source IsNot Nothing AndAlso Source.BackgroundImage Is Nothing
            ox += Source.Left
            oy += Source.Top
            Source = Source.Parent
        Loop

        Dim saved As System.Drawing.Drawing2D.Matrix = e.Graphics.Transform
        ' Resets any transform on the Graphics so that rect is measured from the target's client
        ' origin; the Finally block restores the saved transform.
        e.Graphics.ResetTransform()
        Try
            If Source IsNot Nothing AndAlso Source.BackgroundImage IsNot Nothing Then
                Dim rect As New Rectangle(-ox, -oy, Source.ClientSize.Width, Source.ClientSize.Height)
                Dim Surface As Bitmap = Prepared(Source)
                ' With no cached copy, for example after a failed allocation, the wallpaper is
                ' scaled directly on every paint.
                If Surface Is Nothing Then
                    Dim mode As System.Drawing.Drawing2D.InterpolationMode = e.Graphics.InterpolationMode
                    e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                    e.Graphics.DrawImage(Source.BackgroundImage, rect)
                    e.Graphics.InterpolationMode = mode
                Else
                    e.Graphics.DrawImageUnscaled(Surface, rect.Left, rect.Top)
                End If
            Else
                ' With no wallpapered ancestor, the background is cleared to the parent's
                ' BackColor, or to the target's own when it has no parent.
                e.Graphics.Clear(If(Target.Parent IsNot Nothing, Target.Parent.BackColor, Target.BackColor))
            End If

            If op > 0 Then
                ' The alpha is op scaled to 0-255. At 30 it is 76.5, which CInt rounds to the even
                ' 76; 100 makes the overlay fully opaque.
                Using overlay As New SolidBrush(Color.FromArgb(CInt(op * 255 / 100.0), Target.BackColor))
                    e.Graphics.FillRectangle(overlay, Target.ClientRectangle)
                End Using
            End If
        Finally
            e.Graphics.Transform = saved
        End Try
    End Sub

    ''' <summary>
    ''' Returns a cached wallpaper stretched to Source's client size, or Nothing for an empty size,
    ''' a missing image or a failure. The bitmap stays owned by the cache, so callers must not
    ''' dispose it.
    ''' </summary>
    Private Function Prepared(ByVal Source As Control) As Bitmap
        Dim Zone As Size = Source.ClientSize
        If Zone.Width <= 0 OrElse Zone.Height <= 0 Then Return Nothing
        Dim Picture As Image = Source.BackgroundImage
        If Picture Is Nothing Then Return Nothing

        ' Every entry shares one size, so any change in the ancestor's size invalidates them all.
        If ScaledAt <> Zone Then
            Forget()
            ScaledAt = Zone
        End If

        Dim Bound As Bitmap = Nothing
        If Scaled.TryGetValue(Picture, Bound) Then Return Bound

        Try
            If Scaled.Count >= KeepAtMost Then Forget()
            ' Uses a premultiplied ARGB format, which GDI+ draws quickly when copying unscaled.
            Dim Fresh As New Bitmap(Zone.Width, Zone.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(Fresh)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                g.DrawImage(Picture, New Rectangle(0, 0, Zone.Width, Zone.Height))
            End Using
            Scaled(Picture) = Fresh
            ScaledAt = Zone
            Return Fresh
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Disposes every cached bitmap, ignoring disposal errors, and empties the dictionary; ScaledAt
    ''' is left unchanged.
    ''' </summary>
    Private Sub Forget()
        For Each Made As Bitmap In Scaled.Values
            Try
                Made.Dispose()
            Catch ex As Exception
            End Try
        Next
        Scaled.Clear()
    End Sub

    Public Sub Reset()
        Forget()
        ' Clearing ScaledAt as well makes the next Prepared call treat the size as changed.
        ScaledAt = Size.Empty
    End Sub

End Module


<System.ComponentModel.DesignerCategory("Code")>
Public Class WallpaperPanel
    Inherits Panel

    Private _Translucent As Boolean = False
    Private _Opacity As Integer = 30

    Public Sub New()
        ' Double buffering with all painting in WM_PAINT avoids flicker. ResizeRedraw repaints the
        ' whole panel on resize, not just the newly exposed strip.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Show the wallpaper of the nearest ancestor that has one, instead of a solid fill.")>
    Public Property Translucent() As Boolean
        Get
            Return _Translucent
        End Get
        Set(ByVal value As Boolean)
            _Translucent = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(30)>
    <System.ComponentModel.Description("Tint strength over the wallpaper, 0-100. 0 is untouched, 100 hides it.")>
    Public Property Opacity() As Integer
        Get
            Return _Opacity
        End Get
        Set(ByVal value As Integer)
            _Opacity = Math.Max(0, Math.Min(100, value))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If _Translucent Then
            WallpaperBackground.Paint(Me, e, _Opacity)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)
        MyBase.OnScroll(se)
        ' Scrolling moves child controls against the wallpaper, so the children are invalidated
        ' too and repaint their slices.
        If _Translucent Then Invalidate(True)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If _Translucent Then Invalidate(True)
    End Sub

End Class

''' <summary>
''' Gives a ListView the same see-through wallpaper by drawing the ancestor's slice into a private
''' bitmap and assigning it as the list's own non-tiled BackgroundImage.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
Public Class WallpaperListView
    Inherits ListView

    Private _Translucent As Boolean = False
    Private _Opacity As Integer = 30

    Private Slice As Bitmap = Nothing

    Public Sub New()
        DoubleBuffered = True
        BackgroundImageTiled = False
    End Sub

    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Show an ancestor's wallpaper through the list instead of a solid fill.")>
    Public Property Translucent() As Boolean
        Get
            Return _Translucent
        End Get
        Set(ByVal value As Boolean)
            ' An unchanged value returns early, so the bitmap is not rendered again for nothing.
            If _Translucent = value Then Return
            _Translucent = value
            Redraw()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(30)>
    <System.ComponentModel.Description("Tint strength over the wallpaper, 0-100. 100 hides it behind BackColor.")>
    Public Property Opacity() As Integer
        Get
            Return _Opacity
        End Get
        Set(ByVal value As Integer)
            Dim op As Integer = Math.Max(0, Math.Min(100, value))
            If _Opacity = op Then Return
            _Opacity = op
            Redraw()
        End Set
    End Property

    ''' <summary>
    ''' When translucency is off, the background image is removed. Otherwise rendering waits until a
    ''' handle exists and the client area is at least 2x2, and the current slice stays until then.
    ''' </summary>
    Public Sub Redraw()
        If Not _Translucent Then
            Hand(Nothing)
            Return
        End If
        If Not IsHandleCreated OrElse ClientSize.Width < 2 OrElse ClientSize.Height < 2 Then Return

        Dim Fresh As Bitmap = Nothing
        Try
            Fresh = New Bitmap(ClientSize.Width, ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(Fresh)
                ' Wraps the offscreen Graphics in a PaintEventArgs so that the shared Paint
                ' routine can render into the bitmap.
                Using e As New PaintEventArgs(g, New Rectangle(Point.Empty, ClientSize))
                    WallpaperBackground.Paint(Me, e, _Opacity)
                End Using
            End Using
        Catch ex As Exception
            ' On failure the partial bitmap is disposed and the previous slice stays shown.
            If Fresh IsNot Nothing Then Fresh.Dispose()
            Return
        End Try
        Hand(Fresh)
    End Sub

    ''' <summary>
    ''' Swaps the new bitmap in before disposing the old one, so the control never holds a disposed
    ''' image.
    ''' </summary>
    Private Sub Hand(ByVal Fresh As Bitmap)
        Dim Retire As Bitmap = Slice
        Slice = Fresh
        BackgroundImage = Fresh
        If Retire IsNot Nothing Then Retire.Dispose()
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Redraw()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Redraw()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' Moving changes which part of the wallpaper lies behind the list, so the slice is
        ' rebuilt.
        Redraw()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The image is detached from the control before Slice is disposed.
            BackgroundImage = Nothing
            If Slice IsNot Nothing Then
                Slice.Dispose()
                Slice = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
