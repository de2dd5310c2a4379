Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Reports long-running work through the system cursor. Nest as blocks; a
''' slow-note is appended when a block that ran past Patience is closed.
''' </summary>
Public NotInheritable Class Busy : Implements IDisposable
    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Open As New List(Of Busy)
    Private ReadOnly Was As Cursor
    Private Done As Boolean = False
    Private ReadOnly Began As Stopwatch
    Private ReadOnly Asker As String

    ' Milliseconds a block may run before it is noted in the log.
    Public Shared Property Patience As Integer = 1000
    Public Shared Property Quiet As Boolean = False
    ' Lives under Local AppData, where the program may write the note.
    Public Shared ReadOnly Property Log As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "Slow.log")
        End Get
    End Property

    Public Sub New()
        Began = Stopwatch.StartNew()
        Try
            Dim Caller = New StackFrame(1, False).GetMethod()
            ' A method with no declaring type gives ".Name", and a frame that cannot be read gives
            ' "?".
            Asker = If(Caller Is Nothing, "?", Caller.DeclaringType?.Name & "." & Caller.Name)
        Catch ex As Exception
            Asker = "?"
        End Try
        Dim Now As Cursor = Nothing
        Try : Now = Cursor.Current : Catch ex As Exception : End Try
        Was = If(Now, Cursors.Default)
        SyncLock Gate
            Open.Add(Me)
        End SyncLock
        ' Quiet only skips the wait cursor at opening; Dispose still sets the pointer.
        If Not Quiet Then Show(True, Cursors.WaitCursor)
    End Sub

    ' Number of blocks still open.
    Public Shared ReadOnly Property Depth As Integer
        Get
            SyncLock Gate
                Return Open.Count
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing, so no block is noted twice.
        If Done Then Return
        Done = True
        Noted()
        Dim Drained As Boolean
        Dim Restore As Cursor = Was
        SyncLock Gate
            Dim Kept As Integer = Open.IndexOf(Me)
            Dim Newest As Boolean = (Kept = Open.Count - 1)
            If Kept >= 0 Then Open.RemoveAt(Kept)
            Drained = (Open.Count = 0)
            ' Closing a block that is not the newest while others stay open leaves the pointer
            ' alone, because a newer block owns it.
            If Not Newest AndAlso Not Drained Then Return
        End SyncLock
        ' The last block closed clears the wait state and shows the default cursor. Otherwise the
        ' newest block restores the cursor seen when it opened.
        Show(Not Drained, If(Drained, Cursors.Default, Restore))
    End Sub

    Private Sub Noted()
        Try
            Dim Elapsed = Began.ElapsedMilliseconds
            ' At 1000, a 999 ms block is not noted and a 1000 ms one is.
            If Elapsed < Patience Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(Log))
            File.AppendAllText(Log, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Elapsed & " ms  " & Asker & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ' UseWaitCursor stops the form that owned the wait from resetting the
    ' pointer while this is still busy.
    Private Shared Sub Show(Waiting As Boolean, Pointer As Cursor)
        Try
            Application.UseWaitCursor = Waiting
            Cursor.Current = If(Pointer, Cursors.Default)
        Catch ex As Exception
        End Try
    End Sub
End Class
