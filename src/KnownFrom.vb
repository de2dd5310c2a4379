' Five kinds of known sender, from Yours (0) through Brand (4).
Imports System.Text.Json

Public Enum KnownFrom
    Yours
    Book
    Allowed
    Written
    Brand
End Enum
