' Loads font files into private GDI+ font collections and builds Fonts from them. Load turns a
' path into a FontFamily and caches it by path. From builds a Font from that family with a style
' the family supports. It falls back to a Font built from a family name and, if that throws, to
' the default system font's family.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO

Public NotInheritable Class PrivateFonts
    Private Shared ReadOnly Loaded As New List(Of PrivateFontCollection)
    ''' <summary>
    ''' Keyed by path, ignoring case; only successful loads are stored, so a path that failed is
    ''' tried again on the next call.
    ''' </summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, FontFamily)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    Public Shared Function Load(ByVal FullPath As String) As FontFamily
        If String.IsNullOrWhiteSpace(FullPath) Then Return Nothing

        Dim Got As FontFamily = Nothing
        If Known.TryGetValue(FullPath, Got) Then Return Got

        Try
            If Not File.Exists(FullPath) Then Return Nothing

            ' Each file gets a collection of its own, kept alive with its family, so the family
            ' is the file's own whatever order GDI+ lists a shared collection in.
            Dim Own As New PrivateFontCollection
            Own.AddFontFile(FullPath)

            ' If the file gave no family, none can be picked out.
            If Own.Families.Length = 0 Then Return Nothing

            Loaded.Add(Own)
            Dim Fam As FontFamily = Own.Families(0)
            Known(FullPath) = Fam
            Return Fam
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function From(ByVal FullPath As String, ByVal Size As Single,
                                ByVal Wanted As FontStyle, ByVal FallbackFamily As String) As Font
        Dim Fam As FontFamily = Load(FullPath)
        If Fam IsNot Nothing Then
            Try
                Return New Font(Fam, Size, StyleFor(Fam, Wanted))
            Catch Ex As Exception
                ' fall through
            End Try
        End If

        ' Reached when the path gave no family or building from it threw; this uses the wanted
        ' style as is, and the last resort drops the style.
        Try
            Return New Font(FallbackFamily, Size, Wanted)
        Catch Ex As Exception
            Return New Font(SystemFonts.DefaultFont.FontFamily, Size)
        End Try
    End Function

    Public Shared Function StyleFor(ByVal Family As FontFamily, ByVal Wanted As FontStyle) As FontStyle
        If Family Is Nothing Then Return Wanted
        If Family.IsStyleAvailable(Wanted) Then Return Wanted

        ' When the wanted style is missing, the first available of these four wins; for a family
        ' with only Bold, asking for Italic returns Bold.
        For Each S As FontStyle In {FontStyle.Regular, FontStyle.Bold, FontStyle.Italic, FontStyle.Bold Or FontStyle.Italic}
            If Family.IsStyleAvailable(S) Then Return S
        Next

        Return FontStyle.Regular
    End Function
End Class
