''' <summary>
''' Turns language tags between forms: the English name ("English"), the three-letter
''' ISO 639-2 code ("eng"), the two-letter code ("en"), and noticing a language in a
''' file name ("Movie.eng.srt" -> English).
''' </summary>
Public NotInheritable Class Languages

    Private Sub New()
    End Sub

    ' Name, ISO 639-2/B code (the one tagging conventions reach for), ISO 639-1 code.
    Private Shared ReadOnly Table As (Name As String, Code As String, Two As String)() =
    {
        ("English", "eng", "en"), ("Spanish", "spa", "es"), ("French", "fre", "fr"),
        ("German", "ger", "de"), ("Italian", "ita", "it"), ("Portuguese", "por", "pt"),
        ("Dutch", "dut", "nl"), ("Russian", "rus", "ru"), ("Japanese", "jpn", "ja"),
        ("Chinese", "chi", "zh"), ("Korean", "kor", "ko"), ("Arabic", "ara", "ar"),
        ("Hindi", "hin", "hi"), ("Swedish", "swe", "sv"), ("Norwegian", "nor", "no"),
        ("Danish", "dan", "da"), ("Finnish", "fin", "fi"), ("Polish", "pol", "pl"),
        ("Czech", "cze", "cs"), ("Greek", "gre", "el"), ("Turkish", "tur", "tr"),
        ("Hebrew", "heb", "he"), ("Hungarian", "hun", "hu"), ("Latin", "lat", "la"),
        ("Ukrainian", "ukr", "uk"), ("Romanian", "rum", "ro"), ("Thai", "tha", "th"),
        ("Vietnamese", "vie", "vi"), ("Indonesian", "ind", "id"), ("Esperanto", "epo", "eo")
    }

    ''' <summary>
    ''' All names, in table order.
    ''' </summary>
    Public Shared ReadOnly Property Names As IEnumerable(Of String)
        Get
            ' Deferred query over the fixed table; each enumeration yields the same order.
            Return Table.Select(Function(T As (Name As String, Code As String, Two As String)) T.Name)
        End Get
    End Property

    ''' <summary>
    ''' The three-letter code of the language called Name, accepting a name ("English") or
    ''' a 639-1/639-2 code ("en", "eng"), in any case. "" when the input isn't recognized
    ''' as a language.
    ''' </summary>
    Public Shared Function CodeOf(ByVal Name As String) As String

        If String.IsNullOrWhiteSpace(Name) Then Return ""

        ' Trimmed, so " eng " matches.
        Dim P As String = Name.Trim

        For Each T As (Name As String, Code As String, Two As String) In Table

            ' A name or either code, in any case; the answer is always the three-letter code.
            If T.Name.Equals(P, StringComparison.OrdinalIgnoreCase) OrElse
               T.Code.Equals(P, StringComparison.OrdinalIgnoreCase) OrElse
               T.Two.Equals(P, StringComparison.OrdinalIgnoreCase) Then Return T.Code
        Next

        Return ""
    End Function

    ''' <summary>
    ''' The human name of the language at Code: accepts a 639-2 or 639-1 code, any case.
    ''' An unknown code is echoed back as written, so nothing is lost.
    ''' </summary>
    Public Shared Function Named(ByVal Code As String) As String

        ' Blank input gives "", not an echo.
        If String.IsNullOrWhiteSpace(Code) Then Return ""

        Dim P As String = Code.Trim

        For Each T As (Name As String, Code As String, Two As String) In Table

            If T.Code.Equals(P, StringComparison.OrdinalIgnoreCase) OrElse
               T.Two.Equals(P, StringComparison.OrdinalIgnoreCase) Then Return T.Name
        Next

        ' Unknown input comes back trimmed: " xx " gives "xx".
        Return P
    End Function

    ''' <summary>
    ''' The language a file name suggests, peeled of its extension and split up: the first
    ''' token, working back from the end, that is a known language, in any of its forms
    ''' (code of either width, any case, or name). "" when the name says nothing.
    ''' </summary>
    Public Shared Function Guess(ByVal FileName As String) As String

        Try
            ' Only the last extension goes: "Movie.eng.srt" leaves "Movie.eng", split into
            ' {"Movie", "eng"}.
            Dim Base As String = System.IO.Path.GetFileNameWithoutExtension(If(FileName, ""))

            Dim Toks As String() = Base.Split(New Char() {"."c, "_"c, "-"c, " "c, "["c, "]"c, "("c, ")"c}, System.StringSplitOptions.RemoveEmptyEntries)

            ' The suggestion is most often the second-to-last extension ("Movie.jpn.srt" ->
            ' jpn); go end-first so the tag nearest the extension wins over a language
            ' word earlier in the name.
            For I As Integer = Toks.Length - 1 To 0 Step -1

                ' Every token is tried in all forms, so a title word that is also a code, such
                ' as "it" or "no", counts as a language.
                Dim C As String = CodeOf(Toks(I))

                ' C always comes from the table, so Named returns its name, never an echo.
                If C <> "" Then Return Named(C)
            Next
        Catch Ex As Exception
        End Try

        ' No token matched, or reading the name failed.
        Return ""
    End Function

End Class
