' Stacks collapsible FoldSection panels in a top-down, scrolling column and keeps them styled
' alike. Sections are created through AddSection, which stamps the box's current header height and
' colours onto each one. The property setters keep pushing later changes to every section. Each
' section's Toggled event is passed on as a single SectionToggled event. OpenOnly, OpenAll and
' CloseAll set states quietly and then raise it once. FitWidths stretches every section to the
' column's usable width on each add and resize.
Imports System.ComponentModel

<DesignerCategory("Code")>
<DefaultEvent("SectionToggled")>
Public Class FoldBox : Inherits UserControl

    Private ReadOnly Column As New FlowLayoutPanel()
    ''' <summary>
    ''' Owns the sections in display order, the same order they hold in Column.
    ''' </summary>
    Private ReadOnly MySections As New List(Of FoldSection)

    Public Event SectionToggled(sender As Object, e As EventArgs)

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)

        With Column
            .Dock = DockStyle.Fill
            .FlowDirection = FlowDirection.TopDown
            .WrapContents = False
            .AutoScroll = True
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BackColor = SystemColors.Control
        End With
        Controls.Add(Column)
        BackColor = SystemColors.Control
    End Sub

    Private _HeaderHeight As Integer = 24

    <DefaultValue(24)>
    <Description("How tall each section's header band is.")>
    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(Value As Integer)
            ' Values below 12 are raised to 12, so setting 8 stores 12 and applies it to every
            ' section.
            _HeaderHeight = Math.Max(12, Value)
            For Each S As FoldSection In MySections
                S.HeaderHeight = _HeaderHeight
            Next S
        End Set
    End Property

    Private _HeaderColor As Color = SystemColors.ControlLight

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Description("The header band's color.")>
    Public Property HeaderColor As Color
        Get
            Return _HeaderColor
        End Get
        Set(Value As Color)
            _HeaderColor = Value
            For Each S As FoldSection In MySections
                S.HeaderColor = Value
            Next S
        End Set
    End Property

    Private _HeaderTextColor As Color = SystemColors.ControlText

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Description("The header caption's color.")>
    Public Property HeaderTextColor As Color
        Get
            Return _HeaderTextColor
        End Get
        Set(Value As Color)
            _HeaderTextColor = Value
            For Each S As FoldSection In MySections
                S.HeaderTextColor = Value
            Next S
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Sections As IReadOnlyList(Of FoldSection)
        Get
            Return MySections
        End Get
    End Property

    Public Function AddSection(Caption As String, Optional Open As Boolean = True) As FoldSection
        Dim S As New FoldSection(Caption) With {.HeaderHeight = _HeaderHeight,
                                                .HeaderColor = _HeaderColor, .HeaderTextColor = _HeaderTextColor,
                                                .Margin = New Padding(0)}
        AddHandler S.Toggled, AddressOf Section_Toggled
        MySections.Add(S)
        Column.Controls.Add(S)

        ' Set quietly, so adding a section raises no SectionToggled event.
        S.SetOpenQuietly(Open)
        ' The new section gets the current column width straight away rather than waiting for the
        ' next resize.
        FitWidths()
        Return S
    End Function

    Public Sub RemoveSection(Section As FoldSection)
        ' Nothing, or a section this box does not hold, is ignored.
        If Section Is Nothing OrElse Not MySections.Contains(Section) Then Return
        RemoveHandler Section.Toggled, AddressOf Section_Toggled
        MySections.Remove(Section)
        Column.Controls.Remove(Section)
        ' The section is disposed, so a caller must not add it back or reuse it.
        Section.Dispose()
    End Sub

    Public Sub ClearSections()
        ' Iterates over a copy because RemoveSection takes items out of MySections.
        For Each S As FoldSection In MySections.ToArray()
            RemoveSection(S)
        Next S
    End Sub

    Public Function SectionNamed(Caption As String) As FoldSection
        ' Matches captions without regard to case in the current culture. With duplicate captions,
        ' the earliest section wins.
        Return MySections.FirstOrDefault(Function(S) String.Equals(S.Caption, Caption, StringComparison.CurrentCultureIgnoreCase))
    End Function

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OpenCaptions As IReadOnlyList(Of String)
        Get
            ' Builds a new list on each read, so later toggles do not change a list already
            ' returned.
            Return MySections.Where(Function(S) S.Open).Select(Function(S) S.Caption).ToList()
        End Get
    End Property

    Public Sub OpenOnly(Captions As IEnumerable(Of String))
        ' A Nothing argument acts as an empty set and closes every section. Because matching is by
        ' caption, sections that share a caption open or close together.
        Dim WantOpen As New HashSet(Of String)(If(Captions, Enumerable.Empty(Of String)()), StringComparer.CurrentCultureIgnoreCase)
        Column.SuspendLayout()

        For Each S As FoldSection In MySections
            ' Quiet setting avoids one event per section. The single event after the loop covers
            ' them all.
            S.SetOpenQuietly(WantOpen.Contains(S.Caption))
        Next S

        Column.ResumeLayout()
        RaiseEvent SectionToggled(Me, EventArgs.Empty)
    End Sub

    Public Sub OpenAll()
        OpenOnly(MySections.Select(Function(S) S.Caption))
    End Sub

    Public Sub CloseAll()
        OpenOnly(Enumerable.Empty(Of String)())
    End Sub

    Private Sub Section_Toggled(sender As Object, e As EventArgs)
        RaiseEvent SectionToggled(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        FitWidths()
    End Sub

    Private Sub FitWidths()
        If MySections.Count = 0 Then Return
        Dim FreeWidth As Integer = Column.ClientSize.Width
        ' A visible vertical bar takes its width off the space. For example, a 300-pixel client
        ' area with a 17-pixel bar gives sections 283.
        If Column.VerticalScroll.Visible Then FreeWidth -= SystemInformation.VerticalScrollBarWidth
        ' Widths under 40 are skipped, and sections keep their last width.
        If FreeWidth < 40 Then Return

        Column.SuspendLayout()
        For Each S As FoldSection In MySections
            If S.Width <> FreeWidth Then S.Width = FreeWidth
        Next S
        Column.ResumeLayout()
    End Sub
End Class
