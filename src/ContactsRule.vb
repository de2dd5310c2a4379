''' <summary>A ham vote for mail from a known contact: the sender's exact
''' address is looked up in the contact list. A forger can borrow a contact's address,
''' so when the host's sender authentication says the message is forged the contact
''' gets no ham reward, only an explanatory reason. Stateless and fail-open like every
''' other rule.</summary>
Public Class ContactsRule
    Implements ISpamRule

    Private ReadOnly Book As ContactList
    Private ReadOnly Whose As MailAccount

    ''' <summary>Takes the contact list that senders are looked up in. The optional
    ''' MailAccount, when given, keeps the owner's own addresses from counting as
    ''' known contacts.</summary>
    Public Sub New(ByVal NewBook As ContactList, Optional ByVal Owner As MailAccount = Nothing)
        Book = NewBook
        Whose = Owner
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Contacts"
        End Get
    End Property

    ''' <summary>Binary, never fuzzy: the contact with exactly this address, or Nothing.
    ''' Whose.Mine is the self-address guard: the owner's own address is never treated
    ''' as a known contact.</summary>
    Public Function Knows(ByVal Address As String) As Contact
        Try
            Return If(Whose IsNot Nothing AndAlso Whose.Mine(Address), Nothing,
                If(Book Is Nothing, Nothing, Book.WithEmail(Address)))
        Catch
            Return Nothing
        End Try
    End Function

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        If Summary Is Nothing Then Return SpamRuleResult.Neutral
        Dim Card As Contact = Knows(Summary.FromAddress)
        If Card Is Nothing Then Return SpamRuleResult.Neutral
        If MailAuth.Forged(Summary.Verdict) Then
            Return New SpamRuleResult With {
                .Reason = Said(Card) & " is in your contacts, but the host says this message was not really from them"}
        End If
        Return SpamRuleResult.DecisiveHam("in your contacts: " & Said(Card))
    End Function

    Friend Shared Function Said(ByVal Card As Contact) As String
        If Card Is Nothing Then Return ""
        Return If(Card.DisplayName <> "", Card.DisplayName, Card.MainEmail)
    End Function

End Class
