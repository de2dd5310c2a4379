Imports NAudio.Wave

Public Class MidiTests

    ''' <summary>Debian's fluidsynth and GM soundfont unless NAMTIRA_FLUIDSYNTH / NAMTIRA_SOUNDFONT say otherwise.</summary>
    Private Shared Sub UseDebianSynth(Optional ByVal Synth As String = Nothing)
        ' An explicit Synth wins, then a NAMTIRA_FLUIDSYNTH already set, then the Debian path; the
        ' soundfont variable is filled in only when it is unset. Both are process-wide, so a test
        ' that points them elsewhere puts them back afterwards.
        Environment.SetEnvironmentVariable("NAMTIRA_FLUIDSYNTH", If(Synth, If(Environment.GetEnvironmentVariable("NAMTIRA_FLUIDSYNTH"), "/usr/bin/fluidsynth")))
        If Environment.GetEnvironmentVariable("NAMTIRA_SOUNDFONT") Is Nothing Then Environment.SetEnvironmentVariable("NAMTIRA_SOUNDFONT", "/usr/share/sounds/sf2/FluidR3_GM.sf2")
        MidiRender.LookAgain()
    End Sub

    ''' <summary>A one-track MIDI file: piano, middle C for a second.</summary>
    Private Shared Function SmallMidi(ByVal FullPath As String) As String
        Dim Track As Byte() = {0, &HC0, 0, 0, &H90, &H3C, &H64, &H83, &H0, &H80, &H3C, &H40, 0, &HFF, &H2F, 0}
        Dim Bytes As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("MThd"))
        Bytes.AddRange({0, 0, 0, 6, 0, 0, 0, 1, 0, &H60})
        Bytes.AddRange(Text.Encoding.ASCII.GetBytes("MTrk"))
        ' Only the low byte of the four-byte big-endian length is written, so the track must stay
        ' under 256 bytes; CByte throws past 255.
        Bytes.AddRange({0, 0, 0, CByte(Track.Length)})
        Bytes.AddRange(Track)
        File.WriteAllBytes(FullPath, Bytes.ToArray())
        Return FullPath
    End Function

    Private Shared Function Peak(ByVal Wav As String) As Single
        Dim Top As Single = 0
        Using Reader As New WaveFileReader(Wav)
            Dim Samples = Reader.ToSampleProvider()
            Dim Buffer(4095) As Single, Read As Integer
            Do
                ' The last pass may fill Buffer only partly, so only the first Read entries are
                ' scanned; a Read of 0 ends the loop.
                Read = Samples.Read(Buffer, 0, Buffer.Length)
                For I = 0 To Read - 1
                    Top = Math.Max(Top, Math.Abs(Buffer(I)))
                Next
            Loop While Read > 0
        End Using
        Return Top
    End Function

    <Fact>
    Sub MidiRendersToWavNormalizedToTheAskedPeak()
        UseDebianSynth()
        Assert.True(MidiRender.Ready, "missing: " & MidiRender.Missing)
        Dim Dir = Scratch()
        Dim Song = SmallMidi(Path.Combine(Dir, "Tune.mid"))
        Dim Out = Path.Combine(Dir, "tune.wav")
        Assert.True(MidiRender.Convert(Song, Out))
        ' A decibel peak becomes linear as 10^(dB/20), so -6 dB expects about 0.501; the
        ' comparison holds to two decimals.
        Assert.Equal(Math.Pow(10, MidiRender.NormalPeakDb / 20), Peak(Out), 2)
        Assert.Equal({"Tune.mid", "tune.wav"}, Directory.GetFiles(Dir).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N).ToArray())

        Dim Quiet = Path.Combine(Dir, "quiet.wav")
        Assert.True(MidiRender.Normalized(Out, Quiet, -6))
        Assert.Equal(Math.Pow(10, -6 / 20), Peak(Quiet), 2)

        ' Render keeps the leveled WAV on the shelf, where Rendered finds it again.
        Dim Kept = MidiRender.Render(Song)
        Try
            ' Kept must lie under Shelf and end in "n.wav", and Rendered and RenderAsync must hand
            ' back that very path for the same song.
            Assert.StartsWith(MidiRender.Shelf, Kept)
            Assert.EndsWith("n.wav", Kept)
            Assert.Equal(Kept, MidiRender.Rendered(Song))
            Assert.Equal(Kept, MidiRender.RenderAsync(Song).Result)
        Finally
            File.Delete(Kept)
        End Try
        Assert.Equal("", MidiRender.Render(Out))
    End Sub

    <Fact>
    Sub MidiWithNoSynthFoundRendersNothing()
        ' The current value is saved so that Finally can restore it and look again for the tests
        ' that follow.
        Dim Dir = Scratch(), Was = Environment.GetEnvironmentVariable("NAMTIRA_FLUIDSYNTH")
        Try
            UseDebianSynth(Path.Combine(Dir, "no-fluidsynth"))
            Assert.False(MidiRender.Ready)
            Assert.Contains("FluidSynth", MidiRender.Missing)
            Dim Song = SmallMidi(Path.Combine(Dir, "Tune.mid"))
            Assert.False(MidiRender.Convert(Song, Path.Combine(Dir, "tune.wav")))
            Assert.Equal("", MidiRender.RenderAsync(Song).Result)
            ' Only Tune.mid is left: neither a WAV nor any partial output was written.
            Assert.Equal(1, Directory.GetFiles(Dir).Length)
        Finally
            Environment.SetEnvironmentVariable("NAMTIRA_FLUIDSYNTH", Was)
            MidiRender.LookAgain()
        End Try
    End Sub

End Class
