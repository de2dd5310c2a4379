' Turns clicks on the bar's five buttons into events for other code to handle. It also shows the
' loop setting, clamped to 0 to 2, as the loop button's image.
Imports System.ComponentModel

Partial Friend Class SkipBar

    Public Event Went(Forward As Boolean)
    Public Event Stirred()
    Public Event Looped()
    Public Event Emptied()
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Previous.Click, Sub() RaiseEvent Went(False)
        ' Both direction buttons raise Went, and the flag tells them apart: False for Previous,
        ' True for Next.
        AddHandler Next_.Click, Sub() RaiseEvent Went(True)
        AddHandler Mix.Click, Sub() RaiseEvent Stirred()
        AddHandler Loop_.Click, Sub() RaiseEvent Looped()
        AddHandler Bin.Click, Sub() RaiseEvent Emptied()
    End Sub

    Dim _Looping As Integer = 0
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Looping As Integer
        Get
            Return _Looping
        End Get
        Set(value As Integer)
            ' Clamping makes out-of-range values safe; for example, 5 stores 2 and -1 stores 0.
            _Looping = Math.Max(0, Math.Min(2, value))
            Select Case _Looping
                Case 1
                    Loop_.Image = My.Resources.button_loop_one
                Case 2
                    Loop_.Image = My.Resources.button_loop
                ' After clamping, only 0 reaches this branch.
                Case Else
                    Loop_.Image = My.Resources.button_loop_off
            End Select
        End Set
    End Property

End Class
