' Reads an INI-style file into an in-memory tree of sections and keys when constructed, lets
' callers read, set and delete values in that tree, and writes the whole tree back on Save.
' Sections and keys carry Changed flags: loading leaves them clear, edits set them, and Save
' writes only when some flag is set or it is forced, then clears them all. Dispose, or the
' finalizer when Dispose was never called, runs Save so pending edits reach the disk. A file named
' desktop.ini is given read-only, hidden and system attributes after creation and after each save.
Option Strict On
Option Explicit On

Imports System.Text

Public Class Settings : Implements IDisposable

    ''' <summary>
    ''' Public and mutable; name uniqueness is kept only by FindOrAdd, and the list order is the
    ''' order sections are written.
    ''' </summary>
    Public Sections As New SectionList

    Private ReadOnly _file As IO.FileInfo
    ''' <summary>
    ''' Set once by Dispose; after that the public read and write methods throw
    ''' ObjectDisposedException.
    ''' </summary>
    Private _disposed As Boolean

#Region "Constructors"

    ''' <summary>
    ''' Loading happens at once, so constructing can create the directory and an empty file on disk.
    ''' </summary>
    Public Sub New(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("filePath is required.", NameOf(filePath))
        _file = New IO.FileInfo(filePath)
        LoadFromDisk()
    End Sub

    Public Sub New(aFile As IO.FileInfo)
        If aFile Is Nothing Then Throw New ArgumentNullException(NameOf(aFile))
        _file = aFile
        LoadFromDisk()
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property FilePath As String
        Get
            Return _file.FullName
        End Get
    End Property

#End Region

#Region "Save and Dispose"

    ''' <summary>
    ''' Writes the full model, not just the changed parts, replacing the file's content; with force
    ''' False and no Changed flag set, the file is not touched.
    ''' </summary>
    Public Sub Save(Optional ByVal force As Boolean = False)
        ThrowIfDisposed()
        If Not force AndAlso Not Changed Then Exit Sub
        EnsureDirectoryExists()

        Dim path As String = _file.FullName

        ' Capture current/default attributes once.
        Dim originalAttributes As IO.FileAttributes = GetCurrentOrDefaultAttributes()

        Try
            ' Temporarily make writable so we can truncate/overwrite
            If IO.File.Exists(path) Then
                ' A read-only file cannot be opened for writing, so the attributes are cleared
                ' first and restored in the Finally block.
                IO.File.SetAttributes(path, IO.FileAttributes.Normal)
            End If

            Dim lastError As Exception = Nothing

            ' Only IOException and UnauthorizedAccessException are retried, up to 20 tries with a
            ' 25 ms sleep after each failure, so about half a second of waiting before the last
            ' error is thrown; any other exception leaves at once.
            For attempt As Integer = 1 To 20
                Try
                    ' FileMode.Create truncates an existing file; FileShare.Read lets other
                    ' readers open it while it is being written.
                    Using stream As New IO.FileStream(path,
                                                  IO.FileMode.Create,
                                                  IO.FileAccess.Write,
                                                  IO.FileShare.Read)
                        ' UTF-8 without a byte order mark; LoadFromDisk reads such a file back as
                        ' UTF-8.
                        Using writer As New IO.StreamWriter(stream,
                                                        New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
                            WriteIni(writer)
                        End Using
                    End Using

                    ' Success: clear any error and exit loop
                    lastError = Nothing
                    Exit For

                Catch ex As IO.IOException
                    lastError = ex
                    Threading.Thread.Sleep(25)
                Catch ex As UnauthorizedAccessException
                    lastError = ex
                    Threading.Thread.Sleep(25)
                End Try
            Next

            If lastError IsNot Nothing Then
                Throw lastError
            End If

        Finally
            ' Always reapply final attributes so branding survives.
            IO.File.SetAttributes(path, GetPostSaveAttributes(originalAttributes))
        End Try

        ' Reached only after a successful write, so a failed save leaves the edits flagged and a
        ' later Save tries again.
        ClearChangedFlags()
    End Sub

    ''' <summary>
    ''' Runs only when Dispose was never called, since Dispose suppresses finalization; it saves any
    ''' pending edits and swallows every error.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If Not _disposed Then
            Try
                Save()
            Catch
                ' Swallow any resource or IO problems.
            End Try
        End If
        MyBase.Finalize()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only the disposing path saves; a failed save is swallowed and the object still ends up
    ''' disposed, so its unsaved edits are lost.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If _disposed Then Exit Sub
        If disposing Then
            Try
                Save()
            Catch
                ' Swallow any resource or IO problems.
            End Try
        End If
        _disposed = True
    End Sub

#End Region

#Region "To Text and Html"

    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder

        SB.AppendLine($"Settings File: {FilePath}")
        SB.AppendLine(Sections.ToString)

        Return SB.ToString
    End Function

    Public Function ToHtml() As String
        Dim SB As New StringBuilder

        SB.AppendLine($"<h4>File: {FilePath}</h4>")
        SB.AppendLine(Sections.ToHtml)

        Return SB.ToString
    End Function

#End Region

#Region "Read/Set/Delete"

    ''' <summary>
    ''' Returns the first matching key in the first same-named section that has it, comparing both
    ''' names without case; unlike Find, a missing section or key creates nothing and yields
    ''' defaultValue.
    ''' </summary>
    Public Function GetValue(ByVal sectionName As String, ByVal keyName As String, Optional ByVal defaultValue As String = "") As String
        ThrowIfDisposed()
        For Each sect As SectionList.Section In Sections
            If String.Equals(sect.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then
                Dim key As SectionList.Section.Key = sect.FindExisting(keyName)
                If key IsNot Nothing Then
                    Return key.Value
                End If
            End If
        Next
        Return defaultValue
    End Function

    ''' <summary>
    ''' Sets a key/value pair at the specified section.
    ''' This only changes the in-memory model; call Save to persist to disk.
    ''' </summary>
    Public Sub SetValue(ByVal sectionName As String, ByVal keyName As String, ByVal value As String)
        ' A new section is flagged and an existing one is not; the key is flagged when it is new
        ' or its value differs by ordinal comparison, so setting the same value again does not
        ' make Save write.
        ThrowIfDisposed()
        ' FindOrAdd will create the missing section that was specified.
        Sections.FindOrAdd(sectionName, markChanged:=True).SetValue(keyName, value, markChanged:=True)
    End Sub


    ''' <summary>
    ''' Removes the key from the first same-named section that has it and returns True, or returns
    ''' False when no such key exists.
    ''' </summary>
    Public Function DeleteValue(ByVal sectionName As String, ByVal keyName As String) As Boolean
        ThrowIfDisposed()
        For Each sect As SectionList.Section In Sections
            If String.Equals(sect.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then
                Dim key As SectionList.Section.Key = sect.FindExisting(keyName)
                If key IsNot Nothing Then
                    ' Removal counts as a change
                    sect.Remove(key)
                    ' The removed key took its own flag with it, so the section is flagged to let
                    ' Changed see the removal and make Save write it.
                    sect.Changed = True
                    Return True
                End If
            End If
        Next
        ' Nothing to delete, that's okay
        Return False
    End Function


#End Region

#Region "Private Routines"

    ''' <summary>
    ''' Parses line by line: trimmed lines that are blank or start with ; or # are skipped, [name]
    ''' lines select the current section, and name=value lines add keys to it. Nothing loaded is
    ''' flagged, so a fresh instance saves nothing unless edited. Skipped comment lines are not
    ''' kept, so a later Save drops them.
    ''' </summary>
    Private Sub LoadFromDisk()
        EnsureDirectoryExists()

        If Not _file.Exists Then
            ' Create file, then brand it and mark hidden; loading an empty file yields no sections.
            Using _file.Create() : End Using
            ' Mono's FileInfo keeps the state read before Create; without a refresh setting its attributes fails.
            _file.Refresh()
            ' New files get Hidden and System, and desktop.ini also gets ReadOnly.
            _file.Attributes = GetPostSaveAttributes(GetDefaultAttributesForNewFile())
            Exit Sub
        End If

        ' Detects the encoding from a byte order mark and reads as UTF-8 when there is none.
        Using reader As New IO.StreamReader(_file.FullName, True)
            Dim currentSection As SectionList.Section = Nothing
            Dim line As String

            While Not reader.EndOfStream
                line = reader.ReadLine()
                If line Is Nothing Then Continue While
                line = line.Trim()
                If line.Length = 0 Then Continue While
                If line.StartsWith(";", StringComparison.Ordinal) OrElse
               line.StartsWith("#", StringComparison.Ordinal) Then
                    Continue While
                End If

                Dim sectionName As String
                Dim keyName As String
                Dim keyValue As String

                If IsSectionHeader(line) Then
                    sectionName = ParseSectionName(line)
                    ' A repeated header, in any case, reopens the same section, so its keys merge
                    ' into the first one.
                    currentSection = Sections.FindOrAdd(sectionName, markChanged:=False)
                    Continue While
                End If

                keyName = Nothing
                keyValue = Nothing
                ' Key lines before any header are dropped, and a key repeated within a section
                ' keeps the last value read.
                If TryParseKeyValue(line, keyName, keyValue) Then
                    If currentSection IsNot Nothing Then
                        currentSection.SetValue(keyName, keyValue, markChanged:=False)
                    End If
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Needs a leading [ and a ] at index 2 or later, so "[]" is not a header and falls through to
    ''' key parsing, where it is ignored for lacking =.
    ''' </summary>
    Private Shared Function IsSectionHeader(line As String) As Boolean
        If Not line.StartsWith("[", StringComparison.Ordinal) Then Return False
        Dim end1 As Integer = line.IndexOf("]"c)
        Return (end1 > 1)
    End Function

    Private Shared Function ParseSectionName(line As String) As String
        Dim end1 As Integer = line.IndexOf("]"c)
        If end1 <= 1 Then Return ""
        ' The text between [ and the first ] is trimmed and anything after ] is ignored: "[ Colors
        ' ] x" gives "Colors".
        Return line.Substring(1, end1 - 1).Trim()
    End Function

    ''' <summary>
    ''' Splits at the first =: the name is trimmed but the value keeps spaces after =, so "Name =
    ''' Bob" gives " Bob", "a=b=c" gives name "a" with value "b=c", "a=" gives an empty value, and a
    ''' line starting with = is rejected.
    ''' </summary>
    Private Shared Function TryParseKeyValue(line As String, ByRef keyName As String, ByRef keyValue As String) As Boolean
        Dim index As Integer = line.IndexOf("="c)
        If index <= 0 Then Return False
        keyName = line.Substring(0, index).Trim()
        keyValue = ""
        If index < line.Length - 1 Then keyValue = line.Substring(index + 1)
        Return (keyName.Length > 0)
    End Function

    ''' <summary>
    ''' Each section becomes a [name] line, then its keys in list order as name=value, then a blank
    ''' line; one more blank line ends the file. Values are written as stored, without quoting or
    ''' escaping.
    ''' </summary>
    Private Sub WriteIni(writer As IO.StreamWriter)
        For Each sect As SectionList.Section In Sections
            writer.WriteLine("[" & sect.Name & "]")
            For Each key As SectionList.Section.Key In sect
                writer.WriteLine(key.Name & "=" & key.Value)
            Next
            writer.WriteLine()
        Next
        writer.WriteLine()
        writer.Flush()
    End Sub

    ''' <summary>
    ''' True when any section or any key carries its flag; Save consults this unless forced.
    ''' </summary>
    Private ReadOnly Property Changed As Boolean
        Get
            For Each sect As SectionList.Section In Sections
                If sect.Changed Then Return True
                For Each key As SectionList.Section.Key In sect
                    If key.Changed Then Return True
                Next
            Next
            Return False
        End Get
    End Property

    Private Sub ClearChangedFlags()
        For Each sect As SectionList.Section In Sections
            sect.Changed = False
            For Each key As SectionList.Section.Key In sect
                key.Changed = False
            Next
        Next
    End Sub

    ''' <summary>
    ''' FileInfo.Directory is Nothing when the path has no parent, and then nothing is created.
    ''' </summary>
    Private Sub EnsureDirectoryExists()
        Dim directory As IO.DirectoryInfo = _file.Directory
        If directory Is Nothing Then Exit Sub
        If Not directory.Exists Then directory.Create()
    End Sub

    ''' <summary>
    ''' Read before Save clears the attributes so the file gets them back afterwards; a missing file
    ''' is treated as a new one.
    ''' </summary>
    Private Function GetCurrentOrDefaultAttributes() As IO.FileAttributes
        Dim path As String = _file.FullName
        If IO.File.Exists(path) Then
            Return IO.File.GetAttributes(path)
        End If
        Return GetDefaultAttributesForNewFile()
    End Function

    ''' <summary>
    ''' Compares only the file name, ignoring case, so a desktop.ini in any folder matches.
    ''' </summary>
    Private Shared Function IsDesktopIniPath(path As String) As Boolean
        Dim fileName As String = IO.Path.GetFileName(path)
        Return String.Equals(fileName, "desktop.ini", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetDefaultAttributesForNewFile() As IO.FileAttributes
        If IsDesktopIniPath(_file.FullName) Then Return IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System
        Return IO.FileAttributes.Hidden Or IO.FileAttributes.System
    End Function

    Private Function GetPostSaveAttributes(originalAttributes As IO.FileAttributes) As IO.FileAttributes
        ' Only special-case desktop.ini; everything else keeps its existing attributes (including read-only).
        If IsDesktopIniPath(_file.FullName) Then Return IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System
        Return originalAttributes
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException("Settings")
    End Sub

#End Region

#Region "Section in file"

    ''' <summary>
    ''' Adding through List.Add bypasses the name check in FindOrAdd, so duplicate names are
    ''' possible; lookups then return the first.
    ''' </summary>
    Public Class SectionList : Inherits List(Of Section)

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Function AddNew(sectionName As String) As Section
            Dim s As New Section(sectionName)
            s.Changed = True
            Add(s)
            Return s
        End Function

        ''' <summary>
        ''' Public API: find by name, or create a new (empty) section AND add it to the list.
        ''' External callers always get a section that exists by default.
        ''' </summary>
        Public Function Find(ByVal sectionName As String) As Section
            ' Because a new section is flagged, merely looking up a missing section makes the next
            ' Save write an empty [name] header.
            Return FindOrAdd(sectionName, markChanged:=True)
        End Function

        ''' <summary>
        ''' Internal helper: find an existing section by name; if it does not exist,
        ''' create one and optionally add it to the list.
        ''' </summary>
        Friend Function FindOrAdd(sectionName As String, markChanged As Boolean) As Section
            ' Linear scan ignoring case; the first match wins and keeps its stored casing.
            For Each existing As Section In Me
                If String.Equals(existing.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then Return existing
            Next

            Dim created As New Section(sectionName)
            ' LoadFromDisk passes False so parsed sections don't count as edits.
            created.Changed = markChanged
            Add(created)

            Return created
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            For Each sect As Section In Me
                sb.AppendLine($"Section: {sect.Name}")
                For Each k In sect
                    sb.AppendLine(k.ToString)
                Next
            Next
            Return sb.ToString
        End Function

        Public Function ToHtml() As String
            Dim sb As New StringBuilder
            For Each sect As Section In Me
                sb.AppendLine($"<p>Section: {sect.Name}</p>")
                sb.AppendLine($"<table>")
                For Each k In sect
                    sb.AppendLine($"<tr><th>{k.Name}</th><td>{k.Value}</td></tr>")
                Next
                sb.AppendLine($"</table>")
            Next
            Return sb.ToString
        End Function

        Public Class Section : Inherits List(Of Key)

            Private ReadOnly _sectionName As String
            ''' <summary>
            ''' Set when the section is created as an edit or a key is deleted; key edits are
            ''' tracked on the keys themselves.
            ''' </summary>
            Friend Changed As Boolean = False

            Public Sub New(sectionName As String)
                MyBase.New()
                _sectionName = sectionName
            End Sub

            Public ReadOnly Property Name As String
                Get
                    Return _sectionName
                End Get
            End Property

            Friend Function AddNew(keyName As String, Optional value As String = "") As Key
                Dim k As New Key(keyName, value)
                k.Changed = True
                Add(k)
                Return k
            End Function

            ''' <summary>
            ''' Find existing key by name, or create an empty key if missing.
            ''' Used by external "read" code.
            ''' </summary>
            Public Function Find(ByVal keyName As String) As Key
                ' A missing key is created empty and flagged, so reading it this way adds a name=
                ' line on the next Save.
                Dim existing As Key = FindExisting(keyName)
                If existing IsNot Nothing Then Return existing
                Return AddNew(keyName, "")
            End Function

            ''' <summary>
            ''' Find existing key by name, or return Nothing if it does not exist.
            ''' Does NOT modify the section or mark anything changed.
            ''' </summary>
            Public Function FindExisting(keyName As String) As Key
                For Each k As Key In Me
                    If String.Equals(k.Name, keyName, StringComparison.OrdinalIgnoreCase) Then Return k
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Goes through Find, so indexing with an absent name adds that key.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal keyName As String) As Key
                Get
                    Return Find(keyName)
                End Get
            End Property

            ''' <summary>
            ''' Public form of SetValue that always flags a new or differing value.
            ''' </summary>
            Public Function [Set](ByVal keyName As String, Optional value As String = "") As Key
                Return SetValue(keyName, value, markChanged:=True)
            End Function

            Friend Function SetValue(ByVal keyName As String, ByVal value As String, markChanged As Boolean) As Key
                ' Matching ignores case, so setting "color" on an existing "Color" updates it and
                ' keeps the name "Color".
                Dim Existing As Key = FindExisting(keyName)
                If Existing Is Nothing Then
                    Dim NewKey As New Key(keyName, value)
                    NewKey.Changed = markChanged
                    Add(NewKey)
                    Return NewKey
                End If

                ' An equal value (ordinal, case-sensitive) leaves the key unflagged. A
                ' different value goes through the Value setter, which flags the key; with
                ' markChanged False the key keeps the flag it had before.
                If String.Equals(Existing.Value, value, StringComparison.Ordinal) Then Return Existing
                Dim WasChanged As Boolean = Existing.Changed
                Existing.Value = value
                Existing.Changed = WasChanged OrElse markChanged
                Return Existing
            End Function

            Public Overrides Function ToString() As String
                Dim SB As New StringBuilder

                SB.AppendLine($"Section: {Name}")
                For Each K In Me
                    SB.AppendLine(K.ToString)
                Next

                Return SB.ToString
            End Function

            Public Class Key
                Private ReadOnly _name As String
                Private _value As String = ""
                ''' <summary>
                ''' Settings reads this to decide whether to save and clears it after a successful
                ''' save.
                ''' </summary>
                Public Changed As Boolean

                Public Sub New(ByVal keyName As String, ByVal value As String)
                    _name = keyName
                    _value = value
                End Sub

                Public ReadOnly Property Name As String
                    Get
                        Return _name
                    End Get
                End Property

                Public Property Value As String
                    Get
                        Return _value
                    End Get
                    Set(ByVal setting As String)
                        ' Any assignment flags the key, even one that repeats the current value.
                        _value = setting
                        Me.Changed = True
                    End Set
                End Property

                Public Overrides Function ToString() As String
                    Return Name & "=" & Value
                End Function
            End Class
        End Class
    End Class

#End Region

End Class
