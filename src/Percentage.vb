''' <summary>
''' Percentage keeps a Value clamped to the range 0 to MaxValue and exposes it as a percentage of
''' MaxValue. Every setter re-clamps, so lowering MaxValue also pulls Value down. The shared helpers
''' do the same arithmetic without an instance.
''' </summary>
Public Class Percentage
	Private MyValue As Single
	Private MyMaxValue As Single

	Public Sub New(ByVal aValue As Single, ByVal aMaxValue As Single)
		MyMaxValue = Math.Max(0, aMaxValue)
		MyValue = Math.Min(Math.Max(0, aValue), MyMaxValue)
	End Sub

	Public Property Value() As Single
		Get
			Return MyValue
		End Get
		Set(ByVal aValue As Single)
			MyValue = Math.Min(Math.Max(0, aValue), MaxValue)
		End Set
	End Property

	Public Property MaxValue() As Single
		Get
			Return MyMaxValue
		End Get
		Set(ByVal aMaxValue As Single)
			MyMaxValue = Math.Max(0, aMaxValue)
			If MyMaxValue < MyValue Then MyValue = MyMaxValue
		End Set
	End Property

	Public Property Percent() As Single
		Get
			' When MaxValue is 0, Value is also 0, so this Single division returns NaN.
			Return Value / MaxValue * 100
		End Get
		Set(ByVal aPercentage As Single)
			aPercentage = Math.Min(Math.Max(0, aPercentage), 100)
			' Example: with MaxValue 50, setting 150 clamps to 100 and stores 50; setting 40
			' stores 20.
			Value = MaxValue * aPercentage / 100
		End Set
	End Property

	Public Shared Function CalcPercentage(ByVal aValue As Single, ByVal aMaxValue As Single) As Single
		Return aValue / aMaxValue * 100.0
	End Function

	Public Shared Function CalcValue(ByVal aPercentage As Single, ByVal aMaxValue As Single) As Single
		aPercentage = Math.Min(Math.Max(0, aPercentage), 100)
		Return aMaxValue * aPercentage / 100.0
	End Function
End Class
