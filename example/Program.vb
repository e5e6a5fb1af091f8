Imports System.IO
Imports System.Text

' Reads a raw message (a header block, a blank line, then an HTML body) and prints its decoded subject,
' its sender and its body sanitised for read-only display with remote images blocked.
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 OrElse Not File.Exists(args(0)) Then
            Console.Error.WriteLine("usage: mono Example.exe MESSAGE.eml")
            Return 1
        End If
        Console.OutputEncoding = New UTF8Encoding(False)

        Dim sMessage As String = File.ReadAllText(args(0)).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        Dim iBodyStart As Integer = sMessage.IndexOf(vbCrLf & vbCrLf)
        Dim sHeaders As String = sMessage.Substring(0, iBodyStart + 2)
        Dim sBody As String = sMessage.Substring(iBodyStart + 4)

        Dim sCharset As String = ""
        Console.WriteLine("Subject: " & DecodeMIMEHeader(GetHeaderItem(sHeaders, "Subject"), sCharset))

        Dim sFrom As String = GetHeaderItem(sHeaders, "From")
        Console.WriteLine("From: " & GetAddressAliasPart(sFrom) & " <" & GetAddressPart(sFrom) & ">")

        Dim sMessageID As String = GetAddressPart(GetHeaderItem(sHeaders, "Message-ID"))
        Dim sBodyCharset As String = "utf-8"
        Console.WriteLine(HTMLProcessor.RemoveScriptAndStyleTags(sBody, "getpart.aspx?", sMessageID, "Inbox", sBodyCharset,
            "Compose('EmailAddress','SubjectText','CCText','BCCText','BodyText')", True, True))
        Return 0
    End Function

End Module
