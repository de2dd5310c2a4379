<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ListBuilder
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        Try
            If Disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(Disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbl_Available = New System.Windows.Forms.Label()
        Me.lbl_Chosen = New System.Windows.Forms.Label()
        Me.lst_Available = New System.Windows.Forms.ListBox()
        Me.lst_Chosen = New System.Windows.Forms.ListBox()
        Me.cmd_MoveRight = New System.Windows.Forms.Button()
        Me.cmd_MoveLeft = New System.Windows.Forms.Button()
        Me.cmd_MoveUp = New System.Windows.Forms.Button()
        Me.cmd_MoveDown = New System.Windows.Forms.Button()
        Me.txt_Custom = New System.Windows.Forms.TextBox()
        Me.cmd_Add = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Layout constants
        '
        Dim lboxW As Integer = 270    'width of each list box
        Dim lboxH As Integer = 95    'height of each list box
        Dim btnW As Integer = 30    'width of transfer buttons
        Dim btnSmH As Integer = 24    'height of move up/down buttons
        Dim arrowGap As Integer = 2      'horizontal gap between the two arrow buttons
        '
        'Column positions
        '
        Dim colAvailX As Integer = 0                                'left edge of Available column
        Dim colArrowX As Integer = colAvailX + lboxW + 6            'x of transfer buttons column
        Dim colChosenX As Integer = colArrowX + btnW * 2 + arrowGap + 6 'left edge of Chosen column
        Dim labelY As Integer = 0                                'y of both column labels
        '
        'lbl_Available  (left column label)
        '
        Me.lbl_Available.AutoSize = True
        Me.lbl_Available.Location = New System.Drawing.Point(colAvailX, labelY)
        Me.lbl_Available.Text = "Available:"
        '
        'lbl_Chosen  (right column label)
        '
        Me.lbl_Chosen.AutoSize = True
        Me.lbl_Chosen.Location = New System.Drawing.Point(colChosenX, labelY)
        Me.lbl_Chosen.Text = "Chosen:"
        '
        'lst_Available
        '
        Dim listY As Integer = 16   'y of both list boxes
        Me.lst_Available.Location = New System.Drawing.Point(colAvailX, listY)
        Me.lst_Available.Size = New System.Drawing.Size(lboxW, lboxH)
        Me.lst_Available.Sorted = True
        Me.lst_Available.IntegralHeight = False
        Me.lst_Available.AllowDrop = True
        '
        'lst_Chosen
        '
        Me.lst_Chosen.Location = New System.Drawing.Point(colChosenX, listY)
        Me.lst_Chosen.Size = New System.Drawing.Size(lboxW, lboxH)
        Me.lst_Chosen.IntegralHeight = False
        Me.lst_Chosen.AllowDrop = True
        '
        'cmd_MoveRight  (transfers selected items Available -> Chosen)
        '
        Dim xR As Integer = colArrowX                 'x of right arrow (">")
        Dim xL As Integer = colArrowX + btnW + arrowGap 'x of left arrow ("<")
        Dim yArrowRow As Integer = listY + 14         'y of transfer arrow row
        Me.cmd_MoveRight.Location = New System.Drawing.Point(xR, yArrowRow)
        Me.cmd_MoveRight.Size = New System.Drawing.Size(btnW, btnSmH)
        Me.cmd_MoveRight.Text = ">"
        Me.cmd_MoveRight.Font = New System.Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        '
        'cmd_MoveLeft  (transfers selected items Chosen -> Available)
        '
        Me.cmd_MoveLeft.Location = New System.Drawing.Point(xL, yArrowRow)
        Me.cmd_MoveLeft.Size = New System.Drawing.Size(btnW, btnSmH)
        Me.cmd_MoveLeft.Text = "<"
        Me.cmd_MoveLeft.Font = New System.Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        '
        'cmd_MoveUp  (reorder Chosen list)
        '
        Dim yUpDown As Integer = yArrowRow + btnSmH + 2          'y of up/down arrow row (directly below the transfer arrows)
        Me.cmd_MoveUp.Location = New System.Drawing.Point(xR, yUpDown)
        Me.cmd_MoveUp.Size = New System.Drawing.Size(btnW, btnSmH)
        Me.cmd_MoveUp.Font = New System.Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        Me.cmd_MoveUp.Text = "▲"
        '
        'cmd_MoveDown  (reorder Chosen list)
        '
        Me.cmd_MoveDown.Location = New System.Drawing.Point(xL, yUpDown)
        Me.cmd_MoveDown.Size = New System.Drawing.Size(btnW, btnSmH)
        Me.cmd_MoveDown.Font = New System.Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        Me.cmd_MoveDown.Text = "▼"
        '
        'txt_Custom
        '
        Dim yAddRow As Integer = listY + lboxH + 4           'y of the custom-add row
        Me.txt_Custom.Location = New System.Drawing.Point(colAvailX, yAddRow)
        Me.txt_Custom.Size = New System.Drawing.Size(colChosenX + lboxW - colAvailX - 60, 23)
        '
        'cmd_Add
        '
        Me.cmd_Add.Location = New System.Drawing.Point(colChosenX + lboxW - 55, yAddRow - 1)
        Me.cmd_Add.Size = New System.Drawing.Size(55, 25)
        Me.cmd_Add.Text = "Add"
        '
        'ListBuilder
        '
        Me.Controls.Add(Me.lbl_Available)
        Me.Controls.Add(Me.lbl_Chosen)
        Me.Controls.Add(Me.lst_Available)
        Me.Controls.Add(Me.lst_Chosen)
        Me.Controls.Add(Me.cmd_MoveRight)
        Me.Controls.Add(Me.cmd_MoveLeft)
        Me.Controls.Add(Me.cmd_MoveUp)
        Me.Controls.Add(Me.cmd_MoveDown)
        Me.Controls.Add(Me.txt_Custom)
        Me.Controls.Add(Me.cmd_Add)
        Me.Size = New System.Drawing.Size(colChosenX + lboxW, yAddRow + 26)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_Available As Label
    Friend WithEvents lbl_Chosen As Label
    Friend WithEvents lst_Available As ListBox
    Friend WithEvents lst_Chosen As ListBox
    Friend WithEvents cmd_MoveRight As Button
    Friend WithEvents cmd_MoveLeft As Button
    Friend WithEvents cmd_MoveUp As Button
    Friend WithEvents cmd_MoveDown As Button
    Friend WithEvents txt_Custom As TextBox
    Friend WithEvents cmd_Add As Button
End Class
