Imports System.Text
Imports FenreVel.SuperStrings

''' <summary>
''' Reading of the command line: flags like -Alpha and -Seed="hello world", a
''' help flag like -Help, or bare files passed to the application. Values keep
''' their case, key lookups do not.
''' </summary>
Public Class CommandLineArgs
    Private ReadOnly _Args As Dictionary(Of String, String)
    Private ReadOnly _InputFiles As List(Of String)

    ''' <summary>
    ''' Parses a command line into flags, flag values and bare files. A flag
    ''' may be -Alpha, /Alpha or --Alpha; the key is kept without the dashes
    ''' and looked up without regard to case, the value keeps its case and
    ''' loses wrapping quotes. -? is taken as -Help.
    ''' Things that do not look like flags are taken as files to process,
    ''' read with InputFile, InputFiles and InputFileCount.
    ''' </summary>
    ''' <param name="Args">String(). Application.CommandLineArgs or other
    ''' array of strings.</param>
    Public Sub New(Args As String())
        _Args = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _InputFiles = New List(Of String)
        For Each A In Args
            ' Anything starting with - or / is a flag, never a file, so a bare -5 becomes the key
            ' "5".
            If A.StartsWith("-") OrElse A.StartsWith("/") Then
                Dim Body As String = A.Substring(1)
                ' Only one extra dash is removed, so ---Alpha gives the key "-Alpha".
                If Body.StartsWith("-") Then Body = Body.Substring(1)
                ' The split is on the first "=", so -Seed=a=b gives Seed with "a=b". A leading
                ' "=", as in -=x, makes no value: the key is "=x" with "True".
                Dim Eq As Integer = Body.IndexOf("="c)
                If Eq > 0 Then
                    Dim Key As String = Body.Substring(0, Eq).Trim()
                    Dim Val As String = Dequote(Body.Substring(Eq + 1), """")
                    ' Repeated keys keep the last value, and -alpha and -ALPHA share one entry.
                    _Args(Key) = Val
                Else
                    Dim Key As String = Body.Trim()
                    ' Only a lone ? becomes Help; -?=x keeps the key "?".
                    If Key = "?" Then Key = "Help"
                    ' A flag without a value reads as "True", so BoolValue gives True and IntValue
                    ' gives the default.
                    _Args(Key) = "True"
                End If
            Else
                _InputFiles.Add(Dequote(A, """"))
            End If
        Next
        ' The first file is also kept under the key InputFile, so it counts in Count, Has and All.
        ' It also replaces any -InputFile value given as a flag.
        If _InputFiles.Count > 0 Then _Args("InputFile") = _InputFiles(0)
    End Sub

    ''' <summary>
    ''' Parses the command line of the running application.
    ''' </summary>
    Public Sub New()
        ' The first entry GetCommandLineArgs gives is the program's own path.
        Me.New(Environment.GetCommandLineArgs().Skip(1).ToArray())
    End Sub

    ''' <summary>
    ''' Gets a flag's value, Nothing if the flag is not present.
    ''' </summary>
    ''' <param name="Key">String. The flag's name.</param>
    Default Public ReadOnly Property Item(Key As String) As String
        Get
            Dim V As String = Nothing
            _Args.TryGetValue(Key, V)
            Return V
        End Get
    End Property
    Public Function Value(Key As String, Optional DefaultValue As String = Nothing) As String
        Dim V As String = Nothing
        If _Args.TryGetValue(Key, V) Then Return V
        Return DefaultValue
    End Function
    Public Function IntValue(Key As String, Optional DefaultValue As Integer = 0) As Integer
        Dim V As String = Item(Key)
        If V Is Nothing Then Return DefaultValue
        Dim R As Integer
        ' Text that is not a whole Integer, or is out of range, gives the default.
        If Integer.TryParse(V, R) Then Return R
        Return DefaultValue
    End Function
    Public Function BoolValue(Key As String, Optional DefaultValue As Boolean = False) As Boolean
        Dim V As String = Item(Key)
        If V Is Nothing Then Return DefaultValue
        Select Case V.ToLower()
            Case "true", "yes", "1" : Return True
            Case "false", "no", "0" : Return False
            Case Else : Return DefaultValue
        End Select
    End Function
    Public Function Has(Key As String) As Boolean
        Return _Args.ContainsKey(Key)
    End Function
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _Args.Count = 0 AndAlso _InputFiles.Count = 0
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return _Args.Count
        End Get
    End Property

    ' Bare files passed on the command line.
    Public ReadOnly Property InputFile As String
        Get
            If _InputFiles.Count > 0 Then Return _InputFiles(0)
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property InputFiles As List(Of String)
        Get
            ' This is the list itself, not a copy.
            Return _InputFiles
        End Get
    End Property
    Public ReadOnly Property InputFileCount As Integer
        Get
            Return _InputFiles.Count
        End Get
    End Property

    ' Conventional flags that show up all the time.
    ' Returns the value of -Output.
    Public ReadOnly Property OutputFile As String
        Get
            Return Item("Output")
        End Get
    End Property
    ' Returns True if the -Help flag is present; applications should respect this.
    Public ReadOnly Property HelpRequested As Boolean
        Get
            Return Has("Help")
        End Get
    End Property

    ''' <summary>
    ''' Every flag gathered. The bare files passed are not flags; they are in
    ''' InputFiles.
    ''' </summary>
    Public ReadOnly Property All As Dictionary(Of String, String)
        Get
            Return New Dictionary(Of String, String)(_Args, StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder
        For Each F In _InputFiles
            If SB.Length > 0 Then SB.Append(", ")
            SB.Append("[" & F & "]")
        Next
        For Each Item As KeyValuePair(Of String, String) In _Args
            ' Skipped when files were passed, because they are already listed in brackets;
            ' "a.txt -Seed=x" gives "[a.txt], Seed=x".
            If Item.Key = "InputFile" AndAlso _InputFiles.Count > 0 Then Continue For
            If SB.Length > 0 Then SB.Append(", ")
            SB.Append(Item.Key & "=" & Item.Value)
        Next
        If SB.Length = 0 Then Return "(no arguments)"
        Return SB.ToString()
    End Function
End Class
