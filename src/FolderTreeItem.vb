''' <summary>
''' Wraps one file or one folder on disk and exposes its names, timestamps and a comparison Status,
''' which FolderTreeItemList.CompareTo sets. The kind of entry is fixed when the item is built, so
''' IsFolder, BaseName and Extension reflect the constructor used, not a later change on disk.
''' Replace copies this entry onto another item's path, recursing through folders with
''' CopyDirectoryRecursive, and Delete removes the wrapped entry.
''' </summary>
Public Class FolderTreeItem
    Private ReadOnly Info As IO.FileSystemInfo

    Public Property Status As StatusTypes = StatusTypes.NoMatch

    Public Sub New(pathname As String)
        ' A folder is checked first; a path that is neither an existing folder nor an existing
        ' file throws ArgumentException.
        If IO.Directory.Exists(pathname) Then
            Info = New IO.DirectoryInfo(pathname)
        ElseIf IO.File.Exists(pathname) Then
            Info = New IO.FileInfo(pathname)
        Else
            Throw New ArgumentException("Path does not exist.")
        End If
    End Sub

    Public Sub New(aFile As IO.FileInfo)
        Info = aFile
    End Sub

    Public Sub New(aFolder As IO.DirectoryInfo)
        Info = aFolder
    End Sub

    ''' <summary>
    ''' Only valid for a file item; on a folder the cast throws InvalidCastException, so test
    ''' IsFolder first, as Replace does.
    ''' </summary>
    Public ReadOnly Property FileInfo() As IO.FileInfo
        Get
            Return CType(Info, IO.FileInfo)
        End Get
    End Property

    Public ReadOnly Property DirectoryInfo() As IO.DirectoryInfo
        Get
            Return CType(Info, IO.DirectoryInfo)
        End Get
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return Info IsNot Nothing AndAlso TypeOf (Info) Is IO.DirectoryInfo
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return Info.FullName
        End Get
    End Property

    Public ReadOnly Property BaseName() As String
        Get
            ' For a file named report.v2.txt this gives report.v2 and Extension gives .txt; a
            ' folder keeps its whole name even if it contains a dot, and its Extension is empty.
            Return If(TypeOf Info Is IO.DirectoryInfo, Info.Name, IO.Path.GetFileNameWithoutExtension(Info.Name))
        End Get
    End Property

    Public ReadOnly Property Extension() As String
        Get
            Return If(TypeOf (Info) Is IO.FileInfo, Info.Extension, "")
        End Get
    End Property

    Public ReadOnly Property DateCreated As Date
        Get
            Return Info.CreationTime
        End Get
    End Property

    Public ReadOnly Property DateModified() As Date
        Get
            Return Info.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property DateAccessed() As Date
        Get
            Return Info.LastAccessTime
        End Get
    End Property

    Public ReadOnly Property DateOldest() As Date
        Get
            Return {DateCreated, DateModified, DateAccessed}.Min
        End Get
    End Property

    ''' <summary>
    ''' Copies this entry onto aDestination's path: a file onto a file overwrites it, a file onto a
    ''' folder lands inside that folder under its own name, a folder onto a folder merges
    ''' recursively, and a folder onto a file throws IOException. Missing target folders are created
    ''' first.
    ''' </summary>
    Public Sub Replace(aDestination As FolderTreeItem)
        If aDestination Is Nothing Then
            Throw New ArgumentNullException(NameOf(aDestination))
        End If

        Dim SourceIsFolder As Boolean = IsFolder
        Dim DestIsFolder As Boolean = aDestination.IsFolder

        If Not SourceIsFolder AndAlso Not DestIsFolder Then
            Dim dir = IO.Path.GetDirectoryName(aDestination.FullName)
            If Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If
            FileInfo.CopyTo(aDestination.FullName, True)
        ElseIf Not SourceIsFolder AndAlso DestIsFolder Then
            Dim targetPath = IO.Path.Combine(aDestination.FullName, IO.Path.GetFileName(FullName))
            If Not IO.Directory.Exists(aDestination.FullName) Then
                IO.Directory.CreateDirectory(aDestination.FullName)
            End If
            FileInfo.CopyTo(targetPath, True)
        ElseIf SourceIsFolder AndAlso Not DestIsFolder Then
            Throw New IO.IOException($"Cannot replace file '{aDestination.FullName}' with directory '{FullName}'.")
        Else
            If Not IO.Directory.Exists(aDestination.FullName) Then
                IO.Directory.CreateDirectory(aDestination.FullName)
            End If
            ' Files already in the destination but not in the source are kept; same-named files
            ' are overwritten.
            CopyDirectoryRecursive(DirectoryInfo, New IO.DirectoryInfo(aDestination.FullName))
        End If
    End Sub
    Private Shared Sub CopyDirectoryRecursive(source As IO.DirectoryInfo, destination As IO.DirectoryInfo)
        If Not destination.Exists Then
            destination.Create()
            ' Attributes are copied only for folders this method creates, not for ones that
            ' already existed.
            destination.Attributes = source.Attributes
        End If

        ' The files of each level are copied before its subfolders are entered.
        For Each file As IO.FileInfo In source.GetFiles()
            Dim targetFilePath As String = IO.Path.Combine(destination.FullName, file.Name)
            file.CopyTo(targetFilePath, True)
        Next

        For Each subDir As IO.DirectoryInfo In source.GetDirectories()
            Dim nextTargetDir As New IO.DirectoryInfo(IO.Path.Combine(destination.FullName, subDir.Name))
            CopyDirectoryRecursive(subDir, nextTargetDir)
        Next
    End Sub

    Public Sub Delete()
        ' On a DirectoryInfo this is the non-recursive Delete, which throws IOException when the
        ' folder is not empty.
        Info.Delete()
    End Sub

    ''' <summary>
    ''' Newer and Older describe this item against its counterpart with the same key in the other
    ''' list.
    ''' </summary>
    Public Enum StatusTypes
        NoMatch = 0
        Match = 1
        Newer = 2
        Older = 3
    End Enum
End Class
