Option Strict On
Option Explicit On

Imports Microsoft.Win32

''' <summary>
''' Stores string values under HKCU\Software\&lt;company&gt;\&lt;application&gt;, or under
''' Software\&lt;application&gt; when the company is empty. Keys are opened writable and created
''' if missing, and Dispose closes them.
''' </summary>
Public Class SystemRegistry : Implements IDisposable

    Private ReadOnly BaseKey As RegistryKey
    Private CompanyKey, AppKey As RegistryKey
    Private ReadOnly _appName As String, _companyName As String

    ''' <summary>
    ''' The default company name applies unless an empty string is passed. An empty application
    ''' name falls back to the entry assembly name, then to the process name.
    ''' </summary>
    Public Sub New(Optional ByVal MyApplication As String = "", Optional ByVal MyCompany As String = "Zenratro")
        'Open Registry Key
        BaseKey = Registry.CurrentUser.OpenSubKey("Software", True)

        'Check that the application key is auto-detected
        If String.IsNullOrEmpty(MyApplication) Then MyApplication = DetectAppName()

        'Remember our names for later
        _appName = MyApplication
        _companyName = MyCompany

        'Create key based on whether a company is provided
        Dim Base As RegistryKey = BaseKey
        If Not String.IsNullOrEmpty(MyCompany) Then
            CompanyKey = Base.CreateSubKey(MyCompany, True)
            Base = CompanyKey
        End If

        'Create the application key
        AppKey = Base.CreateSubKey(MyApplication, True)
    End Sub

    'String get/set
    Default Public Property Value(ByVal KeyName As String) As String
        Get
            ' A missing value reads as an empty string. Values of other registry types come
            ' back through ToString.
            Return If(AppKey.GetValue(KeyName)?.ToString(), "")
        End Get
        Set(Value As String)
            If String.IsNullOrEmpty(KeyName) Then Throw New ArgumentException("Key name cannot be empty.")
            ' A String value is stored as REG_SZ.
            AppKey.SetValue(KeyName, Value)
        End Set
    End Property

    'Get an integer, provide a default
    Public Function IntValue(KeyName As String, Optional DefaultValue As Integer = 0) As Integer
        Dim SVal As String = Value(KeyName)
        Dim IVal As Integer
        ' Invariant culture with integer style allows surrounding whitespace and a sign.
        ' "12.0", overflow and empty text all return the default.
        If Int32.TryParse(SVal, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture(), IVal) Then Return IVal
        Return DefaultValue
    End Function

    'Get an boolean, provide a default
    Public Function BoolValue(ByVal KeyName As String, Optional ByVal DefaultValue As Boolean = False) As Boolean
        ' The match ignores case. Empty or unrecognised text returns the default.
        Dim SVal As String = Value(KeyName).ToLowerInvariant()

        Select Case SVal
            Case "true", "yes", "1" : Return True
            Case "false", "no", "0" : Return False
            Case Else : Return DefaultValue
        End Select
    End Function

    'Get an color, provide a default
    Public Function ColorValue(KeyName As String, DefaultValue As Drawing.Color) As Drawing.Color
        Dim SVal As String = Value(KeyName)
        If String.IsNullOrEmpty(SVal) Then Return DefaultValue

        Try
            ' Accepts "#RRGGBB" and color names, which matches what ToHtml writes, such as
            ' "Red" for a known color. Parse failures return the default.
            Return Drawing.ColorTranslator.FromHtml(SVal)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    'Get a font, provide a default
    Public Function FontValue(ByVal KeyName As String, DefaultValue As Drawing.Font) As Drawing.Font
        Dim SVal As String = Value(KeyName)
        If String.IsNullOrEmpty(SVal) Then Return DefaultValue

        Try
            Dim FontConverter As New Drawing.FontConverter
            ' The invariant form matches SetValue(Font), so a stored font reads back the same
            ' whatever the current culture.
            Return DirectCast(FontConverter.ConvertFromInvariantString(SVal), Drawing.Font)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    'Set an integer value
    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Integer)
        Value(KeyName) = Setting.ToString(Globalization.CultureInfo.InvariantCulture())
    End Sub

    'Set a boolean value
    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Boolean)
        Value(KeyName) = If(Setting, "True", "False")
    End Sub

    'Set a color value
    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Drawing.Color)
        Value(KeyName) = Drawing.ColorTranslator.ToHtml(Setting)
    End Sub

    'Set a font value
    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Drawing.Font)
        Dim FontConverter As New Drawing.FontConverter
        Value(KeyName) = FontConverter.ConvertToInvariantString(Setting)
    End Sub

#Region "Method Calls"

    'Delete a key from the registry
    Public Sub DeleteValue(ByVal KeyName As String)
        ' Nothing defined, then just return
        If AppKey.GetValue(KeyName) Is Nothing Then Exit Sub
        ' Checking first avoids the exception DeleteValue raises for a missing name.
        AppKey.DeleteValue(KeyName)
    End Sub

    'Delete the application from the registry
    Public Sub DeleteApp()
        Dim Base As RegistryKey = If(CompanyKey, BaseKey)
        ' A missing key is ignored, but DeleteSubKey throws if the application key has
        ' subkeys. The AppKey handle stays open until Dispose.
        Base.DeleteSubKey(_appName, False)
    End Sub

    'Delete the company from the registry
    Public Sub DeleteCompany()
        'Check to ensure there is a company
        If String.IsNullOrEmpty(_companyName) Then Exit Sub

        'Delete it
        BaseKey.DeleteSubKeyTree(_companyName, False)
    End Sub

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Keys close from child to parent. CompanyKey is Nothing when no company was given.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AppKey?.Close()
        CompanyKey?.Close()
        BaseKey?.Close()
    End Sub

#End Region

#Region "Private Support Calls"

    Private Shared Function DetectAppName() As String
        Dim Resp As String = Reflection.Assembly.GetEntryAssembly()?.GetName().Name
        ' GetEntryAssembly can be Nothing, for example under an unmanaged host, and the
        ' process name covers that case.
        If String.IsNullOrEmpty(Resp) Then Resp = Diagnostics.Process.GetCurrentProcess().ProcessName
        Return Resp
    End Function

#End Region

End Class
