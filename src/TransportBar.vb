Imports System.ComponentModel

' TransportBar.vb -- a media player's transport strip: two lines of
'     controls that knows nothing about audio.  The owner tells it what
'     to show -- whether it's playing, where and how long, how loud, and so
'     forth -- through simple members; what the user asks for comes back
'     out again as events.  The form does the playing.
Friend Class TransportBar
    Inherits UserControl

    ' Raised when one of the buttons is pressed, the scrub head changes, the
    '     volume changes, or the window size button is clicked.
    Public Event Pressed As PressedEventHandler
    Public Event Sought As SoughtEventHandler
    Public Event Rewound As RewoundEventHandler
    Public Event Forwarded As ForwardedEventHandler
    Public Event Turned As TurnedEventHandler
    Public Event Hushed As HushedEventHandler
    Public Event Captioned As CaptionedEventHandler
    Public Event Widened As WidenedEventHandler
    Public Event StepAsked As StepAskedEventHandler

    ' Wire the buttons and sliders to the events above, and show the empty
    '     state.
    Public Sub New()
        InitializeComponent()
        AddHandler Knob.Click, Sub() RaiseEvent Pressed()
        AddHandler Rewind.Click, Sub() RaiseEvent Rewound()
        AddHandler Forward.Click, Sub() RaiseEvent Forwarded()
        AddHandler Horn.Click, Sub() RaiseEvent Hushed()
        AddHandler Words.Click, Sub() RaiseEvent Captioned()
        AddHandler Wide.Click, Sub() RaiseEvent Widened()
        ' StepAsked carries False for back one frame and True for forward.
        AddHandler StepBack.Click, Sub() RaiseEvent StepAsked(False)
        AddHandler StepForward.Click, Sub() RaiseEvent StepAsked(True)
        Tips.SetToolTip(StepBack, "Back one frame")
        Tips.SetToolTip(StepForward, "Forward one frame")
        AddHandler Seek.Moved, Sub(Fraction As Single) RaiseEvent Sought(Fraction)
        ' The slider fraction becomes a whole volume from 0 to 100: 0.5 gives 50. CInt rounds
        ' halves to even, so 0.125 gives 12.
        AddHandler Loudness.Moved, Sub(Fraction As Single) RaiseEvent Turned(CInt(Fraction * 100))
        ' This runs before the owner sets anything, so it shows the play image, "0:00 / 0:00" and
        ' the default volume of 80.
        Shown()
    End Sub

    ' Whether the player fills the screen; the wide button shows restore or
    '     fullscreen to match.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property OnStage As Boolean
        Get
            Return _OnStage
        End Get
        Set(value As Boolean)
            If _OnStage <> value Then
                _OnStage = value
                Wide.Image = If(value, My.Resources.button_restore, My.Resources.button_fullscreen)
            End If
        End Set
    End Property
    Private _OnStage As Boolean = False

    ' Whether the form has words; as distinct from whether the user wants to see them.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property HasWords As Boolean
        Get
            Return _HasWords
        End Get
        Set(value As Boolean)
            If _HasWords <> value Then
                _HasWords = value
                ' The designer starts this button disabled to match the default of False.
                Words.Enabled = value
            End If
        End Set
    End Property
    Private _HasWords As Boolean = False

    ' Show or hide the frame-stepping buttons; off by default.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Steps As Boolean
        Get
            Return _Steps
        End Get
        Set(value As Boolean)
            If _Steps <> value Then
                _Steps = value
                ' The designer starts both buttons hidden to match the default of False.
                StepBack.Visible = value
                StepForward.Visible = value
            End If
        End Set
    End Property
    Private _Steps As Boolean = False

    ' Show a caption in the clock in place of the time; "" returns the
    '     transport bar to normal.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            ' Nothing is stored as "", so the comparison and the display treat both alike.
            If value Is Nothing Then value = ""
            If _Caption <> value Then
                _Caption = value
                Shown()
            End If
        End Set
    End Property
    Private _Caption As String = ""

    ' Give the form the text of the time clock.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ClockText As String
        Get
            Return Clock.Text
        End Get
    End Property

    ' Give the form the left edge of the button that shows or hides the words.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property WordsAt As Integer
        Get
            Return Words.Left
        End Get
    End Property

    ' Zero the display: nothing playing, nothing to know.
    Public Sub Reset()
        ' Reset leaves volume, mute and caption as they were.
        Playing = False
        Sofar = 0
        Whole = 0
        Shown()
    End Sub

    ' Take in the state of play -- whether playing, how far along now, and how
    '     long the current thing to play is -- and display it.
    Public Sub Show_(IsPlaying As Boolean, At As Long, Length As Long)
        Playing = IsPlaying
        ' Negative positions and lengths are clamped to zero before display.
        Sofar = Math.Max(0, At)
        Whole = Math.Max(0, Length)
        Shown()
    End Sub

    ' Take in the volume -- and whether or not we're muting -- and display
    '     them.
    Public Sub Loud(Volume As Integer, Muted As Boolean)
        ' This compares the unclamped Volume with the stored, clamped Level, so a repeated
        ' out-of-range volume such as 150 is not caught here and redraws each time.
        If Level = Volume AndAlso Silent = Muted Then Exit Sub
        Level = Math.Max(0, Math.Min(100, Volume))
        Silent = Muted
        Shown()
    End Sub

    ' Render the current state in the display; safely runs even before the
    '     owner has given it any state.
    Private Sub Shown()
        ' Any exception while rendering is caught and dropped, so callers and the constructor
        ' never see it.
        Try
            Knob.Image = If(Playing, My.Resources.button_pause, My.Resources.button_play)
            ' A caption that isn't empty replaces both times entirely.
            Clock.Text = If(Caption <> "", Caption, Said(Sofar) & " / " & Said(Whole))
            ' A zero total gives 0 here rather than dividing by zero. With a total, 30,000 of
            ' 120,000 ms gives 0.25.
            Seek.Fraction = If(Whole > 0, CSng(Sofar / Whole), 0.0F)
            Horn.Image = If(Silent, My.Resources.button_unmute, My.Resources.button_mute)
            Loudness.Fraction = CSng(Level / 100)
            Loudness.Faded = Silent
        Catch Ex As Exception
        End Try
    End Sub

    ' Reduce a duration in milliseconds to "h:mm:ss" or "m:ss" (0:00, shown for
    '     a stream's missing or meaningless total).
    Private Shared Function Said(Milliseconds As Long) As String
        If Milliseconds <= 0 Then Return "0:00"
        Dim Length As TimeSpan = TimeSpan.FromMilliseconds(Milliseconds)
        ' TotalHours is floored, so the hours are not limited to a day: 3,725,000 ms gives
        ' "1:02:05", and 25 hours gives "25:00:00".
        If Length.TotalHours >= 1 Then Return CInt(Math.Floor(Length.TotalHours)).ToString & Length.ToString("\:mm\:ss")
        ' Under an hour, whole minutes lead and only the seconds are padded: 125,000 ms gives
        ' "2:05".
        Return CInt(Math.Floor(Length.TotalMinutes)).ToString & Length.ToString("\:ss")
    End Function

    ' The delegates of the events above.
    Public Delegate Sub PressedEventHandler()
    Public Delegate Sub SoughtEventHandler(Fraction As Single)
    Public Delegate Sub RewoundEventHandler()
    Public Delegate Sub ForwardedEventHandler()
    Public Delegate Sub TurnedEventHandler(Level As Integer)
    Public Delegate Sub HushedEventHandler()
    Public Delegate Sub CaptionedEventHandler()
    Public Delegate Sub WidenedEventHandler()
    Public Delegate Sub StepAskedEventHandler(Forward As Boolean)

    ' The state on display.
    Private Playing As Boolean = False
    Private Sofar As Long = 0
    Private Whole As Long = 0
    Private Level As Integer = 80
    Private Silent As Boolean = False
    Private ReadOnly Tips As New ToolTip()

End Class
