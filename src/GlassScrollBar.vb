' A drawn scroll bar whose Value stays between Minimum and Most, where Most is Maximum minus
' LargeChange plus one, but never below Minimum. The range setters re-assign Value through its own
' setter, so the clamp and the ValueChanged event live in one place. Thumb turns Value into a
' rectangle inside Lane, and ValueAt turns a thumb edge back into a value, so dragging and
' painting share one geometry. A press either starts a captured drag of the thumb or pages by
' LargeChange toward the click. Painting fills the track and then draws a rounded thumb whose ink
' depends on CanScroll.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
<DefaultEvent("ValueChanged")>
Public Class GlassScrollBar
    Inherits Control

    Public Event ValueChanged As EventHandler

    Private _Orientation As Orientation = Orientation.Vertical
    Private _Minimum As Integer = 0
    Private _Maximum As Integer = 100
    Private _LargeChange As Integer = 10
    Private _SmallChange As Integer = 1
    Private _Value As Integer = 0

    Private _Translucent As Boolean = False
    Private _Tint As Integer = 20

    Private _Track As Color = Color.FromArgb(28, 0, 0, 0)
    Private _ThumbInk As Color = Color.FromArgb(110, 255, 255, 255)
    Private _ThumbEdge As Color = Color.FromArgb(90, 0, 0, 0)
    Private _DimInk As Color = Color.FromArgb(40, 255, 255, 255)

    ''' <summary>
    ''' Dragging is set on a press inside the thumb and cleared on release. HeldAt is the pointer's
    ''' distance from the thumb's leading edge at that press, so the thumb keeps its offset under
    ''' the pointer while dragged.
    ''' </summary>
    Private Dragging As Boolean = False
    Private HeldAt As Integer = 0

    Public Sub New()
        ' ResizeRedraw is needed because Lane and Thumb are computed from the current size.
        ' Selectable is set while TabStop stays off.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        TabStop = False
        Width = 12
        Height = 12
    End Sub

    <Category("Behavior"), DefaultValue(Orientation.Vertical)>
    Public Property Orientation As Orientation
        Get
            Return _Orientation
        End Get
        Set(value As Orientation)
            _Orientation = value
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(value As Integer)
            _Minimum = value
            If _Maximum < _Minimum Then
                _Maximum = _Minimum
            End If
            ' Reassigning the current value re-clamps it to the new range, and raises ValueChanged
            ' only if the clamp moved it.
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(value As Integer)
            ' Maximum is never set below Minimum; the current Value is then re-clamped to the new
            ' range.
            _Maximum = Math.Max(_Minimum, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(10)>
    Public Property LargeChange As Integer
        Get
            Return _LargeChange
        End Get
        Set(value As Integer)
            ' The value is at least 1. Because LargeChange shifts Most and the thumb length, Value
            ' is re-clamped and the bar repainted.
            _LargeChange = Math.Max(1, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(1)>
    Public Property SmallChange As Integer
        Get
            Return _SmallChange
        End Get
        Set(value As Integer)
            ' No repaint here, since SmallChange only sizes Nudge steps and plays no part in the
            ' drawing.
            _SmallChange = Math.Max(1, value)
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Most As Integer
        Get
            ' This is the highest reachable Value, leaving room for a full page before Maximum:
            ' with 0, 100 and LargeChange 10 it is 91. With LargeChange 200 it falls back to
            ' Minimum and CanScroll turns false.
            Return Math.Max(_Minimum, _Maximum - _LargeChange + 1)
        End Get
    End Property

    <Category("Behavior"), DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            Dim Clamped As Integer = Math.Max(_Minimum, Math.Min(Most, value))
            ' Equal values return early, so ValueChanged fires only on a real change and the
            ' re-clamping setters stay quiet.
            If Clamped = _Value Then Exit Property
            _Value = Clamped
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanScroll As Boolean
        Get
            Return Enabled AndAlso Most > _Minimum
        End Get
    End Property

    Public Sub Page(Pages As Integer)
        Me.Value = _Value + Pages * _LargeChange
    End Sub

    Public Sub Nudge(Lines As Integer)
        Me.Value = _Value + Lines * _SmallChange
    End Sub

    <Category("Appearance"), DefaultValue(False)>
    Public Property Translucent As Boolean
        Get
            Return _Translucent
        End Get
        Set(value As Boolean)
            _Translucent = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(20)>
    Public Property Tint As Integer
        Get
            Return _Tint
        End Get
        Set(value As Integer)
            ' Tint is kept within 0 to 100 before being passed to WallpaperBackground.Paint.
            _Tint = Math.Max(0, Math.Min(100, value))
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Track As Color
        Get
            Return _Track
        End Get
        Set(value As Color)
            _Track = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property ThumbInk As Color
        Get
            Return _ThumbInk
        End Get
        Set(value As Color)
            _ThumbInk = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property ThumbEdge As Color
        Get
            Return _ThumbEdge
        End Get
        Set(value As Color)
            _ThumbEdge = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property DimInk As Color
        Get
            Return _DimInk
        End Get
        Set(value As Color)
            _DimInk = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property Vertical As Boolean
        Get
            Return _Orientation = Orientation.Vertical
        End Get
    End Property

    Private ReadOnly Property Lane As Rectangle
        Get
            ' Leaves 2 pixels at each end along the axis; Max(1, ...) keeps the length positive on
            ' a tiny control.
            Return If(Vertical, New Rectangle(0, 2, Width, Math.Max(1, Height - 4)), New Rectangle(2, 0, Math.Max(1, Width - 4), Height))
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property Thumb As Rectangle
        Get
            Dim Corridor As Rectangle = Lane
            Dim Span As Integer = Math.Max(1, _Maximum - _Minimum + 1)
            Dim Length As Integer = If(Vertical, Corridor.Height, Corridor.Width)
            ' The thumb length is the page's share of the lane, but at least 24 pixels, or the
            ' whole lane if that is shorter. A 200-high bar has a 196 lane, and 10/101 of it is
            ' 19, so the thumb is 24.
            Dim ThumbLength As Integer = Math.Max(Math.Min(Length, 24), CInt(Length * Math.Min(1.0, CDbl(_LargeChange) / Span)))
            Dim Travel As Integer = Math.Max(0, Length - ThumbLength)
            ' With travel 172 and Value 45 of Most 91, the offset is CInt(172 * 45 / 91) = 85.
            Dim Offset As Integer = If(Most > _Minimum, CInt(Travel * (_Value - _Minimum) / (Most - _Minimum)), 0)
            ' The thumb is inset 3 pixels on each side across the axis, and is at least 2 wide.
            Return If(Vertical, New Rectangle(Corridor.Left + 3, Corridor.Top + Offset, Math.Max(2, Corridor.Width - 6), ThumbLength), New Rectangle(Corridor.Left + Offset, Corridor.Top + 3, ThumbLength, Math.Max(2, Corridor.Height - 6)))
        End Get
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        If _Translucent Then
            WallpaperBackground.Paint(Me, e, _Tint)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim Paint As Graphics = e.Graphics
        Paint.SmoothingMode = SmoothingMode.AntiAlias

        If _Track.A > 0 Then
            Dim Corridor As Rectangle = Lane
            Using Stain As New SolidBrush(_Track)
                Paint.FillRectangle(Stain, Corridor)
            End Using
        End If

        ' The thumb is skipped only when the range cannot scroll and the control is disabled.
        ' Otherwise a thumb that cannot scroll is drawn in DimInk with no edge.
        If Most <= _Minimum AndAlso Not Enabled Then Exit Sub

        Dim Slider As Rectangle = Thumb
        ' This is half the thumb's cross width, so with Rounded the ends become full semicircles.
        Dim Radius As Integer = Math.Max(2, If(Vertical, Slider.Width, Slider.Height) \ 2)

        Using Bead As GraphicsPath = Rounded(Slider, Radius)
            Using Ink As New SolidBrush(If(CanScroll, _ThumbInk, _DimInk))
                Paint.FillPath(Ink, Bead)
            End Using
            If CanScroll AndAlso _ThumbEdge.A > 0 Then
                Using Edge As New Pen(_ThumbEdge, 1.0F)
                    Paint.DrawPath(Edge, Bead)
                End Using
            End If
        End Using
    End Sub

    Private Shared Function Rounded(Box As Rectangle, Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' The arc diameter is capped at the box's shorter side so the four corner arcs never
        ' cross.
        Dim Curve As Integer = Math.Max(1, Math.Min(Radius * 2, Math.Min(Box.Width, Box.Height)))
        Path.AddArc(Box.Left, Box.Top, Curve, Curve, 180, 90)
        Path.AddArc(Box.Right - Curve, Box.Top, Curve, Curve, 270, 90)
        Path.AddArc(Box.Right - Curve, Box.Bottom - Curve, Curve, Curve, 0, 90)
        Path.AddArc(Box.Left, Box.Bottom - Curve, Curve, Curve, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function

    Private Function Along(e As MouseEventArgs) As Integer
        Return If(Vertical, e.Y, e.X)
    End Function

    Private Function ValueAt(Edge As Integer) As Integer
        Dim Corridor As Rectangle = Lane
        Dim Slider As Rectangle = Thumb
        Dim Length As Integer = If(Vertical, Corridor.Height, Corridor.Width)
        Dim ThumbLength As Integer = If(Vertical, Slider.Height, Slider.Width)
        Dim Travel As Integer = Math.Max(1, Length - ThumbLength)
        Dim Start As Integer = If(Vertical, Corridor.Top, Corridor.Left)
        ' This inverts the offset in Thumb: an edge 85 pixels past Start, with travel 172 and Most
        ' 91, gives CInt(85 / 172 * 91) = 45. Travel is at least 1, which avoids division by zero.
        Return _Minimum + CInt((Edge - Start) / Travel * (Most - _Minimum))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> Windows.Forms.MouseButtons.Left OrElse Not CanScroll Then Exit Sub

        Dim Slider As Rectangle = Thumb
        If Slider.Contains(e.Location) Then
            Dragging = True
            HeldAt = Along(e) - If(Vertical, Slider.Top, Slider.Left)
            ' Capture keeps move and up events coming when the pointer leaves the control
            ' mid-drag.
            Capture = True
        Else
            ' A press before the thumb pages back, and anywhere after it pages forward.
            Page(If(Along(e) < If(Vertical, Slider.Top, Slider.Left), -1, 1))
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Subtracting HeldAt gives where the thumb's leading edge should be, which ValueAt
        ' converts back to a value.
        If Dragging Then Me.Value = ValueAt(Along(e) - HeldAt)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Dragging Then
            Dragging = False
            Capture = False
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' CanScroll depends on Enabled, so the thumb's ink changes with it.
        Invalidate()
    End Sub

End Class
