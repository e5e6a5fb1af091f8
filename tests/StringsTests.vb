Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

Public Class StringsTests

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
        Assert.Equal("Hello" & vbTab & "world", GetHeaderItem(HEADER_BLOCK, "subject"))
        Assert.Equal("ann@x.test", GetHeaderItem(HEADER_BLOCK, "To"))
        Assert.Equal("42", GetHeaderItem(HEADER_BLOCK, "X-Id"))
        Assert.Equal("", GetHeaderItem(HEADER_BLOCK, "Subj"))
        Assert.Equal("multipart/mixed", GetMimeSectionFieldFromBuffer(HEADER_BLOCK, "Content-Type:"))
        Assert.Equal("boundary=""b1""", GetMimeSectionFieldFromBuffer(HEADER_BLOCK, "Content-Type: multipart/mixed;"))
        Assert.Equal("""b1""", GetBaseHeaderItem("Content-Type: multipart/mixed;" & vbCrLf & "boundary=""b1""", "boundary="))
        Assert.Equal("7bit", GetBaseHeaderItem("charset=utf-8" & vbCrLf & "encoding=7bit;", "encoding="))
    End Sub

    <Fact>
    Public Sub SplitsAddressIntoAliasAndAddress()
        Assert.Equal("Bob Smith", GetAddressAliasPart("Bob Smith <bob@x.test>"))
        Assert.Equal("bob@x.test", GetAddressPart("Bob Smith <bob@x.test>"))
        Assert.Equal("Smith, Bob", GetAddressAliasPart("""Smith, Bob"" <bob@x.test>"))
        Assert.Equal("José", GetAddressAliasPart("=?utf-8?Q?Jos=C3=A9?= <j@x.test>"))
        Assert.Equal("bob@x.test", GetAddressAliasPart("<bob@x.test>"))
        Assert.Equal("bob@x.test", GetAddressPart(" bob@x.test (Bob) "))
        Assert.Equal("bob@x.test", GetAddressPart("Bob <bob@x.test (home)>"))
        Assert.Equal("Bob", GetAddressAliasPart("Bob [MOBILE:123]"))
        Assert.Equal("[MOBILE:123]", GetAddressPart("Bob [MOBILE:123]"))
    End Sub

    <Fact>
    Public Sub FoldsLongAddressLists()
        Dim a1 As String = New String("a"c, 30), a2 As String = New String("b"c, 30), a3 As String = New String("c"c, 30), a4 As String = New String("d"c, 30)
        Assert.Equal(a1 & ", " & a2 & ", " & a3 & "," & vbCrLf & vbTab & a4, FormatAddressHeader(a1 & "," & a2 & ", " & a3 & "," & a4))
        Assert.Equal("a@x.test, b@x.test", FormatAddressHeader("a@x.test , b@x.test"))
        Assert.Equal(" a@x.test ", FormatAddressHeader(" a@x.test "))
        Assert.Equal("", FormatAddressHeader(""))
    End Sub

End Class
