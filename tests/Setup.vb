<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shared helpers for the tests: a scratch folder and a shown form.</summary>
Module Setup

    Function Scratch() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "fenrevel-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    ''' <summary>A form holding the control, shown, with its events pumped.</summary>
    Function Shown(ByVal What As Control, Optional ByVal Width As Integer = 400, Optional ByVal Height As Integer = 300) As Form
        Dim F As New Form With {.Width = Width, .Height = Height, .StartPosition = FormStartPosition.Manual}
        F.Controls.Add(What)
        F.Show()
        Application.DoEvents()
        Return F
    End Function

End Module
