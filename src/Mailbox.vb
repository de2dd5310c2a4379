Imports System.IO
Imports System.Security.Cryptography
Imports MimeKit

''' <summary>
''' One mailbox on disk: its folder (Root) with a folder for each basket holding the messages as
''' .eml files, its account, and its index. Every change to the stored mail goes through here,
''' under the mailbox's lock.
''' </summary>
Public Class Mailbox
    Implements IDisposable

    ''' <summary>How long a pass over the stored mail waits for another to let go of the mailbox.</summary>
    Public Shared ReadOnly Brief As TimeSpan = TimeSpan.FromSeconds(2)

    Public ReadOnly Property Account As MailAccount
    Public ReadOnly Property Index As MailIndex

    Public ReadOnly Property Root As String
        Get
            Return Account.Root
        End Get
    End Property

    Public Sub New(ByVal Whose As MailAccount)
        _Account = Whose
        _Index = New MailIndex(Whose.IndexPath, True)
    End Sub

    ''' <summary>The folder, under Root, of a basket.</summary>
    Public Shared Function FolderOf(ByVal Basket As MailBasket) As String
        Return If(Basket = MailBasket.Unknown, "Unknown Senders", Basket.ToString())
    End Function

    ''' <summary>The mailbox's lock, waited for as long as Wait (not at all by default).</summary>
    Friend Function Locked(Optional ByVal Wait As TimeSpan = Nothing) As MailLock
        Return New MailLock(Account.Id, Wait)
    End Function

    ''' <summary>
    ''' Checks the index against the disk: a card whose file is gone is no longer present, and a
    ''' message lying loose in a basket folder with no present card gets one.
    ''' </summary>
    Public Sub Reconcile()
        Dim Known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Row As MailRow In Index.All()
            If Not Row.Present OrElse Row.Path = "" Then Continue For
            If File.Exists(Path.Combine(Root, Row.Path)) Then
                Known.Add(Row.Path)
            Else
                Index.Missing(Row.Print)
            End If
        Next
        For Each Basket As MailBasket In [Enum].GetValues(GetType(MailBasket))
            Dim Folder As String = Path.Combine(Root, FolderOf(Basket))
            If Not Directory.Exists(Folder) Then Continue For
            For Each Full As String In Directory.GetFiles(Folder, "*.eml")
                Dim Relative As String = Path.Combine(FolderOf(Basket), Path.GetFileName(Full))
                If Known.Contains(Relative) Then Continue For
                Dim Heads As MailSummary = MailStore.HeadsOf(Full, Account.Host)
                If Heads Is Nothing Then Continue For
                Heads.Print = MailStore.Printed(Heads)
                Heads.Basket = Basket
                Index.Found(Heads, Relative, Hashed(Full))
            Next
        Next
    End Sub

    ''' <summary>The host's uids of the messages collected here.</summary>
    Public Function Collected() As HashSet(Of String)
        Return Index.Collected()
    End Function

    ''' <summary>Where the message with this summary's print lies, relative to Root; "" when it is not on disk.</summary>
    Public Function OnDisk(ByVal One As MailSummary) As String
        Dim Known As MailRow = Index.Row(One.Print)
        If Known Is Nothing OrElse Not Known.Present OrElse Known.Path = "" Then Return ""
        Return If(File.Exists(Path.Combine(Root, Known.Path)), Known.Path, "")
    End Function

    ''' <summary>Records a judged summary before its message is collected.</summary>
    Public Sub Noted(ByVal One As MailSummary)
        Index.Note(One)
    End Sub

    ''' <summary>
    ''' Writes the message Pull copies (its byte count, or -1 when the host has it no more) into
    ''' its basket's folder as an .eml file, hashes and reads it, and tells the index.
    ''' </summary>
    Public Function Keep(ByVal One As MailSummary, ByVal Pull As Func(Of Stream, Long)) As StoreResult
        Dim Got As New StoreResult
        Dim Unfinished As String = ""
        Try
            Dim Known As MailRow = Index.Row(One.Print)
            If Known IsNot Nothing AndAlso OnDisk(One) <> "" Then
                Got.Ok = True
                Got.Already = True
                Got.RelativePath = Known.Path
                Return Got
            End If
            If Known Is Nothing Then Index.Note(One)
            Dim Basket As MailBasket = If(Known Is Nothing, One.Basket, Known.Basket)
            Directory.CreateDirectory(Path.Combine(Root, FolderOf(Basket)))
            Dim Stamp As Date = If(One.Date > #1/1/1990#, One.Date.ToLocalTime(), Date.Now)
            Dim Relative As String = Path.Combine(FolderOf(Basket), Stamp.ToString("yyyy-MM-dd HHmmss", Globalization.CultureInfo.InvariantCulture) & " " & One.Print.Substring(0, Math.Min(12, One.Print.Length)) & ".eml")
            Dim Full As String = Path.Combine(Root, Relative)
            Unfinished = Full & MailStore.Unfinished
            Using Into As New FileStream(Unfinished, FileMode.Create, FileAccess.Write)
                Got.Bytes = Pull(Into)
            End Using
            If Got.Bytes < 0 Then
                Got.Trouble = "The host does not have this message any more."
                Return Got
            End If
            Got.Sha = Hashed(Unfinished)
            Using Doc As MimeMessage = MimeMessage.Load(Unfinished)
                Got.MessageId = If(Doc.MessageId, "")
                Got.ThreadKey = If(Doc.References.FirstOrDefault(), If(Doc.InReplyTo, Got.MessageId))
                Got.HasAttachment = Doc.Attachments.Any()
                Got.TextBody = If(Doc.TextBody, "")
            End Using
            If File.Exists(Full) Then File.Delete(Full)
            File.Move(Unfinished, Full)
            Unfinished = ""
            Got.RelativePath = Relative
            Got.Ok = True
            Index.Stored(One.Print, Relative, Got)
        Catch Ex As Exception
            Got.Ok = False
            Got.Trouble = Ex.Message
        Finally
            Try
                If Unfinished <> "" AndAlso File.Exists(Unfinished) Then File.Delete(Unfinished)
            Catch Ex As Exception
            End Try
        End Try
        Return Got
    End Function

    ''' <summary>Moves a stored message into another basket's folder. False when it is not on disk or cannot move.</summary>
    Public Function Move(ByVal Print As String, ByVal Basket As MailBasket) As Boolean
        Try
            Dim Known As MailRow = Index.Row(Print)
            If Known Is Nothing OrElse Not Known.Present OrElse Known.Path = "" Then Return False
            If Known.Basket = Basket Then Return True
            Dim Source As String = Path.Combine(Root, Known.Path)
            If Not File.Exists(Source) Then Return False
            Directory.CreateDirectory(Path.Combine(Root, FolderOf(Basket)))
            Dim Relative As String = Path.Combine(FolderOf(Basket), Path.GetFileName(Known.Path))
            File.Move(Source, Path.Combine(Root, Relative))
            Index.Filed(Print, Basket, Relative)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Friend Shared Function Hashed(ByVal FilePath As String) As String
        Using Sha As SHA256 = SHA256.Create(), Source As FileStream = File.OpenRead(FilePath)
            Return MailStore.Hex(Sha.ComputeHash(Source))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Index.Dispose()
    End Sub

End Class
