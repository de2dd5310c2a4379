Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports MimeKit
Imports MimeKit.Utils

''' <summary>
''' What the mail code knows of a message from its headers alone: its print (the fingerprint
''' that finds it again on disk), its summary, and the verdict the user's own host wrote on it.
''' </summary>
Public NotInheritable Class MailStore

    Private Sub New()
    End Sub

    ''' <summary>The ending of a message still being written; a stored message ends in .eml.</summary>
    Friend Const Unfinished As String = ".part"

    ''' <summary>Clears away the half-written files an interrupted check left, once they are an hour old.</summary>
    Public Shared Sub Tidy(Root As String)
        If String.IsNullOrWhiteSpace(Root) OrElse Not Directory.Exists(Root) Then Return
        For Each Left As String In Directory.GetFiles(Root, "*" & Unfinished, SearchOption.AllDirectories)
            Try
                If File.GetLastWriteTime(Left) < Date.Now.AddHours(-1) Then File.Delete(Left)
            Catch Ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A stable print: from the Message-ID when there is one, else from sender, subject, date and
    ''' recipients; Salt (a uid) tells apart two messages whose headers are the same.
    ''' </summary>
    Public Shared Function Printed(Summary As MailSummary, Optional Salt As String = "") As String
        Dim Said As String
        If Summary.MessageId <> "" Then
            Said = "id|" & Summary.MessageId.Trim().ToLowerInvariant()
        Else
            Said = "heads|" & Summary.FromAddress.ToLowerInvariant() & "|" & Summary.Subject & "|" & Summary.Date.ToUniversalTime().Ticks.ToString() & "|" & Summary.ToLine
        End If
        If Not String.IsNullOrEmpty(Salt) Then Said &= "|" & Salt
        Using Sha As SHA256 = SHA256.Create()
            Return Hex(Sha.ComputeHash(Encoding.UTF8.GetBytes(Said))).Substring(0, 32)
        End Using
    End Function

    Friend Shared Function Hex(Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", "").ToLowerInvariant()
    End Function

    ''' <summary>Fills the summary from the headers; its Verdict is the Authentication-Results the trusted host wrote.</summary>
    Public Shared Sub Described(Headers As HeaderList, Summary As MailSummary, TrustedHost As String)
        Summary.MessageId = If(Headers(HeaderId.MessageId), "").Trim().Trim("<"c, ">"c).Trim()
        Dim From As InternetAddressList = Nothing
        If InternetAddressList.TryParse(If(Headers(HeaderId.From), ""), From) Then
            Dim First As MailboxAddress = From.Mailboxes.FirstOrDefault()
            If First IsNot Nothing Then
                Summary.FromAddress = If(First.Address, "").Trim()
                Summary.FromName = If(First.Name, "").Trim()
            End If
        End If
        Summary.Subject = If(Headers(HeaderId.Subject), "").Trim()
        If Summary.ToLine = "" Then Summary.ToLine = If(Headers(HeaderId.To), "")
        If Summary.CcLine = "" Then Summary.CcLine = If(Headers(HeaderId.Cc), "")
        Dim Stamp As DateTimeOffset
        If DateUtils.TryParse(If(Headers(HeaderId.Date), ""), Stamp) Then Summary.Date = Stamp.UtcDateTime
        Dim Precedence As String = If(Headers(HeaderId.Precedence), "").Trim().ToLowerInvariant()
        Summary.Bulk = Headers.Contains(HeaderId.ListUnsubscribe) OrElse Headers.Contains(HeaderId.ListId) OrElse
            Precedence = "bulk" OrElse Precedence = "list" OrElse Precedence = "junk"
        Summary.Verdict = ""
        Dim Trusted As String = If(TrustedHost, "").Trim().TrimEnd("."c).ToLowerInvariant()
        If Trusted = "" Then Return
        ' The topmost header is the last one written on the way in: the host's own.
        For Each Head As Header In Headers
            If Head.Id <> HeaderId.AuthenticationResults Then Continue For
            Dim Said As String = If(Head.Value, "").Trim()
            Dim Cut As Integer = Said.IndexOf(";"c)
            Dim Writer As String = If(Cut < 0, Said, Said.Substring(0, Cut)).Trim().ToLowerInvariant()
            If Writer.Contains(" ") Then Writer = Writer.Substring(0, Writer.IndexOf(" "c))
            If Vouches(Writer, Trusted) Then
                Summary.Verdict = Said
                Return
            End If
        Next
    End Sub

    ''' <summary>True when the header's writer is the host or a machine of the host's own domain.</summary>
    Private Shared Function Vouches(Writer As String, Host As String) As Boolean
        If Writer = "" Then Return False
        Dim Parts As String() = Host.Split("."c)
        Dim Domain As String = If(Parts.Length >= 3, String.Join(".", Parts.Skip(1)), Host)
        Return Writer = Host OrElse Writer = Domain OrElse Writer.EndsWith("." & Domain, StringComparison.Ordinal)
    End Function

    ''' <summary>The summary of a stored message from its headers; Nothing when it cannot be read.</summary>
    Public Shared Function HeadsOf(FilePath As String, Host As String) As MailSummary
        Try
            Dim Headers As HeaderList = HeaderList.Load(FilePath)
            Dim Summary As New MailSummary With {.Bytes = New FileInfo(FilePath).Length, .Received = File.GetLastWriteTime(FilePath)}
            Described(Headers, Summary, Host)
            Return Summary
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The verdict the host wrote on a stored message; "" when none or unreadable.</summary>
    Public Shared Function VerdictOf(FilePath As String, Host As String) As String
        Dim Heads As MailSummary = HeadsOf(FilePath, Host)
        Return If(Heads Is Nothing, "", Heads.Verdict)
    End Function

End Class
