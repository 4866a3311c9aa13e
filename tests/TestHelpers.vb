<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the Gmail stand-in of stubs/ afresh (account someone/secret, the sample inbox), so
''' each test begins with the same mailbox, and signs cGmail out.
''' </summary>
Module StandIn
    ''' <summary>
    ''' FindRoot walks up from the test output folder to the first folder that holds stubs/inbox.
    ''' Trimming "/" makes GetDirectoryName go up one level instead of only dropping a trailing
    ''' slash. If no such folder exists, GetDirectoryName of the root gives Nothing and Path.Combine
    ''' throws.
    ''' </summary>
    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    Public SentFolder As String
    Private pStandIn As Process

    Private Function FindRoot(ByVal sFolder As String) As String
        If Directory.Exists(Path.Combine(sFolder, "stubs", "inbox")) Then Return sFolder
        Return FindRoot(Path.GetDirectoryName(sFolder.TrimEnd("/"c)))
    End Function

    Public Sub Restart()
        If pStandIn IsNot Nothing AndAlso Not pStandIn.HasExited Then
            pStandIn.Kill()
            pStandIn.WaitForExit()
        End If
        ' A new, unique folder on each start ensures that the folders "1" and "2" hold only the
        ' current test's mail.
        SentFolder = Path.Combine(Path.GetTempPath(), "pgtgm-sent-" & Guid.NewGuid.ToString("N"))
        If pStandIn Is Nothing Then AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not pStandIn.HasExited Then pStandIn.Kill()
        Dim sStubs As String = Path.Combine(Root, "stubs")
        pStandIn = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" someone secret ""{1}"" 1.0 ""{2}"" ""{3}""",
            Path.Combine(sStubs, "GmailStandIn", "bin", "Debug", "net48", "GmailStandIn.exe"), Path.Combine(sStubs, "inbox"), Path.Combine(sStubs, "cert", "standin.pfx"), SentFolder)) With {.UseShellExecute = False})
        WaitForPort(80)

        Settings.Username = "someone"
        Settings.Password = "secret"
        Settings.UseProxy = False
        ' Clearing the cookies signs cGmail out, so each test's first call signs in afresh.
        cGmail.ClearCookies()
    End Sub

    Public Sub WaitForPort(ByVal iPort As Integer)
        ' Up to 300 tries, 100 ms apart (about 30 seconds), before a TimeoutException.
        For i As Integer = 1 To 300
            Try
                Using tcClient As New TcpClient("127.0.0.1", iPort)
                    Exit Sub
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Nothing listens on port " & iPort)
    End Sub

    ''' <summary>The inbox conversations, as RefreshMessageList leaves them in cGmail.Messages.</summary>
    Public Function Inbox() As clsMailHandler.Message()
        cGmail.RefreshMessageList()
        ' Only entries that have a MailID are kept.
        Return cGmail.Messages.Where(Function(m) m.MailID IsNot Nothing).ToArray()
    End Function

    ''' <summary>A mail with a text part, an HTML copy of it and one base64 attachment holding every byte value.</summary>
    Public ReadOnly AllBytes() As Byte = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()

    ''' <summary>
    ''' InsertLineBreaks wraps the base64 at 76 characters, so the decoder must join lines. The 256
    ''' bytes become 344 characters over 5 lines.
    ''' </summary>
    Public Function MixedMail() As String
        Return "From: someone@gmail.com" & vbCrLf & "To: a@example.com" & vbCrLf & "Cc: c@example.com" & vbCrLf & "Subject: Report" & vbCrLf &
            "Content-Type: multipart/mixed; boundary=""XYZ""" & vbCrLf & vbCrLf & "--XYZ" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "See the file." & vbCrLf &
            "--XYZ" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<p>See the file.</p>" & vbCrLf &
            "--XYZ" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf &
            "Content-Disposition: attachment; filename=""all.bin""" & vbCrLf & vbCrLf & Convert.ToBase64String(AllBytes, Base64FormattingOptions.InsertLineBreaks) & vbCrLf & vbCrLf & "--XYZ--" & vbCrLf
    End Function

    ''' <summary>Pumps the test thread's messages until the tray shows a balloon with this text.</summary>
    Public Function BalloonShown(ByVal sText As String) As Boolean
        ' Up to 100 rounds, 50 ms apart (about 5 seconds). DoEvents runs pending messages on this
        ' thread, the one on which the tray form was made.
        For i As Integer = 1 To 100
            Application.DoEvents()
            If fTray.niTray.BalloonTipText.Contains(sText) Then Return True
            Thread.Sleep(50)
        Next
        Return False
    End Function
End Module

''' <summary>A line-by-line conversation with one of the program's servers.</summary>
Class LineClient
    Implements IDisposable
    ReadOnly tcClient As TcpClient
    ReadOnly srReader As StreamReader

    Public Sub New(ByVal iPort As Integer)
        tcClient = New TcpClient("127.0.0.1", iPort)
        ' A one-minute read timeout makes a missing reply fail the test instead of hanging it.
        tcClient.ReceiveTimeout = 60000
        ' Code page 28591 is ISO-8859-1, one byte per character, so character counts equal the
        ' bytes on the wire, which the POP3 size checks rely on.
        srReader = New StreamReader(tcClient.GetStream, Encoding.GetEncoding(28591))
    End Sub

    Public Function Reply() As String
        Return srReader.ReadLine()
    End Function

    Public Sub Send(ByVal sText As String)
        Dim bText() As Byte = Encoding.GetEncoding(28591).GetBytes(sText)
        tcClient.GetStream.Write(bText, 0, bText.Length)
    End Sub

    ''' <summary>
    ''' Sends one line with CRLF and returns only the first reply line. Any further lines are left
    ''' for Reply or Multi.
    ''' </summary>
    Public Function Cmd(ByVal sLine As String) As String
        Send(sLine & vbCrLf)
        Return Reply()
    End Function

    ''' <summary>The lines of a multi-line POP3 answer, without the closing "." line.</summary>
    Public Function Multi(ByVal sLine As String) As List(Of String)
        ' Lines come back as sent, so a dot-stuffed line keeps its leading "..". Only a line that
        ' is a single "." ends the answer.
        Assert.StartsWith("+OK", Cmd(sLine))
        Multi = New List(Of String)
        Dim sReply As String = Reply()
        Do Until sReply = "."
            Multi.Add(sReply)
            sReply = Reply()
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tcClient.Close()
    End Sub
End Class
