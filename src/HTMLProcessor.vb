Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
''' <summary>
''' Shared helpers that rewrite an HTML buffer tag by tag. Text between tags is copied through, and
''' each tag is rebuilt from an allow-list of tag names and attributes. In read-only mode, image,
''' background and link URLs are also rewritten using the message context.
''' </summary>
Public Class HTMLProcessor
	Public Shared Function RemoveScriptAndStyleTags(ByRef sBuffer As String, ByRef sPathToGetContentPage As String, ByRef sMessageID As String, ByRef sFLD As String, ByRef sCharset As String, sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, bNoRemoteImages As Boolean, Optional bRemoveScript As Boolean = True, Optional bRemoveStyle As Boolean = True, Optional bRemoveComments As Boolean = True, Optional sTargetInstance As String = "") As String
		' Delegates to the legacy scanner, passing the buffer, the message context and
		' sTargetInstance through unchanged.
		Return RemoveScriptAndStyleTags_Legacy(sBuffer, sPathToGetContentPage, sMessageID, sFLD, sCharset, sAlternateMailToRef, bReadOnlyMode, bNoRemoteImages, sTargetInstance)
	End Function
	''' <summary>
	''' Walks the buffer with 1-based InStr positions, copying text runs as-is and replacing each
	''' tag with what ParseTag returns. Any exception ends the walk, and the text built so far is
	''' returned.
	''' </summary>
	Private Shared Function RemoveScriptAndStyleTags_Legacy(ByRef sBuffer As String, ByRef sGetContentPagePath As String, ByRef sMessageID As String, ByRef sFLD As String, ByRef sCharset As String, sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, bNoRemoteImages As Boolean, Optional sTargetInstance As String = "") As String

		Dim bDone As Boolean = False
		Dim iSeekStart As Integer
		Dim sb As New System.Text.StringBuilder
		Dim sParsedTagDataStorage As String = ""
		' Passed ByRef to ParseTag, so a base tag sets it for every img and body tag after it in
		' the buffer. It does not affect tags before it.
		Dim sBase As String = ""
		Try
			Dim iSeekEnd, iTagEnd As Integer
			' After each tag, iSeekStart is left on that tag's closing '>', so the next text run
			' begins one character later.
			iSeekStart = 1
			Dim bProcessThisTag As Boolean = True
			While Not bDone
				' iTagEnd is 1 before the first tag, and afterwards the position of the previous
				' tag's '>'. That is why the text-copy branches below treat 1 specially.
				iTagEnd = iSeekStart
				iSeekStart = InStr(iSeekStart, sBuffer, "<", CompareMethod.Binary)
				If iSeekStart > 0 Then
					' Worked example for "ab<i>": iTagEnd=1 and iSeekStart=3, so 3-1-1=1 and
					' Mid(sBuffer,1,2) yields "ab". Between a '>' at 5 and a '<' at 9, the count
					' is 3 characters starting at 6.
					If iSeekStart - iTagEnd - 1 > 0 Then
						If iTagEnd = 1 Then
							'append any data encountered till now
							sb.Append(Mid(sBuffer, iTagEnd, iSeekStart - 1))
						Else
							'append any data encountered till now
							sb.Append(Mid(sBuffer, iTagEnd + 1, iSeekStart - iTagEnd - 1))
						End If
					Else
						' A buffer such as "x<b>" gives iSeekStart=2 and iTagEnd=1, so the count
						' above is 0. The single leading character is copied here instead.
						If iSeekStart = 2 And iTagEnd = 1 Then
							'append any data encountered till now
							sb.Append(Mid(sBuffer, iTagEnd, iSeekStart - 1))
						End If
					End If
					If Mid(sBuffer, iSeekStart, 4) = "<!--" Then
						' SeekClosingTag returns the start of "-->" plus 2, which is the position
						' of its final '>'. The whole comment then goes to ParseTag as one tag.
						iSeekEnd = SeekClosingTag(sBuffer, "-->", iSeekStart, 2)
						bProcessThisTag = True
					ElseIf Mid(sBuffer, iSeekStart, 9) = "<![CDATA[" Then
						iSeekEnd = SeekClosingTag(sBuffer, "]]>", iSeekStart, 2)
						' The CDATA section is skipped through "]]>" and only this placeholder is
						' emitted, because bProcessThisTag stops ParseTag from seeing its content.
						sb.Append("<!-- CDATA Removed -->")
						bProcessThisTag = False '//since this may contain a onclick="window.location.href" or a <a href="javascript:.."
					ElseIf LCase(Mid(sBuffer, iSeekStart, 7)) = "<script" Then
						' The case-insensitive search makes the script element end at the '>' of
						' "</script>". If that closer is missing, InStr gives 0 and the end
						' becomes 0+9-1=8, which usually falls into the end-of-buffer branch
						' below.
						iSeekEnd = InStr(iSeekStart, sBuffer, "</script>", CompareMethod.Text) + Len("</script>") - 1
						bProcessThisTag = True
					Else
						bProcessThisTag = True
						' Other tags end at the first '>'. Style tags stop there; every other tag
						' may be extended by the loop below.
						iSeekEnd = InStr(iSeekStart, sBuffer, ">", CompareMethod.Binary)
						If LCase(Mid(sBuffer, iSeekStart, 6)) <> "<style" Then
							Dim iiNextTagStart As Integer
							Dim iiNextTagEnd As Integer
							' Moves the end forward over any '>' that comes before the next '<'.
							' For "<a b='1>2'>t<i>", the first '>' is at 8, the next '<' is at 13
							' and a '>' is at 11, so the tag ends at 11. The following '>' at 15
							' lies beyond the '<' at 13, which stops the loop.
							Do  'Catch included in-line comments and tags
								iiNextTagStart = InStr(iSeekEnd + 1, sBuffer, "<", CompareMethod.Text)
								iiNextTagEnd = InStr(iSeekEnd + 1, sBuffer, ">", CompareMethod.Text)
								If iiNextTagEnd < iiNextTagStart Then
									iSeekEnd = iiNextTagEnd
								End If
							Loop While (iiNextTagEnd > 0) And (iiNextTagEnd < iiNextTagStart)
						End If
					End If

					' A complete tag: the rebuilt tag is appended and the scan resumes from its
					' '>'.
					If iSeekEnd > iSeekStart Then
						If bProcessThisTag Then
							sParsedTagDataStorage = ParseTag(Mid(sBuffer, iSeekStart, iSeekEnd - iSeekStart + 1), sGetContentPagePath, sMessageID, sFLD, sBase, sCharset, sAlternateMailToRef, bReadOnlyMode, bNoRemoteImages, sTargetInstance)
							sb.Append(sParsedTagDataStorage)
						End If
						iSeekStart = iSeekEnd
					Else
						' No usable end was found. The rest of the buffer still goes through
						' ParseTag, which can update sCharset or sBase, but the result is not
						' appended. The unterminated tail is dropped and the scan ends.
						If bProcessThisTag Then
							sParsedTagDataStorage = ParseTag(Mid(sBuffer, iSeekStart), sGetContentPagePath, sMessageID, sFLD, sBase, sCharset, sAlternateMailToRef, bReadOnlyMode, bNoRemoteImages, "")
						End If
						bDone = True
					End If

				Else
					' No more '<': copies everything after the last '>', or the whole buffer if no
					' tag was seen.
					If iTagEnd = 1 Then
						sb.Append(Mid(sBuffer, iTagEnd))
					Else
						sb.Append(Mid(sBuffer, iTagEnd + 1))
					End If
					bDone = True
				End If
			End While
		Catch ex As Exception
		End Try
		Return sb.ToString()
	End Function
	''' <summary>
	''' Turns one tag's text into its replacement. End tags and comments without suspicious content
	''' pass through unchanged, listed tag names are rebuilt with their allowed attributes, and
	''' everything else becomes "". sBase and sCharset are written back to the scanner through
	''' ByRef.
	''' </summary>
	Private Shared Function ParseTag(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sMessageID As String, ByRef sFLD As String, ByRef sBase As String, ByRef sCharset As String, sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean, bNoRemoteImages As Boolean, Optional ByVal sTargetInstance As String = "") As String

		Dim iSpaceLoc As Integer, iTagEnd As Integer, bFound As Boolean
		Dim sParsedTagDataStorage As String = ""
		Try
			' Tabs become spaces before the checks below, so the tag-name scan sees them as
			' delimiters.
			sTag = Replace(sTag, vbTab, " ")
			' End tags are returned verbatim, including any text inside them.
			If Left(sTag, 2) = "</" Then 'end tag
				Return sTag
			ElseIf Left(sTag, 4) = "<!--" Then 'comment. check if it should be converted to an end tag.
				' The checks run on a copy with spaces, CR and LF removed, so a comment that
				' splits "<script" with whitespace is still caught. A second "<!--" anywhere after
				' position 1 also triggers the placeholder.
				Dim si As String = Replace(sTag, " ", "").Replace(vbCr, "").Replace(vbLf, "")
				If InStr(si, "<script", CompareMethod.Text) > 0 Or InStr(si, "--!>", CompareMethod.Text) > 0 Or InStr(si, "<!--", CompareMethod.Text) > 1 Then
					Return "<!-- possible malicious script removed -->"
				End If
				Return sTag
			Else
				' The case-insensitive match drops any tag containing "<script" anywhere. This
				' includes the whole script element gathered by the scanner, since its text starts
				' with "<script".
				If InStr(sTag, "<script", CompareMethod.Text) > 0 Then
					Return ""
				End If
			End If

			'Find end of the tag ( a space or end of tag
			For iSpaceLoc = 1 To Len(sTag)
				' The first space, '>', tab, CR, LF or '/' ends the tag name. For example, "<img
				' src=..." stops at 5, and "<br/>" stops at the '/' at 4.
				Select Case Mid(sTag, iSpaceLoc, 1)
					Case " ", ">", vbTab, vbCr, vbCrLf, vbLf, "/"
						iTagEnd = iSpaceLoc
						bFound = True
						Exit For
				End Select
			Next

			' With no delimiter there is no '>' either, so the fragment is dropped.
			If Not bFound Then Return "" 'Invalid End Tag - do not perorm any parsing

			' Line breaks and tabs become spaces so the later " name=" lookups also match
			' attributes that start on a new line.
			sTag = Replace(sTag, vbCr, " ")
			sTag = Replace(sTag, vbTab, " ")
			sTag = Replace(sTag, vbLf, " ")

			Try
				' Characters 2 through iTagEnd-1, lowercased: "<IMG src=x>" gives "img". "<>"
				' gives an empty name, which falls to Case Else.
				Dim sTagName As String = Mid(sTag, 2, iTagEnd - 2).ToLowerInvariant()
				Select Case sTagName
					Case "a" ' Link
						sParsedTagDataStorage = FilterTagA(sTag, sAlternateMailToRef, bReadOnlyMode)
					Case "body" 'Body
						sParsedTagDataStorage = FilterTagBODY(sTag, sObjectGetPagePath, sMessageID, sFLD, sBase, bReadOnlyMode)
					Case "img" ' Image
						sParsedTagDataStorage = FilterTagIMG(sTag, sObjectGetPagePath, sMessageID, sFLD, sBase, bReadOnlyMode, bNoRemoteImages, sTargetInstance)
					Case "base" ' Base tag, used to evaluate hrefs and image src
						sParsedTagDataStorage = FilterTagBASE(sTag, sBase)
					Case "meta" 'capture charset if available
						' The meta tag itself is always removed. Only a charset found in it
						' reaches the caller, through sCharset.
						Dim sNewCharset As String = GetMETACharset(sTag)
						If Not String.IsNullOrEmpty(sNewCharset) Then
							sCharset = sNewCharset 'capture the new charset for later processing
						End If
						Return ""
					'approved tags
					Case "b", _
					"big", _
					"br", _
					"center", _
					"em", _
					"h1", _
					"h2", _
					"h3", _
					"h4", _
					"h5", _
					"h6", _
					"head", _
					"title", _
					"u", _
					"thead", _
					"tbody", _
					"sub", _
					"pre", _
					"small", _
					"strong", _
					"html", _
					"i"
						' These tags keep only style and class. Each name in the list is looked up
						' as " name=" by RestrictElementAttributes.
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "style,class")
					Case "area" 'source: w3schools.com
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "shape,href,target,coords")
					Case "blockquote"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "style,class")
					Case "col"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "width")
					Case "colgroup"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "")
					Case "div"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "align,style,class,id,dir")
					Case "font"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "face,size,color,style,class")
					Case "form"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "name")
					Case "link"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "href,rel,target,type,style,class")
					Case "hr"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "align,width,color,style,size,noshade,class")
					Case "input"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "type,name,value,size,src,border,alt,maxlength,style,class,title")
					Case "li"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "class,style")
					Case "map"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "name")
					Case "option"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "value")
					Case "p"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "align,class,style")
					Case "select"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "name,class,style")
					Case "span"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "class,style")
					Case "style"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "type")
					Case "table"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "style,width,border,cellspacing,cellpadding,align,height,class,bordercolor,background,bgcolor,id")
					Case "td"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "bgcolor,style,colspan,rowspan,align,valign,height,class,background,width")
					Case "textarea"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "rows,style,name,id,maxlength,class")
					Case "th"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "bgcolor,colspan,align,valign,height,class,nowrap,width,style,id")
					Case "tr"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "bgcolor,colspan,align,valign,class,width,style")
					Case "ul"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "class,style,type")
					Case "ol"
						sParsedTagDataStorage = RestrictElementAttributes(sTagName, sTag, "style,class")
					Case "script"
						sParsedTagDataStorage = ""
					' Unlisted tags vanish, but the text between them is still copied by the
					' scanner, so only the markup is lost.
					Case Else
						sParsedTagDataStorage = ""
				End Select
			Catch
				' Any failure while filtering a tag drops that tag rather than aborting the whole
				' scan.
				sParsedTagDataStorage = ""
			End Try
		Catch ex As Exception
			sParsedTagDataStorage = ""
		End Try

		Return sParsedTagDataStorage
	End Function
	''' <summary>
	''' Rebuilds the tag as "&lt;name" plus each allowed attribute that GetAttribute finds, then
	''' "&gt;". For "&lt;p align=center onclick=x&gt;" with "align,class,style", the result is
	''' "&lt;p align=\"center\"&gt;". Attributes not in the list, and any self-closing '/', are
	''' dropped. An empty list gives a bare "&lt;name&gt;".
	''' </summary>
	Private Shared Function RestrictElementAttributes(sTagName As String, sTagData As String, Optional sAllowedAttributes As String = Nothing) As String
		Dim filteredTag As String = "<" & sTagName
		If Not String.IsNullOrEmpty(sAllowedAttributes) Then
			Dim attributeTokens() As String = Strings.Split(sAllowedAttributes, ",")
			For Each tok As String In attributeTokens
				' If "javascript:" appears anywhere in the tag text, in any case, no attributes
				' are copied at all.
				If sTagData.IndexOf("javascript:", StringComparison.InvariantCultureIgnoreCase) < 0 Then
					filteredTag &= GetAttribute(" " & tok & "=", sTagData)
				End If
			Next
		End If
		filteredTag &= ">"

		Return filteredTag
	End Function
	''' <summary>
	''' Records the base href for later tags and always removes the base tag itself. An href
	''' containing "x-msg:" clears the stored base.
	''' </summary>
	Private Shared Function FilterTagBASE(ByRef sTag As String, ByRef sBase As String) As String
		sBase = GetAttributeValue("href", sTag)
		If sBase.Contains("x-msg:") Then
			sBase = ""
			sTag = ""
		End If
		Return ""
	End Function
       ''' <summary>
       ''' Reads the charset from inside the content value by treating that value as tag text. For
       ''' http-equiv="Content-Type" content="text/html; charset=utf-8", the content value is
       ''' searched for " charset=" and "utf-8" is returned. A meta tag with only a charset
       ''' attribute returns "", because http-equiv is empty.
       ''' </summary>
       Private Shared Function GetMETACharset(ByRef sTag As String) As String
           Dim sHttp_Equiv = GetAttributeValue("http-equiv", sTag)
           Dim sContent As String = GetAttributeValue("content", sTag)
           Dim sCharset As String = GetAttributeValue("charset", sContent)
           If Not String.IsNullOrEmpty(sHttp_Equiv) And Not String.IsNullOrEmpty(sCharset) Then
               Return sCharset
           End If
           Return ""
       End Function
	''' <summary>
	''' Rebuilds the body tag from a fixed attribute list. In read-only mode, the background URL is
	''' rewritten and margins are stripped from the style.
	''' </summary>
	Private Shared Function FilterTagBODY(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sMessageID As String, ByRef sFLD As String, ByRef sBase As String, ByVal bReadOnlyMode As Boolean) As String
		If bReadOnlyMode Then
			If String.IsNullOrEmpty(sObjectGetPagePath) Then sObjectGetPagePath = ""

			Dim sURL As String = GetAttributeValue("background", sTag)
			' A "cid:" background points to the content page. With a path of "get.aspx?",
			' "cid:img1" becomes "get.aspx?ID=<id>&FLD=<encoded folder>&CID=img1"; Mid(sURL,5)
			' skips the "cid:" prefix.
			If LCase(sURL).StartsWith("cid:") Then
				If sObjectGetPagePath.Length > 0 Then
					sURL = sObjectGetPagePath & "ID=" & sMessageID & "&FLD=" & Replace(HttpUtility.UrlEncode(sFLD), "'", "%27") & "&CID=" & Mid(sURL, 5)
				Else
					sURL = ""
				End If
			ElseIf Not LCase(sURL).StartsWith("http://") And Not LCase(sURL).StartsWith("https://") Then
				If Not String.IsNullOrEmpty(sBase) And sObjectGetPagePath.Length > 0 Then
					sURL = sObjectGetPagePath & "ID=" & sMessageID & "&FLD=" & Replace(HttpUtility.UrlEncode(sFLD), "'", "%27") & "&CLOC=" & HttpUtility.UrlEncode(sBase & sURL)
				Else
					sURL = ""
				End If
			End If
			If Not String.IsNullOrEmpty(sURL) Then sURL = " background=""" & sURL & """"

			Return "<body " & sURL & GetAttribute("bgcolor", sTag) & RemoveMargins(GetAttribute("style", sTag)) & GetAttribute("text", sTag) _
			& GetAttribute("link", sTag) _
			& GetAttribute("vlink", sTag) _
			& GetAttribute("bgproperties", sTag) _
			& GetAttribute("topmargin", sTag) _
			& GetAttribute("leftmargin", sTag) _
			& GetAttribute("class", sTag) _
			& GetAttribute("marginwidth", sTag) _
			& GetAttribute("marginheight", sTag) _
			& GetAttribute("alink", sTag) & ">"

		Else
			' Outside read-only mode, the background value is copied as GetAttributeValue returns
			' it, without rewriting.
			Return "<body" & GetAttribute(" background=", sTag) & GetAttribute("bgcolor", sTag) & GetAttribute("style", sTag) & GetAttribute("text", sTag) _
			& GetAttribute("link", sTag) _
			& GetAttribute("vlink", sTag) _
			& GetAttribute("bgproperties", sTag) _
			& GetAttribute("topmargin", sTag) _
			& GetAttribute("leftmargin", sTag) _
			& GetAttribute("class", sTag) _
			& GetAttribute("marginwidth", sTag) _
			& GetAttribute("marginheight", sTag) _
			& GetAttribute("alink", sTag) & ">"
		End If

	End Function
	Private Shared Function FilterTagA(ByRef sTag As String, sAlternateMailToRef As String, ByVal bReadOnlyMode As Boolean) As String
		Dim sAnchorTag As String
		Dim sInnerText As String = ""
		Dim sOriginalHref As String
		Dim iPos As Integer = sTag.IndexOf(">")
		Dim bLeaveHrefAsBlank As Boolean

		' Carries over whatever follows the first '>' in the tag string. For a tag ending in '>',
		' this is empty.
		If iPos < sTag.Length Then sInnerText = sTag.Substring(iPos + 1)

		sOriginalHref = GetAttributeValue("href", sTag)
		If sOriginalHref Is Nothing Then sOriginalHref = "" 'bug fix: YCONO-1874

		' Fragment links ("#...") keep their href untouched and get no target.
		bLeaveHrefAsBlank = sOriginalHref.StartsWith("#")
		Dim sFilterA As String = "<a" & GetAttribute("class", sTag)
		Dim sHref As String = sOriginalHref
		If bReadOnlyMode Then
			If LCase(sOriginalHref).StartsWith("mailto:") Then
				' Drops the 7-character "mailto:" prefix, leaving the address list and query.
				sHref = Mid(sOriginalHref, 8)
				Dim sTo As String = GetMailToAddresses(sHref)
				Dim sMessageBody As String
				Dim sBCC As String, sCC As String, sSubject As String
				sTo = Replace(HttpUtility.UrlEncode(sTo), "'", "%27")
				sAlternateMailToRef = Replace(sAlternateMailToRef, "EmailAddress", sTo)
				'Subject processing
				sSubject = GetMailToFieldData(sHref, "subject=")
				'YCYW-62610 Security fix
				sSubject = Replace(Replace(sSubject, "'", "\'"), Chr(34), "\" & Chr(34))
				If Len(sSubject) > 0 Then
					sSubject = Replace(HttpUtility.UrlEncode(sSubject), "'", "%27")
				End If
				sAlternateMailToRef = Replace(sAlternateMailToRef, "SubjectText", sSubject)
				'BCC processing
				sBCC = GetMailToFieldData(sHref, "bcc=")
				sBCC = GetMailToAddresses(sBCC)
				If Len(sBCC) > 0 Then
					sBCC = Replace(HttpUtility.UrlEncode(sBCC), "'", "%27")
				End If

				sAlternateMailToRef = Replace(sAlternateMailToRef, "BCCText", sBCC)
				'CC processing
                   sCC = GetMailToFieldData(sHref, "cc=")
				sCC = GetMailToAddresses(sCC)
				If Len(sCC) > 0 Then
					sCC = Replace(HttpUtility.UrlEncode(sCC), "'", "%27")
				End If

				sAlternateMailToRef = Replace(sAlternateMailToRef, "CCText", sCC)
				'body processing
				sMessageBody = GetMailToFieldData(sHref, "body=")
				'YCYW-62610 Security fix
				sMessageBody = Replace(Replace(sMessageBody, "'", "\'"), Chr(34), "\" & Chr(34))
				If Len(sMessageBody) > 0 Then
					' An encoded line feed is turned into CRLF before encoding, so the body ends
					' up carrying %0d%0a.
					sMessageBody = Replace(sMessageBody, "%0A", vbCrLf)
					sMessageBody = Replace(HttpUtility.UrlEncode(sMessageBody), "'", "%27")
				End If
				sAlternateMailToRef = Replace(sAlternateMailToRef, "BodyText", sMessageBody)
				' sAlternateMailToRef is ByVal, so filling its placeholders never changes the
				' caller's template. This href is written directly and does not go through
				' GetAttributeValue or HasScriptScheme.
				sHref = "javascript:" & sAlternateMailToRef
				bLeaveHrefAsBlank = True

			ElseIf Not bLeaveHrefAsBlank Then 'case TC-79827
				Dim colonIdx As Integer = sOriginalHref.IndexOf(":")
				Dim slashIdx As Integer = sOriginalHref.IndexOf("/")
				If colonIdx > -1 AndAlso slashIdx > colonIdx Then

				ElseIf sOriginalHref.Contains(":") Then
					' DO NOTHING
				Else
					sHref = "http://" & sHref
				End If
			End If

		End If
		' Outside read-only mode, sHref is the value GetAttributeValue returned. A script-scheme
		' href comes back empty, so no href is written.
		If Not String.IsNullOrEmpty(sHref) Then
			sFilterA &= " href=""" & sHref & """"
		End If
		sFilterA &= GetAttribute("title", sTag) _
				 & GetAttribute(" style=", sTag) _
				 & GetAttribute("name", sTag) _
				 & GetAttribute("id", sTag)

		If bLeaveHrefAsBlank Then
			sAnchorTag = sFilterA & ">" & sInnerText
		Else 'added target _blank
			sAnchorTag = sFilterA & " target='_blank'>" & sInnerText
		End If
		Return sAnchorTag

	End Function
	''' <summary>
	''' Returns the 1-based start of sClosingTag plus TrailerAdvance, or the buffer length when the
	''' closer is missing. In "&lt;!--x--&gt;", "--&gt;" starts at 6 and 6+2=8 is the final '&gt;'.
	''' With no closer, the rest of the buffer is taken as the tag.
	''' </summary>
	Private Shared Function SeekClosingTag(ByVal sBuffer As String, ByVal sClosingTag As String, ByVal SeekStart As Integer, ByVal TrailerAdvance As Integer) As Integer
		Dim si As Integer

		si = InStr(SeekStart, sBuffer, sClosingTag, CompareMethod.Binary)
		If si = 0 Then
			si = sBuffer.Length
		Else
			si += TrailerAdvance
		End If
		Return si
	End Function
	''' <summary>
	''' Builds a closing tag from the name before the first space. For "&lt;div class=a&gt;", the
	''' space at 5 comes before the '&gt;' at 13, giving "&lt;/div&gt;".
	''' </summary>
	Private Shared Function GetEndTag(ByRef sTag As String) As String
		Dim iSpace As Integer, iEnd As Integer
		Dim sEnd As String

		iSpace = InStr(1, sTag, " ", CompareMethod.Binary)
		iEnd = InStr(1, sTag, ">", CompareMethod.Binary)
		If iSpace < iEnd Then
			sEnd = "</" & Mid(sTag, 2, iSpace - 2) & ">"
		Else
			sEnd = "</" & Mid(sTag, 1, iEnd - 2) & ">"
		End If
		Return sEnd
	End Function

	''' <summary>
	''' Trims whitespace, then removes one leading quote, one trailing CR and one trailing quote.
	''' The two quotes need not match: "'abc\"" becomes "abc".
	''' </summary>
	Public Shared Function TrimItem(ByVal isString As String) As String
		Dim sString As String
		sString = Trim(isString)
		If Left(sString, 1) = """" Or Left(sString, 1) = "'" Then
			sString = Right(sString, Len(sString) - 1)
		End If
		If Right(sString, 1) = Chr(13) Then
			sString = Left(sString, Len(sString) - 1)
		End If
		If Right(sString, 1) = """" Or Right(sString, 1) = "'" Then
			sString = Left(sString, Len(sString) - 1)
		End If
		Return sString
	End Function

	''' <summary>
	''' Returns the attribute name if it occurs anywhere in the tag, case-insensitively, otherwise
	''' "".
	''' </summary>
	Private Shared Function GetSingleAttribute(ByRef sAttribute As String, ByRef sTag As String) As String
		Dim iLoc As Integer

		iLoc = InStr(1, sTag, sAttribute, CompareMethod.Text)
		If iLoc > 0 Then
			Return sAttribute
		End If
		Return ""
	End Function
	''' <summary>
	''' Reads one attribute value from tag text, first match only, ignoring case. The name is
	''' normalized to " name=", so a leading space is required, and a name written with spaces
	''' before '=' is not found.
	''' </summary>
	Private Shared Function GetAttributeValue(ByRef sAttribute As String, ByRef sTagData As String) As String
		Dim sQuote As String = ""
		Dim iStartLoc As Integer, iEndLoc As Integer
		Dim bTagFetched As Boolean
		Dim sTemp As String
		Dim sAttributeValue As String = ""
		Dim sTag As String = sAttribute

		If Not sTag.StartsWith(" ") Then sTag = " " & sTag
		If Not sTag.EndsWith("=") Then sTag &= "="

		' sTagData is ByRef, so the caller's tag string also loses its CR and LF here.
		sTagData = Replace(sTagData, vbCr, "") 'remove carriage return
		sTagData = Replace(sTagData, vbLf, "") 'remove line feed

		iStartLoc = InStr(1, sTagData, sTag, CompareMethod.Text)
		If iStartLoc > 0 Then
			iStartLoc = iStartLoc + Len(sTag)
			iEndLoc = iStartLoc
			' Skips spaces after '='. iStartLoc stays before them, and TrimItem later removes them
			' together with the opening quote.
			If Mid(sTagData, iEndLoc, 1) = " " Then
				Do
					iEndLoc = iEndLoc + 1
				Loop Until iEndLoc > Len(sTagData) = True Or Mid(sTagData, iEndLoc, 1) <> " "

			End If
			Select Case Mid(sTagData, iEndLoc, 1)
				Case """"
					sQuote = """"
					iEndLoc = iEndLoc + 1
				Case "'"
					sQuote = "'"
					iEndLoc = iEndLoc + 1
				Case Else
					sQuote = " "
			End Select
			' An unquoted value ends at the next space. A '>' ends any value unless the next
			' character is a quote or space. In " width=10>", reading stops at '>' and "10" is
			' returned.
			Do
				Select Case Mid(sTagData, iEndLoc, 1)
					Case sQuote
						bTagFetched = True
					Case ">"
						sTemp = Mid(sTagData, iEndLoc + 1, 1)
						If sTemp <> "'" And sTemp <> """" And sTemp <> " " Then
							bTagFetched = True
						Else
							iEndLoc = iEndLoc + 1
						End If
					Case Else
						iEndLoc = iEndLoc + 1
				End Select
				If iEndLoc > Len(sTagData) Then
					bTagFetched = True
				End If
			Loop Until bTagFetched = True
			sTemp = TrimItem(Mid(sTagData, iStartLoc, iEndLoc - iStartLoc))
			' Values carrying a script scheme come back as "". Embedded double quotes become &#34;
			' so the value can be re-wrapped in double quotes by GetAttribute.
			If (Not String.IsNullOrEmpty(sTemp)) AndAlso (Not HasScriptScheme(sTemp)) Then
				sAttributeValue = sTemp.Replace("""", "&#34;")
			End If
		End If
		Return sAttributeValue
	End Function
	''' <summary>
	''' HTML-decodes the value and removes all whitespace and control characters before searching,
	''' ignoring case. "java&amp;#10;script:x" decodes to a newline, compacts to "javascript:x" and
	''' matches.
	''' </summary>
	Private Shared Function HasScriptScheme(ByVal sValue As String) As Boolean
		Dim sDecoded As String = HttpUtility.HtmlDecode(sValue)
		Dim sbCompact As New StringBuilder()
		For Each c As Char In sDecoded
			If Not Char.IsWhiteSpace(c) AndAlso Not Char.IsControl(c) Then sbCompact.Append(c)
		Next
		Dim sCompact As String = sbCompact.ToString()
		Return sCompact.IndexOf("javascript:", StringComparison.InvariantCultureIgnoreCase) >= 0 _
			OrElse sCompact.IndexOf("javascript&colon;", StringComparison.InvariantCultureIgnoreCase) >= 0
	End Function
	''' <summary>
	''' Copies a fixed set of image attributes in this fixed order, whatever their order in the
	''' source tag.
	''' </summary>
	Private Shared Function GetImageAttributes(ByRef sTag As String) As String
		Return GetAttribute(" originalsrc=", sTag) _
		   & GetAttribute(" width=", sTag) _
		   & GetAttribute(" height=", sTag) _
		   & GetAttribute(" class=", sTag) _
		   & GetAttribute(" alt=", sTag) _
		   & GetAttribute(" usemap=", sTag) _
		   & GetAttribute(" style=", sTag) _
		   & GetAttribute(" hspace=", sTag) _
		   & GetAttribute(" border=", sTag) _
		   & GetAttribute(" halign=", sTag) _
		   & GetAttribute(" align=", sTag)
	End Function
	''' <summary>
	''' Returns ` name="value"` with a leading space, or "" when the value is missing or rejected,
	''' so callers can concatenate results directly.
	''' </summary>
	Private Shared Function GetAttribute(ByRef sAttribute As String, ByRef sTag As String) As String
		Dim sAttributeValue = GetAttributeValue(sAttribute, sTag)
		If Not String.IsNullOrEmpty(sAttributeValue) Then
			Dim sNewAttributeSyntax As String = sAttribute
			If Not sNewAttributeSyntax.StartsWith(" ") Then sNewAttributeSyntax = " " + sNewAttributeSyntax
			If Not sNewAttributeSyntax.EndsWith("=") Then sNewAttributeSyntax &= "="
			Return sNewAttributeSyntax + Chr(34) + sAttributeValue + Chr(34)
		End If
		Return ""
	End Function
	' remove any margins found in a style
	Private Shared Function RemoveMargins(ByRef sIn As String) As String
		Dim iStart As Integer, iEnd As Integer
		Dim sTemp As String

		sTemp = ""

		' Works on GetAttribute output, where "margin:" can never be at position 1. It cuts from
		' "margin:" through the next ';': ` style="margin:0;color:red"` becomes `
		' style="color:red"`.
		iStart = InStr(1, sIn, "margin:", CompareMethod.Text)
		If iStart > 1 Then
			iEnd = InStr(iStart, sIn, ";", CompareMethod.Binary)
			' Without a ';', the cut runs to just before the closing quote: ` style="margin:0"`
			' becomes ` style=""`.
			If iEnd = 0 Then iEnd = Len(sIn) - 1
			If iEnd > 0 Then
				sTemp = Left(sIn, iStart - 1) & Right(sIn, Len(sIn) - iEnd)
			End If
		Else
			sTemp = sIn
		End If
		Return sTemp
	End Function

	''' <summary>
	''' Drops any "?query" part and turns a comma list into a semicolon list, skipping empty
	''' entries. "a@x,,b@x?cc=c" gives "a@x;b@x". A list without commas is returned as-is.
	''' </summary>
	Private Shared Function GetMailToAddresses(ByVal sReference As String) As String
		Dim sAddressList As String
		Dim iQuestion As Integer, iAddress As Integer
		Dim sAddresses() As String

		sAddressList = ""

		If Len(sReference) > 0 Then
			iQuestion = InStr(sReference, "?", CompareMethod.Binary)
			If iQuestion > 0 Then
				sReference = Mid(sReference, 1, iQuestion - 1)
			End If

			If InStr(sReference, ",", CompareMethod.Binary) > 0 Then
				sAddresses = Split(sReference, ",", , CompareMethod.Binary)
				For iAddress = 0 To sAddresses.Length - 1
					If Len(sAddresses(iAddress)) > 0 Then
						sAddressList &= sAddresses(iAddress) & ";"
					End If
				Next
				sAddressList = Left(sAddressList, Len(sAddressList) - 1)
			Else
				sAddressList = sReference
			End If
		Else
			sAddressList = ""
		End If
		Return sAddressList
	End Function
	Private Shared Function GetMailToFieldData(ByVal sReference As String, ByVal sField As String) As String
		Dim iField As Integer
		Dim sSearch() As String = {"subject=", "cc=", "bcc=", "body="}
		Dim sFieldData As String = ""
		Dim sSearchItem As String
		Dim sTempString As String

		' '?' is treated like '&', and only the searched copy is lowercased, so sField must be
		' lowercase. The leading '&' stops "cc=" from matching inside "&bcc=".
		iField = InStr(LCase(Replace(sReference, "?", "&")), "&" & sField, CompareMethod.Binary)
		If iField > 0 Then
			' For "a@x?subject=Hi&body=Yo", "&subject=" is found at 4, and 4+1+8=13 starts at
			' "Hi". Cutting at "&body=" leaves "Hi". Values are not URL-decoded, and unknown
			' parameters stay part of the value.
			sTempString = Mid(sReference, iField + 1 + Len(sField))
			For Each sSearchItem In sSearch
				If sSearchItem <> sField Then
					If InStr(LCase(sTempString), "&" & sSearchItem, CompareMethod.Binary) > 0 Then
						sTempString = Mid(sTempString, 1, InStr(LCase(sTempString), "&" & sSearchItem, CompareMethod.Binary) - 1)
					End If
				End If
			Next
			sFieldData = sTempString
		End If
		Return sFieldData
	End Function
	''' <summary>
	''' Outside read-only mode, src and the image attributes are copied as filtered. In read-only
	''' mode, the src is rewritten, and remote images may be replaced by a placeholder that loads
	''' them on click.
	''' </summary>
	Private Shared Function FilterTagIMG(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sMessageID As String, ByRef sFLD As String, ByRef sBase As String, ByVal bReadOnlyMode As Boolean, Optional bNoRemoteImages As Boolean = False, Optional sTargetInstance As String = "") As String
		Dim sURL As String
		Dim bIsRemoteImage As Boolean

		If bReadOnlyMode = False Then
			Return "<img" & GetAttribute(" src=", sTag) & GetImageAttributes(sTag) & ">"
		Else
			bIsRemoteImage = False
			sURL = GetAttributeValue("src", sTag) ' get the attribute
			If LCase(sURL).StartsWith("cid:") Then
				If Not String.IsNullOrEmpty(sObjectGetPagePath) Then
					' Embedded "cid:" images point to the content page, using "&amp;" between
					' parameters, unlike the body background URL.
					sURL = sObjectGetPagePath & "ID=" & sMessageID & "&amp;FLD=" & Replace(HttpUtility.UrlEncode(sFLD), "'", "%27") & "&amp;CID=" & Mid(sURL, 5)
				Else
					sURL = ""
				End If
               ElseIf LCase(sURL).StartsWith("data:") Then
                   'do nothing
               Else
                   ' With a base set, an http or https src counts as remote as-is, and any other
                   ' src is prefixed with the base and also counts as remote.
                   If Not String.IsNullOrEmpty(sBase) Then
                       If LCase(sURL).StartsWith("http:") Or LCase(sURL).StartsWith("https:") Then
                           bIsRemoteImage = True
                       ElseIf Len(sBase) > 0 Then
                           sURL = sBase & sURL
                           bIsRemoteImage = True
                       Else
                           If sObjectGetPagePath.Length > 0 Then
                               sURL = sObjectGetPagePath & "ID=" & sMessageID & "&FLD=" & Replace(HttpUtility.UrlEncode(sFLD), "'", "%27") & "&CLOC=" & HttpUtility.UrlEncode(sBase & sURL)
                           Else
                               sURL = ""
                           End If
                       End If
                   Else
                       ' Without a base, an empty src stays empty. An http or https src is remote,
                       ' and a relative src goes through the content page's CLOC parameter, or is
                       ' emptied when no path is set.
                       If String.IsNullOrEmpty(sBase) AndAlso String.IsNullOrEmpty(sURL) Then
                           'do nothing
                       ElseIf LCase(sURL).StartsWith("http:") Or LCase(sURL).StartsWith("https:") Then
                           bIsRemoteImage = True
                       Else
                           If sObjectGetPagePath.Length > 0 Then
                               sURL = sObjectGetPagePath & "ID=" & sMessageID & "&FLD=" & Replace(HttpUtility.UrlEncode(sFLD), "'", "%27") & "&CLOC=" & HttpUtility.UrlEncode(sBase & sURL)
                           Else
                               sURL = ""
                           End If
                       End If
                   End If
               End If
			' A blocked remote image becomes a table holding only its width and height. A click
			' calls parent.FetchBody with an object literal of message ID, folder and optional
			' target, each passed through TransferEncoding.EncodeJsString with ' as the quote. If
			' the ID or folder is missing, the argument is null.
			If bNoRemoteImages = True And bIsRemoteImage = True Then
				Dim sRequestDetails As String = "null"
				If Not String.IsNullOrEmpty(sMessageID) AndAlso Not String.IsNullOrEmpty(sFLD) Then
					sRequestDetails = "{"
					sRequestDetails += "'MessageID':" + TransferEncoding.EncodeJsString(sMessageID, "'")
					sRequestDetails += ", "
					sRequestDetails += "'Folder':" + TransferEncoding.EncodeJsString(sFLD, "'")
					If Not String.IsNullOrEmpty(sTargetInstance) Then
						sRequestDetails += ", "
						sRequestDetails += "'Target':" + TransferEncoding.EncodeJsString(sTargetInstance, "'")
					End If
					sRequestDetails += "}"
				End If
				Return "<table border=1 " & GetAttribute(" width=", sTag) & GetAttribute(" height=", sTag) & "><tr><td class=""me-remote-image""" &
					" onclick=""parent.FetchBody(parent, event," & sRequestDetails & ");""" &
					">Remote image not loaded for your privacy</td></tr></table>"
			End If
			' The rewritten src is always written, even when it ended up empty.
			Return "<img src=""" & sURL & """" _
			   & GetImageAttributes(sTag) _
			   & ">"
		End If
	End Function
End Class
