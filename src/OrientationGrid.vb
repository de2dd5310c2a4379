' Provides a fixed-size 3x3 grid of flat buttons for picking an Orientations value. Each button
' keeps its cell index, converted to Orientations, in its Tag. A click writes that value into the
' Orientation property, whose setter recolours the cells and raises OrientationChanged only when
' the value differs. OrientationClicked then fires for every click. The selected cell is painted
' with ForeColor, so a ForeColor change repaints the grid.
Option Strict On

Imports System.ComponentModel

<DesignerCategory("Code")>
<DefaultEvent(NameOf(OrientationGrid.OrientationChanged))>
Public Class OrientationGrid
    Inherits UserControl

    ''' <summary>
    ''' Indexed by cell number 0 to 8 in row-major order; HighlightSelected relies on this index
    ''' matching the integer value of the orientation.
    ''' </summary>
    Private ReadOnly Buttons(8) As Button
    Private _Orientation As Orientations = Orientations.Center

    Private Shared ReadOnly TooltipTexts() As String = {
        "Top Left", "Top Center", "Top Right",
        "Middle Left", "Center", "Middle Right",
        "Bottom Left", "Bottom Center", "Bottom Right"
    }

    <Category("Behavior")>
    <Description("Raised when the selected orientation changes.")>
    Public Event OrientationChanged As EventHandler

    <Category("Behavior")>
    <Description("Raised on every cell click, even on the cell that is already selected.")>
    Public Event OrientationClicked As EventHandler

    <Category("Appearance")>
    <Description("The currently selected orientation.")>
    <DefaultValue(GetType(Orientations), "Center")>
    Public Property Orientation As Orientations
        Get
            Return _Orientation
        End Get
        Set(Value As Orientations)
            ' Setting the same value returns at once, so no event fires and no recolouring
            ' happens.
            If Value = _Orientation Then Return
            _Orientation = Value
            HighlightSelected()
            RaiseEvent OrientationChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent

        Dim cellSize As Integer = 16
        Dim gap As Integer = 2
        Dim toolTip As New ToolTip()

        ' For i = 5, row = 1 and col = 2, so the button is placed at (2*18, 1*18) = (36, 18).
        For i As Integer = 0 To 8
            Dim row As Integer = i \ 3
            Dim col As Integer = i Mod 3

            Dim btn As New Button With {
                .Size = New Size(cellSize, cellSize),
                .Location = New Point(col * (cellSize + gap), row * (cellSize + gap)),
                .FlatStyle = FlatStyle.Flat,
                .TabStop = False,
                .Tag = CType(i, Orientations)
            }
            With btn
                .FlatAppearance.BorderSize = 1
                .FlatAppearance.BorderColor = Color.Gray
            End With

            toolTip.SetToolTip(btn, TooltipTexts(i))
            AddHandler btn.Click, AddressOf OrientationButton_Click

            Buttons(i) = btn
            Controls.Add(btn)
        Next

        ' With 16-pixel cells and 2-pixel gaps this is 3*16 + 2*2 = 52; pinning the minimum and
        ' maximum size keeps the grid from being resized.
        Dim totalSize As Integer = (3 * cellSize) + (2 * gap)
        MyBase.Size = New Size(totalSize, totalSize)
        MinimumSize = MyBase.Size
        MaximumSize = MyBase.Size

        ' Runs after the loop because it reads every entry of Buttons.
        HighlightSelected()
    End Sub

    Private Sub OrientationButton_Click(sender As Object, e As EventArgs)
        Dim clickedButton As Button = CType(sender, Button)
        Orientation = CType(CInt(clickedButton.Tag), Orientations)

        ' Raise OrientationClicked AFTER setting Orientation to ensure OrientationChanged is fired (if it differs)
        RaiseEvent OrientationClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub HighlightSelected()
        For i As Integer = 0 To 8
            ' An orientation whose integer value is outside 0 to 8 leaves every cell
            ' unhighlighted.
            If i = CType(_Orientation, Integer) Then
                Buttons(i).BackColor = ForeColor
                Buttons(i).FlatAppearance.BorderColor = ForeColor
            Else
                Buttons(i).BackColor = Color.FromArgb(80, 80, 80)
                Buttons(i).FlatAppearance.BorderColor = Color.Gray
            End If
        Next
    End Sub

    Protected Overrides Sub OnForeColorChanged(e As EventArgs)
        MyBase.OnForeColorChanged(e)
        HighlightSelected()
    End Sub

End Class
