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
        End Using
    End Sub

End Class
