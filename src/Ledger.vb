' Keeps per-label tallies, shared across the whole process, of how many times something was noted
' and the total milliseconds it took. Note adds to both tallies under one lock. Timing returns a
' disposable that starts a Stopwatch and calls Note with the elapsed time when disposed. Since
' reports everything noted and then empties both tallies, so each report covers only the period
' since the previous call.
Option Strict On
Option Explicit On
Option Infer On

Public NotInheritable Class Ledger
    Private Shared ReadOnly Counts As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private Shared ReadOnly Millis As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private Shared ReadOnly Gate As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null or empty labels are dropped; a negative duration counts as zero but still adds one to
    ''' the count.
    ''' </summary>
    Public Shared Sub Note(ByVal What As String, ByVal Took As Long)
        If String.IsNullOrEmpty(What) Then Exit Sub

        SyncLock Gate
            Dim Count As Long = 0
            Counts.TryGetValue(What, Count)
            Counts(What) = Count + 1

            Dim Ms As Long = 0
            Millis.TryGetValue(What, Ms)
            Millis(What) = Ms + Math.Max(0L, Took)
        End SyncLock
    End Sub

    Public Shared Function Timing(ByVal What As String) As IDisposable
        Return New Stretch(What)
    End Function

    Public Shared Function Since() As String
        SyncLock Gate
            Dim Lines As New List(Of String)

            ' Sorted by total time, largest first, and joined with "; "; a label noted three times
            ' for 120 ms in all reads "Load x3 (120 ms)".
            For Each Entry In Millis.OrderByDescending(Function(P) P.Value)
                Dim Count As Long = 0
                Counts.TryGetValue(Entry.Key, Count)
                Lines.Add(Entry.Key & " x" & Count & " (" & Entry.Value & " ms)")
            Next

            Counts.Clear()
            Millis.Clear()

            Return If(Lines.Count = 0, "(nothing noted)", String.Join("; ", Lines))
        End SyncLock
    End Function

    Private NotInheritable Class Stretch
        Implements IDisposable

        Private ReadOnly What As String
        Private ReadOnly Began As Stopwatch = Stopwatch.StartNew()

        Public Sub New(ByVal NewWhat As String)
            What = NewWhat
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Note(What, Began.ElapsedMilliseconds)
        End Sub
    End Class
End Class
