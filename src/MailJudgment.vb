Public Class MailJudgment
    Public ReadOnly Property Marks As SpamMarks        ' The words you have taught it are spam
    Public ReadOnly Property Lookalikes As LookalikeRule ' The one-edit lookalike check
    Public ReadOnly Property Filter As SpamFilter      ' The chain that judges
    Public ReadOnly Property Book As ContactList       ' Your contacts
    Public ReadOnly Property Contacts As ContactsRule  ' The contact check, held on its own so the filter can show what it knows
    Public ReadOnly Property Told As String = ""       ' A note about the lookalike check, if anything is off
    Public ReadOnly Property Account As MailAccount    ' Whose account these are, so own are called out
    Public ReadOnly Property Own As OwnAddressRule    ' The account holder's own addresses, held apart so they can be spoken of
    Public ReadOnly Property Feeds As ScamFeeds        ' The scam lists that have been downloaded
    Public ReadOnly Property Ages As DomainAge         ' The ages of domains, for the throwaway check

    Private ReadOnly Allowed As Allowlist           ' The addresses named as let through

    Private Const RulesVersion As Integer = 1   ' Raised when the rules above change, so each verdict stamped can be rechecked against the newer ones

    ' The judgment for one account - reads the account's own spam settings and allowlist when it has one
    Public Sub New(Whose As MailAccount, Book As ContactList, Optional Working As String = "")
        Dim Settings As Settings = Nothing           ' The account's own spam settings file
        Dim Listed As Allowlist = Nothing            ' The account's own allowed list
        ' A failure reading either file leaves what was not yet read as Nothing, so the rules
        ' below must accept a missing settings file or allowed list
        Try
            If Whose IsNot Nothing Then
                Settings = New Settings(Whose.SpamPath)
                Listed = New Allowlist(New Settings(Whose.AllowlistPath))
            End If
        Catch
        End Try
        _Account = Whose
        _Book = Book
        ' Stays Nothing when there is no account or its list could not be read, which Vouched
        ' checks for before using it
        Allowed = Listed
        _Own = New OwnAddressRule(Whose)                    ' The account holder's own addresses
        _Contacts = New ContactsRule(Book, Whose)
        _Marks = New SpamMarks(Settings)                   ' A test for spam words
        _Lookalikes = New LookalikeRule(Book, Listed, Whose, Settings)    ' A test for any lookalike address that we didnt ask about
        ' Copied once here, so a later change inside the lookalike check does not show in Told
        _Told = Lookalikes.Told
        ' An empty Working means the usual folder, and the scam lists and domain ages both follow
        ' the same choice
        _Feeds = New ScamFeeds(If(Working = "", ScamFeeds.Usually(), Working), Nothing)     ' The scam lists that have been downloaded
        _Ages = New DomainAge(If(Working = "", DomainAge.Usually(), Working))         ' The ages of domains, for the throwaway check
        Dim Chain As New SpamFilter            ' The chain that judges, run for every single email that is received
        Try
            ' With no allowed list read, the chain starts at the own address rule instead
            If Listed IsNot Nothing Then Chain.AddRule(New AllowlistRule(Listed)) ' What they gave approval to
        Catch
        End Try
        Chain.AddRule(Own)                                  ' Your own addresses are yours below, only past the allowed list so it can take them off
        Chain.AddRule(Contacts)               ' Anyone you already know
        Chain.AddRule(New TaughtRule(Marks))        ' Marked spam words 
        Chain.AddRule(Lookalikes)   ' What they should be 
        ' With no account the throwaway check is given False
        Chain.AddRule(New ThrowawayRule(Ages, Whose IsNot Nothing AndAlso Whose.SpamAge)) ' A fresh or very new throwaway address
        _Filter = Chain         ' How it will be judged first
    End Sub

    ' The set of rules and what of them is on, stamped on a verdict, so a verdict made before can be met again with a stamp that no longer matches
    Public Function Revision() As String
        ' Example: with no account the stamp is just "1"
        If Account Is Nothing Then Return RulesVersion.ToString() ' No mailbox known, only the set of rules
        ' Example: version 1 with SpamSelf and SpamAge on gives "1|s-a-", so turning any review on
        ' or off changes the stamp
        Return RulesVersion.ToString() & "|" &
            If(Account.SpamSelf, "s", "-") &
            If(Account.SpamBitcoin, "b", "-") &
            If(Account.SpamAge, "a", "-") &
            If(Account.SpamFeeds, "f", "-")              ' Which of the reviews are on
    End Function

    ' Why an address is not being treated as spam - the allowed list, your own address, or a contact you know - or nothing at all,
    ' for who they say they are matches as well as where the mail is from
    Public Function Vouched(Address As String, Optional Verdict As String = "") As String
        Try
            If Allowed IsNot Nothing AndAlso Allowed.Contains(Address) Then Return "on your allowed list"
            ' An own address is settled here and never reaches the contact check, even if it is
            ' also in the contacts
            If Account IsNot Nothing AndAlso Account.Mine(Address) Then
                If MailAuth.Aligned(Verdict) Then Return "from you, and your host vouches that it was"
                If Not Account.SpamSelf Then Return "from your own address, which you have said to let through"
                Return "" ' Your own address, but the host does not vouch that it really was sent by you, so it is left to be called
            End If
            Dim Contact As Contact = Contacts.Knows(Address)
            If Contact Is Nothing OrElse MailAuth.Forged(Verdict) Then Return "" ' Known, but the contact only counts when the host does not say it was forged
            Return "in your contacts: " & ContactsRule.Said(Contact)
        Catch
            Return ""
        End Try
    End Function

    ' True for an address already in the contact list, for the sort step to tell a new sender apart
    Public Function KnowsSender(Address As String) As Boolean
        Return Contacts.Knows(Address) IsNot Nothing
    End Function

    ' The nearest MyContacts.vcf found by walking up from a folder, for the manual inbox where they are kept by hand
    Public Shared Function ContactsNear(Root As String) As String
        Try
            If String.IsNullOrWhiteSpace(Root) Then Return "" ' No start given
            Dim Dir As New IO.DirectoryInfo(Root)    ' The folder to begin with
            ' Four folders in all: the start and three parents, stopping early at the top of the
            ' drive
            For Climb As Integer = 0 To 3             ' This folder and up to three above it
                If Dir Is Nothing Then Exit For
                Dim Candidate As String = IO.Path.Combine(Dir.FullName, "MyContacts.vcf") ' The file if it is here
                If IO.File.Exists(Candidate) Then Return Candidate    ' One was there
                Dir = Dir.Parent                                       ' Otherwise climb one up
            Next
        Catch
        End Try
        Return ""  ' None was found
    End Function


End Class
