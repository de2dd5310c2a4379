''' <summary>
''' One rule's verdict on one piece of mail.
'''
'''     Score     Negative leans towards the inbox, 0 says nothing, positive
'''               leans towards spam.
'''     Reason    Words on why that's the score, shown to the user.
'''     Decisive  Settles it there and then: the rest of the rules are
'''               skipped. A decisive verdict carries 1,000 points either way.
''' </summary>
Public Class SpamRuleResult
    Public Property Score As Double = 0
    Public Property Reason As String = ""
    Public Property Decisive As Boolean = False

    ''' <summary>
    ''' This one instance is handed to every caller, so a change to its properties shows in every
    ''' neutral verdict.
    ''' </summary>
    Public Shared ReadOnly Neutral As New SpamRuleResult()

    Public Shared Function Spam(Points As Double, Why As String) As SpamRuleResult
        Return New SpamRuleResult With {.Score = Points, .Reason = Why}
    End Function

    Public Shared Function Ham(Points As Double, Why As String) As SpamRuleResult
        ' Points are given positive and negated here: Ham(2, ...) scores -2.
        Return New SpamRuleResult With {.Score = -Points, .Reason = Why}
    End Function

    Public Shared Function DecisiveHam(Why As String) As SpamRuleResult
        ' The total still carries the scores of the rules run before, and Landed decides the
        ' basket from that total. 1,000 points outweighs any usual sum.
        Return New SpamRuleResult With {.Score = -1000, .Reason = Why, .Decisive = True}
    End Function

    Public Shared Function DecisiveSpam(Why As String) As SpamRuleResult
        Return New SpamRuleResult With {.Score = 1000, .Reason = Why, .Decisive = True}
    End Function
End Class

''' <summary>
''' Runs rule after rule across a piece of mail, the scores all added
''' together, and the grand total deciding where it lands. A rule can shout
''' the whole thing down in either direction and the rest of the rules are
''' skipped.
'''
''' A total at or over the threshold is spam, a negative total goes to the
''' inbox, and anything in between is left undecided.
''' </summary>
Public Class SpamFilter
    ''' <summary>
    ''' Rules run in the order added, and a decisive rule skips every rule added after it.
    ''' </summary>
    Private ReadOnly Rules As New List(Of ISpamRule)

    ''' <summary>
    ''' The grand total that marks a mail as spam — 5 is about where such filters put it,
    ''' one decent rule will usually get there on its own.
    ''' </summary>
    Public Property Threshold As Double = 5.0

    Public Sub AddRule(Rule As ISpamRule)
        Rules.Add(Rule)
    End Sub

    ''' <summary>The rules, those that learn and those that don't.</summary>
    Public ReadOnly Property RuleList() As IEnumerable(Of ISpamRule)
        Get
            ' This is the live list, not a copy.
            Return Rules
        End Get
    End Property

    ''' <summary>
    ''' Judges the mail in Summary rule by rule; a single rule can put the
    ''' whole thing to bed by itself. Leaves the score, the reasons and the
    ''' basket on the summary itself.
    ''' </summary>
    Public Sub Classify(Summary As MailSummary)
        Dim Total As Double = 0
        Dim Reasons As New List(Of String)
        For Each Rule In Rules
            ' An exception from a rule is not caught here, and it leaves Summary as it was.
            Dim Verdict = Rule.Evaluate(Summary)
            If Verdict Is Nothing Then Continue For             ' a rule that hands back nothing is skipped
            Total += Verdict.Score
            ' A rule with no reason still counts its score.
            If Verdict.Reason IsNot Nothing AndAlso Verdict.Reason <> "" Then
                Reasons.Add($"{Rule.Name}: {Verdict.Reason}")
            End If

            If Verdict.Decisive Then
                Summary.SpamScore = Total
                ' These are only the reasons of the rules run so far.
                Summary.ScoreReason = String.Join(" | ", Reasons)
                Summary.Basket = Landed(Total)
                Summary.Decisive = True
                Return
            End If
        Next
        Summary.SpamScore = Total
        Summary.ScoreReason = String.Join(" | ", Reasons)
        Summary.Basket = Landed(Total)
        Summary.Decisive = False
    End Sub

    ''' <summary>Same as Threshold.</summary>
    Public ReadOnly Property SpamAt() As Double
        Get
            Return Threshold
        End Get
    End Property

    ''' <summary>Places a grand total in a basket — how Classify puts it away.</summary>
    Private Function Landed(Total As Double) As MailBasket
        ' This is checked before the threshold, so a negative total goes to the inbox even if
        ' Threshold is set at or below 0. With a threshold of 5, -0.5 is inbox, 0 to 4.99 is
        ' undecided, and 5 is spam.
        If Total < 0 Then Return MailBasket.Inbox       ' a message that defends itself gets through
        If Total >= Threshold Then Return MailBasket.Spam         ' at or over the threshold is spam
        Return MailBasket.Unknown
    End Function

    ''' <summary>
    ''' Teaches every rule that learns as it goes — IsSpam when the user
    ''' sends a mail to spam, not when it's rescued. Doesn't move the mail
    ''' it is in now; what's learnt counts for the next arrival.
    ''' </summary>
    Public Sub Teach(Summary As MailSummary, IsSpam As Boolean)
        For Each Rule In Rules.OfType(Of ILearningRule)()
            Rule.Learn(Summary, IsSpam)
        Next
    End Sub
End Class
