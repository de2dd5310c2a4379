Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

''' <summary>A lightweight borderless splash you show while an app starts up. It is
''' deliberately tiny and self-contained: it paints its own white background with a
''' one-pixel border, shows a logo, an app name, a status line, and a progress bar,
''' then gets out of the way.</summary>
Public Class InitializationBox

    ''' <summary>
    ''' DateTime.MinValue equals Nothing for a DateTime, so WaitOutMinimum reads a box that never
    ''' reached OnShown as having served its minimum.
    ''' </summary>
    Private Appeared As DateTime = DateTime.MinValue
    Private Runner As Thread = Nothing            ' the thread that holds the box, if any
    ''' <summary>
    ''' Set once the window is on screen; Begin waits on it so the first status lands on a visible
    ''' window.
    ''' </summary>
    Private ReadOnly Up As New ManualResetEventSlim(False)
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that runs the box's message loop, so the creep
    ''' never needs marshalling.
    ''' </summary>
    Private WithEvents Creep As New System.Windows.Forms.Timer() With {.Interval = 100}   ' the slow inch before the next call

    ''' <summary>
    ''' The creep alone never shows more than 94; only a real Progress value or the final sweep in
    ''' WaitOutMinimum takes the bar higher.
    ''' </summary>
    Private Const Ceiling As Integer = 95         ' how far the creep rails before the next real step fires
    ''' <summary>
    ''' Last real progress, clamped to 0..100; the creep never drops below it.
    ''' </summary>
    Private Floor As Integer = 0
    ''' <summary>
    ''' Fractional creep position; kept as a Double because one tick can add less than a whole
    ''' percent.
    ''' </summary>
    Private Along As Double = 0
    Private Shown_ As Integer = 0                 ' what the bar has showed, never goes back
    Private _LogoPath As String = ""

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property MinimumDisplay As TimeSpan = TimeSpan.FromSeconds(2)

    ''' <summary>Builds the window; it is not shown until the launching thread runs the
    ''' form, which happens once that thread is given up to a message loop.</summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(360, 150)
        BackColor = Color.White
        Padding = New Padding(1)

        With Logo
            .Location = New Point(20, 20)
            .Size = New Size(64, 64)
            .SizeMode = PictureBoxSizeMode.Zoom
            .BackColor = Color.Transparent
        End With
        With Title
            .Location = New Point(100, 22)
            .Size = New Size(240, 26)
            .Font = New Font("Segoe UI", 13, FontStyle.Bold)
            .AutoEllipsis = True
        End With
        With Status_
            .Location = New Point(100, 52)
            .Size = New Size(240, 34)
            .Font = New Font("Segoe UI", 9)
            .ForeColor = Color.DimGray
            .AutoEllipsis = True
        End With
        With Bar
            .Location = New Point(20, 104)
            .Size = New Size(320, 8)
            .Style = ProgressBarStyle.Continuous
            .Minimum = 0
            .Maximum = 100
            .Value = 0
        End With
        Controls.AddRange(New Control() {Logo, Title, Status_, Bar})
    End Sub

    ''' <summary>Starts the gentle creep once the window is actually on screen.</summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Appeared = DateTime.Now
        ' The creep starts only once the window is visible, so time before that does not advance
        ' the bar.
        Creep.Start()
        Up.Set()
    End Sub

    ''' <summary>Runs a change on the window's own thread, from any thread. The setters
    ''' go through here so a call always reaches the screen marshalled onto
    ''' whichever thread owns the window.</summary>
    Private Sub Marshalled(Change As Action)
        Try
            ' A change arriving after the window is gone is dropped without error.
            If IsDisposed Then Return
            ' Before the handle exists, for example while Begin's initializer runs, the change
            ' runs straight away on the calling thread.
            If IsHandleCreated AndAlso InvokeRequired Then
                ' BeginInvoke only queues the change, so the getter can still return the old value
                ' right after a set from another thread.
                BeginInvoke(Change)
            Else
                Change()
            End If
        Catch oops As Exception
        End Try
    End Sub

    ''' <summary>The heading, marshalled onto the form thread. Also keeps the window's
    ''' own caption in step.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AppName As String
        Get
            Return Title.Text
        End Get
        Set(value As String)
            Marshalled(Sub()
                           Title.Text = value
                           ' The caption is not drawn on a borderless window but is kept equal to
                           ' the heading.
                           Text = value
                       End Sub)
        End Set
    End Property

    ''' <summary>The status line, marshalled onto the form thread. This is the property
    ''' the launching code calls from its background thread as it moves along.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Status As String
        Get
            Return Status_.Text
        End Get
        Set(value As String)
            Marshalled(Sub()
                           Status_.Text = value
                           ' Refresh paints now instead of waiting for the next paint message, so
                           ' a quick run of status changes is each seen.
                           Repaint()
                       End Sub)
        End Set
    End Property

    ''' <summary>The real progress the launching code reports, 0 to 100, marshalled onto
    ''' the form thread. Each real value moves the bar forward to at least that value;
    ''' the creep then carries on from there.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Progress As Integer
        Get
            Return Shown_
        End Get
        Set(value As Integer)
            Marshalled(Sub()
                           Floor = Math.Max(Bar.Minimum, Math.Min(Bar.Maximum, value))
                           ' A real value below the current creep position does not pull the bar
                           ' back.
                           If Along < Floor Then Along = Floor
                           Show_(CInt(Math.Floor(Along)))
                       End Sub)
        End Set
    End Property

    ''' <summary>Moves the bar to Value and remembers it, never passing the top. This is
    ''' the only place the bar is written.</summary>
    Private Sub Show_(Value As Integer)
        Try
            Dim At As Integer = Math.Max(Bar.Minimum, Math.Min(Bar.Maximum, Value))
            ' Shown_ holds the clamped value, which is what the Progress getter returns.
            If Bar.Value <> At Then Bar.Value = At
            Shown_ = At
        Catch
        End Try
        Repaint()
    End Sub

    ''' <summary>Each beat closes the remaining gap to the ceiling by a fraction, so the
    ''' bar eases along at a decelerating pace, slowing as it nears the ceiling and
    ''' never passing it.</summary>
    Private Sub Creep_Tick(sender As Object, e As EventArgs) Handles Creep.Tick
        Try
            If Along < Floor Then Along = Floor
            ' Once real progress is at or past the ceiling, the creep stops and leaves the bar
            ' where Progress put it.
            If Along >= Ceiling Then Return
            ' Each 100 ms tick closes 2% of the gap: from 0 the first tick reaches 1.9 and the
            ' next 3.762. The gap halves about every 34 ticks, roughly 3.4 seconds.
            Along += (Ceiling - Along) * 0.02
            Show_(CInt(Math.Floor(Along)))
        Catch
        End Try
    End Sub

    ''' <summary>Full path to the logo image to draw at the head of the box. Loaded from
    ''' disk; a missing or unreadable file simply leaves the logo blank.</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LogoPath As String
        Get
            Return _LogoPath
        End Get
        Set(value As String)
            _LogoPath = value
            Try
                ' An empty or missing path leaves any image already shown in place; only a failed
                ' load clears it.
                If value <> "" AndAlso IO.File.Exists(value) Then
                    Using picture As Image = Image.FromFile(value)
                        ' Copying into a new Bitmap lets the loaded image be disposed, so the file
                        ' on disk is not kept locked.
                        Logo.Image = New Bitmap(picture)
                    End Using
                End If
            Catch oops As Exception
                Logo.Image = Nothing
            End Try
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Starts the splash on a thread of its own with its own message loop, so it stays
    ''' responsive while the calling thread does the start-up work. If that thread cannot
    ''' build the window, the splash is shown on the calling thread instead.
    ''' </summary>
    ''' <param name="Name">Name of the Application.</param>
    ''' <param name="FirstStatus">The first status line; set Status as the work moves on.</param>
    ''' <param name="Logo">Full path to a logo image.</param>
    ''' <param name="MinimumSeconds">The least time the splash stays on screen.</param>
    ''' <param name="Background">Optional background colour.</param>
    ''' <returns>The splash box. Set Status and Progress from whatever thread, and call Done
    ''' when start-up is finished.</returns>
    Public Shared Function Begin(Name As String, Optional FirstStatus As String = "Setting things up...", _
                                 Optional Logo As String = "", Optional MinimumSeconds As Double = 2, _
                                 Optional Background As Color = Nothing) As InitializationBox
        Dim Splash As InitializationBox = Nothing
        Dim Ready As New ManualResetEventSlim(False)
        Dim Taken As Integer = 0 ' 1 once the box thread runs its box, 2 once Begin falls back
        Dim Runner As New Thread(Sub()
                                     Try
                                         ' Building the form here makes the runner thread own its
                                         ' handle, so later setters marshal onto this thread.
                                         Splash = New InitializationBox() With {
                                             .MinimumDisplay = TimeSpan.FromSeconds(Math.Max(0, MinimumSeconds)),
                                             .AppName = Name,
                                             .LogoPath = Logo
                                         }
                                         If Not Background.IsEmpty Then Splash.BackColor = Background
                                     Finally
                                         ' Set in Finally so the caller is never left waiting when
                                         ' construction throws; Splash then stays Nothing and the
                                         ' fallback runs.
                                         Ready.Set()
                                     End Try
                                     ' Application.Run blocks this thread and pumps its messages
                                     ' until the form closes. A box built after Begin fell back is
                                     ' not run, as Done would never close it.
                                     If Splash IsNot Nothing AndAlso Interlocked.CompareExchange(Taken, 1, 0) = 0 Then Application.Run(Splash)
                                 End Sub)
        ' Windows Forms needs a single-threaded apartment on the thread that owns a window.
        Runner.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the process alive if Done is never called.
        Runner.IsBackground = True
        Runner.Name = "InitializationBox"
        Runner.Start()
        ' Waits at most five seconds; a box not built by then is handled as a failure.
        If (Not Ready.Wait(5000) AndAlso Interlocked.CompareExchange(Taken, 2, 0) = 0) OrElse Splash Is Nothing Then Return Fallback(Name, FirstStatus, Logo, MinimumSeconds, Background)
        ' Runner is set only on this path; Done uses it to decide whether to close through Invoke.
        Splash.Runner = Runner
        Splash.Up.Wait(5000)       ' let the form come on screen before any status arrives
        Splash.Status = FirstStatus
        Return Splash
    End Function

    ''' <summary>The plain path, used only if the box thread could not build the window:
    ''' the same splash shown on the calling thread.</summary>
    Private Shared Function Fallback(Name As String, FirstStatus As String, Logo As String, _
                                     MinimumSeconds As Double, Background As Color) As InitializationBox
        Dim Splash As New InitializationBox() With {
            .MinimumDisplay = TimeSpan.FromSeconds(Math.Max(0, MinimumSeconds)),
            .AppName = Name, .LogoPath = Logo
        }
        If Not Background.IsEmpty Then Splash.BackColor = Background
        ' Shown without a loop of its own, so the creep and repaints advance only while the
        ' calling thread pumps messages.
        Splash.Show()
        ' The minimum display is timed from here rather than left to OnShown on this path.
        Splash.Appeared = DateTime.Now
        Splash.Status = FirstStatus
        Return Splash
    End Function

    ''' <summary>Ends the box: holds it open for the rest of the minimum display, sweeps
    ''' the bar to full, then closes the window. Safe to call from any thread.</summary>
    Public Sub Done()
        Try
            If Runner IsNot Nothing AndAlso Runner IsNot Thread.CurrentThread AndAlso IsHandleCreated Then
                ' Invoke is synchronous, so the caller is blocked for the rest of the minimum
                ' display and the close.
                Invoke(New Action(Sub()
                                      Creep.Stop()
                                      WaitOutMinimum()
                                      Close()
                                  End Sub))
                ' Lets Application.Run return and the box thread end, for at most five seconds.
                Runner.Join(5000)
            Else
                Creep.Stop()
                WaitOutMinimum()
                Close()
                ' The fallback form was shown with Show, so it is disposed here explicitly.
                Dispose()
            End If
        Catch oops As Exception
        End Try
    End Sub

    ''' <summary>Holds the box open until the minimum display is served, sweeping the bar
    ''' from where it stands up to full. Pumping while it waits keeps the last painted
    ''' status on screen, and keeps the UI responsive.</summary>
    Private Sub WaitOutMinimum()
        Dim Start As Integer = Bar.Value
        ' If the box was never shown or the minimum is zero, the deadline is now, before the floor
        ' below.
        Dim Ends As DateTime = If(Appeared = Nothing OrElse MinimumDisplay <= TimeSpan.Zero, DateTime.Now, Appeared.Add(MinimumDisplay))
        ' The sweep always lasts at least 250 ms. For example, shown 0.5 s ago with a 2 s minimum,
        ' the bar sweeps to full over the remaining 1.5 s.
        If Ends < DateTime.Now.AddMilliseconds(250) Then Ends = DateTime.Now.AddMilliseconds(250)
        Dim Began As DateTime = DateTime.Now
        ' At least 1 ms, so the division below never divides by zero.
        Dim Spanned As Double = Math.Max(1, (Ends - Began).TotalMilliseconds)
        While DateTime.Now < Ends
            Dim Fraction As Double = Math.Min(1.0, (DateTime.Now - Began).TotalMilliseconds / Spanned)
            Show_(Start + CInt((Bar.Maximum - Start) * Fraction))
            ' This loop runs inside Invoke on the box thread, so without DoEvents nothing would
            ' paint; queued status changes may also run here.
            Application.DoEvents()
            Thread.Sleep(25)
        End While
        Show_(Bar.Maximum)
        Application.DoEvents()
        ' Gives the full bar a moment on screen before the window closes.
        Thread.Sleep(80)
    End Sub

    ''' <summary>Asks the window to redraw its child controls now. Cheap and harmless.</summary>
    Private Sub Repaint()
        Try
            Refresh()
        Catch oops As Exception
        End Try
    End Sub

    ''' <summary>Draws the one-pixel border around the client edge.</summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Color.Silver)
            ' Minus one because a one-pixel DrawRectangle covers width + 1 pixels, and the right
            ' and bottom edges must stay inside the client area.
            e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

End Class
