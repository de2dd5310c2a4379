Imports FenreVel.HarmonyMode

''' <summary>
''' Lets the designer wire up ColorChanged when the control is double-clicked.
''' </summary>
<System.ComponentModel.DefaultEvent("ColorChanged")>
Public Class ColorWheel

    Private wheelBitmap As Bitmap
    ''' <summary>
    ''' Half the smaller side, in whole pixels. It stays zero until GenerateWheel has run at a size
    ''' of at least 10 pixels.
    ''' </summary>
    Private wheelRadius As Integer
    Private isDragging As Boolean = False

    ''' <summary>
    ''' Mirror of the primary marker. Hue is kept in [0, 360) and saturation in [0, 1] by
    ''' SyncPrimaryHSFromMarker.
    ''' </summary>
    Private _hue As Double = 0
    Private _sat As Double = 1.0

    ''' <summary>
    ''' The primary marker always sits at index 0. RecalculateMarkers and the constructor add it
    ''' first, and removal never takes it.
    ''' </summary>
    Private markers As New List(Of ColorMarker)
    Private activeMarker As ColorMarker = Nothing

    Public Sub New()
        InitializeComponent()
        DoubleBuffered = True
        ResizeRedraw = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)

        ' Create a primary marker and set harmony to None by default
        markers.Clear()
        ' Hue 0 points right along +x. Because screen y grows downward, hue increases clockwise.
        markers.Add(New ColorMarker(0, 1.0, True))
        SyncPrimaryHSFromMarker()
        RecalculateMarkers()
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Hue() As Double
        Get
            Return _hue
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Saturation() As Double
        Get
            Return _sat
        End Get
    End Property

    ' SelectedColor returns the color at the primary marker (not just pointer HSV)
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property SelectedColor() As Color
        Get
            ' Value is fixed at 1.0, so this color and every harmony color comes from hue and
            ' saturation alone.
            Return SuperColors.FromHSV(New HsvColor(_hue, _sat, 1.0), Nothing)
        End Get
    End Property

    ' Primary marker color explicit property for clarity
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property PrimaryColor() As Color
        Get
            Dim primary = GetPrimaryMarker()
            If primary Is Nothing Then Return Color.Empty
            Return SuperColors.FromHSV(New HsvColor(primary.Hue, primary.Saturation, 1.0), Nothing)
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property HarmonyColors() As IReadOnlyList(Of Color)
        Get
            ' In list order, so the primary color is first.
            Dim result As New List(Of Color)(markers.Count)

            For Each m In markers
                result.Add(SuperColors.FromHSV(New HsvColor(m.Hue, m.Saturation, 1.0), Nothing))
            Next

            Return result.AsReadOnly()
        End Get
    End Property

    Public Sub SetPrimaryHueSaturation(ByVal NewHue As Double, ByVal NewSaturation As Double)
        ' For example, -30 becomes 330 and a saturation of 1.4 becomes 1.
        _hue = NormalizeHue(NewHue)
        _sat = Clamp01(NewSaturation)

        Dim primary = GetPrimaryMarker()
        If primary IsNot Nothing Then
            primary.Hue = _hue
            primary.Saturation = _sat
        End If

        ' Rebuilds the harmony peers around the new primary. In FreeStyle the other markers stay
        ' where they are.
        RecalculateMarkers()
        Invalidate()

        ' Fire change event so preview machinery updates
        RaiseEvent ColorChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        GenerateWheel()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' The wheel is centred in a square of the smaller side. For 600x400 that gives wheelSize 400, x
        ' 100, y 0. HitTestMarker, DrawMarkers and GetHSFromMouse use the same offset, so all four
        ' must change together.
        Dim wheelSize = Math.Min(Width, Height)
        Dim x = (Width - wheelSize) \ 2
        Dim y = (Height - wheelSize) \ 2

        ' Draw color wheel
        If wheelBitmap IsNot Nothing Then
            e.Graphics.DrawImage(wheelBitmap, x, y)
        End If

        DrawMarkers(e.Graphics)
    End Sub


    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Right-click only removes non-primary markers, and only in FreeStyle. In other modes a
        ' right click falls through to the code below.
        If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso Harmony = HarmonyMode.FreeStyle Then
            Dim hit = HitTestMarker(e.Location)
            If hit IsNot Nothing AndAlso Not hit.IsPrimary Then
                markers.Remove(hit)
                activeMarker = Nothing
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
                Invalidate()
            End If
            Return
        End If

        ' Capture keeps the drag going when the pointer leaves the control. OnMouseUp releases it.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then Capture = True

        ' Hit-test first: if user clicked an existing marker, drag/select it.
        ' This takes priority over all other behaviour so you can always grab
        ' the primary marker regardless of mode.
        activeMarker = HitTestMarker(e.Location)
        If activeMarker IsNot Nothing Then
            ' Allow dragging for primary markers and in FreeStyle for all markers
            isDragging = (Harmony = HarmonyMode.FreeStyle OrElse activeMarker.IsPrimary)
            If isDragging Then UpdateHSFromMouse(e.Location)
            Return
        End If

        ' Not a marker hit. Behaviour depends on harmony mode.
        If Harmony = HarmonyMode.FreeStyle Then
            ' In FreeStyle clicking empty space adds a marker until the maximum
            ' limit is reached.
            If markers.Count < Math.Max(1, MaxFreeStyleMarkers) Then
                Dim hs = GetHSFromMouse(e.Location)
                Dim nm As New ColorMarker(hs.Item1, hs.Item2, False)
                markers.Add(nm)
                activeMarker = nm
                isDragging = True
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
                Invalidate()
            End If
            Return
        End If

        ' Default modes: clicking empty space moves the primary marker directly under cursor
        activeMarker = GetPrimaryMarker()
        isDragging = True
        UpdateHSFromMouse(e.Location)
    End Sub

    Private Function HitTestMarker(ByVal pt As Point) As ColorMarker
        Dim wheelSize = Math.Min(Width, Height)
        Dim x = (Width - wheelSize) \ 2
        Dim y = (Height - wheelSize) \ 2

        For Each m In markers
            Dim p = MarkerToPoint(m)
            Dim dx = pt.X - (p.X + x)
            Dim dy = pt.Y - (p.Y + y)
            Dim dist = Math.Sqrt(Math.Pow(dx, 2) + Math.Pow(dy, 2))
            ' 10-pixel grab radius. The first match in list order wins, so the primary beats any
            ' peer that overlaps it.
            If dist <= 10 Then Return m
        Next
        Return Nothing
    End Function

    Private Sub GenerateWheel()
        ' Below 10 pixels the previous bitmap and radius are kept.
        If Width < 10 OrElse Height < 10 Then Return

        Dim wheelSize = Math.Min(Width, Height)
        ' Integer division: a 301-pixel side gives radius 150.
        wheelRadius = wheelSize \ 2
        If wheelBitmap IsNot Nothing Then wheelBitmap.Dispose()
        wheelBitmap = New Bitmap(wheelSize, wheelSize)

        Dim cx = wheelRadius
        Dim cy = wheelRadius

        For y = 0 To wheelSize - 1
            For x = 0 To wheelSize - 1
                ' Calculate coordinates
                Dim dx As Double = x - cx
                Dim dy As Double = y - cy

                Dim dist = Math.Sqrt(dx * dx + dy * dy)

                ' Outside circle if distance is larger than bitmap radius
                If dist <= wheelRadius Then
                    Dim theta = Math.Atan2(dy, dx)
                    ' Atan2 gives -180..180 degrees. Adding 360 and taking Mod 360 maps this to
                    ' [0, 360); for example -90 (top of the wheel) becomes 270.
                    Dim pixelHue = ((theta * 180 / Math.PI) + 360) Mod 360
                    ' Saturation rises linearly from 0 at the centre to 1 at the rim.
                    Dim sat = dist / wheelRadius
                    wheelBitmap.SetPixel(x, y, SuperColors.FromHSV(New HsvColor(pixelHue, sat, 1.0), Nothing))
                Else
                    wheelBitmap.SetPixel(x, y, Color.Transparent)
                End If
            Next
        Next
    End Sub

    Private Sub DrawMarkers(ByVal g As Graphics)
        Dim wheelSize = Math.Min(Width, Height)
        Dim x = (Width - wheelSize) \ 2
        Dim y = (Height - wheelSize) \ 2

        ' Increase smoothing on the iteration draw
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        For Each m In markers
            Dim p = MarkerToPoint(m)
            Dim markerSize = If(m.IsPrimary, 12, 10)

            Dim rect As New RectangleF(CSng(p.X + x - markerSize / 2),
                                       CSng(p.Y + y - markerSize / 2),
                                       CSng(markerSize), CSng(markerSize))

            Using markerPen As New Pen(If(m.IsPrimary, Color.Black, Color.Gray), 2)
                g.DrawEllipse(markerPen, rect)
            End Using
        Next
    End Sub

    Private Sub UpdateHSFromMouse(ByVal pt As Point)
        ' Ensure we have an active marker to update
        If activeMarker Is Nothing Then
            Return
        End If

        ' Calculate polar coordinates from mouse coordinates
        Dim hs = GetHSFromMouse(pt)

        ' Always update the active marker and recalculate it's harmony peers
        activeMarker.Hue = hs.Item1
        activeMarker.Saturation = hs.Item2

        ' Keeps Hue and Saturation current in FreeStyle too, where RecalculateMarkers is skipped.
        If activeMarker.IsPrimary Then SyncPrimaryHSFromMarker()
        ' In FreeStyle every marker is independent, so the others must not be rebuilt.
        If Harmony <> HarmonyMode.FreeStyle Then RecalculateMarkers()

        ' Display changes
        RaiseEvent ColorChanged(Me, EventArgs.Empty)
        Invalidate()
    End Sub

    Private _harmony As HarmonyMode = HarmonyMode.None

    ' Way of showing up on the designer property editor
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property Harmony() As HarmonyMode
        Get
            Return _harmony
        End Get
        Set(ByVal value As HarmonyMode)
            _harmony = value
            RecalculateMarkers()
            Invalidate()
            RaiseEvent ColorChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ' Angle between "center" and "sides" for adjacent shades
    Private _adjacentAngle As Double = 30.0

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(30.0)>
    Public Property AdjacentAngle As Double
        Get
            Return _adjacentAngle
        End Get
        Set(value As Double)
            ' Keep values sane
            _adjacentAngle = Math.Max(0, Math.Min(180, value))
            ' The value is always stored. It only takes effect on the next rebuild in Adjacent
            ' mode.
            If Harmony = HarmonyMode.Adjacent Then
                RecalculateMarkers()
                Invalidate()
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property


    ' Angle between tetradic smears
    Private _tetradAngle As Double = 90.0

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(90.0)>
    Public Property TetradAngle As Double
        Get
            Return _tetradAngle
        End Get
        Set(value As Double)
            ' 90 gives a square, other values a rectangle, and 0 stacks the markers in pairs.
            _tetradAngle = Math.Max(0, Math.Min(180, value))
            If Harmony = HarmonyMode.Tetradic Then
                RecalculateMarkers()
                Invalidate()
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ' Maximum number of markers allowed in FreeStyle mode (including the primary)
    Private _maxFreeStyleMarkers As Integer = 5

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(5)>
    Public Property MaxFreeStyleMarkers As Integer
        Get
            Return _maxFreeStyleMarkers
        End Get
        Set(value As Integer)
            ' At least 1, so the primary always fits.
            _maxFreeStyleMarkers = Math.Max(1, value)
            If Harmony = HarmonyMode.FreeStyle AndAlso markers.Count > _maxFreeStyleMarkers Then
                ' Trims from the end and stops if only the primary would be left.
                While markers.Count > _maxFreeStyleMarkers
                    Dim last As ColorMarker = markers.Last()
                    If last IsNot Nothing AndAlso Not last.IsPrimary Then
                        markers.Remove(last)
                    Else
                        Exit While
                    End If
                End While
                RaiseEvent ColorChanged(Me, EventArgs.Empty)
                Invalidate()
            End If
        End Set
    End Property

    Private Sub RecalculateMarkers()
        ' Ensure the primary marker exists
        EnsurePrimaryMarker()
        Dim primary = GetPrimaryMarker()
        If primary Is Nothing Then Return

        ' Keep the classic HS value in sync with the draggable primary marker.
        SyncPrimaryHSFromMarker()
        ' FreeStyle keeps the markers the user placed.
        If Harmony = HarmonyMode.FreeStyle Then Return

        Dim h = primary.Hue
        Dim sRef = primary.Saturation

        ' Clear and re-add primary
        markers.Clear()
        markers.Add(primary)

        Select Case Harmony
            Case HarmonyMode.None
            ' Primary only

            Case HarmonyMode.Monochromatic
                ' Two extra shades (same hue, different sat)
                Dim satLow = Clamp01(sRef - 0.35)
                Dim satHigh = Clamp01(sRef + 0.2)
                ' The 0.001 tolerance stops a shade from being stacked onto an existing marker
                ' after clamping.
                If Math.Abs(satLow - sRef) > 0.001 Then
                    markers.Add(New ColorMarker(h, satLow, False))
                End If
                If Math.Abs(satHigh - sRef) > 0.001 AndAlso Math.Abs(satHigh - satLow) > 0.001 Then
                    markers.Add(New ColorMarker(h, satHigh, False))
                End If

            Case HarmonyMode.Adjacent
                ' Two markers to either side using adjacent angle
                Dim hL = NormalizeHue(h - _adjacentAngle)
                Dim hR = NormalizeHue(h + _adjacentAngle)
                markers.Add(New ColorMarker(hL, sRef, False))
                markers.Add(New ColorMarker(hR, sRef, False))

            Case HarmonyMode.Complementary
                ' Opposite hue (180°)
                Dim hC = NormalizeHue(h + 180)
                markers.Add(New ColorMarker(hC, sRef, False))

            Case HarmonyMode.Triadic
                ' Two markers at ±120°
                Dim hT1 = NormalizeHue(h + 120)
                ' 240 is the same as -120.
                Dim hT2 = NormalizeHue(h + 240)
                markers.Add(New ColorMarker(hT1, sRef, False))
                markers.Add(New ColorMarker(hT2, sRef, False))

            Case HarmonyMode.Tetradic
                ' Rectangle: primary + secondary at +tetrad angle, opposite pair at +180
                Dim d = _tetradAngle
                Dim hT1 = NormalizeHue(h + d)
                Dim hT2 = NormalizeHue(h + 180)
                Dim hT3 = NormalizeHue(h + 180 + d)
                markers.Add(New ColorMarker(hT1, sRef, False))
                markers.Add(New ColorMarker(hT2, sRef, False))
                markers.Add(New ColorMarker(hT3, sRef, False))

        End Select
    End Sub

    Private Sub EnsurePrimaryMarker()
        If markers.Count = 0 Then
            ' An empty list is rebuilt from the stored hue and saturation.
            markers.Add(New ColorMarker(_hue, _sat, True))
            Return
        End If

        Dim primary = markers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.IsPrimary)
        If primary Is Nothing Then
            ' With no primary flagged, the first marker is promoted.
            markers(0).IsPrimary = True
        End If
    End Sub

    Private Function GetPrimaryMarker() As ColorMarker
        Return markers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.IsPrimary)
    End Function

    Private Sub SyncPrimaryHSFromMarker()
        Dim primary = GetPrimaryMarker()
        If primary Is Nothing Then Return

        _hue = NormalizeHue(primary.Hue)
        _sat = Clamp01(primary.Saturation)
        ' Writes the normalized values back, so the marker and _hue/_sat never differ.
        primary.Hue = _hue
        primary.Saturation = _sat
    End Sub

    Private Function GetHSFromMouse(ByVal pt As Point) As Tuple(Of Double, Double)
        ' Make sure wheelRadius is non-zero; generate wheel if necessary
        If wheelRadius <= 0 Then
            ' May run before any resize has built the wheel. If the control is still too small,
            ' this falls back to the centre (0, 0).
            GenerateWheel()
            If wheelRadius <= 0 Then Return Tuple.Create(0.0, 0.0)
        End If

        Dim wheelSize = Math.Min(Width, Height)
        Dim x = (Width - wheelSize) \ 2
        Dim y = (Height - wheelSize) \ 2

        Dim cx = wheelSize / 2.0
        Dim cy = wheelSize / 2.0

        Dim mx = pt.X - x
        Dim my = pt.Y - y

        Dim dx = mx - cx
        Dim dy = my - cy

        Dim angle = Math.Atan2(dy, dx)
        Dim dist = Math.Sqrt(dx * dx + dy * dy)

        Dim h = angle * 180 / Math.PI
        h = NormalizeHue(h)

        ' Saturation is always clamped inside the outside rim
        Dim s = Clamp01(dist / wheelRadius)

        Return Tuple.Create(h, s)
    End Function

    ' Convert a hue value to a value between 0 and 360
    Private Function NormalizeHue(ByVal h As Double) As Double
        ' VB Mod keeps the sign of the dividend: -30 Mod 360 is -30, so 360 is added to give 330.
        Dim r = h Mod 360
        If r < 0 Then r += 360
        Return r
    End Function

    ' Clamp a "value" (saturation) between 0 and 1
    Private Function Clamp01(ByVal v As Double) As Double
        If v < 0 Then Return 0
        If v > 1 Then Return 1
        Return v
    End Function

    ' Convert a marker to a set of "drawable" coordinates
    Private Function MarkerToPoint(ByVal m As ColorMarker) As PointF
        ' Coordinates are relative to the wheel square. Callers add the centring offset.
        Dim wheelSize = Math.Min(Width, Height)
        Dim cx = CSng(wheelSize / 2.0)
        Dim cy = CSng(wheelSize / 2.0)

        Dim rad = m.Hue * Math.PI / 180.0
        Dim dist = m.Saturation * wheelRadius

        ' Same orientation as GenerateWheel, so each marker sits on the pixel of its own color.
        Dim nx = cx + dist * Math.Cos(rad)
        Dim ny = cy + dist * Math.Sin(rad)

        Return New PointF(CSng(nx), CSng(ny))
    End Function

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        ' Only track motion if currently dragging and active marker
        If Not isDragging Then Return
        ' Ignores moves without the left button, including after a right-click press in
        ' non-FreeStyle modes.
        If (e.Button And MouseButtons.Left) <> MouseButtons.Left Then Return

        UpdateHSFromMouse(e.Location)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        isDragging = False
        Capture = False
        ' Clearing this ends the drag so later moves change nothing.
        activeMarker = Nothing
    End Sub

    Private Shared Function HueToRGB(ByVal p As Double, ByVal q As Double, ByVal t As Double) As Double
        If t < 0 Then t += 1
        If t > 1 Then t -= 1
        If t < 1.0 / 6.0 Then Return p + (q - p) * 6 * t
        If t < 1.0 / 2.0 Then Return q
        If t < 2.0 / 3.0 Then Return p + (q - p) * (2.0 / 3.0 - t) * 6
        Return p
    End Function

    ' Designer-friendly advertisement of the event:
    Public Event ColorChanged(ByVal sender As Object, ByVal e As EventArgs)

End Class
