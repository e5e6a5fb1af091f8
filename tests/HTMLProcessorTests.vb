Imports Xunit

Public Class HTMLProcessorTests

    Private Shared Function Sanitise(ByVal sHtml As String, ByVal bReadOnly As Boolean, Optional ByVal bNoRemoteImages As Boolean = False) As String
        Dim sCharset As String = ""
        Return HTMLProcessor.RemoveScriptAndStyleTags(sHtml, "getpart.aspx?", "MSG1", "Inbox", sCharset, "", bReadOnly, bNoRemoteImages)
    End Function

    <Fact>
    Public Sub ReadOnlyModeDropsScriptAndPointsCidImageAtContentPage()
        Dim sOut As String = Sanitise("<p>Hi<script>alert(1)</script><img src=""cid:part1@x""></p>", True)
        Assert.Equal("<p>Hi<img src=""getpart.aspx?ID=MSG1&amp;FLD=Inbox&amp;CID=part1@x""></p>", sOut)
    End Sub

    <Fact>
    Public Sub ReadOnlyModePointsCidBodyBackgroundAtContentPage()
        Assert.Equal("<body  background=""getpart.aspx?ID=MSG1&FLD=Inbox&CID=bg1"">", Sanitise("<body background=""cid:bg1"">", True))
    End Sub

End Class
