''' <summary>
''' Saves a MailAccount's marker file into a scratch folder and reads it back, covers the defaults a
''' hand-written marker takes for the keys it leaves out, and checks that the password is kept
''' outside the marker until sign-out.
''' </summary>
Public Class MailTests

    <Fact>
    Public Sub AccountMarkerSavesAndReadsBack()
        Dim Folder As String = Path.Combine(Scratch(), "Box")
        Dim Made As New MailAccount(Folder) With {.Host = "127.0.0.1", .Port = 11110, .Ssl = False, .Username = "fenrevel",
            .LeaveOnServer = False, .GraceDays = 3, .SpamKeepDays = 5000, .NewsletterReplace = False}
        ' A folder counts as marked only after Save has written its marker.
        Assert.False(MailAccount.Marks(Folder))
        Assert.True(Made.Save())
        Assert.True(MailAccount.Marks(Folder))
        Dim Back As MailAccount = MailAccount.Read(Folder)
        Assert.Equal(Made.Id, Back.Id)
        Assert.Equal(MailAccount.PopTransport, MailAccount.TransportOf(Folder))
        ' SpamKeepDays was saved as 5000 and reads back as 3650.
        Assert.Equal({"127.0.0.1", "11110", "False", "fenrevel", "False", "3", "3650", "False"},
                     {Back.Host, Back.Port.ToString(), Back.Ssl.ToString(), Back.Username, Back.LeaveOnServer.ToString(), Back.GraceDays.ToString(), Back.SpamKeepDays.ToString(), Back.NewsletterReplace.ToString()})
        ' A hand-written marker: missing keys take their defaults, "off" turns newsletter replacing off.
        File.WriteAllText(MailAccount.MarkerIn(Folder), "[Mailbox]" & vbLf & "Id=abc" & vbLf & "[Server]" & vbLf & "Host=127.0.0.1" & vbLf & "[SpamWatch]" & vbLf & "ReplaceNewsletters= off" & vbLf)
        Dim Hand As MailAccount = MailAccount.Read(Folder)
        Assert.Equal({"abc", "995", "True", "True", "14", "False"},
                     {Hand.Id, Hand.Port.ToString(), Hand.Ssl.ToString(), Hand.LeaveOnServer.ToString(), Hand.GraceDays.ToString(), Hand.NewsletterReplace.ToString()})
        ' A folder without a marker reads as Nothing.
        Assert.Null(MailAccount.Read(Path.Combine(Folder, "none")))
    End Sub

    <Fact>
    Public Sub PasswordIsKeptOutsideTheMarkerUntilSignOut()
        Dim Folder As String = Path.Combine(Scratch(), "Box")
        Dim Made As New MailAccount(Folder) With {.Host = "127.0.0.1", .Username = "fenrevel"}
        Assert.True(Made.Save())
        Assert.False(Made.SignedIn())
        Assert.True(Made.Remember("s3cret pass"))
        Dim Back As MailAccount = MailAccount.Read(Folder)
        Assert.True(Back.SignedIn())
        Assert.Equal("s3cret pass", Back.Secret())
        ' The marker file holds no part of the password.
        Assert.DoesNotContain("s3cret", File.ReadAllText(MailAccount.MarkerIn(Folder)))
        Assert.True(Back.SignOut())
        ' Signing out through one instance also clears what another instance of the same account
        ' sees.
        Assert.False(Made.SignedIn())
        Assert.Equal("", Made.Secret())
    End Sub

End Class
