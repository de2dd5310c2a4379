''' <summary>
''' Persistent allowlist. Ham-only safety net: matching senders bypass the heuristic
''' engine entirely (they can NEVER be scored as spam), unless the host's sender
''' authentication says the message is forged. Stored semicolon-separated in
''' <see cref="Settings"/> under section "Allowlist" / key "Addresses".
''' </summary>
Public Class Allowlist

    Private ReadOnly Addresses As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly MySettings As Settings
    Private Const SectionName As String = "Allowlist"
    Private Const KeyName As String = "Addresses"

    Public Sub New(AppSettings As Settings)
        MySettings = AppSettings
        Load()
    End Sub

    Private Sub Load()
        Addresses.Clear()
        Dim Raw As String = MySettings.GetValue(SectionName, KeyName, "")
        For Each Piece As String In Raw.Split(";"c)
            Dim Clean As String = Piece.Trim
            If Clean.Length > 0 Then Addresses.Add(Clean)
        Next
    End Sub

    Private Sub Persist()
        MySettings.SetValue(SectionName, KeyName, String.Join(";", Addresses.OrderBy(Function(A) A)))
        MySettings.Save(False)
    End Sub

    Public Function Contains(Address As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Address) AndAlso Addresses.Contains(Address.Trim)
    End Function

    Public Sub Add(Address As String)
        If String.IsNullOrWhiteSpace(Address) Then Return
        If Addresses.Add(Address.Trim) Then Persist()
    End Sub

    Public Sub Remove(Address As String)
        If String.IsNullOrWhiteSpace(Address) Then Return
        If Addresses.Remove(Address.Trim) Then Persist()
    End Sub

    Public ReadOnly Property Items As IEnumerable(Of String)
        Get
            Return Addresses.OrderBy(Function(A) A)
        End Get
    End Property

End Class

''' <summary>Bypasses the engine for addresses on the user's allowlist (ham guarantee).</summary>
Public Class AllowlistRule
    Implements ISpamRule
    Private ReadOnly MyList As Allowlist

    Public Sub New(List As Allowlist)
        MyList = List
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Allowlist"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        If Not MyList.Contains(Summary.FromAddress) Then Return SpamRuleResult.Neutral
        If MailAuth.Forged(Summary.Verdict) Then
            Return New SpamRuleResult With {
                .Reason = Summary.FromAddress & " is on your allowlist, but the host says this message was not really from them"}
        End If
        Return SpamRuleResult.DecisiveHam("known sender")
    End Function
End Class
