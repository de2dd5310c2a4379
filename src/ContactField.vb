Imports System.Runtime.CompilerServices

''' <summary>
''' A setting with kinds explaining how to use the value, such as 'cell', 'fax', etcetera.
''' </summary>
''' <remarks>
''' This was designed for contacts: add contact details as contact fields with kinds that describe how
''' they should be interpreted, directly or based on context, such as phone numbers for work, fax, cell, etcetera.
'''
''' Example:
''' <code>
''' Dim Field As New ContactField("123-456-7890", "cell", "text", "voice", "fax")
''' If Field.Kinds.Contains("voice") Then
'''   Return "VOI:" &amp; Field.Value
''' End If
''' </code>
''' When displaying a ContactField, for example in a contact listing, show its Label, which leaves out the kinds voice, internet and x400.
''' </remarks>
Public Class ContactField
    ''' <summary>
    ''' Various words, which might include 'cell', 'mobile', 'fax', or 'work', which would describe how to interpret the Value property, such as a telephone setting
    ''' </summary>
    Public Property Kinds As New List(Of String)
    ''' <summary>
    ''' The value associated with the kind words
    ''' </summary>
    Public Property Value As String = ""
    ''' <summary>
    ''' Whether this field is preferred; set by the kind 'pref'
    ''' </summary>
    Public Property Preferred As Boolean = False
    Public Sub New()
    End Sub
    Public Sub New(NewValue As String, ParamArray NewKinds As String())
        ' A Nothing value is stored as an empty string.
        Value = If(NewValue, "")
        ' Duplicates, blanks and "pref" among NewKinds are handled by AddKind.
        For Each Kind In NewKinds
            AddKind(Kind)
        Next
    End Sub
    ''' <summary>
    ''' Examines the provided Word. If it is 'pref' (case in-sensitive) then the Preferred property is set to True rather than added to Kinds. Otherwise, Word is added to Kinds in lower case if not already present.
    ''' </summary>
    ''' <param name="Word">Trimmed and normalized to lower case. If 'pref', this will set Preferred to True. All other values, if not already present, are added to Kinds.</param>
    Public Sub AddKind(Word As String)
        ' Nothing, empty or whitespace-only words are ignored.
        If String.IsNullOrWhiteSpace(Word) Then Return
        Select Case Word.Trim.ToLowerInvariant
            ' "pref" is never stored in Kinds, so it never shows in Label. Nothing here sets
            ' Preferred back to False.
            Case "pref" : Preferred = True
            Case Else
                With Word.Trim.ToLowerInvariant
                    ' Kinds are stored trimmed and in lower case, so " Cell " and "cell" count as
                    ' one kind.
                    If Not Kinds.Contains(.ToLowerInvariant) Then Kinds.Add(Word.Trim.ToLowerInvariant)
                End With
        End Select
    End Sub
    ''' <returns>Kinds other than internet, voice, or x400, joined with commas and spaces</returns>
    Public Overridable ReadOnly Property Label As String
        Get
            Const Separator = ", "
            ' The filter is case-sensitive; kinds added to the Kinds list directly in another case
            ' are not left out. For example, cell, voice and fax give "cell, fax".
            Return String.Join(Separator, Kinds.Where(Function(K) K <> "voice" AndAlso K <> "internet" AndAlso K <> "x400"))
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Only the Value is returned; kinds and the preferred flag are left out.
        Return Value
    End Function
End Class
