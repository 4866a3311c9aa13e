''' <summary>
''' The mail handler through cGmail and Settings, as the program uses them, against the
''' Gmail stand-in.
''' </summary>
Public Class GmailTests
    Public Sub New()
        StandIn.Restart()
    End Sub

    <Fact>
    Public Sub SignInAndListGiveTheInbox()
        ' Message 1002 appears only inside the 1001 conversation (see
        ' OpenMessageGivesTheConversation), so the list holds three IDs in the order asserted.
        Dim mInbox() As clsMailHandler.Message = Inbox()
        Assert.Equal({"1001", "1003", "1004"}, mInbox.Select(Function(m) m.MailID))
        ' Read holds text, so the flags are compared as the strings "False" and "True", not as
        ' Booleans.
        Assert.Equal({"False", "False", "True"}, mInbox.Select(Function(m) m.Read))
        ' The 1001 entry carries the newest message of its conversation: its sender, its "Re:"
        ' subject and its preview.
        Assert.Equal("bob@example.org", mInbox(0).FromEmail)
        Assert.Equal("Bob Stone", mInbox(0).FromName)
        Assert.Equal("Re: Lunch on Friday", mInbox(0).Subject)
        ' The preview joins the body's lines with single spaces. The body "Friday works for me.
        ' Noon?\n\nBob\n" that OpenMessage returns shows up here as "Friday works for me. Noon?
        ' Bob".
        Assert.Equal("Friday works for me. Noon? Bob", mInbox(0).MessagePreview)
        Assert.Equal("Mon, 14 Dec 2026 11:40:00 +0000", mInbox(0).Time)
    End Sub

    <Fact>
    Public Sub SignInNeedsUsernameAndPassword()
        ' The username check comes first. The password is still set at this point, so this call
        ' can only fail on the empty username, with a plain Exception whose message must match
        ' exactly.
        Settings.Username = ""
        Assert.Equal("No username specified", Assert.Throws(Of Exception)(Sub() cGmail.RefreshMessageList()).Message)
        Settings.Username = "someone"
        Settings.Password = ""
        Assert.Equal("No password specified", Assert.Throws(Of Exception)(Sub() cGmail.RefreshMessageList()).Message)
    End Sub

    <Fact>
    Public Sub ClearCookiesMakesTheNextCallSignInAfresh()
        Inbox()
        ' SIDCookie is the session cookie from signing in. The second Inbox() must reuse it rather
        ' than sign in again.
        Dim sFirstSID As String = cGmail.SIDCookie
        Inbox()
        Assert.Equal(sFirstSID, cGmail.SIDCookie)
        ' With no cookies, the next call signs in again and gets a new SID, while the inbox stays
        ' the same three conversations.
        cGmail.ClearCookies()
        Assert.Equal(3, Inbox().Length)
        Assert.NotEqual(sFirstSID, cGmail.SIDCookie)
    End Sub

    <Fact>
    Public Sub OpenMessageGivesTheConversation()
        ' Opening by the conversation ID 1001 gives the newest message, 1002, as the main one,
        ' with the earlier mail in SubMessages.
        Dim mMessage As clsMailHandler.Message = cGmail.OpenMessage("1001")
        Assert.Equal("1002", mMessage.MailID)
        Assert.Equal("Bob Stone", mMessage.FromName)
        Assert.Equal("Alice Walker", mMessage.ToName)
        Assert.Equal("alice@example.com", mMessage.ToEmail)
        Assert.Equal("Re: Lunch on Friday", mMessage.Subject)
        ' VB strings have no escapes, so "\n" here is a literal backslash followed by n, not a
        ' line break. MimeBuilder later turns this pair into <br>.
        Assert.Equal("Friday works for me. Noon?\n\nBob\n", mMessage.MessageText)
        Assert.Equal(0, mMessage.SubMsgCount)
        Assert.Equal("1001", mMessage.SubMessages(0).MailID)
        Assert.Equal("Alice Walker", mMessage.SubMessages(0).FromName)
        Assert.Equal("alice@example.com", mMessage.SubMessages(0).FromEmail)
        Assert.Equal("Lunch on Friday", mMessage.SubMessages(0).Subject)
        Assert.StartsWith("Hi, Shall we have lunch", mMessage.SubMessages(0).MessagePreview)
    End Sub

    <Fact>
    Public Sub OpenMessageForTheMailClientAddsTheMenuAndMarksItRead()
        ' With both flags True, the result is the whole mail ready for POP3: CRLF lines, a PGtGM
        ' menu and the closing "." line, and 1003 becomes read in Gmail. With both flags False
        ' (below), there is no menu and 1001 stays unread.
        Dim sText As String = cGmail.OpenMessage("1003", True, True)
        Assert.StartsWith("From: Build Robot <robot@builds.example.net>" & vbCrLf, sText)
        ' The body line ".NET tests" starts with a dot, so it is sent doubled as "..NET". This
        ' keeps a client from taking it for the end marker.
        Assert.Contains("All 42 jobs passed." & vbCrLf & "..NET tests: 120 passed." & vbCrLf, sText)
        Assert.Contains("#================== PGtGM Menu ===================#" & vbCrLf & "Delete from Gmail inbox:   mailto:del|1003@PGtGM" & vbCrLf, sText)
        ' Each menu link is a mailto address of the form command|ID@PGtGM. Mailing one to the SMTP
        ' server runs that command (see CommandMenuMailRunsTheCommand in ServerTests).
        Assert.EndsWith("mailto:rea|1003@PGtGM" & vbCrLf & vbCrLf & "." & vbCrLf, sText)
        ' Index 1 is 1003 in the list order 1001, 1003, 1004.
        Assert.Equal("True", Inbox()(1).Read)
        Assert.DoesNotContain("PGtGM Menu", cGmail.OpenMessage("1001", False, False))
        Assert.Equal("False", Inbox()(0).Read)
    End Sub

    <Fact>
    Public Sub MessageCommandsChangeTheInbox()
        ' 1004 starts out read, so Unread and then Read toggle it off and back on. Delete then
        ' removes 1001 and leaves the other two in order.
        cGmail.ExecMessageCommand("1004", clsMailHandler.MessageCommands.Unread)
        Assert.Equal("False", Inbox()(2).Read)
        cGmail.ExecMessageCommand("1004", clsMailHandler.MessageCommands.Read)
        Assert.Equal("True", Inbox()(2).Read)
        cGmail.ExecMessageCommand("1001", clsMailHandler.MessageCommands.Delete)
        Assert.Equal({"1003", "1004"}, Inbox().Select(Function(m) m.MailID))
    End Sub

    <Fact>
    Public Sub SendEmailDeliversTheMailAndItsAttachment()
        ' Events are recorded in the order they are raised. The handlers come off in Finally
        ' because cGmail is shared by all tests, and a handler left behind would keep firing in
        ' later ones.
        Dim lEvents As New List(Of String)
        Dim dSending As clsMailHandler.SendingMessageEventHandler = Sub(sTo) lEvents.Add("sending " & sTo)
        Dim dSuccess As clsMailHandler.SendSuccessEventHandler = Sub(sTo) lEvents.Add("sent " & sTo)
        AddHandler cGmail.SendingMessage, dSending
        AddHandler cGmail.SendSuccess, dSuccess
        Try
            Assert.True(cGmail.SendEmail("a@example.com", MixedMail()))
        Finally
            RemoveHandler cGmail.SendingMessage, dSending
            RemoveHandler cGmail.SendSuccess, dSuccess
        End Try
        Assert.Equal({"sending a@example.com", "sent a@example.com"}, lEvents)
        Assert.StartsWith("To: a@example.com" & vbCrLf & "Cc: c@example.com" & vbCrLf & "Subject: Report" & vbCrLf & vbCrLf & "See the file.", File.ReadAllText(Path.Combine(SentFolder, "1", "mail.txt")))
        ' All 256 byte values must come back unchanged, so no text-encoding step may touch the
        ' attachment.
        Assert.Equal(AllBytes, File.ReadAllBytes(Path.Combine(SentFolder, "1", "all.bin")))
    End Sub

    <Fact>
    Public Sub DownloadDataGoesThroughTheProxyWithItsCredentials()
        ' Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        Dim tlProxy As New TcpListener(IPAddress.Loopback, 0)
        tlProxy.Start()
        Settings.UseProxy = True
        Settings.ProxyAddress = "127.0.0.1"
        Settings.ProxyPort = CType(tlProxy.LocalEndpoint, IPEndPoint).Port
        Settings.ProxyName = "proxyuser"
        Settings.ProxyPass = "proxypass"
        ' The expected header is Basic authentication with the base64 of "proxyuser:proxypass".
        Dim sAuthorization As String = "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("proxyuser:proxypass"))
        ' The fake proxy answers 407 to every request lacking the header and keeps accepting
        ' connections. The first request that carries the header gets 200 with the body "7.7", and
        ' its head becomes the task result. The test therefore passes whether the credentials are
        ' sent at once or only after a 407 challenge.
        Dim tProxy = Tasks.Task.Run(
            Function()
                Do
                    Using tcClient As TcpClient = tlProxy.AcceptTcpClient(), srRequest As New StreamReader(tcClient.GetStream)
                        Dim sRequest As String = ""
                        Do
                            Dim sLine As String = srRequest.ReadLine()
                            ' A blank line ends the request head. ReadLine gives Nothing at end of
                            ' stream, and in VB Nothing equals "", so a closed connection ends the
                            ' loop as well.
                            If sLine = "" Then Exit Do
                            sRequest &= sLine & vbLf
                        Loop
                        Dim bAllowed As Boolean = sRequest.Contains(sAuthorization)
                        ' Content-Length and Connection: close make the client read exactly the
                        ' body and open a new connection for any retry, which the outer loop then
                        ' accepts.
                        Dim bAnswer() As Byte = Encoding.ASCII.GetBytes(If(bAllowed, "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 3" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "7.7",
                            "HTTP/1.1 407 Proxy Authentication Required" & vbCrLf & "Proxy-Authenticate: Basic realm=""proxy""" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
                        tcClient.GetStream.Write(bAnswer, 0, bAnswer.Length)
                        If bAllowed Then Return sRequest
                    End Using
                Loop
            End Function)
        Try
            Assert.Equal("7.7", cGmail.DownloadData("http://pgtgm.example/latest.txt", "http://pgtgm.example/", ""))
            ' Through a proxy, the request line carries the absolute URL rather than just the
            ' path.
            Assert.StartsWith("GET http://pgtgm.example/latest.txt HTTP/1.1", tProxy.Result)
        Finally
            ' Settings is shared, so the proxy is switched off again here even when an assertion
            ' fails.
            Settings.UseProxy = False
            tlProxy.Stop()
        End Try
    End Sub
End Class
