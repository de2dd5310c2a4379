' Contract for a named rule that evaluates one mail summary into a SpamRuleResult.
Imports System.Text.Json

Public Interface ISpamRule
    ReadOnly Property Name As String
    Function Evaluate(Summary As MailSummary) As SpamRuleResult
End Interface
