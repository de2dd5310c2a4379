Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' A borderless screen host on one monitor.
''' A Stage takes a form or any control and shows it directly. It owns the
''' full-screen chrome: setting the monitor, floating the little Menu window,
''' and showing the cursor again when it closes.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
Partial Public Class Stage : Inherits Form

    ''' <summary>A Control or Widget asked to flip.</summary>
    ''' <remarks>Lets a Stage hand the little windows back to the Player through Toggle.</remarks>
    Public Event Toggled()

    ''' <summary>A Skip request made by a Player watching keys.</summary>
    ''' <remarks>True means Forward; false means Back.</remarks>
    Public Event Skipped(ByVal Forward As Boolean)

    Private _Picture As Image = Nothing

    ''' <summary>
    ''' Image strictly for PicturePanel.
    ''' Stage will eventually take the place of the PicturePanel form.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Picture As Image
        Get
            Return _Picture
        End Get
        Set(ByVal value As Image)
            _Picture = value
            Invalidate()
        End Set
    End Property

    Private WithEvents Still As New Timer With {.Interval = 250}

    Private Hidden As Boolean = False
    Private LastAt As Point = Point.Empty
    ''' <summary>
    ''' Milliseconds from the Stopwatch's timestamp, which does not wrap the way TickCount does.
    ''' </summary>
    Private LastMoved As Long = Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency
    Private Floating As Control = Nothing
    Private Const Lingers As Integer = 5000

    Public Sub New(ByVal Over As Control)
        ' The picture is painted by hand into a double buffer to avoid flicker; ResizeRedraw
        ' repaints everything because the scale depends on the client size.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        BackColor = Color.Black
        KeyPreview = True
        Text = "Full Screen"
        Dim Display As Screen = If(Over Is Nothing, Screen.PrimaryScreen, Screen.FromControl(Over))
        StartPosition = FormStartPosition.Manual
        ' Full monitor bounds, not the working area, so the taskbar is covered; Manual start keeps
        ' Windows from moving it.
        Bounds = Display.Bounds
        Still.Start()
        Escaping.Start()
    End Sub

    ''' <summary>Host one or more window control.<br/>Any control placed here relative to Docking.<br/>
    ''' (The Player intended ones meant for the Player specifically)</summary>
    Public Sub Host(ByVal ParamArray Parts() As Control)
        For Each Part As Control In Parts
            If Part IsNot Nothing Then Controls.Add(Part)
        Next
    End Sub

    ''' <summary>Floats any control along the bottom edge of the Stage.<br/>Locked to exact edge for any resizing.</summary>
    ''' <remarks>The Part is undocked and pulled to the front to eventually prevent obsucred. <br/>
    ''' Primary use is floating the little Menu window over fullscreen.</remarks>
    Public Sub Float(ByVal Part As Control)
        If Part Is Nothing Then Exit Sub
        Floating = Part
        ' Docking would override the Bounds set in Placed.
        Part.Dock = DockStyle.None
        Controls.Add(Part)
        Part.BringToFront()
        Placed()
        Surfaced()
    End Sub

    ''' <summary>Places the floated control along exact bottom of the Stage.</summary>
    ''' <remarks>Happens everytime the Stage is resized to prevent obsucred.</remarks>
    Private Sub Placed()
        If Floating Is Nothing Then Exit Sub
        ' Keeps its own height but spans the full width, flush with the bottom edge.
        Floating.Bounds = New Rectangle(0, ClientSize.Height - Floating.Height, ClientSize.Width, Floating.Height)
    End Sub

    ''' <summary>The moment Stage gets resized.</summary>
    ''' <remarks>Keeps everything aligned.</remarks>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Placed()
    End Sub

    ''' <summary>Shows the floating window.</summary>
    ''' <remarks>Makes sure that floating window is interactive.</remarks>
    Private Sub Surfaced()
        If Floating Is Nothing OrElse Floating.Visible Then Exit Sub
        Floating.Visible = True
        Floating.BringToFront()
    End Sub

    ''' <summary>Hides the floating window.</summary>
    Private Sub Submerged()
        If Floating Is Nothing OrElse Not Floating.Visible Then Exit Sub
        Floating.Visible = False
    End Sub

    <DllImport("user32.dll", EntryPoint:="GetAsyncKeyState")>
    Private Shared Function GetAsyncKeyState(ByVal Key As Integer) As Short
    End Function

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    Private WithEvents Escaping As New Timer With {.Interval = 100}
    Private Const VK_ESCAPE As Integer = 27
    Private Const VK_SPACE As Integer = 32
    Private Const VK_LEFT As Integer = 37
    Private Const VK_RIGHT As Integer = 39
    Private ReadOnly Watched() As Integer = {VK_ESCAPE, VK_SPACE, VK_LEFT, VK_RIGHT}
    Private ReadOnly WasDown As New HashSet(Of Integer)
    Private ReadOnly Raised As Long = Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency

    ''' <summary>Watches the keys while the Stage is in front; a key already down when it was raised counts only once let go.</summary>
    Private Sub Escaping_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Escaping.Tick
        Try
            Dim Early As Boolean = Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency - Raised < 2 * Escaping.Interval
            Dim Front As Boolean = IsHandleCreated AndAlso GetForegroundWindow() = Handle
            For Each Key As Integer In Watched
                If (GetAsyncKeyState(Key) And &H8000) = 0 Then WasDown.Remove(Key) : Continue For
                ' Add is False for a key still held since an earlier tick.
                If Not WasDown.Add(Key) OrElse Early OrElse Not Front Then Continue For
                Select Case Key
                    Case VK_ESCAPE : Close() : Exit Sub
                    Case VK_SPACE : RaiseEvent Toggled()
                    Case VK_LEFT : RaiseEvent Skipped(False)
                    Case VK_RIGHT : RaiseEvent Skipped(True)
                End Select
            Next
        Catch ex As Exception   ' user32 is missing off Windows (EntryPointNotFoundException).
        End Try
    End Sub

    ''' <summary>A mouse move shows the cursor and the floated part; Lingers ms still over the picture hides both.</summary>
    Private Sub Still_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Still.Tick
        Try
            Dim Now_ As Long = Stopwatch.GetTimestamp() * 1000 \ Stopwatch.Frequency
            Dim At As Point = Cursor.Position
            If At <> LastAt Then
                LastAt = At
                LastMoved = Now_
                Reveal()
                Surfaced()
                Exit Sub
            End If
            If Hidden OrElse Now_ - LastMoved < Lingers Then Exit Sub
            Dim Local As Point = PointToClient(At)
            If Not ClientRectangle.Contains(Local) OrElse OverAnEdge(Local) Then Exit Sub
            If Floating IsNot Nothing AndAlso Floating.Visible AndAlso Floating.Bounds.Contains(Local) Then Exit Sub
            Submerged()
            Cursor.Hide()
            Hidden = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Draws the picture scaled to fit and centred on black.</summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(Color.Black)
        ' A local copy so a Picture set during the paint can't swap the image mid-draw.
        Dim img As Image = _Picture
        ' A zero-sized image would divide by zero in the scale.
        If img Is Nothing OrElse img.Width <= 0 OrElse img.Height <= 0 Then Exit Sub
        Try
            ' Fit is the smaller of the two ratios so the whole picture shows; e.g. an 800x600
            ' picture on a 1920x1080 client gives min(2.4, 1.8) = 1.8, drawn at 1440x1080 with 240
            ' pixels of black on each side.
            Dim scale As Double = Math.Min(ClientSize.Width / img.Width, ClientSize.Height / img.Height)
            ' At least one pixel, so a tiny scale never asks for an empty draw.
            Dim w As Integer = Math.Max(1, CInt(img.Width * scale))
            Dim h As Integer = Math.Max(1, CInt(img.Height * scale))
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(img, (ClientSize.Width - w) \ 2, (ClientSize.Height - h) \ 2, w, h)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Exit button for the Audiophiles.</summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.F11
                Close()
            Case Keys.PageDown
                RaiseEvent Skipped(True)
            Case Keys.PageUp
                RaiseEvent Skipped(False)
            ' These keys are only marked handled so hosted controls don't also act on them; they
            ' are the same keys listed in Watched.
            Case Keys.Escape, Keys.Space, Keys.Left, Keys.Right
            Case Else
                ' Any other key leaves Handled false and still reaches the focused control.
                Exit Sub
        End Select
        e.Handled = True
    End Sub

    ''' <summary>Exit button for the Minimalists.</summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Close()
    End Sub

    ''' <summary>Sightless access to Docked controls.</summary>
    ''' <remarks>Any control placed here only relative to docked controls.<br/>
    ''' (This makes sure that Player left controls unclickable from Stage)</remarks>
    Private Function OverAnEdge(ByVal Local As Point) As Boolean
        For Each Part As Control In Controls
            ' Only edge-docked parts count; the floated Menu is undocked, so it never counts here.
            If Part.Dock = DockStyle.Fill OrElse Part.Dock = DockStyle.None Then Continue For
            If Part.Visible AndAlso Part.Bounds.Contains(Local) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Great Buddha to all lost cursor.</summary>
    Private Sub Reveal()
        ' Cursor.Show and Hide keep a count, so showing only when hidden keeps them balanced.
        If Not Hidden Then Exit Sub
        Cursor.Show()
        Hidden = False
    End Sub

    ''' <summary>The start of the end.</summary>
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' Timers stop before the cursor returns so neither ticks after close.
        Still.Stop()
        Escaping.Stop()
        Reveal()
        MyBase.OnFormClosed(e)
    End Sub

End Class
