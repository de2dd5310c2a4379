''' <summary>
''' A horizontal level bar for things such as volume or seeking. It draws the filled share set by <c>Fraction</c> and can draw a round grip. A left click raises <c>Moved</c> with the level under the mouse. When <c>Slides</c> is on, dragging raises it too. The bar never changes <c>Fraction</c> by itself.
''' </summary>
Public Class Rail : Inherits Control

    Private _Fraction As Single = 0.0F
    Private _Track As Color = Color.FromArgb(70, 70, 70)
    Private _Filled As Color = Color.FromArgb(0, 150, 255)
    Private _GripInk As Color = Color.Gainsboro
    Private _DimInk As Color = Color.FromArgb(110, 110, 110)
    Private _Grip As Boolean = False
    Private _Faded As Boolean = False
    Private _Slides As Boolean = False
    Private _Thickness As Integer = 4

    Private Sliding As Boolean = False

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        ' The transparent back colour is accepted only because SupportsTransparentBackColor is set
        ' just above. Windows Forms refuses it otherwise.
        BackColor = Color.Transparent
        Size = New Size(100, 20)
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Level from 0 to 1. Values outside that range are clamped. A change redraws the bar but does not raise <c>Moved</c>.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(0.0F)>
    <System.ComponentModel.Description("How much of the bar is filled, 0 to 1.")>
    Public Property Fraction As Single
        Get
            Return _Fraction
        End Get
        Set(value As Single)
            Dim Clamped As Single = Math.Max(0.0F, Math.Min(1.0F, value))
            ' Setting the same level again does not repaint.
            If _Fraction = Clamped Then Return
            _Fraction = Clamped
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Colour of the whole bar.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The color of the whole bar.")>
    Public Property Track As Color
        Get
            Return _Track
        End Get
        Set(value As Color)
            _Track = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Colour of the filled part. The filled part is not drawn while <c>Faded</c> is on.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The color of the filled part.")>
    Public Property Filled As Color
        Get
            Return _Filled
        End Get
        Set(value As Color)
            _Filled = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Colour of the grip while <c>Faded</c> is off.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The color of the grip.")>
    Public Property GripInk As Color
        Get
            Return _GripInk
        End Get
        Set(value As Color)
            _GripInk = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Colour of the grip while <c>Faded</c> is on.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The color of the grip when faded.")>
    Public Property DimInk As Color
        Get
            Return _DimInk
        End Get
        Set(value As Color)
            _DimInk = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Draws a round knob at the end of the filled part. It uses <c>GripInk</c>, or <c>DimInk</c> while <c>Faded</c> is on.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("A round knob at the filled end.")>
    Public Property Grip As Boolean
        Get
            Return _Grip
        End Get
        Set(value As Boolean)
            If _Grip = value Then Return
            _Grip = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' When on, the filled part is not drawn and the grip uses <c>DimInk</c>, as for a muted volume.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Dim and unfilled: a muted volume.")>
    Public Property Faded As Boolean
        Get
            Return _Faded
        End Get
        Set(value As Boolean)
            If _Faded = value Then Return
            _Faded = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' When on, dragging with the left button held raises <c>Moved</c> at every mouse move until the button is released. It is off by default, so only the click raises <c>Moved</c>.
    ''' </summary>
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Whether dragging along the bar moves it, as well as clicking.")>
    Public Property Slides As Boolean
        Get
            Return _Slides
        End Get
        Set(value As Boolean)
            ' This setting has no look of its own, so no repaint is needed.
            _Slides = value
        End Set
    End Property

    ''' <summary>
    ''' Height of the bar in pixels, centered vertically in the control. It is at least 1.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(4)>
    <System.ComponentModel.Description("How tall the bar is drawn, down the middle of the control.")>
    Public Property Thickness As Integer
        Get
            Return _Thickness
        End Get
        Set(value As Integer)
            _Thickness = Math.Max(1, value)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The designer finds these by name. Each default must match the initial value of its field, so
    ''' that only changed colours are written to designer code.
    ''' </summary>
    Private Function ShouldSerializeTrack() As Boolean
        Return _Track <> Color.FromArgb(70, 70, 70)
    End Function
    Private Function ShouldSerializeFilled() As Boolean
        Return _Filled <> Color.FromArgb(0, 150, 255)
    End Function
    Private Function ShouldSerializeGripInk() As Boolean
        Return _GripInk <> Color.Gainsboro
    End Function
    Private Function ShouldSerializeDimInk() As Boolean
        Return _DimInk <> Color.FromArgb(110, 110, 110)
    End Function

    ''' <summary>
    ''' Rectangle of the bar. It is centered vertically, <c>Thickness</c> tall and as wide as the control.
    ''' </summary>
    Private ReadOnly Property Line_ As Rectangle
        Get
            ' For example, Height 20 and Thickness 4 put the top of the bar at y 8.
            Return New Rectangle(0, (Height - _Thickness) \ 2, Math.Max(1, Width), _Thickness)
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim Surface = e.Graphics
        Surface.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim Line = Line_

        Using Lane As New SolidBrush(_Track)
            Surface.FillRectangle(Lane, Line)
        End Using

        ' For example, a 100 pixel bar at Fraction 0.3 fills 30 pixels.
        Dim FillWidth As Integer = CInt(Line.Width * _Fraction) ' width of the filled part
        If FillWidth > 0 AndAlso Not _Faded Then ' nothing is filled at zero or while faded
            Using Lit As New SolidBrush(_Filled)
                Surface.FillRectangle(Lit, Line.Left, Line.Top, FillWidth, Line.Height)
            End Using
        End If

        If _Grip Then
            Dim GripSize As Integer = _Thickness + 5
            Using Ink As New SolidBrush(If(_Faded, _DimInk, _GripInk))
                ' The grip is centered on the end of the fill and is drawn even while Faded hides
                ' the fill. With Thickness 4 it is 9 pixels wide, so at Fraction 0 about half of
                ' it falls outside the left edge.
                Surface.FillEllipse(Ink, Line.Left + FillWidth - GripSize \ 2, Line.Top + Line.Height \ 2 - GripSize \ 2, GripSize, GripSize)
            End Using
        End If
    End Sub

    Private Function At(X As Integer) As Single
        ' For example, on a 100 pixel bar X 25 gives 0.25, and X -30 or 140 during a drag gives 0
        ' or 1. Max(1, Width) avoids dividing by zero when the control has no width.
        Return CSng(Math.Max(0.0, Math.Min(1.0, X / Math.Max(1, Width))))
    End Function

    ''' <summary>
    ''' A left click raises <c>Moved</c> with the level under the mouse. When <c>Slides</c> is on, the click also starts a drag that <c>OnMouseMove</c> follows.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        ' Moved is raised before the drag starts, so a click alone already reports a level.
        RaiseEvent Moved(At(e.X))
        If _Slides Then
            Sliding = True
            ' Capturing the mouse keeps moves coming while the pointer is outside the control,
            ' where At clamps the level to 0 or 1.
            Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' A move with no drag under way raises nothing, so hovering never reports a level.
        If Sliding Then RaiseEvent Moved(At(e.X))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Any button release ends the drag and frees the mouse. Turning Slides off does not end a
        ' drag already under way.
        If Sliding Then Sliding = False : Capture = False
    End Sub

    ''' <summary>
    ''' Raised with the level under the mouse when the bar is clicked or dragged. The control does not change <c>Fraction</c> itself, so set <c>Fraction</c> from the handler to move the bar.
    ''' </summary>
    Public Event Moved(Fraction As Single)

End Class
