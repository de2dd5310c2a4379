''' <summary>
''' An ordered set of speaker places — the layout of a multichannel stream.
''' </summary>
Public NotInheritable Class Layout

    ''' <summary>
    ''' Maps audio channel indices to speaker places and derives that mapping from a channel count,
    ''' an explicit channel mask or a wave format. All instances come from the private constructor,
    ''' either as shared predefined layouts or as arrays built by the derivation functions. Other
    ''' members only read the array. Of_ reads the mask through MaskOf and passes it to Windows.
    ''' Windows uses the mask only when its bit count matches the channel count, and otherwise falls
    ''' back to a fixed table. Counts beyond eight use an alternating left/right pattern.
    ''' </summary>
    Private ReadOnly Places() As Speaker

    ''' <summary>Speaker placed at a channel index.</summary>
    Default Public ReadOnly Property Item(ByVal Channel As Integer) As Speaker
        Get
            ' An index outside 0 to Count - 1 raises the array's index exception; it is not turned
            ' into a null or default place.
            Return Places(Channel)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Places.Length
        End Get
    End Property

    ''' <summary>The layout as a WAVEFORMATEXTENSIBLE dwChannelMask.</summary>
    Public ReadOnly Property Mask As Integer
        Get
            Dim M As Integer = 0
            ' Each place sets the bit at its enum value, so duplicates collapse and order is lost.
            ' Alternating(4) therefore yields the same mask as Stereo, and Vorbis(3) the same mask
            ' as Windows(3).
            For Each S As Speaker In Places : M = M Or (1 << S) : Next
            Return M
        End Get
    End Property

    ''' <summary>The channel carrying a place or -1 when absent.</summary>
    Public Function ChannelOf(ByVal Place As Speaker) As Integer
        ' Array.IndexOf returns the first match, so in an alternating layout FrontLeft reports
        ' channel 0 even though channels 2, 4 and so on also carry it.
        Return Array.IndexOf(Places, Place)
    End Function

    Public Function Has(ByVal Place As Speaker) As Boolean
        Return ChannelOf(Place) >= 0
    End Function

    ''' <summary>True when both layouts hold the same places in the same order.</summary>
    Public Function SameAs(ByVal Other As Layout) As Boolean
        ' Several derivations return a new instance on each call, so layouts must be compared by
        ' content here rather than by reference.
        If Other Is Nothing OrElse Other.Count <> Count Then Return False
        For I As Integer = 0 To Count - 1
            If Places(I) <> Other.Places(I) Then Return False
        Next
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return String.Join(" ", Places.Select(Function(P) P.ToString()))
    End Function

    Private Sub New(ByVal NewPlaces() As Speaker)
        ' The array is stored as given; since it is never exposed, the layout cannot change after
        ' construction.
        Places = NewPlaces
    End Sub

#Region "Predefined layouts"

    Public Shared ReadOnly Mono As New Layout(New Speaker() {Speaker.FrontCenter})
    Public Shared ReadOnly Stereo As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight})
    Public Shared ReadOnly Quad As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight,
                                                             Speaker.BackLeft, Speaker.BackRight})
    Public Shared ReadOnly Surround51 As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight,
                                                                   Speaker.FrontCenter, Speaker.LowFrequency,
                                                                   Speaker.BackLeft, Speaker.BackRight})
    Public Shared ReadOnly Surround71 As New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight,
                                                                   Speaker.FrontCenter, Speaker.LowFrequency,
                                                                   Speaker.BackLeft, Speaker.BackRight,
                                                                   Speaker.SideLeft, Speaker.SideRight})

#End Region

#Region "Derivation"

    ''' <summary>The Vorbis mapping for a count of channels.</summary>
    Public Shared Function Vorbis(ByVal Channels As Integer) As Layout
        Select Case Channels
            Case 1 : Return Mono
            Case 2 : Return Stereo
            ' Vorbis order puts the centre between the fronts and moves the low-frequency channel
            ' last, unlike the Windows table below for the same counts.
            Case 3 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight})
            Case 4 : Return Quad
            Case 5 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight,
                                                      Speaker.BackLeft, Speaker.BackRight})
            Case 6 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight,
                                                      Speaker.BackLeft, Speaker.BackRight, Speaker.LowFrequency})
            Case 7 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight,
                                                      Speaker.SideLeft, Speaker.SideRight, Speaker.BackCenter, Speaker.LowFrequency})
            Case 8 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontCenter, Speaker.FrontRight,
                                                      Speaker.SideLeft, Speaker.SideRight, Speaker.BackLeft,
                                                      Speaker.BackRight, Speaker.LowFrequency})
            Case Else : Return Alternating(Channels)
        End Select
    End Function

    ''' <summary>The WAVEFORMATEXTENSIBLE mapping for a count of channels.</summary>
    Public Shared Function Windows(ByVal Channels As Integer, Optional ByVal MaskBits As Integer = 0) As Layout
        ' A mask of 0 means none was declared, so the count-based table decides.
        If MaskBits <> 0 Then
            Dim Places As New List(Of Speaker)
            For I As Integer = 0 To 17
                ' Places are added in ascending bit order. For example, a mask with bits 0 and 1
                ' set and Channels = 2 gives Speaker values 0 then 1. Bits above 17 are ignored.
                If (MaskBits And (1 << I)) <> 0 Then Places.Add(CType(I, Speaker))
            Next
            ' A mask whose set-bit count disagrees with Channels is discarded. A three-bit mask
            ' with two channels returns Stereo.
            If Places.Count = Channels Then Return New Layout(Places.ToArray())
        End If
        Select Case Channels
            Case 1 : Return Mono
            Case 2 : Return Stereo
            Case 3 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter})
            Case 4 : Return Quad
            Case 5 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter,
                                                      Speaker.BackLeft, Speaker.BackRight})
            Case 6 : Return Surround51
            Case 7 : Return New Layout(New Speaker() {Speaker.FrontLeft, Speaker.FrontRight, Speaker.FrontCenter,
                                                      Speaker.LowFrequency, Speaker.BackCenter,
                                                      Speaker.SideLeft, Speaker.SideRight})
            Case 8 : Return Surround71
            Case Else : Return Alternating(Channels)
        End Select
    End Function

    ''' <summary>The layout a wave format declares.</summary>
    Public Shared Function Of_(ByVal Format As NAudio.Wave.WaveFormat) As Layout
        Return Windows(Format.Channels, MaskOf(Format))
    End Function

    ''' <summary>The channel mask a wave format declares or 0 when it declares none.</summary>
    Public Shared Function MaskOf(ByVal Format As NAudio.Wave.WaveFormat) As Integer
        Dim Extended As NAudio.Wave.WaveFormatExtensible = TryCast(Format, NAudio.Wave.WaveFormatExtensible)
        ' Plain formats carry no mask.
        If Extended Is Nothing Then Return 0
        Try
            Dim Field As Reflection.FieldInfo =
                GetType(NAudio.Wave.WaveFormatExtensible).GetField("dwChannelMask",
                    Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If Field Is Nothing Then Return 0
            ' The private field is read by reflection. If it is absent or cannot be read, the
            ' result is 0, so Of_ falls back to the channel-count table.
            Return CInt(Field.GetValue(Extended))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Function Alternating(ByVal Channels As Integer) As Layout
        ' With Channels = 0 this builds an empty array, giving a layout with Count 0 and Mask 0.
        Dim Places(Channels - 1) As Speaker
        For I As Integer = 0 To Channels - 1
            ' Even channels take FrontLeft and odd ones FrontRight. Five channels give FrontLeft
            ' FrontRight FrontLeft FrontRight FrontLeft.
            Places(I) = If(I Mod 2 = 0, Speaker.FrontLeft, Speaker.FrontRight)
        Next
        Return New Layout(Places)
    End Function

#End Region

End Class
