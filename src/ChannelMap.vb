Imports NAudio.Wave

''' <summary>
''' Maps a sample provider's channels from one speaker layout to another, speaker by speaker.
''' A place the target lacks is folded into the nearest places it has, at -3 dB when it is split
''' over a pair or moved to the front (5.1 to stereo: L = FL + 0.71 C + 0.71 BL); the
''' low-frequency channel is dropped when the target has none.
''' </summary>
Public Class ChannelMap
    Implements ISampleProvider

    Private ReadOnly Source As ISampleProvider
    Private ReadOnly Ins As Integer, Outs As Integer
    Private ReadOnly Gains(,) As Single                 ' (input channel, output channel)
    Private ReadOnly Shape As WaveFormat
    Private Taken() As Single = Array.Empty(Of Single)()

    Public Sub New(NewSource As ISampleProvider, From As Layout, Target As Layout)
        Source = NewSource
        Ins = From.Count
        Outs = Target.Count
        Shape = WaveFormat.CreateIeeeFloatWaveFormat(NewSource.WaveFormat.SampleRate, Outs)
        ReDim Gains(Ins - 1, Outs - 1)
        For I As Integer = 0 To Ins - 1
            ' The first group that the target holds whole takes the place: the first group is the
            ' place itself or its equal, later ones are a fold towards the front.
            Dim Groups = Nearest(From(I))
            For G As Integer = 0 To Groups.Length - 1
                If Not Groups(G).All(AddressOf Target.Has) Then Continue For
                ' A place split over a pair, or moved to the front, goes at -3 dB.
                Dim Front = G > 0 AndAlso {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter}.Contains(Groups(G)(0))
                Dim Gain = CSng(If(Groups(G).Length > 1 OrElse Front, Math.Sqrt(0.5), 1.0))
                For Each Place In Groups(G)
                    Gains(I, Target.ChannelOf(Place)) += Gain
                Next
                Exit For
            Next
        Next
    End Sub

    ''' <summary>Where a place goes, nearest first.</summary>
    Private Shared Function Nearest(Place As Speaker) As Speaker()()
        Const FL = Speaker.FrontLeft, FR = Speaker.FrontRight, FC = Speaker.FrontCenter
        Const BL = Speaker.BackLeft, BR = Speaker.BackRight, SL = Speaker.SideLeft, SR = Speaker.SideRight
        Select Case Place
            Case FL, Speaker.FrontLeftOfCenter, Speaker.TopFrontLeft : Return {({FL}), ({FC})}
            Case FR, Speaker.FrontRightOfCenter, Speaker.TopFrontRight : Return {({FR}), ({FC})}
            Case FC, Speaker.TopCenter, Speaker.TopFrontCenter : Return {({FC}), ({FL, FR})}
            Case BL, Speaker.TopBackLeft : Return {({BL}), ({SL}), ({FL}), ({FC})}
            Case BR, Speaker.TopBackRight : Return {({BR}), ({SR}), ({FR}), ({FC})}
            Case SL : Return {({SL}), ({BL}), ({FL}), ({FC})}
            Case SR : Return {({SR}), ({BR}), ({FR}), ({FC})}
            Case Speaker.BackCenter, Speaker.TopBackCenter
                Return {({Speaker.BackCenter}), ({BL, BR}), ({SL, SR}), ({FL, FR}), ({FC})}
            Case Else : Return {({Place})}
        End Select
    End Function

    ''' <summary>The output format a device is asked for in a layout: float, with its speaker mask.</summary>
    Public Shared Function Format(Rate As Integer, Places As Layout) As WaveFormat
        If Places.Count <= 2 Then Return WaveFormat.CreateIeeeFloatWaveFormat(Rate, Places.Count)
        Dim Wide As New WaveFormatExtensible(Rate, 32, Places.Count)
        GetType(WaveFormatExtensible).GetField("dwChannelMask", Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.NonPublic).SetValue(Wide, Places.Mask)
        Return Wide
    End Function

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return Shape
        End Get
    End Property

    Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
        Dim Wanted = (Count \ Outs) * Ins
        If Taken.Length < Wanted Then ReDim Taken(Wanted - 1)
        Dim Frames = Source.Read(Taken, 0, Wanted) \ Ins
        Array.Clear(Buffer, Offset, Frames * Outs)
        For F As Integer = 0 To Frames - 1
            For I As Integer = 0 To Ins - 1
                Dim Value = Taken(F * Ins + I)
                For O As Integer = 0 To Outs - 1
                    Buffer(Offset + F * Outs + O) += Value * Gains(I, O)
                Next
            Next
        Next
        Return Frames * Outs
    End Function
End Class
