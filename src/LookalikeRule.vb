Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Linq

' ==========================================================================
' Catches the homograph attack the rest of the filter has no answer for.
' Everything else is evidence about a message; this is the one check that
' compares a message with something else -- who the sender's name is built
' to be mistaken for. It asks two questions: does the sender rewrite a word
' for a domain it is not, and can the sender's own domain be spelled more
' than one way using the same letters.
' ==========================================================================
Public Class LookalikeRule
    Implements ISpamRule, ILearningRule

    Private Const SectionName As String = "Lookalike"

    Public Const Loudest As Double = 4.5

    ' Defaults that exist to be replaced by Settings.
    Public Const Seeds As String = "paypal.com amazon.com costco.com " _
        & "apple.com microsoft.com google.com chase.com wellsfargo.com " _
        & "bankofamerica.com netflix.com ebay.com walmart.com docusign.com " _
        & "fedex.com usps.com coinbase.com intuit.com adobe.com dropbox.com " _
        & "linkedin.com"

    Private ReadOnly Words As LookalikeVocabulary
    Private ReadOnly Store As Settings

    ' Registrable domains the user has accepted. An acceptance is about the
    ' name on the account, so it is kept by that, not by the address.
    Private ReadOnly Forgiven As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Told As String = ""

    Public Sub New(Book As ContactList, Trusted As Allowlist,
                   Account As MailAccount, Marks As Settings)
        Store = Marks
        Words = Gathered(Book, Trusted, Account, Marks)

        Recall()

        Try
            If Marks IsNot Nothing AndAlso
               Marks.GetValue(SectionName, "LogVocabulary", "0") = "1" Then
                ' Told stays empty unless LogVocabulary is exactly "1".
                Told = Words.Described()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' A seam for tests, which hand in a vocabulary.
    Public Sub New(Known As LookalikeVocabulary)
        ' With no Store there is nothing to recall, and forgiveness lasts only for the life of
        ' this instance.
        Words = If(Known, New LookalikeVocabulary())
        Store = Nothing
    End Sub

    Public Function Watching() As String
        Return Words.Described()
    End Function

    Private Shared Function Gathered(Book As ContactList, Trusted As Allowlist,
                                     Account As MailAccount, Marks As Settings) _
                                     As LookalikeVocabulary
        Dim V As New LookalikeVocabulary()

        ' Each source sits in its own Try, so a failure while reading one source does not lose
        ' the entries already learned from the others.
        Try
            If Account IsNot Nothing Then
                ' The address and both host names are all learned as the user's own.
                For Each A As String In {Account.Address, Account.Host, Account.SmtpHost}
                    V.Learn(A, KnownFrom.Yours)
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If Book IsNot Nothing Then
                For Each C As Contact In Book.Contacts
                    For Each F As ContactField In C.Emails
                        V.Learn(F.Value, KnownFrom.Book)
                    Next
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If Trusted IsNot Nothing Then
                For Each A As String In Trusted.Items
                    V.Learn(A, KnownFrom.Allowed)
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If Account IsNot Nothing Then
                Using Index As New MailIndex(Account.IndexPath, False)
                    For Each Row As MailRow In Index.Rows(MailBasket.Sent, "")
                        For Each Line As String In {Row.ToLine, Row.CcLine}
                            For Each A As String In MailAddresses.Listed(Line)
                                V.Learn(A, KnownFrom.Written)
                            Next
                        Next
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try

        ' Brands are the floor, taken from Settings when it has its own list.
        Try
            Dim Raw As String = Seeds
            ' A Seeds setting replaces the built-in list entirely rather than adding to it.
            ' Entries may be separated by spaces, semicolons or commas.
            If Marks IsNot Nothing Then Raw = Marks.GetValue(SectionName, "Seeds", Seeds)
            For Each A As String In Raw.Split(" "c, ";"c, ","c)
                V.Learn(A.Trim(), KnownFrom.Brand)
            Next
        Catch ex As Exception
        End Try

        Return V
    End Function

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Look-alike"
        End Get
    End Property

    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult _
        Implements ISpamRule.Evaluate
        Try
            If Summary Is Nothing Then Return SpamRuleResult.Neutral
            Dim Host As String = DomainFold.HostOf(Summary.FromAddress)
            If Host = "" Then Return SpamRuleResult.Neutral
            Dim Reg As String = DomainFold.Registrable(Host)
            ' Known senders are matched on the full host, but forgiveness is matched on the
            ' registrable domain. Either one ends the check before any folding work is done.
            If Words.Knows(Host) OrElse Forgiven.Contains(Reg) Then Return SpamRuleResult.Neutral
            Dim HostMarks As New FoldFlags()
            ' Only the flags are kept. They are read from the whole host, subdomains included,
            ' so that the literal checks below also see hidden characters outside the
            ' registrable part.
            DomainFold.Canon(Host, HostMarks)

            ' The script, other than Latin, mixed into the host, if any.
            Dim Intruder As String = DomainFold.IntruderScript(Host)

            ' A first label shorter than four letters is not worth the costly
            ' work of reading the registrable domain.
            If DomainFold.FirstLabel(Reg).Length < 4 Then GoTo Literal
            Dim Marks As New FoldFlags()
            Dim Reading As String = DomainFold.Canon(Reg, Marks)

            ' A name nobody could read has nothing coherent to reduce to;
            ' refusing to suppose it is the safe failure.
            If Words.Muddled(Reading) Then GoTo Literal

            ' The first variant that matches a different known domain decides the verdict, so
            ' the order produced by Variants decides which explanation is shown.
            For Each V As FoldVariant In DomainFold.Variants(Reg, Marks)
                Dim Hit As KnownDomain = Words.Match(V.Text)
                If Hit Is Nothing Then Continue For

                ' A variant that is the domain itself is no look-alike.
                If String.Equals(Hit.Domain, Reg, StringComparison.OrdinalIgnoreCase) _
                   Then Continue For
                Return Accused(Reg, V, Marks, Hit)
            Next

' Reached when the first label is too short, the name is muddled, or no variant matched. Only one
' finding is returned: invisible characters (2.0) take precedence over mixed scripts (1.0).
Literal:
            ' A character invisible inside the name: two byte-different
            ' strings that draw identical.
            If HostMarks.Invisible Then _
                Return SpamRuleResult.Spam(2.0,
                "the sender's domain contains " & Hiding(HostMarks) &
                ", which hides part of how it is spelled")

            ' A name written with letters of another script mixed into Latin.
            If Intruder <> "" Then _
                Return SpamRuleResult.Spam(1.0,
                "the sender's domain mixes Latin and " & Intruder & " letters inside one word")

            Return SpamRuleResult.Neutral
        Catch ex As Exception
            ' A defence that raises an error instead of returning Neutral fails
            ' open by accident; it may not.
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ' Frames the conviction by whatever security problem led to it.
    Private Shared Function Accused(Reg As String, Reading As FoldVariant,
                                    Marks As FoldFlags, Hit As KnownDomain) _
                                    As SpamRuleResult
        Dim Says As String
        ' Every branch scores Loudest (4.5) except the accent-only case and the read-the-same
        ' case, which both score 1.0.
        Dim Weight As Double = Loudest

        ' Branches run from the most specific evidence to the least. A name that has both
        ' swaps and invisible characters is described by its swaps.
        If Reading.Swaps.Count > 0 Then
            Says = Reg & " is written to look like " & Hit.Domain & " -- " &
                   Tallied(Reading.Swaps)
        ElseIf Marks.Invisible Then
            Says = Hit.Domain & " here is not " & Hit.Domain & " -- there is " &
                   Hiding(Marks) & " inside the name"
        ElseIf Marks.NonLatin Then
            Says = Hit.Domain & " here is not " & Hit.Domain & " -- " &
                   Tallied(Marks.Swaps)
        ElseIf Marks.Compatible Then
            ' An older square-looking form of a real letter. Harmless where
            ' it belongs and a deliberate way of writing a name elsewhere.
            Says = Reg & " is written to look like " & Hit.Domain &
                   ", in letterforms that are not the ordinary ones"
        ElseIf Marks.Accent OrElse Hit.Accented Then
            ' Differs only by an accent: often the same company, so it is
            ' weighed lightly.
            Return SpamRuleResult.Spam(1.0,
                Reg & " and " & Hit.Domain & ", which " & Hit.Clause &
                ", differ only by an accent -- often the same company, " &
                "occasionally not")
        Else
            ' Otherwise the two read the same; weighed lightly.
            Weight = 1.0
            Says = Reg & " and " & Hit.Domain & " are spelled differently but read the same"
        End If

        ' Appended in every branch except the accent-only one.
        Says &= ". " & Hit.Domain & " " & Hit.Clause & ", and this is not it."
        If Marks.Puny Then Says &= " The domain was written as punycode."

        Return SpamRuleResult.Spam(Weight, Says)
    End Function

    ' Names the hidden characters, or a general phrase when none were recorded.
    Private Shared Function Hiding(Marks As FoldFlags) As String
        If Marks.Hidden.Count = 0 Then Return "an invisible character"
        Return String.Join(" and ", Marks.Hidden)
    End Function

    ' Compresses the per-letter substitutions so the complaint reads like
    ' something a person wrote. A letter swapped more than once says how often.
    Private Shared Function Tallied(Swaps As List(Of String)) As String
        Dim Bits As New List(Of String)()

        ' Groups keep the order in which each letter first appears. For example, {"p","p","q"}
        ' becomes "p, twice; q".
        For Each G As IGrouping(Of String, String) In Swaps.GroupBy(Function(S) S)
            Bits.Add(G.Key & Times(G.Count()))
        Next

        Return String.Join("; ", Bits)
    End Function

    Private Shared Function Times(Many As Integer) As String
        Select Case Many
            ' Groups are never empty, so in practice this case only sees 1.
            Case <= 1 : Return ""
            Case 2 : Return ", twice"
            Case 3 : Return ", three times"
            Case Else : Return ", " & Many.ToString() & " times"
        End Select
    End Function

    ' A message judged not spam forgives its sender's registrable domain;
    ' the vocabulary itself is not changed.
    Public Sub Learn(Summary As MailSummary, IsSpam As Boolean) Implements ILearningRule.Learn
        ' A spam verdict never withdraws an earlier forgiveness, and nothing here removes one.
        If IsSpam OrElse Summary Is Nothing Then Exit Sub

        Try
            Dim Reg As String = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
            If Reg = "" Then Exit Sub

            ' Add is false for a domain already present, ignoring case, so settings are
            ' written only when the set grows.
            If Forgiven.Add(Reg) Then Persist()
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property Pardoned As IEnumerable(Of String)
        Get
            Return Forgiven.OrderBy(Function(D) D)
        End Get
    End Property

    Private Sub Recall()
        ' Cleared first, so a recall replaces the set and never merges with what is already in
        ' memory.
        Forgiven.Clear()
        If Store Is Nothing Then Exit Sub

        Try
            ' Stored as one ";"-separated value. Blank entries are dropped, and entries that
            ' differ only in case collapse into one.
            For Each D As String In Store.GetValue(SectionName, "Forgiven", "").Split(";"c)
                Dim T As String = D.Trim()
                If T.Length > 0 Then Forgiven.Add(T)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Persist()
        If Store Is Nothing Then Exit Sub

        Try
            ' Written in sorted order, so the stored text stays the same for the same set and
            ' matches the order of Pardoned.
            Store.SetValue(SectionName, "Forgiven", String.Join(";", Forgiven.OrderBy(Function(D) D)))
            Store.Save(False)
        Catch ex As Exception
        End Try
    End Sub
End Class
