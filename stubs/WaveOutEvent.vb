' Stand-in for NAudio's WaveOutEvent (winmm.dll, not on this machine): a plain output device
' that pulls the provider at real-time pace on its own thread, a latency's worth ahead, and
' lets the sound go nowhere. Only the members Decks calls.
Imports System.Threading

Namespace Global.NAudio.Wave

    Public Class WaveOutEvent
        Implements IDisposable

        Public Property DesiredLatency As Integer = 300
        Public Property NumberOfBuffers As Integer = 2

        ''' <summary>Raised on the output thread when playback ends, with the error if any.</summary>
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        Private Source As IWaveProvider
        Private Runner As Thread
        Private Running As Boolean

        Public Sub Init(Provider As IWaveProvider)
            Source = Provider
        End Sub

        Public Sub Play()
            If Source Is Nothing Then Throw New InvalidOperationException("Init must be called before Play")
            If Runner IsNot Nothing Then Return
            Running = True
            Runner = New Thread(AddressOf Pump) With {.IsBackground = True, .Name = "WaveOutEvent"}
            Runner.Start()
        End Sub

        Private Sub Pump()
            Dim Format = Source.WaveFormat
            Dim Bytes As Long = Format.AverageBytesPerSecond
            ' One buffer holds a share of the latency, whole frames only.
            Dim Size = CInt(Math.Max(1L, Bytes * DesiredLatency \ Math.Max(1, NumberOfBuffers) \ 1000 \ Format.BlockAlign)) * Format.BlockAlign
            Dim Buffer(Size - 1) As Byte
            Dim Clock = Stopwatch.StartNew()
            Dim Taken As Long = 0
            Dim Failure As Exception = Nothing
            Try
                Do While Volatile.Read(Running)
                    ' What the device has played by now, plus the latency queued ahead of it.
                    If Taken >= (Clock.ElapsedMilliseconds + DesiredLatency) * Bytes \ 1000 Then
                        Thread.Sleep(5)
                        Continue Do
                    End If
                    Dim Got = Source.Read(Buffer, 0, Size)
                    If Got <= 0 Then Exit Do
                    Taken += Got
                Loop
            Catch Ex As Exception
                Failure = Ex
            End Try
            Volatile.Write(Running, False)
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Failure))
        End Sub

        ''' <summary>Stops pulling; returns once the output thread has ended.</summary>
        Public Sub [Stop]()
            Volatile.Write(Running, False)
            Dim Was = Runner
            Runner = Nothing
            If Was IsNot Nothing AndAlso Was IsNot Thread.CurrentThread Then Was.Join(2000)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace
