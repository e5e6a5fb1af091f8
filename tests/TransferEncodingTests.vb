Imports System.Text
Imports System.Xml
Imports Xunit

Public Class TransferEncodingTests

    <Fact>
    Public Sub EncodesHeaderAsQEncodedWordInTheGivenCharset()
        ' The charset name is written as given, the space becomes "_", and é's UTF-8 bytes become
        ' =C3=BD.
        Assert.Equal("=?UTF-8?Q?dobr=C3=BD_den?=", EncodeMIMEHeader("dobrý den", "UTF-8"))
        ' "?" is escaped inside the word, and the bytes follow iso-8859-2.
        Assert.Equal("=?iso-8859-2?Q?dobr=FD_den=3F?=", EncodeMIMEHeader("dobrý den?", "iso-8859-2"))
    End Sub

    <Fact>
    Public Sub EncodingIsSkippedForPlainOrAlreadyEncodedText()
        ' Plain ASCII text, comma included, is returned unencoded.
        Assert.Equal("Hello, you", EncodeMIMEHeader("Hello, you", "UTF-8"))
        ' The existing encoded word is kept as it is; only the comma after it becomes =2C.
        Assert.Equal("=?utf-8?Q?x?==2C y", EncodeMIMEHeader("=?utf-8?Q?x?=, y", "", False, True))
        ' An empty charset falls back to UTF-8, and with the third argument True the comma, space,
        ' CR and LF are all escaped.
        Assert.Equal("=?UTF-8?Q?=C3=A9=2C=20a=0D=0A?=", EncodeMIMEHeader("é, a" & vbCrLf, "", True, True))
        ' Nothing gives "".
        Assert.Equal("", EncodeMIMEHeader(Nothing, "UTF-8"))
    End Sub

    <Fact>
    Public Sub CharacterAndCharsetChecks()
        ' A tab counts as needing encoding, while CRLF and character 128 do not.
        Assert.True(StringNeedsEncoding("a" & vbTab))
        Assert.False(StringNeedsEncoding("a" & vbCrLf & ChrW(128)))
        Assert.True(IsMultibyteCharset("utf-8"))
        ' "UTF" without a number is not reported as multibyte.
        Assert.False(IsMultibyteCharset("UTF"))
        Assert.True(HasExtendedChars("café"))
        Assert.False(HasExtendedChars("cafe"))
    End Sub

    <Fact>
    Public Sub DecodesQAndBWordsInCodePageCharsets()
        Dim sCharset As String = ""
        ' Text around an encoded word is kept, and the ByRef charset ends up holding the last
        ' word's charset.
        Assert.Equal("Re: dobrý den!", DecodeMIMEHeader("Re: =?iso-8859-2?Q?dobr=FD_den?=!", sCharset))
        Assert.Equal("Привет", DecodeMIMEHeader("=?koi8-r?B?8NLJ18XU?=", sCharset))
        Assert.Equal("koi8-r", sCharset)
        Assert.Equal("été", DecodeMIMEHeader("=?UTF-8?Q?=C3=A9t=C3=A9?=", sCharset))
        ' Plain text has its outer spaces trimmed.
        Assert.Equal("plain text", DecodeMIMEHeader("  plain text ", sCharset))
    End Sub

    <Fact>
    Public Sub AdjacentBWordsDecodeAsOneByteRun()
        Dim sCharset As String = ""
        ' The bytes of the two adjacent B words are joined before charset decoding, which is what
        ' makes the expected text come out.
        Assert.Equal("aéb", DecodeMIMEHeader("=?utf-8?B?YcM=?==?utf-8?B?qWI=?=", sCharset))
    End Sub

    <Fact>
    Public Sub UnknownEncodingKeepsTextBeforeTheWordOnce()
        Dim sCharset As String = ""
        ' An unknown encoding letter leaves the word's raw text in place, and the text before it
        ' appears only once.
        Assert.Equal("Re: abc tail", DecodeMIMEHeader("Re: =?utf-8?X?abc?= tail", sCharset))
    End Sub

    <Fact>
    Public Sub DecodeFallsBackOnBadBase64AndTextThatXmlRejects()
        Dim sCharset As String = ""
        ' Base64 that cannot be decoded returns the whole input unchanged, outer spaces included.
        Assert.Equal(" =?utf-8?B?YWI?= ", DecodeMIMEHeader(" =?utf-8?B?YWI?= ", sCharset))
        ' When the decoded text holds a character that XML rejects, each non-ASCII byte comes out
        ' as "?" while the control character is kept.
        Assert.Equal("caf??" & ChrW(1), DecodeMIMEHeader("=?utf-8?Q?caf=C3=A9=01?=", sCharset))
        ' A NUL byte becomes a space.
        Assert.Equal("a b", DecodeMIMEHeader("=?utf-8?Q?a=00b?=", sCharset))
    End Sub

    <Fact>
    Public Sub WordsPastTheHundredthAreKeptAsTheyStand()
        Dim sCharset As String = ""
        Dim sHeader As String = String.Concat(Enumerable.Repeat("=?utf-8?Q?a?= ", 101)) & "end"
        ' Only the first 100 words are decoded, with single spaces between them; the 101st and the
        ' rest stay as written.
        Assert.Equal(String.Join(" ", Enumerable.Repeat("a", 100)) & " =?utf-8?Q?a?= end", DecodeMIMEHeader(sHeader, sCharset))
    End Sub

    <Fact>
    Public Sub CharsetOrCodePageIsChosenFromTheName()
        ' "CP" followed by digits gives a numeric code page, other names pass through as given,
        ' and an empty name gives "UTF-8".
        Assert.Equal(1252, GetValidCharsetOrCodePage("CP1252"))
        Assert.Equal("cpx", GetValidCharsetOrCodePage("cpx"))
        Assert.Equal("UTF-8", GetValidCharsetOrCodePage(""))
        Assert.Equal("koi8-r", GetValidCharsetOrCodePage("koi8-r"))
    End Sub

    <Fact>
    Public Sub Base64DecodesWrappedAndUnpaddedForms()
        ' CRLF and tab are ignored, and missing padding is accepted.
        Assert.Equal("abcdefg", Encoding.ASCII.GetString(ConvertFromBase64String("YWJj" & vbCrLf & "ZGVm" & vbCrLf & vbTab & "Zw")))
        Assert.Equal("AEE", BI_B64Encode("A"))
        ' The encoder writes no padding, and its output decodes back to the same text.
        Assert.Equal("Hé", BI_B64Decode(BI_B64Encode("Hé")))
        Assert.True(IsB64Char(AscW("+"c)))
        Assert.True(IsB64Char(AscW("z"c)))
        ' The padding character and "-" are not counted as Base64 characters.
        Assert.False(IsB64Char(AscW("="c)))
        Assert.False(IsB64Char(AscW("-"c)))
    End Sub

    <Fact>
    Public Sub Base64FallsBackToRawBytesAfterTheBlankLine()
        ' The 84 Base64 characters give 63 bytes, then the bytes from the LF of the first CRLF
        ' onward are copied raw: 63 + 6 = 69.
        Dim aBytes() As Byte = ConvertFromBase64String(New String("A"c, 84) & vbCrLf & vbCrLf & "hi!")
        Assert.Equal(69, aBytes.Length)
        Assert.Equal(vbLf & vbCrLf & "hi!", Encoding.ASCII.GetString(aBytes, 63, 6))
        ' Without the blank line, an invalid character throws FormatException.
        Assert.Throws(Of FormatException)(Function() ConvertFromBase64String(New String("A"c, 84) & "!"))
    End Sub

    <Fact>
    Public Sub XmlAndJavaScriptTextIsEscapedAndRestored()
        Dim sXml As String = EncodeXMLString("a&b<c>:@")
        ' "&", "<" and ">" become named entities, and ":" and "@" numeric ones.
        Assert.Equal("a&amp;b&lt;c&gt;&#58;&#64;", sXml)
        Assert.Equal("a&b<c>:@", UnEncodeXMLString(sXml))
        ' An entity that was already in the input survives a round trip exactly.
        Assert.Equal("&lt;", UnEncodeXMLString(EncodeXMLString("&lt;")))
        Assert.Equal("", EncodeXMLString(Nothing))
        Assert.Equal("'it\'s \""q\"" \x3C\x26>\\\n\u00E9'", EncodeJsString("it's ""q"" <&>\" & vbLf & "é", "'"))
        ' With no quote character given, Nothing yields a pair of double quotes.
        Assert.Equal("""""", EncodeJsString(Nothing))
        Assert.Equal("it&#39;s", EncodeJSSafeString("it's"))
        Assert.Equal("00042", ZeroPrefixString("42", 5))
        ' Text longer than the width is returned unchanged.
        Assert.Equal("123456", ZeroPrefixString("123456", 5))
    End Sub

    <Fact>
    Public Sub ElementsWrapTextInCdataOrBase64()
        ' "]]>" in the text is split across two CDATA sections so neither one closes early.
        Assert.Equal("<s><![CDATA[a]]]]><![CDATA[>b]]></s>", WriteElement("s", "a]]>b"))
        ' With False the text gets no CDATA wrapper, and the control character becomes a space.
        Assert.Equal("<s>a b</s>", WriteElement("s", "a" & ChrW(1) & "b", False))
        ' The last argument True writes the text as Base64, marked with e="b64".
        Assert.Equal("<s e=""b64"">YQE=</s>", WriteElement("s", "a" & ChrW(1), True, True))
        ' With these flags the control character is kept inside the CDATA.
        Assert.Equal("<![CDATA[a" & ChrW(1) & "]]>", CDATA("a" & ChrW(1), True, False))
        Assert.Equal("", CDATA(Nothing))
        Assert.False(IllegalXMLCharacter(ChrW(&HFFFE)))
        Assert.True(IllegalXMLCharacter(vbTab))
        ' A lone surrogate makes the check fail, while an empty string passes.
        Assert.False(StringContainsLegalXMLCharacters("ok" & ChrW(&HD800)))
        Assert.True(StringContainsLegalXMLCharacters(""))
    End Sub

    <Fact>
    Public Sub XmlNodeTextIsReadOrNothing()
        Dim oDoc As New XmlDocument()
        oDoc.LoadXml("<r><a>x<b>y</b></a></r>")
        ' The text of all descendants is joined in document order.
        Assert.Equal("xy", GetXMLNodeText(CType(oDoc.DocumentElement.FirstChild, XmlElement)))
        Assert.Null(GetXMLNodeText(Nothing))
    End Sub

End Class
