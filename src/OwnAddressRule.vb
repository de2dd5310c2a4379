''' <summary>
''' The rule for mail that claims to come from one of the client's own
''' addresses. When the host vouches for it, it is let through; otherwise it
''' is spam if the account says so, and let through if not.
''' </summary>
Public Class OwnAddressRule
    Implements ISpamRule

    Private ReadOnly Account As MailAccount

    ''' <summary>The rule speaking for one client's account; nothing spotted without it.</summary>
    Public Sub New(Whose As MailAccount)
        ' Whose may be Nothing; Mine is then always False, so Evaluate stays neutral.
        Account = Whose
    End Sub

    ''' <summary>The rule's name, as given with a reason.</summary>
    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Own address"
        End Get
    End Property

    ''' <summary>
    ''' True when the address is one of the client's own, named by the MailAccount.
    ''' </summary>
    Public Function Mine(Address As String) As Boolean
        Return Account IsNot Nothing AndAlso Account.Mine(Address)
    End Function

    ''' <summary>Judge a mail carrying the client's own address, or give no word.</summary>
    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' Mail not claiming an own address gets no word, leaving it to other rules.
        If Summary Is Nothing OrElse Not Mine(Summary.FromAddress) Then Return SpamRuleResult.Neutral
        ' Vouching is checked before SpamSelf, so vouched mail is let through even when
        ' SpamSelf is on.
        If MailAuth.Aligned(Summary.Verdict) Then Return SpamRuleResult.DecisiveHam("from you, and your host vouches that it was")
        ' Account is set here, since Mine is True only with an account.
        If Account.SpamSelf Then Return SpamRuleResult.DecisiveSpam("it says it is from you, and your host does not vouch that it was")
        Return SpamRuleResult.DecisiveHam("from your own address, which you have said to let through")
    End Function

End Class
