Imports System.Threading

''' <summary>
''' a cross‑process lock around one account's mail store.
''' </summary>
''' <remarks>a named mutex, filed under Local\ (one session).</remarks>
Friend NotInheritable Class MailLock
    Implements IDisposable

    Private ReadOnly Gate As Mutex

    Public ReadOnly Property Granted As Boolean = False

    Public Sub New(ByVal AccountId As String, ByVal Wait As TimeSpan)
        Gate = New Mutex(False, "Local\Zenratro.Mail." & AccountId)
        Try
            _Granted = Gate.WaitOne(Wait)
        Catch ex As AbandonedMutexException
            ' the previous holder ended without releasing, but this thread now owns the mutex, so
            ' it counts as granted.
            _Granted = True
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' ReleaseMutex throws unless this thread owns the mutex.
            If Granted Then Gate.ReleaseMutex()
        Catch ex As Exception
        End Try
        Try
            Gate.Dispose()
        Catch ex As Exception
        End Try
    End Sub

End Class
