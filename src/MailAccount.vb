''' <summary>
''' Represents one mail account whose settings live in a marker INI file inside the account's
''' folder. The marker's presence is what marks a folder as an account. Read fills the properties
''' from that file, using defaults for missing or unparsable values, and Save writes every property
''' back. The index and log files go in a per-user local application data folder named by Id, while
''' the allowlist and spam files stay in the account folder. The password is kept through
''' Credentials under a key built from Id, so Id must be settled before any credential call.
''' </summary>
Public Class MailAccount
    Public Const MarkerName As String = "Zenratro Mailbox.ini"
    Public Const JournalName As String = "Zenratro Mailbox.flags"

    ''' <summary>
    ''' Returns an empty string when combining fails, for example on a null folder path, which
    ''' TransportOf and Read then treat as no marker.
    ''' </summary>
    Public Shared Function MarkerIn(ByVal FolderPath As String) As String
        Try
            Return System.IO.Path.Combine(FolderPath, MarkerName)
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A blank path or any file-system error counts as not an account rather than raising.
    ''' </summary>
    Public Shared Function Marks(ByVal FolderPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(FolderPath) Then Return False
            Return System.IO.File.Exists(MarkerIn(FolderPath))
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public Const PopTransport As String = "POP"
    Public Const GmailTransport As String = "Gmail"

    Private Const MailboxSection As String = "Mailbox"
    Private Const ServerSection As String = "Server"
    Private Const CollectionSection As String = "Collection"
    Private Const WatchSection As String = "SpamWatch"

    ''' <summary>
    ''' Returns the canonical constant spelling whatever the stored casing, so "gmail" comes back as
    ''' GmailTransport. A missing file or an unrecognised value yields "", unlike Read, which falls
    ''' back to POP.
    ''' </summary>
    Public Shared Function TransportOf(ByVal FolderPath As String) As String
        Try
            Dim Path As String = MarkerIn(FolderPath)
            If Path = "" OrElse Not System.IO.File.Exists(Path) Then Return ""
            Dim Ini As New IniFile(Path)
            Dim Said As String = Ini(MailboxSection, "Transport").Trim
            If Said.Equals(GmailTransport, StringComparison.OrdinalIgnoreCase) Then Return GmailTransport
            If Said.Equals(PopTransport, StringComparison.OrdinalIgnoreCase) Then Return PopTransport
            Return ""
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no marker or when anything throws while loading. Numeric keys
    ''' that are missing or unparsable take the defaults passed to Numbered.
    ''' </summary>
    Public Shared Function Read(ByVal FolderPath As String) As MailAccount
        Try
            Dim Path As String = MarkerIn(FolderPath)
            If Path = "" OrElse Not System.IO.File.Exists(Path) Then Return Nothing
            Dim Ini As New IniFile(Path)
            Dim Account As New MailAccount(FolderPath) With {
                .Id = Ini(MailboxSection, "Id"),
                .Transport = Ini(MailboxSection, "Transport"),
                .Address = Ini(MailboxSection, "Address"),
                .DisplayName = Ini(MailboxSection, "DisplayName"),
                .Machine = Ini(MailboxSection, "Machine"),
                .Host = Ini(ServerSection, "Host"),
                .Ssl = Ini.BoolValue(ServerSection, "Ssl", True),
                .Username = Ini(ServerSection, "Username"),
                .SmtpHost = Ini(ServerSection, "SmtpHost"),
                .SmtpSecurity = Ini.ValueOr(ServerSection, "SmtpSecurity", "StartTls"),
                .GraceDays = Numbered(Ini(CollectionSection, "GraceDays"), 14),
                .SweepBatch = Numbered(Ini(CollectionSection, "SweepBatch"), 50)
            }
            Account.Port = Numbered(Ini(ServerSection, "Port"), 995)
            Account.SmtpPort = Numbered(Ini(ServerSection, "SmtpPort"), 587)
            ' These flags are off only when the stored text is exactly "False" in any casing, so a
            ' missing key, "0" or "no" leaves them on.
            Account.LeaveOnServer = Not Ini(CollectionSection, "LeaveOnServer").Equals("False", StringComparison.OrdinalIgnoreCase)
            Account.SpamSelf = Not Ini(WatchSection, "SelfIsSpam").Equals("False", StringComparison.OrdinalIgnoreCase)
            Account.SpamBitcoin = Not Ini(WatchSection, "CountBitcoin").Equals("False", StringComparison.OrdinalIgnoreCase)
            Account.SpamAge = Not Ini(WatchSection, "LookUpAge").Equals("False", StringComparison.OrdinalIgnoreCase)
            Account.SpamFeeds = Not Ini(WatchSection, "CheckFeeds").Equals("False", StringComparison.OrdinalIgnoreCase)
            ' This flag accepts a wider set of off words and trims first, so " off " or "0" turns
            ' it off here but would not turn off the flags above.
            Account.NewsletterReplace = Not (New String() {"False", "No", "Off", "0"}).Contains(Ini(WatchSection, "ReplaceNewsletters").Trim, StringComparer.OrdinalIgnoreCase)
            Dim KeepDays As Integer = Numbered(Ini(WatchSection, "KeepSpamDays"), 30)
            ' A negative value falls back to 30 and large values are capped, so -2 becomes 30 and
            ' 5000 becomes 3650.
            Account.SpamKeepDays = If(KeepDays < 0, 30, Math.Min(3650, KeepDays))
            ' An Id generated here is not written until Save runs, so two Reads before a Save give
            ' different Ids and therefore different index, log and credential keys.
            If Account.Id = "" Then Account.Id = Fresh()
            If Account.Transport = "" Then Account.Transport = PopTransport
            Return Account
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when there is no root folder or when anything throws. Otherwise it creates the
    ''' folder if needed and rewrites every key, plus a Schema value of "1".
    ''' </summary>
    Public Function Save() As Boolean
        Try
            If Root = "" Then Return False
            ' Fixing the Id before writing keeps IndexPath, LogPath and Purpose the same on every
            ' later Read.
            If Id = "" Then Id = Fresh()
            System.IO.Directory.CreateDirectory(Root)
            Dim Ini As New IniFile(MarkerIn(Root))
            Ini(MailboxSection, "Id") = Id
            Ini(MailboxSection, "Transport") = Transport
            Ini(MailboxSection, "Address") = Address
            Ini(MailboxSection, "DisplayName") = DisplayName
            Ini(MailboxSection, "Machine") = Machine
            Ini(MailboxSection, "Schema") = "1"
            Ini(ServerSection, "Host") = Host
            Ini(ServerSection, "Port") = Port.ToString
            Ini(ServerSection, "Ssl") = Ssl.ToString
            Ini(ServerSection, "Username") = Username
            Ini(ServerSection, "SmtpHost") = SmtpHost
            Ini(ServerSection, "SmtpPort") = SmtpPort.ToString
            Ini(ServerSection, "SmtpSecurity") = SmtpSecurity
            Ini(CollectionSection, "LeaveOnServer") = LeaveOnServer.ToString
            Ini(CollectionSection, "GraceDays") = GraceDays.ToString
            Ini(CollectionSection, "SweepBatch") = SweepBatch.ToString
            Ini(WatchSection, "SelfIsSpam") = SpamSelf.ToString
            Ini(WatchSection, "CountBitcoin") = SpamBitcoin.ToString
            ' Written within 0 to 3650, so a negative value is stored as 0, not the 30 that Read
            ' would substitute.
            Ini(WatchSection, "KeepSpamDays") = Math.Max(0, Math.Min(3650, SpamKeepDays)).ToString
            Ini(WatchSection, "LookUpAge") = SpamAge.ToString
            Ini(WatchSection, "CheckFeeds") = SpamFeeds.ToString
            Ini(WatchSection, "ReplaceNewsletters") = NewsletterReplace.ToString
            Return Ini.Save(False)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property IndexPath As String
        Get
            ' Each access goes through Aside, which also creates the shared folder.
            Return System.IO.Path.Combine(Aside(), Id & ".db")
        End Get
    End Property

    Public ReadOnly Property AllowlistPath As String
        Get
            Return System.IO.Path.Combine(Root, "Zenratro Allowlist.ini")
        End Get
    End Property

    Public ReadOnly Property SpamPath As String
        Get
            Return System.IO.Path.Combine(Root, "Zenratro Spam.ini")
        End Get
    End Property

    Public ReadOnly Property LogPath As String
        Get
            Return System.IO.Path.Combine(Aside(), Id & ".log")
        End Get
    End Property

    ''' <summary>
    ''' This is the single credential key used by Secret, Remember, SignedIn and SignOut. Changing
    ''' Id points them at a different key, so a password kept under the old Id is no longer found.
    ''' </summary>
    Public ReadOnly Property Purpose As String
        Get
            Return "Mail_" & Id
        End Get
    End Property

    Public Function Secret() As String
        Return Credentials.Recall(Purpose)
    End Function

    Public Function Remember(ByVal Password As String) As Boolean
        Return Credentials.Keep(Purpose, Password)
    End Function

    Public Function SignedIn() As Boolean
        ' An empty Id always reports signed out, whatever Credentials holds.
        Return Id <> "" AndAlso Credentials.Holds(Purpose)
    End Function

    Public Function SignOut() As Boolean
        Return Credentials.Forget(Purpose)
    End Function

    ''' <summary>
    ''' Returns Nothing for Gmail or any other non-POP transport. The password is fetched from
    ''' Credentials each time a port is opened.
    ''' </summary>
    Public Function Opened() As IMailPort
        If Not Transport.Equals(PopTransport, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return New Pop3Transport(New Pop3Service With {
            .Host = Host, .Port = Port, .UseSsl = Ssl, .Username = Username, .Password = Secret()})
    End Function

    ''' <summary>
    ''' Set only by the constructor, which turns a null folder into "".
    ''' </summary>
    Public ReadOnly Property Root As String = ""
    Public Property Id As String = ""
    Public Property Transport As String = PopTransport
    Public Property Address As String = ""
    Public Property DisplayName As String = ""
    Public Property Machine As String = ""
    Public Property Host As String = ""
    Public Property Port As Integer = 995
    Public Property Ssl As Boolean = True
    Public Property Username As String = ""
    Public Property SmtpHost As String = ""
    Public Property SmtpPort As Integer = 587
    Public Property SmtpSecurity As String = "StartTls"
    Public Property LeaveOnServer As Boolean = True
    Public Property GraceDays As Integer = 14
    Public Property SweepBatch As Integer = 50
    Public Property SpamSelf As Boolean = True
    Public Property SpamBitcoin As Boolean = True
    Public Property SpamKeepDays As Integer = 30
    Public Property SpamAge As Boolean = True
    Public Property SpamFeeds As Boolean = True
    Public Property NewsletterReplace As Boolean = True

    Public Sub New(ByVal FolderPath As String)
        _Root = If(FolderPath, "")
    End Sub

    ''' <summary>
    ''' Takes the first 16 of the 32 hex digits that the "N" format of a new GUID produces.
    ''' </summary>
    Public Shared Function Fresh() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 16)
    End Function

    Public Function Mine(ByVal Said As String) As Boolean
        Dim Line As String = (If(Said, "")).Trim.Trim("<"c, ">"c).Trim
        If Line = "" Then Return False
        If Address <> "" AndAlso Address.Trim.Equals(Line, StringComparison.OrdinalIgnoreCase) Then Return True
        If Username.Contains("@"c) AndAlso Username.Trim.Equals(Line, StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Errors while creating the folder are ignored, and the path is returned anyway.
    ''' </summary>
    Private Shared Function Aside() As String
        Dim Path As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "Desktop Minder", "Mail")
        Try
            System.IO.Directory.CreateDirectory(Path)
        Catch Ex As Exception
        End Try
        Return Path
    End Function

    ''' <summary>
    ''' Integer.TryParse fails on blank or non-numeric text, so "" or "abc" gives the fallback,
    ''' while "-5" parses and is returned as is.
    ''' </summary>
    Private Shared Function Numbered(ByVal Said As String, ByVal Fallback As Integer) As Integer
        Dim Out As Integer
        If Integer.TryParse(Said, Out) Then Return Out
        Return Fallback
    End Function

    ''' <summary>
    ''' A blank Machine means any computer may use the account. Otherwise the name must equal the
    ''' current computer name, ignoring case.
    ''' </summary>
    Public Function Ours() As Boolean
        If Machine = "" Then Return True
        Return Machine.Equals(System.Environment.MachineName, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
