Public Class ControlTests

    <Fact>
    Sub SliderMovesAndClampsItsValue()
        Dim S As New Slider With {.Minimum = 0, .Maximum = 10, .Dock = DockStyle.Fill}
        Dim Raised As Integer = 0
        AddHandler S.ValueChanged, Sub() Raised += 1
        Using F As Form = Shown(S)
            S.Value = 4
            S.Value = 99
            Assert.Equal(10, S.Value)
            Assert.Equal(2, Raised)
            ' A range moved past the value carries the value, its display and the event.
            S.Maximum = 6
            Assert.Equal("6", S.ValueDisplay)
            S.Maximum = 10
            S.Minimum = 8
            Assert.Equal(8, S.Value)
            Assert.Equal(4, Raised)
        End Using
    End Sub

End Class
