''' <summary>
''' Three sweep states: Off (0, the default), Preview (1) and Live (2).
''' </summary>
Public Enum SweepMode
    Off
    Preview
    Live
End Enum
