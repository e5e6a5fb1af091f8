Imports System.Text
Imports Xunit

Public Class QuotedPrintableTests

    <Fact>
    Public Sub EncodesAndDecodesBytes()
        ' The input mixes characters that must be escaped (=, ?, é) with ones that may stay
        ' literal (space, tab).
        Dim sEncoded As String = QuotedPrintableEncode(Encoding.UTF8.GetBytes("a=b?c é" & vbTab))
        ' "=" and "?" become =3D and =3F, space and tab stay literal, and the two UTF-8 bytes of é
        ' become =C3=A9.
        Assert.Equal("a=3Db=3Fc =C3=A9" & vbTab, sEncoded)
        Assert.Equal("a=b?c é" & vbTab, Encoding.UTF8.GetString(QuotedPrintableDecode(sEncoded)))
        ' Passing True also escapes space, CR, LF and byte 127, while ~ stays literal.
        Assert.Equal("a=20b=0D=0A~=7F", QuotedPrintableEncode(Encoding.ASCII.GetBytes("a b" & vbCrLf & "~" & ChrW(127)), True))
    End Sub

    <Fact>
    Public Sub DecodeEscapesHtmlCharactersUnlessAskedNot()
        ' By default the decoded <, " and & come out as numeric entities, while > is left literal.
        Assert.Equal("a&#60;b&#34;&#38;>", Encoding.ASCII.GetString(QuotedPrintableDecode("a=3Cb=22=26=3E")))
        ' True turns off the entity escaping.
        Assert.Equal("a<b", Encoding.ASCII.GetString(QuotedPrintableDecode("a=3Cb", True)))
        Assert.Equal("a&#60;b", QPDecode("a=3Cb"))
        Assert.Equal("a<b", QPDecode("a=3Cb", True))
        Assert.Equal("a&#60;b", Encoding.ASCII.GetString(QuotedPrintableDecode_old("a=3Cb")))
        Assert.Equal("a<b", Encoding.ASCII.GetString(QuotedPrintableDecode_old("a=3Cb", True)))
    End Sub

    <Fact>
    Public Sub DecodeRemovesSoftLineBreaksAndKeepsBadEscapes()
        ' "=" followed by CRLF is a soft line break and is dropped, as is a lone "=" at the very
        ' end.
        Assert.Equal("abcd ", Encoding.ASCII.GetString(QuotedPrintableDecode("ab=" & vbCrLf & "cd=20=")))
        ' An escape without valid hex digits is kept as it was typed.
        Assert.Equal("x=zz", Encoding.ASCII.GetString(QuotedPrintableDecode("x=zz")))
        Assert.Equal(0, QuotedPrintableDecode("").Length)
        ' The soft break goes, =3D and =20 decode, and the plain CRLF stays as a real line break.
        Assert.Equal("abc= " & vbCrLf & "d", QPDecode("ab=" & vbCrLf & "c=3D=20" & vbCrLf & "d"))
        Assert.Equal("x=zz", QPDecode("x=zz"))
        Assert.Equal("a=bc", Encoding.ASCII.GetString(QuotedPrintableDecode_old("a=3Db=" & vbCrLf & "c")))
    End Sub

    <Fact>
    Public Sub SplitBodyWrapsLongLinesWithSoftBreaks()
        ' At the default width a 100-character line splits as 75 characters plus "=", then the
        ' remaining 25; every output line, the last one included, ends in CRLF.
        Assert.Equal(New String("a"c, 75) & "=" & vbCrLf & New String("a"c, 25) & vbCrLf & "short" & vbCrLf, QuotedPrintableSplitBody(New String("a"c, 100) & vbCrLf & "short"))
        ' With width 70 the first line holds 69 characters, so adding the "=" makes it exactly 70.
        Assert.Equal(New String("b"c, 69) & "=" & vbCrLf & "bbb" & vbCrLf, QuotedPrintableSplitBody(New String("b"c, 72), 70))
    End Sub

    <Fact>
    Public Sub SplitBodyNeverCutsAnEscapeAndDecodesBack()
        Dim sBody As String = New String("y"c, 74) & "=C3=A9" & New String("z"c, 30) & vbCrLf & "short"
        Dim sWrapped As String = QuotedPrintableSplitBody(sBody)
        ' 74 y's plus the three-character =C3 would pass 75, so the break falls before the escape
        ' and =C3=A9 moves whole to the next line.
        Assert.Equal(New String("y"c, 74) & "=" & vbCrLf & "=C3=A9" & New String("z"c, 30) & vbCrLf & "short" & vbCrLf, sWrapped)
        Assert.Equal(New String("y"c, 74) & "é" & New String("z"c, 30) & vbCrLf & "short" & vbCrLf, Encoding.UTF8.GetString(QuotedPrintableDecode(sWrapped)))
    End Sub

End Class
