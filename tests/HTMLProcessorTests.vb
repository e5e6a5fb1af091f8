Imports Xunit

Public Class HTMLProcessorTests

    ''' <summary>
    ''' A Compose call with five placeholder names; read-only mode puts the encoded parts of a
    ''' mailto link into these slots in this order.
    ''' </summary>
    Private Const MAIL_TO_REF As String = "Compose('EmailAddress','SubjectText','CCText','BCCText','BodyText')"

    ''' <summary>
    ''' Fixes the content page, message ID, folder and target so the expected markup can be written
    ''' out literally; the charset, passed by reference, is thrown away.
    ''' </summary>
    Private Shared Function Sanitise(ByVal sHtml As String, ByVal bReadOnly As Boolean, Optional ByVal bNoRemoteImages As Boolean = False) As String
        Dim sCharset As String = ""
        Return HTMLProcessor.RemoveScriptAndStyleTags(sHtml, "getpart.aspx?", "MSG1", "Inbox", sCharset, MAIL_TO_REF, bReadOnly, bNoRemoteImages, sTargetInstance:="T1")
    End Function

    <Fact>
    Public Sub ReadOnlyModeDropsScriptAndPointsCidImageAtContentPage()
        Dim sOut As String = Sanitise("<p>Hi<script>alert(1)</script><img src=""cid:part1@x""></p>", True)
        ' The script element and its text vanish, and the cid: source becomes a content page URL
        ' with ID, FLD and CID values, its ampersands written as &amp;.
        Assert.Equal("<p>Hi<img src=""getpart.aspx?ID=MSG1&amp;FLD=Inbox&amp;CID=part1@x""></p>", sOut)
    End Sub

    <Fact>
    Public Sub ReadOnlyModePointsCidBodyBackgroundAtContentPage()
        ' Unlike the img case, the ampersands in a body background stay bare, and a second space
        ' appears after the tag name.
        Assert.Equal("<body  background=""getpart.aspx?ID=MSG1&FLD=Inbox&CID=bg1"">", Sanitise("<body background=""cid:bg1"">", True))
    End Sub

    <Fact>
    Public Sub RemoteImagesAreKeptInEditModeAndReplacedWhenBlocked()
        Dim sImg As String = "<img src=""http://x.test/a.png"" width=""5"">"
        ' A remote image survives in edit mode even with blocking on, and in read-only mode with
        ' blocking off; only both together replace it.
        Assert.Equal(sImg, Sanitise(sImg, False, True))
        Assert.Equal(sImg, Sanitise(sImg, True, False))
        ' With a base href in force, a relative source counts as remote and is replaced as well.
        Assert.StartsWith("<table border=1 ><tr><td class=""me-remote-image""", Sanitise("<base href=""http://x.test/""><img src=""a.png"">", True, True))
        ' The placeholder table keeps the image's width attribute, and its onclick passes the
        ' message ID, folder and target T1 to parent.FetchBody.
        Assert.Equal("<table border=1  width=""5""><tr><td class=""me-remote-image"" onclick=""parent.FetchBody(parent, event,{'MessageID':'MSG1', 'Folder':'Inbox', 'Target':'T1'});"">Remote image not loaded for your privacy</td></tr></table>", Sanitise(sImg, True, True))
    End Sub

    <Fact>
    Public Sub ReadOnlyModeRewritesLinks()
        Dim sMailTo As String = "<a href=""mailto:a@x.com,b@x.com?subject=Hi there&cc=c@x.com&bcc=d@x.com&body=Line 1%0ALine 2"">Mail</a>"
        ' The recipients are joined with ";" and URL-encoded (@ to %40, ; to %3b), spaces turn
        ' into +, and the bare %0A in the body becomes %0d%0a; each part fills its own Compose
        ' slot.
        Assert.Equal("<a href=""javascript:Compose('a%40x.com%3bb%40x.com','Hi+there','c%40x.com','d%40x.com','Line+1%0d%0aLine+2')"">Mail</a>", Sanitise(sMailTo, True))
        Assert.Equal("<a href=""www.x.test"" target='_blank'>x</a>", Sanitise("<a href=""www.x.test"">x</a>", False))
        Assert.Equal("<a href=""http://www.x.test"" target='_blank'>x</a>", Sanitise("<a href=""www.x.test"">x</a>", True))
        ' A fragment link is left exactly as written, with no target added.
        Assert.Equal("<a href=""#top"">x</a>", Sanitise("<a href=""#top"">x</a>", True))
    End Sub

    <Fact>
    Public Sub MetaCharsetIsCapturedAndTheTagDropped()
        Dim sCharset As String = "utf-8"
        ' The charset starts as utf-8, and the page, ID and folder are empty because the input
        ' holds no parts to rewrite.
        Dim sOut As String = HTMLProcessor.RemoveScriptAndStyleTags("<meta http-equiv=""Content-Type"" content=""text/html; charset=koi8-r""><p>x</p>", "", "", "", sCharset, "", True, False)
        Assert.Equal("<p>x</p>", sOut)
        ' The charset named in the meta content is written back through the ByRef argument, and
        ' the meta tag itself is dropped.
        Assert.Equal("koi8-r", sCharset)
    End Sub

    <Fact>
    Public Sub AttributesAreWhitelistedAndScriptSchemesDropped()
        ' The onclick handler is removed while style and class keep their order.
        Assert.Equal("<div style=""color:red"" class=""c"">a</div>", Sanitise("<div onclick=""x()"" style=""color:red"" class=""c"">a</div>", True))
        ' A javascript: scheme inside the style value strips the style, and here class goes with
        ' it.
        Assert.Equal("<div>a</div>", Sanitise("<div class=""c"" style=""background:url(javascript:alert(1))"">a</div>", True))
        ' A tab entity inside the scheme name is still caught, even in edit mode, and the src
        ' attribute is removed.
        Assert.Equal("<img>", Sanitise("<img src=""java&#09;script:alert(1)"">", False))
    End Sub

    <Fact>
    Public Sub CommentsCdataAndUnknownTagsAreFiltered()
        Assert.Equal("<!-- note -->", Sanitise("<!-- note -->", True))
        Assert.Equal("<p>a</p>", Sanitise("<base href=""http://x.test/""><p>a</p>", True))
        ' A comment that contains a script tag is replaced whole by a marker comment.
        Assert.Equal("<!-- possible malicious script removed -->", Sanitise("<!-- <script>x()</script> -->", True))
        ' The unknown x-foo opening tag is dropped but its closing tag is kept, and the CDATA
        ' section is replaced by a marker.
        Assert.Equal("a</x-foo><!-- CDATA Removed -->b", Sanitise("<x-foo>a</x-foo><![CDATA[<a href=""javascript:x"">]]>b", True))
    End Sub

    <Fact>
    Public Sub TrimItemDropsOuterQuotesAndCarriageReturn()
        ' Leading spaces, a trailing carriage return and one surrounding pair of quotes, double or
        ' single, are removed.
        Assert.Equal("abc", HTMLProcessor.TrimItem(" ""abc""" & vbCr))
        Assert.Equal("abc", HTMLProcessor.TrimItem("'abc'"))
    End Sub

End Class
