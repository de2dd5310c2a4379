' Represents normalization results
Public Class FoldFlags
    Public Property Puny As Boolean = False
    Public Property Invisible As Boolean = False
    Public Property Compatible As Boolean = False
    Public Property Accent As Boolean = False
    Public Property NonLatin As Boolean = False
    ''' <summary>
    ''' ReadOnly fixes only the list reference, so callers can still add entries here and to Swaps.
    ''' </summary>
    Public ReadOnly Property Hidden As New List(Of String)
    Public ReadOnly Property Swaps As New List(Of String)

    ''' <summary>
    ''' True when any of Puny, Invisible, Compatible or NonLatin is set; Accent alone leaves it
    ''' False.
    ''' </summary>
    Public ReadOnly Property Disguised As Boolean
        Get
            Return Puny OrElse Invisible OrElse Compatible OrElse NonLatin
        End Get
    End Property
End Class

' Intermediate class for stowing each variant
Public Class FoldVariant
    Public Property Text As String = ""
    Public ReadOnly Property Swaps As New List(Of String)

    Public Sub New(NewText As String)
        Text = NewText
    End Sub

    ''' <summary>
    ''' Returns the variant's text so it prints or joins as its plain string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
