Imports System.IO

''' <summary>
''' Moves and deletes files and folders for the program and tells the listeners: Releasing
''' before the change (a player lets go of the file, synchronously), then Moved or Gone, or
''' Stayed when the change failed and the path is still where it was. Within and Rebased help
''' a listener follow a path under a moved or deleted folder.
''' </summary>
Public NotInheritable Class FileChanges

    Public Shared Event Moved(OldPath As String, NewPath As String)
    Public Shared Event Gone(FullPath As String)
    Public Shared Event Releasing(FullPath As String)
    Public Shared Event Stayed(FullPath As String)

    Private Shared Heard As Boolean = False

    ''' <summary>From the first call on, Move and Delete announce their changes.</summary>
    Public Shared Sub Listening()
        Heard = True
    End Sub

    Public Shared Function Move(OldPath As String, NewPath As String) As Boolean
        If Heard Then RaiseEvent Releasing(OldPath)
        Try
            If Directory.Exists(OldPath) Then
                Directory.Move(OldPath, NewPath)
            Else
                File.Move(OldPath, NewPath)
            End If
        Catch Ex As Exception
            If Heard Then RaiseEvent Stayed(OldPath)
            Return False
        End Try
        If Heard Then RaiseEvent Moved(OldPath, NewPath)
        Return True
    End Function

    Public Shared Function Delete(FullPath As String) As Boolean
        If Heard Then RaiseEvent Releasing(FullPath)
        Try
            If Directory.Exists(FullPath) Then
                Directory.Delete(FullPath, True)
            Else
                File.Delete(FullPath)
            End If
        Catch Ex As Exception
            If Heard Then RaiseEvent Stayed(FullPath)
            Return False
        End Try
        If Heard Then RaiseEvent Gone(FullPath)
        Return True
    End Function

    ''' <summary>True when the path is the root itself or lies under it.</summary>
    Public Shared Function Within(FullPath As String, Root As String) As Boolean
        If String.IsNullOrEmpty(FullPath) OrElse String.IsNullOrEmpty(Root) Then Return False
        Dim Base = Root.TrimEnd(Path.DirectorySeparatorChar)
        Return String.Equals(FullPath, Base, StringComparison.OrdinalIgnoreCase) OrElse
               FullPath.StartsWith(Base & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The path moved from under OldRoot to the same place under NewRoot.</summary>
    Public Shared Function Rebased(FullPath As String, OldRoot As String, NewRoot As String) As String
        If Not Within(FullPath, OldRoot) Then Return FullPath
        Return NewRoot.TrimEnd(Path.DirectorySeparatorChar) & FullPath.Substring(OldRoot.TrimEnd(Path.DirectorySeparatorChar).Length)
    End Function
End Class
