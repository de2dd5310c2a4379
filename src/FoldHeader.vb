' Draws a clickable header band with a bold caption at the left and a chevron at the right.
' Hovering lightens the band, and a left click, or Space or Enter while focused, raises Clicked;
' nothing here changes Open, so a Clicked handler must set it to turn the chevron. Setters and
' focus or hover changes only call Invalidate, and OnPaint redraws everything from the fields.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

<DesignerCategory("Code")>
Friend Class FoldHeader
    Inherits Control

    Public Event Clicked()

    Private _Caption As String = ""
    Private _Open As Boolean = True
    Private _BandColor As Color = SystemColors.ControlLight
    Private Hot As Boolean = False
    ''' <summary>
    ''' Pixels kept clear at the right for the chevron: the caption width excludes them, and the
    ''' chevron centre sits 34 \ 2 = 17 pixels from the right edge.
    ''' </summary>
    Private Const ChevronRoom As Integer = 34

    Public Sub New()
        ' Owner-drawn and double-buffered against flicker; ResizeRedraw keeps the chevron on the
        ' right edge after a resize, and Selectable with TabStop lets the header take keyboard
        ' focus.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        Cursor = Cursors.Hand
        TabStop = True
        ForeColor = SystemColors.ControlText
    End Sub

    <DefaultValue("")>
    Public Property Caption() As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so OnPaint can draw the caption without a null
            ' check.
            _Caption = If(value Is Nothing, "", value)
            Invalidate()
        End Set
    End Property

    <DefaultValue(True)>
    Public Property Open() As Boolean
        Get
            Return _Open
        End Get
        Set(value As Boolean)
            _Open = value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BandColor() As Color
        Get
            Return _BandColor
        End Get
        Set(value As Color)
            _BandColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim BandToDraw As Color
        If Hot Then
            ' The lighter band shows only while the pointer is over the header; OnMouseEnter and
            ' OnMouseLeave flip Hot.
            BandToDraw = ControlPaint.Light(_BandColor, 0.4F)
        Else
            BandToDraw = _BandColor
        End If

        Using BandBrush As New SolidBrush(BandToDraw)
            e.Graphics.FillRectangle(BandBrush, ClientRectangle)
        End Using

        'Bottom border line
        Using BorderPen As New Pen(ControlPaint.Dark(_BandColor, 0.1F))
            ' The border always uses the base colour, so it stays the same while the pointer
            ' hovers.
            e.Graphics.DrawLine(BorderPen, 0, Me.Height - 1, Me.Width, Me.Height - 1)
        End Using

        'String format cleans up the look
        Dim sf As New StringFormat With {
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.NoWrap
        }

        Using TextBrush As New SolidBrush(Me.ForeColor)
            Using BoldFont As New Font(Font, FontStyle.Bold)
                ' The caption box starts 10 pixels in and leaves out ChevronRoom; Math.Max keeps
                ' its width at zero, not negative, on a control narrower than 34 pixels.
                e.Graphics.DrawString(_Caption, BoldFont, TextBrush, New RectangleF(10,
                                                                                    0,
                                                                                    Math.Max(0, Width - ChevronRoom),
                                                                                    Height), sf)
            End Using
        End Using
        sf.Dispose()

        DrawChevron(e.Graphics)

        If Focused Then ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(2, 2, Width - 5, Height - 5))
    End Sub

    Private Sub DrawChevron(Surface As Graphics)
        ' The chevron's half-width grows with height but is capped: a 24-pixel header gives 8.64,
        ' and a 30-pixel one gives min(9, 10.8) = 9.
        Dim Half As Single = Math.Min(9.0F, Me.Height * 0.36F)
        Dim MidX As Single = Me.Width - ChevronRoom \ 2
        Dim MidY As Single = Me.Height / 2.0F
        ' Flex moves the ends and the middle apart by half of Half. At Height 24 and Open it is
        ' -4.32, putting the ends at y 16.32 and the middle at 7.68, so the chevron points up;
        ' closed, it points down.
        Dim Flex As Single = If(_Open, -(Half * 0.5F), Half * 0.5F)

        Dim p1 As New PointF(MidX - Half, MidY - Flex)
        Dim p2 As New PointF(MidX, MidY + Flex)
        Dim p3 As New PointF(MidX + Half, MidY - Flex)

        Dim SaveSmooth As SmoothingMode = Surface.SmoothingMode
        Surface.SmoothingMode = SmoothingMode.AntiAlias

        Using b As New Pen(Me.ForeColor, 1.6F) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round, .LineJoin = LineJoin.Round}
            Surface.DrawLines(b, {p1, p2, p3})
        End Using

        Surface.SmoothingMode = SaveSmooth
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Hot = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        Hot = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then 'Why left?  Well, it’s a headline.
            ' Focus is taken before the event, so the focus rectangle shows and Space or Enter
            ' works afterwards.
            Focus()
            RaiseEvent Clicked()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            RaiseEvent Clicked()
            e.Handled = True
        End If
    End Sub

    Protected Overrides Function IsInputKey(KeyData As Keys) As Boolean
        ' Marks Space and Enter as input keys so they reach OnKeyDown instead of being consumed as
        ' dialog keys, for example by a form's accept button.
        If KeyData = Keys.Space OrElse KeyData = Keys.Enter Then Return True
        Return MyBase.IsInputKey(KeyData)
    End Function

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e) : Invalidate()
    End Sub

End Class
