Imports System.Text
''' <summary>
''' The functions keep no state between calls.
''' </summary>
Public Module modQuotedPrintable

    Private Const NUM_CHARS_TO_INSPECT As Long = 4

    Private Sub AppendEncodedChar(TargetBuilder As StringBuilder, bSourceByte As Byte)

        ' Control bytes, space and anything above "~" become "=" with two uppercase hex digits, so
        ' 9 gives "=09" and 200 gives "=C8". Other bytes are written as the character itself.
        If bSourceByte <= 32 Or bSourceByte > 126 Then
            Dim sHex As String
            sHex = Hex(bSourceByte)
            ' Hex omits leading zeros, so single-digit values are padded to keep every escape
            ' three characters long.
            If Len(sHex) = 1 Then
                sHex = "0" & sHex
            End If
            TargetBuilder.Append("=" & sHex)
        Else
            TargetBuilder.Append(Chr(bSourceByte))
        End If
    End Sub
    ''' <summary>
    ''' The output contains no soft line breaks; QuotedPrintableSplitBody wraps it. An empty array
    ''' gives an empty string.
    ''' </summary>
    Public Function QuotedPrintableEncode(arrQPData As Byte(), Optional EncodeCRLF As Boolean = False) As String

        ' QuotedPrintableEncode Function
        ' Purpose: Another QP encoding function. This one correctly handles newlines
        ' and carriage returns in QP text, which the previous function did not.
        '
        Dim sHex As String
        Dim lPos As Long
        Dim sEncoded As String

        Dim oSB As New StringBuilder

        ' OK so we've been handed a string containing 8-bit data, that we need to encode to QP. 
        ' We'll loop over it 1 byte at a time, looking for any extended printable ascii character
        ' or =, ?, or any chars below 32 (not including CRLF and tab)

        Dim lNumBytes As Integer
        lNumBytes = arrQPData.Length

        For lPos = 0 To lNumBytes - 1
            Select Case arrQPData(lPos)
                ' "=" must always be escaped since it introduces escapes. "?" is escaped as well,
                ' giving "=3D" and "=3F".
                Case 61, 63 ' =,?
                    sHex = Hex(arrQPData(lPos))
                    If Len(sHex) = 1 Then
                        sHex = "0" & sHex
                    End If
                    oSB.Append("=" & sHex)
                Case 32, 9, 10, 13 ' Space, Tab, LF, CR
                    ' By default whitespace and line breaks pass through literally. With
                    ' EncodeCRLF they become "=20", "=09", "=0A" and "=0D".
                    If Not EncodeCRLF Then
                        oSB.Append(Chr(arrQPData(lPos)))
                    Else
                        AppendEncodedChar(oSB, arrQPData(lPos))
                    End If
                Case Else
                    AppendEncodedChar(oSB, arrQPData(lPos))
            End Select
        Next lPos

        sEncoded = oSB.ToString()

        Return sEncoded

    End Function
    Public Function QPDecode(sSource As String, Optional bIsHTML As Boolean = False) As String

        ' QPDecode Function
        ' Purpose: Decodes a quoted-printable string. Replaces =xx with character represented
        ' by hex xx. Also removes "soft line breaks", and handles " =20" at end of line properly

        Dim lPos As Integer, sDecoded As String
        Dim iNum As Integer
        Dim sCharCode As String
        Dim lLen As Integer
        Dim oStr As New StringBuilder

        If Len(sSource) = 0 Then
            Return ""
        End If
        ' Remove soft line breaks. 
        ' In quoted printable, "=" followed by a carriage return indicates 
        ' that the line break isn't 'real' and the next line is a continuation
        ' of the current line.
        sSource = Replace(sSource, "=" & vbCrLf, "")
        ' Runs after soft breaks are gone, so an encoded space that ends a hard line becomes a
        ' literal space kept before the CRLF.
        sSource = Replace(sSource, "=20" & vbCrLf, " " & vbCrLf)
        lLen = sSource.Length
        ' Stopping three short of the end keeps lPos + 2 inside the string. The last two
        ' characters, or the whole string when it is under three characters long, are copied by
        ' the tail step after the loop.
        For lPos = 0 To lLen - 3
            If sSource.Substring(lPos, 1) = "=" Then
                ' Limited to checking ALL = xx where xx is a character code
                ' Unfortunately, IE 5.5 doesn't seem to encode %xx for chars in 
                ' the 128-255 range, but rather converts them to 16 bit unicode, 
                ' ie(=xx =00). So we'll test to see if the string is "=00" and
                ' advance to next character
                If sSource.Substring(lPos + 1, 1) = "0" Then
                    sCharCode = sSource.Substring(lPos + 2, 1)
                Else
                    sCharCode = (sSource.Substring(lPos + 1, 1) & sSource.Substring(lPos + 2, 1))
                End If

                iNum = Val("&H" & sCharCode)
                ' Round-tripping through Hex accepts only a code that Hex would write back the
                ' same way. So "=3D" becomes 61, while "=zz" (Val gives 0, Hex gives "0") falls
                ' through and the "=" is copied literally.
                If UCase(sCharCode) = UCase(Hex(iNum)) Then
                    ' With bIsHTML True every decoded code is appended as is. With it False, the
                    ' quote, ampersand, apostrophe, less-than and greater-than characters come out
                    ' as numeric entities such as "&#60;".
                    If bIsHTML Then
                        ' ChrW maps each byte to the code point of the same value, so a multi-byte
                        ' sequence like "=C3=A9" yields two characters, not one.
                        oStr.Append(ChrW(iNum))
                    Else
                        Select Case iNum
                            Case 34, 38, 39, 60, 62
                                oStr.Append("&#")
                                oStr.Append(iNum)
                                oStr.Append(";")
                            Case Else
                                oStr.Append(ChrW(iNum))
                        End Select
                    End If
                    lPos = lPos + 2
                Else
                    oStr.Append(sSource.Substring(lPos, 1))
                End If
            Else
                oStr.Append(sSource.Substring(lPos, 1))
            End If
        Next
        ' After a normal finish lPos is lLen - 2, but a final escape can push it to lLen, in which
        ' case nothing remains to copy.
        If (lPos < lLen) Then
            oStr.Append(sSource.Substring(lPos))
        End If
        sDecoded = oStr.ToString()
        Return sDecoded

    End Function
    Public Function QuotedPrintableDecode(sSource As String, Optional bLeaveHTMLCharactersUnescaped As Boolean = False) As Byte()

        ' QuotedPrintableDecode Function
        ' Purpose: Decodes a quoted-printable string. Replaces =xx with character represented
        ' by hex xx. Also removes "soft line breaks", and handles " =20" at end of line properly

        Dim lPos As Long, lPos2 As Long, inc As Long
        Dim lSourceLen As Integer
        Dim sCharCode As String
        Dim b As Byte
        Dim bUnencoded() As Byte, bDecoded() As Byte
        Dim bEncodeHTMLChars As Boolean = False

        bEncodeHTMLChars = False

        If sSource.Length > 0 Then

            ' remove last "=" on string, if it's there
            If sSource.EndsWith("=") Then
                sSource = sSource.Substring(0, sSource.Length - 1)
            End If

            ' Remove soft line breaks. 
            ' In quoted printable, "=" followed by a carriage return indicates 
            ' that the line break isn't 'real' and the next line is a continuation
            ' of the current line.

            sSource = sSource.Replace("=" & vbCrLf, "")

            sSource = sSource.Replace("=20" & vbCrLf, " " & vbCrLf)

            lSourceLen = sSource.Length

            ReDim Preserve bDecoded(lSourceLen)
            ReDim Preserve bUnencoded(lSourceLen)

            ' It's possible that the string does not contain any 
            ' "=" characters, so we can't use InStr to go 1 at a time.
            ' Does the string even contain "="?
            Dim iPos As Integer = 0
            ' iPos is the 1-based start of text not yet copied. lPos is the 1-based position of
            ' the current "=", which is also the 0-based index of the character after it.
            iPos = 1
            lPos = sSource.IndexOf("=", 0) + 1
            If lPos > 0 Then
                ' string contains at least one "="
                Do While lPos > 0
                    Try
                        ' if next 2 characters are a character code (position encoded then store in sCharCode)
                        sCharCode = sSource.Substring(lPos, 2)

                        ' A pair that is not hex leaves iPos where it was, so the "=" and both
                        ' characters are copied later along with the surrounding text.
                        If IsNumeric("&H" & sCharCode) Then
                            If CLng("&H" & sCharCode) >= 160 Then
                                ' upper bound of extended ascii is 255
                                b = CByte("&H" & sCharCode)
                            Else
                                Dim iNum As Long
                                iNum = CLng("&H" & sCharCode)
                                Select Case iNum
                                    Case 34, 38, 60 '&, ", <
                                        If bLeaveHTMLCharactersUnescaped Then
                                            b = CByte("&H" & sCharCode)
                                        Else
                                            ' sCharCode now holds the decimal code, "34", "38" or
                                            ' "60". All are two digits, so the first and last
                                            ' characters written below spell it out, giving for
                                            ' example "&#60;".
                                            sCharCode = iNum
                                            bEncodeHTMLChars = True
                                        End If
                                    Case Else
                                        b = CByte("&H" & sCharCode)
                                End Select
                            End If

                            ' append everything from one encoded character to the next (in order) to the bUnencoded array
                            If lPos - iPos > 0 Then
                                ' Text between escapes is turned into bytes as UTF-8. The text
                                ' after the last escape, and a string with no "=", are converted
                                ' one byte per character with Asc.
                                bUnencoded = System.Text.Encoding.UTF8.GetBytes(sSource.Substring(iPos - 1, lPos - iPos))
                            Else
                                ReDim bUnencoded(-1)
                            End If
                            ' Reserves room for the segment plus at most five entity bytes or the
                            ' one decoded byte.
                            If UBound(bDecoded) < inc + UBound(bUnencoded) + 6 Then
                                ReDim Preserve bDecoded(UBound(bDecoded) + UBound(bUnencoded) + 6)
                            End If
                            For lPos2 = 0 To UBound(bUnencoded)
                                bDecoded(inc) = bUnencoded(lPos2)
                                inc = inc + 1
                            Next lPos2

                            If bEncodeHTMLChars Then
                                bDecoded(inc) = 38
                                inc = inc + 1
                                bDecoded(inc) = 35
                                inc = inc + 1
                                bDecoded(inc) = CByte(Asc(Left(sCharCode, 1)))
                                inc = inc + 1
                                bDecoded(inc) = CByte(Asc(Right(sCharCode, 1)))
                                inc = inc + 1
                                bDecoded(inc) = 59
                                inc = inc + 1
                                bEncodeHTMLChars = False
                            Else
                                bDecoded(inc) = b
                                inc = inc + 1
                            End If
                            ' Jump over encoded character
                            ' Unencoded text resumes after the encoded char.
                            iPos = lPos + 3
                        End If
                        ' Searching from the index just after the current "=" means a decoded
                        ' "=3D" is never rescanned, because its byte goes to bDecoded, not back
                        ' into sSource.
                        lPos = sSource.IndexOf("=", CInt(lPos)) + 1
                    Catch e As Exception
                        Exit Do
                    End Try
                    ' end do while lPos > 0
                Loop
                lPos = iPos

                If lPos <= sSource.Length Then
                    If UBound(bDecoded) < inc + (sSource.Length - lPos) Then
                        ReDim Preserve bDecoded(UBound(bDecoded) + (sSource.Length - lPos) + 1)
                    End If
                    For lPos2 = lPos To sSource.Length
                        bDecoded(inc) = CByte(Asc(sSource.Substring(lPos2 - 1, 1)))
                        inc = inc + 1
                    Next lPos2
                End If
                ' inc counts the bytes written, while ReDim takes an upper bound, hence inc - 1.
                If inc >= 1 Then
                    inc = inc - 1
                End If
                ReDim Preserve bDecoded(inc)
                Return bDecoded
            Else
                ' no encoded characters in string, since lPos returned empty

                ' convert sSource to bytes and return to calling function
                For lPos = 1 To Len(sSource)
                    ' Every character maps to one byte here, so the buffer sized lSourceLen + 1 is
                    ' trimmed to lSourceLen bytes afterwards.
                    bDecoded(lPos - 1) = CByte(Asc(Mid(sSource, lPos, 1)))
                Next
                If lSourceLen > 0 Then
                    ReDim Preserve bDecoded(lSourceLen - 1)
                End If
                Return bDecoded

            End If
        Else
            ' Empty input yields a zero-length array rather than Nothing.
            ReDim bDecoded(-1)
            Return bDecoded
        End If ' End if len (sSource)> 0 then (the first line!)
    End Function
    Public Function QuotedPrintableDecode_old(sSource As String, Optional bIsHTML As Boolean = False) As Byte()

        ' QPDecode Function
        ' Purpose: Decodes a quoted-printable string. Replaces =xx with character represented
        ' by hex xx. Also removes "soft line breaks", and handles " =20" at end of line properly

        Dim lPos As Long, lPos2 As Long, inc As Long
        Dim lSourceLen As Integer
        Dim sCharCode As String
        Dim b As Byte
        Dim bUnencoded() As Byte, bDecoded() As Byte
        Dim sTmp As String = ""

        Dim bEncodeHTMLChars As Boolean = False

        bEncodeHTMLChars = False

        If sSource.Length > 0 Then

            ' Remove soft line breaks. 
            ' In quoted printable, "=" followed by a carriage return indicates 
            ' that the line break isn't 'real' and the next line is a continuation
            ' of the current line.
            sSource = sSource.Replace("=" & vbCrLf, "")
            sSource = Replace(sSource, "=" & vbCrLf, "")
            ' remove last "=" on string, if it's there
            If Right(sSource, 1) = "=" Then
                sSource = Left(sSource, sSource.Length - 1)
            End If
            sSource = Replace(sSource, "=20" & vbCrLf, " " & vbCrLf)
            lSourceLen = sSource.Length

            ReDim Preserve bDecoded(lSourceLen)
            ReDim Preserve bUnencoded(lSourceLen)

            ' It's possible that the string does not contain any 
            ' "=" characters, so we can't use InStr to go 1 at a time.
            ' Does the string even contain "="?
            lPos = sSource.IndexOf("=", 0) + 1

            If lPos > 0 Then
                ' string contains at least one "="
                Do While lPos > 0
                    Try
                        ' if next 2 characters are a character code (position encoded then store in sCharCode)
                        sCharCode = sSource.Substring(lPos, 2)
                        If IsNumeric("&H" & sCharCode) Then
                            If CLng("&H" & sCharCode) >= 160 Then
                                ' upper bound of extended ascii is 255
                                b = CByte("&H" & sCharCode)
                            Else
                                ' Here bIsHTML True keeps every byte as is, while False writes
                                ' "&#34;", "&#38;" or "&#60;" for those three codes.
                                If bIsHTML Then
                                    b = CByte("&H" & sCharCode)
                                Else
                                    Dim iNum As Long
                                    iNum = CLng("&H" & sCharCode)
                                    Select Case iNum
                                        Case 34, 38, 60
                                            bEncodeHTMLChars = True
                                            sCharCode = CLng("&H" & sCharCode)
                                        Case Else
                                            b = CByte("&H" & sCharCode)
                                    End Select
                                End If
                            End If
                            ' append everything from one encoded character to the next (in order) to the bUnencoded array
                            If Len(Left(sSource, (lPos - 1))) = 0 Then
                                ReDim bUnencoded(-1)
                            Else
                                bUnencoded = System.Text.Encoding.UTF8.GetBytes(Left(sSource, (lPos - 1)))
                            End If

                            ' Keeps only the text after the three-character escape: for "ab=3Dcd",
                            ' lPos is 3 and 7 - 3 - 2 = 2 leaves "cd".
                            If Len(sSource) - lPos - 2 > 0 Then
                                sSource = Right(sSource, Len(sSource) - lPos - 2)
                            Else
                                sSource = ""
                            End If

                            If UBound(bDecoded) < inc + UBound(bUnencoded) + 6 Then
                                ReDim Preserve bDecoded(UBound(bDecoded) + UBound(bUnencoded) + 6)
                            End If

                            For lPos2 = 0 To UBound(bUnencoded)
                                bDecoded(inc) = bUnencoded(lPos2)
                                inc = inc + 1
                            Next lPos2

                            If bEncodeHTMLChars Then
                                bDecoded(inc) = 38
                                inc = inc + 1
                                bDecoded(inc) = 35
                                inc = inc + 1
                                bDecoded(inc) = CByte(Asc(Left(sCharCode, 1)))
                                inc = inc + 1
                                bDecoded(inc) = CByte(Asc(Right(sCharCode, 1)))
                                inc = inc + 1
                                bDecoded(inc) = 59
                                inc = inc + 1
                                bEncodeHTMLChars = False
                            Else

                                bDecoded(inc) = b
                                inc = inc + 1
                            End If

                            ' Next search will start at the beginning of the remaining text.
                        Else
                            'if the characters after = arent numbers (typically occurs if theres a word in html content; this is invalid but should be interpreted I think)
                            Try
                                ' Reached when the two characters after "=" are not hex. The
                                ' escape is rewritten in place inside sSource before the next
                                ' search.
                                sTmp = ""
                                sTmp = Chr(CInt("&H" & sCharCode))
                                sSource = Left(sSource, (lPos - 1)) & sTmp & Right(sSource, Len(sSource) - lPos - 2)
                            Catch ex As Exception
                                If Len(sTmp) = 0 Then
                                    sTmp = sCharCode
                                Else
                                    sTmp = " "
                                End If
                                If Len(sSource) - lPos - 2 > 0 Then
                                    sSource = Left(sSource, (lPos - 1)) & sTmp & Right(sSource, Len(sSource) - lPos - 2)
                                ElseIf Right(sSource, 1) = "=" Then
                                    sSource = Left(sSource, (lPos - 1)) & sTmp
                                Else
                                    sSource = Left(sSource, lPos - 1) & sTmp & Right(sSource, 1)
                                End If
                            End Try

                        End If
                        ' The scan restarts at the front each time because the decoded part has
                        ' already been cut from sSource.
                        lPos = InStr(1, sSource, "=")
                    Catch ex2 As Exception

                        Exit Do
                    End Try

                    ' end do while lPos > 0
                Loop
                ' Whatever is left after the last escape has not been converted yet and is copied
                ' one byte per character.
                If Len(sSource) > 0 Then
                    ' add rest of unencoded bytes and append to bDecoded
                    If UBound(bDecoded) < inc + sSource.Length Then
                        ReDim Preserve bDecoded(UBound(bDecoded) + sSource.Length + 1)
                    End If
                    For lPos2 = 1 To sSource.Length
                        bDecoded(inc) = CByte(Asc(Mid(sSource, lPos2, 1)))
                        inc = inc + 1
                    Next lPos2
                End If
                If inc >= 1 Then
                    inc = inc - 1
                End If
                ReDim Preserve bDecoded(inc)
                Return bDecoded
            Else
                ' no encoded characters in string, since lPos returned empty

                ' convert sSource to bytes and return to calling function
                For lPos = 1 To Len(sSource)
                    bDecoded(lPos - 1) = CByte(Asc(Mid(sSource, lPos, 1)))
                Next
                If lSourceLen > 0 Then
                    ReDim Preserve bDecoded(lSourceLen - 1)
                End If
                Return bDecoded

            End If ' End if InStr(lPos, sSource, "=" ...) returns 0 then (select the condition)
        Else
            ReDim bDecoded(-1)
            Return bDecoded
        End If ' End if len (sSource)> 0 then (the first line!)
    End Function
    Public Function QuotedPrintableSplitBody(ByRef sBody As String, Optional lWrap As Integer = Nothing) As String

        'Purpose: Accepts a string that contains a body of text in plain text
        ' format and splits each paragraph into lines of not more than 76
        ' characters.

        'parameters
        ' ByRef sBody
        ' as string containing ther QP encoded string by reference
        'Optional lWrap (default 76) Integer:
        ' indicates where word wrap is to occur in the string. must be
        ' a number between 70 and 76 (inclusive)
        '
        'Returns
        ' string containing the original body, with vbCRLF placed at
        ' appropriate points in the string and wordwrap occuring at 
        ' or before the 76th character position in each line.

        'comments
        ' Expects the text to be a plain-text body (not formatted
        ' as HTML or any other mark-up).

        ' QuotedPrintableEncode will only add CRLFs to the end of
        ' each line when the string is encoded. It will not add any
        ' to existing bodies. This function will fix bodies that
        ' have been previously encoded.

        Dim sLines() As String, lPos As Integer, lLineLen As Integer
        Dim sOK As New StringBuilder("")

        ' set line default length
        If lWrap = Nothing Then
            lWrap = 76
        End If

        ' Get a string containing a complete body
        ' We only want to split up the body that have explicit CRLFs
        ' ie. the orginal line breaks created by the user.
        sLines = Split(sBody, vbCrLf)

        Dim lCount As Integer

        ' Now loop throught each line in turn.
        For lCount = 0 To UBound(sLines)
            ' split the body into lines. 
            ' Pos marks  where the algorithm is in the line AND
            ' the current word wrap point. initially it is pos'd
            ' at the wrap point of the first line, then it lags behind
            ' the actual read point, moving forward at the same rate
            lLineLen = Len(sLines(lCount))
            ' If the line is longer than the wordwrap point, look for a space to break at
            If lLineLen > lWrap Then
                Dim lStart As Integer
                lPos = lWrap - 1
                lStart = 0
                Do While lStart <= lLineLen
                    ' test to see if the last char in the string is an escape character "=" 
                    ' if it is, then we've hit upon an encoded character boundary.
                    ' The preferred wrap length is not maintained in this case.
                    ' all we do if this happens is add an extra "=" so that the char
                    ' position can survive another pass through the decode machine.
                    ' Without the extra "=", the "=" engine assumes the trailing "="
                    ' is a word wrap char and merges the next line with this one removing 
                    ' the wordwrap character and extra "=".
                    If sLines(lCount).Chars(lPos) = "=" Then
                        sOK.Append(sLines(lCount).Substring(lStart, lWrap - 1))
                        sOK.Append("=" & vbCrLf)
                        lStart = lStart + lWrap - 1
                    ElseIf sLines(lCount)(lPos - 1) = "=" Then
                        sOK.Append(sLines(lCount).Substring(lStart, lWrap - 2))
                        sOK.Append("=" & vbCrLf)
                        lStart = lStart + lWrap - 2
                    ElseIf sLines(lCount)(lPos - 2) = "=" Then
                        sOK.Append(sLines(lCount).Substring(lStart, lWrap - 3))
                        sOK.Append("=" & vbCrLf)
                        lStart = lStart + lWrap - 3
                    Else
                        ' otherwise it's plain text...
                        sOK.Append(sLines(lCount).Substring(lStart, lWrap - 1))
                        ' Each chunk ends with "=" and a newline, a soft break that the decoders
                        ' remove again.
                        sOK.Append("=" & vbCrLf)
                        lStart = lStart + lWrap - 1
                    End If
                    lPos = lStart + (lWrap - 1)
                    ' If we're within lWrap - 1 chars of the end of the line
                    ' simply break the line (prevents mid-string positioning)
                    ' and skip past the following while loop.
                    If lPos >= lLineLen Then
                        sOK.Append(sLines(lCount).Substring(lStart, lLineLen - lStart) & vbCrLf)
                        lStart = lLineLen + 1
                    End If
                Loop
            Else
                ' Every piece, including the last, ends with vbCrLf, so the result always ends with
                ' a CRLF.
                sOK.Append(sLines(lCount) & vbCrLf)
            End If
        Next
        Return sOK.ToString()

    End Function
End Module
