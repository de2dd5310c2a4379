Public Class Pop3Transport
    Implements IMailPort   ' A port over POP3, which keeps messages by number rather than UID
    Private ReadOnly Service As Pop3Service        ' Reaches the host

    Public Sub New(NewService As Pop3Service)
        ' Given Nothing, a service with default settings is made
        Service = If(NewService, New Pop3Service())   ' Use what is given
    End Sub

    Public ReadOnly Property Name As String Implements IMailPort.Name
        Get
            Return Service.Host
        End Get
    End Property

    Public ReadOnly Property IsConfigured As Boolean Implements IMailPort.IsConfigured
        Get
            Return Service.IsConfigured
        End Get
    End Property

    ' A POP3 deletion marks messages and leaves them in place until the session ends, so a host that refuses to
    ' delete the right way is caught in a test, instead of showing a message count that never goes down. Google is
    ' the cause that had this decided for it, and known now

    Public ReadOnly Property CanDelete As Boolean Implements IMailPort.CanDelete
        Get
            ' False for any Google mail host, so deletes are not offered there
            Return Not Googles(Service.Host)
        End Get
    End Property
    Public Shared Function Googles(Host As String) As Boolean
        ' Example: " POP.Gmail.com. " becomes "pop.gmail.com", and Nothing becomes an empty name
        ' that matches neither
        Dim Name As String = If(Host, "").Trim().TrimEnd("."c).ToLowerInvariant ' The host, ending in a dot made no other host
        ' The leading dot in each ending keeps a name like "notgmail.com" from counting
        Return Name = "gmail.com" OrElse Name.EndsWith(".gmail.com", StringComparison.Ordinal) OrElse
               Name = "googlemail.com" OrElse Name.EndsWith(".googlemail.com", StringComparison.Ordinal) ' Two names, and their parts
    End Function

    Public Function HasUids() As Boolean Implements IMailPort.HasUids
        Return Service.HasUids()                            ' Only a UIDL-supporting host names each message
    End Function

    Public Function Session() As IDisposable Implements IMailPort.Session
        Return Service.Session()                            ' Sends a close at the end
    End Function

    Public Function Listing() As List(Of String) Implements IMailPort.Listing
        Dim Now As HashSet(Of String) = Service.CurrentUids()  ' Asks the host again for what it holds
        ' A new list each call, so the caller may change it without touching the service's set
        Return If(Now Is Nothing, New List(Of String)(), Now.ToList())  ' A list, and an empty one on no answer
    End Function

    Public Function Uids() As HashSet(Of String) Implements IMailPort.Uids
        ' Unlike Listing, a Nothing from the service is passed on as it is
        Return Service.CurrentUids()                        ' The UIDs from the last listing
    End Function

    Public Function HostCount() As Integer Implements IMailPort.HostCount
        Return Service.HostCount()                          ' How many the host said, as it last agreed
    End Function

    Public Function Identify(Uid As String) As MailSummary Implements IMailPort.Identify
        Return Service.Identify(Uid)                        ' Reads the sender, subject and date
    End Function

    Public Function Mark(Uid As String) As Boolean Implements IMailPort.Mark
        Return Service.Mark(Uid)                            ' Saves the UID as seen, and tells whether it is used again
    End Function

    Public Sub Abandon() Implements IMailPort.Abandon
        Service.Abandon()                                   ' Drops a message that will not read, saving it as tried
    End Sub

    Public Function Summaries(Known As ICollection(Of String)) As List(Of MailSummary) Implements IMailPort.Summaries
        Return Service.FetchSummaries(Known)                ' Fetches only the headers of the messages not in kept already
    End Function

    Public ReadOnly Property Unreadable As Integer Implements IMailPort.Unreadable
        Get
            Return Service.Unreadable                       ' How many could not be read in the last pass
        End Get
    End Property

    Public Function Collect(Uid As String, Into As IO.Stream) As Long Implements IMailPort.Collect
        Return Service.Collect(Uid, Into)                   ' Writes a message into a stream, returning the bytes written
    End Function

    Public Function Remove(Uids As IEnumerable(Of String)) As DeleteReport Implements IMailPort.Remove
        Return Service.DeleteMessages(Uids)                 ' Marks them deleted and flushes them in one pass, so the host sees them out
    End Function
End Class
