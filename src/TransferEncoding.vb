Imports System
Imports System.Text
Imports System.Xml

''' <summary>
''' Text encoding helpers for mail headers, XML output and JavaScript strings.
''' </summary>
Public Module TransferEncoding

#Region "Base64 Functions"
    '======================================================================
    '==================== Base64 Sub Routines ===========================
    '======================================================================
    Private Const ASCII_A& = 65
    Private Const ASCII_Z& = 90
    Private Const ASCII_LC_a& = 97
    Private Const ASCII_LC_z& = 122
    Private Const ASCII_0& = 48
    Private Const ASCII_9& = 57
    Private Const ASCII_Plus& = 43
    Private Const ASCII_Slash& = 47
    ''' <summary>
    ''' Accepts only A-Z, a-z, 0-9, "+" and "/". The padding "=" returns False.
    ''' </summary>
    Public Function IsB64Char(ByVal CharVal As Long) As Boolean
        Dim bIsUpper As Boolean
        Dim bIsLower As Boolean
        Dim bIsNumber As Boolean
        Dim bIsPlus As Boolean
        Dim bIsSlash As Boolean
        bIsUpper = (CharVal >= ASCII_A) And (CharVal <= ASCII_Z)
        bIsLower = (CharVal >= ASCII_LC_a) And (CharVal <= ASCII_LC_z)
        bIsNumber = (CharVal >= ASCII_0) And (CharVal <= ASCII_9)
        bIsPlus = (CharVal = ASCII_Plus)
        bIsSlash = (CharVal = ASCII_Slash)
        IsB64Char = (bIsUpper Or bIsLower Or bIsNumber Or bIsPlus Or bIsSlash)
    End Function

    ''' <summary>
    ''' Replaces an apostrophe with HTML code &#39; to prevent an apostrophe from breaking the JavaScript
    ''' </summary>
    ''' <param name="InString">String to work with</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EncodeJSSafeString(ByRef InString As String) As String
        Dim sTmp As String
        ' Nothing input throws here. The ByRef argument is never changed.
        sTmp = InString.Replace("'", "&#39;")
        If sTmp Is Nothing Then
            Return ""
        End If
        Return sTmp
    End Function

    ''' <summary>
    ''' Items are separated by commas with no spaces, as IsMultibyteCharset matches whole items
    ''' between commas.
    ''' </summary>
    Private Const MULTIBYTE_CHARSET_LIST As String = "BIG5,UTF-8,GB2312,X-CNS11643-1,X-CNS11643-2,EUC-JP,EUC-KR,X-EUC-TW,ISO-2022-JP,ISO-2022-KR,KOI8-R"

    ''' <summary>
    ''' The empty string and Nothing both give just the two quote characters.
    ''' </summary>
    Public Function EncodeJsString(ByVal s As String, Optional ByVal sQuoteChar As String = """") As String
        Dim sb As New StringBuilder()
        sb.Append(sQuoteChar)
        If Not String.IsNullOrEmpty(s) Then
            Dim c As Char
            Dim i As Integer
            For Each c In s
                Select Case c
                    Case "'"c
                        sb.Append("\'")
                    Case """"c
                        sb.Append("\""")
                    Case "\"c
                        sb.Append("\\")
                    Case ControlChars.Back
                        sb.Append("\b")
                    Case ControlChars.FormFeed
                        sb.Append("\f")
                    Case ControlChars.Lf
                        sb.Append("\n")
                    Case ControlChars.Cr
                        sb.Append("\r")
                    Case ControlChars.Tab
                        sb.Append("\t")
                    ' The characters <, & and " are written as hex escapes so the result can sit
                    ' inside HTML script markup.
                    Case "<"c
                        sb.Append("\x3C")
                    Case """"c
                        sb.Append("\x22")
                    Case "&"c
                        sb.Append("\x26")
                    Case Else
                        i = AscW(c)
                        If (i < 32 OrElse i > 127) Then
                            sb.AppendFormat("\u{0:X04}", i)
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
        End If
        sb.Append(sQuoteChar)
        Return sb.ToString()
    End Function

    Public Function EncodeXMLString(ByRef sInput As String) As String
        Dim sTmp As String
        Dim sSafeString As String
        sSafeString = ""
        If Not String.IsNullOrEmpty(sInput) Then
            ' The ampersand is replaced first so the entities added below are not escaped again.
            sSafeString = sInput.Replace("&", "&amp;")
            ' The colon and at sign are also written as numeric references. Empty or Nothing input
            ' gives "".
            sSafeString = sSafeString.Replace(":", "&#58;")
            sSafeString = sSafeString.Replace("@", "&#64;")
            sSafeString = sSafeString.Replace("<", "&lt;")
            sSafeString = sSafeString.Replace(">", "&gt;")
            sTmp = sSafeString
        Else
            sTmp = ""
        End If
        EncodeXMLString = sTmp

    End Function
    Public Function UnEncodeXMLString(ByRef InString As String) As String
        'Function converts an encoded XML string and hex value back to its origional form
        Dim strOut As String
        ' Reverses the replacements made by EncodeXMLString. Nothing throws.
        strOut = InString.Replace("&#58;", ":")
        strOut = strOut.Replace("&#64;", "@")
        strOut = strOut.Replace("&lt;", "<")
        strOut = strOut.Replace("&gt;", ">")
        strOut = strOut.Replace("&amp;", "&")
        UnEncodeXMLString = strOut
    End Function

    Public Function ZeroPrefixString(ByVal InString As String, ByVal MaxLen As Integer) As String
        'Function prefixes a string with leading zeros in the amount of the max len value
        Dim Diff As Integer
        Dim outStr As String
        Diff = MaxLen - Len(InString)
        If Diff > 0 Then
            ' Example: "42" with MaxLen 5 gives "00042". Spaces already in InString become zeros
            ' too, and a longer string is returned unchanged.
            outStr = Replace(Space(Diff) & InString, " ", "0")
        Else
            outStr = InString
        End If
        ZeroPrefixString = outStr
    End Function

    Public Function GetXMLNodeText(ByRef XMLNode As XmlElement) As String
        ' With On Error Resume Next, a Nothing node makes the read fail silently and Nothing is
        ' returned.
        On Error Resume Next
        Dim stmp As String
        stmp = XMLNode.InnerText
        GetXMLNodeText = stmp
    End Function
    ''' <summary>
    ''' True when any character is above 128 or below 32, except LF and CR. Tab therefore counts,
    ''' and character 128 itself does not.
    ''' </summary>
    Public Function StringNeedsEncoding(sHeader As String) As Boolean
        ' Characters <32 or >128
        ' Character 10 and 13
        Dim i As Long
        For i = 1 To Len(sHeader)
            If ((AscW(Mid(sHeader, i, 1)) > 128) Or (AscW(Mid(sHeader, i, 1)) < 32)) _
                   And (AscW(Mid(sHeader, i, 1)) <> 10) And (AscW(Mid(sHeader, i, 1)) <> 13) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Encodes a string into MIME encoding
    ''' </summary>
    ''' <param name="sHeader">The string to be converted to MIME format</param>
    ''' <param name="sHeaderCharset">The charset used to encode the header</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EncodeMIMEHeader(ByVal sHeader As String, ByVal sHeaderCharset As String, _
                                   Optional ByVal EncodeCRLF As Boolean = False, Optional ByVal EncodeComma As Boolean = False) As String
        ' To encode a string into MIME encoding, we need to determine first whether we need to encode.
        ' Characters <32 or >128, Characters 10 and 13 disqualify ASCII encoding.
        ' If we can encode as ASCII, then we can just return the original string, possibly
        ' replacing the comma and carriage return with codes
        ' Otherwise, we should get the string as byte array, and Quoted Printable encode it.
        ' In this case we'd return something like =?UTF-8?Q?dobr=C3=BD_den?= ,
        Dim bSubjectNeedsEncode As Boolean
        If IsNothing(sHeader) Then
            Return ""
        End If
        bSubjectNeedsEncode = False
        ' UTF-8 should be encoded as it is (nearly) always multi-byte
        If (sHeaderCharset.Length > 0) Then
            If IsMultibyteCharset(sHeaderCharset) Then
                bSubjectNeedsEncode = True
            End If
        End If
        bSubjectNeedsEncode = StringNeedsEncoding(sHeader)
        ' Text that already holds "=?" is returned as given, except for the optional comma escape.
        If InStr(1, sHeader, "=?") > 0 Then
            ' The string is already in MIME format, don't re-encode it
            bSubjectNeedsEncode = False
            ' However, we may need to replace commas in the string to the sequence =2C
            If EncodeComma Then
                sHeader = sHeader.Replace(",", "=2C")
            End If
        End If
        If bSubjectNeedsEncode Then
            ' No charset specified, use UTF-8
            If (Len(sHeaderCharset) = 0) Then
                sHeaderCharset = "UTF-8"
            End If
        Else
            ' No charset specified, use default of ISO-8859-1
            If (Len(sHeaderCharset) = 0) Then
                sHeaderCharset = "iso-8859-1"
            End If
        End If
        If bSubjectNeedsEncode = False Then
            ' The header does not need to be encoded, it is all valid ASCII characters
            Return sHeader
        End If
        ' The header needs to be encoded in Quoted Printable format,
        ' in the specified charset
        Dim aBytes() As Byte
        ' Get the bytes
        aBytes = System.Text.Encoding.GetEncoding(sHeaderCharset).GetBytes(sHeader)
        If aBytes.Length > 0 Then
            Dim sQP As String
            sQP = QuotedPrintableEncode(aBytes, EncodeCRLF)
            ' Q encoding forbids spaces inside the word, so each space is written as an
            ' underscore.
            sQP = sQP.Replace(" ", "_")
            ' If we need to replace the comma, do it here
            If EncodeComma Then
                sQP = sQP.Replace(",", "=2C")
            End If
            Return "=?" & sHeaderCharset & "?Q?" & sQP & "?="
        Else
            ' An empty byte array, for instance from an empty header, is returned unchanged.
            Return sHeader
        End If
    End Function
    Public Function ConvertFromBase64String(ByRef sContent As String) As Byte()
        Dim ImageBytes() As Byte
        Dim PosStart As Integer = 0
        Dim sBase64 As String = ""
        Try

            ' The search for a blank line starts at index 80. For content of 80 characters or
            ' less, PosStart stays 0.
            If sContent.Length > 80 Then
                PosStart = sContent.IndexOf(vbCrLf & vbCrLf, 80)
            End If
            ' Line breaks, tabs and spaces are stripped so wrapped Base64 decodes as one run.
            sBase64 = sContent.Replace(vbCr, "")
            sBase64 = sBase64.Replace(vbLf, "")
            sBase64 = sBase64.Replace(vbTab, "")
            sBase64 = sBase64.Replace(" ", "")
            ' Pads to a multiple of four. For example, 10 characters gives ModNum 2, so "==" is
            ' added.
            Dim ModNum As Integer = sBase64.Length Mod 4
            If ModNum > 0 Then
                sBase64 = sBase64 & New String("="c, 4 - ModNum)
            End If
            ImageBytes = System.Convert.FromBase64String(sBase64)
        Catch ex As Exception
            ' Fallback: decode the text before the blank line as Base64, then append the raw ASCII
            ' bytes from one character past the blank line's start. If this decode also fails, its
            ' exception propagates.
            If PosStart > 0 Then
                Dim TailBytes() As Byte
                TailBytes = System.Text.Encoding.ASCII.GetBytes(sContent.Substring(PosStart + 1))
                ImageBytes = System.Convert.FromBase64String(sContent.Substring(0, PosStart))
                Dim lDecodedLength As Long = ImageBytes.Length
                Array.Resize(ImageBytes, ImageBytes.Length + TailBytes.Length)
                Array.Copy(TailBytes, 0, ImageBytes, lDecodedLength, TailBytes.Length)
            Else
                Throw ex
            End If
        End Try
        Return ImageBytes
    End Function
    ''' <summary>
    ''' Returns either an Integer code page or a charset name, and Encoding.GetEncoding is chosen at
    ''' run time to match. "cp1252" gives 1252, "cpx" stays "cpx", and an empty or Nothing value
    ''' gives "UTF-8".
    ''' </summary>
    Public Function GetValidCharsetOrCodePage(ByVal sCharset As String) As Object
        If String.IsNullOrEmpty(sCharset) Then
            Return "UTF-8"
        End If
        If sCharset.StartsWith("cp", StringComparison.InvariantCultureIgnoreCase) Then
            Dim iCodePage As Integer = 0
            If Integer.TryParse(sCharset.Substring(2), iCodePage) Then
                Return iCodePage
            Else
                Return sCharset
            End If
        End If
        Return sCharset
    End Function
    Public Function DecodeMIMEHeader(ByRef sHeader As String, ByRef sHeaderCharset As String, _
                                     Optional ByVal bLeaveHTMLCharactersUnescaped As Boolean = False, _
                                     Optional ByVal bDecodeEvenIfIncomplete As Boolean = False) As String
        Dim iPositionEncapsBegin As Integer
        Dim iPositionEncapsEnd As Integer = 0
        Dim iPositionHexBegin As Integer
        Dim sCharset As String = "UTF-8"
        Dim sEncoding As String
        Dim sDecodedString As String
        Dim sEncapsulatedString As String
        Dim sUnencapsulatedString As String
        Dim aDecodedBytes() As Byte
        Dim bHasEncodedPortions As Boolean = False
        Dim sReturn As String = ""
        Dim iLoopCount As Integer
        Dim sProcessedHdr As String
        Dim aWork() As Byte
        If sHeader Is Nothing Then Return ""
        sProcessedHdr = sHeader.Trim()
        ' S: =?UTF-8?Q?=D9=F8=C9=C7=D8?= test
        '      %        %  %      %
        iPositionEncapsBegin = InStr(1, sProcessedHdr, "=?")
        If iPositionEncapsBegin = 0 Then
            Return sProcessedHdr
        End If

        ' Caps the work at 100 encoded words. At the cap, pending bytes are flushed and the rest
        ' of the header is kept as it stands.
        Dim MAXLOOPS As Integer = 100
        iLoopCount = 0
        aWork = New Byte() {}
        Try
            Do While iPositionEncapsBegin > 0
                iLoopCount += 1
                If iLoopCount > MAXLOOPS Then
                    If aWork.GetLength(0) > 0 Then
                        sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sProcessedHdr
                        aWork = New Byte() {}
                        Exit Try
                    Else
                        sReturn = sReturn & sProcessedHdr
                        Exit Try
                    End If
                End If
                ' Find next end of tag after this beginning
                iPositionEncapsEnd = InStr(iPositionEncapsBegin, sProcessedHdr, "?=")
                If iPositionEncapsEnd > iPositionEncapsBegin Then
                    sCharset = LCase(GetListItem(sProcessedHdr, "?", 2))
                    ' Set the charset return value now, because the code after this assumes that
                    ' we already have a complete encapsulation, which may not yet be the case
                    sHeaderCharset = sCharset
                    sEncoding = LCase(GetListItem(sProcessedHdr, "?", 3))
                    sEncapsulatedString = GetListItem(sProcessedHdr, "?", 4)

                    ' Figure the start of the portion after this first encapsulation
                    If (iPositionEncapsEnd = (iPositionEncapsBegin - 1 + 4 + Len(sCharset) + Len(sEncoding))) Then
                        ' The "?=" found belongs to the encoded text, find the real end
                        iPositionEncapsEnd = InStr(iPositionEncapsEnd + 1, sProcessedHdr, "?=")
                        ' With bDecodeEvenIfIncomplete, a word with no terminator is taken to run
                        ' to the end of the header.
                        If (bDecodeEvenIfIncomplete And iPositionEncapsEnd = 0) Then
                            iPositionEncapsEnd = sProcessedHdr.Length
                        End If
                        If iPositionEncapsEnd <= iPositionEncapsBegin Then
                            If aWork.GetLength(0) > 0 Then
                                sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sProcessedHdr
                                aWork = New Byte() {}
                            Else
                                ' Add end of string
                                sReturn = sReturn & sProcessedHdr
                            End If
                            Exit Do
                        End If
                    End If
                    iPositionHexBegin = iPositionEncapsEnd + Len(sEncapsulatedString) + 3
                    If UCase(sEncoding) = "Q" Then
                        ' Quoted Printable
                        ' S: =?UTF-8?Q?=D9=F8=C9=C7=D8?= test
                        '      %        %  %      %
                        sEncapsulatedString = sEncapsulatedString.Replace("_", " ")
                        sUnencapsulatedString = Left(sProcessedHdr, iPositionEncapsBegin - 1)
                        aDecodedBytes = QuotedPrintableDecode(sEncapsulatedString, bLeaveHTMLCharactersUnescaped)
                        ' If the Q decode yields Nothing, the undecoded text is kept.
                        If aDecodedBytes Is Nothing Then
                            sDecodedString = sEncapsulatedString
                        Else
                            sDecodedString = LocalizeStringToUTFString(sCharset, aDecodedBytes)
                        End If
                        ' Pending Base64 bytes in aWork are decoded only when other text, a Q word
                        ' or the end of the header follows. Adjacent B words with nothing between
                        ' them are therefore decoded as one byte run, so a multibyte character
                        ' split across two words stays intact. The run is decoded with the charset
                        ' of the latest word.
                        If aWork.GetLength(0) > 0 Then
                            sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sUnencapsulatedString & sDecodedString
                            aWork = New Byte() {}
                        Else
                            ' Add end of string
                            sReturn = sReturn & sUnencapsulatedString & sDecodedString
                        End If
                        bHasEncodedPortions = True
                    ElseIf UCase(sEncoding) = "B" Then
                        ' Base64
                        sUnencapsulatedString = Left$(sProcessedHdr, iPositionEncapsBegin - 1)
                        If Not String.IsNullOrEmpty(sEncapsulatedString) Then
                            ' FromBase64String throws on bad or unpadded text. The outer Catch
                            ' then returns the whole original header, untrimmed, and drops any
                            ' partial result.
                            aDecodedBytes = System.Convert.FromBase64String(sEncapsulatedString)
                        Else
                            aDecodedBytes = System.Convert.FromBase64String("")
                        End If

                        If sUnencapsulatedString.Length > 0 Then
                            If aWork.GetLength(0) > 0 Then
                                sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sUnencapsulatedString
                                aWork = New Byte() {}
                            Else
                                ' Add end of string
                                sReturn = sReturn & sUnencapsulatedString
                            End If
                        End If
                        If (aDecodedBytes.GetLength(0) > 0) Then
                            ' Concat the two byte arrays, and set the flag
                            ReDim Preserve aWork(0 To (aWork.GetLength(0) + aDecodedBytes.GetLength(0) - 1))
                            aDecodedBytes.CopyTo(aWork, aWork.GetLength(0) - aDecodedBytes.GetLength(0))
                        End If
                        bHasEncodedPortions = True
                    Else
                        ' ?? encoding
                        sUnencapsulatedString = Left$(sProcessedHdr, iPositionEncapsBegin - 1)

                        If aWork.GetLength(0) > 0 Then
                            sReturn = sReturn & System.Text.Encoding.GetEncoding(sCharset).GetString(aWork) & sUnencapsulatedString & sEncapsulatedString
                            aWork = New Byte() {}
                        Else
                            ' Add end of string
                            sReturn = sReturn & sUnencapsulatedString & sEncapsulatedString
                        End If
                    End If
                    ' Prepare for next round
                    ' Temp recalc header string without the portion already added to sReturn
                    sProcessedHdr = Mid(sProcessedHdr, iPositionEncapsEnd + 2)
                    iPositionEncapsBegin = InStr(1, sProcessedHdr, "=?")
                    If iPositionEncapsBegin > 0 Then
                        Continue Do
                    Else
                        If aWork.GetLength(0) > 0 Then
                            sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sProcessedHdr
                            aWork = New Byte() {}
                        Else
                            ' Add end of string
                            sReturn = sReturn & sProcessedHdr
                        End If
                        Exit Do
                    End If
                Else
                    If aWork.GetLength(0) > 0 Then
                        sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork) & sProcessedHdr
                        aWork = New Byte() {}
                        Exit Try
                    Else
                        sReturn = sReturn & sProcessedHdr
                        Exit Try
                    End If
                End If
            Loop
        Catch ex As Exception
            sReturn = sHeader
            aWork = New Byte() {}
        End Try
        Try
            If aWork.GetLength(0) > 0 Then
                sReturn = sReturn & System.Text.Encoding.GetEncoding(GetValidCharsetOrCodePage(sCharset)).GetString(aWork)
                aWork = New Byte() {}
            End If
        Catch ex As Exception
            sReturn = sHeader
        End Try
        sDecodedString = sReturn
        ' Prevent XML Parse errors that may be caused by some subject lines
        If bHasEncodedPortions Then
            Try
                ' NUL is never allowed in XML, so it becomes a space before the parse check.
                If sDecodedString.Contains(vbNullChar) Then
                    sDecodedString = sDecodedString.Replace(vbNullChar, " ")
                End If
                Dim XMLSettings As XmlReaderSettings = New XmlReaderSettings()
                XMLSettings.ValidationType = ValidationType.DTD
                XMLSettings.XmlResolver = Nothing
                ' Reading the whole CDATA document checks that the decoded text can be embedded in
                ' XML. XmlResolver is Nothing, so no external resource is fetched during the
                ' check.
                Dim reader As XmlReader = XmlReader.Create(New IO.StringReader("<subject><![CDATA[" & sDecodedString & "]]></subject>"), XMLSettings)
                Do
                Loop While reader.Read()
            Catch ex As Exception
                ' If the check fails, each non-ASCII UTF-8 byte becomes "?". For example, "é" is
                ' two UTF-8 bytes and turns into "??".
                sDecodedString = Encoding.ASCII.GetString(Encoding.UTF8.GetBytes(sDecodedString))
            End Try
        End If
        Return sDecodedString

    End Function

    ''' <summary>
    ''' Returns True when the character is allowed by the XML Char rule. A Char is 16-bit, so the
    ''' &amp;H10000 range never matches, and each surrogate half on its own returns False.
    ''' </summary>
    Public Function IllegalXMLCharacter(ByVal ch As Char) As Boolean
        'https://www.w3.org/TR/xml/#charsets
        'Char::=#x9 |#xA |#xD |[#x20 - #xD7FF]|[#xE000 - #xFFFD]|[#x10000 - #x10FFFF]
        Dim iChar As Integer = AscW(ch)
        Return (iChar = &H9) Or (iChar = &HA) Or (iChar = &HD) Or (iChar >= &H20 And iChar <= &HD7FF) Or (iChar >= &HE000 And iChar <= &HFFFD) Or (iChar >= &H10000 And iChar <= &H10FFFF)
    End Function

    ''' <summary>
    ''' True only when every character is allowed. An empty string gives True, and Nothing throws.
    ''' </summary>
    Public Function StringContainsLegalXMLCharacters(ByVal Data As String) As Boolean
        Dim bAllLegal As Boolean = True
        For i As Int64 = 0 To Data.Length - 1
            If Not IllegalXMLCharacter(Data.Chars(i)) Then
                bAllLegal = False
                Exit For
            End If
        Next
        Return bAllLegal
    End Function
    ''' <summary>
    ''' Writes an xml compliant element where it is safe, and if not safe response is encoded in base 64
    ''' All elements encoded in base64 need to be marked by the 'e' attribute appended to the tag with the value
    ''' of 'b64' so that the calling code can decide to decode it.
    ''' </summary>
    ''' <param name="sElementName">Name of the element to create in the xml file</param>
    ''' <param name="ElementData">The data for the xml element value</param>
    ''' <returns></returns>
    Public Function WriteElement(ByVal sElementName As String, ByVal ElementData As String, Optional ByVal bWrapInCDATA As Boolean = True, Optional ByVal bAllowElementEncoding As Boolean = False) As String
        Dim bEncode As Boolean = False
        ' Base64 is used only when allowed and some character is not valid XML. The element name
        ' is written as given, so it must already be a valid XML name.
        If bAllowElementEncoding Then
            bEncode = Not StringContainsLegalXMLCharacters(ElementData)
        End If

        Dim TagStr As String = ""
        If bEncode Then
            TagStr = "<" & sElementName
            TagStr = TagStr & " e=" & """" & "b64" & """"
            TagStr = TagStr & ">"

            ' Encodes the UTF-8 bytes. The e="b64" attribute tells the reader to decode them.
            TagStr = TagStr & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ElementData))
        Else
            TagStr = "<" & sElementName & ">"
            TagStr = TagStr & CDATA(ElementData, bWrapInCDATA)
        End If
        Dim sResp As String = TagStr & "</" & sElementName & ">"
        Return sResp
    End Function
    ''' <summary>
    ''' Wraps data in a CDATA section, optionally replacing characters that are not allowed in XML with a space
    ''' </summary>
    ''' <param name="Data">String to work with</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CDATA(ByVal Data As String, Optional ByVal AlwaysWrapInCDATA As Boolean = True, Optional ByVal StripInvalidChars As Boolean = True) As String
        Try
            If IsNothing(Data) Then
                Return ""
            End If
            If String.IsNullOrEmpty(Data.Length) Then
                Return ""
            End If
            If StripInvalidChars Then

                ' Data is ByVal, so blanking characters here does not touch the caller's string.
                For i As Int64 = 0 To Data.Length - 1
                    If Not IllegalXMLCharacter(Data.Chars(i)) Then
                        Mid(Data, i + 1, 1) = " "
                    End If
                Next
            End If
            If AlwaysWrapInCDATA Then
                ' A literal "]]>" would end the section early. It is split across two sections:
                ' "a]]>b" becomes "<![CDATA[a]]]]><![CDATA[>b]]>".
                Return "<![CDATA[" & Data.Replace("]]>", "]]]]><![CDATA[>") & "]]>"
            Else
                Return Data
            End If

        Catch ex As Exception
            ' Any failure gives an empty string rather than an exception.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses UTF-16 big-endian bytes with padding removed. For example, "A" is bytes 00 41, which is
    ''' "AEE=", returned as "AEE".
    ''' </summary>
    Public Function BI_B64Encode(ByVal sString As String) As String
        Dim arr() As Byte
        Dim sB64 As String
        Try
            arr = System.Text.Encoding.BigEndianUnicode.GetBytes(sString.ToCharArray)
            sB64 = Convert.ToBase64String(arr)
        Catch ex As Exception
            sB64 = sString
        End Try
        While Right(sB64, 1) = "="
            sB64 = Mid(sB64, 1, Len(sB64) - 1)
        End While
        Return sB64
    End Function
    Public Function BI_B64Decode(ByVal sString As String) As String
        Dim arr() As Byte
        Dim sDeB64 As String
        ' Restores the padding that BI_B64Encode strips. On a decode failure the padded input is
        ' returned.
        sString = MakeValidBase64(sString)
        Try
            arr = System.Convert.FromBase64CharArray(sString.ToCharArray, 0, sString.ToCharArray.Length)
            sDeB64 = System.Text.Encoding.BigEndianUnicode.GetString(arr)
        Catch ex As Exception
            sDeB64 = sString
        End Try
        Return sDeB64
    End Function
    ''' <summary>
    ''' A length of 6 gets "==" and a length of 7 gets "=". A remainder of 1 also gets "==".
    ''' </summary>
    Private Function MakeValidBase64(ByVal Input As String) As String
        'Pads the string to be a length containing multiples of four
        Dim lenString As Long
        lenString = Len(Input)
        If lenString Mod 4 = 0 Then
            MakeValidBase64 = Input
        Else
            If (lenString + 1) Mod 4 = 0 Then
                MakeValidBase64 = Input & "="
            Else
                MakeValidBase64 = Input & "=="
            End If
        End If
    End Function


#End Region
    Public Function IsMultibyteCharset(ByVal Charset As String) As Boolean
        ' Wrapping both sides in commas makes this a whole-item, case-insensitive match. "utf-8"
        ' matches, but "UTF" does not.
        If InStr("," & MULTIBYTE_CHARSET_LIST & ",", "," & Charset & ",", CompareMethod.Text) > 0 Then
            IsMultibyteCharset = True
        Else
            IsMultibyteCharset = False
        End If
    End Function
    ''' <summary>
    ''' Checks if data contains extended chars
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasExtendedChars(ByVal Data As String) As Boolean
        ' True on the first character above 127. Empty or Nothing input gives False.
        If Not String.IsNullOrEmpty(Data) Then
            Dim len As Integer = Data.Length
            For i As Integer = 1 To len
                Dim charCode As Integer = AscW(Data.Chars(i - 1))
                If charCode > 127 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

End Module
