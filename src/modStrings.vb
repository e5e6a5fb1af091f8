' String and encoding helpers for mail and HTML handling: pulling items out of delimited lists,
' cutting text between markers, reading MIME headers and their parameters, folding long address
' headers, and splitting addresses into alias and address parts. They also encode and strip HTML,
' decode URLs, build XPath string literals and convert between byte arrays and strings in named
' charsets. The module keeps no shared state, so the functions can be called in any order. A few
' build on each other: the header readers use GetSubString, PatternMatches uses GetTokenCount and
' ExistsInString, StripTags uses StripOutScriptBlocks, and GetAddressAliasPart falls back to
' GetAddressPart. Many routines catch their own errors and return an empty string or their input
' instead of throwing.
Option Explicit On
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.IO

Public Module modStrings

    Private Const S_OK As Short = 0

    ''' <summary>
    ''' ItemNumber is one-based while Split returns a zero-based array, so 1 reads element 0. An
    ''' index of 0 or one past the last item raises an error, Resume Next carries on, and the check
    ''' below turns that into "". Example: ("a,b,c", ",", 2) gives "b", and ("a,b,c", ",", 4) gives
    ''' "".
    ''' </summary>
    Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String

        On Error Resume Next
        Dim arrData
        arrData = Split(ItemList, Delimiter)
        GetListItem = arrData(ItemNumber - 1)

        If Err.Number <> 0 Then
            Err.Clear()
            GetListItem = ""
        End If

    End Function


    Function GetListItemEx(ItemList As String, Delimiter As String, ItemNumber As Long) As String
        Dim CurrentChar As String: CurrentChar = ""
        Dim ItemText As String: ItemText = ""
        Dim bOutsideQuotes As Boolean
        Dim i As Long
        Dim iItemIndex As Long

        ' Errors do not stop the scan, so the loop always reaches the end of the string.
        On Error Resume Next
        '
        ' scanning the list
        '
        iItemIndex = 1
        ItemText = ""
        bOutsideQuotes = False
        For i = 2 To Len(ItemList)
            CurrentChar = Mid(ItemList, i, 1)
            Select Case CurrentChar

                Case Delimiter
                    If bOutsideQuotes = False Then
                        If iItemIndex = ItemNumber Then
                            ItemText = ItemText & CurrentChar
                        End If
                    Else
                        iItemIndex = iItemIndex + 1
                    End If

                ' Quote characters toggle bOutsideQuotes and are never copied into the item.
                Case """"
                    bOutsideQuotes = Not (bOutsideQuotes)

                Case Else
                    If bOutsideQuotes = False Then
                        If iItemIndex = ItemNumber Then
                            If bOutsideQuotes = False Then
                                ItemText = ItemText & CurrentChar
                            End If
                        End If
                    End If

            End Select
        Next i

        '
        ' returning one item from list
        '
        GetListItemEx = ItemText

        ' An error raised anywhere during the scan discards the partly built item and returns "".
        If Err.Number <> 0 Then
            GetListItemEx = ""
        End If
    End Function


    Public Function getGUID() As String

        Dim Guid As String
        ' NewGuid in the default format is 36 characters, 32 hex digits plus 4 hyphens, so the
        ' result is 32 uppercase hex digits.
        Guid = System.Guid.NewGuid().ToString().ToUpper
        getGUID = Replace(Guid, "-", "")

    End Function

    Function GetBoundary() As String

        '
        ' create a new boundary for a monthly project
        '
        GetBoundary = "--=_Part_" & getGUID()

    End Function

    Public Function LeadingZeros(ByRef ExpectedLen As Short, ByRef ActualLen As Short) As String

        ' The count is ExpectedLen minus ActualLen. For (5, 3) it returns "00" and equal lengths
        ' give "". A negative count makes the String constructor throw, and nothing here catches
        ' that.
        LeadingZeros = New String("0"c, ExpectedLen - ActualLen)

    End Function

    ''' <summary>
    ''' Returns the text between the first StartString and the next EndString after it, matching
    ''' case-insensitively, and returns "" when either marker is missing. Example: ("a[b]c", "[",
    ''' "]") gives Pos1 = 2, Pos2 = 4 and Mid(s, 3, 1) = "b". If an error is raised, ErrHandler
    ''' exits without assigning the result, so the caller gets Nothing instead of "".
    ''' </summary>
    Public Function GetSubString(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String

        Dim Pos1 As Integer
        Dim Pos2 As Integer

        On Error GoTo ErrHandler

        '
        ' Locate string
        '
        Pos1 = InStr(1, SourceString, StartString, CompareMethod.Text)
        ' The end search starts just past the start marker, so an end marker that overlaps the
        ' start marker itself is never taken.
        Pos2 = InStr(Pos1 + Len(StartString), SourceString, EndString, CompareMethod.Text)
        If (Pos1 > 0) And (Pos2 > 0) Then
            GetSubString = Mid(SourceString, Pos1 + Len(StartString), Pos2 - (Pos1 + Len(StartString)))
            Exit Function
        End If
        GetSubString = ""
        Exit Function

ErrHandler:
        '
        ' error handlers
        '
        On Error Resume Next
    End Function


    Public Function GetSubStringEx(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String

        Dim Pos1 As Integer
        Dim Pos2 As Integer

        On Error GoTo ErrHandler
        '
        ' Locate string
        '
        Pos1 = InStr(1, SourceString, StartString, CompareMethod.Text)
        Pos2 = InStr(Pos1 + Len(StartString), SourceString, EndString, CompareMethod.Text)
        If (Pos1 > 0) And (Pos2 > 0) Then
            Dim FoundText As String = Mid$(SourceString, Pos1 + Len(StartString), Pos2 - (Pos1 + Len(StartString)))
            ' Same search as GetSubString, but tabs are deleted and then outer spaces trimmed.
            ' Example: a found text of a tab, " a " and another tab becomes " a " and then "a".
            GetSubStringEx = Trim(Replace(FoundText, Chr(9), ""))
            Exit Function
        End If
        GetSubStringEx = ""
        Exit Function
ErrHandler:
        '
        ' error handlers
        '
        On Error Resume Next
    End Function


    Public Function CountItems(ByRef sList As String, ByRef sItem As String) As Integer

        Dim iCounter As Integer
        Dim lPos1 As Integer

        '
        ' initialize
        '
        iCounter = 0

        lPos1 = InStr(1, sList, sItem, CompareMethod.Text)

        While lPos1 > 0
            iCounter = iCounter + 1
            ' The next search resumes one character after the last hit, so overlapping matches
            ' count: CountItems("aaa", "aa") returns 2. Matching ignores case.
            lPos1 = InStr(lPos1 + 1, sList, sItem, CompareMethod.Text)
        End While

        CountItems = iCounter

    End Function

    Public Function HTMLEncode(ByRef sString As String, Optional ByVal EncodeLineBreaks As Boolean = False) As String

        Dim sTemp As String
        '
        ' encoding HTML
        '
        sTemp = Replace(Replace(sString, "<", "&lt;"), ">", "&gt;")
        ' CRLF pairs are replaced before lone LFs, so a CRLF becomes a single <br/> with no stray
        ' CR left behind.
        If EncodeLineBreaks Then
            sTemp = Replace(sTemp, vbCrLf, "<br/>")
            sTemp = Replace(sTemp, vbLf, "<br/>")
        End If
        HTMLEncode = sTemp

    End Function


    Public Function HTMLFormatText(ByVal BodyText As String) As String
        '
        ' convert body text to email (char converting)
        '
        BodyText = Replace(BodyText, "<", "&lt;")
        BodyText = Replace(BodyText, ">", "&gt;")
        ' Unlike HTMLEncode, only CRLF pairs become breaks here, and a bare LF passes through
        ' unchanged.
        BodyText = Replace(BodyText, vbCrLf, "<br />")
        HTMLFormatText = BodyText
    End Function

    ''' <summary>
    ''' Finds the first line that starts with the header name and returns its value. Continuation
    ''' lines that start with a space or tab are joined on with their leading whitespace kept.
    ''' Example: "Subject: Hi" followed by " there" and "To: x", looked up with "subject", gives
    ''' "Hi" and then "Hi there", and the "To:" line ends the value. Returns "" when the header is
    ''' not found.
    ''' </summary>
    Public Function GetHeaderItem(ByRef SourceString As String, ByRef StartString As String) As String

        Dim bFound As Boolean
        Dim StringItem As String
        Dim ItemPos As Integer
        Dim StartPos As Integer
        Dim iCounter As Integer
        Dim arrData() As String

        bFound = False

        On Error GoTo ErrHandler

        '
        ' have to split headers in lines, none standard
        ' headers may allow "continuation lines" which
        ' kill the parsing if not handled
        '
        arrData = Split(SourceString, vbCrLf)

        '
        ' Locate header
        '
        StringItem = ""
        For iCounter = 0 To UBound(arrData)
            If bFound Then
                ' An empty line, such as the one between headers and body, has no Chars(0), so the
                ' lookup raises an error. ErrHandler then returns whatever value has been
                ' collected so far.
                If (bFound And ((arrData(iCounter).Chars(0) = vbTab) Or (arrData(iCounter).Chars(0) = " "))) Then
                    '
                    ' continuation line
                    '
                    StringItem = StringItem & arrData(iCounter)
                Else
                    '
                    ' header found
                    '
                    bFound = False
                    GetHeaderItem = StringItem
                    Exit Function
                End If
            Else
                '
                ' search for header as first word in string, allow spaces and :
                '
                StartPos = InStr(1, arrData(iCounter), StartString, CompareMethod.Text)
                ' The name must sit at the very start of the line. The check below then requires
                ' that only spaces lie between the name and the colon, so "Subject : y" matches
                ' "Subject" but "Subject-X: y" does not, because Trim("-X") is not empty.
                If StartPos = 1 Then
                    ItemPos = InStr(1, arrData(iCounter), ":", CompareMethod.Text)
                    If (ItemPos > StartPos) Then
                        If UCase(StartString & ":") = UCase(Left(arrData(iCounter), Len(StartString)) & Trim(Mid(arrData(iCounter), Len(StartString) + 1, ItemPos - Len(StartString) - 1)) & ":") Then
                            '
                            ' string found
                            '
                            StringItem = Trim(Mid(arrData(iCounter), ItemPos + 1))
                            bFound = True
                        Else
                            bFound = False
                        End If
                    End If
                End If
            End If
        Next

        ' Reached when the header is absent, which returns "", or when its value runs to the last
        ' line, which returns the collected text.
        GetHeaderItem = StringItem

        Exit Function

        '
        ' error handlers
        '
ErrHandler:
        On Error Resume Next
        GetHeaderItem = StringItem
        Exit Function

    End Function

    ''' <summary>
    ''' Folds a comma-separated address list into lines. Addresses are joined with ", " into a
    ''' chunk, and once a chunk exceeds 80 characters it is flushed to the output with a ",CRLF,TAB"
    ''' continuation. The length test runs before the next address is added, so a chunk can pass 80
    ''' by one address. A list with no comma is returned exactly as given, without trimming.
    ''' </summary>
    Public Function FormatAddressHeader(ByVal sIn As String) As String

        Dim FormatedHeader As String
        Dim SingleItem As String
        Dim MailAddresses() As String
        Dim I As Integer

        '
        ' empty?
        '
        If Len(sIn) = 0 Then
            FormatAddressHeader = ""
            Exit Function
        End If

        '
        ' breaking up return address headers
        '
        MailAddresses = Split(sIn, ",")
        FormatedHeader = ""
        SingleItem = ""
        If UBound(MailAddresses) = 0 Then
            '
            ' no array, exit
            '
            FormatAddressHeader = sIn
            Exit Function
        End If

        '
        ' let's work this out
        '
        For I = 0 To UBound(MailAddresses)
            ' Worked case with three 50-character addresses A, B and C. A starts the chunk (50). B
            ' is added because 50 is not over 80, making 102. At C the 102 exceeds 80, so "A, B"
            ' is flushed and C starts a new chunk. The tail step below then gives "A, B",
            ' ",CRLF,TAB" and C.
            If Len(SingleItem) > 80 Then
                '
                ' loop throught the single item array and process
                '
                If Len(FormatedHeader) = 0 Then
                    FormatedHeader = SingleItem
                Else
                    FormatedHeader = FormatedHeader & "," & vbCrLf & vbTab & SingleItem
                End If
                SingleItem = Trim(MailAddresses(I))
            ElseIf Len(SingleItem) = 0 Then
                SingleItem = Trim(MailAddresses(I))
            Else
                SingleItem = SingleItem & ", " & Trim(MailAddresses(I))
            End If
        Next

        '
        ' make sure last entry is added
        '
        If SingleItem.Length > 0 Then
            If FormatedHeader.Length = 0 Then
                FormatedHeader = SingleItem
            ElseIf (FormatedHeader.Length + SingleItem.Length) > 80 Then
                FormatedHeader = FormatedHeader & "," & vbCrLf & vbTab & SingleItem
            Else
                FormatedHeader = FormatedHeader & ", " & SingleItem
            End If
        End If

        '
        ' function value
        '
        FormatAddressHeader = FormatedHeader

    End Function

    Public Function GetBaseHeaderItem(sHeader As String, sItem As String) As String

        Dim sRet As String
        Dim baseHeader, p1 As String

        '
        ' from underline enclosure
        '
        baseHeader = vbCrLf & sHeader & vbCrLf
        p1 = vbCrLf & sItem
        ' The value runs up to the first ";" after the name. Example: item "Content-Type:" in
        ' "Content-Type: text/plain; charset=x" gives " text/plain", which is then trimmed. When
        ' no ";" follows, the value runs to the end of the line.
        sRet = GetSubString(baseHeader, p1, ";")

        If Len(sRet) = 0 Then
            '
            ' semicolon enclosure failed, look for crlf
            '
            sRet = GetSubString(baseHeader, p1, vbCrLf)
        End If

        GetBaseHeaderItem = Trim(sRet)

    End Function

    Public Function GetMimeSectionFieldFromBuffer(ByRef SourceString As String, ByRef HeaderItem As String) As String

        Dim SectionStr As String
        Dim SectionPos As Long
        '
        On Error GoTo ErrHandler
        '
        SectionPos = 0
        ' Unfolding removes the CRLF and also the single space or tab after it, so the continued
        ' text joins directly: "mixed;", CRLF, TAB, "boundary=xyz" becomes "mixed;boundary=xyz".
        SectionStr = Replace(SourceString, vbCrLf & " ", "")
        SectionStr = Replace(SectionStr, vbCrLf & vbTab, "")
        ' The CRLF prefix lets a header on the first line match, and it means the header name only
        ' matches at the start of a line. When HeaderItem is a parameter such as "boundary=", this
        ' finds nothing and the whole buffer is searched instead.
        SectionPos = InStr(vbCrLf & SectionStr, vbCrLf & HeaderItem, CompareMethod.Text)
        '
        If (SectionPos > 0) Then
            SectionStr = Mid(vbCrLf & SectionStr, SectionPos)
        End If
        '
        ' next line
        '
        SectionStr = Replace(SectionStr, vbCrLf, ";")
        GetMimeSectionFieldFromBuffer = LTrim(GetSubString(SectionStr, HeaderItem, ";"))
        Exit Function

ErrHandler:
        '
        ' error handlers
        '
        On Error GoTo 0
        GetMimeSectionFieldFromBuffer = ""
        Exit Function

    End Function

    Public Function GetFieldCount(ByRef InString As String, ByRef FieldDelimiter As String) As Integer

        Dim Pos As Integer
        '
        ' assume at least one entry
        '
        GetFieldCount = 0
        Do
            ' Pos starts at 0, so the first search begins at position 1. The count is the number
            ' of delimiters plus one: "a,b,c" gives 3, and a string with no delimiter, including
            ' an empty one, gives 1.
            Pos = InStr(Pos + 1, InString, FieldDelimiter)
            GetFieldCount = GetFieldCount + 1
        Loop While (Pos > 0)

    End Function

    Public Function GetAddressAliasPart(ByVal Address As String) As String
        '
        ' from: alias <aa@bb.cc>
        '
        Dim LessThanPos As Integer
        Dim GreaterThanPos As Integer
        Dim sReturn As String = ""
        Dim sHeaderCharset As String = ""
        Dim bMimeEncoded As Boolean = False
        '
        LessThanPos = InStr(1, Address, "<", 0)
        If (LessThanPos > 1) Then
            '
            ' there is something in front of the "<"
            '
            GreaterThanPos = InStr(LessThanPos, Address, ">", 0)
            If (GreaterThanPos > 0) Then
                '
                ' we have something before "@"
                '
                sReturn = Trim(Left(Address, LessThanPos - 1) + Right(Address, Len(Address) - GreaterThanPos))
                bMimeEncoded = True
            End If
        Else
            '
            ' no yet found
            '
            sReturn = Address.Trim
            ' For mobile-tagged entries the alias is the text before the marker. A marker at
            ' position 1 leaves the whole string unchanged.
            Dim mobileStart = InStr(1, sReturn, "[MOBILE:")
            If mobileStart > 0 Then
                '
                ' remove mobile string
                '
                If mobileStart > 1 Then
                    sReturn = sReturn.Substring(0, mobileStart - 1).TrimEnd
                End If
            Else
                GreaterThanPos = InStr(1, sReturn, ">", 0)
                If (GreaterThanPos > 0 And GreaterThanPos < Len(sReturn)) Then
                    '
                    ' remove html link-type alias test <alias code with spaces @ address.com>
                    '
                    sReturn = Trim(Mid(sReturn, GreaterThanPos + 1))
                    Select Case Left(sReturn, 1)
                        Case "("
                            sReturn = sReturn.Replace("(", "")
                            sReturn = sReturn.Replace(")", "")
                        Case """"
                            sReturn = sReturn.Replace("""", "")
                            sReturn = sReturn.Replace("""", "")
                    End Select
                End If
                sReturn = sReturn.Replace("<", "")
                sReturn = sReturn.Replace(">", "")
            End If
        End If
        '
        ' remove leading and trailing quotes
        '
        If Left(sReturn, 1) = """" Then
            sReturn = Right(sReturn, Len(sReturn) - 1)
        End If
        If Right(sReturn, 1) = """" Then
            sReturn = Left(sReturn, Len(sReturn) - 1)
        End If
        '
        ' resolve any mimeencoding
        '
        sReturn = TransferEncoding.DecodeMIMEHeader(sReturn, sHeaderCharset, False, False)
        '
        ' if no alias, then return the address
        '
        If sReturn.Length = 0 Then
            sReturn = GetAddressPart(Address)
        End If

        Return sReturn

    End Function

    Public Function GetAddressPart(ByVal Address As String) As String

        Dim LessThanPos As Integer
        Dim GreaterThanPos As Integer
        Dim LeftParenthesisPos As Integer
        Dim RightParenthesisPos As Integer
        Dim sReturn As String

        Address = Address.Trim
        LessThanPos = InStr(1, Address, "<", 0)
        ' With no "<", LessThanPos is 0 and the search for ">" starts at position 1.
        GreaterThanPos = InStr(LessThanPos + 1, Address, ">", 0)
        If (LessThanPos > 0) And (GreaterThanPos > 0) Then
            '
            ' we have "<" and ">"
            '
            sReturn = Mid(Address, LessThanPos + 1, GreaterThanPos - (LessThanPos + 1))
        Else
            '
            ' no "<" and ">"
            '
            sReturn = Address.Replace("<", "")
            sReturn = sReturn.Replace(">", "")
        End If
        '
        ' first, see if we have a mobile string
        '
        Dim mobileStart = InStr(1, sReturn, "[MOBILE:")
        If mobileStart > 0 Then
            '
            ' remove mobile string
            '
            If mobileStart > 1 Then
                sReturn = sReturn.Substring(mobileStart - 1)
            End If
        Else
            LeftParenthesisPos = InStr(1, sReturn.Trim, "(", 0)
            RightParenthesisPos = InStr(LeftParenthesisPos + 1, sReturn, ")", 0)
            If (LeftParenthesisPos > 0) And (RightParenthesisPos > 0) Then
                '
                ' we have "(" and ")"
                '
                sReturn = sReturn.Replace(Mid(sReturn, LeftParenthesisPos, (RightParenthesisPos - LeftParenthesisPos) + 1), "")
                sReturn = sReturn.Trim
            End If
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Turns "+" into a space and each "%XY" into the character with hex code XY. Example:
    ''' "a%20b+c" gives "a b c". Each escape becomes one character through ChrW, so "%C3%A9" gives
    ''' two characters, U+00C3 and U+00A9. A bad hex pair raises an error and the whole result
    ''' becomes "".
    ''' </summary>
    Public Function URLDecode(ByVal sEncodedURL As String) As String
        On Error GoTo ErrorHandler

        Dim i As Integer
        Dim sOut As String
        Dim sOne As String
        Dim sOutOne As String
        '
        sOutOne = ""
        sOut = ""
        URLDecode = ""
        '
        ' converting funny charaters
        '
        If Len(sEncodedURL) > 0 Then

            For i = 1 To Len(sEncodedURL)
                sOne = Mid(sEncodedURL, i, 1)
                sOne = Replace(sOne, "+", " ")
                ' The length test holds only when at least two characters follow the "%". A "%"
                ' near the end is copied as it is.
                If (sOne = "%") And (Len(sEncodedURL) + 1 > i + 2) Then
                    sOne = Mid(sEncodedURL, i + 1, 2)
                    sOne = ChrW(Convert.ToInt32(CDec("&H" & sOne)))
                    '
                    ' skip next two characters now that we've used them
                    '
                    i = i + 2
                End If
                sOut = sOut & sOne
                '
                ' loop back up until we are done with the string
                '
            Next

            URLDecode = sOut
        End If

        Exit Function
ErrorHandler:
        URLDecode = ""
        Exit Function
    End Function

    Public Function DecToBinString(ByVal DeciValue As Long, Optional ByVal NoOfBits As Integer = 8) As String
        '
        ' converts an integer into a binary string
        '
        While DeciValue > 2 ^ NoOfBits - 1
            NoOfBits = NoOfBits + 8
        End While
        '
        ' dim the BinString as the same length as the bits
        '
        Dim BinString As String = Nothing
        Dim i As Integer
        '
        For i = 0 To NoOfBits - 1
            ' Masking bit i and dividing by 2^i gives 1 or 0. Prepending each bit puts the lowest
            ' bit on the right.
            BinString = CStr((DeciValue And 2 ^ i) / 2 ^ i) & BinString
        Next
        Return BinString
        '
    End Function

    Public Function RemoveWhitespace(ByVal sIn As String) As String

        Dim sOut As String

        sOut = Replace(sIn, vbCr, "")
        sOut = Replace(sOut, vbLf, "")
        ' Only CR, LF and space are removed, so tabs and other whitespace remain.
        sOut = Replace(sOut, " ", "")

        '
        ' function value
        '
        Return sOut

    End Function

    ''' <summary>
    ''' Builds an XPath concat expression so a value containing apostrophes can be compared. Each
    ''' apostrophe-free piece goes in single quotes, and each apostrophe is emitted as "'" in double
    ''' quotes. Example: "it's" gives concat('','it',"'",'s'). The leading '' makes sure concat gets
    ''' at least two arguments even when there is no apostrophe.
    ''' </summary>
    Public Function FixXPath(ByVal sIn As String) As String

        Dim arrQuotes() As String
        Dim i As Integer
        Dim sRet As String

        arrQuotes = sIn.Split("'"c)
        sRet = "concat(''"
        For I = 0 To UBound(arrQuotes)
            '
            ' add each quote section
            '
            sRet = sRet & ",'" & arrQuotes(I) & "'"
            If I < UBound(arrQuotes) Then
                '
                ' add a quote before the next quote section
                '
                sRet = sRet & ",""'"""
            End If
        Next

        sRet = sRet & ")"
        Return sRet

    End Function

    Public Function BoolFromString(sString As String) As Boolean
        '
        ' gets a Boolean from a string. Interprets numbers and True/False, TRUE/FALSE
        '

        Dim bRet As Boolean = False

        Try
            ' Boolean.TryParse accepts "true" or "false" in any case.
            If Not Boolean.TryParse(sString, bRet) Then
                ' The Boolean is passed to an Integer ByRef parameter. With strict typing off, the
                ' parsed integer is copied back as a Boolean, so "5" and "-1" give True and "0"
                ' gives False. Text that parses as neither gives False.
                If Not Integer.TryParse(sString, bRet) Then
                    bRet = False
                End If
            End If
        Catch ex As Exception
            bRet = False
        End Try

        Return bRet

    End Function


    ''' <summary>
    ''' Counts case-sensitive matches. The search advances one character after each hit, so
    ''' overlapping tokens count. The Integer count is returned converted to String, and callers
    ''' compare it as a number.
    ''' </summary>
    Public Function GetTokenCount(ByVal sInStr As String, ByVal sToken As String) As String
        '
        ' gets the count of tokens in the string
        ' (could be File.FieldCount)
        '
        Dim iCount As Integer
        Dim iPos As Integer

        iPos = 1
        iCount = 0
        Do
            iPos = InStr(iPos, sInStr, sToken, CompareMethod.Binary)
            If iPos = 0 Then
                Exit Do
            End If
            iCount = iCount + 1
            iPos = iPos + 1
        Loop While iPos <= Len(sInStr)

        Return iCount

    End Function

    ''' <summary>
    ''' The Try turns any error, such as a Nothing array in the For Each, into False.
    ''' </summary>
    Public Function ExistsInString(ByVal SearchString As String, ByRef sFilterWords() As String) As Boolean
        '
        ' =============================================================================
        '   Determine if one of an array of words exists in the SearchString
        '   sFilterWords is an array of words [like currentFilterWords] to test
        '       for existance in se
        '   SearchString is the string length to test against
        '   ExistsInString is true if any of the filter words are found in SearchString
        ' =============================================================================
        '
        Dim FilterWord As String = ""
        '
        Try
            For Each FilterWord In sFilterWords
                FilterWord = LCase(Trim(FilterWord))
                ' Words are trimmed and lowercased, and blank entries are skipped so an empty word
                ' cannot match every string.
                If FilterWord <> "" Then
                    If (InStr(LCase(SearchString), FilterWord) > 0) Then
                        ExistsInString = True
                        Exit Function
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        '
        ' otherwise, return false
        '
        Return False

    End Function

    ''' <summary>
    ''' An empty or Nothing pattern matches. Any other pattern matches when one of its terms appears
    ''' in Value, ignoring case.
    ''' </summary>
    Public Function PatternMatches(ByVal Value As String, ByVal Pattern As String) As Boolean
        '
        ' =============================================================================
        '   Test if value matches pattern
        '   If pattern is empty string, return true
        '
        '   Pattern is:
        '       list of space-delimited words, any of which may be found, case-insensitive
        '       if the pattern holds complete quote pairs, it is split at the quotes instead
        ' =============================================================================
        '
        Dim patterns() As String
        Dim tokenCount As Integer

        If String.IsNullOrEmpty(Pattern) Then
            '
            ' empty string always matches
            '
            Return True
        End If
        '
        Try
            '
            ' setup
            '
            PatternMatches = False
            Value = LCase(Value)
            '
            ' first, find quote pairs
            '
            If InStr(Pattern, """") > 0 Then
                ' With an even number of quotes, the pattern is split only at the quotes. Each
                ' quoted phrase and each run of text between pairs becomes one trimmed term, and
                ' those runs are not split at spaces. Example: a quoted "red car" followed by " a
                ' b" yields the terms "red car" and "a b".
                tokenCount = GetTokenCount(Pattern, """")
                If (tokenCount >= 2) And (tokenCount Mod 2 = 0) Then
                    '
                    ' has at least one quote pair, union all spaced words outside the quote pairs
                    '
                    patterns = Split(Pattern, """")
                    If Not ExistsInString(Value, patterns) Then
                        Exit Function
                    Else
                        PatternMatches = True
                        Exit Function
                    End If
                Else
                    '
                    ' Has quotes, but no complete pair -- just split by spaces
                    '
                    patterns = Split(Pattern, " ")
                    If ExistsInString(Value, patterns) Then
                        PatternMatches = True
                    End If
                    Exit Function
                End If
            Else
                '
                ' No quotes - just split by spaces
                '
                patterns = Split(Pattern, " ")
                If ExistsInString(Value, patterns) Then
                    PatternMatches = True
                    Exit Function
                End If
            End If
        Catch ex As Exception
            PatternMatches = False
        End Try

    End Function


    ''' <summary>
    ''' Returns the value in double quotes when it has no double quote, otherwise in single quotes
    ''' when it has no apostrophe, otherwise as a concat of the pieces between double quotes.
    ''' Example: a"b'c gives concat("a", '"', "b'c"). Empty pieces, such as one before a leading
    ''' quote, are left out along with their comma. A Nothing value throws at Contains.
    ''' </summary>
    Public Function XPathLiteral(value As String) As String
        If Not value.Contains("""") Then
            Return """" & value & """"
        End If
        If Not value.Contains("'") Then
            Return "'" & value & "'"
        End If
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("concat(")
        Dim parts As String() = value.Split(""""c)
        ' for each part, need a comma unless at the beginning
        Dim needComma As Boolean
        Dim i As Integer
        For i = 0 To parts.Length - 1
            needComma = i > 0
            ' needComma becomes True after a piece is written, so the '"' that follows is
            ' separated by a comma. Skipping an empty first piece keeps the output from starting
            ' with a comma.
            If parts(i) <> "" Then
                If i > 0 Then
                    sb.Append(", ")
                End If
                sb.Append("""")
                sb.Append(parts(i))
                sb.Append("""")
                needComma = True
            End If
            If i < parts.Length - 1 Then
                If needComma Then
                    sb.Append(", ")
                End If
                sb.Append("'""'")
            End If
        Next i
        sb.Append(")")
        Return sb.ToString()
    End Function


    Public Function LocalizeStringToUTFString(ByVal sCharset As String, _
                                                ByVal ByteArray() As Byte) As String

        Dim UTF8ByteArr As Byte()
        '
        UTF8ByteArr = LocalizeStringToByteArray(sCharset, ByteArray)
        '
        ' return the string
        '
        Return UTF8Encoding.UTF8.GetString(UTF8ByteArr)

    End Function

    Public Function LocalizeStringToByteArray(ByVal sCharset As String, _
                                                ByVal ByteArray() As Byte) As Byte()

        Dim sDecoded As String
        Dim convertedBytes() As Byte
        Dim targetEncoding As System.Text.Encoding
        Dim sourceEncoding As System.Text.Encoding
        '
        On Error Resume Next
        '
        If sCharset.ToUpper() = "ISO-8859-1" Or sCharset.ToUpper() = "CP1252" Then
            '
            ' ISO-8859-1 has no proper translation
            '
            sourceEncoding = System.Text.Encoding.GetEncoding("Windows-1252")
        Else
            sourceEncoding = System.Text.Encoding.GetEncoding(sCharset)
            ' GetEncoding throws on an unknown name rather than returning Nothing. Under Resume
            ' Next, execution continues here with sourceEncoding still Nothing, so UTF-8 is used.
            If sourceEncoding Is Nothing Then
                sourceEncoding = System.Text.Encoding.UTF8
            End If
        End If
        '
        ' get the base utf8 encoding
        '
        targetEncoding = Text.UTF8Encoding.UTF8
        '
        ' get the string using the original character encoding
        '
        sDecoded = sourceEncoding.GetString(ByteArray)
        ' sDecoded stays Nothing only when GetString raised an error. In that case the input bytes are
        ' returned unconverted.
        If sDecoded IsNot Nothing Then
            convertedBytes = System.Text.Encoding.Convert(sourceEncoding, targetEncoding, ByteArray)
            Return (convertedBytes)
        Else
            Return (ByteArray)
        End If

    End Function


    Public Function StripOutScriptBlocks(ByVal Buffer As String) As String

        ' Positions are searched in the untouched Buffer, while cuts are made in the copy named
        ' result, so the search offsets stay valid as blocks are removed. Matching ignores case
        ' because the compare argument is 1.
        Dim nStartTagStart As Integer = 1
        Dim nEndTagStart As Integer
        Dim result As String = ""

        result = Buffer
        Do While (True)
            '
            ' find start tag
            '
            nStartTagStart = InStr(nStartTagStart, Buffer, "<script", 1)
            If nStartTagStart = 0 Then
                '
                ' no match - done
                '
                Exit Do
            Else
                '
                ' match - goto end of block
                '
                nEndTagStart = InStr(nStartTagStart + 7, Buffer, "</script>", 1)
                ' An unclosed script block stops the scan, so that block and everything after it
                ' are kept.
                If nEndTagStart = 0 Then
                    '
                    ' end of block not found, done
                    '
                    Exit Do
                Else
                    '
                    ' end of block found, remove it
                    '
                    If nEndTagStart > nStartTagStart Then
                        ' The length adds 9 for "</script>". Replace removes every identical copy
                        ' of the block in result at once.
                        result = Replace(result, Mid(Buffer, nStartTagStart, nEndTagStart - nStartTagStart + 9), "", , , CompareMethod.Text)
                        nStartTagStart = nEndTagStart + Len("</script>")
                    End If
                End If
            End If
        Loop
        StripOutScriptBlocks = result

    End Function


    Public Function StripTags(ByRef InBuffer As String, ByVal bNoHTML As Boolean) As String
        '
        ' strip all tags from the string
        ' convert <cr> and common <br> instances to carriage return, and grab
        '   whatever remains after it
        '

        Dim bExitLoop As Boolean
        Dim InBufferLen As Integer
        Dim InBufferPtr As Integer
        Dim OutBuffer As String = ""
        Dim TagEndPos As Integer
        Dim TempBuffer As String
        '
        InBufferLen = 0
        bExitLoop = False
        ' Source line breaks are dropped first, so the only line breaks in the output are the ones
        ' that tags produce.
        TempBuffer = InBuffer.Replace(vbCrLf, "")
        '
        ' strip out head section
        '
        InBufferPtr = 1
        InBufferPtr = InStr(InBufferPtr, TempBuffer, "<title>", 1)
        If InBufferPtr > 0 Then
            ' The search starts after the 7-character "<title>", so it finds the ">" of
            ' "</title>". For "<title>Hi</title>" that removes the whole element. Only the first
            ' title, and below only the first style block, is removed.
            TagEndPos = InStr(InBufferPtr + 7, TempBuffer, ">", 0)
            If TagEndPos > InBufferPtr Then
                TempBuffer = Replace(TempBuffer, Mid(TempBuffer, InBufferPtr, TagEndPos - InBufferPtr + 1), "", , , CompareMethod.Text)
            End If
        End If
        '
        ' strip out style sections
        '
        InBufferPtr = 1
        InBufferPtr = InStr(InBufferPtr, TempBuffer, "<style", 1)
        If InBufferPtr > 0 Then
            TagEndPos = InStr(InBufferPtr + 7, TempBuffer, "</style>", 1)
            If TagEndPos > InBufferPtr Then
                ' The 8 added to the length covers "</style>".
                TempBuffer = Replace(TempBuffer, Mid(TempBuffer, InBufferPtr, TagEndPos - InBufferPtr + 8), "", , , CompareMethod.Text)
            End If
        End If
        '
        ' strip out script sections
        '
        TempBuffer = StripOutScriptBlocks(TempBuffer)
        '
        ' basic translations
        '
        If Not String.IsNullOrEmpty(TempBuffer) Then
            ' These replacements ignore case, so "<br>" and "<p>" also become line breaks before
            ' the generic tag removal below.
            TempBuffer = Replace(TempBuffer, "<BR>", vbCrLf, , , CompareMethod.Text)
            TempBuffer = Replace(TempBuffer, "<BR/>", vbCrLf, , , CompareMethod.Text)
            TempBuffer = Replace(TempBuffer, "<BR />", vbCrLf, , , CompareMethod.Text)
            TempBuffer = Replace(TempBuffer, "<P>", vbCrLf, , , CompareMethod.Text)
            TempBuffer = Replace(TempBuffer, "</P>", vbCrLf, , , CompareMethod.Text)
            TempBuffer = Replace(TempBuffer, "&nbsp;", " ", , , CompareMethod.Text)
        End If
        '
        ' Loop through block and replace every tag with nothing
        '
        InBufferPtr = 1
        OutBuffer = ""
        Dim start As Long = 0
        While (Not bExitLoop)
            InBufferPtr = InStr(InBufferPtr, TempBuffer, "<", 0)
            If InBufferPtr > 0 Then
                TagEndPos = InStr(InBufferPtr, TempBuffer, ">", 0)
                If (TagEndPos > InBufferPtr) Then
                    ' start is a zero-based index and InBufferPtr is one-based, so this copies the
                    ' text between the previous ">" and the current "<". Example: "a<b>c" copies
                    ' "a", sets start to 4, which is the index just after ">", and the tail copy
                    ' adds "c", giving "ac".
                    OutBuffer += TempBuffer.Substring(start, (InBufferPtr - start - 1))
                    start = TagEndPos
                    InBufferLen = TempBuffer.Length
                    ' Opening td, div and li tags add a line break. Closing tags begin with "</",
                    ' so they add nothing.
                    If UCase(Mid(TempBuffer, InBufferPtr, 3)) = "<TD" Then
                        OutBuffer += vbCrLf
                    ElseIf UCase(Mid(TempBuffer, InBufferPtr, 4)) = "<DIV" Then
                        OutBuffer += vbCrLf
                    ElseIf UCase(Mid(TempBuffer, InBufferPtr, 3)) = "<LI" Then
                        OutBuffer += vbCrLf
                    End If
                    InBufferPtr = TagEndPos
                Else
                    ' A "<" with no ">" after it ends tag removal, and the rest of the text is
                    ' copied unchanged.
                    OutBuffer += TempBuffer.Substring(start)
                    bExitLoop = True
                End If
            Else
                OutBuffer += TempBuffer.Substring(start)
                bExitLoop = True
            End If
        End While
        '
        ' Return whats left
        '
        If bNoHTML Then
            StripTags = OutBuffer
        Else
            StripTags = OutBuffer.Replace(vbCrLf, "<br>")
        End If

    End Function

    Public Function BoolToString(ByVal boolVal As Boolean) As String

        ' Returns uppercase text, which BoolFromString reads back through Boolean.TryParse.
        BoolToString = IIf(boolVal, "TRUE", "FALSE")

    End Function


    Public Function SafeStringToLong(ByVal sString As Object) As Long

        Try
            ' Numeric input converts through CLng. Anything that fails falls to the second
            ' attempt, where text equal to "true" in any case gives 1 and everything else gives 0.
            SafeStringToLong = CLng(sString)
        Catch ex As Exception
            Try
                SafeStringToLong = IIf(UCase(sString) = "TRUE", 1, 0)
            Catch ex2 As Exception
                SafeStringToLong = 0
            End Try
        End Try

    End Function


    ''' <summary>
    ''' Takes the first line off the front of Data. NextLine gets the text before the first CR, and
    ''' Data keeps what follows the CR and an optional LF. Leading CR or LF is dropped first.
    ''' Example: "ab" CR LF "cd" gives NextLine "ab" and Data "cd". When Data has no CR, both
    ''' arguments are left unchanged. The function always returns 1.
    ''' </summary>
    Public Function FastSplitter(ByRef Data As String, ByRef NextLine As String) As Integer
        '
        ' This function handles line feeds and
        ' carriage returns correctly
        '
        If (InStr(Data, vbCr)) Then
            If Left(Data, 1) = vbCr Then
                Data = Right(Data, Len(Data) - 1)
            End If
            If Left(Data, 1) = vbLf Then
                Data = Right(Data, Len(Data) - 1)
            End If
            NextLine = Left(Data, Math.Max(InStr(Data, vbCr) - 1, 0))
            ' Right keeps everything after the first CR. The LF check below then removes the LF of
            ' a CRLF pair.
            Data = Right(Data, Len(Data) - InStr(Data, vbCr))
            If Left(Data, 1) = vbLf Then
                Data = Right(Data, Len(Data) - 1)
            End If
        End If
        '
        FastSplitter = 1
    End Function

    Public Sub StringToByteArray(ByVal StringIn As String, ByRef ByteArray As Byte())
        '
        ' Does not garantee null terminator
        '
        If Len(StringIn) = 0 Then
            Exit Sub
        End If
        ByteArray = ConvertStringToByteArrayEx(StringIn)
        '
    End Sub


    Public Sub ByteArrayToString(ByRef ByteArray() As Byte, ByRef StringOut As String)
        '
        ' Does not garantee null terminator
        '
        If LBound(ByteArray) > 0 Then
            Exit Sub
        End If
        ' Decodes as UTF-16 little-endian, two bytes per character.
        StringOut = System.Text.Encoding.Unicode.GetString(ByteArray)
    End Sub


    Public Sub ByteArrayToStringASCII(ByRef ByteArray() As Byte, ByRef StringOut As String)
        '
        ' Does not garantee null terminator
        '
        If LBound(ByteArray) > 0 Then
            Exit Sub
        End If
        ' Encoding.Default depends on the platform and runtime, so the same bytes can decode
        ' differently on different systems.
        StringOut = System.Text.Encoding.Default.GetString(ByteArray)
    End Sub

    Private Function ENC(ByVal i As Short) As String
        If i = 0 Then
            ENC = "`"
        Else
            i = CShort(i + 32)
            ENC = Chr(i)
        End If
    End Function

    Public Function ConvertStringToByteArrayEx(ByVal stringToConvert As String) As Byte()

        ' The array holds one byte per character. An empty string gives an empty array because the
        ' upper bound is -1.
        Dim ByteArray(0 To Len(stringToConvert) - 1) As Byte
        Dim I As Long
        '
        On Error Resume Next
        '
        For i = 0 To (Len(stringToConvert)) - 1
            ' A character code above 255 overflows the byte and raises an error, and the byte is
            ' then set to a space (32). Example: "é" (233) is stored as 233 and "€" (8364) as 32.
            ByteArray(i) = AscW(Mid(stringToConvert, (i + 1), 1))
            If Err.Number <> 0 Then
                ByteArray(i) = Asc(" ")
                Err.Clear()
            End If
        Next i
        '
        Return ByteArray
    End Function

    Public Function ConvertByteArrayToUTF8String(ByVal sStorage() As Byte, Optional ByVal Charset As String = "") As String

        Dim sourceEncoding As System.Text.Encoding
        '
        Try
            ' An empty charset means UTF-8. A Nothing charset throws here and is caught below,
            ' which decodes with Encoding.Default.
            If Charset.Length = 0 Then
                Return System.Text.Encoding.UTF8.GetString(sStorage)
            End If
            sourceEncoding = System.Text.Encoding.GetEncoding(Charset)
            If Charset.ToUpper() = "ISO-8859-1" Then
                sourceEncoding = System.Text.Encoding.GetEncoding("Windows-1252")
            End If
            ' Converting to UTF-8 bytes and decoding them gives the same text as decoding with the
            ' source encoding. An unknown charset name throws in GetEncoding and falls to
            ' Encoding.Default.
            ConvertByteArrayToUTF8String = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(sourceEncoding, System.Text.Encoding.GetEncoding("UTF-8"), sStorage))
        Catch ex As Exception
            ConvertByteArrayToUTF8String = System.Text.Encoding.Default.GetString(sStorage)
        End Try

    End Function

    Public Function ConvertStringToByteArray(ByVal sStringToConvert As String, Optional ByVal sCharset As String = "") As Byte()

        ' Only "UTF-8" in any case selects UTF-8. Any other value, including the empty default,
        ' uses Encoding.Default. A Nothing charset throws at ToUpper.
        If sCharset.ToUpper() = "UTF-8" Then
            ConvertStringToByteArray = System.Text.Encoding.UTF8.GetBytes(sStringToConvert)
        Else
            ConvertStringToByteArray = System.Text.Encoding.Default.GetBytes(sStringToConvert)
        End If

    End Function

    ''' <summary>
    ''' The fields lay out 16 bytes as 4, 2, 2 and 8. VBFixedArray does not allocate Data4, so
    ''' Initialize must run before Data4 is used.
    ''' </summary>
    Private Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <VBFixedArray(7)> Dim Data4() As Byte

        Public Sub Initialize()
            Data1 = 0
            Data2 = 0
            Data3 = 0
            ReDim Data4(7)
            Data4(7) = 0
        End Sub
    End Structure

End Module
