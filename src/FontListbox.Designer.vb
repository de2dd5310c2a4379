Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FontListbox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lst_Fonts = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'lst_Fonts
        '
        Me.lst_Fonts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lst_Fonts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lst_Fonts.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.lst_Fonts.FormattingEnabled = True
        Me.lst_Fonts.IntegralHeight = False
        Me.lst_Fonts.ItemHeight = 32
        Me.lst_Fonts.Location = New System.Drawing.Point(0, 0)
        Me.lst_Fonts.Name = "lst_Fonts"
        Me.lst_Fonts.Size = New System.Drawing.Size(150, 150)
        Me.lst_Fonts.TabIndex = 0
        '
        'FontListbox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lst_Fonts)
        Me.Name = "FontListbox"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lst_Fonts As ListBox
 End Class
