' Stand-in server for Gmail's web interface (https, port 443, www.google.com and
' gmail.google.com) and the program's site (http, port 80, pgtgm.example), worked out from
' what clsMailHandler sends and parses. One account; the inbox is a folder of .eml files,
' where messages with the same subject (less Re:/Fwd:) form one conversation and a
' "Status: RO" header marks a message as read.
'
' Usage: mono GmailStandIn.exe NAME PASSWORD INBOX-FOLDER LATEST-VERSION CERT.pfx [SENT-FOLDER]
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module GmailStandIn
    Class Mail
        Public Id, FromName, FromEmail, ToLine, Subject, DateLine, Body, Raw As String
        Public Read As Boolean
    End Class

    Class Conversation
        Public Id As String
        Public Mails As New List(Of Mail)
        Public InInbox As Boolean = True
    End Class

    Class Session
        Public GV, GAT, SGM As String
    End Class

    ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    ReadOnly oLock As New Object
    ReadOnly rRandom As New Random
    ReadOnly dSessions As New Dictionary(Of String, Session)
    ReadOnly lConversations As New List(Of Conversation)
    Dim sUser, sPass, sLatest, sSentDir As String
    Dim xCert As X509Certificate2
    Dim iSent As Integer

    Sub Main(ByVal args() As String)
        sUser = args(0)
        sPass = args(1)
        LoadInbox(args(2))
        sLatest = args(3)
        xCert = New X509Certificate2(args(4), "pgtgm")
        If args.Length > 5 Then sSentDir = args(5)

        Listen(443, True)
        Listen(80, False)
        Console.WriteLine("Stand-in ready: account " & sUser & ", " & lConversations.Count & " conversations, latest version " & sLatest)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Sub LoadInbox(ByVal sFolder As String)
        For Each sFile As String In Directory.GetFiles(sFolder, "*.eml").OrderBy(Function(s) s)
            Dim mMail As New Mail
            mMail.Id = Path.GetFileNameWithoutExtension(sFile)
            mMail.Raw = Latin1.GetString(File.ReadAllBytes(sFile)).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            Dim iSplit As Integer = mMail.Raw.IndexOf(vbCrLf & vbCrLf)
            Dim sHeaders As String = mMail.Raw.Substring(0, iSplit).Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ")
            mMail.Body = mMail.Raw.Substring(iSplit + 4)
            Dim sFrom As String = Header(sHeaders, "From")
            If sFrom.Contains("<") Then
                mMail.FromName = sFrom.Substring(0, sFrom.IndexOf("<")).Trim(" "c, """"c)
                mMail.FromEmail = sFrom.Substring(sFrom.IndexOf("<") + 1).TrimEnd(">"c)
            Else
                mMail.FromName = sFrom
                mMail.FromEmail = sFrom
            End If
            mMail.ToLine = Header(sHeaders, "To")
            mMail.Subject = Header(sHeaders, "Subject")
            mMail.DateLine = Header(sHeaders, "Date")
            mMail.Read = Header(sHeaders, "Status").Contains("R")

            Dim sTopic As String = Topic(mMail.Subject)
            Dim cConversation As Conversation = lConversations.FirstOrDefault(Function(c) Topic(c.Mails(0).Subject) = sTopic)
            If cConversation Is Nothing Then
                cConversation = New Conversation With {.Id = mMail.Id}
                lConversations.Add(cConversation)
            End If
            cConversation.Mails.Add(mMail)
        Next
    End Sub

    Function Header(ByVal sHeaders As String, ByVal sName As String) As String
        For Each sLine As String In sHeaders.Split({vbCrLf}, StringSplitOptions.None)
            If sLine.ToLower.StartsWith(sName.ToLower & ":") Then Return sLine.Substring(sName.Length + 1).Trim
        Next
        Return ""
    End Function

    Function Topic(ByVal sSubject As String) As String
        Do
            Dim sLower As String = sSubject.ToLower
            If sLower.StartsWith("re:") Then
                sSubject = sSubject.Substring(3).Trim
            ElseIf sLower.StartsWith("fwd:") Then
                sSubject = sSubject.Substring(4).Trim
            Else
                Return sSubject.ToLower
            End If
        Loop
    End Function

    Sub Listen(ByVal iPort As Integer, ByVal bTls As Boolean)
        Dim tlListener As New TcpListener(IPAddress.Any, iPort)
        tlListener.Start()
        Dim tAccept As New Thread(
            Sub()
                Do
                    Dim tcClient As TcpClient = tlListener.AcceptTcpClient()
                    Dim tServe As New Thread(Sub() Serve(tcClient, bTls))
                    tServe.IsBackground = True
                    tServe.Start()
                Loop
            End Sub)
        tAccept.IsBackground = True
        tAccept.Start()
    End Sub

    ''' <summary>
    ''' Reads one request, answers it and closes the connection.
    ''' </summary>
    Sub Serve(ByVal tcClient As TcpClient, ByVal bTls As Boolean)
        Try
            Dim sStream As Stream = tcClient.GetStream()
            If bTls Then
                Dim sslStream As New SslStream(sStream, False)
                sslStream.AuthenticateAsServer(xCert, False, SslProtocols.Tls Or SslProtocols.Tls12, False)
                sStream = sslStream
            End If

            Dim sbHead As New StringBuilder
            Do Until sbHead.ToString.EndsWith(vbCrLf & vbCrLf)
                Dim iByte As Integer = sStream.ReadByte()
                If iByte = -1 Then Exit Sub
                sbHead.Append(ChrW(iByte))
            Loop
            Dim aLines() As String = sbHead.ToString.Split({vbCrLf}, StringSplitOptions.None)
            Dim dHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sLine As String In aLines.Skip(1)
                If sLine.Contains(":") Then dHeaders(sLine.Substring(0, sLine.IndexOf(":")).Trim) = sLine.Substring(sLine.IndexOf(":") + 1).Trim
            Next
            Dim bBody(0) As Byte
            ' Only a body announced by Content-Length is read. A chunked request body, which
            ' HTTP/1.1 servers accept, is not read in this stub, and Answer gets a single zero
            ' byte as the body instead.
            If dHeaders.ContainsKey("Content-Length") Then
                ReDim bBody(CInt(dHeaders("Content-Length")) - 1)
                Dim iRead As Integer = 0
                Do While iRead < bBody.Length
                    Dim iCount As Integer = sStream.Read(bBody, iRead, bBody.Length - iRead)
                    If iCount = 0 Then Exit Do
                    iRead += iCount
                Loop
            End If

            Dim sMethod As String = aLines(0).Split(" "c)(0)
            Dim sTarget As String = aLines(0).Split(" "c)(1)
            Console.WriteLine(If(bTls, "https ", "http ") & sMethod & " " & sTarget)
            Dim lSetCookies As New List(Of String)
            Dim sPage As String
            SyncLock oLock
                sPage = Answer(bTls, sMethod, sTarget, dHeaders, Latin1.GetString(bBody), lSetCookies)
            End SyncLock

            Dim sResponse As String = If(sPage Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf &
                "Content-Type: text/html; charset=ISO-8859-1" & vbCrLf & "Connection: close" & vbCrLf
            For Each sCookie As String In lSetCookies
                sResponse &= "Set-Cookie: " & sCookie & vbCrLf
            Next
            If sPage Is Nothing Then sPage = "Not found"
            sResponse &= "Content-Length: " & Latin1.GetByteCount(sPage) & vbCrLf & vbCrLf
            ' The head and the page go in writes of their own, so the reply arrives in pieces.
            For Each bResponse As Byte() In {Latin1.GetBytes(sResponse), Latin1.GetBytes(sPage)}
                sStream.Write(bResponse, 0, bResponse.Length)
                sStream.Flush()
            Next
            sStream.Close()
        Catch ex As Exception
            Console.WriteLine("!! " & ex.Message)
        Finally
            tcClient.Close()
        End Try
    End Sub

    Function Answer(ByVal bTls As Boolean, ByVal sMethod As String, ByVal sTarget As String, ByVal dHeaders As Dictionary(Of String, String), ByVal sBody As String, ByVal lSetCookies As List(Of String)) As String
        Dim sPath As String = sTarget.Split("?"c)(0)
        Dim dQuery As Dictionary(Of String, String) = Form(If(sTarget.Contains("?"), sTarget.Substring(sTarget.IndexOf("?") + 1), ""))

        If Not bTls Then
            If sPath = "/latest.txt" Then Return sLatest
            If sPath = "/" Then Return "<html><body><h1>Pop Goes the Gmail</h1><p>Latest version: " & sLatest & "</p></body></html>"
            Return Nothing
        End If

        If sMethod = "POST" AndAlso sPath = "/accounts/ServiceLoginBoxAuth" Then Return SignIn(Form(sBody), lSetCookies)
        If sPath <> "/gmail" Then Return Nothing

        ' Everything under /gmail needs a live session: its SID with the GV that came with it.
        Dim dCookies As New Dictionary(Of String, String)
        If dHeaders.ContainsKey("Cookie") Then
            For Each sCookie As String In dHeaders("Cookie").Split(";"c)
                If sCookie.Contains("=") Then dCookies(sCookie.Substring(0, sCookie.IndexOf("=")).Trim) = sCookie.Substring(sCookie.IndexOf("=") + 1).Trim
            Next
        End If
        Dim sSID As String = If(dCookies.ContainsKey("SID"), dCookies("SID"), "")
        If Not dSessions.ContainsKey(sSID) OrElse Not dCookies.ContainsKey("GV") OrElse dCookies("GV") <> dSessions(sSID).GV Then
            Return "<html><body>Your session has expired. Please sign in again.</body></html>"
        End If
        Dim sSession As Session = dSessions(sSID)

        If sMethod = "POST" AndAlso dHeaders("Content-Type").StartsWith("multipart/form-data") Then Return SendMail(sSession, dHeaders("Content-Type"), sBody)
        If sMethod = "POST" Then Return Command(sSession, Form(sBody))

        Dim cConversation As Conversation = If(dQuery.ContainsKey("th"), lConversations.FirstOrDefault(Function(c) c.Id = dQuery("th")), Nothing)
        Select Case If(dQuery.ContainsKey("view"), dQuery("view"), "")
            Case "tl"
                Dim sExpires As String = "; Expires=" & DateTime.UtcNow.AddYears(1).ToString("R") & "; Path=/"
                lSetCookies.Add("SID=" & sSID & sExpires)
                lSetCookies.Add("GAT=" & sSession.GAT & sExpires)
                lSetCookies.Add("SGM=" & sSession.SGM & sExpires)
                Return InboxList()
            Case "cv"
                If cConversation Is Nothing Then Return Nothing
                Return ConversationPage(cConversation)
            Case "om"
                If cConversation Is Nothing Then Return Nothing
                Return cConversation.Mails.Last.Raw
        End Select
        Return Nothing
    End Function

    Function Form(ByVal sData As String) As Dictionary(Of String, String)
        Dim dForm As New Dictionary(Of String, String)
        For Each sPair As String In sData.Trim.Split("&"c)
            If sPair.Contains("=") Then dForm(sPair.Substring(0, sPair.IndexOf("="))) = WebUtility.UrlDecode(sPair.Substring(sPair.IndexOf("=") + 1))
        Next
        Return dForm
    End Function

    Function NewToken() As String
        Dim bToken(11) As Byte
        rRandom.NextBytes(bToken)
        Return BitConverter.ToString(bToken).Replace("-", "")
    End Function

    Function SignIn(ByVal dForm As Dictionary(Of String, String), ByVal lSetCookies As List(Of String)) As String
        If Not dForm.ContainsKey("Email") OrElse dForm("Email") <> sUser & "@gmail.com" OrElse Not dForm.ContainsKey("Passwd") OrElse dForm("Passwd") <> sPass Then
            Console.WriteLine("Sign-in refused")
            Return "<html><body>Username and password do not match.</body></html>"
        End If
        Dim sSID As String = NewToken()
        Dim sSession As New Session With {.GV = NewToken(), .GAT = NewToken(), .SGM = NewToken()}
        dSessions(sSID) = sSession
        lSetCookies.Add("SID=" & sSID & "; Path=/; Domain=.google.com")
        Console.WriteLine("Signed in: " & sUser)
        Return "<html><head><script>var cookieVal= """ & sSession.GV & """;</script></head><body>Redirecting...</body></html>"
    End Function

    Function Escape(ByVal sText As String) As String
        Return sText.Replace("\", "\\").Replace("""", "\""").Replace("<", "\<").Replace(">", "\>").Replace(vbCr, "").Replace(vbLf, "\n")
    End Function

    Function Preview(ByVal mMail As Mail) As String
        Dim sPreview As String = String.Join(" ", mMail.Body.Split({" "c, vbCr(0), vbLf(0), vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)).Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;")
        If sPreview.Length > 80 Then sPreview = sPreview.Substring(0, 80)
        Return sPreview
    End Function

    ''' <summary>
    ''' The inbox in the D(["t",[ … ]\n); form: one conversation a line, with a "," line
    ''' between them.
    ''' </summary>
    Function InboxList() As String
        Dim lEntries As New List(Of String)
        For Each cConversation As Conversation In lConversations.Where(Function(c) c.InInbox)
            Dim mLast As Mail = cConversation.Mails.Last
            Dim sUnread As String = If(cConversation.Mails.All(Function(m) m.Read), "0", "1")
            lEntries.Add("[""" & cConversation.Id & """," & sUnread & ",0,""" & mLast.DateLine & """,""\<span id=\'_user_" & mLast.FromEmail & "\'\>" & mLast.FromName.Replace("""", "&quot;") & "\</span\> (" & cConversation.Mails.Count & ")"",""&raquo;&nbsp;"",""" & mLast.Subject.Replace("""", "&quot;") & """,""" & Preview(mLast) & """,[],"""",""" & cConversation.Id & """,0]")
        Next
        Dim sList As String = "<html><head><script>" & vbLf & "D([""v"",""stand-in""]);" & vbLf
        If lEntries.Count > 0 Then sList &= "D([""t""," & String.Join(vbLf & "," & vbLf, lEntries) & vbLf & "]" & vbLf & ");" & vbLf
        Return sList & "</script></head><body></body></html>"
    End Function

    ''' <summary>
    ''' A conversation in the D(["cs", D(["mi", … D(["mb", form; the body is the last message's.
    ''' </summary>
    Function ConversationPage(ByVal cConversation As Conversation) As String
        Dim sPage As String = "<html><head><script>" & vbLf & "D([""cs"",""" & cConversation.Id & """,""" & Escape(cConversation.Mails(0).Subject) & """,0]);" & vbLf
        For Each mMail As Mail In cConversation.Mails
            sPage &= "D([""mi"",0," & (cConversation.Mails.IndexOf(mMail) + 1) & ",""" & mMail.Id & """,0,""" & Escape(mMail.FromName) & """,""" & mMail.FromEmail & """,""" & sUser & """,""" & mMail.DateLine & """,""" & Escape(mMail.ToLine) & """,""0"",""0"",""0"",""0"",""" & Escape(mMail.Subject) & """,""" & Preview(mMail) & """]);" & vbLf
        Next
        Return sPage & "D([""mb"",""" & Escape(cConversation.Mails.Last.Body) & """]);" & vbLf & "</script></head><body></body></html>"
    End Function

    Function Command(ByVal sSession As Session, ByVal dForm As Dictionary(Of String, String)) As String
        If Not dForm.ContainsKey("at") OrElse dForm("at") <> sSession.GAT OrElse Not dForm.ContainsKey("t") OrElse Not dForm.ContainsKey("act") Then Return Nothing
        Dim cConversation As Conversation = lConversations.FirstOrDefault(Function(c) c.Id = dForm("t"))
        If cConversation Is Nothing Then Return Nothing
        Select Case dForm("act")
            Case "rd", "ur"
                cConversation.Mails.ForEach(Sub(m) m.Read = (dForm("act") = "rd"))
            Case "tr"
                cConversation.InInbox = False
            Case Else
                Return Nothing
        End Select
        Console.WriteLine("Command " & dForm("act") & " on " & cConversation.Id)
        Return "<html><body>D([""a"",1,""" & dForm("act") & """]);</body></html>"
    End Function

    ''' <summary>
    ''' Takes the compose form (to, cc, subject, msgbody, file0 …), prints the mail and, where a
    ''' sent folder was given, keeps it there with each attachment's exact bytes.
    ''' </summary>
    Function SendMail(ByVal sSession As Session, ByVal sContentType As String, ByVal sBody As String) As String
        Dim sBoundary As String = "--" & sContentType.Substring(sContentType.IndexOf("boundary=") + "boundary=".Length).Trim
        Dim dFields As New Dictionary(Of String, String)
        Dim lFiles As New List(Of String())
        For Each sPart As String In sBody.Split({sBoundary}, StringSplitOptions.None).Skip(1)
            If Not sPart.StartsWith(vbCrLf) Then Continue For
            Dim iSplit As Integer = sPart.IndexOf(vbCrLf & vbCrLf)
            Dim sHeaders As String = sPart.Substring(2, iSplit - 2)
            Dim sValue As String = sPart.Substring(iSplit + 4)
            If sValue.EndsWith(vbCrLf) Then sValue = sValue.Substring(0, sValue.Length - 2)
            Dim sName As String = sHeaders.Substring(sHeaders.IndexOf("name=""") + 6)
            sName = sName.Substring(0, sName.IndexOf(""""))
            If sHeaders.Contains("filename=""") Then
                Dim sFilename As String = sHeaders.Substring(sHeaders.IndexOf("filename=""") + 10)
                lFiles.Add({sFilename.Substring(0, sFilename.IndexOf("""")), Header(sHeaders, "Content-Type"), sValue})
            Else
                dFields(sName) = sValue
            End If
        Next
        If Not dFields.ContainsKey("at") OrElse dFields("at") <> sSession.GAT Then Return "<html><body>Your message could not be sent.</body></html>"

        iSent += 1
        Dim sReport As String = "To: " & dFields("to") & vbCrLf & "Cc: " & dFields("cc") & vbCrLf & "Subject: " & dFields("subject") & vbCrLf & vbCrLf & dFields("msgbody") & vbCrLf
        For Each aFile As String() In lFiles
            sReport &= "Attachment: " & aFile(0) & " (" & aFile(1) & ", " & Latin1.GetByteCount(aFile(2)) & " bytes)" & vbCrLf
        Next
        Console.WriteLine("Sent mail #" & iSent & vbCrLf & sReport)
        If sSentDir IsNot Nothing Then
            Dim sFolder As String = Path.Combine(sSentDir, CStr(iSent))
            Directory.CreateDirectory(sFolder)
            File.WriteAllBytes(Path.Combine(sFolder, "mail.txt"), Latin1.GetBytes(sReport))
            For Each aFile As String() In lFiles
                File.WriteAllBytes(Path.Combine(sFolder, Path.GetFileName(aFile(0))), Latin1.GetBytes(aFile(2)))
            Next
        End If
        Return "<html><body>Your message has been sent.</body></html>"
    End Function
End Module
