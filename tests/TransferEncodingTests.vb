Imports Xunit

Public Class TransferEncodingTests

    <Fact>
    Public Sub UnknownEncodingKeepsTextBeforeTheWordOnce()
        Dim sCharset As String = ""
        Assert.Equal("Re: abc tail", DecodeMIMEHeader("Re: =?utf-8?X?abc?= tail", sCharset))
    End Sub

    <Fact>
    Public Sub WordsPastTheHundredthAreKeptAsTheyStand()
        Dim sCharset As String = ""
        Dim sHeader As String = String.Concat(Enumerable.Repeat("=?utf-8?Q?a?= ", 101)) & "end"
        Assert.Equal(String.Join(" ", Enumerable.Repeat("a", 100)) & " =?utf-8?Q?a?= end", DecodeMIMEHeader(sHeader, sCharset))
    End Sub

End Class
