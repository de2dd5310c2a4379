' Wraps MimeKit address-list parsing in helpers that return empty results instead of raising on
' bad input. Listed and First give normalised lowercase addresses, Named keeps display names
' beside the addresses, Only returns the first parsed mailbox as is, and Written turns
' name/address pairs back into a header line.
Imports MimeKit

Public NotInheritable Class MailAddresses

    Private Sub New()
    End Sub

    Public Shared Function Listed(ByVal Line As String) As List(Of String)
        Dim Out As New List(Of String)
        If String.IsNullOrWhiteSpace(Line) Then Return Out
        Try
            ' Parsing happens before the loop, so a malformed line leaves the list empty rather
            ' than partly filled.
            For Each Box As MailboxAddress In InternetAddressList.Parse(Line).Mailboxes
                If String.IsNullOrWhiteSpace(Box.Address) Then Continue For
                Out.Add(Box.Address.Trim.ToLowerInvariant)
            Next
        Catch Ex As Exception
        End Try
        Return Out
    End Function

    Public Shared Function Named(ByVal Line As String) As List(Of KeyValuePair(Of String, String))
        Dim Out As New List(Of KeyValuePair(Of String, String))
        If String.IsNullOrWhiteSpace(Line) Then Return Out
        Try
            For Each Box As MailboxAddress In InternetAddressList.Parse(Line).Mailboxes
                If String.IsNullOrWhiteSpace(Box.Address) Then Continue For
                ' When a mailbox has no display name, its address doubles as the key, so every
                ' pair has a usable label.
                Out.Add(New KeyValuePair(Of String, String)(
                         If(String.IsNullOrWhiteSpace(Box.Name), Box.Address, Box.Name),
                         Box.Address.Trim))
            Next
        Catch Ex As Exception
        End Try
        Return Out
    End Function

    Public Shared Function First(ByVal Line As String) As String
        Dim All As List(Of String) = Listed(Line)
        ' Because it goes through Listed, the result is lowercased and trimmed.
        Return If(All.Count > 0, All(0), "")
    End Function

    Public Shared Function Only(ByVal Line As String) As MailboxAddress
        If String.IsNullOrWhiteSpace(Line) Then Return Nothing
        Try
            ' Unlike First, this keeps the display name and the original casing, and gives Nothing
            ' when the line holds no mailbox.
            Return InternetAddressList.Parse(Line).Mailboxes.FirstOrDefault
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function Written(ByVal Whom As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Try
            Dim List As New InternetAddressList
            For Each Item As KeyValuePair(Of String, String) In If(Whom, Enumerable.Empty(Of KeyValuePair(Of String, String))())
                ' Pairs with a blank address are skipped, and a null name becomes an empty one.
                If String.IsNullOrWhiteSpace(Item.Value) Then Continue For
                List.Add(New MailboxAddress(If(Item.Key, ""), Item.Value.Trim))
            Next
            Return List.ToString
        Catch Ex As Exception
            Return ""
        End Try
    End Function

End Class
