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

    ''' <summary>Pumps the form's events until the test holds or Ms pass.</summary>
    Function Until(ByVal Test As Func(Of Boolean), Optional ByVal Ms As Integer = 8000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Test() Then Return True
            Threading.Thread.Sleep(20)
        Loop While Watch.ElapsedMilliseconds < Ms
        Return Test()
    End Function

    ''' <summary>The control and all its children, depth first.</summary>
    Function Every(ByVal Root As Control) As List(Of Control)
        Dim Found As New List(Of Control)
        For Each C As Control In Root.Controls
            Found.Add(C) : Found.AddRange(Every(C))
        Next
        Return Found
    End Function

    ''' <summary>Posts to the thread that made it, as a program's one UI thread does: Mono's
    ''' WindowsFormsSynchronizationContext posts to the first thread that made a control.</summary>
    Class OnThisThread : Inherits Threading.SynchronizationContext
        Private ReadOnly Pump As New Control()
        Sub New()
            Pump.CreateControl()
        End Sub
        Public Overrides Sub Post(ByVal Work As Threading.SendOrPostCallback, ByVal State As Object)
            Pump.BeginInvoke(Work, State)
        End Sub
    End Class

End Module
