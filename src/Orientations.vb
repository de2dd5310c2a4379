''' <summary>
''' Value is row times three plus column: MiddleRight is 1*3+2 = 5.
''' </summary>
Public Enum Orientations
    ' Row 1
    TopLeft = 0
    TopCenter = 1
    TopRight = 2

    ' Row 2
    MiddleLeft = 3
    Center = 4      ' Use this if you prefer "Center" for the middle cell
    MiddleRight = 5

    ' Row 3
    BottomLeft = 6
    BottomCenter = 7
    BottomRight = 8
End Enum
