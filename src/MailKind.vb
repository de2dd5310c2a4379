Imports System.Text.RegularExpressions

''' <summary>What sort of mail a message is: a newsletter, or a transactional note (a receipt, a code, a delivery).</summary>
Public NotInheritable Class MailKind
    Private Sub New()
    End Sub

    Private Shared ReadOnly Business As New Regex(
        "\b(receipt|invoice|order|confirm(ed|ation)?|verif(y|ication)|password|security code|sign[- ]?in|log[- ]?in|" &
        "one-time|code|ship(ped|ping|ment)|deliver(y|ed)|tracking|payment|statement|booking|reservation|ticket|refund|account)\b",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>Bulk mail (it can be unsubscribed from) that is not a transactional note.</summary>
    Public Shared Function Newsletter(Summary As MailSummary) As Boolean
        Return Summary IsNot Nothing AndAlso Summary.Bulk AndAlso
            Not Summary.Transactional AndAlso Not Transactional(Summary.Subject)
    End Function

    ''' <summary>True for a subject that reads as a receipt, an order, a code or a delivery.</summary>
    Public Shared Function Transactional(Subject As String) As Boolean
        Return Business.IsMatch(If(Subject, ""))
    End Function
End Class
