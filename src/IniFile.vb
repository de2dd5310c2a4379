''' <summary>
''' An INI file read through Settings, with the short calls the mail code uses: a default
''' Item(section, key) that gives "" for a missing key, typed reads with a fallback, and a Save
''' that answers whether it worked.
''' </summary>
Public Class IniFile : Inherits Settings

    Public Sub New(ByVal FilePath As String)
        MyBase.New(FilePath)
    End Sub

    Default Public Property Item(ByVal Section As String, ByVal Key As String) As String
        Get
            Return GetValue(Section, Key, "")
        End Get
        Set(ByVal Value As String)
            SetValue(Section, Key, If(Value, ""))
        End Set
    End Property

    ''' <summary>True or False as written (any case); anything else gives the fallback.</summary>
    Public Function BoolValue(ByVal Section As String, ByVal Key As String, ByVal Fallback As Boolean) As Boolean
        Dim Said As Boolean
        If Boolean.TryParse(Me(Section, Key).Trim, Said) Then Return Said
        Return Fallback
    End Function

    ''' <summary>The value, or the fallback when the key is missing or blank.</summary>
    Public Function ValueOr(ByVal Section As String, ByVal Key As String, ByVal Fallback As String) As String
        Dim Said As String = Me(Section, Key).Trim
        Return If(Said = "", Fallback, Said)
    End Function

    Public Shadows Function Save(ByVal Force As Boolean) As Boolean
        Try
            MyBase.Save(Force)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

End Class
