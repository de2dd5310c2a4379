' A TreeView that, when StartFolderPath is set at run time, rebuilds its nodes from that folder
' and fills Items with one FolderTreeItem per subfolder and file beneath it. Nodes carry their
' DirectoryInfo or FileInfo in Tag. Items keys come from SuperFiles.RelativePath against the start
' folder, so an entry can be matched with the same key in another tree's Items.
Imports System.ComponentModel
Imports System.Linq

Public Class FolderTreeView
    Inherits TreeView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private ReadOnly _items As New FolderTreeItemList

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items() As FolderTreeItemList
        Get
            Return _items
        End Get
    End Property

    Public Event StartFolderPathChanged As EventHandler

    Private _startFolderPath As String = String.Empty

    <Category("Data")>
    <Description("Root folder that the tree will display.")>
    <DefaultValue("")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property StartFolderPath() As String
        Get
            Return _startFolderPath
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            ' The field is set before LoadTreeView because item keys are built from
            ' StartFolderPath during loading; _items also receives the path for its confirmation
            ' text.
            _startFolderPath = value
            _items.StartFolderPath = _startFolderPath
            ' In the designer only the value is stored; the folder is read only at run time.
            If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
                RaiseEvent StartFolderPathChanged(Me, EventArgs.Empty)
            Else
                Using New Busy()
                    LoadTreeView(value)
                End Using
                RaiseEvent StartFolderPathChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Designer convention methods: the value is written to designer code only when it is
    ''' non-empty, and Reset sets it empty, which clears the tree at run time.
    ''' </summary>
    Private Function ShouldSerializeStartFolderPath() As Boolean
        Return Not String.IsNullOrEmpty(_startFolderPath)
    End Function

    Private Sub ResetStartFolderPath()
        StartFolderPath = String.Empty
    End Sub

    Private Sub LoadTreeView(ByVal aFolderPath As String)
        Nodes.Clear()
        ' Both are emptied even when the new path does not exist.
        _items.Clear()

        If IO.Directory.Exists(aFolderPath) Then
            Dim rootDir As New IO.DirectoryInfo(aFolderPath)
            Dim rootNode As TreeNode
            rootNode = New TreeNode(rootDir.Name) With {.Tag = rootDir}
            Nodes.Add(rootNode)
            LoadSubDirectoriesAndFiles(rootNode, rootDir)

        End If

        If Nodes.Count > 0 Then
            Nodes(0).Expand()
        End If
    End Sub

    Private Sub LoadSubDirectoriesAndFiles(ByVal parentNode As TreeNode,
    ByVal parentDir As IO.DirectoryInfo)

        Dim subDir As IO.DirectoryInfo
        Dim childNode As TreeNode

        For Each subDir In parentDir.GetDirectories
            ' Dictionary.Add throws ArgumentException if RelativePath yields the same key twice.
            ' Each folder is added before its contents.
            _items.Add(SuperFiles.RelativePath(subDir, StartFolderPath), New FolderTreeItem(subDir))
            childNode = New TreeNode(subDir.Name) With {.Tag = subDir}
            parentNode.Nodes.Add(childNode)
            ' Only subfolders are guarded; an unreadable start folder lets the exception escape
            ' the setter.
            Try
                LoadSubDirectoriesAndFiles(childNode, subDir)
            Catch ex As UnauthorizedAccessException
                ' A subfolder the user may not read is listed with no contents.
            End Try
        Next

        For Each aFile In parentDir.GetFiles()
            _items.Add(SuperFiles.RelativePath(aFile, StartFolderPath), New FolderTreeItem(aFile))
            childNode = New TreeNode(aFile.Name) With {.Tag = aFile}
            parentNode.Nodes.Add(childNode)
        Next

    End Sub
End Class
