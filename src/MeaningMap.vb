Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' A general, source-agnostic vector container. A MeaningMap holds a numeric vector
''' ("meaning") derived from ANY element—a chunk of text, an image, a piece of audio,
''' a computational step, or anything else—plus the source of that element and
''' optional metadata describing it.
'''
''' MeaningMap is NOT limited to text. Text similarity search is one use case and is
''' layered on top by <see cref="MeaningMapModel"/> implementations, which turn text
''' into a vector.
'''
''' This class is a pure data/vector type: it knows nothing about text, and its
''' similarity function works on plain numeric vectors regardless of origin.
''' </summary>
Public Class MeaningMap

    ''' <summary>The numeric vector representing the element's meaning. Produced for
    ''' text by a MeaningMapModel, but set directly for any other vector source.</summary>
    Public Property Values As Single()

    ''' <summary>Identifier of the source of the element this vector represents
    ''' (for text this is typically the chunk source id).</summary>
    Public Property SourceId As String

    ''' <summary>Optional metadata describing the element (for text this typically
    ''' holds the original text under the key "text").</summary>
    Public Property Metadata As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub

    Public Sub New(values As Single(), sourceId As String)
        Me.New()
        Me.Values = values
        Me.SourceId = sourceId
    End Sub

    ''' <summary>Computes the cosine similarity between this vector and another.
    ''' If either vector is null or zero-length, returns 0.</summary>
    Public Function CosineSimilarity(other As MeaningMap) As Single
        ' A zero-length vector also returns 0, through the zero-norm check below.
        If other Is Nothing OrElse other.Values Is Nothing OrElse Values Is Nothing Then
            Return 0.0F
        End If

        Dim dot As Double = 0.0
        Dim na As Double = 0.0
        Dim nb As Double = 0.0
        ' With unequal lengths only the shared prefix counts, in the dot product and in both
        ' norms; extra elements are ignored.
        For i As Integer = 0 To Math.Min(Values.Length, other.Values.Length) - 1
            dot += CDbl(Values(i) * other.Values(i))
            na += CDbl(Values(i) * Values(i))
            nb += CDbl(other.Values(i) * other.Values(i))
        Next

        ' A zero vector returns 0 instead of NaN. For example, (1,0) against (1,1) gives 1 / √2 ≈
        ' 0.707; results lie between -1 and 1.
        If na = 0 OrElse nb = 0 Then Return 0.0F

        Return CSng(dot / (Math.Sqrt(na) * Math.Sqrt(nb)))
    End Function

    ''' <summary>Serializes this MeaningMap to a compact binary form using
    ''' BinaryWriter: an Integer length followed by that many Singles, then the
    ''' SourceId string. Metadata is not included—use XML (ToXml/FromXml) when
    ''' metadata must be preserved.</summary>
    Public Function ToBinary() As Byte()
        Using ms As New MemoryStream()
            Using bw As New BinaryWriter(ms)
                ' A Nothing vector is written as length 0 and reads back as an empty array, not
                ' Nothing.
                Dim vals As Single() = If(Values, Array.Empty(Of Single)())
                ' Layout: Int32 count, 4 bytes per Single, then a length-prefixed UTF-8 string.
                ' Three values with SourceId "ab" take 4 + 12 + 1 + 2 = 19 bytes.
                bw.Write(vals.Length)
                For Each v As Single In vals
                    bw.Write(v)
                Next
                bw.Write(If(SourceId, String.Empty))
            End Using

            ' MemoryStream.ToArray still works after the writer has flushed and closed the stream.
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Deserializes a MeaningMap from bytes produced by ToBinary.</summary>
    Public Shared Function FromBinary(bytes As Byte()) As MeaningMap
        ' Metadata is not in the binary form, so it loads back empty.
        Dim mm As New MeaningMap()

        Using ms As New MemoryStream(bytes)
            Using br As New BinaryReader(ms)
                Dim len As Integer = br.ReadInt32()
                ' A negative count gives an empty array and the loop does not run; bytes cut short
                ' make the reads throw EndOfStreamException.
                Dim vals As Single() = New Single(Math.Max(0, len) - 1) {}
                For i As Integer = 0 To len - 1
                    vals(i) = br.ReadSingle()
                Next
                mm.Values = vals
                mm.SourceId = br.ReadString()
            End Using
        End Using

        Return mm
    End Function

    ' XML 1.0 forbids most C0 control characters; the only ones allowed are
    ' tab (#x9), LF (#xA), and CR (#xD). A metadata value holding anything else
    ' must not abort a save or throw on load.
    Private Shared Function SanitizeForXml(text As String) As String
        If String.IsNullOrEmpty(text) Then Return If(text, String.Empty)
        Dim sb As New StringBuilder(text.Length)
        For Each ch As Char In text
            Select Case AscW(ch)
                Case &H9, &HA, &HD
                    sb.Append(ch)
                ' Everything from space upward passes unchanged.
                Case Is >= &H20
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Serializes to an XElement for inclusion in a larger XML document.</summary>
    Public Function ToXml() As XElement
        ' Keys that become equal after stripping collide on load, where the last one wins.
        Return New XElement("MeaningMap", _
            New XAttribute("SourceId", SanitizeForXml(If(SourceId, String.Empty))),
            New XElement("Values", String.Join(",", If(Values, Array.Empty(Of Single)()).Select(Function(f) f.ToString(CultureInfo.InvariantCulture)))),
            New XElement("Metadata", From kvp In If(Metadata, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)) Select New XElement("Item", New XAttribute("Key", SanitizeForXml(kvp.Key)), New XAttribute("Value", SanitizeForXml(If(kvp.Value, String.Empty)))))
        )
    End Function

    ''' <summary>Creates a MeaningMap from an XElement previously produced by ToXml.</summary>
    Public Shared Function FromXml(x As XElement) As MeaningMap
        Dim mm As New MeaningMap()
        Dim sid = x.Attribute("SourceId")
        ' A missing attribute, or a Nothing SourceId saved earlier, loads back as an empty string.
        mm.SourceId = If(sid IsNot Nothing, sid.Value, String.Empty)
        Dim v = x.Element("Values")
        Dim vstr As String = If(v IsNot Nothing, v.Value, String.Empty)
        If String.IsNullOrWhiteSpace(vstr) Then
            mm.Values = Array.Empty(Of Single)()
        Else
            ' An empty entry such as "1,,2" makes Single.Parse throw FormatException.
            mm.Values = vstr.Split(","c).Select(Function(s) Single.Parse(s, CultureInfo.InvariantCulture)).ToArray()
        End If

        Dim mdx = x.Element("Metadata")
        If mdx IsNot Nothing Then
            For Each it In mdx.Elements("Item")
                Dim k = it.Attribute("Key")
                If k Is Nothing Then Continue For   ' a keyless item has nothing to load
                Dim vv = it.Attribute("Value")
                ' Keys compare case-insensitively, so repeated keys keep the last value.
                mm.Metadata(k.Value) = If(vv IsNot Nothing, vv.Value, String.Empty)
            Next
        End If
        Return mm
    End Function
End Class

''' <summary>
''' The general-purpose MeaningMap model base class. It is source-agnostic: concrete
''' models define HOW a MeaningMap is created from an element's content. The abstract
''' <see cref="CreateMeaningMap"/> is the core API.
'''
''' Text-specific behaviour (splitting a long text into word chunks) is provided on top
''' by <see cref="CreateMeaningMaps"/>.
''' </summary>
Public MustInherit Class MeaningMapModel

    ''' <summary>Returns the dimensionality of the produced MeaningMaps.</summary>
    Public MustOverride ReadOnly Property Dimension As Integer

    ''' <summary>
    ''' Creates a MeaningMap for a single element's content. This is the source-agnostic
    ''' core API: concrete models define how the content is turned into a vector.
    ''' </summary>
    ''' <param name="text">The element content (text here; but the concept is general).</param>
    ''' <param name="sourceId">Identifier of the element's source (e.g. chunk source id).</param>
    ''' <returns>A populated MeaningMap.</returns>
    Public MustOverride Function CreateMeaningMap(text As String, sourceId As String) As MeaningMap

    ''' <summary>
    ''' Text-specific convenience: splits <paramref name="text"/> into word chunks of at
    ''' most <paramref name="chunkSize"/> words and creates one MeaningMap per chunk by
    ''' calling <see cref="CreateMeaningMap"/>. The chunk text is also stashed in each
    ''' map's Metadata("text") for XML persistence.
    ''' </summary>
    ''' <param name="text">The text to split and convert.</param>
    ''' <param name="sourceId">Base sourceId; each chunk appends "#chunk{i}".</param>
    ''' <param name="chunkSize">Maximum words per chunk.</param>
    ''' <returns>A list of MeaningMaps, one per chunk (appended in order).</returns>
    Public Overridable Function CreateMeaningMaps(text As String, sourceId As String, chunkSize As Integer) As List(Of MeaningMap)
        Dim list As New List(Of MeaningMap)
        If String.IsNullOrEmpty(text) Then Return list

        ' Splits only on spaces and CR LF pairs; tabs, a lone LF or a lone CR stay inside words.
        Dim tokens = text.Split(New String() {" ", vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim chunk As New List(Of String)
        Dim idx As Integer = 0
        For Each t In tokens
            chunk.Add(t)
            ' With chunkSize 0 or less, each word becomes its own chunk. For example, 5 words with
            ' size 2 give #chunk0 to #chunk2 holding 2, 2 and 1 words.
            If chunk.Count >= chunkSize Then
                Dim chunkText = String.Join(" ", chunk)
                Dim chunkSource = sourceId & "#chunk" & idx.ToString()
                Dim mm = CreateMeaningMap(chunkText, chunkSource)
                ' Persist the chunk's original text so it survives save/load in XML.
                If mm IsNot Nothing Then
                    If mm.Metadata Is Nothing Then mm.Metadata = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' Overwrites any "text", "chunkIndex" or "sourceId" entries the model set
                    ' itself.
                    mm.Metadata("text") = chunkText
                    mm.Metadata("chunkIndex") = idx.ToString()
                    mm.Metadata("sourceId") = sourceId
                End If
                ' A Nothing result is still added, so list positions keep matching chunk indexes.
                list.Add(mm)
                chunk.Clear()
                idx += 1
            End If
        Next
        ' The last, shorter chunk; without this, words after the final full chunk would be lost.
        If chunk.Count > 0 Then
            Dim chunkText = String.Join(" ", chunk)
            Dim chunkSource = sourceId & "#chunk" & idx.ToString()
            Dim mm = CreateMeaningMap(chunkText, chunkSource)
            If mm IsNot Nothing Then
                If mm.Metadata Is Nothing Then mm.Metadata = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                mm.Metadata("text") = chunkText
                mm.Metadata("chunkIndex") = idx.ToString()
                mm.Metadata("sourceId") = sourceId
            End If
            list.Add(mm)
        End If

        Return list
    End Function

End Class
