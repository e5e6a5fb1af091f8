Imports Xunit

Public Class TransferEncodingTests

    <Fact>
    Public Sub UnknownEncodingKeepsTextBeforeTheWordOnce()
        Dim sCharset As String = ""
        Assert.Equal("Re: abc tail", DecodeMIMEHeader("Re: =?utf-8?X?abc?= tail", sCharset))
    End Sub

End Class
