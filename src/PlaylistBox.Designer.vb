<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PlaylistBox
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler FileChanges.Moved, AddressOf Track_Moved
            RemoveHandler FileChanges.Gone, AddressOf Track_Gone
            RemoveHandler FileChanges.Releasing, AddressOf Track_Releasing
            RemoveHandler FileChanges.Stayed, AddressOf Track_Stayed
            Try
                If IsFullScreen Then Stage_.Close()
                Quiet()
                Clock.Stop()
                If Engine IsNot Nothing Then Engine.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Sleeve = New System.Windows.Forms.PictureBox()
        Me.Bar = New TransportBar()
        Me.Skips = New SkipBar()
        Me.Playing_ = New System.Windows.Forms.Label()
        Me.Joins = New System.Windows.Forms.Panel()
        Me.Never_ = New System.Windows.Forms.RadioButton()
        Me.Auto_ = New System.Windows.Forms.RadioButton()
        Me.Always_ = New System.Windows.Forms.RadioButton()
        Me.Slider = New System.Windows.Forms.TrackBar()
        Me.Says = New System.Windows.Forms.Label()
        Me.Room = New System.Windows.Forms.Panel()
        Me.Songs = New System.Windows.Forms.ListBox()
        CType(Me.Sleeve, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Slider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Joins.SuspendLayout()
        Me.Room.SuspendLayout()
        Me.SuspendLayout()
        '
        'Sleeve
        '
        Me.Sleeve.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Sleeve.Dock = System.Windows.Forms.DockStyle.Top
        Me.Sleeve.Location = New System.Drawing.Point(0, 0)
        Me.Sleeve.Name = "Sleeve"
        Me.Sleeve.Size = New System.Drawing.Size(300, 220)
        Me.Sleeve.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.Sleeve.TabIndex = 0
        Me.Sleeve.TabStop = False
        '
        'Bar
        '
        Me.Bar.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Bar.Dock = System.Windows.Forms.DockStyle.Top
        Me.Bar.ForeColor = System.Drawing.Color.Gainsboro
        Me.Bar.Location = New System.Drawing.Point(0, 220)
        Me.Bar.Name = "Bar"
        Me.Bar.Size = New System.Drawing.Size(300, 100)
        Me.Bar.TabIndex = 1
        '
        'Skips
        '
        Me.Skips.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Skips.Dock = System.Windows.Forms.DockStyle.Top
        Me.Skips.Location = New System.Drawing.Point(0, 320)
        Me.Skips.Name = "Skips"
        Me.Skips.Size = New System.Drawing.Size(300, 38)
        Me.Skips.TabIndex = 2
        '
        'Playing_
        '
        Me.Playing_.AutoEllipsis = True
        Me.Playing_.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Playing_.Dock = System.Windows.Forms.DockStyle.Top
        Me.Playing_.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.Playing_.ForeColor = System.Drawing.Color.Gainsboro
        Me.Playing_.Location = New System.Drawing.Point(0, 358)
        Me.Playing_.Name = "Playing_"
        Me.Playing_.Padding = New System.Windows.Forms.Padding(10, 2, 10, 2)
        Me.Playing_.Size = New System.Drawing.Size(300, 38)
        Me.Playing_.TabIndex = 3
        Me.Playing_.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Playing_.UseMnemonic = False
        '
        'Joins
        '
        Me.Joins.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Joins.Controls.Add(Me.Says)
        Me.Joins.Controls.Add(Me.Slider)
        Me.Joins.Controls.Add(Me.Always_)
        Me.Joins.Controls.Add(Me.Auto_)
        Me.Joins.Controls.Add(Me.Never_)
        Me.Joins.Dock = System.Windows.Forms.DockStyle.Top
        Me.Joins.Location = New System.Drawing.Point(0, 396)
        Me.Joins.Name = "Joins"
        Me.Joins.Size = New System.Drawing.Size(300, 84)
        Me.Joins.TabIndex = 4
        '
        'Never_
        '
        Me.Never_.AutoSize = True
        Me.Never_.BackColor = System.Drawing.Color.Transparent
        Me.Never_.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.Never_.ForeColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Never_.Location = New System.Drawing.Point(60, 4)
        Me.Never_.Name = "Never_"
        Me.Never_.Size = New System.Drawing.Size(56, 17)
        Me.Never_.TabIndex = 0
        Me.Never_.Text = "Never"
        Me.Never_.UseVisualStyleBackColor = False
        '
        'Auto_
        '
        Me.Auto_.AutoSize = True
        Me.Auto_.BackColor = System.Drawing.Color.Transparent
        Me.Auto_.Checked = True
        Me.Auto_.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.Auto_.ForeColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Auto_.Location = New System.Drawing.Point(130, 4)
        Me.Auto_.Name = "Auto_"
        Me.Auto_.Size = New System.Drawing.Size(48, 17)
        Me.Auto_.TabIndex = 1
        Me.Auto_.TabStop = True
        Me.Auto_.Text = "Auto"
        Me.Auto_.UseVisualStyleBackColor = False
        '
        'Always_
        '
        Me.Always_.AutoSize = True
        Me.Always_.BackColor = System.Drawing.Color.Transparent
        Me.Always_.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.Always_.ForeColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Always_.Location = New System.Drawing.Point(192, 4)
        Me.Always_.Name = "Always_"
        Me.Always_.Size = New System.Drawing.Size(60, 17)
        Me.Always_.TabIndex = 2
        Me.Always_.Text = "Always"
        Me.Always_.UseVisualStyleBackColor = False
        '
        'Slider
        '
        Me.Slider.AutoSize = False
        Me.Slider.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Slider.LargeChange = 4
        Me.Slider.Location = New System.Drawing.Point(4, 26)
        Me.Slider.Maximum = 8
        Me.Slider.Minimum = -8
        Me.Slider.Name = "Slider"
        Me.Slider.Size = New System.Drawing.Size(292, 34)
        Me.Slider.SmallChange = 1
        Me.Slider.TabIndex = 3
        Me.Slider.TickFrequency = 4
        '
        'Says
        '
        Me.Says.BackColor = System.Drawing.Color.Transparent
        Me.Says.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.Says.ForeColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Says.Location = New System.Drawing.Point(4, 62)
        Me.Says.Name = "Says"
        Me.Says.Size = New System.Drawing.Size(292, 18)
        Me.Says.TabIndex = 4
        Me.Says.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Room
        '
        Me.Room.BackColor = System.Drawing.SystemColors.Window
        Me.Room.Controls.Add(Me.Songs)
        Me.Room.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Room.Location = New System.Drawing.Point(0, 480)
        Me.Room.Name = "Room"
        Me.Room.Padding = New System.Windows.Forms.Padding(8, 6, 6, 8)
        Me.Room.Size = New System.Drawing.Size(300, 120)
        Me.Room.TabIndex = 5
        '
        'Songs
        '
        Me.Songs.AllowDrop = True
        Me.Songs.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Songs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Songs.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.Songs.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.Songs.IntegralHeight = False
        Me.Songs.ItemHeight = 20
        Me.Songs.Location = New System.Drawing.Point(8, 6)
        Me.Songs.Name = "Songs"
        Me.Songs.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.Songs.Size = New System.Drawing.Size(286, 176)
        Me.Songs.TabIndex = 0
        '
        'PlaylistBox
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.Room)
        Me.Controls.Add(Me.Joins)
        Me.Controls.Add(Me.Playing_)
        Me.Controls.Add(Me.Skips)
        Me.Controls.Add(Me.Bar)
        Me.Controls.Add(Me.Sleeve)
        Me.Name = "PlaylistBox"
        Me.Size = New System.Drawing.Size(300, 600)
        CType(Me.Sleeve, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Slider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Joins.ResumeLayout(False)
        Me.Joins.PerformLayout()
        Me.Room.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Sleeve As System.Windows.Forms.PictureBox
    Friend WithEvents Bar As TransportBar
    Friend WithEvents Skips As SkipBar
    Friend WithEvents Playing_ As System.Windows.Forms.Label
    Friend WithEvents Joins As System.Windows.Forms.Panel
    Friend WithEvents Never_ As System.Windows.Forms.RadioButton
    Friend WithEvents Auto_ As System.Windows.Forms.RadioButton
    Friend WithEvents Always_ As System.Windows.Forms.RadioButton
    Friend WithEvents Slider As System.Windows.Forms.TrackBar
    Friend WithEvents Says As System.Windows.Forms.Label
    Friend WithEvents Room As System.Windows.Forms.Panel
    Friend WithEvents Songs As System.Windows.Forms.ListBox

End Class
