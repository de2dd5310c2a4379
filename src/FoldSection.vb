' A collapsible panel made of a FoldHeader band docked at the top and a body panel, Inside, that
' fills the rest. Clicking the band flips Open, which shows or hides the body and raises Toggled.
' SetOpenQuietly does the same without the event. Relayout sets the panel's height to the header
' height plus the content extent while open. It reruns whenever the header height, sizing mode,
' body height, open state or body children change.
Imports System.ComponentModel

<DesignerCategory("Code")>
Public Class FoldSection : Inherits Panel
    Private ReadOnly Band As New FoldHeader()
    Private ReadOnly Inside As New Panel()

    Friend Event Toggled(sender As Object, e As EventArgs)

    Public Sub New(NewCaption As String)
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)

        With Inside
            .Dock = DockStyle.Fill
            .BackColor = Color.Transparent
            .Padding = New Padding(10, 6, 10, 8)
        End With

        With Band
            .Dock = DockStyle.Top
            .Height = _HeaderHeight
            .Caption = NewCaption
        End With

        ' Goes through the Open property, so a click raises Toggled.
        AddHandler Band.Clicked, Sub() Open = Not Open
        AddHandler Inside.ControlAdded, Sub() Relayout()
        AddHandler Inside.ControlRemoved, Sub() Relayout()

        ' The fill-docked body is added before the top-docked band, so the band takes its strip
        ' first and the body fills what remains.
        Controls.Add(Inside)
        Controls.Add(Band)
        BackColor = SystemColors.Control
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Body As Panel
        Get
            Return Inside
        End Get
    End Property

    <DefaultValue("")>
    Public Property Caption As String
        Get
            Return Band.Caption
        End Get
        Set(Value As String)
            Band.Caption = Value
        End Set
    End Property

    Private _Open As Boolean = True

    <DefaultValue(True)>
    Public Property Open As Boolean
        Get
            Return _Open
        End Get
        Set(Value As Boolean)
            ' Setting the current value does nothing and raises no event.
            If _Open = Value Then Return
            SetOpenQuietly(Value)
            RaiseEvent Toggled(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Changes the open state without raising Toggled. FoldBox uses it when adding sections and in
    ''' OpenOnly.
    ''' </summary>
    Friend Sub SetOpenQuietly(Value As Boolean)
        _Open = Value
        Inside.Visible = Value
        Band.Open = Value
        Relayout()
    End Sub

    Private _HeaderHeight As Integer = 24

    <DefaultValue(24)>
    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(Value As Integer)
            ' Values below 12 are raised to 12, the same lower limit FoldBox uses.
            _HeaderHeight = Math.Max(12, Value)
            Band.Height = _HeaderHeight
            Relayout()
        End Set
    End Property

    Private _AutoHeight As Boolean = True

    <DefaultValue(True)>
    Public Property AutoHeight As Boolean
        Get
            Return _AutoHeight
        End Get
        Set(Value As Boolean)
            _AutoHeight = Value
            Relayout()
        End Set
    End Property

    Private _BodyHeight As Integer = 0

    <DefaultValue(0)>
    Public Property BodyHeight As Integer
        Get
            Return _BodyHeight
        End Get
        Set(Value As Integer)
            ' Negative values are stored as 0. This height is used only while AutoHeight is False.
            _BodyHeight = Math.Max(0, Value)
            Relayout()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property HeaderColor As Color
        Get
            Return Band.BandColor
        End Get
        Set(Value As Color)
            Band.BandColor = Value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property HeaderTextColor As Color
        Get
            Return Band.ForeColor
        End Get
        Set(Value As Color)
            Band.ForeColor = Value
        End Set
    End Property

    Public Sub Relayout()
        ' For example, with a header of 24 and one child whose bottom edge is 46, an open section
        ' is 24 + 46 + 8 (bottom padding) = 78 high. Closed, it is 24.
        Height = _HeaderHeight + If(_Open, ContentExtent(), 0)
    End Sub

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        Relayout()
    End Sub

    Private Function ContentExtent() As Integer
        If Not _AutoHeight Then
            Return _BodyHeight
        End If

        Dim Extent As Integer = 0
        ' Hidden children do not count. The lowest visible bottom edge sets the extent. Before
        ' the form shows, every child reads as hidden, so then all of them count.
        For Each c As Control In Inside.Controls
            If Not c.Visible AndAlso Inside.Visible Then Continue For
            Extent = Math.Max(Extent, c.Bottom)
        Next c

        If Extent = 0 Then Return Inside.Padding.Vertical
        ' A child's Bottom already includes the top padding offset, so only the bottom padding is
        ' added. With no counted children, or none reaching below 0, the extent is the vertical
        ' padding alone, 6 + 8 = 14.
        Return Extent + Inside.Padding.Bottom
    End Function
End Class
