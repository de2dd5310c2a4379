Public Class ColorMarker
    ' Represents one draggable color point on the wheel.
    ' IsPrimary indicates the user-controlled core color from which harmony derives.

    Public Property Hue As Double
    Public Property Saturation As Double
    Public Property IsPrimary As Boolean

    ''' <summary>
    ''' Stores the values as given. The wheel normalizes the hue and clamps the saturation.
    ''' </summary>
    Public Sub New(ByVal h As Double, ByVal s As Double, ByVal primary As Boolean)
        Hue = h
        Saturation = s
        IsPrimary = primary
    End Sub
End Class
