''' <summary>The mail handler's own text work, which needs no server.</summary>
Public Class MimeTests
    <Fact>
    Public Sub GetReq1BytesFillsInTheAccountAndCountsTheBody()
        ' The user name gets "@gmail.com" added, sent as %40. In the password, &, + and % become
        ' %26, %2B and %25.
        Dim sRequest As String = cGmail.GetReq1Bytes("someone", "pa&5+%")
        ' The body starts after the first blank line, which ends the HTTP headers. The +4 skips
        ' that CRLF CRLF.
        Dim sBody As String = sRequest.Substring(sRequest.IndexOf(vbCrLf & vbCrLf) + 4)
        Assert.Contains("&Email=someone%40gmail.com&Passwd=pa%265%2B%25&", sBody)
        Assert.EndsWith(vbCrLf & vbCrLf, sBody)
        ' The body ends in a CRLF CRLF that Content-Length does not count, so the header must
        ' equal the body length less 4.
        Assert.Contains("Content-Length: " & (sBody.Length - 4) & vbCrLf, sRequest)
    End Sub

    <Fact>
    Public Sub ReadMimeHeaderReadsFirstFoldedAndParameterisedHeaders()
        ' To is folded with a tab and Cc with a space. Content-Type carries a parameter after a
        ' semicolon. From is the last line and has no CRLF after it.
        Dim sHeaders As String = "To: a@x.com," & vbCrLf & vbTab & "b@y.com" & vbCrLf & "Cc: c@z.com," & vbCrLf & " <d@z.com>" & vbCrLf &
            "Content-Type: text/plain; charset=us-ascii" & vbCrLf & "Subject: Hi" & vbCrLf & "From: me@x.com"
        Assert.Equal("a@x.com, b@y.com", cGmail.ReadMimeHeader("to", sHeaders))
        Assert.Equal("c@z.com, d@z.com", cGmail.ReadMimeHeader("CC", sHeaders))
        ' Only the value before the ";" is returned, without its parameters.
        Assert.Equal("text/plain", cGmail.ReadMimeHeader("content-type", sHeaders))
        Assert.Equal("Hi", cGmail.ReadMimeHeader("subject", "Subject: Hi" & vbCrLf))
        Assert.Null(cGmail.ReadMimeHeader("from", sHeaders))
        Assert.Null(cGmail.ReadMimeHeader("bcc", sHeaders))
    End Sub

    <Fact>
    Public Sub MimeDecoderReadsPlainTextAndCutsTheMenuOff()
        ' The menu's "#====" line marks where the body is cut, even when it is quoted. Everything
        ' before the "#" is kept, including the trailing "> ".
        Dim mMessage As clsMailHandler.Message = cGmail.MimeDecoder("", "To: a@x.com" & vbCrLf & "Subject: Re: Hi" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf &
            "Thanks!" & vbCrLf & "> quoted" & vbCrLf & "> #================== PGtGM Menu ===================#" & vbCrLf & "> Delete from Gmail inbox")
        Assert.Equal("a@x.com", mMessage.ToEmail)
        Assert.Equal("Re: Hi", mMessage.Subject)
        Assert.Equal("Thanks!" & vbCrLf & "> quoted" & vbCrLf & "> ", mMessage.MessageText)
    End Sub

    <Fact>
    Public Sub MimeDecoderTakesThePlainPartOfAnAlternative()
        ' In multipart/alternative, only the text/plain part becomes MessageText, keeping the CRLF
        ' before the next boundary. The HTML part counts neither as text nor as an attachment.
        Dim mMessage As clsMailHandler.Message = cGmail.MimeDecoder("", "To: a@x.com" & vbCrLf & "Content-Type: multipart/alternative; boundary=""B1""" & vbCrLf & vbCrLf &
            "--B1" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "plain body" & vbCrLf & "--B1" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<b>html</b>" & vbCrLf & "--B1--")
        Assert.Equal("plain body" & vbCrLf, mMessage.MessageText)
        Assert.Equal(0, mMessage.AttachCount)

        ' A mail with no plain part still gives its recipient and subject.
        mMessage = cGmail.MimeDecoder("", "To: a@x.com" & vbCrLf & "Subject: Hi" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<b>html</b>")
        Assert.Equal("a@x.com", mMessage.ToEmail)
        Assert.Equal("Hi", mMessage.Subject)
    End Sub

    <Fact>
    Public Sub MimeDecoderReadsMixedMailWithAnAttachment()
        ' In multipart/mixed, the HTML copy is not counted as an attachment. Only the part marked
        ' Content-Disposition attachment is, with its base64 lines decoded back to the bytes.
        Dim mMessage As clsMailHandler.Message = cGmail.MimeDecoder("", MixedMail())
        Assert.Equal("c@example.com", mMessage.ToCC)
        Assert.Equal("See the file." & vbCrLf, mMessage.MessageText)
        Assert.Equal(1, mMessage.AttachCount)
        Assert.Equal("all.bin", mMessage.Attachments(0).Filename)
        Assert.Equal("application/octet-stream", mMessage.Attachments(0).FileType)
        Assert.Equal(AllBytes, mMessage.Attachments(0).FileData)
    End Sub

    <Fact>
    Public Sub MimeBuilderMakesAnHtmlMessageForTheMailClient()
        Dim mMessage As New clsMailHandler.Message
        mMessage.FromName = "Alice"
        mMessage.FromEmail = "alice@example.com"
        mMessage.ToEmail = "someone@gmail.com"
        mMessage.Subject = "Lunch"
        mMessage.Time = "Mon, 14 Dec 2026 09:15:00 +0000"
        ' The pairs \<, \>, \" and \n are backslash escapes inside the text itself. MimeBuilder
        ' turns them into <, >, " and <br> for the HTML body.
        mMessage.MessageText = "Hi \<b\>you\</b\>\nSay \""yes\"""
        Dim sMime As String = cGmail.MimeBuilder(mMessage)
        Assert.StartsWith("From: ""Alice"" <alice@example.com>" & vbCrLf & "To: <someone@gmail.com>" & vbCrLf & "Subject: Lunch" & vbCrLf & "Date: Mon, 14 Dec 2026", sMime)
        Assert.Contains(vbCrLf & "Hi <b>you</b><br>Say ""yes""" & vbCrLf & "</BODY> </HTML>" & vbCrLf, sMime)
        ' The header writes the parameter as boundary = "..." with spaces around "=". The 12 skips
        ' exactly those characters to reach the boundary value.
        Dim sBoundary As String = sMime.Substring(sMime.IndexOf("boundary = """) + 12).Split(""""c)(0)
        ' The mail ends with a boundary line followed by the POP3 "." terminator line, so it can
        ' go to a mail client as it is.
        Assert.EndsWith(vbCrLf & "--" & sBoundary & vbCrLf & "." & vbCrLf, sMime)
    End Sub
End Class
