' Draws and drives a slider whose thumb moves along a horizontal or vertical track between Minimum
' and Maximum, and can snap to a list of labelled items. The Value setter is the one place that
' clamps the value, rebuilds the automatic header text, repaints and raises ValueChanged; the
' mouse, wheel and keyboard handlers all go through it. The geometry properties derive the track
' ends and centre line from the client size, thumb size, header and label space. ValueToPosition
' and PositionToValue convert between values and pixels along that track. OnPaint draws the
' header, track, accent fill, ticks with labels and the thumb in that order, so the thumb is
' painted over everything else.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.ComponentModel

''' <summary>
''' Makes ValueChanged the event the designer wires up when the control is double-clicked.
''' </summary>
<DefaultEvent("ValueChanged")>
Public Class Slider
    Inherits UserControl

    ' ==========================================
    ' Slider Item
    ' ==========================================
    Public Class SliderItem
        ''' <summary>
        ''' The value the slider takes when this item is chosen; the control matches items to its
        ''' current value by equality on this field.
        ''' </summary>
        Public Property Value As Integer
        Public Property Label As String
        Public Property Tag As Object
        ''' <summary>
        ''' A disabled item is still drawn, in grey, but snapping, the wheel, arrow keys and
        ''' Home/End all skip it.
        ''' </summary>
        Public Property Enabled As Boolean = True

        Public Sub New(Value As Integer, Optional Label As String = Nothing,
                       Optional Tag As Object = Nothing, Optional Enabled As Boolean = True)
            Me.Value = Value
            ' A missing label falls back to the value's text, so New SliderItem(5) gets the label
            ' "5".
            Me.Label = If(Label, Value.ToString())
            Me.Tag = Tag
            Me.Enabled = Enabled
        End Sub

        Public Overrides Function ToString() As String
            ' The fallback also covers a Label set to Nothing after construction.
            Return If(Label, Value.ToString())
        End Function
    End Class

    ' ==========================================
    ' Enums
    ' ==========================================
    Public Enum Orientations
        Horizontal
        Vertical
    End Enum

    Public Enum ThumbStyles
        Diamond
        Round
        Square
    End Enum

    ' ==========================================
    ' Events
    ' ==========================================
    Public Event ValueChanged(ByVal Sender As Object, ByVal E As EventArgs)

    ' ==========================================
    ' Properties
    ' ==========================================
    Private _Minimum As Integer = 0
    <Category("Behavior"), DefaultValue(0)>
    Public Property Minimum() As Integer
        Get
            Return _Minimum
        End Get
        Set
            _Minimum = Value
            ' Raising Minimum above the current value pulls the value up through the Value setter,
            ' so the value is clamped again, the display text is rebuilt and ValueChanged fires.
            If _Value < _Minimum Then Me.Value = _Minimum
            Invalidate()
        End Set
    End Property

    Private _Maximum As Integer = 10
    <Category("Behavior"), DefaultValue(10)>
    Public Property Maximum() As Integer
        Get
            Return _Maximum
        End Get
        Set
            _Maximum = Value
            ' Lowering Maximum below the current value pulls it down the same way, through the
            ' setter and its event.
            If _Value > _Maximum Then Me.Value = _Maximum
            Invalidate()
        End Set
    End Property

    Private _Value As Integer = 0
    <Category("Behavior"), DefaultValue(0)>
    Public Property Value() As Integer
        Get
            Return _Value
        End Get
        Set
            ' Clamps into the range; with Minimum 0 and Maximum 10, assigning 15 stores 10 and
            ' assigning -3 stores 0.
            Dim NewValue As Integer = Math.Max(_Minimum, Math.Min(_Maximum, Value))
            ' Only a real change repaints and raises ValueChanged, so assigning the current value,
            ' or one that clamps back to it, does nothing.
            If NewValue <> _Value Then
                _Value = NewValue
                ' Writes the field directly, so when AutoValueDisplay is off a ValueDisplay set by
                ' the caller stays untouched.
                If _AutoValueDisplay Then
                    Dim Item As SliderItem = SelectedItem
                    ' Uses the label of the item matching the value, otherwise the number; for
                    ' example, value 50 with Percentage on and no items shows "50%".
                    Dim Display As String = If(Item IsNot Nothing, Item.Label, _Value.ToString())
                    If _Percentage Then Display += "%"
                    _ValueDisplay = Display
                End If
                Invalidate()
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Private _SmallChange As Integer = 1
    <Category("Behavior"), DefaultValue(1)>
    Public Property SmallChange() As Integer
        Get
            Return _SmallChange
        End Get
        Set
            ' At least 1, so every wheel notch or arrow key press without items asks for a
            ' different value.
            _SmallChange = Math.Max(1, Value)
        End Set
    End Property

    Private _TickFrequency As Integer = 1
    <Category("Behavior"), DefaultValue(1)>
    Public Property TickFrequency() As Integer
        Get
            Return _TickFrequency
        End Get
        Set
            ' At least 1, which keeps the tick loop in DrawTicksAndLabels from stepping by zero.
            _TickFrequency = Math.Max(1, Value)
            Invalidate()
        End Set
    End Property

    Private _ShowTickLabels As Boolean = True
    <Category("Appearance"), DefaultValue(True)>
    Public Property ShowTickLabels() As Boolean
        Get
            Return _ShowTickLabels
        End Get
        Set
            _ShowTickLabels = Value
            Invalidate()
        End Set
    End Property

    Private _ShowTicks As Boolean = True
    <Category("Appearance"), DefaultValue(True)>
    Public Property ShowTicks() As Boolean
        Get
            Return _ShowTicks
        End Get
        Set
            _ShowTicks = Value
            Invalidate()
        End Set
    End Property

    Private _AccentColor As Color = Color.FromArgb(15, 106, 128)
    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AccentColor() As Color
        Get
            Return _AccentColor
        End Get
        Set
            _AccentColor = Value
            Invalidate()
        End Set
    End Property

    Private _TrackColor As Color = Color.FromArgb(80, 80, 80)
    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TrackColor() As Color
        Get
            Return _TrackColor
        End Get
        Set
            _TrackColor = Value
            Invalidate()
        End Set
    End Property

    Private _ThumbStyle As ThumbStyles = ThumbStyles.Diamond
    <Category("Appearance"), DefaultValue(GetType(ThumbStyles), "Diamond")>
    Public Property ThumbStyle() As ThumbStyles
        Get
            Return _ThumbStyle
        End Get
        Set
            _ThumbStyle = Value
            Invalidate()
        End Set
    End Property

    Private _ThumbSize As Integer = 14
    <Category("Appearance"), DefaultValue(14)>
    Public Property ThumbSize() As Integer
        Get
            Return _ThumbSize
        End Get
        Set
            ' At least 8 pixels; half of it also sets how far TrackStart and TrackEnd are inset
            ' from the edges.
            _ThumbSize = Math.Max(8, Value)
            Invalidate()
        End Set
    End Property

    Private _TrackThickness As Integer = 4
    <Category("Appearance"), DefaultValue(4)>
    Public Property TrackThickness() As Integer
        Get
            Return _TrackThickness
        End Get
        Set
            ' At least 2, so the half thickness used to centre the track on TrackCenter is never
            ' zero.
            _TrackThickness = Math.Max(2, Value)
            Invalidate()
        End Set
    End Property

    Private _Orientation As Orientations = Orientations.Horizontal
    <Category("Layout"), DefaultValue(GetType(Orientations), "Horizontal")>
    Public Property Orientation() As Orientations
        Get
            Return _Orientation
        End Get
        Set
            _Orientation = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Arrow keys and the wheel step through this list by index, so list order sets the stepping
    ''' order, not numeric order; the setter clamps an item value that lies outside Minimum and
    ''' Maximum when that item is chosen.
    ''' </summary>
    Private _Items As New List(Of SliderItem)
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items() As List(Of SliderItem)
        Get
            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' Set by a left-button press and cleared on button release; mouse moves change the value only
    ''' while it is set.
    ''' </summary>
    Private _IsDragging As Boolean = False
    Private _TickFont As Font = Nothing

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TickFont() As Font
        Get
            ' When no font is assigned, each read builds a new font two points smaller than Font,
            ' but never below 6 points, and the caller has to dispose it, as OnPaint does.
            Return If(_TickFont, New Font(Font.FontFamily, Math.Max(6.0F, Font.Size - 2.0F), FontStyle.Regular))
        End Get
        Set(ByVal Value As Font)
            _TickFont = Value
            Invalidate()
        End Set
    End Property

    Private _ValueName As String = ""
    <Category("Appearance"), DefaultValue("")>
    Public Property ValueName() As String
        Get
            Return _ValueName
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string, so the comparisons in HasHeader and OnPaint
            ' keep working.
            _ValueName = If(Value, "")
            Invalidate()
        End Set
    End Property

    Private _ValueDisplay As String = ""
    <Category("Appearance"), DefaultValue("")>
    Public Property ValueDisplay() As String
        Get
            Return _ValueDisplay
        End Get
        Set(ByVal Value As String)
            _ValueDisplay = If(Value, "")
            Invalidate()
        End Set
    End Property

    Private _AutoValueDisplay As Boolean = True
    <Category("Behavior"), DefaultValue(True)>
    Public Property AutoValueDisplay() As Boolean
        Get
            Return _AutoValueDisplay
        End Get
        Set(ByVal Value As Boolean)
            ' Does not repaint; the new setting takes effect at the next value change or
            ' Percentage change.
            _AutoValueDisplay = Value
        End Set
    End Property

    Private _Percentage As Boolean = False
    <Category("Behavior"), DefaultValue(False)>
    Public Property Percentage() As Boolean
        Get
            Return _Percentage
        End Get
        Set(ByVal Value As Boolean)
            _Percentage = Value
            ' Rebuilds the display text the same way the Value setter does, so the "%" suffix
            ' appears or disappears at once; it repaints only when the automatic display is on.
            If _AutoValueDisplay Then
                Dim Item As SliderItem = SelectedItem
                Dim Display As String = If(Item IsNot Nothing, Item.Label, _Value.ToString())
                If _Percentage Then Display += "%"
                _ValueDisplay = Display
                Invalidate()
            End If
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property SelectedItem() As SliderItem
        Get
            If _Items.Count = 0 Then Return Nothing
            ' Returns the first item whose value equals the current one, or Nothing when no item
            ' matches, for example after code assigns a value that lies between items.
            Return _Items.FirstOrDefault(Function(I) I.Value = _Value)
        End Get
    End Property

    Private ReadOnly Property IsHorizontal() As Boolean
        Get
            Return _Orientation = Orientations.Horizontal
        End Get
    End Property

    Private ReadOnly Property IsReversed() As Boolean
        Get
            ' Only horizontal sliders are mirrored for right-to-left; a vertical slider always
            ' keeps Maximum at the top.
            Return IsHorizontal AndAlso (RightToLeft = RightToLeft.Yes)
        End Get
    End Property

    ' ==========================================
    ' Constructor
    ' ==========================================
    Public Sub New()
        DoubleBuffered = True
        ' Windows Forms rejects a transparent BackColor unless this style is enabled first, so
        ' this call has to come before BackColor is set.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' UserPaint with AllPaintingInWmPaint and double buffering lets OnPaint draw the whole
        ' control into one buffer, which avoids flicker while dragging.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.StandardDoubleClick Or ControlStyles.UserMouse Or
                 ControlStyles.StandardClick Or ControlStyles.UserPaint, True)
        BackColor = Color.Transparent
        Size = New Size(200, 40)
        Cursor = Cursors.Hand
    End Sub

    ' ==========================================
    ' Geometry — alle vom eigenen Client-Bereich abhängig
    ' ==========================================

    ' Track-Anfang: halbe Thumb-Größe + 1 vom Rand (nur H)
    Private ReadOnly Property TrackStart() As Integer
        Get
            If IsHorizontal Then
                Return (_ThumbSize \ 2) + 1
            Else
                ' A vertical track starts half a thumb from the top, without the extra pixel that
                ' the horizontal track gets.
                Return _ThumbSize \ 2
            End If
        End Get
    End Property

    Private ReadOnly Property TrackEnd() As Integer
        Get
            If IsHorizontal Then
                ' With a width of 200 and a thumb of 14, the end is 200 - 2 - 7 = 191, so half the
                ' thumb still fits inside the control at the far end.
                Return Width - 2 - (_ThumbSize \ 2)
            Else
                Return Height - (_ThumbSize \ 2)
            End If
        End Get
    End Property

    Private ReadOnly Property TrackLength() As Integer
        Get
            ' This can be zero or negative on a very small control, and PositionToValue guards
            ' against that.
            Return TrackEnd - TrackStart
        End Get
    End Property

    Private ReadOnly Property HasHeader() As Boolean
        Get
            Return _ValueName <> "" OrElse _ValueDisplay <> ""
        End Get
    End Property

    Private ReadOnly Property HeaderHeight() As Integer
        Get
            If Not HasHeader Then Return 0
            ' The header is one line of Font text plus 2 pixels; HasHeader turns it off when both
            ' texts are empty.
            Return CInt(Font.GetHeight()) + 2
        End Get
    End Property

    ' Vertikale Position des Tracks (horizontal) bzw.
    ' horizontale Position (vertikal)
    Private ReadOnly Property TrackCenter() As Integer
        Get
            Dim HH As Integer = HeaderHeight
            If IsHorizontal Then
                Dim AvailH As Integer = Height - HH
                Dim LabelAreaH As Integer = If(_ShowTickLabels, 12, 0)
                ' Centres the track in the height below the header and shifts it up by half the
                ' label row; for a height of 40 with no header, the result is 0 + 20 - 6 = 14.
                Return HH + AvailH \ 2 - (LabelAreaH \ 2)
            Else
                Dim LabelAreaW As Integer = If(_ShowTickLabels, 24, 0)
                ' For a vertical slider of width 60 with labels shown, the track sits at x = 30 -
                ' 12 = 18, which leaves room for labels on its right.
                Return Width \ 2 - (LabelAreaW \ 2)
            End If
        End Get
    End Property

    ' ==========================================
    ' Wert <-> Pixelposition
    ' ==========================================

    ' Wert → Pixelposition
    ' H normal:     Min links, Max rechts
    ' H IsReversed: Min rechts, Max links (RTL)
    ' V normal:     Max oben, Min unten
    Private Function ValueToPosition(ByVal V As Integer) As Integer
        ' Equal bounds would divide by zero, so the thumb is placed at the track start.
        If _Maximum = _Minimum Then Return TrackStart
        Dim Ratio As Double = CDbl(V - _Minimum) / CDbl(_Maximum - _Minimum)
        If IsReversed Then Ratio = 1.0 - Ratio
        If Not IsHorizontal Then Ratio = 1.0 - Ratio
        ' With width 200, thumb 14 and range 0 to 10, value 5 gives a ratio of 0.5 and CInt(8 +
        ' 0.5 * 183) = CInt(99.5), which rounds to 100.
        Return CInt(TrackStart + Ratio * TrackLength)
    End Function

    ' Pixelposition → Wert (mit Snap auf Items)
    Private Function PositionToValue(ByVal Pos As Integer) As Integer
        ' A zero or negative track length would break the division, so the value falls back to
        ' Minimum.
        If TrackLength <= 0 Then Return _Minimum
        Dim Ratio As Double = CDbl(Pos - TrackStart) / TrackLength
        ' Clicks beyond either end of the track clamp to the ratio 0 or 1, which means Minimum or
        ' Maximum.
        Ratio = Math.Max(0.0, Math.Min(1.0, Ratio))
        If IsReversed Then Ratio = 1.0 - Ratio
        If Not IsHorizontal Then Ratio = 1.0 - Ratio
        ' CInt rounds to the nearest value, so pixel 100 on the 0 to 10 track above gives (100 -
        ' 8) / 183 ≈ 0.503, which becomes 5.
        Dim RawValue As Integer = CInt(_Minimum + Ratio * (_Maximum - _Minimum))
        If _Items.Count > 0 Then
            Dim EnabledItems As List(Of SliderItem) = _Items.Where(Function(I) I.Enabled).ToList()
            If EnabledItems.Count > 0 Then
                ' Picks the nearest enabled item, and a tie goes to the higher value; with items
                ' 0, 4, 6 and 10 and a raw value of 5, both 4 and 6 are one away, so 6 wins.
                Dim Nearest As SliderItem = EnabledItems.OrderBy(Function(I) Math.Abs(I.Value - RawValue)).ThenByDescending(Function(I) I.Value).FirstOrDefault()
                If Nearest IsNot Nothing Then RawValue = Nearest.Value
            End If
        End If
        ' Clamps again because item values may lie outside the range.
        Return Math.Max(_Minimum, Math.Min(_Maximum, RawValue))
    End Function

    ' ==========================================
    ' Paint
    ' ==========================================
    Protected Overrides Sub OnPaint(ByVal E As PaintEventArgs)
        MyBase.OnPaint(E)
        Dim G As Graphics = E.Graphics
        G.SmoothingMode = SmoothingMode.AntiAlias
        G.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' Header: nur horizontaler Slider
        If HasHeader AndAlso IsHorizontal Then
            Using AB As New SolidBrush(ForeColor)
                If _ValueName <> "" Then
                    G.DrawString(_ValueName, Font, AB, 0, 0)
                End If
                If _ValueDisplay <> "" Then
                    Dim Sz As SizeF = G.MeasureString(_ValueDisplay, Font)
                    ' Right-aligns the value text by subtracting its measured width from the
                    ' control width.
                    G.DrawString(_ValueDisplay, Font, AB, Width - Sz.Width, 0)
                End If
            End Using
        End If

        Dim TkFnt As Font = TickFont
        Dim TC As Integer = TrackCenter
        Dim ThumbPos As Integer = ValueToPosition(_Value)
        Dim TH As Integer = _TrackThickness \ 2
        ' A disabled control draws both the track and the accent in the same dark grey, so the
        ' filled part no longer stands out.
        Dim TrColor As Color = If(Enabled, _TrackColor, Color.FromArgb(60, 60, 60))
        Dim AccColor As Color = If(Enabled, _AccentColor, Color.FromArgb(60, 60, 60))
        ' When the control is enabled this is Color.Empty, which DrawThumb reads as no override,
        ' so it uses the accent fill and white border.
        Dim ThumbColor As Color = If(Not Enabled, Color.FromArgb(80, 80, 80), Nothing)

        If IsHorizontal Then
            Using BT As New SolidBrush(TrColor)
                ' The track rectangle is centred on TC: it starts half the thickness above TC and
                ' is the full thickness tall.
                G.FillRectangle(BT, TrackStart, TC - TH, TrackLength, _TrackThickness)
            End Using
            ' The accent covers the Minimum side up to the thumb, which is the left end normally
            ' and the right end in right-to-left.
            Dim Ax As Integer = If(IsReversed, ThumbPos, TrackStart)
            Dim AW As Integer = If(IsReversed, TrackEnd - ThumbPos, ThumbPos - TrackStart)
            Using BA As New SolidBrush(AccColor)
                G.FillRectangle(BA, Ax, TC - TH, AW, _TrackThickness)
            End Using
        Else
            Using BT As New SolidBrush(TrColor)
                G.FillRectangle(BT, TC - TH, TrackStart, _TrackThickness, TrackLength)
            End Using
            Using BA As New SolidBrush(AccColor)
                ' On a vertical track the Minimum end is at the bottom, so the accent runs from
                ' the thumb down to TrackEnd.
                G.FillRectangle(BA, TC - TH, ThumbPos, _TrackThickness, TrackEnd - ThumbPos)
            End Using
        End If

        ' Ticks and labels are drawn before the thumb so the thumb overlaps them.
        DrawTicksAndLabels(G, TkFnt, TC)
        ' The stand-in font made by TickFont for this paint is released; an assigned one is kept.
        If _TickFont Is Nothing Then TkFnt.Dispose()
        DrawThumb(G, ThumbPos, TC, ThumbColor)
    End Sub

    Private Sub DrawTicksAndLabels(ByVal G As Graphics, ByVal TkFnt As Font, ByVal TC As Integer)
        Dim TH As Integer = _TrackThickness \ 2
        ' Pairs of value and label, built from the items when there are any, otherwise from evenly
        ' spaced numbers.
        Dim LabelItems As New List(Of KeyValuePair(Of Integer, String))
        Dim DisabledValues As New HashSet(Of Integer)

        If _Items.Count > 0 Then
            For Each Item As SliderItem In _Items
                LabelItems.Add(New KeyValuePair(Of Integer, String)(Item.Value, Item.Label))
                ' Collects disabled values so their ticks and labels are drawn grey; a repeated
                ' value is simply kept once.
                If Not Item.Enabled Then DisabledValues.Add(Item.Value)
            Next
        ElseIf _TickFrequency > 0 Then
            ' Steps from Minimum; with a range of 0 to 10 and a frequency of 3 it yields 0, 3, 6
            ' and 9, so Maximum gets a tick only when it falls on a step.
            For V As Integer = _Minimum To _Maximum Step _TickFrequency
                LabelItems.Add(New KeyValuePair(Of Integer, String)(V, V.ToString()))
            Next
        End If

        ' No ticks exist when Minimum is above Maximum and there are no items.
        If LabelItems.Count = 0 Then Return

        Dim FittedFont As Font = TkFnt
        Dim CanShowLabels As Boolean = _ShowTickLabels

        If CanShowLabels Then
            If IsHorizontal Then
                Dim LabelRowY As Integer = TC + TH + 2
                Dim TickBandPx As Integer = If(_ShowTicks, 5, 0)
                ' With TC 14 and TH 2, the label row starts at 18, and with ticks on the label
                ' height left in a 40-pixel control is 40 - 18 - 5 - 1 = 16.
                Dim MaxLabelH As Single = CSng(Height - LabelRowY - TickBandPx - 1)
                ' "Xg" measures a line that includes both a capital and a descender, which serves
                ' as the height of any label.
                Dim SzTest As SizeF = G.MeasureString("Xg", FittedFont)
                Dim CurSz As Single = FittedFont.Size
                ' Shrinks the font half a point at a time until the label line fits or the size
                ' reaches 6 points.
                While SzTest.Height > MaxLabelH AndAlso CurSz > 6
                    CurSz -= 0.5F
                    ' Each smaller step releases the one before it, though never TkFnt itself.
                    If FittedFont IsNot TkFnt Then FittedFont.Dispose()
                    FittedFont = New Font(TkFnt.FontFamily, CurSz, TkFnt.Style)
                    SzTest = G.MeasureString("Xg", FittedFont)
                End While
                ' If even 6 points does not fit, the labels are hidden while the ticks are still
                ' drawn.
                If CurSz <= 6 AndAlso SzTest.Height > MaxLabelH Then CanShowLabels = False
            Else
                Dim LabelColX As Integer = TC + TH + If(_ShowTicks, 8, 2)
                ' The labels of a vertical slider go in a column to the right of the track, and
                ' their width limit runs to the right edge.
                Dim MaxLabelW As Single = CSng(Width - LabelColX - 1)
                Dim MaxMeasW As Single = 0
                For Each LI As KeyValuePair(Of Integer, String) In LabelItems
                    Dim Sz As SizeF = G.MeasureString(LI.Value, FittedFont)
                    If Sz.Width > MaxMeasW Then MaxMeasW = Sz.Width
                Next
                Dim CurSz As Single = FittedFont.Size
                ' The widest label decides, so every label ends up with one common font size.
                While MaxMeasW > MaxLabelW AndAlso CurSz > 6
                    CurSz -= 0.5F
                    If FittedFont IsNot TkFnt Then FittedFont.Dispose()
                    FittedFont = New Font(TkFnt.FontFamily, CurSz, TkFnt.Style)
                    MaxMeasW = 0
                    For Each LI As KeyValuePair(Of Integer, String) In LabelItems
                        Dim Sz As SizeF = G.MeasureString(LI.Value, FittedFont)
                        If Sz.Width > MaxMeasW Then MaxMeasW = Sz.Width
                    Next
                End While
                If CurSz <= 6 AndAlso MaxMeasW > MaxLabelW Then CanShowLabels = False
            End If
        End If

        For Each LI As KeyValuePair(Of Integer, String) In LabelItems
            ' Uses the same mapping as the thumb, so the ticks line up with the positions the
            ' thumb can take.
            Dim TickPos As Integer = ValueToPosition(LI.Key)
            Dim IsDisabled As Boolean = DisabledValues.Contains(LI.Key)
            Dim TickColor As Color = If(IsDisabled, Color.Gray, ForeColor)
            Dim LabelColor As Color = If(IsDisabled, Color.Gray, ForeColor)

            If IsHorizontal Then
                If _ShowTicks Then
                    Using TP As New Pen(TickColor, 1)
                        ' Each tick is a 4-pixel line that starts 2 pixels past the track edge.
                        G.DrawLine(TP, TickPos, TC + TH + 2, TickPos, TC + TH + 6)
                    End Using
                End If
                If CanShowLabels AndAlso LI.Value <> "" Then
                    Dim Sz As SizeF = G.MeasureString(LI.Value, FittedFont)
                    ' Labels sit below the ticks, or 2 pixels below the track when ticks are
                    ' hidden.
                    Dim LY As Single = TC + TH + If(_ShowTicks, 7, 2)
                    Dim LX As Single = TickPos - Sz.Width / 2
                    ' Keeps each label inside the control so the end labels are not cut off; a
                    ' label wider than the control starts at the left edge.
                    LX = Math.Max(0, Math.Min(Width - Sz.Width, LX))
                    Using LB As New SolidBrush(LabelColor)
                        G.DrawString(LI.Value, FittedFont, LB, LX, LY)
                    End Using
                End If
            Else
                If _ShowTicks Then
                    Using TP As New Pen(TickColor, 1)
                        G.DrawLine(TP, TC + TH + 2, TickPos, TC + TH + 6, TickPos)
                    End Using
                End If
                If CanShowLabels AndAlso LI.Value <> "" Then
                    Dim Sz As SizeF = G.MeasureString(LI.Value, FittedFont)
                    Dim LX As Single = TC + TH + If(_ShowTicks, 8, 2)
                    Dim LY As Single = TickPos - Sz.Height / 2
                    ' The same clamping applies vertically, so the top and bottom labels stay
                    ' inside the control.
                    LY = Math.Max(0, Math.Min(Height - Sz.Height, LY))
                    Using LB As New SolidBrush(LabelColor)
                        G.DrawString(LI.Value, FittedFont, LB, LX, LY)
                    End Using
                End If
            End If
        Next
        ' Releases only a font made here during fitting; OnPaint handles TkFnt.
        If FittedFont IsNot TkFnt Then FittedFont.Dispose()
    End Sub

    Private Sub DrawThumb(ByVal G As Graphics, ByVal ThumbPos As Integer, ByVal TC As Integer,
                          Optional ByVal ColorOverride As Color = Nothing)
        Dim HT As Integer = _ThumbSize \ 2
        Dim CX As Integer = If(IsHorizontal, ThumbPos, TC)
        Dim CY As Integer = If(IsHorizontal, TC, ThumbPos)
        ' Either Color.Empty or Nothing means no override is wanted.
        Dim HasOverride As Boolean = (ColorOverride <> Color.Empty AndAlso ColorOverride <> Nothing)
        Dim FC As Color = If(HasOverride, ColorOverride, _AccentColor)
        ' An override also replaces the white border with grey, which gives the disabled look.
        Dim BC As Color = If(HasOverride, Color.Gray, Color.White)

        Select Case _ThumbStyle
            Case ThumbStyles.Diamond
                ' The diamond's corners lie half a thumb above, right of, below and left of the
                ' centre.
                Dim Pts() As Point = {
                    New Point(CX, CY - HT), New Point(CX + HT, CY),
                    New Point(CX, CY + HT), New Point(CX - HT, CY)}
                Using TB As New SolidBrush(FC) : G.FillPolygon(TB, Pts) : End Using
                Using TP As New Pen(BC, 1.5F) : G.DrawPolygon(TP, Pts) : End Using

            Case ThumbStyles.Round
                Using TB As New SolidBrush(FC)
                    G.FillEllipse(TB, CX - HT, CY - HT, _ThumbSize, _ThumbSize)
                End Using
                Using TP As New Pen(BC, 1.5F)
                    G.DrawEllipse(TP, CX - HT, CY - HT, _ThumbSize, _ThumbSize)
                End Using

            Case ThumbStyles.Square
                Using TB As New SolidBrush(FC)
                    G.FillRectangle(TB, CX - HT, CY - HT, _ThumbSize, _ThumbSize)
                End Using
                Using TP As New Pen(BC, 1.5F)
                    G.DrawRectangle(TP, CX - HT, CY - HT, _ThumbSize, _ThumbSize)
                End Using
        End Select
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal E As EventArgs)
        MyBase.OnEnabledChanged(E)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal E As MouseEventArgs)
        MyBase.OnMouseDown(E)
        ' A disabled slider ignores clicks, but the base handler still runs first.
        If Not Enabled Then Return
        If E.Button = MouseButtons.Left Then
            _IsDragging = True
            ' A click moves the thumb straight to the clicked position, snapping to items, before
            ' any drag begins.
            Value = PositionToValue(If(IsHorizontal, E.X, E.Y))
            ' Capturing the mouse keeps move and release events coming while the pointer is
            ' outside the control.
            Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal E As MouseEventArgs)
        MyBase.OnMouseMove(E)
        If Not Enabled Then Return
        If _IsDragging Then
            Value = PositionToValue(If(IsHorizontal, E.X, E.Y))
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal E As MouseEventArgs)
        MyBase.OnMouseUp(E)
        ' Cleared even when the control is disabled, so a drag always ends when the button is
        ' released.
        _IsDragging = False
        Capture = False
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal E As MouseEventArgs)
        MyBase.OnMouseWheel(E)
        If Not Enabled Then Return
        ' Each wheel event moves one step whatever the size of Delta; rolling forward raises the
        ' value.
        Dim Dir As Integer = If(E.Delta > 0, 1, -1)
        If _Items.Count > 0 Then
            Dim CurIdx As Integer = _Items.FindIndex(Function(I) I.Value = _Value)
            ' If the value matches no item, the wheel jumps to the first enabled item instead of
            ' stepping.
            If CurIdx < 0 Then
                Dim FirstEnabled As SliderItem = _Items.FirstOrDefault(Function(I) I.Enabled)
                If FirstEnabled IsNot Nothing Then Value = FirstEnabled.Value
            Else
                Dim NI As Integer = CurIdx + Dir
                ' Skips disabled items in the wheel's direction; running past either end leaves
                ' the value unchanged.
                While NI >= 0 AndAlso NI < _Items.Count AndAlso Not _Items(NI).Enabled : NI += Dir : End While
                If NI >= 0 AndAlso NI < _Items.Count Then Value = _Items(NI).Value
            End If
        Else
            ' The Value setter clamps the result, so scrolling past an end has no effect.
            Value = _Value + Dir * _SmallChange
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef Msg As Message, ByVal KeyData As Keys) As Boolean
        ' A disabled slider passes every key on unhandled.
        If Not Enabled Then Return MyBase.ProcessCmdKey(Msg, KeyData)
        ' Left or Down lowers and Right or Up raises, and right-to-left swaps Left and Right.
        Dim LowerKey As Keys = If(IsHorizontal, Keys.Left, Keys.Down)
        Dim RaiseKey As Keys = If(IsHorizontal, Keys.Right, Keys.Up)
        Dim Tmp As Keys
        If IsReversed Then
            Tmp = LowerKey : LowerKey = RaiseKey : RaiseKey = Tmp
        End If
        ' KeyData includes the modifier keys, so Shift plus an arrow matches no case and goes to
        ' the base handler.
        Select Case KeyData
            Case LowerKey
                If _Items.Count > 0 Then
                    ' FindIndex returns -1 when the value matches no item; lowering then tries
                    ' index -2 and does nothing, and raising starts at index 0, which reaches the
                    ' first enabled item.
                    Dim CurIdx As Integer = _Items.FindIndex(Function(I) I.Value = _Value)
                    Dim NI As Integer = CurIdx - 1
                    While NI >= 0 AndAlso Not _Items(NI).Enabled : NI -= 1 : End While
                    If NI >= 0 Then Value = _Items(NI).Value
                Else
                    Value = _Value - _SmallChange
                End If
                ' Returning True marks the key as handled, so the arrow keys do not move focus to
                ' another control.
                Return True
            Case RaiseKey
                If _Items.Count > 0 Then
                    Dim CurIdx As Integer = _Items.FindIndex(Function(I) I.Value = _Value)
                    Dim NI As Integer = CurIdx + 1
                    While NI < _Items.Count AndAlso Not _Items(NI).Enabled : NI += 1 : End While
                    If NI < _Items.Count Then Value = _Items(NI).Value
                Else
                    Value = _Value + _SmallChange
                End If
                Return True
            Case Keys.Home
                Dim FI As SliderItem = If(_Items.Count > 0,
                    _Items.FirstOrDefault(Function(I) I.Enabled), Nothing)
                ' Home goes to the first enabled item, or to Minimum when there are no items or
                ' none is enabled.
                Value = If(FI IsNot Nothing, FI.Value, _Minimum)
                Return True
            Case Keys.End
                Dim LI As SliderItem = If(_Items.Count > 0,
                    _Items.LastOrDefault(Function(I) I.Enabled), Nothing)
                Value = If(LI IsNot Nothing, LI.Value, _Maximum)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(Msg, KeyData)
        End Select
    End Function

    Protected Overrides Sub OnGotFocus(ByVal E As EventArgs)
        MyBase.OnGotFocus(E) : Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal E As EventArgs)
        MyBase.OnLostFocus(E) : Invalidate()
    End Sub

    Protected Overrides Sub OnResize(ByVal E As EventArgs)
        ' All geometry is derived from the current size, so any resize needs a repaint.
        MyBase.OnResize(E) : Invalidate()
    End Sub

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' A font assigned to TickFont is disposed together with the control.
        If Disposing Then _TickFont?.Dispose()
        MyBase.Dispose(Disposing)
    End Sub
End Class
