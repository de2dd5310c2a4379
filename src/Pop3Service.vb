Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit
Imports System.IO

''' <summary>
''' Speaks POP3 with MailKit: lists, summarizes, downloads and deletes a
''' client's messages on a POP3 server, either one connection per call or over
''' a connection held by a session.
''' </summary>
Public Class Pop3Service

    Public Property Host As String = ""
    ''' <summary>
    ''' 995 is the usual port for POP3 wrapped in TLS, matching UseSsl's default.
    ''' </summary>
    Public Property Port As Integer = 995

    ''' <summary>True (default) for an SSL/TLS wrapped connection from the start.</summary>
    ''' <remarks>When False, TLS is used where the server offers it.</remarks>
    Public Property UseSsl As Boolean = True
    Public Property Username As String = ""
    Public Property Password As String = ""

    Public ReadOnly Property IsConfigured As Boolean
        Get
            ' Password and port are not part of this check.
            Return Host.Length > 0 AndAlso Username.Length > 0
        End Get
    End Property

    ''' <summary>Records the conversation with the server; Nothing for no logging.</summary>
    ''' <remarks>Secrets are redacted in the record.</remarks>
    Public Property Transcript As Stream = Nothing

    ''' <summary>The client kept while a Session is open; Nothing otherwise.</summary>
    Private Held As Pop3Client = Nothing

    ''' <summary>The held client's message UIDs, in message order.</summary>
    Private HeldUids As IList(Of String) = Nothing

    ''' <summary>Unreadable messages in a row after which a fetch gives up.</summary>
    Private Const GivingUp As Integer = 5

    ''' <summary>Open one connection and hold it until the returned session is disposed.</summary>
    ''' <remarks>Always dispose of a session, so the connection is closed when done.</remarks>
    Public Function Session() As IDisposable
        ' Any earlier held client is closed first, so only one connection is ever held.
        Release()
        Held = Connected()
        ' Places used by Mark, Identify and Collect come from this listing, made once per
        ' connection.
        HeldUids = ListedUids(Held)
        Return New Hold(Me)
    End Function

    ''' <summary>The server's UIDs for its messages, in message order; Nothing when the server names them not.</summary>
    Private Shared Function ListedUids(Client As Pop3Client) As IList(Of String)
        ' Without UIDL this is Nothing, and every PlaceOf lookup then gives -1.
        Return If(Client.Capabilities.HasFlag(Pop3Capabilities.UIDL),
            Client.GetMessageUids(), Nothing)
    End Function

    ''' <summary>Disconnect the held client, quietly.</summary>
    Private Sub Release()
        ' Held is cleared before disconnecting, so a failing disconnect still leaves no held
        ' client.
        Dim Client As Pop3Client = Held
        Held = Nothing
        HeldUids = Nothing
        If Client Is Nothing Then Return
        Try
            ' Disconnect(True) sends QUIT, which commits any deletion marks.
            If Client.IsConnected Then Client.Disconnect(True)
        Catch ex As Exception
            ' A client that fails to disconnect is left to itself.
        End Try
        Try
            Client.Dispose()
        Catch ex As Exception
            ' A client that fails to dispose is left to itself.
        End Try
    End Sub

    ''' <summary>A held client that has lost its connection is opened anew.</summary>
    Private Sub Reopen()
        ' After a drop the marks made on the lost connection are gone, and a fresh listing
        ' replaces HeldUids.
        If Held IsNot Nothing AndAlso Held.IsConnected Then Return
        Release()
        Held = Connected()
        HeldUids = ListedUids(Held)
    End Sub

    ''' <summary>Tell whether the server names its messages by UID.</summary>
    Public Function HasUids() As Boolean
        ' Each call connects and logs in anew.
        Using Client As Pop3Client = Connected()
            Dim Named As Boolean = Client.Capabilities.HasFlag(Pop3Capabilities.UIDL)
            Client.Disconnect(True)
            Return Named
        End Using
    End Function

    ''' <summary>The server's set of UIDs for what it holds now, or Nothing when it names none.</summary>
    Public Function CurrentUids() As HashSet(Of String)
        If Held IsNot Nothing Then
            Reopen()
            ' HeldUids is the listing taken when the session opened or last reopened.
            Return AsSet(HeldUids)
        Else
            Using Client As Pop3Client = Connected()
                Dim Now As HashSet(Of String) = AsSet(ListedUids(Client))
                Client.Disconnect(True)
                Return Now
            End Using
        End If
    End Function

    ''' <summary>A list of UIDs as a set; Nothing when the server names none.</summary>
    Private Shared Function AsSet(Uids As IList(Of String)) As HashSet(Of String)
        If Uids Is Nothing Then Return Nothing
        ' Empty UIDs are left out.
        Return New HashSet(Of String)((From U In Uids Where U <> ""), StringComparer.Ordinal)
    End Function

    ''' <summary>Messages whose headers could not be read in the last fetch.</summary>
    Public ReadOnly Property Unreadable As Integer
        Get
            Return _Unreadable
        End Get
    End Property
    Private _Unreadable As Integer = 0

    ''' <summary>Read a summary of each message from its headers, without fetching the body.</summary>
    ''' <remarks>
    ''' Uses the held connection when a session is open, otherwise a connection
    ''' of its own. Summaries come in the server's message order, each with its
    ''' UID when the server names them; a message whose UID is in Known is skipped.
    ''' </remarks>
    Public Function FetchSummaries(Optional Known As ICollection(Of String) = Nothing) As List(Of MailSummary)
        Dim Summaries As New List(Of MailSummary)
        Dim Strikes As Integer = 0
        Dim TrustedAt As Integer = -1
        _Unreadable = 0
        If Held IsNot Nothing Then Reopen()
        ' Only a connection opened here is disconnected and disposed here; the held one stays
        ' open.
        Dim OpenedHere As Boolean = Held Is Nothing
        Dim Client As Pop3Client = If(OpenedHere, Connected(), Held)
        Try
            Dim Uids As IList(Of String) = Nothing
            ' A fresh listing is taken even on the held connection.
            If Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then Uids = Client.GetMessageUids()
            For I As Integer = 0 To Client.Count - 1
                ' Without UIDL every Uid is empty, so Known skips nothing.
                Dim Uid As String = If(Uids IsNot Nothing AndAlso I < Uids.Count, Uids(I), "")
                ' A message already known is skipped.
                If Uid <> "" AndAlso Known IsNot Nothing AndAlso Known.Contains(Uid) Then Continue For
                Try
                    Summaries.Add(Summarized(Client, I, Uid, Host))
                    Strikes = 0
                    TrustedAt = I
                Catch ex As Exception
                    ' A lost connection ends the fetch; an unreadable message is counted and passed over.
                    If Not Client.IsConnected Then Throw
                    _Unreadable += 1
                    Strikes += 1
                    If Strikes >= GivingUp Then
                        ' Check that the server still answers for a message; otherwise give up.
                        Dim Probe As Integer = If(TrustedAt >= 0, TrustedAt, ReadableAt(Uids, Known))
                        If Probe < 0 AndAlso Client.Count - 1 > I Then Probe = Client.Count - 1
                        If Probe >= 0 AndAlso Answers(Client, Probe) Then
                            ' A good probe resets the count, allowing another five failures
                            ' before the next probe.
                            Strikes = 0
                            TrustedAt = Probe
                        Else
                            Throw New InvalidOperationException("The host would not give the headers of " & GivingUp.ToString & " messages in a row (" & Trimmed(ex.Message) & "). Nothing is lost; check again in a little while.", ex)
                        End If
                    End If
                End Try
            Next
            ' QUIT is sent only when the loop finishes; Finally disposes either way.
            If OpenedHere Then Client.Disconnect(True)
        Finally
            If OpenedHere Then Client.Dispose()
        End Try
        Return Summaries
    End Function

    ''' <summary>The place of the first message whose UID is known, or -1 when none.</summary>
    Private Shared Function ReadableAt(Uids As IList(Of String), Known As ICollection(Of String)) As Integer
        If Uids Is Nothing OrElse Known Is Nothing Then Return -1
        For I As Integer = 0 To Uids.Count - 1
            If Uids(I) <> "" AndAlso Known.Contains(Uids(I)) Then Return I
        Next
        Return -1
    End Function

    ''' <summary>True when the server gives the headers of the message at a place.</summary>
    Private Shared Function Answers(Client As Pop3Client, Place As Integer) As Boolean
        Try
            ' The headers are thrown away; only whether the call succeeds matters.
            Client.GetMessageHeaders(Place)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The server's words trimmed, for the problem report.</summary>
    Private Shared Function Trimmed(Said As String) As String
        ' "  Server busy. " becomes "Server busy", and Nothing becomes "".
        Return If(Said, "").Trim().TrimEnd("."c)
    End Function

    ''' <summary>The number of messages on the held connection; -1 when none is held.</summary>
    Public Function HostCount() As Integer
        ' -1 tells no session apart from an empty mailbox, which gives 0.
        If Held Is Nothing OrElse Not Held.IsConnected Then Return -1
        Return Held.Count
    End Function

    ''' <summary>The summary of the message with a given UID while a session holds; Nothing when not.</summary>
    Public Function Identify(Uid As String) As MailSummary
        Try
            ' Unlike Collect, no reconnect is tried; a lost connection gives Nothing.
            If Held Is Nothing OrElse Not Held.IsConnected Then Return Nothing
            Dim Where As Integer = PlaceOf(HeldUids, Uid)
            If Where < 0 Then Return Nothing
            Return Summarized(Held, Where, Uid, Host)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Mark a message for deletion on the session's held connection.</summary>
    ''' <remarks>
    ''' MailKit's DeleteMessage only marks the message for deletion; the server
    ''' takes it away when the session ends with QUIT. Hence false on anything but a clean mark.
    ''' </remarks>
    Public Function Mark(Uid As String) As Boolean
        Try
            If Held Is Nothing OrElse Not Held.IsConnected Then Return False
            Dim Where As Integer = PlaceOf(HeldUids, Uid)
            If Where < 0 Then Return False
            ' The place is zero-based, taken from HeldUids.
            Held.DeleteMessage(Where)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Drop the held connection without QUIT, so the server forgets the marks.</summary>
    Public Sub Abandon()
        Try
            ' Disconnect(False) sends no QUIT, so POP3 drops the marks. Held stays set, and
            ' Release later skips QUIT on the closed client.
            If Held IsNot Nothing AndAlso Held.IsConnected Then Held.Disconnect(False)
        Catch ex As Exception
            ' Nothing to rescue on a connection that already broke.
        End Try
    End Sub

    ''' <summary>Copy one message's whole bytes into a stream; -1 when it is not found.</summary>
    Public Function Collect(Uid As String, Into As System.IO.Stream) As Long
        ' -1 means not found, while an empty message returns 0.
        If String.IsNullOrWhiteSpace(Uid) OrElse Into Is Nothing Then Return -1
        If Held IsNot Nothing Then
            Reopen()
            Dim Where As Integer = PlaceOf(HeldUids, Uid)
            If Where < 0 Then Return -1
            Return Pulled(Held, Where, Into)
        Else
            Using Client As Pop3Client = Connected()
                ' Without a session, each call makes its own UID listing.
                Dim Where As Integer = Whereabouts(Client, Uid)
                If Where < 0 Then
                    Client.Disconnect(True)
                    Return -1
                End If
                Dim Bytes As Long = Pulled(Client, Where, Into)
                Client.Disconnect(True)
                Return Bytes
            End Using
        End If
    End Function

    ''' <summary>The place of a Uid within a list of UIDs; -1 when it is not there.</summary>
    Private Shared Function PlaceOf(Current As IList(Of String), Uid As String) As Integer
        If Current Is Nothing Then Return -1
        For I As Integer = 0 To Current.Count - 1
            If String.Equals(Current(I), Uid, StringComparison.Ordinal) Then Return I
        Next
        Return -1
    End Function

    ''' <summary>Asks the server to remove the named messages and reports what was asked.</summary>
    ''' <remarks>
    ''' Uses a connection of its own. The deletions take effect when the
    ''' connection ends with QUIT; if it fails before, nothing is deleted.
    ''' </remarks>
    Public Function DeleteMessages(Uids As IEnumerable(Of String)) As DeleteReport
        Dim Report As New DeleteReport
        ' Duplicates collapse, Nothing counts as no UIDs, and matching is ordinal.
        Dim Wanted As New HashSet(Of String)(If(Uids, Enumerable.Empty(Of String)()))
        Wanted.Remove("")

        If Wanted.Count = 0 Then
            ' Nothing was asked of the server, and nothing was done.
            Report.Committed = True
            Return Report
        End If
        Try
            Using Client As Pop3Client = Connected()
                If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then
                    ' Returns before any message is marked, so nothing is deleted.
                    Client.Disconnect(True)
                    Report.Trouble = "This server does not support UIDL, so its messages cannot be named safely enough to delete."
                    Return Report
                End If
                Dim Listed As IList(Of String) = Client.GetMessageUids()
                For I As Integer = 0 To Listed.Count - 1
                    If Wanted.Contains(Listed(I)) Then
                        ' Places come from this connection's own listing.
                        Client.DeleteMessage(I)
                        Report.Asked.Add(Listed(I))
                    End If
                Next
                Client.Disconnect(True)
                ' Committed is set only after QUIT has been sent.
                Report.Committed = True
            End Using
        Catch ex As Exception
            ' Asked may already list UIDs marked before the failure.
            Report.Committed = False
            Report.Trouble = ex.Message
        End Try
        Return Report
    End Function

    ''' <summary>The place of a message with the given UID, when the server names them; -1 otherwise.</summary>
    Private Shared Function Whereabouts(Client As Pop3Client, Uid As String) As Integer
        ' Without UIDL no message can be found by UID.
        If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then Return -1
        Dim Uids As IList(Of String) = Client.GetMessageUids()
        For I As Integer = 0 To Uids.Count - 1
            If String.Equals(Uids(I), Uid, StringComparison.Ordinal) Then Return I
        Next
        Return -1
    End Function

    Private Shared Function NullSafe(Value As String) As String
        Return If(Value IsNot Nothing, Value, "")
    End Function

    ''' <summary>Reads a message's headers and size from the server and turns them into a MailSummary.</summary>
    Private Shared Function Summarized(Client As Pop3Client, I As Integer, Named As String, TrustedHost As String) As MailSummary
        Dim Headers As HeaderList = Client.GetMessageHeaders(I)
        ' To and Cc become "" when absent, never Nothing.
        Dim Summary As New MailSummary With {.ServerIndex = I, .Uid = Named, .ToLine = NullSafe(Headers(HeaderId.[To])), .CcLine = NullSafe(Headers(HeaderId.Cc))}
        ' Read the header information into the summary.
        MailStore.Described(Headers, Summary, TrustedHost)
        Try
            ' A size that cannot be read gives 0 rather than losing the summary.
            Summary.Bytes = Client.GetMessageSize(I)
        Catch
            Summary.Bytes = 0
        End Try
        Return Summary
    End Function

    ''' <summary>Copies the message at a place into a stream and returns the bytes copied.</summary>
    Private Shared Function Pulled(Client As Pop3Client, Where As Integer, Into As System.IO.Stream) As Long
        Dim Moved As Long = 0
        Using Source As System.IO.Stream = Client.GetStream(Where)
            ' Move the bytes from one stream to the other.
            Dim Buffer(81919) As Byte
            ' Read returns 0 only at the end of the stream, which ends the loop.
            Dim Chunk As Integer = Source.Read(Buffer, 0, Buffer.Length)
            Do While Chunk > 0
                Into.Write(Buffer, 0, Chunk)
                Moved += Chunk
                Chunk = Source.Read(Buffer, 0, Buffer.Length)
            Loop
        End Using
        Return Moved
    End Function

    ''' <summary>The readable text of the message at a place, on a connection of its own.</summary>
    Public Function FetchBody(ServerIndex As Integer) As String
        Using Client As Pop3Client = Connected()
            ' The whole message is downloaded before the connection closes.
            Dim Doc As MimeMessage = Client.GetMessage(ServerIndex)
            Client.Disconnect(True)
            ' Plain text wins over HTML when both exist.
            If Not String.IsNullOrEmpty(Doc.TextBody) Then Return Doc.TextBody
            If Not String.IsNullOrEmpty(Doc.HtmlBody) Then Return StripHtml(Doc.HtmlBody)
            Return "(This message has no readable text part.)"
        End Using
    End Function

    ''' <summary>Connects, logs in, and hands back the connected client. Dispose it when done.</summary>
    ''' <remarks>
    ''' The conversation is recorded to the Transcript stream when one is set,
    ''' with secrets redacted.
    ''' </remarks>
    Private Function Connected() As Pop3Client
        ' RedactSecrets keeps credentials out of the transcript, and leaveOpen True keeps
        ' Transcript open after the client is disposed.
        Dim Client As Pop3Client = If(Transcript Is Nothing, New Pop3Client(), New Pop3Client(New MailKit.ProtocolLogger(Transcript, True) With {.RedactSecrets = True}))
        ' With UseSsl False the connection stays plain if the server offers no STLS.
        Dim Security As SecureSocketOptions = If(UseSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.StartTlsWhenAvailable)
        Try
            Client.Connect(Host, Port, Security)
            Client.Authenticate(Username, Password)
        Catch
            Client.Dispose()
            Throw
        End Try
        Return Client
    End Function

    ''' <summary>A POP3 session; disposing it disconnects the held client.</summary>
    Private NotInheritable Class Hold
        Implements IDisposable

        Private ReadOnly Owner As Pop3Service

        Public Sub New(Whose As Pop3Service)
            Owner = Whose
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Owner.Release()
        End Sub

    End Class

    ''' <summary>
    ''' The text of an HTML body with the tags removed and entities decoded.
    ''' </summary>
    Private Shared Function StripHtml(Html As String) As String
        Dim Result As New System.Text.StringBuilder
        Dim InTag As Boolean = False
        For Each C As Char In Html
            ' "<p>A &amp; B</p>" gives "A & B". Entities are decoded after stripping, so
            ' "&lt;b&gt;" shows as the text "<b>".
            If C = "<"c Then
                InTag = True
            ElseIf C = ">"c Then
                InTag = False
            ElseIf Not InTag Then
                Result.Append(C)
            End If
        Next
        Return Net.WebUtility.HtmlDecode(Result.ToString()).Trim()
    End Function

End Class
