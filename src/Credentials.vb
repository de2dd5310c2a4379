Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Secrets kept for the current user under a purpose name, each in its own file under local
''' application data, encrypted with ProtectedData (DPAPI on Windows, Mono's own store elsewhere).
''' </summary>
Public NotInheritable Class Credentials

    Private Sub New()
    End Sub

    Public Shared Function Keep(ByVal Purpose As String, ByVal Secret As String) As Boolean
        Try
            Dim Sealed As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(If(Secret, "")), Salt(Purpose), DataProtectionScope.CurrentUser)
            File.WriteAllBytes(FileOf(Purpose), Sealed)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The secret kept for the purpose; "" when none is kept or it cannot be read.</summary>
    Public Shared Function Recall(ByVal Purpose As String) As String
        Try
            If Not Holds(Purpose) Then Return ""
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(FileOf(Purpose)), Salt(Purpose), DataProtectionScope.CurrentUser))
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Holds(ByVal Purpose As String) As Boolean
        Try
            Return File.Exists(FileOf(Purpose))
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True when nothing is kept for the purpose afterwards.</summary>
    Public Shared Function Forget(ByVal Purpose As String) As Boolean
        Try
            If Holds(Purpose) Then File.Delete(FileOf(Purpose))
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Salt(ByVal Purpose As String) As Byte()
        Return Encoding.UTF8.GetBytes("Zenratro|" & Purpose)
    End Function

    Private Shared Function FileOf(ByVal Purpose As String) As String
        If String.IsNullOrWhiteSpace(Purpose) Then Throw New ArgumentException("A purpose is needed.")
        Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "Credentials")
        Directory.CreateDirectory(Folder)
        Dim Name As New StringBuilder
        For Each C As Char In Purpose
            Name.Append(If(Char.IsLetterOrDigit(C) OrElse C = "_"c OrElse C = "-"c, C, "_"c))
        Next
        Return Path.Combine(Folder, Name.ToString & ".key")
    End Function

End Class
