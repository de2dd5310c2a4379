Imports System.IO
Imports System.Windows.Forms

Public Module SuperMessages
    ''' <summary>
    ''' Displays a Yes-No question in a message box.
    ''' </summary>
    ''' <param name="Text">The question to display in the box.</param>
    ''' <param name="Title">The title of the box.</param>
    ''' <param name="IconChoice">The icon to show in the box.</param>
    ''' <returns>Returns True if the user responds Yes or False if the user responds No.</returns>
    ''' <remarks></remarks>
    Public Function AskBox(Text As String, Optional Title As String = "", Optional IconChoice As MessageBoxIcon = MessageBoxIcon.Question) As Boolean
        ' Button1 is Yes, so Enter answers Yes.
        Dim UserChoice As DialogResult = MessageBox.Show(Text, Title, MessageBoxButtons.YesNo, IconChoice, MessageBoxDefaultButton.Button1)
        ' Any result other than Yes counts as No.
        Return UserChoice = DialogResult.Yes
    End Function

    Public Sub MsgBox(Text As String, Optional Title As String = "", Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional IconChoice As MessageBoxIcon = MessageBoxIcon.Information)
        MessageBox.Show(Text, Title, Buttons, IconChoice)
    End Sub

    Public Function InputBox(Text As String, Optional Title As String = "", Optional Buttons As MessageBoxButtons = MessageBoxButtons.OKCancel, Optional DefaultResponse As String = "") As String
        ' Fully qualified, since a bare InputBox here would call this function itself. A
        ' cancelled prompt returns an empty string, the same as an empty answer.
        Return Microsoft.VisualBasic.InputBox(Text, Title, DefaultResponse)
    End Function

    ''' <summary>
    '''  Shows a customizable “About” dialog box for the specified owner form, displaying
    '''  the requested application information.
    '''  
    '''  The dialog takes the owner form's icon. To use a custom file for the logo, pass
    '''  its path as the LogoPath parameter, such as
    '''  AboutBox(Me, "App", "1.2.3", , , IO.Path.GetFullPath("icons\MyIcon.png"))
    ''' </summary>
    ''' <param name="Owner">Form. The form whose icon the dialog takes and that owns the dialog.</param>
    ''' <param name="AppName">String. The name of the application.</param>
    ''' <param name="AppVersion">String. The app's version.</param>
    ''' <param name="Copyright">String. Defaults to "A FenreVel-using application". The app's copyright.</param>
    ''' <param name="PoweredBy">String. Who powers the program. Defaults to blank.</param>
    ''' <param name="LogoPath">String. The path of the logo's image. Defaults to blank.</param>
    ''' <param name="BackgroundColor">Color. Defaults to white (White). The color of the dialog box's background.</param>
    ''' <returns>System.Windows.Forms.DialogResult.</returns>
    Public Function AboutBox(Owner As Form, AppName As String, AppVersion As String, Optional Copyright As String = "A FenreVel-using application", Optional PoweredBy As String = "", Optional LogoPath As String = "", Optional BackgroundColor As Color = Nothing) As DialogResult
        ' A Color cannot have a constant default, so Nothing stands for unset. A Color.Empty
        ' passed by the caller also gives white.
        If BackgroundColor = Nothing Then BackgroundColor = Color.White
        ' Using disposes the dialog after it closes, since a form shown with ShowDialog is not
        ' disposed when it closes.
        Using FormAboutBox As New AboutBox With {.AppName = AppName, .AppVersion = AppVersion, .Copyright = Copyright, .PoweredBy = PoweredBy, .LogoPath = LogoPath, .BackgroundColor = BackgroundColor}
            ' With no owner, or an icon that cannot be set, the dialog keeps its own icon and
            ' still opens.
            Try : FormAboutBox.Icon = Owner.Icon : Catch : End Try
            Return FormAboutBox.ShowDialog(Owner)
        End Using
    End Function

End Module
