''' <summary>
''' POP3 and SMTP sessions through clsPOPServer and clsSMTPServer, with cGmail and fTray as the
''' program creates them, against the Gmail stand-in.
''' </summary>
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own server objects; Dispose stops them so the ports are free for the next
    ''' test.
    ''' </summary>
    ReadOnly cPOP As New clsPOPServer
    ReadOnly cSMTP As New clsSMTPServer

    Public Sub New()
        StandIn.Restart()
        Settings.POP3Port = 2110
        Settings.SMTPPort = 2025
        ' The servers report through the shared fTray. A new form per test keeps balloon text from
        ' an earlier test from matching.
        fTray = New frmTray
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cPOP.StopServer()
        cSMTP.StopServer()
        ' Hiding the icon keeps a tray icon from each test from being left behind.
        fTray.niTray.Visible = False
    End Sub

    <Fact>
    Public Sub Pop3SessionDownloadsTheUnreadMailWithTheMenu()
        cPOP.StartServer()
        Using lcPOP As New LineClient(2110)
            Assert.StartsWith("+OK", lcPOP.Reply())
            ' Before sign-in, STAT is refused. A wrong password leaves the session signed out, so
            ' LIST fails too and USER must be sent again.
            Assert.StartsWith("-ERR", lcPOP.Cmd("STAT"))
            Assert.StartsWith("+OK", lcPOP.Cmd("USER someone"))
            Assert.StartsWith("-ERR", lcPOP.Cmd("PASS wrong"))
            Assert.StartsWith("-ERR", lcPOP.Cmd("LIST"))
            Assert.StartsWith("+OK", lcPOP.Cmd("USER someone"))
            Assert.StartsWith("+OK", lcPOP.Cmd("PASS secret"))
            ' A second client has a session of its own, which leaves this one signed in.
            Using lcOther As New LineClient(2110)
                Assert.StartsWith("+OK", lcOther.Reply())
            End Using

            ' Only the unread conversations, 1001 and 1003, are listed, numbered from 1.
            Assert.Equal({"1 1001", "2 1003"}, lcPOP.Multi("UIDL"))
            Assert.Equal("+OK 2 1003", lcPOP.Cmd("UIDL 2"))
            Dim lSizes As List(Of String) = lcPOP.Multi("LIST")
            Dim lMail As List(Of String) = lcPOP.Multi("RETR 1")
            Assert.Equal("Subject: Re: Lunch on Friday", lMail(2))
            Assert.Contains("Delete from Gmail inbox:   mailto:del|1001@PGtGM", lMail)
            ' A message's size counts each line plus its CRLF, without the "." line. With Latin-1,
            ' one character is one byte, so Length + 2 per line is the byte count.
            Dim iSize As Integer = lMail.Sum(Function(s) s.Length + 2)
            Assert.Equal("1 " & iSize, lSizes(0))
            ' STAT's total is the sum of the two LIST sizes.
            Assert.Equal("+OK 2 " & (iSize + CInt(lSizes(1).Split(" "c)(1))), lcPOP.Cmd("STAT"))

            ' DELE only marks message 2 for this session. RETR 2 then fails, STAT counts message 1
            ' alone, and RSET brings message 2 back, as the second UIDL shows.
            Assert.StartsWith("+OK", lcPOP.Cmd("DELE 2"))
            Assert.StartsWith("-ERR", lcPOP.Cmd("RETR 2"))
            Assert.Equal("+OK 1 " & iSize, lcPOP.Cmd("STAT"))
            Assert.Equal("+OK", lcPOP.Cmd("RSET"))
            Assert.Equal({"1 1001", "2 1003"}, lcPOP.Multi("UIDL"))
            ' There is no message 3, and TOP is refused.
            Assert.StartsWith("-ERR", lcPOP.Cmd("LIST 3"))
            Assert.StartsWith("-ERR", lcPOP.Cmd("TOP 1 0"))
            ' Two commands in one write get two replies. Cmd reads the first and Reply the second,
            ' so the server must split its input at each line end.
            Assert.Equal("+OK", lcPOP.Cmd("NOOP" & vbCrLf & "NOOP"))
            Assert.Equal("+OK", lcPOP.Reply())
            Assert.StartsWith("+OK", lcPOP.Cmd("QUIT"))
        End Using

        ' The message fetched is now read in Gmail, so the next session leaves it out.
        Using lcPOP As New LineClient(2110)
            lcPOP.Reply()
            lcPOP.Cmd("USER someone")
            Assert.Equal("+OK 1 messages", lcPOP.Cmd("PASS secret"))
            Assert.Equal({"1 1003"}, lcPOP.Multi("UIDL"))
        End Using
    End Sub

    <Fact>
    Public Sub SmtpSessionSendsTheAccountsMail()
        cSMTP.StartServer()
        Using lcSMTP As New LineClient(2025)
            Assert.StartsWith("220", lcSMTP.Reply())
            Assert.StartsWith("250", lcSMTP.Cmd("HELO client"))
            ' Only the account's own address may send; any other sender gets 550.
            Assert.StartsWith("550", lcSMTP.Cmd("MAIL FROM:<other@example.com>"))
            ' A refused sender gets no further, even from a client that goes on.
            Assert.StartsWith("250", lcSMTP.Cmd("RCPT TO:<a@example.com>"))
            ' RCPT alone answered 250, but DATA still needs an accepted sender, hence 503.
            Assert.StartsWith("503", lcSMTP.Cmd("DATA"))
            ' RSET clears the refused sender so a new MAIL FROM can begin.
            Assert.StartsWith("250", lcSMTP.Cmd("RSET"))
            Assert.StartsWith("250", lcSMTP.Cmd("MAIL FROM:<someone@gmail.com>"))
            Assert.StartsWith("250", lcSMTP.Cmd("RCPT TO:<a@example.com>"))
            ' VRFY is refused with 500 without ending the transaction, as the 354 after it shows.
            Assert.StartsWith("500", lcSMTP.Cmd("VRFY someone"))
            Assert.StartsWith("354", lcSMTP.Cmd("DATA"))
            ' A second client meanwhile has a session of its own.
            Using lcOther As New LineClient(2025)
                Assert.StartsWith("220", lcOther.Reply())
                Assert.StartsWith("250", lcOther.Cmd("HELO other"))
            End Using
            ' MixedMail ends in CRLF, so the "." plus Cmd's CRLF forms the end-marker line on its
            ' own.
            Assert.StartsWith("250", lcSMTP.Cmd(MixedMail() & "."))
            ' The balloon is shown only once the mail has gone out. BalloonShown pumps messages
            ' until it appears.
            Assert.True(BalloonShown("Message sent to a@example.com"))

            ' A second mail: two commands in one write, and the end marker split over two.
            Assert.StartsWith("250", lcSMTP.Cmd("MAIL FROM:<someone@gmail.com>" & vbCrLf & "RCPT TO:<b@example.com>"))
            Assert.StartsWith("250", lcSMTP.Reply())
            Assert.StartsWith("354", lcSMTP.Cmd("DATA"))
            ' The "." is sent without its CRLF, so the end marker is incomplete. The server must
            ' wait and join it with the CRLF from the empty Cmd 200 ms later.
            lcSMTP.Send("To: b@example.com" & vbCrLf & "Subject: Second" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Second mail" & vbCrLf & ".")
            Thread.Sleep(200)
            Assert.StartsWith("250", lcSMTP.Cmd(""))
            Assert.StartsWith("221", lcSMTP.Cmd("QUIT"))
        End Using
        Assert.Contains("To: a@example.com" & vbCrLf & "Cc: c@example.com" & vbCrLf, File.ReadAllText(Path.Combine(SentFolder, "1", "mail.txt")))
        Assert.Equal(AllBytes, File.ReadAllBytes(Path.Combine(SentFolder, "1", "all.bin")))
        ' The second mail is stored in folder 2, and a mail with no Cc still gets an empty "Cc: "
        ' line.
        Assert.Equal("To: b@example.com" & vbCrLf & "Cc: " & vbCrLf & "Subject: Second" & vbCrLf & vbCrLf & "Second mail" & vbCrLf, File.ReadAllText(Path.Combine(SentFolder, "2", "mail.txt")))
    End Sub

    ''' <summary>
    ''' del on 1001 leaves 1003 and 1004. unr is tried on 1004 because that is the read one, so all
    ''' three end up unread. rea marks 1001 read.
    ''' </summary>
    <Theory>
    <InlineData("del", "deleted", "1003,1004", "False,True")>
    <InlineData("unr", "marked as unread", "1001,1003,1004", "False,False,False")>
    <InlineData("rea", "marked as read", "1001,1003,1004", "True,False,True")>
    Public Sub CommandMenuMailRunsTheCommand(ByVal sCommand As String, ByVal sBalloon As String, ByVal sIDs As String, ByVal sRead As String)
        cSMTP.StartServer()
        Using lcSMTP As New LineClient(2025)
            lcSMTP.Reply()
            lcSMTP.Cmd("HELO client")
            lcSMTP.Cmd("MAIL FROM:<someone@gmail.com>")
            Dim sID As String = If(sCommand = "unr", "1004", "1001")
            ' The command and message ID travel in the recipient address, which is accepted with
            ' 250 like any other recipient.
            Assert.StartsWith("250", lcSMTP.Cmd("RCPT TO:<" & sCommand & "|" & sID & "@PGtGM>"))
            lcSMTP.Cmd("DATA")
            ' The mail's content does not matter; the command runs once the mail ends with ".".
            Assert.StartsWith("250", lcSMTP.Cmd("Subject: menu" & vbCrLf & vbCrLf & "."))
        End Using
        Assert.True(BalloonShown("Successfully " & sBalloon & " message '"))
        Dim mInbox() As clsMailHandler.Message = Inbox()
        Assert.Equal(sIDs, String.Join(",", mInbox.Select(Function(m) m.MailID)))
        Assert.Equal(sRead, String.Join(",", mInbox.Select(Function(m) m.Read)))
    End Sub

    <Fact>
    Public Sub ServersStopFreeTheirPortsAndRefuseATakenOne()
        cSMTP.StartServer()
        cPOP.StartServer()
        Assert.True(cSMTP.Running And cPOP.Running)
        ' A second server on a port already in use fails with a WebException naming the protocol
        ' and the port.
        Assert.Equal("Could not start SMTP server. There may already be an application using port 2025", Assert.Throws(Of WebException)(Sub() Call New clsSMTPServer().StartServer()).Message)
        Assert.Equal("Could not start POP server. There may already be an application using port 2110", Assert.Throws(Of WebException)(Sub() Call New clsPOPServer().StartServer()).Message)

        ' Exit in the tray menu stops the program's servers.
        cSMTPServer = cSMTP
        cPOPServer = cPOP
        fTray.mnuExit.PerformClick()
        Assert.False(cSMTP.Running Or cPOP.Running)
        ' Once stopped, the same objects start again on the freed ports and greet clients as
        ' before.
        cSMTP.StartServer()
        cPOP.StartServer()
        Assert.True(cSMTP.Running And cPOP.Running)
        Using lcSMTP As New LineClient(2025), lcPOP As New LineClient(2110)
            Assert.StartsWith("220", lcSMTP.Reply())
            Assert.StartsWith("+OK", lcPOP.Reply())
        End Using
    End Sub
End Class
