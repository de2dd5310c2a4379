''' <summary>A custom vCard X-* extension property or any other field that
''' we carry through but don't model explicitly.</summary>
Public Class ContactExtra
    Public Property Name As String = ""  ' e.g. "X-ANNIVERSARY", "X-SKYPE"
    Public Property Parameters As String = ""
    Public Property Value As String = ""

    Public ReadOnly Property Line As String
        Get
            ' The ";" appears only with parameters: "X-SKYPE", "TYPE=work", "abc" gives
            ' "X-SKYPE;TYPE=work:abc", otherwise "X-SKYPE:abc".
            Return Name &
                   If(Parameters = "", "", ";" & Parameters) &
                   ":" & Value
        End Get
    End Property
End Class
