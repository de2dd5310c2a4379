''' <summary>
''' Checks MeaningMapStore's save, load and nearest search with a 26-dimension model of letter
''' counts, and CommandLineArgs's parsing of flags, values and file names. The store test writes to
''' a fixed folder in the user's documents. It first keeps the bytes of any files already there, and
''' in its Finally it puts them back, or deletes the files it made.
''' </summary>
Public Class StoreArgsTests

    ''' <summary>A caller's model: letter counts a to z.</summary>
    Private Class LetterModel
        Inherits MeaningMapModel
        Public Overrides ReadOnly Property Dimension As Integer
            Get
                Return 26
            End Get
        End Property
        Public Overrides Function CreateMeaningMap(text As String, sourceId As String) As MeaningMap
            Dim V(25) As Single
            ' Only the letters a to z count, after lowering the text. For "zoo", z gets 1 and o
            ' gets 2.
            For Each Ch In text.ToLowerInvariant().Where(Function(C) C >= "a"c AndAlso C <= "z"c)
                V(AscW(Ch) - AscW("a"c)) += 1
            Next
            Return New MeaningMap(V, sourceId)
        End Function
    End Class

    <Fact>
    Sub MeaningMapStoreSavesLoadsAndFindsNearest()
        Dim Dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "NamtiraAI")
        Dim Files = {"vectors.bin", "metadata.xml"}.Select(Function(N) Path.Combine(Dir, N)).ToArray()
        Dim Kept = Files.Select(Function(P) If(File.Exists(P), File.ReadAllBytes(P), Nothing)).ToArray()
        Try
            Dim Model As New LetterModel
            MeaningMapStore.AllMaps.Clear()
            ' With 2 as the last argument the text becomes two maps, doc#chunk0 and doc#chunk1;
            ' the second holds "zebra zoo".
            MeaningMapStore.AddRange(Model.CreateMeaningMaps("apple pie zebra zoo", "doc", 2))
            ' Upsert adds the cherry map after the chunks.
            MeaningMapStore.Upsert(Model.CreateMeaningMap("cherry tart", "cherry"))
            MeaningMapStore.SaveAll()
            MeaningMapStore.AllMaps.Clear()

            MeaningMapStore.LoadAll()
            Assert.Equal({"doc#chunk0", "doc#chunk1", "cherry"}, MeaningMapStore.AllMaps.Select(Function(M) M.SourceId).ToArray())
            Assert.Equal("zebra zoo", MeaningMapStore.AllMaps(1).Metadata("text"))
            ' For "zoo" the zebra zoo chunk is nearest, then the apple pie chunk.
            Dim Near = MeaningMapStore.FindNearest(Model.CreateMeaningMap("zoo", "q"), 2)
            Assert.Equal({"doc#chunk1", "doc#chunk0"}, Near.Select(Function(M) M.SourceId).ToArray())
            ' The loaded values have to equal a freshly made map's values.
            Assert.Equal(Model.CreateMeaningMap("cherry tart", "").Values, MeaningMapStore.AllMaps(2).Values)
        Finally
            MeaningMapStore.AllMaps.Clear()
            For I = 0 To Files.Length - 1
                If Kept(I) Is Nothing Then File.Delete(Files(I)) Else File.WriteAllBytes(Files(I), Kept(I))
            Next
        End Try
    End Sub

    <Fact>
    Sub CommandLineArgsReadsFlagsValuesAndFiles()
        ' The arguments mix -, -- and / prefixes, a quoted value, an empty value, a help flag, two
        ' bare file names and an unclosed quote.
        Dim Args As New CommandLineArgs({"-Alpha", "/Seed=""hello world""", "--count=5", "-Empty=", "-?", """my file.txt""", "b.txt", "-Name=""a"})
        Assert.True(Args.BoolValue("alpha"))
        ' Names match regardless of case, and the quotes around the value are removed.
        Assert.Equal("hello world", Args("SEED"))
        Assert.Equal(5, Args.IntValue("Count"))
        Assert.Equal("", Args("Empty"))
        ' An unclosed quote is kept as part of the value.
        Assert.Equal("""a", Args("Name"))
        Assert.True(Args.HelpRequested)
        Assert.Equal({"my file.txt", "b.txt"}, Args.InputFiles.ToArray())
        ' The first bare file name is also given under the name InputFile.
        Assert.Equal("my file.txt", Args("InputFile"))
        ' A flag with no value falls back to the default given to IntValue.
        Assert.Equal(7, Args.IntValue("Alpha", 7))
        Assert.Equal("(no arguments)", New CommandLineArgs(New String() {}).ToString())
    End Sub

End Class
