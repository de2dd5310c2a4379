Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' A pie chart generator, composed of Slices
''' </summary>
''' <remarks>
''' Example code to paint JPG to a 360x360 PictureBox:
''' <code>
''' Dim Chart As New PieChart() With {.Slices={
'''     New PieChart.Slice(Color.Gold, "This gold slice here", 1),
'''     New PieChart.Slice(Color.Silver, "This silver slice there", 1),
'''     New PieChart.Slice(Color.Black, "This black slice here", 1),
'''     New PieChart.Slice(Color.SandyBrown, "This bronze slice there", 1)
''' }.ToList()}
''' Me.PictureBox1.Image = Chart.Image(New Size(360, 360), My.Resources.OverlayJpg)
''' </code>
''' </remarks>
Public Class PieChart
    ''' <summary>
    ''' A slice of pie in a PieChart
    ''' </summary>
    Public Class Slice
        ''' <summary>
        ''' How much of a total this slice represents
        ''' </summary>
        Public Value As Single
        ''' <summary>
        ''' The Color of this Slice
        ''' </summary>
        Public Color As Color
        ''' <summary>
        ''' A label for this Slice.
        ''' </summary>
        ''' <remarks>
        ''' If the parent PieChart contains an Overlay, this may not describe the actual resulting color.
        ''' As 30% opacity is used, greys may become off-white, blacks may become grey, and colors may fade.
        ''' </remarks>
        Public Label As String
        ''' <summary>
        ''' The angle, in degrees, where this Slice begins. Calculated by Image property on parent PieChart.
        ''' </summary>
        Public StartAngle As Single = 0
        ''' <summary>
        ''' The number of degrees this Slice takes starting from the StartAngle. Calculated by Image property on parent PieChart.
        ''' </summary>
        Public SweepAngle As Single = 0
        ''' <summary>
        ''' The percentage of the total of all Values in the parent's Slices. Calculated by Image property on parent PieChart.
        ''' </summary>
        Public Percentage As Single = 0
        ''' <param name="Value">How much of the whole this Slice represents. Probably should be a number greater than zero.</param>
        ''' <param name="Color">The color of this Slice</param>
        ''' <param name="Label">A label (should be unique) identifying this Slice</param>
        Public Sub New(Color As Color, Optional Label As String = "", Optional Value As Single = 0)
            Me.Color = Color : Me.Label = Label : Me.Value = Value
        End Sub
    End Class
    ''' <summary>
    ''' The slices of pie of this PieChart. If no Slices are added, the Image indexer will return an empty Bitmap.
    ''' </summary>
    Public Slices As New List(Of Slice)
    ''' <summary>
    ''' The image to be overlaid on top of the final Image. Will be painted at 30% opacity.
    ''' </summary>
    Public ReadOnly Property Overlay As Image
    ''' <summary>
    ''' Opacity at which an overlay is painted, to ensure contrast.
    ''' </summary>
    ''' <remarks>
    ''' Black will become grey, grey will become white, and yellow will become pale.
    ''' </remarks>
    Const OverlayOpacity As Single = 0.3F
    ''' <param name="Overlay">Optional; an image to be painted, at 30% opacity, over the whole of the final pie chart image.</param>
    ''' <remarks>
    ''' Colors get lighter when painted at 30% opacity. White remains white, black becomes dark grey, and yellow becomes pale.
    ''' To avoid those color changes, ensure the provided overlay jpg is monochrome.
    ''' It does not need to be square.
    ''' </remarks>
    Public Sub New(Optional Overlay As Image = Nothing)
        Me.Overlay = Overlay
    End Sub
    ''' <summary>
    ''' Adds a pie Slice to the chart; the angle of the slice is decided by the Slice's Value, divided by the total of the Values in all Slices of this Chart
    ''' </summary>
    ''' <param name="Color">Color of the new pie slice. Try to contrast with other Slices of pie.</param>
    ''' <param name="Label">Optional; an identifier for this pie slice.</param>
    ''' <param name="Value">Optional; numerator in calculating (Value / Total X 100) percentages. More or less, the absolute percentage represented by this new pie slice</param>
    Public Sub Add(Color As Color, Optional Label As String = "", Optional Value As Single = 0)
        Slices.Add(New Slice(Color, Label, Value))
    End Sub
    ''' <summary>
    ''' Total of the Values of all Slices
    ''' </summary>
    Public ReadOnly Property Total As Single
        Get
            Dim Result As Single = 0
            For Each Slice In Slices
                Result += Slice.Value
            Next : Return Result
        End Get
    End Property
    ''' <param name="Size">Width and height in pixels</param>
    ''' <returns>A square bitmap at 96 pixels per inch, with some transparency, overlaid with this chart's Overlay</returns>
    Default Public ReadOnly Property Image(Size As UInt16) As Image
        Get
            Return Image(New Size(Size, Size), Overlay)
        End Get
    End Property
    ''' <summary>
    ''' Constructs a bitmap with the provided dimensions, representing a pie chart of the Slices in this PieChart. The indexer will return an empty bitmap if no Slices were added.
    ''' </summary>
    ''' <param name="Size">Dimensions, in pixels, of the resulting image</param>
    ''' <param name="Overlay">Optional; an image to be painted, at 30% opacity, over the whole of the final pie chart image. No overlay is painted if omitted or provided Nothing.</param>
    ''' <returns>A bitmap with pie chart representing relative values in Slices, with anti-aliased circumference at 96 pixels per inch</returns>
    Default Public ReadOnly Property Image(Size As Size, Optional Overlay As Image = Nothing) As Image
        Get
            ' 32-bit ARGB with a transparent clear keeps the area outside the circle see-through.
            Dim Result As New Bitmap(Size.Width, Size.Height, PixelFormat.Format32bppArgb), RenderRectangle As Rectangle
            Result.SetResolution(96, 96)
            Using Implement As Graphics = Graphics.FromImage(Result)
                Implement.Clear(Color.Transparent)
                ' This returns the cleared, fully transparent bitmap when there are no Slices or
                ' all Values are zero, and avoids dividing by a zero Total below.
                If Total = 0 Then Return Result
                Dim CurrentAngle As Single = 0
                For Each Slice In Slices
                    ' For example, Values 3 and 1 give a Total of 4. The first Slice gets 75%,
                    ' starting at 0° and sweeping 270°; the second gets 25%, starting at 270° and
                    ' sweeping 90°.
                    Slice.Percentage = (Slice.Value / Total) * 100
                    Slice.StartAngle = CurrentAngle
                    Slice.SweepAngle = (Slice.Value / Total) * 360
                    ' Slices are laid out in list order, so each one starts where the previous one
                    ' ended.
                    CurrentAngle += Slice.SweepAngle
                Next
                Implement.SmoothingMode = SmoothingMode.AntiAlias
                Implement.InterpolationMode = InterpolationMode.HighQualityBicubic
                Implement.PixelOffsetMode = PixelOffsetMode.HighQuality
                Implement.CompositingQuality = CompositingQuality.HighQuality
                ' The rectangle is one pixel short of the bitmap on the right and bottom, so the
                ' anti-aliased rim stays inside the image.
                RenderRectangle = New Rectangle(0, 0, Size.Width - 1, Size.Height - 1)
                For Each Slice In Slices
                    ' Slices with zero or negative sweep are not drawn, but they still took part
                    ' in the angle layout above.
                    If Slice.SweepAngle <= 0 Then Continue For
                    Using Brush As New SolidBrush(Slice.Color)
                        ' A Slice holding the whole Total is drawn as a full ellipse, with no
                        ' wedge edges.
                        If Slice.SweepAngle >= 360 Then
                            Implement.FillEllipse(Brush, RenderRectangle)
                        Else : Implement.FillPie(Brush, RenderRectangle, Slice.StartAngle, Slice.SweepAngle)
                        End If
                    End Using
                Next
                ' This uses the Overlay parameter, which hides the class property of the same
                ' name. Calling this indexer without an Overlay draws none, even when the chart
                ' has one; only the UInt16 indexer passes the chart's own Overlay.
                If Overlay IsNot Nothing Then DrawOverlay(Implement, Overlay, RenderRectangle)
            End Using
            Return Result
        End Get
    End Property
    ''' <param name="Implement">Graphics instance to provide the Graphics Image</param>
    ''' <param name="Overlay">Image to draw at 30% opacity</param>
    ''' <param name="Rect">Size of the resulting Image</param>
    Private Shared Sub DrawOverlay(
        Implement As Graphics,
        Overlay As Image,
        Rect As Rectangle
    )
        ' Matrix33 scales alpha, so every overlay pixel is drawn at 30% of its own opacity.
        Dim Impress As New ColorMatrix With {.Matrix33 = OverlayOpacity}
        Using Attributes As New ImageAttributes()
            Attributes.SetColorMatrix(Impress,
                                      ColorMatrixFlag.Default,
                                      ColorAdjustType.Bitmap)
            Using Clip As New GraphicsPath()
                ' Clipping to the same ellipse keeps the overlay on the disc and leaves the
                ' corners transparent.
                Clip.AddEllipse(Rect)
                ' The graphics state is saved so the clip is removed afterward, even when
                ' DrawImage throws.
                Dim P As GraphicsState = Implement.Save()
                Try
                    Implement.SetClip(Clip, CombineMode.Intersect)
                    ' The whole overlay is stretched to the rectangle, so a non-square overlay
                    ' loses its aspect ratio.
                    Implement.DrawImage(Overlay,
                                        Rect,
                                        0,
                                        0,
                                        Overlay.Width,
                                        Overlay.Height,
                                        GraphicsUnit.Pixel,
                                        Attributes)
                Finally
                    Implement.Restore(P)
                End Try
            End Using
        End Using
    End Sub
    ''' <returns>Legend of percentages and labels corresponding to slices of the returned chart</returns>
    Public Overrides Function ToString() As String
        ' No legend is produced when nothing has been counted.
        If Total = 0 Then Return ""
        Dim Percent As Integer, Result As String = ""
        For Each Slice In Slices
            ' CInt rounds half to even, so 12.5% shows as 12%. Slices under 0.5% are left out, and
            ' the shown percentages need not add up to 100; three equal Slices show 33% each.
            Percent = CInt((Slice.Value / Total) * 100)
            If Percent > 0 Then
                If Result.Length > 0 Then Result &= "; "
                Result &= Slice.Label & ": " & CStr(Percent) & "%"
            End If
        Next : Return Result
    End Function
End Class
