''' <summary>
''' The plain-English result of bringing one library into another. Every imported
''' row is counted as exactly one of four outcomes: <c>Added + Updated + Unchanged +
''' Skipped</c> is <see cref="Total"/>.
''' </summary>
Public Class MergeReport
    ''' <summary><b>New</b> rows that joined the library.</summary>
    Public Property Added As Integer
    ''' <summary><b>Updated</b> rows the library already had.</summary>
    Public Property Updated As Integer
    ''' <summary><b>Already here:</b> rows with nothing changed.</summary>
    Public Property Unchanged As Integer
    ''' <summary><b>Unreadable:</b> rows that could not be brought in.</summary>
    Public Property Skipped As Integer
    ''' <summary>The number of rows that were read, whatever became of each one.</summary>
    Public ReadOnly Property Total As Integer
        Get
            Return Added + Updated + Unchanged + Skipped
        End Get
    End Property
    ''' <summary>The result, written in the words to put in front of a person.</summary>
    Public ReadOnly Property Summary As String
        Get
            Dim parts As New List(Of String)
            If Added > 0 Then parts.Add(CStr(Added) & " added")
            If Updated > 0 Then parts.Add(CStr(Updated) & " updated")
            If Unchanged > 0 Then parts.Add(CStr(Unchanged) & " already here")
            If Skipped > 0 Then parts.Add(CStr(Skipped) & " unreadable")
            If parts.Count = 0 Then Return "nothing to bring in"
            Return String.Join(", ", parts)
        End Get
    End Property
End Class
