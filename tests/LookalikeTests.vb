''' <summary>The look-alike rule: its own probe, and the branches its table leaves out.</summary>
Public Class LookalikeTests

    <Fact>
    Public Sub ProbeFindsNoFailures()
        Assert.True(LookalikeProbe.Run().Count = 0, String.Join(vbLf, LookalikeProbe.Report()))
    End Sub

    <Fact>
    Public Sub LetterformsAndHiddenCharactersInShortNames()
        Dim Rule As New LookalikeRule(LookalikeProbe.Pretend())
        Dim Wide = Rule.Evaluate(New MailSummary With {.FromAddress = "service@" & ChrW(&HFF50) & "aypal.com"})
        Assert.Equal(4.5, Wide.Score)
        Assert.Equal(ChrW(&HFF50) & "aypal.com is written to look like paypal.com, in letterforms that are not the ordinary ones. paypal.com is on the known-brands list, and this is not it.", Wide.Reason)
        ' Too short to compare, yet a hidden character or a foreign letter is still told.
        Dim Hidden = Rule.Evaluate(New MailSummary With {.FromAddress = "x@mail.p" & ChrW(&HAD) & "q.com"})
        Assert.Equal(2.0, Hidden.Score)
        Assert.Equal("the sender's domain contains a soft hyphen, which hides part of how it is spelled", Hidden.Reason)
        Assert.Equal(0.0, Rule.Evaluate(New MailSummary With {.FromAddress = "x@" & ChrW(&H3C1) & "q.com"}).Score)
        Assert.Equal(0.0, Rule.Evaluate(New MailSummary With {.FromAddress = "no host"}).Score)
    End Sub

End Class
