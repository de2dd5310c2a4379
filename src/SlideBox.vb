Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' A strip of tabs against one edge of the parent, one tab per panel.
''' Clicking a tab slides its panel open beside the strip; several panels
''' can be open side by side, and clicking the open tab collapses back to
''' the bare strip.
''' </summary>
<DesignerCategory("Code")>
<DefaultEvent(NameOf(SlideBox.SelectionChanged))>
Public Class SlideBox : Inherits UserControl

	''' <summary>Which edge of the parent this sits against.</summary>
	Public Enum Edges
		Left
		Right
	End Enum

	''' <summary>Raised whenever the set of open panels changes.</summary>
	Public Event SelectionChanged(sender As Object, e As EventArgs)

	''' <summary>One slide-out panel per item here.</summary>
	Private ReadOnly MyPanels As New List(Of SlidePanel)

	''' <inheritdoc cref="Edge"/>
	Private _Edge As Edges = Edges.Left

	''' <summary>Which edge of the parent this sits against.</summary>
	<DefaultValue(GetType(Edges), "Left")>
	<Description("Which side of the parent this sits on. The tab strip hugs that edge.")>
	Public Property Edge() As Edges
		Get
			Return _Edge
		End Get
		Set(value As Edges)
			_Edge = value
			ApplyEdge()
		End Set
	End Property

	''' <inheritdoc cref="StripThickness"/>
	Private _StripThickness As Integer = 20

	''' <summary>Width of the tab strip itself, which is all that shows when collapsed.</summary>
	<DefaultValue(20)>
	<Description("Width of the tab strip itself, which is all that shows when collapsed.")>
	Public Property StripThickness() As Integer
		Get
			Return _StripThickness
		End Get
		Set(value As Integer)
			' A 14 px floor leaves each tab at least 10 px wide after the 2 px inset on each side.
			_StripThickness = Math.Max(14, value)
			Strip.Width = _StripThickness
			LayOutTabs()
			ApplyOpenState()
		End Set
	End Property

	''' <inheritdoc cref="PanelExtent"/>
	Private _PanelExtent As Integer = 280

	''' <summary>
	''' Width of the open panel, over and above the strip.
	''' </summary>
	<DefaultValue(280)>
	<Description("Width of the open panel, over and above the strip.")>
	Public Property PanelExtent() As Integer
		Get
			Return _PanelExtent
		End Get
		Set(value As Integer)
			_PanelExtent = Math.Max(60, value)
			ApplyOpenState()
		End Set
	End Property

	''' <inheritdoc cref="AllowCollapse"/>
	Private _AllowCollapse As Boolean = True

	''' <summary>Whether clicking the open tab collapses to the bare strip.</summary>
	<DefaultValue(True)>
	<Description("Whether clicking the open tab collapses to the bare strip.")>
	Public Property AllowCollapse() As Boolean
		Get
			Return _AllowCollapse
		End Get
		Set(value As Boolean)
			_AllowCollapse = value
			' Switching collapse off while collapsed opens the first panel, so the same rule
			' holds.
			If Not _AllowCollapse AndAlso MyOpen.Count = 0 AndAlso MyPanels.Count > 0 Then SelectedIndex = 0
		End Set
	End Property

	Private ReadOnly MyOpen As New List(Of Integer)

	Private _MultiPanelExtent As Integer = 220

	''' <summary>
	''' Width of each panel when more than one is open side by side.
	''' Any lone open panel wears PanelExtent instead.
	''' </summary>
	<DefaultValue(220)>
	<Description("Width of each panel when more than one is open side by side. " &
		"Narrower than PanelExtent, so opening a second panel widens the " &
		"strip without doubling it.")>
	Public Property MultiPanelExtent() As Integer
		Get
			Return _MultiPanelExtent
		End Get
		Set(value As Integer)
			_MultiPanelExtent = Math.Max(60, value)
			ApplyOpenState()
		End Set
	End Property

	#Region "Open state"

	#Region "Translucence"

	Private _Translucent As Boolean = False

	<DefaultValue(False)>
	<Description("Show an ancestor's wallpaper through the open panel instead of a solid fill.")>
	Public Property Translucent() As Boolean
		Get
			Return _Translucent
		End Get
		Set(value As Boolean)
			_Translucent = value

			' Existing panels are updated here; AddPanel passes the current value to new ones.
			For Each P In MyPanels

				P.Translucent = value

			Next P

			Invalidate(True)
		End Set
	End Property

	Private _Opacity As Integer = 30

	<DefaultValue(30)>
	<Description("Tint strength over the wallpaper when Translucent is on. 0-100.")>
	Public Property Opacity() As Integer
		Get
			Return _Opacity
		End Get
		Set(value As Integer)
			' Clamped to 0..100 before it is handed to each panel.
			_Opacity = Math.Max(0, Math.Min(100, value))

			For Each P In MyPanels

				P.Opacity = _Opacity

			Next P

			Invalidate(True)
		End Set
	End Property

	#End Region

	''' <summary>The panels here, in tab order.</summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Panels() As IReadOnlyList(Of SlidePanel)
		Get
			' The live list, not a copy.
			Return MyPanels
		End Get
	End Property

	''' <param name="Caption">Tab text and panel title.</param>
	''' <param name="AtEnd">
	''' Seat the panel's tab at the far end of the strip instead of in the order.
	''' </param>
	Public Function AddPanel(Caption As String, Optional AtEnd As Boolean = False) As SlidePanel
		Dim Panel = New SlidePanel(Caption) With {
			.Dock = DockStyle.Fill,
			.Visible = False,
			.Translucent = _Translucent,
			.Opacity = _Opacity,
			.AtEnd = AtEnd
		}
		Dim Tab = New SlideTab(Caption, Me)

		AddHandler Tab.MouseUp, AddressOf Tab_MouseUp

		' Without AllowDrop the tab gets no drag events, so hovering could not spring it open.
		Tab.AllowDrop = True

		AddHandler Tab.DragEnter, AddressOf Tab_DragEnter
		AddHandler Tab.DragOver, AddressOf Tab_DragOver
		AddHandler Tab.DragLeave, AddressOf Tab_DragLeave

		Panel.Tab = Tab
		Panel.Home = Me
		Tab.Panel = Panel

		MyPanels.Add(Panel)
		Content.Controls.Add(Panel)
		Strip.Controls.Add(Tab)
		LayOutTabs()

		' The first panel added opens by itself; later ones start closed.
		If MyOpen.Count = 0 AndAlso MyPanels.Count = 1 Then SelectedIndex = 0

		Return Panel
	End Function

	''' <summary>Takes a panel off; out of range does nothing.</summary>
	Public Sub RemovePanel(Index As Integer)
		If Index < 0 OrElse Index >= MyPanels.Count Then Exit Sub
		Dim Panel = MyPanels(Index)

		' Detached from both containers and the list before disposal, so the layout below never
		' sees a disposed control.
		Strip.Controls.Remove(Panel.Tab)
		Content.Controls.Remove(Panel)
		MyPanels.RemoveAt(Index)
		Panel.Tab.Dispose()
		Panel.Dispose()

		Dim Shifted As New List(Of Integer)

		' Reindex the open set by dropping the removed index and moving later ones down by one.
		' Open {1, 3, 4} with 3 removed gives {1, 3}.
		For Each N In MyOpen

			If N = Index Then
			Else
				Shifted.Add(If(N > Index, N - 1, N))
			End If

		Next N

		MyOpen.Clear()
		MyOpen.AddRange(Shifted)

		' Keeps the rule that, with collapse forbidden and panels present, some panel is open.
		If MyOpen.Count = 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then MyOpen.Add(0)

		LayOutTabs()
		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Brings the strip back in line after this panel's OnStrip changed
	''' elsewhere, closing it if it left the strip while open.
	''' </summary>
	Friend Sub Rearrange(Panel As SlidePanel)
		Dim Index = MyPanels.IndexOf(Panel)

		If Index < 0 Then Exit Sub

		If Not Panel.OnStrip AndAlso MyOpen.Contains(Index) Then

			MyOpen.Remove(Index)
			' With collapse forbidden, the first panel still on the strip opens in its place.
			Dim Kept = MyPanels.FindIndex(Function(P) P.OnStrip)
			If MyOpen.Count = 0 AndAlso Not _AllowCollapse AndAlso Kept >= 0 Then MyOpen.Add(Kept)
			ApplyOpenState()
			RaiseEvent SelectionChanged(Me, EventArgs.Empty)

		End If

		' A panel taken off the strip hides its tab, and LayOutTabs skips it, closing the gap.
		Panel.Tab.Visible = Panel.OnStrip
		LayOutTabs()
	End Sub

	''' <summary>
	''' The panels whose tabs ride the strip, in tab order.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Showing() As IReadOnlyList(Of SlidePanel)
		Get
			' A new list on each read.
			Return MyPanels.Where(Function(P) P.OnStrip).ToList
		End Get
	End Property

	''' <summary>
	''' Puts every panel's tab back on the strip.
	''' </summary>
	Public Sub ShowAll()
		Dim Changed As Boolean = False

		For Each P In MyPanels

			If P.OnStrip Then Continue For
			P.OnStrip = True
			Changed = True

		Next P

		If Changed Then LayOutTabs()
	End Sub

	''' <summary>Where this panel sits in tab order, or -1 if not here.</summary>
	Public Function IndexOf(Panel As SlidePanel) As Integer
		Return MyPanels.IndexOf(Panel)
	End Function

	''' <summary>
	''' The first open panel, or -1 while collapsed. Setting it opens that
	''' panel alone.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property SelectedIndex() As Integer
		Get
			If MyOpen.Count = 0 Then Return -1
			Return MyOpen(0)
		End Get
		Set(value As Integer)
			Dim Want As Integer = value

			' Anything out of range, including values below -1, means collapse. With collapse
			' forbidden that becomes the first panel.
			If Want < -1 OrElse Want >= MyPanels.Count Then Want = -1

			If Want < 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then Want = 0

			' An unchanged selection returns before SelectionChanged is raised.
			If MyOpen.Count = 1 AndAlso MyOpen(0) = Want Then Exit Property
			If MyOpen.Count = 0 AndAlso Want < 0 Then Exit Property

			MyOpen.Clear()
			If Want >= 0 Then MyOpen.Add(Want)
			ApplyOpenState()
			RaiseEvent SelectionChanged(Me, EventArgs.Empty)
		End Set
	End Property

	''' <summary>The panels currently open sideways, in tab order.</summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property OpenIndices() As IReadOnlyList(Of Integer)
		Get
			Return MyOpen
		End Get
	End Property

	''' <summary>
	''' Opens or closes a panel without touching the rest. The way a tab gets
	''' open or shut with a control held, the others carrying right on.
	''' </summary>
	Public Sub ToggleOpen(Index As Integer)
		If Index < 0 OrElse Index >= MyPanels.Count Then Exit Sub

		If MyOpen.Contains(Index) Then

			' With collapse forbidden, the last open panel stays open and nothing is raised.
			If MyOpen.Count = 1 AndAlso Not _AllowCollapse Then Exit Sub
			MyOpen.Remove(Index)

		Else

			MyOpen.Add(Index)
			' MyOpen stays sorted because LayOutPanels places panels left to right in this order and
			' SelectedIndex reports its first entry.
			MyOpen.Sort()

		End If

		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>No panel open, the strip showing all on its lonesome.</summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property IsCollapsed() As Boolean
		Get
			Return MyOpen.Count = 0
		End Get
	End Property

	''' <summary>
	''' Open exactly these and nothing else, side by side, updating the
	''' strip all at once not tab by tab.
	''' </summary>
	Public Sub OpenOnly(Indices As IEnumerable(Of Integer))

		' Out-of-range and duplicate indices are dropped and the rest sorted, matching the order
		' MyOpen keeps.
		Dim Wanted = Indices.
			Where(Function(I) I >= 0 AndAlso I < MyPanels.Count).
			Distinct.
			OrderBy(Function(I) I).
			ToList

		'A collapse the user never allowed opens the first panel after all

		If Wanted.Count = 0 AndAlso Not _AllowCollapse AndAlso MyPanels.Count > 0 Then Wanted.Add(0)

		If Wanted.SequenceEqual(MyOpen) Then Exit Sub 'nothing to commit, no raise

		MyOpen.Clear()
		MyOpen.AddRange(Wanted)
		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)

	End Sub

	''' <summary>
	''' Closes every panel down to the bare strip. Does nothing when
	''' collapse is not allowed.
	''' </summary>
	Public Sub Collapse()
		'Collapse not allowed
		If Not _AllowCollapse AndAlso MyPanels.Count > 0 Then Exit Sub

		'Was not open in the first place
		If MyOpen.Count = 0 Then Exit Sub

		MyOpen.Clear()
		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' A drag held over one tab for 600 ms opens its panel.
	''' </summary>
	Private WithEvents Springing As New Timer With {.Interval = 600}
	Private Hovered As SlideTab = Nothing

	Private Sub Tab_DragEnter(sender As Object, e As DragEventArgs)
		Waiting(TryCast(sender, SlideTab))

		' Tabs accept no drop; the drag only springs them open.
		e.Effect = DragDropEffects.None
	End Sub

	Private Sub Tab_DragOver(sender As Object, e As DragEventArgs)
		Waiting(TryCast(sender, SlideTab))

		e.Effect = DragDropEffects.None
	End Sub

	Private Sub Tab_DragLeave(sender As Object, e As EventArgs)
		Waiting(Nothing)
	End Sub

	Private Sub Waiting(Tab As SlideTab)
		' DragOver fires over and over. Returning while the same tab is hovered keeps the timer
		' from restarting, so it can elapse.
		If Tab Is Hovered Then Exit Sub

		Hovered = Tab
		Springing.Stop()

		If Hovered IsNot Nothing Then Springing.Start()
	End Sub

	Private Sub Springing_Tick(sender As Object, e As EventArgs) Handles Springing.Tick
		Springing.Stop()

		Dim Tab = Hovered
		If Tab Is Nothing Then Exit Sub

		Dim Index = MyPanels.FindIndex(Function(P) P.Tab Is Tab)
		If Index < 0 Then Exit Sub
		' Spring-opening adds to the open panels and never closes one. An already open panel
		' raises nothing.
		If MyOpen.Contains(Index) Then Exit Sub

		MyOpen.Add(Index)
		MyOpen.Sort()
		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)
	End Sub

	#End Region

	''' <summary>
	''' Menu shown on a right click over the bare strip; nothing while unset.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property StripMenu() As ContextMenuStrip

	''' <summary>
	''' Called with StripMenu just before it shows, to bring it up to date.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property StripMenuWanted() As Action(Of ContextMenuStrip)

	Private Sub Strip_MouseUp(sender As Object, e As MouseEventArgs)
		If e.Button <> MouseButtons.Right Then Exit Sub

		ShowStripMenu(e.Location)
	End Sub

	''' <summary>Pops StripMenu at this location explicitly.</summary>
	Public Sub ShowStripMenu(At As Point)
		If StripMenu Is Nothing Then Exit Sub

		If StripMenuWanted IsNot Nothing Then StripMenuWanted.Invoke(StripMenu)

		StripMenu.Show(Strip, At)
	End Sub

	''' <summary>Remember the last base index toggled, for shift-ranges.</summary>
	Private Anchor_ As Integer = -1

	Private Sub Tab_MouseUp(sender As Object, e As MouseEventArgs)
		Dim Tab = TryCast(sender, SlideTab)
		If Tab Is Nothing Then Exit Sub

		Dim Index = MyPanels.FindIndex(Function(P) P.Tab Is Tab)

		If Index < 0 Then Exit Sub

		If e.Button = MouseButtons.Right Then

			'Supply a panel with a menu to this tab by assigning it one
			Dim Menu = MyPanels(Index).TabMenu
			If Menu Is Nothing Then Exit Sub

			If MyPanels(Index).TabMenuWanted IsNot Nothing Then MyPanels(Index).TabMenuWanted.Invoke(Menu)

			Menu.Show(Tab, e.Location)

		ElseIf e.Button = MouseButtons.Left Then

			' Modifier keys are read at release time.
			If (Control.ModifierKeys And Keys.Control) = Keys.Control Then

				ToggleOpen(Index)
				Anchor_ = Index

			Else

				If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then

					' Shift-click opens everything from the anchor through this tab, replacing the
					' open set. The anchor stays put, so further shift-clicks pivot on it. With no
					' anchor yet, only this tab opens.
					OpenRange(If(Anchor_ < 0, Index, Anchor_), Index)

				Else

					Anchor_ = Index
					' A plain click on the sole open tab collapses the box. Otherwise that panel
					' opens alone and the rest close.
					If MyOpen.Count = 1 AndAlso MyOpen(0) = Index AndAlso _AllowCollapse Then Collapse() Else SelectedIndex = Index

				End If

			End If

		End If

	End Sub

	''' <summary>Opens everything from one index through another.</summary>
	Public Sub OpenRange(FromIndex As Integer, ToIndex As Integer)
		' Both ends are clamped into range. A range wholly outside, or a box with no panels,
		' leaves StartAt above EndAt and changes nothing.
		Dim StartAt As Integer = Math.Max(0, Math.Min(FromIndex, ToIndex))
		Dim EndAt As Integer = Math.Min(MyPanels.Count - 1, Math.Max(FromIndex, ToIndex))
		If StartAt > EndAt Then Exit Sub

		MyOpen.Clear()

		For Index = StartAt To EndAt

			MyOpen.Add(Index)

		Next Index

		ApplyOpenState()
		RaiseEvent SelectionChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>The tab strip, built once; tabs hang here.</summary>
	Private ReadOnly Strip As New Panel

	''' <summary>Holds the open panels.</summary>
	Private ReadOnly Content As New Panel

	''' <summary>
	''' Narrow bar along the inner edge of the open panels; dragging it
	''' makes the open panel wider or narrower. Placed by PlaceGrip.
	''' </summary>
	Private WithEvents Grip As New Panel With {
		.Width = 10,
		.Cursor = Cursors.SizeWE,
		.BackColor = Color.Transparent
	}

	Private Sub PlaceGrip()
		' The grip sits on the inner side, away from the parent's edge.
		Grip.Dock = If(_Edge = Edges.Left, DockStyle.Right, DockStyle.Left)
		Grip.Visible = True
		Grip.Cursor = If(MyOpen.Count > 0, Cursors.SizeWE, Cursors.Default)

		' Content must sit at child index 0 so it docks last and fills only what Strip and Grip
		' leave.
		Content.BringToFront()
	End Sub

	''' <summary>Whether panels can be resized at all.</summary>
	<DefaultValue(True)>
	<Description("Let the panels be made wider or narrower by dragging their inner edge.")>
	Public Property Resizable() As Boolean = True

	<DefaultValue(120)>
	Public Property LeastExtent() As Integer = 120

	<DefaultValue(900)>
	Public Property MostExtent() As Integer = 900

	''' <summary>
	''' Raised when a drag of the resize grip ends.
	''' </summary>
	Public Event Resized()

	Private Dragging As Boolean = False
	Private GrabbedAt As Integer = 0

	Private WasWide As Integer = 0

	Private Sub Grip_MouseDown(sender As Object, e As MouseEventArgs) Handles Grip.MouseDown
		If Not Resizable Then Exit Sub

		If e.Button <> MouseButtons.Left Then Exit Sub

		If MyOpen.Count = 0 Then Exit Sub

		'Pick it up...
		Dragging = True
		' The drag measures from the width at grab time, so every move sets an absolute width
		' instead of adding up steps.
		WasWide = If(MyOpen.Count > 1, _MultiPanelExtent, _PanelExtent)
		' Screen X, not e.X. Each width change moves the grip, and on the right edge the whole
		' control, under the pointer, so an X relative to the control would drift.
		GrabbedAt = Cursor.Position.X

		'...and hold it
		Grip.Capture = True

	End Sub

	Private Sub Grip_MouseMove(sender As Object, e As MouseEventArgs) Handles Grip.MouseMove
		If Not Dragging Then Exit Sub

		Dim SawX As Integer = Cursor.Position.X
		Dim Delta As Integer = SawX - GrabbedAt

		'On the right edge the scales simply flip

		If _Edge = Edges.Right Then Delta = -Delta

		' Several open panels share the move evenly, so the grip stays under the pointer.
		If MyOpen.Count > 1 Then Delta \= MyOpen.Count

		' On the left edge, grabbed at 280, a pointer 50 px to the right gives 330; on the right
		' edge the same move gives 230. It is clamped to LeastExtent..MostExtent, 120..900 by
		' default, and the PanelExtent setter still applies its own floor of 60. With several
		' panels open the width set is MultiPanelExtent, which they wear side by side.
		Dim NewExtent As Integer = Math.Max(LeastExtent, Math.Min(MostExtent, WasWide + Delta))

		' Skipping an unchanged width spares a full relayout on every pointer move.
		If NewExtent = If(MyOpen.Count > 1, _MultiPanelExtent, _PanelExtent) Then Exit Sub

		If MyOpen.Count > 1 Then Me.MultiPanelExtent = NewExtent Else Me.PanelExtent = NewExtent


	End Sub

	Private Sub Grip_MouseUp(sender As Object, e As MouseEventArgs) Handles Grip.MouseUp
		' Only the end of a drag that began on the grip counts as a resize.
		If Not Dragging Then Exit Sub
		Dragging = False
		Grip.Capture = False

		RaiseEvent Resized()
	End Sub

	Private Sub Grip_Paint(sender As Object, e As PaintEventArgs) Handles Grip.Paint
		If Not Resizable Then Exit Sub

		'A one-pixel line at either the left or right border, as is the case
		Dim x As Integer = If(_Edge = Edges.Left, 0, Grip.Width - 1)
		' Alpha 40 keeps the line faint. It is drawn on the grip's border that faces the panels.
		Using p As New Pen(Color.FromArgb(40, SystemColors.ControlText))
			e.Graphics.DrawLine(p, x, 0, x, Grip.Height)
		End Using
	End Sub

	Private Sub ApplyEdge()
		Strip.Dock = If(_Edge = Edges.Left, DockStyle.Left, DockStyle.Right)
		' The whole control docks to the same edge as its strip.
		Dock = If(_Edge = Edges.Left, DockStyle.Left, DockStyle.Right)

		PlaceGrip()
		Strip.Invalidate(True)

	End Sub

	Private Sub ApplyOpenState()
		' An open panel with no handle yet is about to be shown for the first time, and only then
		' is a Busy scope taken. A Nothing resource in Using is simply not disposed.
		Dim Initial As Boolean = MyOpen.Any(Function(I) Not MyPanels(I).IsHandleCreated)
		Using Ledger.Timing("strip opened or closed")
			Using If(Initial, New Busy, Nothing)

				LayOutPanels()

			End Using
		End Using

	End Sub

	Private Sub LayOutPanels()

		Content.SuspendLayout() 'No layout until the end

		For I = 0 To MyPanels.Count - 1

			Dim Open = MyOpen.Contains(I)

			' Closed panels stay in Content, only hidden.
			MyPanels(I).Visible = Open
			MyPanels(I).Tab.Selected = Open

		Next I

		'All open panels are the same width

		Dim OpenWide As Integer = If(MyOpen.Count > 1, _MultiPanelExtent, _PanelExtent)

		For I = 0 To MyOpen.Count - 1

			Dim Panel = MyPanels(MyOpen(I))
			Dim Last = I = MyOpen.Count - 1

			'The last open panel fills what is left; the others dock at their
			'set width, in the order given by their child index

			Panel.Dock = If(Last, DockStyle.Fill, DockStyle.Left)
			If Not Last Then Panel.Width = OpenWide

			' Dock layout runs from the highest child index down, so the first open panel gets the
			' highest index and docks leftmost, while the last one, at index 0, fills whatever
			' remains. Hidden panels take no part.
			Content.Controls.SetChildIndex(Panel, MyOpen.Count - 1 - I)

		Next I

		Content.ResumeLayout()

		Grip.Visible = True
		Grip.Cursor = If(MyOpen.Count > 0, Cursors.SizeWE, Cursors.Default)

		' Sized so the Fill panel ends up as wide as the others. With the defaults: collapsed 20 +
		' 0 + 10 = 30; one open 20 + 280 + 10 = 310; two open 20 + 2 × 220 + 10 = 470.
		Width = _StripThickness + OpenWide * MyOpen.Count + Grip.Width

	End Sub

	Private Sub LayOutTabs()
		Dim Y As Integer = 4

		For Each Panel In MyPanels.Where(Function(X) X.OnStrip AndAlso Not X.AtEnd)

			Dim Tab = Panel.Tab

			Tab.Width = _StripThickness - 4
			Tab.Height = Tab.PreferredExtent
			Tab.Location = New Point(2, Y)

			Y += Panel.Tab.Height + 4

		Next Panel

		' End tabs stack upward from 4 px above the bottom. Iterating in reverse keeps them in
		' list order from top to bottom.
		Y = Math.Max(Y, Strip.ClientSize.Height - 4)

		For Each Panel In MyPanels.Where(Function(X) X.OnStrip AndAlso X.AtEnd).Reverse

			Dim Tab = Panel.Tab

			Tab.Width = _StripThickness - 4
			Tab.Height = Tab.PreferredExtent
			Tab.Location = New Point(2, Y - Tab.Height)

			Y -= Panel.Tab.Height + 4

		Next Panel
	End Sub

	''' <summary>
	''' A change in height moves the tabs seated at the end.
	''' </summary>
	Protected Overrides Sub OnResize(e As EventArgs)
		MyBase.OnResize(e)

		LayOutTabs()
	End Sub

	Public Sub New()

		SetStyle(ControlStyles.AllPaintingInWmPaint Or
			ControlStyles.OptimizedDoubleBuffer, True)

		Strip.Dock = DockStyle.Left
		Strip.Width = _StripThickness
		Strip.BackColor = SystemColors.Menu

		AddHandler Strip.MouseUp, AddressOf Strip_MouseUp

		Content.Dock = DockStyle.Fill
		Content.BackColor = SystemColors.Control

		Controls.Add(Content)
		Controls.Add(Strip)
		Controls.Add(Grip)

		ApplyEdge()
		' With no panels yet this leaves just the strip and grip, 30 px wide with the defaults.
		ApplyOpenState()

	End Sub

	#Region "The Colors Tab"

	''' <inheritdoc cref="StripColor"/>
	Private _StripColor As Color = SystemColors.Menu

	''' <summary>
	''' Color of the tab strip and its unselected tabs. System menu color by
	''' default.
	''' </summary>
	<Category("Appearance")>
	<Description("Color of the tab strip and its unselected tabs. System menu color by default.")>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property StripColor() As Color
		Get
			Return _StripColor
		End Get
		Set(Value As Color)
			_StripColor = Value
			Strip.BackColor = Value
			Strip.Invalidate(True)
		End Set
	End Property

	''' <inheritdoc cref="RestingTabColor"/>
	Private _RestingTabColor As Color = Color.Empty

	''' <summary>
	''' Color of the unselected tabs. Empty means they wear StripColor.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property RestingTabColor() As Color
		Get
			Return _RestingTabColor
		End Get
		Set(value As Color)
			_RestingTabColor = value
			Strip.Invalidate(True)
		End Set
	End Property

	''' <inheritdoc cref="TabsMatchStrip"/>
	Private _TabsMatchStrip As Boolean = False

	''' <summary>
	''' Every tab wears the strip's color, so strip and tabs read as one
	''' band. Off: tabs wear their panel's color.
	''' </summary>
	<Category("Appearance")>
	<DefaultValue(False)>
	<Description("Every tab wears the strip's color, so strip and tabs read as one band. " &
		"Off: tabs wear their panel's color.")>
	Public Property TabsMatchStrip() As Boolean
		Get
			Return _TabsMatchStrip
		End Get
		Set(Value As Boolean)
			_TabsMatchStrip = Value
			Strip.Invalidate(True)
		End Set
	End Property

	Friend ReadOnly Property TabFace() As Color
		Get
			' An empty RestingTabColor falls back to StripColor.
			Return If(_RestingTabColor.IsEmpty, _StripColor, _RestingTabColor)
		End Get
	End Property

	#End Region

End Class
