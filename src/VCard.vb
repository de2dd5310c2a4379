' Reads and writes contact cards in the vCard text format, converting between card text and
' Contact objects. Parsing passes the text through Unfolded to rejoin continuation lines, then
' Split and ParsedParameters break each line into name, parameters and value. BEGIN and END lines
' open and close a Contact, and every other property inside a card is decoded (quoted-printable
' when flagged) and handed to Taken, which maps it onto Contact fields or keeps it as an extra.
' The only state carried across lines is the card under construction and the VERSION seen since
' its BEGIN, which is stored on the card at END. Writing goes the other way: WrittenOne emits
' version 4.0 lines built with Escaped and Typed, picks a photo form through PhotoWritten, and
' folds each line with Folded.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Module VCard

    ''' <summary>
    ''' Written verbatim after PRODID: on every card WrittenOne produces; on read, PRODID lines are
    ''' discarded by Taken.
    ''' </summary>
    Public Const ProductId As String = "-//Zenratro//ContactList//EN"

    ''' <summary>
    ''' A null or empty path, or one that does not exist, yields an empty list rather than an
    ''' exception; the file is read as UTF-8.
    ''' </summary>
    Public Function ReadFile(FullPath As String) As List(Of Contact)
        If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return New List(Of Contact)
        Return Parse(File.ReadAllText(FullPath, Encoding.UTF8))
    End Function

    Public Function Parse(text As String) As List(Of Contact)
        Dim result As New List(Of Contact)

        If String.IsNullOrWhiteSpace(text) Then Return result

        ' Unfolding must come before any splitting, because a fold can break a property anywhere.
        ' The loop below walks this list by index so that the quoted-printable step can consume
        ' the lines that follow.
        Dim lines = Unfolded(text)
        ' current is Nothing between cards. Properties seen while it is Nothing are ignored, and a
        ' card still open at the end of the text is never added to result.
        Dim current As Contact = Nothing
        Dim version As String = ""

        For i = 0 To lines.Count - 1
            Dim line = lines(i)
            If line.Trim() = "" Then Continue For

            Dim name As String = ""
            Dim paramsCombined As String = ""
            Dim val As String = ""
            ' Lines with no unquoted colon or with an empty property name are skipped.
            If Not Split(line, name, paramsCombined, val) Then Continue For

            Select Case name.ToUpperInvariant
                Case "BEGIN"
                    ' A nested or repeated BEGIN:VCARD discards the card in progress and starts a
                    ' new one; version is reset so each card records only its own VERSION.
                    If val.Trim.Equals("VCARD", StringComparison.OrdinalIgnoreCase) Then
                        current = New Contact
                        version = ""
                    End If
                    Continue For
                Case "END"
                    ' END without an open card is ignored. The version captured since BEGIN is
                    ' stored here, so VERSION may appear anywhere after BEGIN inside the card.
                    If current IsNot Nothing AndAlso val.Trim.Equals("VCARD", StringComparison.OrdinalIgnoreCase) Then
                        current.ReadFrom = version
                        result.Add(current)
                        current = Nothing
                    End If
                    Continue For
                Case "VERSION"
                    version = val.Trim
                    Continue For
                Case Else
                    If current Is Nothing Then Continue For

                    Dim fieldData = ParsedParameters(paramsCombined)

                    If Has(fieldData, "ENCODING", "QUOTED-PRINTABLE") Then
                        ' A quoted-printable value ending in '=' is a soft break: the '=' is
                        ' removed and the next line is appended raw, advancing i so the loop does
                        ' not read that line again. For example
                        ' 'NOTE;ENCODING=QUOTED-PRINTABLE:Caf=C3=' followed by '=A9' becomes
                        ' 'Caf=C3=A9' before decoding.
                        Do While val.EndsWith("=") AndAlso i + 1 < lines.Count
                            i += 1
                            val = val.Substring(0, val.Length - 1) & lines(i)
                        Loop
                        ' Decoded with the CHARSET parameter, or UTF-8 when it is absent or
                        ' unknown, so 'Caf=C3=A9' gives 'Café'.
                        val = QuotedPrintable(val, Charset(fieldData))
                    End If

                    ' Any exception while storing one property is swallowed, so a malformed
                    ' property drops only itself and not the card or the rest of the text.
                    Try
                        Taken(current, name, paramsCombined, fieldData, val, version)
                    Catch ex As Exception
                    End Try
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' CRLF and lone CR are first turned into LF so all three line-ending styles split the same
    ''' way. A physical line starting with a space or tab continues the previous logical line with
    ''' that one character removed: 'NOTE:Hello' then ' world' gives 'NOTE:Helloworld'. A
    ''' whitespace-led first line is kept as its own line.
    ''' </summary>
    Private Function Unfolded(text As String) As List(Of String)
        Dim result As New List(Of String)

        For Each physical As String In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))
            If result.Count > 0 AndAlso physical.Length > 0 AndAlso (physical(0) = " "c OrElse physical(0) = vbTab(0)) Then
                result(result.Count - 1) += physical.Substring(1)
            Else
                result.Add(physical)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Finds the first colon outside double quotes, so a colon inside a quoted parameter does not
    ''' end the name; everything after it, colons included, is the value. Text before the first
    ''' semicolon is the name, with any group prefix up to a dot dropped and the rest upper-cased:
    ''' 'item1.EMAIL;TYPE=work:a@b' gives EMAIL, 'TYPE=work' and 'a@b'. Returns False when no such
    ''' colon exists or the name is empty.
    ''' </summary>
    Private Function Split(line As String, ByRef name As String, ByRef parameters As String, ByRef value As String) As Boolean
        Dim inQuotes = False
        Dim colon = -1

        For i = 0 To line.Length - 1
            If line(i) = """"c Then inQuotes = Not inQuotes
            If line(i) = ":"c AndAlso Not inQuotes Then
                colon = i
                Exit For
            End If
        Next

        If colon < 0 Then Return False

        Dim left = line.Substring(0, colon)
        value = line.Substring(colon + 1)

        Dim semi = left.IndexOf(";"c)

        If semi < 0 Then
            name = left
            parameters = ""
        Else
            name = left.Substring(0, semi)
            parameters = left.Substring(semi + 1)
        End If

        Dim dot = name.IndexOf("."c)
        If dot >= 0 Then name = name.Substring(dot + 1)
        name = name.Trim().ToUpperInvariant()
        Return name <> ""

    End Function

    ''' <summary>
    ''' Parameters split on semicolons outside quotes; a piece without '=' is filed under TYPE, so
    ''' 'HOME;VOICE' becomes TYPE with HOME and VOICE, and a bare PREF also lands under TYPE. Values
    ''' split on commas outside quotes, are trimmed of spaces and quotes, and empties are dropped. A
    ''' repeated key appends to the same list, and a key whose values are all empty still gets an
    ''' entry, so ContainsKey sees it.
    ''' </summary>
    Private Function ParsedParameters(parameters As String) As Dictionary(Of String, List(Of String))
        Dim result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each piece In SplitOutsideQuotes(parameters, ";"c)
            If piece.Trim() = "" Then Continue For

            Dim eq = piece.IndexOf("="c)
            Dim key As String, vals As String

            If eq < 0 Then
                key = "TYPE"
                vals = piece
            Else
                key = piece.Substring(0, eq).Trim()
                vals = piece.Substring(eq + 1)
            End If

            If Not result.ContainsKey(key) Then result(key) = New List(Of String)

            For Each v In SplitOutsideQuotes(vals, ","c)
                Dim x = v.Trim().Trim(""""c)
                If x <> "" Then result(key).Add(x)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Always returns at least one element: null or empty text gives one empty string, and a
    ''' trailing separator gives a trailing empty piece, which callers filter. Quote characters stay
    ''' in the pieces.
    ''' </summary>
    Private Function SplitOutsideQuotes(text As String, separator As Char) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder
        Dim inQuotes = False

        For Each ch In If(text, "")
            If ch = """"c Then inQuotes = Not inQuotes
            If ch = separator AndAlso Not inQuotes Then
                result.Add(current.ToString)
                current.Clear()
            Else
                current.Append(ch)
            End If
        Next

        result.Add(current.ToString)
        Return result
    End Function

    ''' <summary>
    ''' The key matches case-insensitively through the dictionary's comparer, and the value through
    ''' OrdinalIgnoreCase.
    ''' </summary>
    Private Function Has(params As Dictionary(Of String, List(Of String)), key As String, value As String) As Boolean
        Dim values As List(Of String) = Nothing
        If Not params.TryGetValue(key, values) Then Return False
        Return values.Any(Function(V) V.Equals(value, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Only the first value of a repeated or comma-listed parameter is used; an absent key or an
    ''' empty list gives ''.
    ''' </summary>
    Private Function ParamValue(params As Dictionary(Of String, List(Of String)), key As String) As String
        Dim values As List(Of String) = Nothing
        If Not params.TryGetValue(key, values) OrElse values.Count = 0 Then Return ""
        Return values(0)
    End Function

    ''' <summary>
    ''' An unknown charset name makes GetEncoding throw, which is caught so decoding falls back to
    ''' UTF-8.
    ''' </summary>
    Private Function Charset(params As Dictionary(Of String, List(Of String))) As Encoding
        Try
            Dim name = ParamValue(params, "CHARSET")
            If name <> "" Then Return Encoding.GetEncoding(name)
        Catch ex As Exception
        End Try
        Return Encoding.UTF8
    End Function

    ''' <summary>
    ''' Each '=' followed by two hex digits becomes one raw byte; every other character, including
    ''' an '=' without valid hex after it, is encoded with the same charset and appended. The byte
    ''' list is decoded once at the end, so a multi-byte character spread over several '=XX' escapes
    ''' reassembles correctly.
    ''' </summary>
    Private Function QuotedPrintable(Value As String, Using_ As Encoding) As String
        Dim bytes As New List(Of Byte)
        Dim i = 0

        Do While i < Value.Length
            Dim c = Value(i)
            ' Two characters must follow the '=', at i+1 and i+2, so an '=' in either of the last
            ' two positions is taken literally.
            If c = "="c AndAlso i + 2 <= Value.Length - 1 Then
                Dim hex = Value.Substring(i + 1, 2)
                Dim code As Integer
                If Integer.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, code) Then
                    bytes.Add(CByte(code))
                    i += 3
                    Continue Do
                End If
            End If
            bytes.AddRange(Using_.GetBytes(c.ToString))
            i += 1
        Loop

        Return Using_.GetString(bytes.ToArray)

    End Function

    ''' <summary>
    ''' Nothing gives '', and text without a backslash is returned as is. '\n' or '\N' becomes CRLF;
    ''' any other escaped character is kept without its backslash, so '\,' gives ',' and '\\' gives
    ''' '\'. A lone trailing backslash stays.
    ''' </summary>
    Private Function Unescaped(value As String) As String
        If value Is Nothing OrElse value.IndexOf("\"c) < 0 Then Return If(value, "")

        Dim result As New StringBuilder
        Dim i = 0

        Do While i < value.Length
            Dim c = value(i)
            If c = "\"c AndAlso i + 1 < value.Length Then
                Dim n = value(i + 1)
                Select Case n
                    Case "n"c, "N"c
                        result.Append(vbCrLf)
                    Case Else
                        result.Append(n)
                End Select
                i += 2
            Else
                result.Append(c)
                i += 1
            End If
        Loop

        Return result.ToString
    End Function

    ''' <summary>
    ''' Splits only on unescaped separators: an escaped pair is copied whole so '\;' never splits,
    ''' and each piece is unescaped afterwards. 'Doe;John\;Jr' split on ';' gives 'Doe' and
    ''' 'John;Jr'. At least one piece is always returned.
    ''' </summary>
    Private Function Pieces(value As String, separator As Char) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder
        Dim i = 0

        Do While i < value.Length
            Dim c = value(i)

            If c = "\"c AndAlso i + 1 < value.Length Then
                current.Append(c).Append(value(i + 1))
                i += 2
            ElseIf c = separator Then
                result.Add(Unescaped(current.ToString))
                current.Clear()
                i += 1
            Else
                current.Append(c)
                i += 1
            End If
        Loop

        result.Add(Unescaped(current.ToString))
        Return result
    End Function

    ''' <summary>
    ''' Missing trailing components read as '', so an N value of just 'Doe' fills Family and leaves
    ''' the other parts empty.
    ''' </summary>
    Private Function Part(parts As List(Of String), index As Integer) As String
        Return If(index < parts.Count, parts(index).Trim, "")
    End Function

    ''' <summary>
    ''' Name arrives already upper-cased by Split. Structured values go through Pieces and free text
    ''' through Unescaped; UID, KIND, BDAY, ANNIVERSARY, GENDER and REV are only trimmed.
    ''' </summary>
    Private Sub Taken(card As Contact,
                       Name As String,
                       rawParameters As String,
                       params As Dictionary(Of String, List(Of String)),
                       value As String,
                       version As String)
        Select Case Name
            Case "UID" : card.Uid = value.Trim
            Case "KIND" : card.Kind = value.Trim.ToLowerInvariant
            Case "FN" : card.FormattedName = Unescaped(value).Trim
            ' Components are taken in the order family, given, additional, prefix, suffix; any
            ' further components are ignored.
            Case "N"
                Dim p = Pieces(value, ";"c)
                card.Family = Part(p, 0)
                card.Given = Part(p, 1)
                card.Additional = Part(p, 2)
                card.Prefix = Part(p, 3)
                card.Suffix = Part(p, 4)
            Case "NICKNAME"
                ' Several nicknames are joined with ', ' and blank ones dropped.
                card.Nickname = String.Join(", ", Pieces(value, ","c).
                                            Where(Function(P) P.Trim <> ""))
            Case "ORG"
                ' The first component is the organization; all later units are joined with ', '
                ' into Department, with blanks dropped.
                Dim parts = Pieces(value, ";"c)
                card.Organization = Part(parts, 0)
                card.Department = String.Join(", ", parts.Skip(1).
                                              Where(Function(P) P.Trim <> ""))
            Case "TITLE" : card.Title = Unescaped(value).Trim
            Case "ROLE" : card.Role = Unescaped(value).Trim
            Case "BDAY" : card.Birthday = value.Trim
            Case "ANNIVERSARY" : card.Anniversary = value.Trim
            Case "GENDER" : card.Gender = value.Trim
            Case "NOTE" : card.Note = Unescaped(value).Trim
            Case "REV" : card.Revision = ParsedTime(value.Trim)
            Case "TEL"
                Dim t = Unescaped(value).Trim
                ' A 'tel:' URI prefix is removed so only the number is stored.
                If t.StartsWith("tel:", StringComparison.OrdinalIgnoreCase) Then t = t.Substring(4)
                card.Phones.Add(Labeled(New ContactField(t), params))
            Case "EMAIL" : card.Emails.Add(Labeled(New ContactField(Unescaped(value).Trim), params))
            Case "URL" : card.Urls.Add(Labeled(New ContactField(Unescaped(value).Trim), params))
            Case "ADR"
                Dim p = Pieces(value, ";"c)
                ' Labeled's type constraint means ContactAddress is a ContactField, so it takes
                ' TYPE and PREF the same way. Value is set to the one-line form only after all
                ' parts are filled, and an address with no content is not added.
                Dim Address As New ContactAddress With {
                        .PoBox = Part(p, 0),
                        .Extended = Part(p, 1),
                        .Street = Part(p, 2),
                        .Locality = Part(p, 3),
                        .Region = Part(p, 4),
                        .PostalCode = Part(p, 5),
                        .Country = Part(p, 6)
                        }
                Labeled(Address, params)
                Address.Value = Address.OneLine
                If Not Address.IsEmpty Then card.Addresses.Add(Address)
            Case "CATEGORIES"
                For Each category In Pieces(value, ","c)
                    ' Names matched by IsSystemCategory are skipped on read.
                    If Not IsSystemCategory(category) Then card.AddCategory(category)
                Next
            Case "PHOTO" : TakenPhoto(card, params, value)
            ' These properties are dropped entirely; any other property falls to Case Else and is
            ' kept with its raw parameter text and decoded value so WrittenOne can write it back.
            Case "PRODID", "LABEL", "X-ABUID", "AGENT", "X-ABLABEL", "X-ABADR"
            Case Else
                card.Extras.Add(New ContactExtra With {.Name = Name, .Parameters = rawParameters, .Value = value})
        End Select
    End Sub

    ''' <summary>
    ''' Every TYPE value becomes a kind, and a PREF parameter of any value marks the field
    ''' preferred. The same object is returned so calls can be nested inline.
    ''' </summary>
    Private Function Labeled(Of T As ContactField)(Field As T, Params As Dictionary(Of String, List(Of String))) As T
        Dim word As List(Of String) = Nothing
        If Params.TryGetValue("TYPE", word) Then
            For Each kind In word
                Field.AddKind(kind)
            Next
        End If
        If Params.ContainsKey("PREF") Then Field.Preferred = True
        Return Field
    End Function

    ''' <summary>
    ''' Three forms are tried in order: a data: URI, a base64 body flagged by ENCODING=b or BASE64,
    ''' and otherwise a reference kept as text. In the embedded forms spaces and tabs are stripped
    ''' before decoding, and a decode failure leaves the card's photo fields as they were.
    ''' </summary>
    Private Sub TakenPhoto(card As Contact, params As Dictionary(Of String, List(Of String)), value As String)
        Dim text = value.Trim
        If text = "" Then Return

        If text.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
            ' An embedded data URI: the bytes go in PhotoBytes and Photo stays empty.
            Dim comma = text.IndexOf(","c)
            If comma < 0 Then Return
            ' The header is the text between 'data:' and the first comma, and its first ';'-part
            ' is the media type: 'data:image/png;base64,...' gives 'image/png', which TypeWord
            ' reduces to 'png'.
            Dim header = text.Substring(5, comma - 5)
            Dim mediaType = header.Split(";"c)(0)
            Try
                card.PhotoBytes = Convert.FromBase64String(text.Substring(comma + 1).Replace(" ", "").Replace(vbTab, ""))
                card.PhotoType = TypeWord(mediaType)
                card.Photo = ""
            Catch ex As Exception
            End Try

        ElseIf Has(params, "ENCODING", "b") OrElse Has(params, "ENCODING", "BASE64") Then
            ' vCard 3.0 embedded image: base64 with no data-URI header.
            Try
                card.PhotoBytes = Convert.FromBase64String(text.Replace(" ", "").Replace(vbTab, ""))
                ' TYPE is tried first, then MEDIATYPE; if neither is recognised, PhotoType stays
                ' ''.
                card.PhotoType = TypeWord(If(ParamValue(params, "TYPE"), ""))
                If card.PhotoType = "" Then card.PhotoType = TypeWord(ParamValue(params, "MEDIATYPE"))
                card.Photo = ""
            Catch ex As Exception
            End Try

        Else
            ' A reference: a path or a URL, as the card holds it.
            card.Photo = text
            card.PhotoBytes = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The name is trimmed and compared ignoring case; Nothing counts as ''.
    ''' </summary>
    Public Function IsSystemCategory(Name As String) As Boolean
        Dim word = If(Name, "").Trim()
        Return word.Equals("myContacts", StringComparison.OrdinalIgnoreCase) OrElse
               word.Equals("starred", StringComparison.OrdinalIgnoreCase) OrElse
               word.Equals("* My Contacts", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reduces a media type or bare name to one of jpeg, png, gif, bmp or webp, with 'jpg' and
    ''' 'image/jpeg' both giving 'jpeg'; anything else, including '', returns ''.
    ''' </summary>
    Public Function TypeWord(Named As String) As String
        Dim result = If(Named, "").Trim().ToLowerInvariant()
        If result.StartsWith("image/") Then result = result.Substring(6)
        Select Case result
            Case "jpeg", "jpg" : Return "jpeg"
            Case "png", "gif", "bmp", "webp" : Return result
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Identifies the image format from leading byte signatures and returns '' when none matches.
    ''' Input shorter than 12 bytes returns '' before any index is read; the last check reads up to
    ''' index 9.
    ''' </summary>
    Public Function Sniffed(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length < 12 Then Return ""
        If bytes(0) = &HFF AndAlso bytes(1) = &HD8 Then Return "jpeg"
        If bytes(0) = &H89 AndAlso bytes(1) = &H50 AndAlso bytes(2) = &H4E AndAlso bytes(3) = &H47 Then Return "png"
        If bytes(0) = &H47 AndAlso bytes(1) = &H49 AndAlso bytes(2) = &H46 Then Return "gif"
        If bytes(0) = &H42 AndAlso bytes(1) = &H4D Then Return "bmp"
        If bytes(0) = &H52 AndAlso bytes(1) = &H49 AndAlso bytes(8) = &H57 AndAlso bytes(9) = &H45 Then Return "webp"
        Return ""
    End Function

    ''' <summary>
    ''' The listed exact forms are tried first, then a general invariant-culture parse. Both assume
    ''' UTC when the text has no zone and return the value in UTC; text neither accepts gives
    ''' Nothing.
    ''' </summary>
    Private Function ParsedTime(value As String) As Date?
        If value = "" Then Return Nothing
        Dim result As Date

        Dim formats = New String() {"yyyyMMddTHHmmssZ", "yyyyMMddTHHmmss", "yyyy-MM-ddTHH:mm:ssZ",
                                    "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd", "yyyyMMdd"}
        If Date.TryParseExact(value, formats, CultureInfo.InvariantCulture,
                              DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                              result) Then Return result

        If Date.TryParse(value, CultureInfo.InvariantCulture,
                         DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                         result) Then Return result

        Return Nothing
    End Function

    ''' <summary>
    ''' Cards are written back to back in enumeration order; embedded is passed to each so a
    ''' referenced photo can be inlined.
    ''' </summary>
    Public Function Written(cards As IEnumerable(Of Contact),
                            Optional embedded As Func(Of Contact, Byte()) = Nothing) As String
        Dim result As New StringBuilder
        For Each card In cards
            result.Append(WrittenOne(card, embedded))
        Next
        Return result.ToString
    End Function

    ''' <summary>
    ''' Builds the card as a list of logical lines, then folds each and ends it with CRLF. Output is
    ''' always version 4.0, whatever version the card was read from.
    ''' </summary>
    Public Function WrittenOne(Card As Contact, Optional Embedded As Func(Of Contact, Byte()) = Nothing) As String
        Dim text As New List(Of String)

        text.Add("BEGIN:VCARD")
        text.Add("VERSION:4.0")
        text.Add("PRODID:" & ProductId)

        If Card.Uid <> "" Then text.Add("UID:" & Card.Uid)
        ' KIND is omitted when empty or 'individual'.
        If Card.Kind <> "" AndAlso Card.Kind <> "individual" Then text.Add("KIND:" & Card.Kind)

        ' FN is written on every card, even when DisplayName is empty.
        text.Add("FN:" & Escaped(Card.DisplayName))

        ' N is written only when some component is non-blank, and then with all five, so empty
        ' ones leave adjacent semicolons.
        If {Card.Family, Card.Given, Card.Additional, Card.Prefix, Card.Suffix}.Any(Function(P) P.Trim <> "") Then
            text.Add("N:" & String.Join(";", {Card.Family, Card.Given, Card.Additional, Card.Prefix, Card.Suffix}.Select(AddressOf Escaped)))
        End If
        If Card.Nickname.Trim <> "" Then text.Add("NICKNAME:" & Escaped(Card.Nickname))
        If Card.Organization.Trim <> "" OrElse Card.Department.Trim <> "" Then
            text.Add("ORG:" & Escaped(Card.Organization) & If(Card.Department.Trim = "", "", ";" & Escaped(Card.Department)))
        End If
        If Card.Title.Trim <> "" Then text.Add("TITLE:" & Escaped(Card.Title))
        If Card.Role.Trim <> "" Then text.Add("ROLE:" & Escaped(Card.Role))
        ' Dates and gender are written trimmed but not escaped, matching how Taken reads them.
        If Card.Birthday.Trim <> "" Then text.Add("BDAY:" & Card.Birthday.Trim)
        If Card.Anniversary.Trim <> "" Then text.Add("ANNIVERSARY:" & Card.Anniversary.Trim)
        If Card.Gender.Trim <> "" Then text.Add("GENDER:" & Card.Gender.Trim)

        For Each PhoneNumber In Card.Phones
            If PhoneNumber.Value.Trim <> "" Then text.Add("TEL" & Typed(PhoneNumber) & ":" & Escaped(PhoneNumber.Value.Trim))
        Next
        For Each EmailAddress In Card.Emails
            If EmailAddress.Value.Trim <> "" Then text.Add("EMAIL" & Typed(EmailAddress) & ":" & Escaped(EmailAddress.Value.Trim))
        Next
        ' Empty addresses are skipped; each of the seven parts is escaped separately so a ';'
        ' inside a part cannot shift the components.
        For Each Address In Card.Addresses
            If Address.IsEmpty Then Continue For

            text.Add("ADR" & Typed(Address) & ":" & String.Join(";", New String() {
                     Address.PoBox, Address.Extended, Address.Street, Address.Locality,
                     Address.Region, Address.PostalCode, Address.Country}.Select(AddressOf Escaped)))
        Next
        For Each Location In Card.Urls
            ' URL values are written without escaping, so commas and semicolons in a URL stay
            ' literal.
            If Location.Value.Trim <> "" Then text.Add("URL" & Typed(Location) & ":" & Location.Value.Trim)
        Next

        If Card.Categories.Count > 0 Then text.Add("CATEGORIES:" & String.Join(",", Card.Categories.Select(AddressOf Escaped)))
        If Card.Note.Trim <> "" Then text.Add("NOTE:" & Escaped(Card.Note))

        Dim photo = PhotoWritten(Card, Embedded)
        If photo <> "" Then text.Add(photo)

        ' A card without a revision is stamped with the current UTC time, so two writes of the
        ' same card can differ in this line.
        text.Add("REV:" & If(Card.Revision, DateTime.UtcNow).ToUniversalTime.ToString("yyyyMMdd'T'HHmmss'Z'",
                 System.Globalization.CultureInfo.InvariantCulture))

        ' Extras come after REV, following all known properties; an extra with an empty name is
        ' not written.
        For Each Copy In Card.Extras
            If Copy.Name <> "" Then text.Add(Copy.Line)
        Next
        text.Add("END:VCARD")

        Dim result As New StringBuilder
        For Each Line In text
            result.Append(Folded(Line)) : result.Append(vbCrLf)
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' Kinds home and work with Preferred set give ';TYPE=home,work;PREF=1'. Kinds are joined as
    ''' stored, without escaping.
    ''' </summary>
    Private Function Typed(Field As ContactField) As String
        Dim result = ""
        If Field.Kinds.Count > 0 Then result &= ";TYPE=" & String.Join(",", Field.Kinds)
        If Field.Preferred Then result &= ";PREF=1"
        Return result
    End Function

    ''' <summary>
    ''' Stored bytes take priority. Without them, when there is a photo reference and an Embedded
    ''' callback, the callback supplies bytes whose type is sniffed from their content; if it
    ''' throws, the reference is written instead. An empty byte array also falls through to the
    ''' reference.
    ''' </summary>
    Private Function PhotoWritten(Card As Contact, Embedded As Func(Of Contact, Byte())) As String
        Dim bytes = Card.PhotoBytes
        Dim mediaType = Card.PhotoType

        If bytes Is Nothing AndAlso Embedded IsNot Nothing AndAlso Card.Photo <> "" Then
            Try
                bytes = Embedded(Card)
                If bytes IsNot Nothing Then mediaType = Sniffed(bytes)
            Catch ex As Exception
                bytes = Nothing
            End Try
        End If

        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
            ' A missing type is sniffed from the bytes and otherwise defaults to jpeg.
            If mediaType = "" Then mediaType = Sniffed(bytes)
            If mediaType = "" Then mediaType = "jpeg"
            Return "PHOTO:data:image/" & mediaType & ";base64," & Convert.ToBase64String(bytes)
        End If

        If Card.Photo.Trim <> "" Then Return "PHOTO:" & Card.Photo.Trim
        Return ""
    End Function

    ''' <summary>
    ''' Backslashes must be doubled first, or the backslashes added by later replacements would be
    ''' doubled too. CRLF is replaced before LF and CR so it becomes one '\n', not two. 'a,b;c'
    ''' gives 'a\,b\;c'; colons are left as they are.
    ''' </summary>
    Public Function Escaped(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""

        Return value.Replace("\", "\\").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n").Replace(",", "\,").Replace(";", "\;")
    End Function

    ''' <summary>
    ''' Folds so no physical line exceeds 75 UTF-8 bytes before its CRLF. After the first fold the
    ''' limit drops to 74 because each continuation line starts with one space. A 160-byte ASCII
    ''' line becomes 75 bytes, then a space plus 74, then a space plus 11.
    ''' </summary>
    Private Function Folded(Line As String) As String
        If Encoding.UTF8.GetByteCount(Line) <= 75 Then Return Line

        Dim Result As New StringBuilder
        Dim Current As New StringBuilder
        Dim Size = 0, limit = 75

        For Each c In Line
            ' Sizes are counted in bytes, not characters, so a multi-byte character is never split
            ' across a fold. A surrogate pair counts 4 bytes on its first half and none on its
            ' second, so the pair stays together.
            Dim length = If(Char.IsLowSurrogate(c), 0, If(Char.IsHighSurrogate(c), 4, Encoding.UTF8.GetByteCount(c.ToString)))
            If Size + length > limit Then
                Result.Append(Current.ToString) : Result.Append(vbCrLf) : Result.Append(" ")
                Current.Clear()
                Size = 0
                limit = 74
            End If
            Current.Append(c)
            Size += length
        Next

        Result.Append(Current.ToString)
        Return Result.ToString
    End Function

End Module
