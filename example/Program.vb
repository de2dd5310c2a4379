''' <summary>A small window that uses a few of the library's controls and its about box.</summary>
Module Program

    Sub Main()
        Application.EnableVisualStyles()
        Dim Window As New Form With {.Text = "FenreVel example", .Width = 520, .Height = 360}

        Dim Title As New ShadowLabel With {.Text = "FenreVel", .Dock = DockStyle.Top, .Height = 48,
                                           .Font = New Font(FontFamily.GenericSansSerif, 20)}
        Dim Gauge As New RingGauge With {.Dock = DockStyle.Left, .Width = 200}
        Gauge.SetRange(0, 100, 40)
        Dim Level As New Slider With {.Minimum = 0, .Maximum = 100, .Value = 40, .TickFrequency = 10, .Dock = DockStyle.Bottom, .Height = 60}
        AddHandler Level.ValueChanged, Sub() Gauge.SetRange(0, 100, Level.Value)
        Dim About As New Button With {.Text = "About", .Dock = DockStyle.Right, .Width = 120}
        AddHandler About.Click, Sub() SuperMessages.AboutBox(Window, "FenreVel example", LibVersion.GetLibraryVersion())

        Window.Controls.AddRange(New Control() {Gauge, About, Level, Title})
        Application.Run(Window)
    End Sub

End Module
