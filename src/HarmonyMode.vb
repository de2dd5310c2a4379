''' <summary>
''' Seven harmony choices from None to FreeStyle, with default values 0 to 6.
''' </summary>
Public Enum HarmonyMode
    None
    Complementary
    Triadic
    Tetradic
    Monochromatic
    Adjacent
    FreeStyle
End Enum
