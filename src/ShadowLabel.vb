' A Label that draws its text twice: first in ShadowColor, shifted right and down by ShadowOffset
' pixels, then in ForeColor at the control's origin, so the main text sits over its shadow. Both
' passes share one StringFormat built from TextAlign. Each property setter invalidates the control
' so that a change repaints it. The ShouldSerialize and Reset pairs tell the designer which
' default values to leave out of generated code: White, MiddleCenter, DarkGray and 3.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
<DesignerCategory("Code")>
Public Class ShadowLabel
    Inherits Label

    Public Sub New()
        InitializeComponent()
        TextAlign = ContentAlignment.MiddleCenter
        'Set default ForeColor to white if not already set
        If ForeColor.IsEmpty OrElse ForeColor = SystemColors.ControlText Then
            ForeColor = Color.White
        End If
        ' SupportsTransparentBackColor allows BackColor to be Transparent, and UpdateStyles
        ' applies the new style bits at once rather than at the next handle creation.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor, True)
        UpdateStyles()
    End Sub

    <System.ComponentModel.Category("Appearance"),
    System.ComponentModel.Description("The color of the text."),
    System.ComponentModel.DefaultValue(GetType(Color), "White"),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
            Invalidate()
        End Set
    End Property
    <System.ComponentModel.Category("Appearance"),
System.ComponentModel.Description("The alignment of the text."),
System.ComponentModel.DefaultValue(GetType(ContentAlignment), "MiddleCenter"),
DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property TextAlign As ContentAlignment
        Get
            Return MyBase.TextAlign
        End Get
        Set(value As ContentAlignment)
            If MyBase.TextAlign <> value Then
                MyBase.TextAlign = value
                Invalidate()
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Appearance"),
    System.ComponentModel.Description("The color of the shadow behind the text."),
    System.ComponentModel.DefaultValue(GetType(Color), "DarkGray"),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property ShadowColor As Color
        Set(value As Color)
            ' Comparing before assigning avoids a repaint when the designer or code sets the same
            ' color again.
            If _shadowColor <> value Then
                _shadowColor = value
                Invalidate()
            End If
        End Set
        Get
            Return _shadowColor
        End Get
    End Property

    <System.ComponentModel.Category("Appearance"),
    System.ComponentModel.Description("The offset distance of the shadow behind the text."),
    System.ComponentModel.DefaultValue(3),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property ShadowOffset As Integer
        Set(value As Integer)
            ' Negative offsets are clamped, so the shadow can only fall down and to the right; a
            ' value of -2 becomes 0, which puts the shadow directly beneath the main text.
            If value < 0 Then value = 0
            If _shadowOffset <> value Then
                _shadowOffset = value
                Invalidate()
            End If
        End Set
        Get
            Return _shadowOffset
        End Get
    End Property

    ''' <summary>
    ''' The designer finds these methods by name; the defaults they test must match the DefaultValue
    ''' attributes and the field initializers, or generated code will store values it should omit.
    ''' </summary>
    Private Function ShouldSerializeForeColor() As Boolean
        Return ForeColor <> Color.White
    End Function
    Public Overrides Sub ResetForeColor()
        ForeColor = Color.White
    End Sub

    Private Function ShouldSerializeTextAlign() As Boolean
        Return TextAlign <> ContentAlignment.MiddleCenter
    End Function

    Private Sub ResetTextAlign()
        TextAlign = ContentAlignment.MiddleCenter
    End Sub

    Private Function ShouldSerializeShadowColor() As Boolean
        Return ShadowColor <> Color.DarkGray
    End Function

    Private Sub ResetShadowColor()
        ShadowColor = Color.DarkGray
    End Sub

    Private Function ShouldSerializeShadowOffset() As Boolean
        Return ShadowOffset <> 3
    End Function

    Private Sub ResetShadowOffset()
        ShadowOffset = 3
    End Sub
    ''' <summary>
    ''' These initializers supply the same defaults that the Reset methods restore.
    ''' </summary>
    Private _shadowColor As Color = Color.DarkGray
    Private _shadowOffset As Integer = 3
    ''' <summary>
    ''' MyBase.OnPaint is never called, so Label's own text drawing is skipped and only the two
    ''' passes below appear, with the shadow drawn first. For example, with offset 3 on a 100x30
    ''' label, the shadow rectangle is (3,3,100,30), so centred text has its shadow 3 pixels right
    ''' and 3 pixels down.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Draw the background (if needed)
        MyBase.OnPaintBackground(e)

        ' Prepare StringFormat for alignment
        Dim sf As New StringFormat With {
        .Alignment = ContentAlignmentToStringAlignment(TextAlign),
        .LineAlignment = ContentAlignmentToLineAlignment(TextAlign),
        .FormatFlags = StringFormatFlags.NoClip
    }

        ' Draw shadow text
        Dim shadowRect As New Rectangle(_shadowOffset, _shadowOffset, Me.Width, Me.Height)
        Using shadowBrush As New SolidBrush(_shadowColor)
            e.Graphics.DrawString(Text, Font, shadowBrush, shadowRect, sf)
        End Using

        ' Draw main text
        Dim mainRect As New Rectangle(0, 0, Me.Width, Me.Height)
        Using textBrush As New SolidBrush(ForeColor)
            e.Graphics.DrawString(Text, Font, textBrush, mainRect, sf)
        End Using
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' This maps only the horizontal part of TextAlign; Case Else catches the three Right values,
    ''' so BottomRight gives Far.
    ''' </summary>
    Private Shared Function ContentAlignmentToStringAlignment(align As ContentAlignment) As StringAlignment
        Select Case align
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                Return StringAlignment.Near
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                Return StringAlignment.Center
            Case Else
                Return StringAlignment.Far
        End Select
    End Function

    ''' <summary>
    ''' This maps the vertical part of TextAlign in the same way; Case Else catches the three Bottom
    ''' values.
    ''' </summary>
    Private Shared Function ContentAlignmentToLineAlignment(align As ContentAlignment) As StringAlignment
        Select Case align
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                Return StringAlignment.Near
            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                Return StringAlignment.Center
            Case Else
                Return StringAlignment.Far
        End Select
    End Function

End Class
