Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The Auto join's judgement of a pair of tracks in a row: they cross-fade unless they are
''' meant to run into each other (parts of one work side by side in one folder, as "Suite:
''' I" and "Suite: II" or "Song (Part 1)" and "Song (Part 2)") or one's genre is heard whole
''' (classical, opera, speech). A track joined to itself, as a seek, always fades.
''' </summary>
Public NotInheritable Class Crossing

    Private Shared ReadOnly Whole As String() = {"classical", "opera", "audiobook", "spoken", "speech", "podcast", "comedy"}

    ' A trailing part number: "Song (Part 2)", "Suite, No. 3", "Act II", "Song 2".
    Private Shared ReadOnly Part As New Regex("^(.+?)[\s,.:\-(\[]+(part|pt\.?|no\.?|act|movement|mvt\.?)?\s*(\d+|[ivx]+)[)\]]?\s*$",
                                              RegexOptions.IgnoreCase)

    Public Shared Function Allows(OutPath As String, InPath As String, OutGenre As String, InGenre As String,
                                  OutTitle As String, InTitle As String) As Boolean
        If String.Equals(OutPath, InPath, StringComparison.OrdinalIgnoreCase) Then Return True
        If Heard(OutGenre) OrElse Heard(InGenre) Then Return False
        Dim Stem = StemOf(OutTitle)
        If Stem = "" OrElse Not String.Equals(Stem, StemOf(InTitle), StringComparison.CurrentCultureIgnoreCase) Then Return True
        Return Not String.Equals(Folder(OutPath), Folder(InPath), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Heard(Genre As String) As Boolean
        If String.IsNullOrEmpty(Genre) Then Return False
        Return Whole.Any(Function(W) Genre.IndexOf(W, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>The work a part belongs to: the title before a colon, or before a part number; else "".</summary>
    Private Shared Function StemOf(Title As String) As String
        If String.IsNullOrWhiteSpace(Title) Then Return ""
        Dim Colon = Title.IndexOf(":"c)
        If Colon > 0 AndAlso Colon < Title.Length - 1 Then Return Title.Substring(0, Colon).Trim()
        Dim Found = Part.Match(Title.Trim())
        Return If(Found.Success, Found.Groups(1).Value.Trim(), "")
    End Function

    Private Shared Function Folder(FullPath As String) As String
        Try
            Return If(Path.GetDirectoryName(If(FullPath, "")), "")
        Catch Ex As Exception
            Return ""
        End Try
    End Function
End Class
