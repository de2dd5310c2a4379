Imports System.Text.RegularExpressions
Imports MimeKit

''' <summary>
''' Reads a stored message's body for what the headers can't show: links to sites on the scam
''' lists, and bitcoin addresses to pay into.
''' </summary>
Public NotInheritable Class MailContent
    Private Sub New()
    End Sub

    ''' <summary>The points a body asking for bitcoin carries.</summary>
    Private Const Bitcoin As Double = 5.0

    Private Shared ReadOnly Linked As New Regex("https?://[^\s""'<>()\[\]{}]+", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(1))

    ''' <summary>
    ''' The verdict on the body of the .eml at Path: a link on one of Feeds' lists makes it a scam;
    ''' with CountBitcoin, real bitcoin addresses are counted and weigh Bitcoin points.
    ''' </summary>
    Public Shared Function Scan(Path As String, CountBitcoin As Boolean, Feeds As ScamFeeds) As ContentVerdict
        Dim Verdict As New ContentVerdict()
        Dim Text As String
        Try
            Dim Message = MimeMessage.Load(Path)
            Text = If(Message.TextBody, "") & vbLf & If(Message.HtmlBody, "")
        Catch ex As Exception
            Text = System.IO.File.ReadAllText(Path)
        End Try

        Try
            For Each M As Match In Linked.Matches(Text)
                Dim Url = M.Value.TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c)
                If Not Verdict.Links.Contains(Url) Then Verdict.Links.Add(Url)
                If Verdict.Links.Count >= 200 Then Exit For
            Next
        Catch ex As RegexMatchTimeoutException
        End Try

        If Feeds IsNot Nothing Then
            Dim Listed = Verdict.Links.FirstOrDefault(Function(U) Feeds.Listed(U))
            If Listed IsNot Nothing Then
                Verdict.Scam = True
                Verdict.Reason = "it links to " & Listed & ", which is on a list of scam sites"
            End If
        End If

        If CountBitcoin Then
            Verdict.Addresses = BitcoinAddress.Found(Text).Count
            If Verdict.Addresses > 0 Then
                Verdict.Points += Bitcoin
                Dim Asks = "it asks for bitcoin (" & Verdict.Addresses.ToString() & If(Verdict.Addresses = 1, " address)", " addresses)")
                Verdict.Reason = If(Verdict.Reason = "", Asks, Verdict.Reason & "; " & Asks)
            End If
        End If
        Return Verdict
    End Function
End Class
