' Stand-in for NAudio.Vorbis's VorbisWaveReader (the NAudio.Vorbis package is not served): a
' WaveStream of 32-bit float samples that hands the decoding on to NVorbis, with the members
' Decks calls.
Imports System.IO
Imports NAudio.Wave

Namespace Global.NAudio.Vorbis

    Public Class VorbisWaveReader
        Inherits WaveStream
        Implements ISampleProvider

        Private ReadOnly Decoder As NVorbis.VorbisReader
        Private ReadOnly Shape As WaveFormat
        Private Floats() As Single = Array.Empty(Of Single)()

        ''' <summary>Reads the Vorbis headers; CloseOnDispose hands the stream over.</summary>
        Public Sub New(Source As Stream, CloseOnDispose As Boolean)
            Decoder = New NVorbis.VorbisReader(Source, CloseOnDispose)
            Shape = WaveFormat.CreateIeeeFloatWaveFormat(Decoder.SampleRate, Decoder.Channels)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Shape
            End Get
        End Property

        ' Lengths and positions are in bytes of the float output: frames times BlockAlign.
        Public Overrides ReadOnly Property Length As Long
            Get
                Return Decoder.TotalSamples * Shape.BlockAlign
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Decoder.SamplePosition * Shape.BlockAlign
            End Get
            Set(Value As Long)
                Decoder.SamplePosition = Math.Max(0L, Value) \ Shape.BlockAlign
            End Set
        End Property

        Public Overloads Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            Return Decoder.ReadSamples(Buffer, Offset, Count)
        End Function

        Public Overrides Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer
            Dim Wanted = Count \ 4
            If Floats.Length < Wanted Then ReDim Floats(Wanted - 1)
            Dim Got = Read(Floats, 0, Wanted)
            System.Buffer.BlockCopy(Floats, 0, Buffer, Offset, Got * 4)
            Return Got * 4
        End Function

        Protected Overrides Sub Dispose(Disposing As Boolean)
            If Disposing Then Decoder.Dispose()
            MyBase.Dispose(Disposing)
        End Sub
    End Class

End Namespace
