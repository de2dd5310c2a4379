Imports System.Text.RegularExpressions

''' <summary>
''' Reads the Authentication-Results verdict the receiving host wrote on a message, as
''' MailStore.Described keeps it in MailSummary.Verdict, e.g.
''' "mx.example; spf=pass smtp.mailfrom=a.example; dkim=pass header.d=a.example; dmarc=pass header.from=a.example".
''' An empty verdict says neither.
''' </summary>
Public NotInheritable Class MailAuth
    Private Sub New()
    End Sub

    ''' <summary>The host vouches the mail is from its From domain: DMARC passed, which takes SPF or DKIM aligned with it.</summary>
    Public Shared Function Aligned(Verdict As String) As Boolean
        Return Says(Verdict, "dmarc", "pass")
    End Function

    ''' <summary>
    ''' The host says the mail is not from whom it claims: DMARC failed, or, with no DMARC result,
    ''' SPF failed outright and no DKIM signature passed.
    ''' </summary>
    Public Shared Function Forged(Verdict As String) As Boolean
        If Says(Verdict, "dmarc", "[a-z]+") Then Return Says(Verdict, "dmarc", "fail") AndAlso Not Aligned(Verdict)
        Return Says(Verdict, "spf", "fail") AndAlso Not Says(Verdict, "dkim", "pass")
    End Function

    Private Shared Function Says(Verdict As String, Method As String, Result As String) As Boolean
        Return Regex.IsMatch(If(Verdict, ""), "(?<![\w.-])" & Method & "\s*=\s*" & Result & "\b", RegexOptions.IgnoreCase)
    End Function
End Class
