Imports NAudio.Wave

''' <summary>Short tones made by sox and ffmpeg.</summary>
Friend Module Sounds

    Private Made As String = Nothing

    ''' <summary>A tone of the given length, made once: kind is wav, ogg or mp3.</summary>
    Function Sounded(Name As String, Seconds As Double, Optional Channels As Integer = 2) As String
        If Made Is Nothing Then Made = Scratch()
        Dim Target = Path.Combine(Made, Name)
        If File.Exists(Target) Then Return Target
        Dim Length = Seconds.ToString(Globalization.CultureInfo.InvariantCulture)
        If Target.EndsWith(".mp3") Then
            Run("ffmpeg", $"-v error -f lavfi -i sine=f=660:d={Length} -ac {Channels} -y ""{Target}""")
        Else
            Run("sox", $"-n -r 44100 -c {Channels} ""{Target}"" synth {Length} sine 440 vol 0.5")
        End If
        Return Target
    End Function

    Private Sub Run(Tool As String, Arguments As String)
        Using P = Process.Start(New ProcessStartInfo(Tool, Arguments) With {.UseShellExecute = False})
            P.WaitForExit()
            If P.ExitCode <> 0 Then Throw New InvalidOperationException(Tool & " failed: " & Arguments)
        End Using
    End Sub


End Module

Public Class DecksTests

    <Fact>
    Public Sub LoadsPlaysAndEndsEachKind()
        For Each Name In {"deck.wav", "deck.ogg", "deck.mp3"}
            Using Player As New Decks()
                Dim Ends As Integer = -1
                AddHandler Player.Ended, Sub(Deck) Ends = Deck
                Assert.True(Player.Load(1, Sounded(Name, 1.0)), Name)
                Assert.InRange(Player.Length(1), 950L, 1150L)
                ' Loading primes the deck twice, and still it stands at the file's start.
                Assert.Equal(0L, Player.Position(1))
                Assert.True(Player.Play(1), Name)
                Assert.True(Player.IsPlaying(1))
                Assert.True(Until(Function() Player.Position(1) > 200, 3000), Name & " does not advance")
                Assert.True(Until(Function() Ends = 1, 4000), Name & " never ends")
                Assert.False(Player.IsPlaying(1))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SeeksWhileOffAndOnTheTable()
        Using Player As New Decks()
            Dim Ended As Boolean = False
            AddHandler Player.Ended, Sub(Deck) Ended = True
            Assert.True(Player.Load(0, Sounded("seek.wav", 3.0)))
            Player.Seek(0, 0.5F)
            Assert.InRange(Player.Position(0), 1400L, 1600L)
            Assert.True(Player.Play(0))
            Player.Seek(0, 0.9F)
            ' The seek on the table runs on the next read: from 2.7 s only 0.3 s is left.
            Assert.True(Until(Function() Ended, 1500))
        End Using
    End Sub

    <Fact>
    Public Sub ATableRebuiltByPlayKeepsTheOtherDecksStart()
        Using Player As New Decks()
            Assert.True(Player.Load(1, Sounded("whole.wav", 1.0)))
            ' A 48 kHz deck played rebuilds the table at its rate, and deck 1 is reshaped to it.
            Assert.True(Player.Load(0, Tone(Path.Combine(Scratch(), "wide.wav"), "-r 48000 -b 16 -c 2")))
            Assert.True(Player.Play(0))
            ' Deck 1, read off the table, still gives all its second: 48000 stereo frames.
            Dim Arm = CType(CType(GetType(Decks).GetField("Arms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Player), Array).GetValue(1), ISampleProvider)
            Dim Chunk(4095) As Single, Got As Integer, Samples As Integer = 0
            Do
                Got = Arm.Read(Chunk, 0, Chunk.Length)
                Samples += Got
            Loop While Got > 0
            Assert.InRange(Samples, 95900, 96100)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAFileItCannotDecode()
        Dim Bad = Path.Combine(Scratch(), "bad.mp3")
        File.WriteAllText(Bad, "not audio at all")
        Using Player As New Decks()
            Assert.False(Player.Load(0, Bad))
            Assert.False(Player.HasFile(0))
            Dim Good = Sounded("keep.wav", 1.0)
            Assert.True(Player.Load(0, Good))
            Assert.False(Player.Load(0, Bad))
            Assert.Equal(Good, Player.FileOn(0))
            Assert.False(Player.Load(2, Good))
        End Using
    End Sub

    <Fact>
    Public Sub FoldsSurroundToStereo()
        ' One frame of 5.1 (FL FR FC LFE BL BR) with a level of its own in each channel.
        Dim Frame As Single() = {0.1F, 0.2F, 0.3F, 0.4F, 0.5F, 0.6F}
        Dim Bytes(Frame.Length * 4 - 1) As Byte
        Buffer.BlockCopy(Frame, 0, Bytes, 0, Bytes.Length)
        Dim Source = New RawSourceWaveStream(New MemoryStream(Bytes), WaveFormat.CreateIeeeFloatWaveFormat(48000, 6)).ToSampleProvider()
        Dim Map As New ChannelMap(Source, Layout.Surround51, Layout.Stereo)
        Assert.Equal(2, Map.WaveFormat.Channels)
        Dim Out(3) As Single
        Assert.Equal(2, Map.Read(Out, 0, 4))
        ' Centre and back at -3 dB into their side, the low-frequency channel left out.
        Dim Half = Math.Sqrt(0.5)
        Assert.Equal(0.1 + 0.3 * Half + 0.5 * Half, Out(0), 4)
        Assert.Equal(0.2 + 0.3 * Half + 0.6 * Half, Out(1), 4)
        ' Stereo into 5.1 goes to the front pair alone; the device asks for the 5.1 mask.
        Dim Back As New ChannelMap(New RawSourceWaveStream(New MemoryStream(Bytes, 0, 8),
                                   WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)).ToSampleProvider(), Layout.Stereo, Layout.Surround51)
        Dim Wide(5) As Single
        Assert.Equal(6, Back.Read(Wide, 0, 6))
        Assert.Equal({0.1F, 0.2F, 0F, 0F, 0F, 0F}, Wide)
        Assert.Equal(&H3F, Layout.MaskOf(ChannelMap.Format(48000, Layout.Surround51)))
    End Sub

End Class
