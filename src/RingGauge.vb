Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms
''' <summary>
''' Paints everything itself: a track ellipse, an arc over it for the share of the range reached,
''' and optional centred text.
''' </summary>
<DesignerCategory("Code"), DefaultProperty("Value")>
Public Class RingGauge
    Inherits Control

    #Region "Declarations and Properties"

    'Private members for the public properties below. I've applied their default values 
    'inline, which can be clearer and more concise than assigning them in a constructor.
    Private _Minimum As Double = 0
    Private _Maximum As Double = 100
    Private _Value As Double = 0
    Private _RingColor As Color = Color.FromArgb(0, 120, 215)
    Private _TrackColor As Color = Color.FromArgb(222, 222, 222)
    Private _Thickness As Integer = 14
    Private _StartAngle As Single = -90 ' Degrees
    Private _Clockwise As Boolean = True
    Private _ShowLabel As Boolean = True
    Private _Caption As String = ""
    Private _SubCaption As String = ""

    ''' <summary>
    ''' The bottom of the range. May be greater than Maximum for a scale that runs backwards.
    ''' </summary>
    <Category("Behavior"), DefaultValue(0.0)>
    <Description("The bottom of the range. May be greater than Maximum for a scale that runs backwards.")>
    Public Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            _Minimum = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The top of the range.
    ''' </summary>
    <Category("Behavior"), DefaultValue(100.0)>
    <Description("The top of the range.")>
    Public Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            _Maximum = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The gauge's current reading.
    ''' </summary>
    <Category("Behavior"), DefaultValue(0.0)>
    Public Property Value As Double
        Get
            Return _Value
        End Get
        Set(value As Double)
            ' Skipping an equal value avoids a repaint on every redundant update.
            If _Value = value Then Return
            _Value = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The current reading as a fraction between 0 and 1.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Fraction As Double
        Get
            ' A zero span would divide by zero, so an empty range reads as 0. The sign of the span
            ' cancels out, so a backwards scale works: Minimum 100, Maximum 0, Value 25 gives
            ' 0.75. Readings outside the range clamp to 0 or 1.
            Dim span As Double = _Maximum - _Minimum
            If span = 0 Then Return 0
            Return Math.Max(0, Math.Min(1, (_Value - _Minimum) / span))
        End Get
    End Property

    ''' <summary>
    ''' Changes Minimum and Maximum together with the current reading, without triggering an
    ''' intermediate repaint.
    ''' </summary>
    Public Sub SetRange(Least As Double, Most As Double, Now_ As Double)
        ' The fields are written directly so only one repaint is queued. Nothing is checked here;
        ' Fraction clamps the reading when painting.
        _Minimum = Least
        _Maximum = Most
        _Value = Now_
        Invalidate()
    End Sub

    ''' <summary>
    ''' The color of the filled part of the ring.
    ''' </summary>
    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Description("The color of the filled part of the ring.")>
    Public Property RingColor As Color
        Get
            Return _RingColor
        End Get
        Set(value As Color)
            _RingColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The color of the unfilled remainder.
    ''' </summary>
    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Description("The color of the unfilled remainder.")>
    Public Property TrackColor As Color
        Get
            Return _TrackColor
        End Get
        Set(value As Color)
            _TrackColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' How thick the ring is, in pixels.
    ''' </summary>
    <Category("Appearance"), DefaultValue(14)>
    <Description("How thick the ring is, in pixels.")>
    Public Property Thickness As Integer
        Get
            Return _Thickness
        End Get
        Set(value As Integer)
            ' Keeps the pen width at least 1 pixel.
            _Thickness = Math.Max(1, value)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Where the ring begins, in degrees, with zero at the right ("three o'clock").
    ''' The default is straight up.
    ''' </summary>
    <Category("Appearance"), DefaultValue(-90.0F)>
    Public Property StartAngle As Single
        Get
            Return _StartAngle
        End Get
        Set(value As Single)
            _StartAngle = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Whether the ring fills in clockwise or counter-clockwise.
    ''' </summary>
    <Category("Appearance"), DefaultValue(True)>
    Public Property Clockwise As Boolean
        Get
            Return _Clockwise
        End Get
        Set(value As Boolean)
            _Clockwise = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Whether to show a reading (Caption, or the percentage if there is none) in the middle.
    ''' </summary>
    <Category("Appearance"), DefaultValue(True)>
    <Description("Show a reading in the middle of the ring.")>
    Public Property ShowLabel As Boolean
        Get
            Return _ShowLabel
        End Get
        Set(value As Boolean)
            _ShowLabel = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' An optional reading to show in the middle of the ring, in place of the percentage.
    ''' </summary>
    <Category("Appearance"), DefaultValue("")>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = If(value, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' An optional secondary line of text shown beneath the Caption.
    ''' </summary>
    <Category("Appearance"), DefaultValue("")>
    Public Property SubCaption As String
        Get
            Return _SubCaption
        End Get
        Set(value As String)
            _SubCaption = If(value, "")
            Invalidate()
        End Set
    End Property

    #End Region
    #Region "Painting"

    Public Sub New()
        ' SupportsTransparentBackColor has to be set before BackColor becomes Transparent, which a
        ' control without that style rejects. ResizeRedraw is needed because the ring's size
        ' follows the client size.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        ForeColor = SystemColors.ControlText
        Size = New Size(120, 120)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Surface As Graphics = e.Graphics
        Surface.SmoothingMode = SmoothingMode.AntiAlias
        Surface.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' The pen is centred on the ellipse outline, so half the thickness spills outside the
        ' rectangle on each side. Subtracting the full thickness plus 2 keeps the stroke inside.
        ' At 120 by 120 with thickness 14, side is 104, the ring starts at 8 and the stroke's
        ' outer edge is at 1.
        Dim side As Integer = Math.Min(ClientSize.Width, ClientSize.Height) - _Thickness - 2
        ' Too small to show anything useful, so nothing is drawn.
        If side <= 4 Then Return
        Dim Ring As New Rectangle((ClientSize.Width - side) \ 2,
                                  (ClientSize.Height - side) \ 2, side, side)

        'The track, then the fill over the top of it.
        Using TrackPen As New Pen(_TrackColor, _Thickness)
            Surface.DrawEllipse(TrackPen, Ring)
        End Using

        ' Degrees of arc to fill, so a fraction of 0.25 gives 90.
        Dim Sweeping As Single = CSng(Fraction * 360)
        If Sweeping > 0 Then
            Using RingPen As New Pen(_RingColor, _Thickness)
                ' Round caps reach half the pen width past each end, so on short arcs they would
                ' overstate the reading. They are only used above 12 degrees.
                If Sweeping > 12 Then RingPen.StartCap = LineCap.Round : RingPen.EndCap = LineCap.Round
                ' GDI+ measures angles clockwise, so a negative sweep fills counter-clockwise from
                ' the same start.
                Surface.DrawArc(RingPen, Ring, _StartAngle, If(_Clockwise, Sweeping, -Sweeping))
            End Using
        End If

        If _ShowLabel Then Middle(Surface, Ring)
    End Sub

    ''' <summary>
    ''' Draws the Caption (or percentages, if there is none) plus SubCaption in the middle of the Ring.
    ''' </summary>
    Private Sub Middle(Surface As Graphics, Ring As Rectangle)
        Dim Reading As String = If(_Caption <> "", _Caption, Percentage())
        If Reading = "" AndAlso SubCaption = "" Then Return

        'The Ring is hollow, so never let any text get anywhere near as wide as the hole it fills.
        Dim Hole As Integer = Ring.Width - _Thickness * 2
        Dim CaptionSize As Single = Math.Max(7, Hole / 4.2F)
        Using BigFont As New Font(Font.FontFamily, CaptionSize, FontStyle.Bold),
              Ink As New SolidBrush(ForeColor)
            Dim LineSize As SizeF = Surface.MeasureString(Reading, BigFont)
            Dim SubSize As SizeF = SizeF.Empty
            ' SmallFont only exists when there is a SubCaption, so it is disposed in the Finally
            ' rather than by a Using.
            Dim SmallFont As Font = Nothing

            Try
                If SubCaption <> "" Then
                    ' About 7.5 for a caption size of 18.1, never under 6.5.
                    SmallFont = New Font(Font.FontFamily, Math.Max(6.5F, CaptionSize / 2.4F))
                    SubSize = Surface.MeasureString(SubCaption, SmallFont)
                End If

                'Both lines together, centred as a pair.
                Dim PairHeight As Single = LineSize.Height + SubSize.Height
                Dim TextTop As Single = Ring.Top + (Ring.Height - PairHeight) / 2

                Surface.DrawString(Reading, BigFont, Ink,
                                   Ring.Left + (Ring.Width - LineSize.Width) / 2, TextTop)

                If SmallFont IsNot Nothing Then
                    ' Moves the SubCaption 45% of the way towards the colour behind it, so it
                    ' reads as secondary.
                    Using Faded As New SolidBrush(Blend(ForeColor, BackColorBehind(), 0.45F))
                        Surface.DrawString(SubCaption, SmallFont, Faded,
                                           Ring.Left + (Ring.Width - SubSize.Width) / 2, TextTop + LineSize.Height)
                    End Using
                End If
            Finally
                SmallFont?.Dispose()
            End Try
        End Using
    End Sub

    Private Function Percentage() As String
        ' Rounds to a whole percent, so a fraction of 0.996 shows as 100% though the ring is not
        ' quite full.
        Return (Fraction * 100).ToString("0") & "%"
    End Function

    ''' <summary>
    ''' The colour the Ring is painted onto, which the SubCaption is faded towards.
    ''' </summary>
    Private Function BackColorBehind() As Color
        ' A transparent control shows its parent, so the parent's colour is what the text actually
        ' sits on.
        If BackColor.A > 0 AndAlso BackColor <> Color.Transparent Then Return BackColor
        If Parent IsNot Nothing Then Return Parent.BackColor
        ' Without a parent, the system control colour is assumed.
        Return SystemColors.Control
    End Function

    Private Shared Function Blend(Ink As Color, Ground As Color, Towards As Single) As Color
        ' A linear mix per channel: 0 gives Ink and 1 gives Ground, so ink 0 and ground 240 at
        ' 0.45 gives 108. CInt keeps the subtraction out of Byte arithmetic, which would overflow
        ' when Ground is darker than Ink. The result is always opaque.
        Return Color.FromArgb(Ink.R + (CInt(Ground.R) - Ink.R) * Towards,
                              Ink.G + (CInt(Ground.G) - Ink.G) * Towards,
                              Ink.B + (CInt(Ground.B) - Ink.B) * Towards)
    End Function

    #End Region

End Class
