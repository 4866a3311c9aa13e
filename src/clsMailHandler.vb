' Signs in to Gmail by posting the account's credentials over a TLS socket, keeps the session
' cookies from the replies in private fields, and then reads Gmail pages with WebClient requests
' that carry those cookies. Login runs GetCookies, which fills the SID and GV cookies and then
' calls RefreshMessageList. That call replaces SID, fills GAT and SGM from the inbox page's
' Set-Cookie headers, and parses the inbox rows into the Messages array. OpenMessage,
' ExecMessageCommand, SendEmail and RefreshMessageList each call Login first when the SID cookie
' is empty, and ClearCookies empties it to force a new sign-in. Outgoing mail runs through
' SendEmail, MessageBuilder, MimeDecoder and ReadMimeHeader, which turn a client's MIME text into
' Gmail's compose form, while MimeBuilder turns a fetched Message back into MIME text for a mail
' client.
Imports System.Net
Imports System.Text
Imports Org.Mentalis.Security.Ssl
Imports System.Net.Sockets

'This module is the one that does all the handling with the Gmail server, in order
'to keep most of the logic out of the main program.

Public Class clsMailHandler


    ''' <summary>
    ''' SendEmail raises SendingMessage before any network work, then SendSuccess or SendFailed once
    ''' the reply page has been checked. When SendEmail catches an exception, neither of the last
    ''' two is raised.
    ''' </summary>
    Public Event SendSuccess(ByVal sTo As String)
    Public Event SendFailed(ByVal sTo As String)
    Public Event SendingMessage(ByVal sTo As String)

    ''' <summary>
    ''' Host name used both for the login socket on port 443 and as the certificate CommonName in
    ''' SSLConnection.
    ''' </summary>
    Private Const GOOGLE_DOMAIN As String = "www.google.com"
    Private Const GMAIL_DOMAIN As String = "gmail.google.com"

    ''' <summary>
    ''' Counts consecutive failures to split the inbox page's cookies. RefreshMessageList retries
    ''' while this is below 2, so one call makes at most three attempts. It is set back to 0 only
    ''' after a split succeeds; after the exception it stays at 2, so the next failing call throws
    ''' without retrying.
    ''' </summary>
    Private iFailCount As Short = 0

    ''' <summary>
    ''' Each cookie is held as a bare name=value pair with attributes such as Path cut off, so the
    ''' properties below can be joined with "; " into a Cookie header. Every session check tests
    ''' only the SID value; GV, GAT and SGM may still hold values from an earlier session while SID
    ''' is empty.
    ''' </summary>
    Private m_sSIDCookie As String = ""
    Private m_sGVCookie As String = ""
    Private m_sGATCookie As String = ""
    Private m_sSGMCookie As String = ""

    ''' <summary>
    ''' Holds the inbox as last parsed by RefreshMessageList. It is Nothing until a list with at
    ''' least one row has been parsed, and an empty list leaves the previous array in place.
    ''' </summary>
    Private m_mMessageArray As Message()

    Public ReadOnly Property SIDCookie() As String
        Get
            Return m_sSIDCookie
        End Get
    End Property

    Public ReadOnly Property GVCookie() As String
        Get
            Return m_sGVCookie
        End Get
    End Property

    Public ReadOnly Property GATCookie() As String
        Get
            Return m_sGATCookie
        End Get
    End Property

    Public ReadOnly Property SGMCookie() As String
        Get
            Return m_sSGMCookie
        End Get
    End Property

    Public ReadOnly Property Messages() As Message()
        Get
            Return m_mMessageArray
        End Get
    End Property

    ''' <summary>
    ''' One record serves three uses: an inbox row from ParseMessageArray, an opened conversation
    ''' from OpenMessage with its earlier messages in SubMessages, and an outgoing mail decoded by
    ''' MimeDecoder. As a Structure it is copied on assignment, but the SubMessages and Attachments
    ''' arrays are shared between copies.
    ''' </summary>
    Structure Message
        Private m_sMailID As String
        Private m_bRead As Boolean
        Private m_sTime As String
        Private m_sFromEmail As String
        Private m_sFromName As String
        Private m_sToEmail As String
        Private m_sToCC As String
        Private m_sToName As String
        Private m_sSubject As String
        Private m_sMessagePreview As String
        Private m_sMessageText As String
        Private m_mSubMessages() As Message
        Private m_iSubMsgCount As Short
        Private m_aAttachments() As Attachment
        Private m_iAttachCount As Short

        Public Property MailID() As String
            Get
                Return m_sMailID
            End Get
            Set(ByVal Value As String)
                m_sMailID = Value
            End Set
        End Property

        ''' <summary>
        ''' The flag is stored as a Boolean but exposed as a String. The getter gives "True" or
        ''' "False" and the setter parses with CBool, so ParseMessageArray's Boolean assignments
        ''' pass through an implicit conversion each way. A string that CBool cannot parse throws
        ''' InvalidCastException.
        ''' </summary>
        Public Property Read() As String
            Get
                Return CStr(m_bRead)
            End Get
            Set(ByVal Value As String)
                m_bRead = CBool(Value)
            End Set
        End Property

        Public Property Time() As String
            Get
                Return m_sTime
            End Get
            Set(ByVal Value As String)
                m_sTime = Value
            End Set
        End Property

        Public Property FromEmail() As String
            Get
                Return m_sFromEmail
            End Get
            Set(ByVal Value As String)
                m_sFromEmail = Value
            End Set
        End Property

        Public Property FromName() As String
            Get
                Return m_sFromName
            End Get
            Set(ByVal Value As String)
                m_sFromName = Value
            End Set
        End Property

        Public Property ToEmail() As String
            Get
                Return m_sToEmail
            End Get
            Set(ByVal Value As String)
                m_sToEmail = Value
            End Set
        End Property

        Public Property ToCC() As String
            Get
                Return m_sToCC
            End Get
            Set(ByVal Value As String)
                m_sToCC = Value
            End Set
        End Property

        Public Property ToName() As String
            Get
                Return m_sToName
            End Get
            Set(ByVal Value As String)
                m_sToName = Value
            End Set
        End Property

        Public Property Subject() As String
            Get
                Return m_sSubject
            End Get
            Set(ByVal Value As String)
                m_sSubject = Value
            End Set
        End Property

        Public Property MessagePreview() As String
            Get
                Return m_sMessagePreview
            End Get
            Set(ByVal Value As String)
                m_sMessagePreview = Value
            End Set
        End Property

        Public Property MessageText() As String
            Get
                Return m_sMessageText
            End Get
            Set(ByVal Value As String)
                m_sMessageText = Value
            End Set
        End Property

        Public Property SubMessages() As Message()
            Get
                Return m_mSubMessages
            End Get
            Set(ByVal Value As Message())
                m_mSubMessages = Value
            End Set
        End Property

        ''' <summary>
        ''' OpenMessage sets this to SubMessages' upper bound, which is one less than the number of
        ''' earlier messages, and sets it to -1 on each entry of SubMessages.
        ''' </summary>
        Public Property SubMsgCount() As Short
            Get
                Return m_iSubMsgCount
            End Get
            Set(ByVal Value As Short)
                m_iSubMsgCount = Value
            End Set
        End Property

        Public Property Attachments() As Attachment()
            Get
                Return m_aAttachments
            End Get
            Set(ByVal Value As Attachment())
                m_aAttachments = Value
            End Set
        End Property

        ''' <summary>
        ''' MimeDecoder sets this to the number of decoded attachments; MessageBuilder reads the
        ''' Attachments array only when this is above zero.
        ''' </summary>
        Public Property AttachCount() As Short
            Get
                Return m_iAttachCount
            End Get
            Set(ByVal Value As Short)
                m_iAttachCount = Value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Holds a decoded attachment of an outgoing mail. FileData holds the bytes after base64
    ''' decoding, FileType holds the MIME type from Content-Type, and Filename holds the quoted
    ''' filename parameter.
    ''' </summary>
    Structure Attachment
        Private m_sFilename As String
        Private m_bBinData() As Byte
        Private m_sFileType As String

        Public Property Filename() As String
            Get
                Return m_sFilename
            End Get
            Set(ByVal Value As String)
                m_sFilename = Value
            End Set
        End Property

        Public Property FileData() As Byte()
            Get
                Return m_bBinData
            End Get
            Set(ByVal Value As Byte())
                m_bBinData = Value
            End Set
        End Property

        Public Property FileType() As String
            Get
                Return m_sFileType
            End Get
            Set(ByVal Value As String)
                m_sFileType = Value
            End Set
        End Property
    End Structure


    ''' <summary>
    ''' [USERNAME], [PASSWORD] and [CLEN] are filled in by GetReq1Bytes. The body ends with CRLF
    ''' CRLF, which Content-Length leaves out. The username and password go in URL-encoded.
    ''' </summary>
    Private Const sReq1 As String = _
        "POST /accounts/ServiceLoginBoxAuth HTTP/1.1" & vbCrLf & _
        "Host: www.google.com" & vbCrLf & _
        "User-Agent: PopGoesTheGMAIL" & vbCrLf & _
        "Accept: */*" & vbCrLf & _
        "Accept-Language: en-us,en;q=0.5" & vbCrLf & _
        "Accept-Charset: ISO-8859-1,utf-8;q=0.7,*;q=0.7" & vbCrLf & _
        "Keep-Alive: 300" & vbCrLf & _
        "Connection: close" & vbCrLf & _
        "Referer: https://www.google.com/accounts/ServiceLoginBox?service=mail&continue=http%3A%2F%2Fgmail.google.com%2Fgmail" & vbCrLf & _
        "Cookie: Session=en_GB; en_GB" & vbCrLf & _
        "Content-Type: application/x-www-form-urlencoded" & vbCrLf & _
        "Content-Length: [CLEN]" & vbCrLf & vbCrLf & _
        "continue=http%3A%2F%2Fgmail.google.com%2Fgmail&service=mail&Email=[USERNAME]%40gmail.com&Passwd=[PASSWORD]&null=Sign+in" & vbCrLf & vbCrLf

    ''' <summary>
    ''' Returns the finished login request as text, not bytes; SSLConnection encodes it. The length
    ''' is measured after both substitutions because escaping can lengthen a value: a password "a b"
    ''' goes in as "a%20b", two characters longer. The body is everything after the first blank line
    ''' less the final 4 characters. For a 120-character body, the text after the blank line is 124
    ''' characters long and [CLEN] becomes 120.
    ''' </summary>
    Public Function GetReq1Bytes(ByVal sUser As String, ByVal sPass As String) As String
        Dim iContentLength As Short
        GetReq1Bytes = sReq1
        GetReq1Bytes = GetReq1Bytes.Replace("[USERNAME]", Uri.EscapeDataString(sUser))
        GetReq1Bytes = GetReq1Bytes.Replace("[PASSWORD]", Uri.EscapeDataString(sPass))
        iContentLength = CShort(GetReq1Bytes.Substring(GetReq1Bytes.IndexOf(vbCrLf & vbCrLf) + 4).Length - 4)
        GetReq1Bytes = GetReq1Bytes.Replace("[CLEN]", iContentLength)
    End Function

    ''' <summary>
    ''' ExecMessageCommand maps these values to Gmail action codes. Read is also what the string
    ''' overload of OpenMessage sends when asked to mark a message read.
    ''' </summary>
    Public Enum MessageCommands
        Read = 0
        Unread = 1
        Delete = 2
    End Enum


    ''' <summary>
    ''' Only SID is emptied. That is enough to make the next OpenMessage, ExecMessageCommand,
    ''' SendEmail or RefreshMessageList sign in again. The new login overwrites SID and GV, and GAT
    ''' and SGM are replaced once RefreshMessageList parses the inbox cookies.
    ''' </summary>
    Public Sub ClearCookies()
        m_sSIDCookie = "" 'Clears the old session cookie
    End Sub

    ''' <summary>
    ''' The two empty-setting checks throw before the Try, so those exceptions reach the caller. Any
    ''' failure inside GetCookies is only logged, and Login returns normally. A successful
    ''' GetCookies also refreshes the message list, so when RefreshMessageList calls Login because
    ''' SID is empty, RefreshMessageList runs again inside that call.
    ''' </summary>
    Private Sub Login()
        'Executes the login routine with the username and passwords taken from the settings file
        cDebug.WriteLine("& Login was called")
        If Settings.Username.Length = 0 Then Throw New Exception("No username specified")
        If Settings.Password.Length = 0 Then Throw New Exception("No password specified")
        Try
            GetCookies(Settings.Username, Settings.Password)
        Catch ex As Exception
            cDebug.WriteLine("!! Login caused error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Opens a TLS 1.0 client socket to the first address DNS gives for sHost on port 443, with
    ''' sHost as the CommonName. It sends the whole request once and reads until the server closes.
    ''' The reply comes back whole, with the status line and headers, because GetCookies reads both
    ''' the Set-Cookie headers and a value in the body. Each received chunk is decoded with
    ''' Encoding.Default on its own.
    ''' </summary>
    Private Function SSLConnection(ByVal sHost As String, ByVal sSendData As String) As String
        'Creates an SSL (secure socket layer) connection with the server and downloads data
        cDebug.WriteLine("& SSLConnection was called: " & sHost)

        Dim ssloOptions As New SecurityOptions(SecureProtocol.Tls1)
        ssloOptions.Entity = ConnectionEnd.Client
        ssloOptions.CommonName = sHost
        ssloOptions.VerificationType = CredentialVerification.Auto
        ssloOptions.Flags = SecurityFlags.Default
        ssloOptions.AllowedAlgorithms = SslAlgorithms.SECURE_CIPHERS
        Dim sRawData As String
        Dim ssConnection As New SecureSocket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp, ssloOptions)

        ssConnection.Connect(New System.Net.IPEndPoint(System.Net.Dns.Resolve(sHost).AddressList(0), 443))

        If ssConnection.Connected = False Then
            Throw New Exception("Could not connect to SSL target")
        Else
            ssConnection.Send(System.Text.Encoding.Default.GetBytes(sSendData)) 'Send the request that'll generate the cookie
            ' Declared with upper bound 1024, so the buffer holds 1025 bytes; each Receive fills
            ' at most that many.
            Dim bFullBytes(1024) As Byte
            Dim iByteCount As Short

            While True
                iByteCount = ssConnection.Receive(bFullBytes) 'Scoop up the cookie
                ' The reply may come in pieces of any size, so reading goes on until the server
                ' closes the connection, as the request's "Connection: close" asks.
                If iByteCount = 0 Then
                    Exit While
                Else
                    sRawData += System.Text.Encoding.Default.GetString(bFullBytes, 0, iByteCount)
                End If
            End While
        End If

        Return sRawData
    End Function


    ''' <summary>
    ''' Fetches sURL with GET, or POSTs sPOSTData when it is not empty. It sends the given Referer,
    ''' the Cookie header and one optional extra header line in "Name: value" form, and returns the
    ''' reply body decoded with Encoding.Default. The WebClient is handed back through wWebclient so
    ''' RefreshMessageList can read its ResponseHeaders. The proxy is set process-wide on each call,
    ''' so a change in the settings applies from the next request on.
    ''' </summary>
    Public Function DownloadData(ByVal sURL As String, ByVal sReferer As String, ByVal sCookie As String, Optional ByVal sExtraHeaders As String = "", Optional ByVal sPOSTData As String = "", Optional ByRef wWebclient As WebClient = Nothing) As String
        'Uses a POST or GET method to download the requested data
        cDebug.WriteLine("& DownloadData was called: " & sURL)

        If Settings.UseProxy Then
            Dim wpProxy As New WebProxy(Settings.ProxyAddress, Settings.ProxyPort)
            wpProxy.BypassProxyOnLocal = True
            ' Credentials are attached only when both the proxy name and the password are set;
            ' otherwise the proxy is used without them.
            If Settings.ProxyName.Length > 0 And Settings.ProxyPass.Length > 0 Then
                wpProxy.Credentials = New NetworkCredential(Settings.ProxyName, Settings.ProxyPass)
            End If

            GlobalProxySelection.Select = wpProxy
        Else
            'UseProxy = False or use OS-specified proxy settings
            GlobalProxySelection.Select = WebProxy.GetDefaultProxy() 'Use OS-specified proxy settings
        End If

        Dim csRaw() As Byte
        Dim wcWebClient As New WebClient

        wcWebClient.Headers.Add("User-Agent: PopGoestheGMail")
        wcWebClient.Headers.Add("Accept: application/x-shockwave-flash,text/xml,application/xml,application/xhtml+xml,text/html;q=0.9,text/plain;q=0.8,video/x-mng,image/png,image/jpeg,image/gif;q=0.2,*/*;q=0.1")
        wcWebClient.Headers.Add("Accept-Language: en-us,en;q=0.5")
        wcWebClient.Headers.Add("Keep-Alive: 300")
        wcWebClient.Headers.Add("Referer: " & sReferer)
        wcWebClient.Headers.Add("Cookie: " & sCookie)
        wcWebClient.Headers.Add("Accept-Charset: ISO-8859-1,utf-8;q=0.7,*;q=0.7")
        ' SendEmail and ExecMessageCommand use this to supply the Content-Type of their POST
        ' bodies.
        If sExtraHeaders.Length > 0 Then wcWebClient.Headers.Add(sExtraHeaders)

        If sPOSTData.Length > 0 Then 'Use the POST method
            ' UploadData sends a POST; the string becomes bytes through the same Encoding.Default
            ' that decodes the reply.
            csRaw = wcWebClient.UploadData(sURL, System.Text.Encoding.Default.GetBytes(sPOSTData))
        Else 'Use the GET method
            csRaw = wcWebClient.DownloadData(sURL)
        End If


        DownloadData = System.Text.Encoding.Default.GetString(csRaw)
        wWebclient = wcWebClient
    End Function

    ''' <summary>
    ''' Turns each inbox row, one JavaScript array literal per string, into a Message by walking
    ''' quote positions from left to right: ID, read flag, time, sender address and name, subject
    ''' and preview. The output has one slot per row. If a row throws, the loop stops, that row and
    ''' all later ones keep empty default values, and the partly filled array is still returned.
    ''' </summary>
    Private Function ParseMessageArray(ByVal sMessageArray() As String) As Message()
        'Called from RefreshMessageList to extract message information from the message list
        cDebug.WriteLine("& ParseMessageArray was called")

        Dim mTempArray(sMessageArray.GetUpperBound(0)) As Message 'Size the output correctly
        Dim iStart, iEnd, i As Short
        Dim sLine As String


        Try
            For i = 0 To sMessageArray.GetUpperBound(0)
                sLine = sMessageArray(i)

                Dim mTempMsg As New Message
                ' For a row starting "f3a1",1 the first quote is at 0, so iStart is 1, the closing
                ' quote gives iEnd 5, and MailID is "f3a1".
                iStart = sLine.IndexOf(ControlChars.Quote) + 1 'Starts after the first speech mark
                iEnd = sLine.IndexOf(ControlChars.Quote, iStart) 'Ends on the next speech mark

                mTempMsg.MailID = sLine.Substring(iStart, iEnd - iStart) 'This should now contain the unique mailID

                ' The offset iEnd + 2 skips the closing quote and the comma. In "f3a1",1 that
                ' lands on the 1 at index 7, giving Read False; a 0 there gives Read True.
                If sLine.Substring(iEnd + 2, 1) = "0" Then mTempMsg.Read = True Else mTempMsg.Read = False 'Checks if the message is read or unread by checking to see of the next character after 
                'the mailID was a 0 or 1

                iStart = sLine.IndexOf(ControlChars.Quote, iEnd + 2)
                ' iEnd stops one before the closing quote, so Substring(iStart + 1, iEnd - iStart)
                ' takes exactly the characters between the quotes. Escaped bold tags are stripped
                ' here and from the name and subject.
                iEnd = sLine.IndexOf(ControlChars.Quote, iStart + 1) - 1
                mTempMsg.Time = sLine.Substring(iStart + 1, iEnd - iStart).Replace("\<b\>", "").Replace("\</b\>", "")

                iStart = sLine.IndexOf("_user_") + "_user_".Length 'Starts after _user_ (e.g. the From email address is given on the form _user_email@domain.com)
                iEnd = sLine.IndexOf("\", iStart)
                mTempMsg.FromEmail = sLine.Substring(iStart, iEnd - iStart)

                ' The name begins after the first > that follows the address and ends before the
                ' escaped closing span tag.
                iStart = sLine.IndexOf(">", iEnd) + ">".Length
                iEnd = sLine.IndexOf("\</span\>", iStart)
                mTempMsg.FromName = sLine.Substring(iStart, iEnd - iStart).Replace("\<b\>", "").Replace("\</b\>", "")


                ' Each jump finds the next quote and moves 3 past it, the width of a closing
                ' quote, a comma and an opening quote; after two jumps iStart is where the subject
                ' text starts.
                iStart = sLine.IndexOf(ControlChars.Quote, iEnd) + 3 'This picks up the message preview - sometimes it's good
                iStart = sLine.IndexOf(ControlChars.Quote, iStart) + 3 'This picks up the message preview - sometimes it's good
                iEnd = sLine.IndexOf(ControlChars.Quote, iStart) 'for multiline messages. Who needs the subject when there's the message content? 
                mTempMsg.Subject = sLine.Substring(iStart, iEnd - iStart).Replace("\<b\>", "").Replace("\</b\>", "")

                ' The preview starts 3 characters past the subject's closing quote, over the same
                ' quote, comma, quote pattern, and runs to the next quote, whose index iStart now
                ' holds.
                iStart = sLine.IndexOf(ControlChars.Quote, iEnd + 3)
                mTempMsg.MessagePreview = sLine.Substring(iEnd + 3, iStart - iEnd - 3)

                mTempArray(i) = mTempMsg
            Next
        Catch ex As Exception
            ' sMessageArray(i) is the row that failed, so the log shows the text that could not be
            ' read.
            cDebug.WriteLine("!! ParseMessageArray caused error: " & ex.Message & " with: " & sMessageArray(i))
        End Try

        Return mTempArray
    End Function


    ''' <summary>
    ''' Sends the login form over TLS and reads two session values from the reply. The first
    ''' Set-Cookie header becomes the SID cookie, and the value quoted after cookieVal= in the body
    ''' becomes the GV cookie. With no Set-Cookie header a dialog is shown and nothing is thrown; a
    ''' parse error raises a WebException that Login logs. On success the inbox is fetched at once,
    ''' which completes the cookie set.
    ''' </summary>
    Private Sub GetCookies(ByVal sUser As String, ByVal sPass As String)
        'Gets the Gmail authentication and service cookie.
        cDebug.WriteLine("& GetCookies was called: " & sUser)

        Dim sRawData As String = SSLConnection(GOOGLE_DOMAIN, GetReq1Bytes(sUser, sPass))
        Dim sHeader As String
        Dim sSplit() As String
        Dim i As Short

        ' The header block is everything before the first blank line; a reply with no blank line
        ' makes Substring throw, which Login logs.
        sHeader = sRawData.Substring(0, sRawData.IndexOf(vbCrLf & vbCrLf))
        sSplit = Split(sHeader, vbCrLf)
        'This sets the servers-set gmail cookie
        For i = 0 To sSplit.GetUpperBound(0)
            ' The match is case-insensitive and the first Set-Cookie line wins. The cut below
            ' assumes the exact "Set-Cookie: " spelling with one space, 12 characters.
            If sSplit(i).ToLower.IndexOf("set-cookie:") > -1 Then
                m_sSIDCookie = sSplit(i).Substring("Set-Cookie: ".Length)

                Exit For
            End If
        Next

        If m_sSIDCookie = "" Then
            cDebug.WriteLine("Unable to obtain gmail cookie")
            MessageBox.Show("Unable to obtain the Gmail cookie." & vbCrLf & vbCrLf & "This normally means that your username or password is probably incorrect!", "Username/Password Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            'Sets the appropriate cookies so they are in the correct format to be sent to the server later
            Try
                ' This keeps the cookie up to its first ";", or all of it when there is none. For
                ' example, "SID=abc=; Path=/" becomes "SID=abc=" and "SID=abc; Path=/" "SID=abc".
                m_sSIDCookie = m_sSIDCookie.Substring(0, (m_sSIDCookie & ";").IndexOf(";"))

                m_sGVCookie = sRawData.Substring(sRawData.IndexOf("cookieVal= """) + "cookieVal= """.Length)
                ' For a body holding cookieVal= "xyz", the line above leaves xyz" followed by the
                ' rest of the body, and this line keeps the text up to the quote, giving GV=xyz.
                m_sGVCookie = "GV=" & m_sGVCookie.Substring(0, m_sGVCookie.IndexOf(""""))
            Catch ex As Exception
                cDebug.WriteLine("!! GetCookies caused error: " & ex.Message)
                Throw New Net.WebException("Error when parsing cookie strings: " & vbCrLf & vbCrLf & "1: " & m_sSIDCookie & vbCrLf & "2: " & sRawData)
            End Try

            ' GAT and SGM are still empty at this point. RefreshMessageList fills them and
            ' replaces SID, and its errors are not caught here, so they reach Login's handler.
            RefreshMessageList()
        End If
    End Sub

    ''' <summary>
    ''' Fetches a conversation page, which carries its data as JavaScript D([...]) calls. It builds
    ''' a Message from the header block that comes last, with the earlier blocks in SubMessages.
    ''' Header blocks follow each D(["mi", marker and the body follows D(["mb",. Any exception is
    ''' logged and the default, empty Message is returned.
    ''' </summary>
    Public Function OpenMessage(ByVal sMessageID As String) As Message
        cDebug.WriteLine("& OpenMessage was called: " & sMessageID)

        'Opens a message, sets the subpart count and then returns the result
        Dim i As Short
        Dim mTempMsg As New Message
        Dim sTempBuffer As String
        Dim sSubParts(), sMain As String
        Dim sMessageParts(), sHeaders2() As String
        Dim mTempArray() As Message

        Try 'Here we download the message
            If SIDCookie.Length = 0 Then Login()

            ' Sends a GET for the conversation view of this ID with all four cookies; the Referer
            ' names the inbox list page.
            sTempBuffer = DownloadData("https://gmail.google.com/gmail?view=cv&search=inbox&th=" & sMessageID, "http://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1&init=1", GVCookie & "; " & GATCookie & "; " & SIDCookie & "; " & SGMCookie)

            'sneaky jscript hack to get the message subject :)
            sTempBuffer = sTempBuffer.Substring(sTempBuffer.IndexOf("D([""cs"",""") + "D([""cs"",""".Length + sMessageID.Length + 3)
            mTempMsg.Subject = sTempBuffer.Substring(sTempBuffer.IndexOf(""""))

            ' After this cut the buffer starts just after the first header marker. sMain ends at
            ' the body marker, so it holds every header block, joined by the remaining markers.
            sTempBuffer = sTempBuffer.Substring(sTempBuffer.IndexOf("D([""mi"",") + "D([""mi"",".Length)
            sMain = sTempBuffer.Substring(0, sTempBuffer.IndexOf("D([""mb"""))

            ' Splitting on the marker gives one piece per header block. With three messages the
            ' pieces have upper bound 2, mTempArray gets upper bound 1 for the two earlier
            ' messages, and piece 2 is the one read below. With a single message ReDim makes an
            ' empty array and the loop does not run.
            sSubParts = Split(sMain, "D([""mi"",")
            ReDim mTempArray(sSubParts.GetUpperBound(0) - 1) 'Get ready to store the list of messages

            Dim sHolderArray() As String 'Used to convert msgid from somthing like aaaaaaa\",\"aaaaa\",\"aaaaa\",\"aaaaa\" to just aaaaaaaa

            For i = 0 To sSubParts.GetUpperBound(0) - 1
                ' Fields are separated by "," sequences. The first piece still holds the leading
                ' quoted fields, so splitting it on plain quotes puts the ID at index 1 and the
                ' sender name at index 3.
                sMessageParts = Split(sSubParts(i), """,""")
                sHolderArray = sMessageParts(0).Split(""""c)
                mTempArray(i).MailID = sHolderArray(1) 'Message ID, e.g. rp
                mTempArray(i).FromName = sHolderArray(3) 'From name, e.g. FirstName LastName
                mTempArray(i).FromEmail = sMessageParts(1) 'Contains "emailheader1",emailheader2",time,trimmedmailheader,To name,To email,,,,,,,,,"msgbodypreview"\n
                mTempArray(i).ToName = sMessageParts(2)
                mTempArray(i).ToEmail = sMessageParts(4)
                mTempArray(i).Time = sMessageParts(3)
                mTempArray(i).Subject = sMessageParts(9)
                mTempArray(i).MessagePreview = sMessageParts(10).Substring(0, sMessageParts(10).IndexOf(""""))
                mTempArray(i).SubMsgCount = -1
            Next

            ' The last header block belongs to the message whose body follows, so it fills
            ' mTempMsg itself.
            sHeaders2 = Split(sSubParts(sSubParts.GetUpperBound(0)), """,""")
            sHolderArray = sHeaders2(0).Split(""""c)
            mTempMsg.MailID = sHolderArray(1) 'Message ID, e.g. rp
            mTempMsg.FromName = sHolderArray(3) 'From name, e.g. FirstName LastName
            mTempMsg.FromEmail = sHeaders2(1)
            ' Take field 4 ending in >, as in First Last \<addr\>. Removing the escapes gives
            ' First Last addr, and the last space splits it into ToName First Last and ToEmail
            ' addr.
            If sHeaders2(4).Substring(sHeaders2(4).Length - 1, 1) = ">" Then 'Checks if this is a "FirstName LastName <myemail@domain>" format or just "myemail@domain"
                'Yup, username and email format
                'Now we have to remove all the \< and \> from the ToName and To to preserve the format that
                'RefreshMessageList uses
                sHeaders2(4) = sHeaders2(4).Replace("\<", "").Replace("\>", "")

                mTempMsg.ToName = sHeaders2(4).Substring(0, sHeaders2(4).LastIndexOf(" "))
                mTempMsg.ToEmail = sHeaders2(4).Substring(sHeaders2(4).LastIndexOf(" ") + 1)
            Else
                'Nope, just the e-mail in plaintext. There's no name, so... just copy it in.
                mTempMsg.ToName = sHeaders2(2)
                ' Here field 4 is taken as the bare address and field 2 as the name.
                mTempMsg.ToEmail = sHeaders2(4)
            End If

            mTempMsg.Time = sHeaders2(3)
            mTempMsg.Subject = sHeaders2(9)


            ' The body is the text after the first D(["mb"," marker up to the first line feed,
            ' less the 4 characters before that line feed.
            sMain = sTempBuffer.Remove(0, sTempBuffer.IndexOf("D([""mb"",""") + "D([""mb"",""".Length)
            mTempMsg.MessageText = sMain.Substring(0, sMain.IndexOf(ControlChars.Lf) - 4)
            mTempMsg.SubMsgCount = mTempArray.GetUpperBound(0)
            mTempMsg.SubMessages = mTempArray

            OpenMessage = mTempMsg 'Return the whole shebang :)
        Catch ex As Exception
            cDebug.WriteLine("!! OpenMessage caused error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fetches the message's raw form (view=om) and returns it ready to send as a POP3 reply. A
    ''' menu of mailto command lines is appended if requested, the message is marked read on Gmail
    ''' if requested, and the text is then dot-stuffed and ended with the terminating line. On an
    ''' exception it logs and returns Nothing, and nothing is marked read if the download failed.
    ''' </summary>
    Public Function OpenMessage(ByVal sMessageID As String, ByVal bAppendMenu As Boolean, ByVal bMarkAsRead As Boolean) As String
        cDebug.WriteLine("& OpenMessage was called: " & sMessageID)

        Dim sTempBuffer As String


        Try
            If SIDCookie.Length = 0 Then Login()

            sTempBuffer = DownloadData("https://gmail.google.com/gmail?view=om&th=" & sMessageID, "http://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1&init=1", GVCookie & "; " & GATCookie & "; " & SIDCookie & "; " & SGMCookie)


            If bAppendMenu Then
                'Appends some stuff to the bottom of the message
                sTempBuffer &= vbCrLf & vbCrLf
                sTempBuffer &= "#================== PGtGM Menu ===================#" & vbCrLf
                ' Each line carries a three-letter command, a bar and the message ID in a mailto
                ' address. When a mail coming back in contains the header line, MimeDecoder cuts
                ' the text from that line onward.
                sTempBuffer &= "Delete from Gmail inbox:   mailto:del|" & sMessageID & "@PGtGM" & vbCrLf
                sTempBuffer &= "Mark message as unread:    mailto:unr|" & sMessageID & "@PGtGM" & vbCrLf
                sTempBuffer &= "Mark message as read:      mailto:rea|" & sMessageID & "@PGtGM" & vbCrLf
            End If

            ' The command runs after the download, and ExecMessageCommand logs its own errors, so
            ' a failed mark does not stop the message from being returned.
            If bMarkAsRead Then 'If requested, the message is also marked as read
                ExecMessageCommand(sMessageID, MessageCommands.Read)
            End If

            ' A line holding only "." closes a multi-line POP3 reply, so a line of the message
            ' that starts with "." gets a second one.
            OpenMessage = sTempBuffer.Replace(vbLf & ".", vbLf & "..") & vbCrLf & "." & vbCrLf
        Catch ex As Exception
            cDebug.WriteLine("!! OpenMessage caused error: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Posts a Gmail action to the inbox list URL: Read maps to rd, Unread to ur and Delete to tr.
    ''' The at field is the GAT cookie's value after its first "=", so NAME=abc gives at=abc. The
    ''' reply is not inspected, and errors are only logged.
    ''' </summary>
    Public Sub ExecMessageCommand(ByVal sMessageID As String, ByVal eCommand As MessageCommands)
        'Runs a message command on the message specified. E.g. delete a message entirely from the server.
        cDebug.WriteLine("& ExecMessageCommand was called: " & sMessageID)

        Dim sCommand, sPOSTData As String

        Try
            If SIDCookie.Length = 0 Then Login()

            'Get they Gmail System command for each of these commands
            Select Case eCommand
                Case MessageCommands.Read
                    sCommand = "rd"
                Case MessageCommands.Unread
                    sCommand = "ur"
                Case MessageCommands.Delete
                    sCommand = "tr"
            End Select

            sPOSTData = "act=" & sCommand & "&at=" & GATCookie.Substring(GATCookie.IndexOf("=") + 1) & "&t=" & sMessageID

            'Run the command
            DownloadData("https://gmail.google.com/gmail?search=inbox&view=tl&start=0", "http://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1&init=1", GVCookie & "; " & GATCookie & "; " & SIDCookie & "; " & SGMCookie, "Content-Type: application/x-www-form-urlencoded", sPOSTData)
        Catch ex As Exception
            cDebug.WriteLine("!! ExecMessageCommand caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the inbox list, takes fresh SID, GAT and SGM cookies from its Set-Cookie headers,
    ''' and parses its rows into the Messages array. Without a SID cookie it calls Login instead,
    ''' which calls back here once sign-in works. Only GV and SID are sent, and the WebClient comes
    ''' back from DownloadData so its headers can be read.
    ''' </summary>
    Public Sub RefreshMessageList()
        cDebug.WriteLine("& RefreshMessageList was called")

        'Downloads the message list and parses it
        Dim wcWebClient As WebClient
        Dim i As Short


        If m_sSIDCookie.Length = 0 Then
            Login()
        Else

            Dim sRequest As String = DownloadData("https://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1", "http://gmail.google.com/gmail/html/hist2.html", GVCookie & "; " & SIDCookie, "", "", wcWebClient)
            ' Each list block in the page starts with D(["t",[. Piece 0 is the text before the
            ' first block and is skipped, and each later piece is cut just before its closing ]
            ' line.
            Dim sArray() As String = Split(sRequest, "D([""t"",[")

            For i = 1 To sArray.GetUpperBound(0)
                sArray(i) = sArray(i).Substring(0, sArray(i).IndexOf("]" & vbLf & ");"))
            Next


            Dim sCookieArray() As String
            Try
                ' The Set-Cookie values arrive joined by commas; only a comma followed by the next
                ' cookie's name= parts them, not the one in an Expires date. The first three are
                ' taken in a fixed order (SID, GAT, SGM), each cut at its first ";", so a change in
                ' the order the server sends them swaps the cookies.
                sCookieArray = RegularExpressions.Regex.Split(wcWebClient.ResponseHeaders("Set-Cookie"), ",(?=\s*[^;,=\s]+=)")
                m_sSIDCookie = sCookieArray(0).Substring(0, sCookieArray(0).IndexOf(";"))
                m_sGATCookie = sCookieArray(1).Substring(0, sCookieArray(1).IndexOf(";"))
                m_sSGMCookie = sCookieArray(2).Substring(0, sCookieArray(2).IndexOf(";"))
            Catch ex As Exception
                If iFailCount < 2 Then
                    iFailCount += 1
                    RefreshMessageList()
                    ' The retry has already done the whole download and parse, so this call stops
                    ' here instead of going on with its own failed data.
                    Return
                Else
                    cDebug.WriteLine("!! RefreshMessageList->Dim sCookieArray caused error: " & ex.Message)
                    ' On the third failure the raw response headers go into the exception text, so
                    ' the format the server sent can be examined.
                    Throw New WebException("An error occured while obtaining the cookies. Please pass the following string to maintainer@mailbridge.example: " & vbCrLf & vbCrLf & wcWebClient.ResponseHeaders.ToString)
                End If
            End Try

            iFailCount = 0

            ' A cut that leaves an empty value, such as cookie text that begins with ";", is
            ' caught here.
            If m_sSIDCookie.Length = 0 Or m_sGATCookie.Length = 0 Or m_sSGMCookie.Length = 0 Then Throw New WebException("Could not obtain cookie at stage #2. Gmail login procedure may have changed")

            Try
                Dim sTemp, sSubPart() As String
                Dim iSub As Short


                sTemp = ""

                ' Within a block only the even-numbered lines are kept and the last line is
                ' skipped, so a block of lines r1, x, r2, x keeps r1 and r2. Kept rows from all
                ' blocks are joined with line feeds.
                For i = 1 To sArray.GetUpperBound(0)
                    sSubPart = sArray(i).Split(ControlChars.Lf)
                    For iSub = 0 To sSubPart.GetUpperBound(0) - 1
                        If iSub Mod 2 = 0 Then sTemp &= sSubPart(iSub) & vbLf
                    Next
                Next

                ' An empty list leaves the previous Messages array unchanged.
                If sTemp.Length > 0 Then
                    ' The trailing line feed is dropped so that Split gives no empty last row for
                    ' ParseMessageArray to fail on.
                    sTemp = sTemp.Substring(0, sTemp.Length - 1)
                    m_mMessageArray = ParseMessageArray(sTemp.Split(ControlChars.Lf))
                End If
            Catch ex As Exception
                ' Row parsing errors are logged but not thrown, and the cookies gained above are
                ' kept.
                cDebug.WriteLine("!! RefreshMessageList caused error: " & ex.Message)
            End Try


        End If

        Return
    End Sub


    ''' <summary>
    ''' Sends the client's MIME text sData through Gmail's compose form and returns True only when
    ''' the reply page contains the confirmation sentence. The form boundary is a fixed prefix plus
    ''' a random number from 1000000 to 9999998. The Content-Type header carries the boundary bare,
    ''' and MessageBuilder gets it with the leading -- that each part line needs. On an exception
    ''' the function returns its default, False.
    ''' </summary>
    Public Function SendEmail(ByVal sTo As String, ByVal sData As String) As Boolean
        cDebug.WriteLine("& SendEmail was called: " & sTo)
        Dim rRandom As Random
        Dim sBoundary As String
        Dim sResponse As String

        Try
            RaiseEvent SendingMessage(sTo)
            rRandom = New Random
            sBoundary = "---------------------------29656216" & rRandom.Next(1000000, 9999999)

            If SIDCookie.Length = 0 Then Login()
            ' A non-empty form body makes DownloadData POST it to the Gmail root URL with all four
            ' cookies.
            sResponse = DownloadData("https://gmail.google.com/gmail", "http://gmail.google.com/gmail?view=page&name=blank", GVCookie & "; " & GATCookie & "; " & SIDCookie & "; " & SGMCookie, "Content-Type: multipart/form-data; boundary=" & sBoundary, MessageBuilder("--" & sBoundary, sData))

            ' Success is judged only by this English text in the returned page; any other page
            ' counts as a failure.
            If sResponse.IndexOf("Your message has been sent.") > -1 Then
                RaiseEvent SendSuccess(sTo)
                SendEmail = True
            Else
                RaiseEvent SendFailed(sTo)
                SendEmail = False
            End If

        Catch ex As Exception
            cDebug.WriteLine("!! SendEmail caused error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a multipart/alternative mail for a POP3 client from a Message filled by OpenMessage:
    ''' a fixed plain-text notice and an HTML part holding the body. The boundary mixes two random
    ''' numbers into a fixed pattern. The result already ends with the POP3 "." line, so it is sent
    ''' as it stands.
    ''' </summary>
    Public Function MimeBuilder(ByVal mMessage As Message) As String
        'Builds a MIME message from a downloaded message so it can be passed on to the mail client
        cDebug.WriteLine("& MimeBuilder was called")

        Dim rRandom As New Random
        Dim sBoundary As String = "----=_NextPart_000_" & rRandom.Next(1000, 9999) & "_01C440C3.F5" & rRandom.Next(10000, 99999)
        Dim sTemp As String = ""
        ' Gmail's escaped text is turned into HTML: \<, \" and \> become the plain characters, and
        ' \n line breaks become <br>. The run of seven \n is replaced before single ones; done the
        ' other way round, it would give seven <br> tags instead of one. Each Â followed by a
        ' no-break space is removed.
        Dim sBody As String = mMessage.MessageText.Replace("\<", "<").Replace("\""", """").Replace("\>", ">").Replace("\n\n\n\n\n\n\n", "<br>").Replace("\n", "<br>").Replace("Â" & ChrW(160), "")

        sBody = "<HTML>" & vbCrLf & "<HEAD> </HEAD>" & vbCrLf & "<BODY>" & vbCrLf & sBody & vbCrLf & "</BODY> </HTML>"

        sTemp &= "From: """ & mMessage.FromName & """ <" & mMessage.FromEmail & ">" & vbCrLf
        sTemp &= "To: <" & mMessage.ToEmail & ">" & vbCrLf
        sTemp &= "Subject: " & mMessage.Subject & vbCrLf
        ' Date carries the Time text exactly as Gmail gave it.
        sTemp &= "Date: " & mMessage.Time & vbCrLf
        sTemp &= "Content-Type: multipart/alternative;" & vbCrLf
        sTemp &= "    boundary = """ & sBoundary & """" & vbCrLf
        sTemp &= "X-Mailer: Pop Goes the Gmail" & vbCrLf
        sTemp &= vbCrLf & "This is a multi-part message in MIME format." & vbCrLf
        sTemp &= vbCrLf & "--" & sBoundary & vbCrLf
        sTemp &= "Content-Type: text/plain;" & vbCrLf
        sTemp &= "    charset=""iso-8859-1""" & vbCrLf
        sTemp &= "Content-Transfer-Encoding: quoted-printable" & vbCrLf & vbCrLf
        ' A client that shows only text/plain parts displays this notice instead of the message.
        sTemp &= "Pop Goes the Gmail POP3 server does not support text only emails. Please update your email client."
        sTemp &= vbCrLf & "--" & sBoundary & vbCrLf
        sTemp &= "Content-Disposition: inline" & vbCrLf
        sTemp &= "Content-Transfer-Encoding: binary" & vbCrLf
        sTemp &= "Content-Type: text/html" & vbCrLf & vbCrLf
        sTemp &= sBody & vbCrLf
        sTemp &= "--" & sBoundary & vbCrLf & "." & vbCrLf

        Return sTemp
    End Function

    ''' <summary>
    ''' Builds the multipart/form-data body of Gmail's compose request from the client's MIME text.
    ''' Each field is a boundary line, a Content-Disposition line, a blank line and the value, and
    ''' sBoundry must already start with --. The rm, th and draft fields are sent empty, and bcc as
    ''' an empty line. If building throws, it logs and returns Nothing.
    ''' </summary>
    Private Function MessageBuilder(ByVal sBoundry As String, ByVal sMimeData As String) As String
        'Builds the data to be sent as a message, as Gmail uses multi-part form-boundaries for message composing
        cDebug.WriteLine("& MessageBuilder was called")

        Try
            Dim mData As Message = MimeDecoder(sBoundry, sMimeData)
            Dim sTemp As String

            sTemp = sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""view""" & vbCrLf & vbCrLf
            sTemp &= "sm" & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""rm""" & vbCrLf & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""th""" & vbCrLf & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""draft""" & vbCrLf & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""cmid""" & vbCrLf & vbCrLf
            sTemp &= "1:" & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""at""" & vbCrLf & vbCrLf
            ' The at field carries the GAT cookie's value after its first "=", the same token
            ' ExecMessageCommand sends.
            sTemp &= GATCookie.Substring(GATCookie.IndexOf("=") + 1) & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""to""" & vbCrLf & vbCrLf
            sTemp &= mData.ToEmail & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""cc""" & vbCrLf & vbCrLf
            sTemp &= mData.ToCC & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""bcc""" & vbCrLf & vbCrLf
            sTemp &= vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""subject""" & vbCrLf & vbCrLf
            sTemp &= mData.Subject & vbCrLf
            sTemp &= sBoundry & vbCrLf
            sTemp &= "Content-Disposition: form-data; name=""msgbody""" & vbCrLf & vbCrLf
            sTemp &= mData.MessageText & vbCrLf


            If mData.AttachCount > 0 Then
                For i As Short = 0 To mData.Attachments.GetUpperBound(0)
                    sTemp &= sBoundry & vbCrLf
                    sTemp &= "Content-Disposition: form-data; name=""file" & i & """; filename=""" & mData.Attachments(i).Filename & """" & vbCrLf
                    sTemp &= "Content-Type: " & mData.Attachments(i).FileType & vbCrLf & vbCrLf
                    ' The bytes become text through Encoding.Default here and bytes again through
                    ' Encoding.Default in DownloadData. They pass through unchanged only when that
                    ' encoding maps every byte value to one character and back.
                    sTemp &= Encoding.Default.GetString(mData.Attachments(i).FileData) & vbCrLf
                Next
            End If

            sTemp &= sBoundry & "--" & vbCrLf

            Return sTemp
        Catch ex As Exception
            cDebug.WriteLine("!! MessageBuilder caused error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of one header from a header block, matching the name case-insensitively.
    ''' It returns Nothing when the header is not found, its line has no CRLF after it, or an error
    ''' occurs. The CRLF in the first search keeps "to" from matching the end of "Reply-To"; without
    ''' that CRLF, the header is accepted only at the very start of the block.
    ''' </summary>
    Public Function ReadMimeHeader(ByVal sMimeHeader As String, ByVal sAllMimeHeaders As String) As String
        cDebug.WriteLine("& MessageBuilder was called")

        Try
            sMimeHeader = sMimeHeader.ToLower()
            Dim iStart, iEnd As Short

            iStart = sAllMimeHeaders.ToLower.IndexOf(vbCrLf & sMimeHeader & ": ", 0)
            If iStart = -1 Then
                iStart = sAllMimeHeaders.ToLower.IndexOf(sMimeHeader & ": ", 0)
                ' A match anywhere but position 0 would sit inside another header, so it is
                ' rejected.
                If iStart <> 0 Then Exit Try
                iStart += (sMimeHeader & ": ").Length
            Else
                iStart += (vbCrLf.Length + (sMimeHeader & ": ").Length)
            End If

            iEnd = sAllMimeHeaders.IndexOf(vbCrLf, iStart)
            If iEnd = -1 Then Exit Try

            Dim sTemp As String = sAllMimeHeaders.Substring(iStart, iEnd - iStart)

            Select Case sMimeHeader.ToUpper
                Case "TO"
                    sTemp = sTemp.Trim(CType(vbTab & " ", Char()))
                    ' Folding example: for "To: one,\r\n\ttwo\r\n" the value starts as "one,". The
                    ' comma is trimmed, and the next line, cleaned of tabs and spaces, is
                    ' appended, giving "one, two". The loop stops at a value not ending in a
                    ' comma.
                    Do While sTemp.Substring(sTemp.Length - 1, 1) = ","
                        sTemp = sTemp.Trim(CType(vbTab & ", ", Char()))
                        iStart = iEnd + vbCrLf.Length
                        iEnd = sAllMimeHeaders.IndexOf(vbCrLf, iStart)
                        sTemp = sTemp & ", " & sAllMimeHeaders.Substring(iStart, iEnd - iStart).Trim(CType(vbTab & " ", Char()))
                    Loop
                Case "FROM" 'Nothing

                Case "CC"
                    ' CC values also lose angle brackets at their ends, so <addr> becomes addr.
                    sTemp = sTemp.Trim(CType(vbTab & " <>", Char()))
                    Do While sTemp.Substring(sTemp.Length - 1, 1) = ","
                        sTemp = sTemp.Trim(","c)
                        iStart = iEnd + vbCrLf.Length
                        iEnd = sAllMimeHeaders.IndexOf(vbCrLf, iStart)
                        sTemp = sTemp & ", " & sAllMimeHeaders.Substring(iStart, iEnd - iStart).Trim(CType(vbTab & ", <>", Char()))
                    Loop
                Case "SUBJECT" 'Nothing

                ' A value such as multipart/mixed; boundary="b1" becomes multipart/mixed, the form
                ' MimeDecoder compares against.
                Case "CONTENT-TYPE"
                    If sTemp.IndexOf(";") > -1 Then
                        sTemp = sTemp.Substring(0, sTemp.IndexOf(";"))
                    End If
            End Select

            Return sTemp
        Catch ex As Exception
            cDebug.WriteLine("!! ReadMimeHeader caused error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Turns the MIME text a client sends into a Message holding To, CC, Subject, the plain-text
    ''' body and any base64 attachments. The top Content-Type decides the path: text/plain takes the
    ''' whole body, and multipart/alternative takes its text/plain part. Multipart/mixed looks
    ''' through its parts for a text/plain part, a nested alternative block or attachments. For any
    ''' other type MessageText stays Nothing. Where a boundary is needed it is read from the mail's
    ''' own headers, replacing the sBoundry argument.
    ''' </summary>
    Public Function MimeDecoder(ByVal sBoundry As String, ByVal sMimeData As String) As Message
        cDebug.WriteLine("& MimeDecoder was called")

        Try
            Dim mOutput As New Message
            Dim i, x As Short
            Dim sParts(), sBaseMime As String
            Dim sMimeHeader, sMimeMessage As String
            Dim sSubMime, sSubMessage As String
            Dim sAttach(), sAttachData, sAttachHeader As String
            Dim aAttach() As Attachment
            Dim ss2Parts(), ss2BaseMime As String
            Dim ssMimeHeader, ssMimeMessage As String
            Dim sPartText, sTemp As String
            Dim j As Short

            ' Headers end at the first blank line, and the body starts 4 characters later, past
            ' that CRLF CRLF.
            sBaseMime = sMimeData.Substring(0, sMimeData.IndexOf(vbCrLf & vbCrLf))
            sMimeMessage = sMimeData.Substring(sMimeData.IndexOf(vbCrLf & vbCrLf) + 4)
            sParts = Split(sBaseMime, vbCrLf)

            ' The CRLF of the last header line is kept so that ReadMimeHeader can read that line too.
            sMimeHeader = sMimeData.Substring(0, sMimeData.IndexOf(vbCrLf & vbCrLf) + vbCrLf.Length)

            mOutput.ToEmail = ReadMimeHeader("to", sMimeHeader)
            mOutput.ToCC = ReadMimeHeader("cc", sMimeHeader)
            mOutput.Subject = ReadMimeHeader("subject", sMimeHeader)

            sTemp = ReadMimeHeader("content-type", sMimeHeader)

            If sTemp.ToLower = "text/plain" Then
                mOutput.MessageText = sMimeMessage
            ElseIf sTemp.ToLower = "multipart/alternative" Then
                ' Only the quoted form is read: boundary="b1" gives the split marker --b1.
                sBoundry = sBaseMime.Substring(sBaseMime.ToLower.IndexOf("boundary=""") + "boundary=""".Length)
                sBoundry = "--" & sBoundry.Substring(0, sBoundry.IndexOf(""""))

                ' The split gives the preamble first and the text after the closing marker last,
                ' so the loop visits indices 1 to upper bound minus 1. When there are several
                ' text/plain parts, the last one wins.
                sParts = Split(sMimeMessage, sBoundry)

                For i = 1 To sParts.GetUpperBound(0) - 1
                    sSubMime = sParts(i).Substring(0, sParts(i).IndexOf(vbCrLf & vbCrLf))
                    sSubMessage = sParts(i).Substring(sParts(i).IndexOf(vbCrLf & vbCrLf) + 4)
                    If sSubMime.ToLower.IndexOf("text/plain") > -1 Then
                        mOutput.MessageText = sSubMessage
                    End If
                Next
            ElseIf sTemp.ToLower = "multipart/mixed" Then
                sBoundry = sBaseMime.Substring(sBaseMime.ToLower.IndexOf("boundary=""") + "boundary=""".Length)
                sBoundry = "--" & sBoundry.Substring(0, sBoundry.IndexOf(""""))

                sParts = Split(sMimeMessage, sBoundry)

                Dim sBoundry2 As String = ""
                j = 0
                ' This makes a slot for every part, as any of them may be an attachment; the
                ' slots left unfilled are cut off after the loop. Split parts are preamble, the
                ' parts and closing tail, so a text part and 2 attachments give upper bound 4.
                ReDim aAttach(sParts.GetUpperBound(0) - 2)

                For i = 1 To sParts.GetUpperBound(0) - 1
                    ssMimeHeader = sParts(i).Substring(0, sParts(i).IndexOf(vbCrLf & vbCrLf))
                    ssMimeMessage = sParts(i).Substring(sParts(i).IndexOf(vbCrLf & vbCrLf) + 4)

                    ' A nested alternative block is split on its own boundary, and its text/plain
                    ' part is taken, as in the top-level alternative case.
                    If ssMimeHeader.ToLower.IndexOf("multipart/alternative") > -1 Then
                        sBoundry2 = ssMimeHeader.Substring(ssMimeHeader.ToLower.IndexOf("boundary=""") + "boundary=""".Length)
                        sBoundry2 = "--" & sBoundry2.Substring(0, sBoundry2.IndexOf(""""))

                        ss2Parts = Split(ssMimeMessage, sBoundry2)

                        For x = 1 To ss2Parts.GetUpperBound(0) - 1
                            ss2BaseMime = ss2Parts(x).Substring(0, ss2Parts(x).IndexOf(vbCrLf & vbCrLf))
                            sPartText = ss2Parts(x).Substring(ss2Parts(x).IndexOf(vbCrLf & vbCrLf) + 4)
                            If ss2BaseMime.ToLower.IndexOf("text/plain") > -1 Then
                                mOutput.MessageText = sPartText
                            End If
                        Next
                    ElseIf ssMimeHeader.ToLower.IndexOf("text/plain") > -1 Then
                        sPartText = sParts(i).Substring(sParts(i).IndexOf(vbCrLf & vbCrLf) + 4)
                        mOutput.MessageText = sPartText
                    ElseIf ssMimeHeader.ToLower.IndexOf("base64") > -1 And ssMimeHeader.ToLower.IndexOf("attachment") > -1 Then
                        'This has an attachment. WoooooooooooooOOOOOOOOOOOOO!!!
                        sAttachHeader = sParts(i).Substring(0, sParts(i).IndexOf(vbCrLf & vbCrLf))
                        ' Only parts whose header mentions both base64 and attachment are decoded;
                        ' other parts of a mixed mail are ignored. Each attachment fills the next
                        ' slot j.
                        sAttachData = sParts(i).Substring(sParts(i).IndexOf(vbCrLf & vbCrLf) + 4)

                        sAttach = Split(sAttachHeader, vbCrLf)
                        For x = 0 To sAttach.GetUpperBound(0)
                            If sAttach(x).ToLower.IndexOf("content-type:") > -1 Then
                                ' This assumes the line starts with "Content-Type: " (14
                                ' characters); the type ends at a ";" or at the end of the line.
                                aAttach(j).FileType = sAttach(x).Substring(14, (sAttach(x) & ";").IndexOf(";") - 14) 'Content type is before the first semicolon
                            ElseIf sAttach(x).ToLower.IndexOf("filename=""") > -1 Then
                                ' For filename="a.txt" the start is just after the opening quote,
                                ' and the next line cuts at the closing one, giving a.txt. Each
                                ' header line is checked on its own, so the parameter may sit on a
                                ' folded continuation line.
                                aAttach(j).Filename = sAttach(x).Substring(sAttach(x).ToLower.IndexOf("filename=""") + "filename=""".Length) 'Get the filename
                                aAttach(j).Filename = aAttach(j).Filename.Substring(0, aAttach(j).Filename.IndexOf("""")) 'Remove the last quote at the end on the filename
                            End If
                        Next

                        sAttachData = sAttachData.Substring(0, sAttachData.IndexOf(vbCrLf & vbCrLf)) 'Traling junk characters have an \n\n afterwards ('Substring(0, sAttachData.IndexOf(vbCrLf & vbCrLf)') is an attempt to cut them off)

                        ' Convert.FromBase64String skips whitespace, so the line breaks in base64
                        ' text need no removal. Invalid characters throw, which makes MimeDecoder
                        ' return an empty Message.
                        aAttach(j).FileData = System.Convert.FromBase64String(sAttachData)

                        j += 1
                    End If
                Next

                ' With no attachments j is 0, and ReDim Preserve gives an empty array, so
                ' AttachCount becomes 0.
                ReDim Preserve aAttach(j - 1)
                mOutput.Attachments = aAttach
                ' AttachCount counts array slots, which are now the j attachments filled.
                mOutput.AttachCount = CType(mOutput.Attachments.GetUpperBound(0) + 1, Short)
            End If

            ' This removes the menu block that the string overload of OpenMessage appends,
            ' together with everything after it. A mail with no text/plain part has no text.
            If mOutput.MessageText IsNot Nothing AndAlso mOutput.MessageText.IndexOf("#================== PGtGM Menu ===================#") > -1 Then
                mOutput.MessageText = mOutput.MessageText.Substring(0, mOutput.MessageText.IndexOf("#================== PGtGM Menu ===================#"))
            End If

            Return mOutput
        Catch ex As Exception
            ' After any error the caller gets the default, empty Message, so MessageBuilder sends
            ' empty to, cc, subject and body fields.
            cDebug.WriteLine("!! MimeDecoder caused error: " & ex.Message)
        End Try
    End Function
End Class
