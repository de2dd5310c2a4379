''' <summary>
''' Sniffs out a throwaway domain — one of the cheap domain endings,
''' almost free and instantly made, with a throwaway address sitting on
''' top. These are easy to raise and quick to drop.
'''
''' The domain's age, where it's known, adds to the score — cheap and
''' brand new is a throwaway as sure as can be, while an older domain
''' gets the benefit of the doubt.
''' </summary>
Public Class ThrowawayRule
    Implements ISpamRule

    Private ReadOnly Ages As DomainAge

    ''' <summary>Whether a domain's age may be looked up when it isn't known yet.</summary>
    Private ReadOnly Looking As Boolean


    Public Sub New(Known As DomainAge, Look As Boolean)

        Ages = Known
        Looking = Look
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Throwaway domain"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        If Summary Is Nothing OrElse
           String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral

        Dim Domain = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
        ' With no host there is no registrable domain, so there is nothing to weigh.
        If Domain = "" Then Return SpamRuleResult.Neutral
        Dim Cheap = DomainAge.IsCheap(Domain)
        Dim Points As Double = 0
        Dim Why As New List(Of String)

        If Cheap Then
            Points += 2
            ' For "site.top" this shows ".top".
            Why.Add("a cheap ending (" & Domain.Substring(Domain.LastIndexOf("."c)) & ")")
            If Not Summary.Bulk Then
                Points += 1
                Why.Add("nothing to unsubscribe from")
            End If
        End If

        ' The domain's age is weighed for a cheap domain or a mail that
        ' isn't bulk — a young domain adds points.
        If Ages IsNot Nothing AndAlso (Cheap OrElse
                              Not Summary.Bulk) Then
            Dim Created = Ages.Created(Domain, Looking)
            If Created.HasValue Then
                Dim AgeDays = (DateTime.UtcNow - Created.Value).TotalDays
                ' A future creation date still falls here and shows as 0 days. Cheap, not bulk and
                ' 10 days old gives 2 + 1 + 3 = 6, spam on its own at the default threshold.
                ' Cheap, bulk and 60 days old gives 3.5, which is undecided.
                If AgeDays < 30 Then
                    Points += 3
                    Why.Add("a domain registered " & Math.Max(0, CInt(AgeDays)).ToString() & " days ago")
                ElseIf AgeDays < 90 Then
                    Points += 1.5
                    Why.Add("a domain registered " & CInt(AgeDays).ToString() & " days ago")
                End If
            End If

        End If

        ' Points only ever add up, so this rule never leans towards the inbox.
        If Points <= 0 Then Return SpamRuleResult.Neutral
        Return SpamRuleResult.Spam(Points, String.Join(", ", Why))
    End Function
End Class
