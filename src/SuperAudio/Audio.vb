Imports FenreVel.SuperAudio

Namespace SuperAudio

    Public Class Audio
#Region "Properties"
        Private MyFile As IO.FileInfo
        Private _BitRate As Integer
        Private _Frequency As Integer
        Private _Channels As Short
        Private _Bits As Integer
        Private _Lossless As Boolean

        Public ReadOnly Property IsReadable As Boolean
            Get
                Return _BitRate > 0
            End Get
        End Property
        Public ReadOnly Property Exists As Boolean
            Get
                Return MyFile.Exists
            End Get
        End Property
        Public ReadOnly Property BitRate As Integer
            Get
                Return _BitRate
            End Get
        End Property
        Public ReadOnly Property Frequency As Integer
            Get
                Return _Frequency
            End Get
        End Property
        Public ReadOnly Property Channels As Short
            Get
                Return _Channels
            End Get
        End Property
        Public ReadOnly Property BitsPerSample As Integer
            Get
                Return _Bits
            End Get
        End Property
        Public ReadOnly Property IsLossless As Boolean
            Get
                Return _Lossless
            End Get
        End Property
        Public ReadOnly Property Quality As AudioQuality
            Get
                Return Extensions.QualityOf(_BitRate, _Lossless, _Frequency, _Bits)
            End Get
        End Property

#End Region
#Region "Constructor"

        Public Sub New(aFilename As String)
            Me.New(New IO.FileInfo(aFilename))
        End Sub
        Public Sub New(aFile As IO.FileInfo)
            MyFile = aFile
            ' A missing file skips TagLib and leaves every field at zero.
            If Not MyFile.Exists Then Return

            ' Any failure from TagLib or the bit rate probe resets only _BitRate. Fields assigned
            ' before the failure keep their values, and IsReadable becomes False.
            Try
                Using tlFile As TagLib.File = TagLib.File.Create(aFile.FullName)
                    Dim Prop As TagLib.Properties = tlFile.Properties
                    _BitRate = BitrateOf(aFile, Prop)
                    _Frequency = Prop.AudioSampleRate
                    _Channels = CType(Prop.AudioChannels, Short)
                    _Bits = Prop.BitsPerSample
                    _Lossless = Extensions.LosslessKind(aFile, Prop)
                End Using

            Catch ex As Exception
                ' Não é áudio ou não cai nas hipóteses acima
                ' Alguns destes formatos são decodíficáveis; vamos ignorá-los
                _BitRate = 0
            End Try
        End Sub

#End Region
    End Class ' end of class "Audio"

    Public Module Extensions

#Region "AudioQuality"
        Private Const MaxSyncScan As Integer = 65536
        Private ReadOnly LosslessKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ".flac", ".wav", ".wave", ".aiff", ".aif", ".aifc",
            ".wv", ".ape", ".tak", ".alac", ".dsf", ".dff", ".tta", ".shn"
        }

        ''' <summary> per bit rate </summary>
        ''' <param name="BitRate"> em Kbits/s </param>
        <Runtime.CompilerServices.Extension>
        Public Function QualityOf(BitRate As Integer) As AudioQuality
            Select Case BitRate
                ' Boundaries are 127 for LQ, 128 to 360 for SQ, 361 to 999 for HQ, and 1000 and up
                ' for XQ.
                Case < 128
                    Return AudioQuality.LQ
                Case <= 360
                    Return AudioQuality.SQ
                Case < 1000
                    Return AudioQuality.HQ
                Case Else
                    Return AudioQuality.XQ
            End Select
        End Function
        ''' <summary> 
        ''' Qualidade de áudio
        ''' <para>Lossless ≤ 48 kHz / ≤ 16 bit = HQ</para>
        ''' <para>Lossless > 48kHz / > 16 bit = XQ</para>
        ''' <para>&lt; 128 kbit/s = LQ</para>
        ''' <para>128 - 360 kbit/s = SQ</para>
        ''' <para>’ 360 kbit/s = HQ</para></summary>
        ''' <param name="BitRate">   em Kbits/s </param>
        ''' <param name="lossless"> Lossless?</param>
        ''' <param name="SampleRate"> sample rate (Hertz) </param>
        ''' <param name="BitsPerSample"></param>
        <Runtime.CompilerServices.Extension>
        Public Function QualityOf(BitRate As Integer, Lossless As Boolean, SampleRate As Integer, BitsPerSample As Integer) As AudioQuality

            ' For lossless audio the bit rate is ignored. More than 48 kHz or more than 16 bits
            ' alone is enough for XQ, e.g. 44,100 Hz at 24 bit.
            If Lossless Then
                If SampleRate > 48000 OrElse BitsPerSample > 16 Then Return AudioQuality.XQ
                Return AudioQuality.HQ
            End If
            ' Lossy — classificação clássica  
            Select Case BitRate
                ' Lossy audio tops out at HQ here, while the single-argument overload gives XQ
                ' from 1000 kbit/s.
                Case < 128
                    Return AudioQuality.LQ
                Case <= 360
                    Return AudioQuality.SQ
                Case Else
                    Return AudioQuality.HQ
            End Select

        End Function
        <Runtime.CompilerServices.Extension>
        Public Function LosslessKind(aFile As IO.FileInfo, Properties As TagLib.Properties) As Boolean
            If aFile Is Nothing Then Return False
            ' Extension includes the leading dot and matching ignores case. A listed extension
            ' decides before the codec description is consulted.
            If LosslessKinds.Contains(aFile.Extension) Then Return True
            Try
                If Properties Is Nothing Then Return False
                Dim s As String = If(Properties.Description, "")
                If s.IndexOf("alac", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                If s.IndexOf("lossless", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                If s.IndexOf("pcm", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Qualidade de áudio
        ''' <para>Lossless ≤ 48 kHz / ≤ 16 bit = HQ</para>
        ''' <para>Lossless > 48kHz / > 16 bit = XQ</para>
        ''' <para>&lt; 128 kbit/s = LQ</para>
        ''' <para>128 - 360 kbit/s = SQ</para>
        ''' <para>’ 360 kbit/s = HQ</para>
        ''' </summary>
        ''' <param name="anAudioFile"></param>
        ''' <returns></returns>
        <Runtime.CompilerServices.Extension>
        Public Function Quality(anAudioFile As IO.FileInfo) As AudioQuality
            ' Opens and parses the file with TagLib on every call.
            Return New Audio(anAudioFile).Quality
        End Function
#End Region

#Region "Bit rates"

        ''' <summary>
        ''' Taxa de bits efetiva em kbit/s (sempre &gt; 0)
        ''' </summary>
        ''' <param name="aFile">Áudio.</param>
        ''' <param name="Properties"><c>.Properties</c> de um arquivo aberto com o <c>TagLib</c>.</param> 
        ''' <returns>Bitrate</returns>
        ''' <remarks> </remarks>
        <Runtime.CompilerServices.Extension>
        Public Function BitrateOf(aFile As IO.FileInfo, Properties As TagLib.Properties) As Integer
            ' 1. ADTS / FAC não declara bitrate no contêiner.
            If IsRawAac(aFile) Then
                ' Raw .aac gets the ADTS frame walk first. When it yields 0, the code falls
                ' through to TagLib's figure and then to the size/duration estimate.
                Dim rate As Integer = AdtsBitrate(aFile)
                If rate > 0 Then Return rate
            End If

            ' 2. MPEG frame-sniffing do TagLib (MP3, M4A/AAC, Opus, AC-3/E-AC-3 curados), para os demais, cabeçalho
            If Properties Is Nothing Then Return 0
            ' TagLib's value is used only when positive. Null Properties returns 0, which Audio
            ' reports as not readable.
            If Properties.AudioBitrate > 0 Then Return Properties.AudioBitrate

            ' 3. Medição direta 
            '    (extensão ou contêiner em que o TagLib reporta 0 de propósito)
            Return MeasuredBitrate(aFile, Properties.Duration)

        End Function


        ''' <summary>Fallback com base no tempo total de duração do áudio</summary>
        ''' <param name="aFile"></param>
        ''' <param name="Playing">       return of TagLib.Properties.Duration </param>
        ''' <returns>kbits/s</returns>
        ''' <remarks></remarks>
        Private Function MeasuredBitrate(aFile As IO.FileInfo, Playing As TimeSpan) As Integer
            ' A zero or negative duration returns 0 instead of dividing by zero.
            If Playing.TotalSeconds <= 0 Then Return 0
            ' Example: 4,000,000 bytes over 200 s gives 32,000,000 / 200 / 1000 = 160 kbit/s. Tag
            ' bytes are included, so this is a whole-file average.
            Return CInt(aFile.Length * 8 / Playing.TotalSeconds / 1000)
        End Function


        ''' <summary>
        ''' Detecta o contêiner "bruto" AAC (.AAC), que é uma série linear de quadros AAC e não declara bit-rate.
        ''' </summary>
        ''' <param name="aFile">Áudio.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsRawAac(aFile As IO.FileInfo) As Boolean
            Return String.Equals(aFile.Extension, ".aac", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary> médida por tamanhos e niveis de qualidade do cabeçalho ADTS </summary>
        ''' <param name="aFile">Áudio.</param>
        ''' <returns>kbit/s</returns>
        ''' <remarks></remarks>
        Private Function AdtsBitrate(aFile As IO.FileInfo) As Integer
            Try
                Using fs As New IO.FileStream(aFile.FullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, MaxSyncScan)
                    ' The search starts after any ID3v2 tag. A result of -1 means no sync word
                    ' within MaxSyncScan bytes of that point.
                    Dim pos As Long = FindSync(fs, SkipId3(fs))
                    If pos < 0 Then Return 0

                    Dim h As Byte() = New Byte(6) {}
                    Dim sampleRate As Integer = 0, frames As Long = 0, bytes As Long = 0
                    Do While pos < fs.Length
                        fs.Position = pos
                        If fs.Read(h, 0, h.Length) < h.Length Then Exit Do
                        ' The walk stops at the first position lacking the 12-bit sync, so
                        ' trailing tags end the count rather than failing it.
                        If h(0) <> &HFF OrElse (h(1) And &HF0) <> &HF0 Then Exit Do
                        If sampleRate = 0 Then
                            ' The sample-rate index is bits 2 to 5 of the third byte, read from
                            ' the first frame only. Indexes 13 to 15 have no entry in AdtsRates
                            ' and give 0.
                            Dim idx As Integer = ((h(2) >> 2) And &HF)
                            If idx >= AdtsRates.Length Then Return 0
                            sampleRate = AdtsRates(idx)
                        End If
                        ' The 13-bit frame length is spread over bytes 3 to 5 and counts the
                        ' header itself, so adding it to pos lands on the next header.
                        Dim length As Integer = ((h(3) And &H3) << 11) Or (CInt(h(4)) << 3) Or ((CInt(h(5)) >> 5) And &H7)
                        ' A length below 7 could not hold its own header, and a length of 0 would
                        ' leave pos unchanged and loop forever.
                        If length < h.Length Then Exit Do                    ' header truncado
                        ' Each raw data block carries 1024 samples. The low two bits of byte 6
                        ' store the block count minus one, so this sums samples, not frames.
                        frames += 1024L * ((h(6) And &H3) + 1)
                        bytes += length
                        pos += length
                    Loop
                    If sampleRate = 0 OrElse frames = 0 Then Return 0
                    ' Example: 400,000 bytes over 1,024,000 samples at 44,100 Hz gives 3,200,000 ×
                    ' 44,100 \ 1,024,000 = 137,812 bit/s, reported as 137 kbit/s. The multiply
                    ' runs in Long, so large files do not overflow Integer.
                    Return CInt(bytes * 8 * sampleRate \ frames \ 1000)
                End Using
            Catch ex As Exception
                Return 0
            End Try
        End Function
        Private Function SkipId3(Stream As IO.FileStream) As Long
            Dim H As Byte() = New Byte(9) {}   ' read one ID3.
            Stream.Position = 0
            If Stream.Read(H, 0, H.Length) < H.Length Then Return 0
            ' Without the "ID3" marker there is no tag, and scanning starts at 0.
            If H(0) <> AscW("I"c) OrElse H(1) <> AscW("D"c) OrElse H(2) <> AscW("3"c) Then Return 0
            ' The size is four syncsafe bytes of 7 bits each, plus the 10-byte header. For
            ' example, 00 00 02 01 gives 257 + 10 = 267.
            Return 10 + ((CInt(H(6)) << 21) Or (CInt(H(7)) << 14) Or (CInt(H(8)) << 7) Or CInt(H(9)))
        End Function
        Private Function FindSync(Stream As IO.FileStream, Start As Long) As Long
            ' A tag size at or past the end of the file also yields -1.
            If Start < 0 OrElse Start >= Stream.Length Then Return -1
            Dim Buffer As Byte() = New Byte(MaxSyncScan - 1) {}   ' to find.
            Stream.Position = Start
            Dim read As Integer = Stream.Read(Buffer, 0, Buffer.Length)
            ' Stopping at read - 2 keeps Buffer(i + 1) inside the bytes actually read.
            For i As Integer = 0 To read - 2
                If Buffer(i) = &HFF AndAlso (Buffer(i + 1) And &HF0) = &HF0 Then Return Start + i
            Next
            Return -1
        End Function
        Private ReadOnly AdtsRates As Integer() = {96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350}

#End Region

    End Module

End Namespace
