''' <summary>
''' The counts from a sweep of the mailbox.
''' </summary>
Public Class SweepReport

    ''' <summary>How many messages the sweep was asked about.</summary>
    Public Property Asked As Integer = 0

    ''' <summary>How many messages the sweep would file.</summary>
    Public Property Would As Integer = 0

    ''' <summary>How many messages were filed.</summary>
    Public Property Confirmed As Integer = 0

    ''' <summary>Where a short note was given, this is it.</summary>
    Public Property Note As String = ""

    ''' <summary>How many messages were kept from the sweep, by reason.</summary>
    Public ReadOnly Property Kept As Generic.Dictionary(Of String, Integer) = New Generic.Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>How many messages were kept for a reason.</summary>
    Public Function KeptFor(Reason As String) As Integer
        Dim Count As Integer = 0
        ' An unknown reason gives 0. Reasons match without regard to case.
        Return If(Me.Kept.TryGetValue(Reason, Count), Count, 0)
    End Function

    ''' <summary>
    ''' The first call for a reason adds it with a count of 1. A Nothing reason makes the dictionary
    ''' throw.
    ''' </summary>
    Friend Sub Keep(Reason As String)
        ' Calling Keep("Old") then Keep("old") leaves one entry, so KeptFor("OLD") returns 2.
        Me.Kept(Reason) = Me.KeptFor(Reason) + 1
    End Sub

End Class
