''' <summary>
''' Maps keys to FolderTreeItem entries for one folder tree, so two trees can be matched key by key.
''' CompareTo must run first: it sets Status on both sides by comparing DateModified and counts, per
''' list, the items that would be copied out of it. SyncNewer runs CompareTo itself, while
''' ReplaceOlderFrom relies on the statuses and count left by an earlier CompareTo. Both ask for
''' confirmation, then copy only non-folder items that are marked Newer and also exist in the other
''' list.
''' </summary>
Public Class FolderTreeItemList
    Inherits System.Collections.Generic.Dictionary(Of String, FolderTreeItem)

    Private StartFolder As IO.DirectoryInfo
    ''' <summary>
    ''' Count of entries in this list that CompareTo found newer than, or missing from, the other
    ''' list.
    ''' </summary>
    Private FilesToMoveCount As Integer

    Public Sub New()
    End Sub

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property StartFolderPath() As String
        Get
            Return If(StartFolder IsNot Nothing, StartFolder.FullName, "")
        End Get
        Set(value As String)
            ' An empty or Nothing value leaves the earlier start folder in place.
            If value > "" Then
                StartFolder = New IO.DirectoryInfo(value)
            End If
        End Set
    End Property

    Public Sub CompareTo(otherList As FolderTreeItemList)
        FilesToMoveCount = 0
        otherList.FilesToMoveCount = 0
        ' Only keys in this list are visited, so entries present only in otherList keep whatever
        ' Status they had. Example: a file last written at 10:05 here and at 10:00 there becomes
        ' Newer here and Older there, and adds one to this list's count.
        For Each item As KeyValuePair(Of String, FolderTreeItem) In Me
            Dim myItem As FolderTreeItem = item.Value
            If otherList.ContainsKey(item.Key) Then
                Dim otherItem As FolderTreeItem = otherList(item.Key)
                If myItem.DateModified > otherItem.DateModified Then
                    myItem.Status = FolderTreeItem.StatusTypes.Newer
                    FilesToMoveCount += 1
                    otherItem.Status = FolderTreeItem.StatusTypes.Older
                ElseIf myItem.DateModified < otherItem.DateModified Then
                    myItem.Status = FolderTreeItem.StatusTypes.Older
                    otherItem.Status = FolderTreeItem.StatusTypes.Newer
                    otherList.FilesToMoveCount += 1
                Else
                    myItem.Status = FolderTreeItem.StatusTypes.Match
                    otherItem.Status = FolderTreeItem.StatusTypes.Match
                End If
            Else
                ' Entries missing from otherList are counted as well.
                myItem.Status = FolderTreeItem.StatusTypes.NoMatch
                FilesToMoveCount += 1
            End If
        Next
    End Sub

    Private ReadOnly Property ConfirmationText(otherList As FolderTreeItemList) As String
        Get
            ' The count shown is this list's, as left by the last CompareTo.
            Return $"Are you sure you want to synchronize {StartFolderPath} with {otherList.StartFolderPath}? {FilesToMoveCount} files will be copied or overwritten."
        End Get
    End Property

    Public Sub SyncNewer(anotherList As FolderTreeItemList)
        CompareTo(anotherList)
        ' Nothing is copied unless the user answers Yes.
        Dim Result As DialogResult = MessageBox.Show(ConfirmationText(anotherList), "Synchronization Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If Result = DialogResult.Yes Then
            For Each item As KeyValuePair(Of String, FolderTreeItem) In Me
                Dim myItem As FolderTreeItem = item.Value
                ' Only entries that also exist in anotherList are copied; folders marked Newer are
                ' skipped by the IsFolder test below.
                If myItem.Status = FolderTreeItem.StatusTypes.Newer AndAlso anotherList.ContainsKey(item.Key) Then
                    Dim otherItem As FolderTreeItem = anotherList(item.Key)
                    If Not myItem.IsFolder Then
                        Try
                            ' Overwrites the counterpart path; a failure on one file is reported,
                            ' and the loop goes on with the next entry.
                            myItem.FileInfo.CopyTo(otherItem.FullName, True)
                            ' Statuses become Match only after a successful copy.
                            myItem.Status = FolderTreeItem.StatusTypes.Match
                            otherItem.Status = FolderTreeItem.StatusTypes.Match
                            MessageBox.Show($"Successfully synchronized newer file '{myItem.FullName}' over '{otherItem.FullName}'.", "Synchronization Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Catch ex As Exception
                            MessageBox.Show($"Error synchronizing file '{myItem.FullName}': {ex.Message}", "Synchronization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub ReplaceOlderFrom(anotherList As FolderTreeItemList)
        ' If either list is empty there is nothing to do, so no dialog is shown.
        If Count = 0 OrElse anotherList.Count = 0 Then Exit Sub
        Dim Result As DialogResult
        Result = MessageBox.Show(ConfirmationText(anotherList), "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If Result = DialogResult.Yes Then
            For Each item As KeyValuePair(Of String, FolderTreeItem) In Me
                Dim myItem As FolderTreeItem = item.Value
                If Not myItem.IsFolder AndAlso
                   myItem.Status = FolderTreeItem.StatusTypes.Newer AndAlso
                   anotherList.ContainsKey(item.Key) Then
                    Dim otherItem As FolderTreeItem = anotherList(item.Key)
                    Try
                        Dim targetDirectory As String = IO.Path.GetDirectoryName(otherItem.FullName)
                        ' The target folder is created first because CopyTo does not create
                        ' missing directories.
                        If Not IO.Directory.Exists(targetDirectory) Then IO.Directory.CreateDirectory(targetDirectory)
                        myItem.FileInfo.CopyTo(otherItem.FullName, True)
                        MessageBox.Show($"Synchronized {myItem.FullName} with {otherItem.FullName}", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Catch ex As Exception
                        MessageBox.Show($"Failed to synchronize {myItem.FullName}: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            Next
        End If
    End Sub

    Public Sub DeleteAll()

    End Sub

End Class
