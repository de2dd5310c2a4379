Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>Bitcoin receive-address detection + checksum validation.
''' Base58Check (legacy 1.../3... addresses) is verified by double-SHA256; Bech32
''' (bc1... addresses) by the BIP-350 polymod. A string that merely LOOKS like an
''' address but fails its checksum is rejected as a false positive.</summary>
Public NotInheritable Class BitcoinAddress

    Private Const Base58Letters As String = "123456789ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz"
    Private Const Bech32Letters As String = "qpzry9x8gf2tvdw0s3jn54khce6mua7l"

    ''' <summary>Quick shape scan: a legacy 1.../3... Base58 run (25-34 chars) or a bc1
    ''' Bech32 run, NOT glued to surrounding word characters (so plain words and URLs
    ''' are untouched). Matching runs under a hard timeout so no input can ever hang
    ''' the caller.</summary>
    Private Shared ReadOnly Shaped As New Regex(
        "(?<![A-Za-z0-9])(?:bc1[ac-hj-np-z02-9]{11,71}|BC1[AC-HJ-NP-Z02-9]{11,71}|[13][a-km-zA-HJ-NP-Z1-9]{25,34})(?![A-Za-z0-9])",
        RegexOptions.CultureInvariant,
        TimeSpan.FromMilliseconds(500))

    ' BCH generator constants for the Bech32 polymod.
    Private Shared ReadOnly Generator As UInteger() = {996825010UI, 642813549UI, 513874426UI,
        1027748829UI, 705979059UI}

    Private Sub New()
    End Sub

    ''' <summary>EVERY substring matching the shape (valid or not), in order of first
    ''' appearance and capped at 200 so one message's noise cannot flood the classifier.</summary>
    Public Shared Function Looking(ByVal Text As String) As List(Of String)
        Dim Out As New List(Of String)
        Try
            If String.IsNullOrEmpty(Text) Then Return Out
            For Each M As Match In Shaped.Matches(Text)
                If Not Out.Contains(M.Value) Then Out.Add(M.Value)
                If Out.Count >= 200 Then Exit For
            Next
        Catch
        End Try
        Return Out
    End Function

    ''' <summary>Only the shape matches that pass the checksum -- real addresses.</summary>
    Public Shared Function Found(ByVal Text As String) As List(Of String)
        Return Looking(Text).Where(Function(S) IsValid(S)).ToList
    End Function

    ''' <summary>True only when the string is a structurally valid address for its type
    ''' AND the checksum verifies. Never throws -- any surprise is "not an address".</summary>
    Public Shared Function IsValid(ByVal Candidate As String) As Boolean
        If String.IsNullOrWhiteSpace(Candidate) Then Return False
        Dim A As String = Candidate.Trim
        Try
            If A.StartsWith("bc1", StringComparison.OrdinalIgnoreCase) Then
                Return Bech32(A)
            End If
            Return Base58Check(A)
        Catch
            Return False
        End Try
    End Function

#Region " Base58Check (legacy 1.../3...) "

    Private Shared Function Base58Check(ByVal Said As String) As Boolean
        If Said.Length < 26 OrElse Said.Length > 35 Then Return False
        If Said(0) <> "1"c AndAlso Said(0) <> "3"c Then Return False

        ' Base58 -> big-endian byte string of N, then prepend the leading-"1" zeroes
        ' (each "1" is one leading 0x00 byte that BigInteger would otherwise drop).
        Dim N As BigInteger = BigInteger.Zero
        For Each Ch As Char In Said
            Dim V As Integer = Base58Letters.IndexOf(Ch)
            If V < 0 Then Return False
            N = N * 58 + V
        Next
        Dim Raw As Byte() = N.ToByteArray().Reverse().SkipWhile(Function(B) B = 0).ToArray()
        Dim Lead As Integer = 0
        While Lead < Said.Length AndAlso Said(Lead) = "1"c
            Lead += 1
        End While
        Dim All(Lead + Raw.Length - 1) As Byte
        Array.Copy(Raw, 0, All, Lead, Raw.Length)

        ' 1 version + 20 hash + 4 checksum; version must be a real mainnet/P2SH prefix.
        If All.Length <> 25 Then Return False
        If All(0) <> &H0 AndAlso All(0) <> &H5 Then Return False

        Dim Body As Byte() = SHA256.Create().ComputeHash(SHA256.Create().ComputeHash(All, 0, 21))
        Return Body(0) = All(21) AndAlso Body(1) = All(22) AndAlso
            Body(2) = All(23) AndAlso Body(3) = All(24)
    End Function

#End Region

#Region " Bech32 (bc1...) BIP-350 polymod "

    Private Shared Function Bech32(ByVal Said As String) As Boolean
        If Said.Length < 14 OrElse Said.Length > 90 Then Return False
        If Said <> Said.ToLowerInvariant AndAlso Said <> Said.ToUpperInvariant Then Return False
        Dim Low As String = Said.ToLowerInvariant
        Dim Sep As Integer = Low.LastIndexOf("1"c)
        If Sep <> 2 Then Return False
        If Low.Substring(0, Sep) <> "bc" Then Return False

        Dim Data As New List(Of Integer)
        For Each Ch As Char In Low.Substring(Sep + 1)
            Dim V As Integer = Bech32Letters.IndexOf(Ch)
            If V < 0 Then Return False
            Data.Add(V)
        Next
        If Data.Count < 7 Then Return False   ' 6-char BCH checksum + at least 1 data char

        ' "bc" expands to its high bits, a 0 separator, then its low bits
        Dim Expanded As New List(Of Integer)
        For Each Ch As Char In "bc"
            Expanded.Add(AscW(Ch) >> 5)
        Next
        Expanded.Add(0)
        For Each Ch As Char In "bc"
            Expanded.Add(AscW(Ch) And 31)
        Next
        Expanded.AddRange(Data)

        Dim Pm As UInteger = Polymod(Expanded)
        Dim Witness As Integer = Data(0)
        If Witness = 0 Then Return Pm = 1UI               ' bech32
        If Witness >= 1 AndAlso Witness <= 16 Then Return Pm = 734539939UI ' bech32m
        Return False
    End Function

    Private Shared Function Polymod(ByVal Values As List(Of Integer)) As UInteger
        Dim Chk As UInteger = 1UI
        For Each V As Integer In Values
            Dim Top As UInteger = Chk >> 25
            Chk = ((Chk And &H1FFFFFFUI) << 5) Xor CUInt(V)
            For I As Integer = 0 To 4
                If ((Top >> I) And 1UI) <> 0UI Then Chk = Chk Xor Generator(I)
            Next
        Next
        Return Chk
    End Function

#End Region

End Class
