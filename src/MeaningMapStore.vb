' Keeps one shared in-memory list of meaning maps and persists it as two files in the personal
' "NamtiraAI" folder: a binary file of vectors and an XML file of metadata. LoadAll rebuilds the
' list by reading each binary map and pairing it with the XML element that has the same SourceId.
' SaveAll writes the whole list back in list order. The other methods add, replace, remove and
' rank maps in the same list, so changes last only until the next SaveAll.
Imports System.IO
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Public Class MeaningMapStore

    ''' <summary>
    ''' Every member reads or changes this one list, and AllMaps returns this same instance, so a
    ''' caller's edits to it change the store.
    ''' </summary>
    Private Shared _maps As New List(Of MeaningMap)

    Private Const VectorFileName As String = "vectors.bin"
    Private Const MetadataFileName As String = "metadata.xml"

    Public Shared ReadOnly Property AllMaps() As List(Of MeaningMap)
        Get
            Return _maps
        End Get
    End Property

    Public Shared Sub LoadAll(Optional MyForm As System.Windows.Forms.Form = Nothing)

        Dim dir As DirectoryInfo = EnsurePersonalFolder("NamtiraAI", MyForm, Nothing)
        Dim vectorPath = System.IO.Path.Combine(dir.FullName, VectorFileName)
        Dim metadataPath = System.IO.Path.Combine(dir.FullName, MetadataFileName)

        _maps.Clear()
        ' The list was cleared just above, so if either file is missing the store stays empty.
        If Not File.Exists(vectorPath) OrElse Not File.Exists(metadataPath) Then Return

        Dim XMappings As List(Of XElement)
        Dim VectorsContent As Byte()

        Try
            Dim text = File.ReadAllText(metadataPath)
            ' Removes control characters that XML 1.0 rejects, while keeping tab, line feed and
            ' carriage return, so XDocument.Parse does not fail on them.
            text = Regex.Replace(text, "[\x00-\x08\x0B\x0C\x0E-\x1F]", String.Empty)
            Dim XmlDocument = XDocument.Parse(text)
            XMappings = XmlDocument.Root.Elements("MeaningMap").ToList()
        Catch
            ' corrupt metadata: quarantine and continue
            Dim bad = metadataPath & ".bad"
            ' File.Move throws if the target exists, so an older .bad copy is deleted first.
            ' Loading then goes on, and every vector is kept without metadata.
            If System.IO.File.Exists(bad) Then System.IO.File.Delete(bad)
            File.Move(metadataPath, bad)
            XMappings = New List(Of XElement)()
        End Try

        VectorsContent = File.ReadAllBytes(vectorPath)
        Using VectorMs As New MemoryStream(VectorsContent)
            Using VectorReader As New BinaryReader(VectorMs)
                ' Layout written by SaveAll: an Int32 map count, then for each map an Int32 byte
                ' length followed by that many bytes.
                Dim total = VectorReader.ReadInt32()
                For vIndex = 0 To total - 1

                    Dim Length As Integer = VectorReader.ReadInt32()
                    Dim MapContent(Length - 1) As Byte
                    VectorReader.Read(MapContent, 0, Length)

                    Dim BinaryMap = MeaningMap.FromBinary(MapContent)
                    ' Pairs maps by exact ordinal SourceId, so "Mail:1" does not match "mail:1".
                    ' If several elements share an id, the first one wins.
                    Dim Metamap = XMappings.FirstOrDefault(
                        Function(x)
                            Dim a = x.Attribute("SourceId")
                            Return a IsNot Nothing AndAlso String.Equals(a.Value, BinaryMap.SourceId, StringComparison.Ordinal)
                        End Function)

                    If Metamap IsNot Nothing Then
                        Dim map = MeaningMap.FromXml(Metamap)
                        ' Fields come from the XML and the vector values from the binary file.
                        map.Values = BinaryMap.Values
                        _maps.Add(map)
                    Else
                        ' With no matching metadata, the map is kept as decoded from the binary
                        ' file alone.
                        _maps.Add(BinaryMap)
                    End If
                Next
            End Using
        End Using
    End Sub

    ' ----- SAVE
    Public Shared Sub SaveAll(Optional MyForm As System.Windows.Forms.Form = Nothing)
        ' Both files are fully replaced from the current list. The vectors are written first, then
        ' the metadata.
        Dim dir As DirectoryInfo = EnsurePersonalFolder("NamtiraAI", MyForm, Nothing)
        Dim vectorPath = System.IO.Path.Combine(dir.FullName, VectorFileName)
        Dim metadataPath = System.IO.Path.Combine(dir.FullName, MetadataFileName)

        Using MsVectors As New MemoryStream
            Using Binary As New BinaryWriter(MsVectors)
                Binary.Write(_maps.Count)
                For Each Map In _maps
                    Dim MapContent = Map.ToBinary()
                    Binary.Write(MapContent.Length)
                    Binary.Write(MapContent)
                Next
            End Using
            ' MemoryStream.ToArray still works after the writer has closed the stream, so the
            ' bytes are taken here.
            File.WriteAllBytes(vectorPath, MsVectors.ToArray())
        End Using

        ' LoadAll reads only child elements named MeaningMap under this root.
        Dim doc = New XDocument(New XElement("MeaningMaps", _maps.Select(Function(mm) mm.ToXml())))
        doc.Save(metadataPath)
    End Sub


    ''' <summary>
    ''' No duplicate check is made, so repeated SourceIds can pile up here, unlike in Upsert.
    ''' </summary>
    Public Shared Sub Add(mm As MeaningMap)
        If mm IsNot Nothing Then _maps.Add(mm)
    End Sub

    Public Shared Sub AddRange(list As IEnumerable(Of MeaningMap))
        If list IsNot Nothing Then _maps.AddRange(list.Where(Function(mm) mm IsNot Nothing))
    End Sub

    Public Shared Sub Upsert(mm As MeaningMap)
        If mm Is Nothing Then Return
        ' Replaces the first map whose SourceId matches exactly. For example, adding a new "a" to
        ' the list [a, b] gives [newA, b], and adding "c" gives [a, b, c].
        Dim idx = _maps.FindIndex(Function(x) x IsNot Nothing AndAlso String.Equals(x.SourceId, mm.SourceId, StringComparison.Ordinal))
        If idx >= 0 Then _maps(idx) = mm Else _maps.Add(mm)
    End Sub


    Public Shared Sub UpsertRange(list As IEnumerable(Of MeaningMap))
        If list Is Nothing Then Return
        For Each mm In list
            Upsert(mm)
        Next
    End Sub

    Public Shared Sub RemoveByPrefix(sourcePrefix As String)
        ' A blank prefix removes nothing rather than everything. Matching ignores case, so the
        ' prefix "mail:" removes "MAIL:42".
        If String.IsNullOrWhiteSpace(sourcePrefix) Then Return
        _maps.RemoveAll(Function(mm) mm IsNot Nothing AndAlso
                          Not String.IsNullOrWhiteSpace(mm.SourceId) AndAlso
                          mm.SourceId.StartsWith(sourcePrefix, StringComparison.OrdinalIgnoreCase))
    End Sub

    Public Shared Function FindNearest(target As MeaningMap, topN As Integer) As List(Of MeaningMap)
        Dim scores As New List(Of Tuple(Of MeaningMap, Single))
        For Each m In _maps
            Dim sim = target.CosineSimilarity(m)
            scores.Add(Tuple.Create(m, sim))
        Next
        ' Ranks every stored map by cosine similarity to the target. Ties keep list order because
        ' OrderByDescending is stable. A topN of 0 or less returns an empty list, and a topN above
        ' the count returns all maps.
        Return scores.OrderByDescending(Function(t) t.Item2).Take(topN).Select(Function(s) s.Item1).ToList()
    End Function


End Class
