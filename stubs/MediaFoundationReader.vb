' Stand-in for NAudio's MediaFoundationReader and StreamMediaFoundationReader (Windows Media
' Foundation, not on this machine). Like them it gives plain PCM or float samples: a WAV is
' read by NAudio's own WaveFileReader; anything else is decoded by ffmpeg (Debian's) into a
' temporary 32-bit float WAV, read the same way and deleted on Dispose.
Imports System.IO
Imports System.Threading.Tasks

Namespace Global.NAudio.Wave

    Public Class MediaFoundationReader
        Inherits WaveStream

        Private Inner As WaveFileReader
        Private Shape As WaveFormat
        Private Made As String = ""

        Public Sub New(File As String)
            Using Probe As New FileStream(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                If Not IsWave(Probe) Then Decode(File, Nothing) : Return
            End Using
            Take(New WaveFileReader(File), File, Nothing)
        End Sub

        Protected Sub New()
        End Sub

        ''' <summary>Opens a stream (left open on Dispose); a named file stream is decoded by name.</summary>
        Protected Sub Open(Source As Stream)
            Dim Named = If(TryCast(Source, FileStream)?.Name, "")
            If IsWave(Source) Then
                Take(New WaveFileReader(Source), Named, Source)
            Else
                Decode(Named, If(Named = "", Source, Nothing))
            End If
        End Sub

        Private Shared Function IsWave(Source As Stream) As Boolean
            Dim Start = Source.Position
            Dim Head(11) As Byte
            Dim Got = Source.Read(Head, 0, 12)
            Source.Position = Start
            Return Got = 12 AndAlso Text.Encoding.ASCII.GetString(Head, 0, 4) = "RIFF" AndAlso
                   Text.Encoding.ASCII.GetString(Head, 8, 4) = "WAVE"
        End Function

        ''' <summary>Keeps a WAV reader whose samples are PCM or float; any other coding goes to ffmpeg.</summary>
        Private Sub Take(Reader As WaveFileReader, File As String, Source As Stream)
            Dim Format = Plain(Reader.WaveFormat)
            If Format.Encoding = WaveFormatEncoding.Pcm OrElse Format.Encoding = WaveFormatEncoding.IeeeFloat Then
                Inner = Reader
                Shape = Format
                Return
            End If
            Reader.Dispose()
            If Source IsNot Nothing Then Source.Position = 0
            Decode(File, If(File = "", Source, Nothing))
        End Sub

        ''' <summary>A WAVE_FORMAT_EXTENSIBLE format as the plain PCM or float one its sub-format names.</summary>
        Private Shared Function Plain(Format As WaveFormat) As WaveFormat
            If Format.Encoding <> WaveFormatEncoding.Extensible Then Return Format
            ' The sub-format GUID begins, at byte 6 of the extra data, with the plain format tag.
            Dim Extra = TryCast(Format, WaveFormatExtraData)?.ExtraData
            If Extra Is Nothing OrElse Extra.Length < 8 Then Return Format
            Select Case BitConverter.ToUInt16(Extra, 6)
                Case 1 : Return New WaveFormat(Format.SampleRate, Format.BitsPerSample, Format.Channels)
                Case 3 : Return WaveFormat.CreateIeeeFloatWaveFormat(Format.SampleRate, Format.Channels)
            End Select
            Return Format
        End Function

        ''' <summary>ffmpeg decodes the file, or the stream fed to its standard input, to a float WAV.</summary>
        Private Sub Decode(File As String, Source As Stream)
            Made = Path.Combine(Path.GetTempPath(), "decoded-" & Guid.NewGuid().ToString("N") & ".wav")
            Dim Input = If(Source Is Nothing, """" & File.Replace("""", "\""") & """", "pipe:0")
            Dim Info As New ProcessStartInfo("ffmpeg", $"-hide_banner -loglevel error -i {Input} -vn -c:a pcm_f32le -f wav -y ""{Made}""") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True,
                .RedirectStandardInput = Source IsNot Nothing}
            Using Run = Process.Start(Info)
                Dim Said = Run.StandardError.ReadToEndAsync()
                If Source IsNot Nothing Then
                    Try
                        Source.CopyTo(Run.StandardInput.BaseStream)
                        Run.StandardInput.Close()
                    Catch Ex As IOException
                    End Try
                End If
                Run.WaitForExit()
                If Run.ExitCode <> 0 OrElse Not IO.File.Exists(Made) Then
                    Try : IO.File.Delete(Made) : Catch Ex As Exception : End Try
                    Throw New InvalidDataException("ffmpeg could not decode the audio: " & Said.Result.Trim())
                End If
            End Using
            Inner = New WaveFileReader(Made)
            Shape = Plain(Inner.WaveFormat)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return Shape
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Inner.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Inner.Position
            End Get
            Set(Value As Long)
                Inner.Position = Value
            End Set
        End Property

        Public Overrides Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer
            Return Inner.Read(Buffer, Offset, Count)
        End Function

        Protected Overrides Sub Dispose(Disposing As Boolean)
            If Disposing AndAlso Inner IsNot Nothing Then
                Inner.Dispose()
                Inner = Nothing
                If Made <> "" Then
                    Try : IO.File.Delete(Made) : Catch Ex As Exception : End Try
                End If
            End If
            MyBase.Dispose(Disposing)
        End Sub
    End Class

    Public Class StreamMediaFoundationReader
        Inherits MediaFoundationReader

        ''' <summary>Settings are taken for the call's shape; the stand-in has none to set.</summary>
        Public Sub New(Stream As Stream, Optional Settings As Object = Nothing)
            MyBase.New()
            Open(Stream)
        End Sub
    End Class

End Namespace
