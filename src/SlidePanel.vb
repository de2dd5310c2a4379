Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

' A single page in a SlideBox, carrying its own tab caption and tab menu.
<DesignerCategory("Code")>
Public Class SlidePanel
    Inherits Panel

    Public Sub New(NewCaption As String)
        Caption = NewCaption
        BackColor = SystemColors.Control
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    ' The colour the surface can stand for: a solid fill, or, when translucent, a tint.
    <Category("Appearance"), Description("Fill color, or the tint over the wallpaper when Translucent is on.")>
    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set
            MyBase.BackColor = Value
            Invalidate()
            ' A tab's face is derived from its panel's BackColor, so the tab must repaint too.
            If Tab IsNot Nothing Then Tab.Invalidate()
        End Set
    End Property

    Friend Tab As SlideTab

    Private _OnStrip As Boolean = True
    Friend Home As SlideBox
    <DefaultValue(True)>
    Public Property OnStrip As Boolean
        Get
            Return _OnStrip
        End Get
        Set
            ' This avoids rearranging the box when the value does not change.
            If _OnStrip = Value Then Exit Property
            _OnStrip = Value
            ' Before the panel belongs to a box, only the flag is stored.
            If Home IsNot Nothing Then Home.Rearrange(Me)
        End Set
    End Property

    <DefaultValue(False)>
    Public Property AtEnd As Boolean = False

    <DefaultValue("")>
    <Description("The tab label for this panel.")>
    Public Property Caption As String = ""

#Region "Tab menu"

    ' The menu this panel offers for its tab.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TabMenu As ContextMenuStrip = Nothing

    ' The callback through which the tab menu is handed on.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TabMenuWanted As Action(Of ContextMenuStrip) = Nothing

#End Region

#Region "Wallpaper"

    ' When True, WallpaperBackground paints the surface, tinted with Opacity.
    ' When False (the default), the surface is drawn from BackColor as an ordinary panel.
    <DefaultValue(False)>
    Public Property Translucent As Boolean
        Get
            Return _Translucent
        End Get
        Set
            _Translucent = Value
            Invalidate()
        End Set
    End Property
    Private _Translucent As Boolean = False

    ' The opacity of the tint used by WallpaperBackground, kept within 0 to 100.
    <DefaultValue(30)>
    Public Property Opacity As Integer
        Get
            Return _Opacity
        End Get
        Set
            ' Out-of-range values are clamped, not rejected: 150 becomes 100, and -5 becomes 0.
            _Opacity = Math.Max(0, Math.Min(100, Value))
            Invalidate()
        End Set
    End Property
    Private _Opacity As Integer = 30

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' Translucent panels hand the whole background to WallpaperBackground with the clamped
        ' Opacity. Otherwise the ordinary panel fill from BackColor is used.
        If _Translucent Then WallpaperBackground.Paint(Me, e, _Opacity) Else MyBase.OnPaintBackground(e)
    End Sub

#End Region

End Class

' The tab for one SlidePanel on a SlideBox's strip: a labelled, vertical area, picked up
' by a click. The caption is written along the tab; a chosen tab takes the colour of its
' own panel.
<DesignerCategory("Code")>
Friend Class SlideTab
    Inherits Control

    Public Sub New(NewText As String, NewOwner As SlideBox)
        Owner = NewOwner
        Text = NewText
        Font = New Font("Segoe UI", 7.5!)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Cursor = Cursors.Hand
    End Sub

    Private ReadOnly Owner As SlideBox
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set
            _Selected = Value
            Invalidate()
        End Set
    End Property
    Private _Selected As Boolean = False
    Private Hot As Boolean = False

    ' The width the tab needs to show its whole caption, in the bold weight it wears
    ' when chosen, so that a chosen tab is never too narrow.
    Public ReadOnly Property PreferredExtent As Integer
        Get
            Using g = CreateGraphics(), bold As New Font(Font, FontStyle.Bold)
                ' The width is measured in bold, so selecting a tab never clips its caption. The
                ' 14 leaves 7 on each side, matching the x offset of 7 in OnPaint. A caption
                ' measuring 50.4 gives 50 + 14 = 64.
                Return CInt(g.MeasureString(Text, bold).Width) + 14
            End Using
        End Get
    End Property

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

    Private Function Faces() As Color
        ' Tabs that match the strip carry the strip's colour, lightened while the mouse
        ' is over a tab that is not chosen.
        If Owner IsNot Nothing AndAlso Owner.TabsMatchStrip Then
            ' Hover lightening applies only to tabs that are not chosen.
            Return If(Hot AndAlso Not _Selected,
                      Mixed(Owner.StripColor, Color.White, 0.3),
                      Owner.StripColor)
        End If

        ' Otherwise the tab follows the colour of its own panel.
        Dim TabFill As Color = If(Owner IsNot Nothing, Owner.TabFace, SystemColors.Menu)
        Dim PanelHue As Color = If(Panel Is Nothing, SystemColors.Control, Panel.BackColor)

        ' ToArgb is compared because Color equality also compares the colour's name, so a plain
        ' colour equal to SystemColors.Control would not match with =. A fully transparent panel
        ' also counts as having no colour.
        If PanelHue.ToArgb = SystemColors.Control.ToArgb OrElse PanelHue.A = 0 Then
            ' The panel has no colour of its own: use the system colours.
            Return If(_Selected, SystemColors.Window, If(Hot, SystemColors.ControlLight, TabFill))
        End If

        If _Selected Then Return PanelHue
        If Hot Then Return Mixed(PanelHue, Color.White, 0.3)
        Return Mixed(PanelHue, TabFill, 0.45)
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property Panel As SlidePanel = Nothing

    ' The straight blend of two colours, Part of the way towards Towards.
    Private Shared Function Mixed(From_ As Color, Towards As Color, Part As Double) As Color
        Dim A As Double = 1 - Part
        ' Alpha is always 255, whatever the inputs hold. CInt rounds halves to even, so black
        ' towards white at 0.3 gives 76.5 and becomes 76 in each channel.
        Return Color.FromArgb(255,
            CInt(From_.R * A + Towards.R * Part),
            CInt(From_.G * A + Towards.G * Part),
            CInt(From_.B * A + Towards.B * Part))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim face As Color = Faces()

        Using b As New SolidBrush(face)
            e.Graphics.FillRectangle(b, ClientRectangle)
        End Using

        ' The caption is written along the tab: reading downwards on a strip at the right
        ' edge and upwards on a strip at the left edge.
        Dim OnRight As Boolean = Owner IsNot Nothing AndAlso Owner.Edge = SlideBox.Edges.Right
        Dim SaveSmooth As Drawing2D.SmoothingMode = e.Graphics.SmoothingMode
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Translating by Width and turning 90 degrees makes the text read downwards. The other
        ' branch translates by Height and turns -90 degrees to read upwards.
        If OnRight Then
            e.Graphics.TranslateTransform(Width, 0)
            e.Graphics.RotateTransform(90)
        Else
            e.Graphics.TranslateTransform(0, Height)
            e.Graphics.RotateTransform(-90)
        End If
        ' The bold weight here must match the font measured in PreferredExtent.
        Using f As New Font(Font, If(_Selected, FontStyle.Bold, FontStyle.Regular)), ink As New SolidBrush(If(_Selected, SystemColors.WindowText, SystemColors.MenuText))
            e.Graphics.DrawString(Text, f, ink, New PointF(7, 1))
        End Using
        ' The transform and smoothing mode are put back so later painting on this Graphics is not
        ' rotated.
        e.Graphics.ResetTransform()
        e.Graphics.SmoothingMode = SaveSmooth
    End Sub

End Class
