Imports System.Text
Imports Xunit

Public Class StringsTests

    ''' <summary>
    ''' A folded Subject continued with a tab, a To with a space before its colon, a second Subject,
    ''' and a Content-Type whose parameter sits on a continuation line, then the blank line and
    ''' body.
    ''' </summary>
    Private Const HEADER_BLOCK As String = "Received: by x" & vbCrLf &
        "From: Bob <bob@x.test>" & vbCrLf &
        "Subject: Hello" & vbCrLf &
        vbTab & "world" & vbCrLf &
        "To : ann@x.test" & vbCrLf &
        "Subject: Second" & vbCrLf &
        "Content-Type: multipart/mixed;" & vbCrLf &
        " boundary=""b1""" & vbCrLf &
        "X-Id: 42" & vbCrLf & vbCrLf & "body"

    <Fact>
    Public Sub ReadsFieldsFromHeaderBlock()
        ' The name matches case-insensitively, the first Subject wins, and the fold's CRLF is
        ' removed while the tab is kept.
        Assert.Equal("Hello" & vbTab & "world", GetHeaderItem(HEADER_BLOCK, "subject"))
        ' A space between the field name and its colon is still accepted.
        Assert.Equal("ann@x.test", GetHeaderItem(HEADER_BLOCK, "To"))
        Assert.Equal("42", GetHeaderItem(HEADER_BLOCK, "X-Id"))
        ' A prefix of a field name does not count as a match.
        Assert.Equal("", GetHeaderItem(HEADER_BLOCK, "Subj"))
        ' The value is cut at the ";", so the parameter on the next line is left out.
        Assert.Equal("multipart/mixed", GetMimeSectionFieldFromBuffer(HEADER_BLOCK, "Content-Type:"))
        ' Passing the whole first line as the key returns the continuation line's text with its
        ' leading space trimmed.
        Assert.Equal("boundary=""b1""", GetMimeSectionFieldFromBuffer(HEADER_BLOCK, "Content-Type: multipart/mixed;"))
        ' The quotes around the value are kept.
        Assert.Equal("""b1""", GetBaseHeaderItem("Content-Type: multipart/mixed;" & vbCrLf & "boundary=""b1""", "boundary="))
        ' A trailing ";" is removed from the value.
        Assert.Equal("7bit", GetBaseHeaderItem("charset=utf-8" & vbCrLf & "encoding=7bit;", "encoding="))
    End Sub

    <Fact>
    Public Sub SplitsAddressIntoAliasAndAddress()
        Assert.Equal("Bob Smith", GetAddressAliasPart("Bob Smith <bob@x.test>"))
        Assert.Equal("bob@x.test", GetAddressPart("Bob Smith <bob@x.test>"))
        ' The quotes around an alias are removed, and the comma inside them does not split it.
        Assert.Equal("Smith, Bob", GetAddressAliasPart("""Smith, Bob"" <bob@x.test>"))
        ' An encoded word in the alias is decoded.
        Assert.Equal("José", GetAddressAliasPart("=?utf-8?Q?Jos=C3=A9?= <j@x.test>"))
        ' With no alias, the address itself serves as the alias.
        Assert.Equal("bob@x.test", GetAddressAliasPart("<bob@x.test>"))
        ' A parenthesised comment and the outer spaces are removed from the address.
        Assert.Equal("bob@x.test", GetAddressPart(" bob@x.test (Bob) "))
        Assert.Equal("bob@x.test", GetAddressPart("Bob <bob@x.test (home)>"))
        ' A square-bracket tag is taken as the address, and the text before it as the alias.
        Assert.Equal("Bob", GetAddressAliasPart("Bob [MOBILE:123]"))
        Assert.Equal("[MOBILE:123]", GetAddressPart("Bob [MOBILE:123]"))
    End Sub

    <Fact>
    Public Sub FoldsLongAddressLists()
        Dim a1 As String = New String("a"c, 30), a2 As String = New String("b"c, 30), a3 As String = New String("c"c, 30), a4 As String = New String("d"c, 30)
        ' Addresses are joined with ", " until the line would grow too long; the fourth
        ' 30-character address then starts a folded line after "," CRLF and a tab.
        Assert.Equal(a1 & ", " & a2 & ", " & a3 & "," & vbCrLf & vbTab & a4, FormatAddressHeader(a1 & "," & a2 & ", " & a3 & "," & a4))
        ' A space before a comma is dropped, giving ", " between addresses.
        Assert.Equal("a@x.test, b@x.test", FormatAddressHeader("a@x.test , b@x.test"))
        ' A single address is returned untouched, its spaces included.
        Assert.Equal(" a@x.test ", FormatAddressHeader(" a@x.test "))
        Assert.Equal("", FormatAddressHeader(""))
    End Sub

    <Fact>
    Public Sub TurnsHtmlIntoTextAndTextIntoHtml()
        Dim sHtml As String = "<html><head><title>T</title><style>p{}</style></head><body><p>Hello&nbsp;<b>you</b></p>" & vbCrLf & "<script>x()</script><td>Bye</td></body></html>"
        ' Title, style and script text vanish, &nbsp; becomes a space, and the p and td tags
        ' become line breaks, a CRLF pair ending up before Bye.
        Assert.Equal(vbCrLf & "Hello you" & vbCrLf & vbCrLf & "Bye", StripTags(sHtml, True))
        ' False writes the same breaks as <br>.
        Assert.Equal("<br>Hello you<br><br>Bye", StripTags(sHtml, False))
        ' Tag names are matched regardless of case.
        Assert.Equal("Hi", StripTags("<STYLE>p{}</STYLE>Hi", True))
        ' True turns both CRLF and a bare LF into <br/>.
        Assert.Equal("&lt;a&gt;<br/>b<br/>", HTMLEncode("<a>" & vbCrLf & "b" & vbLf, True))
        Assert.Equal("&lt;a&gt;" & vbCrLf, HTMLEncode("<a>" & vbCrLf))
        ' HTMLFormatText turns CRLF into <br /> but leaves a bare LF as it is.
        Assert.Equal("&lt;a&gt;<br />b" & vbLf, HTMLFormatText("<a>" & vbCrLf & "b" & vbLf))
    End Sub

    <Fact>
    Public Sub ScriptBlocksAreRemovedOnlyWhenClosed()
        ' Script tags match in any case and with attributes, and each block is removed with its
        ' content.
        Assert.Equal("abc", StripOutScriptBlocks("a<script>x</script>b<Script type=1>y</script>c"))
        ' A script tag that is never closed is left in place.
        Assert.Equal("a<script>x", StripOutScriptBlocks("a<script>x"))
        Assert.Equal("ab", StripOutScriptBlocks("a<script>x</SCRIPT>b"))
    End Sub

    <Fact>
    Public Sub ReadsDelimitedListsAndSubstrings()
        ' Indexes start at 1; 0 or a position past the end gives "".
        Assert.Equal("b", GetListItem("a,b,c", ",", 2))
        Assert.Equal("", GetListItem("a,b,c", ",", 4))
        Assert.Equal("", GetListItem("a,b,c", ",", 0))
        ' Quoted items keep their inner commas and lose their quotes.
        Assert.Equal("a", GetListItemEx("""a"",""b,c""", ",", 1))
        Assert.Equal("b,c", GetListItemEx("""a"",""b,c""", ",", 2))
        ' The start marker matches case-insensitively, and a missing end marker gives "".
        Assert.Equal("5", GetSubString("x=[5];", "X=[", "]"))
        Assert.Equal("", GetSubString("x=[5;", "x=[", "]"))
        ' Runs of whitespace, tab included, shrink to one space and the ends are trimmed: "  v\t w
        ' " gives "v w".
        Assert.Equal("v w", GetSubStringEx("k:  v" & vbTab & " w ;", "k:", ";"))
        ' Overlapping matches count: "aa" occurs at positions 0 and 1 of "aaa", giving 2.
        Assert.Equal(2, CountItems("aaa", "aa"))
        Assert.Equal(3, GetFieldCount("a,b,c", ","))
        ' An empty string counts as one field.
        Assert.Equal(1, GetFieldCount("", ","))
        ' The count comes back as a string, and the match is case-sensitive, so "A" is not
        ' counted.
        Assert.Equal("2", GetTokenCount("aAa", "a"))
    End Sub

    <Fact>
    Public Sub FastSplitterTakesOneLine()
        ' The data opens with a bare LF and then uses CRLF and a lone CR as line ends.
        Dim sData As String = vbLf & "l1" & vbCrLf & "l2" & vbCr & "l3"
        Dim sLine As String = ""
        ' The leading LF is skipped, and the first line is returned and removed from sData
        ' together with its ending.
        FastSplitter(sData, sLine)
        Assert.Equal("l1", sLine)
        FastSplitter(sData, sLine)
        Assert.Equal("l2", sLine)
        Assert.Equal("l3", sData)
        sData = vbCr & "l4"
        ' A leading CR yields an empty line and is itself consumed.
        FastSplitter(sData, sLine)
        Assert.Equal("", sLine)
        Assert.Equal("l4", sData)
    End Sub

    <Fact>
    Public Sub SearchFilterMatchesWordsOrQuotedPhrases()
        ' One whitespace-separated word that matches without regard to case is enough.
        Assert.True(PatternMatches("Hello World", "foo WORLD"))
        Assert.False(PatternMatches("Hello World", "foo bar"))
        ' An empty filter matches any text.
        Assert.True(PatternMatches("anything", ""))
        ' A quoted phrase matches as a substring, so "big dog" is found inside "big dogs".
        Assert.True(PatternMatches("big dogs", """big dog"""))
        Assert.False(PatternMatches("a big cat", """big dog"""))
        ' A phrase and a plain word can be mixed, and either one matching is enough.
        Assert.True(PatternMatches("the cat", """big dog"" cat"))
        ' A quote that is never closed still matches the text after it.
        Assert.True(PatternMatches("say ""hi", """hi"))
        Assert.True(ExistsInString("Hello", {" ", "ELL"}))
        ' A Nothing list gives False.
        Assert.False(ExistsInString("Hello", Nothing))
    End Sub

    <Fact>
    Public Sub ConvertsCharsetsAndBytes()
        Dim aKoi8() As Byte = Encoding.GetEncoding("koi8-r").GetBytes("Привет")
        Assert.Equal("Привет", LocalizeStringToUTFString("koi8-r", aKoi8))
        ' The result is UTF-8 bytes, three of them here for a single source byte.
        Assert.Equal(New Byte() {&HE2, &H82, &HAC}, LocalizeStringToByteArray("ISO-8859-1", New Byte() {&H80}))
        ' An unknown charset name returns the bytes unchanged.
        Assert.Equal(New Byte() {&H61}, LocalizeStringToByteArray("no-such-charset", New Byte() {&H61}))
        Assert.Equal("é", ConvertByteArrayToUTF8String(New Byte() {&HC3, &HA9}))
        Assert.Equal("ý", ConvertByteArrayToUTF8String(New Byte() {&HFD}, "iso-8859-2"))
        Assert.Equal(New Byte() {&HC3, &HA9}, ConvertStringToByteArray("é", "utf-8"))
        ' é becomes the single byte 233, and a character above 255 becomes a space (32).
        Assert.Equal(New Byte() {97, 233, 32}, ConvertStringToByteArrayEx("aé" & ChrW(&H410)))
        Dim aBytes() As Byte = Nothing
        StringToByteArray("ab", aBytes)
        Assert.Equal(New Byte() {97, 98}, aBytes)
        Dim sOut As String = ""
        ' The bytes are read as UTF-16 little-endian, two per character.
        ByteArrayToString(New Byte() {97, 0, 98, 0}, sOut)
        Assert.Equal("ab", sOut)
        ByteArrayToStringASCII(New Byte() {97, 98}, sOut)
        Assert.Equal("ab", sOut)
    End Sub

    <Fact>
    Public Sub QuotesXPathLiterals()
        ' Double quotes are used unless the text contains one; then single quotes are used, and
        ' text with both kinds is built with concat.
        Assert.Equal("""abc""", XPathLiteral("abc"))
        Assert.Equal("'a""b'", XPathLiteral("a""b"))
        Assert.Equal("concat(""a"", '""', ""b'c"")", XPathLiteral("a""b'c"))
        Assert.Equal("concat('""', ""x'"")", XPathLiteral("""x'"))
        ' FixXPath builds its concat in a different form, starting with an empty literal.
        Assert.Equal("concat('','it',""'"",'s')", FixXPath("it's"))
    End Sub

    <Fact>
    Public Sub MakesMimeBoundariesAndIds()
        ' 32 uppercase hex digits with no dashes.
        Assert.Matches("^[0-9A-F]{32}$", getGUID())
        Dim sBoundary As String = GetBoundary()
        Assert.Matches("^--=_Part_[0-9A-F]{32}$", sBoundary)
        ' Each call makes a new boundary.
        Assert.NotEqual(sBoundary, GetBoundary())
    End Sub

    <Fact>
    Public Sub ConvertsValues()
        ' "+" becomes a space, and %E9 decodes as one byte to é.
        Assert.Equal("a b!+é", URLDecode("a+b%21%2B%E9"))
        ' A bad escape empties the whole result, while a lone trailing "%" is kept.
        Assert.Equal("", URLDecode("%zz"))
        Assert.Equal("a%", URLDecode("a%"))
        ' The result is padded to whole bytes: 5 gives 8 digits and 256 gives 16.
        Assert.Equal("00000101", DecToBinString(5))
        Assert.Equal("0000000100000000", DecToBinString(256))
        Assert.True(BoolFromString("True"))
        ' Any non-zero number is true, and words other than True, such as "yes", are false.
        Assert.True(BoolFromString("5"))
        Assert.False(BoolFromString("0"))
        Assert.False(BoolFromString("yes"))
        Assert.Equal("TRUE", BoolToString(True))
        Assert.Equal("FALSE", BoolToString(False))
        Assert.Equal(12L, SafeStringToLong(12.5))
        ' Halves round to even: 12.5 gives 12 and 13.5 gives 14.
        Assert.Equal(14L, SafeStringToLong(13.5))
        ' "true" converts to 1, and non-numeric text to 0.
        Assert.Equal(1L, SafeStringToLong("true"))
        Assert.Equal(0L, SafeStringToLong("x"))
        Assert.Equal("000", LeadingZeros(5, 2))
        ' Spaces, CR and LF are removed, but the tab stays.
        Assert.Equal("ab" & vbTab & "c", RemoveWhitespace("a b" & vbCrLf & vbTab & "c"))
    End Sub

End Class
