''' <summary>
''' Contract for a rule that learns from one mail summary labelled spam or not.
''' </summary>
Public Interface ILearningRule
    Sub Learn(Summary As MailSummary, IsSpam As Boolean)
End Interface
