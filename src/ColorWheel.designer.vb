<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ColorWheel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Components IsNot Nothing Then
                Components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private Components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' ColorWheel
        ' 
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Name = "ColorWheel"
        Size = New System.Drawing.Size(500, 500)
        ResumeLayout(False)
    End Sub

End Class
