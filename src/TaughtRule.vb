''' <summary>
''' The user's marks, as a rule — a sender or domain marked spam is spam
''' in full, a phrase marked spam is a strong hint. This one learns — a
''' mail sent to spam gets its sender marked spam, a mail rescued takes
''' the mark that caught it away. A sender marked spam needn't be judged
''' by anything else, so the rest of the rules are skipped.
''' </summary>
Public Class TaughtRule
    Implements ISpamRule, ILearningRule

    ''' <summary>The weight a phrase's mark carries.</summary>
    Public Const Phrase As Double = 5.0

    Private ReadOnly Taught As SpamMarks

    Public Sub New(Marks As SpamMarks)
        Taught = Marks
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Marked"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            ' With nothing marked, the lookup is skipped.
            If Summary Is Nothing OrElse Taught Is Nothing OrElse Taught.Empty Then Return SpamRuleResult.Neutral
            Dim Hit = Taught.Matched(Summary.FromAddress, Summary.Subject)
            If Hit Is Nothing Then Return SpamRuleResult.Neutral
            ' Phrase equals the default threshold of 5, so a phrase alone makes spam unless
            ' another rule pulls the total down.
            Return If(Hit.Kind = SpamMark.Subject,
                     SpamRuleResult.Spam(Phrase, Hit.Because), SpamRuleResult.DecisiveSpam(Hit.Because))
        Catch ex As Exception
            ' A failing lookup counts as neutral, so Classify carries on.
            Return SpamRuleResult.Neutral
        End Try
    End Function

    Public Sub Learn(Summary As MailSummary, IsSpam As Boolean) Implements ILearningRule.Learn
        If Summary Is Nothing OrElse Taught Is Nothing Then Return
        Try
            If IsSpam Then
                ' Learning spam marks the address only, never a domain or a phrase. A blank
                ' address marks nothing.
                Taught.Accuse(SpamMark.Address, Summary.FromAddress)
            Else
                ' This takes off only the first mark that caught the mail.
                Taught.Pardon(Summary.FromAddress, Summary.Subject)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
