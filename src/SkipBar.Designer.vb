<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SkipBar
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Loop_ = New Button()
        Previous = New Button()
        Next_ = New Button()
        Mix = New Button()
        Bin = New Button()
        SuspendLayout()
        ' 
        ' Loop_
        ' 
        Loop_.Anchor = AnchorStyles.Top
        Loop_.BackColor = Color.Transparent
        Loop_.FlatAppearance.BorderSize = 0
        Loop_.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Loop_.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Loop_.FlatStyle = FlatStyle.Flat
        Loop_.Image = My.Resources.Resources.button_loop_off
        Loop_.Location = New Point(62, 3)
        Loop_.Name = "Loop_"
        Loop_.Size = New Size(32, 32)
        Loop_.TabIndex = 0
        Loop_.TabStop = False
        Loop_.UseVisualStyleBackColor = False
        ' 
        ' Previous
        ' 
        Previous.Anchor = AnchorStyles.Top
        Previous.BackColor = Color.Transparent
        Previous.FlatAppearance.BorderSize = 0
        Previous.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Previous.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Previous.FlatStyle = FlatStyle.Flat
        Previous.Image = My.Resources.Resources.button_skip_back
        Previous.Location = New Point(116, 3)
        Previous.Name = "Previous"
        Previous.Size = New Size(32, 32)
        Previous.TabIndex = 1
        Previous.TabStop = False
        Previous.UseVisualStyleBackColor = False
        ' 
        ' Next_
        ' 
        Next_.Anchor = AnchorStyles.Top
        Next_.BackColor = Color.Transparent
        Next_.FlatAppearance.BorderSize = 0
        Next_.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Next_.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Next_.FlatStyle = FlatStyle.Flat
        Next_.Image = My.Resources.Resources.button_skip_forward
        Next_.Location = New Point(152, 3)
        Next_.Name = "Next_"
        Next_.Size = New Size(32, 32)
        Next_.TabIndex = 2
        Next_.TabStop = False
        Next_.UseVisualStyleBackColor = False
        ' 
        ' Mix
        ' 
        Mix.Anchor = AnchorStyles.Top
        Mix.BackColor = Color.Transparent
        Mix.FlatAppearance.BorderSize = 0
        Mix.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Mix.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Mix.FlatStyle = FlatStyle.Flat
        Mix.Image = My.Resources.Resources.button_shuffle
        Mix.Location = New Point(206, 3)
        Mix.Name = "Mix"
        Mix.Size = New Size(32, 32)
        Mix.TabIndex = 3
        Mix.TabStop = False
        Mix.UseVisualStyleBackColor = False
        ' 
        ' Bin
        ' 
        Bin.Anchor = AnchorStyles.Top
        Bin.BackColor = Color.Transparent
        Bin.FlatAppearance.BorderSize = 0
        Bin.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Bin.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Bin.FlatStyle = FlatStyle.Flat
        Bin.Image = My.Resources.Resources.button_bin
        Bin.Location = New Point(260, 3)
        Bin.Name = "Bin"
        Bin.Size = New Size(32, 32)
        Bin.TabIndex = 4
        Bin.TabStop = False
        Bin.UseVisualStyleBackColor = False
        ' 
        ' SkipBar
        ' 
        BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Controls.Add(Loop_)
        Controls.Add(Previous)
        Controls.Add(Next_)
        Controls.Add(Mix)
        Controls.Add(Bin)
        Name = "SkipBar"
        Size = New Size(300, 38)
        ResumeLayout(False)
    End Sub

    Friend WithEvents Loop_ As Button
    Friend WithEvents Previous As Button
    Friend WithEvents Next_ As Button
    Friend WithEvents Mix As Button
    Friend WithEvents Bin As Button

End Class
