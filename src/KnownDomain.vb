''' <summary>A domain that stands for somebody, and why it does.</summary>
Public Class KnownDomain
    Public Property Domain As String = ""
    ''' <summary>
    ''' An unset source defaults to Brand, which reads as the known-brands clause and is not
    ''' firsthand.
    ''' </summary>
    Public Property Source As KnownFrom = KnownFrom.Brand
    Public Property Accented As Boolean = False

    ''' <summary>How the domain came to be known, worded as a clause for a reason.</summary>
    Public ReadOnly Property Clause As String
        Get
            ' Case Else covers Brand and any value added to KnownFrom later, so a new source will
            ' read as a brand until it gets its own case.
            Select Case Source
                Case KnownFrom.Yours : Return "is your own domain"
                Case KnownFrom.Book : Return "is in your address book"
                Case KnownFrom.Allowed : Return "is on your allowed list"
                Case KnownFrom.Written : Return "is a domain you have written to"
                Case Else : Return "is on the known-brands list"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Yours, book and allowed are firsthand; a domain written to or a brand
    ''' is not.
    ''' </summary>
    Public ReadOnly Property Firsthand As Boolean
        Get
            ' Written and Brand are the sources left out here, so they are the only ones that are
            ' not firsthand.
            Return Source = KnownFrom.Yours OrElse Source = KnownFrom.Book _
                OrElse Source = KnownFrom.Allowed
        End Get
    End Property
End Class
