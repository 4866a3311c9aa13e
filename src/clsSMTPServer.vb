Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class clsSMTPServer
    ''' <summary>
    ''' Set only once the listener is bound and listening, so a failed StartServer leaves it False
    ''' and the server can be started again.
    ''' </summary>
    Dim m_bRunning As Boolean

    Dim cUnreadMessages As New Collection

    Dim sSMTPListen As Socket
    ''' <summary>
    ''' Receive buffer of 4096 bytes; one read never returns more than its length, so the count
    ''' always fits the Short used in SMTPData.
    ''' </summary>
    Dim bDataArray(4095) As Byte

    Dim sFromEmail As String
    Dim sToEmail As String
    ''' <summary>
    ''' Body text gathered so far while bGetData is True, without the end marker.
    ''' </summary>
    Dim sMsgData As String
    ''' <summary>
    ''' True from an accepted DATA until the end marker arrives; while set, incoming text is message
    ''' body, not commands.
    ''' </summary>
    Dim bGetData As Boolean
    ''' <summary>
    ''' Text received but not yet handled, such as a partial command line or whatever follows a
    ''' finished command or message.
    ''' </summary>
    Dim sPending As String = ""

    Public ReadOnly Property Running() As Boolean
        Get
            Running = m_bRunning
        End Get
    End Property

    Public Sub StartServer()
        If m_bRunning = False Then
            Try
                Dim eLocalEndPointSMTP As IPEndPoint
                Dim ipaSMTP As IPAddress

                ' AllowExternalClients decides whether the listener takes connections on every
                ' local interface or only on the loopback address.
                If Settings.AllowExternalClients = True Then
                    ipaSMTP = IPAddress.Any
                Else
                    ipaSMTP = IPAddress.Loopback
                End If

                eLocalEndPointSMTP = New IPEndPoint(ipaSMTP, Settings.SMTPPort)
                sSMTPListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sSMTPListen.Bind(eLocalEndPointSMTP)
                ' Up to 10 connections may wait to be accepted before further attempts are
                ' refused.
                sSMTPListen.Listen(10)
                sSMTPListen.BeginAccept(AddressOf SMTPAccept, sSMTPListen)
                m_bRunning = True
            Catch ex As Exception
                cDebug.WriteLine("!! StartServerSMTP caused error: " & ex.Message)
                ' Any failure to bind or listen is reported to the caller as a WebException naming
                ' the port, after the real message is logged.
                Throw New WebException("Could not start SMTP server. There may already be an application using port " & Settings.SMTPPort)
            End Try
        End If
    End Sub

    Public Sub StopServer()
        If m_bRunning = True Then
            ' Closing the listener ends the pending BeginAccept; sessions already accepted keep
            ' their own sockets and are not closed here.
            sSMTPListen.Close()
            m_bRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on each accepted connection, greets the client, starts that connection's first read,
    ''' then re-arms the accept so the next client can connect.
    ''' </summary>
    Public Sub SMTPAccept(ByVal iAR As IAsyncResult)
        Try
            Dim sSMTPTemp As Socket = CType(iAR.AsyncState, Socket)
            Dim sSMTP As Socket = sSMTPTemp.EndAccept(iAR)
            ' A clsSMTPServer of its own holds this connection's buffer and session, apart from
            ' those of any other connection.
            Dim cSession As New clsSMTPServer

            sSMTP.Send(Encoding.Default.GetBytes("220 localhost PGtGM server ready." & vbCrLf))

            ' The read goes into the new session's buffer and calls back that session's SMTPData,
            ' so every later read of this connection uses the session's fields.
            sSMTP.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, AddressOf cSession.SMTPData, sSMTP)

            ' Once StopServer has closed the listener, EndAccept above throws instead, so the
            ' error is logged and no new accept is started.
            sSMTPTemp.BeginAccept(AddressOf SMTPAccept, sSMTPTemp)
        Catch ex As Exception
            cDebug.WriteLine("!! SMTPAccept caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one completed read for a session: it adds the bytes to sPending, answers each whole
    ''' command or finished message, and then starts the next read.
    ''' </summary>
    Public Sub SMTPData(ByVal iAR As IAsyncResult)
        Try
            Dim sSMTP As Socket = CType(iAR.AsyncState, Socket)

            Dim iBytesRead As Short = CShort(sSMTP.EndReceive(iAR))
            ' A read of zero bytes means the client has closed its side, so the session ends
            ' without another read.
            If iBytesRead = 0 Then
                sSMTP.Close()
                Exit Sub
            End If

            ' What has come in is taken a command line, or a message up to its end marker, at a
            ' time; a part not yet whole waits in sPending for the next read.
            sPending &= Encoding.Default.GetString(bDataArray, 0, iBytesRead)
            ' In command mode, work waits for a full line; in data mode, any pending text is
            ' taken, because body text need not end with a line break.
            Do While sPending.IndexOf(vbCrLf) > -1 Or (bGetData And sPending.Length > 0)
                Dim sInputData As String = sPending
                sPending = ""
                If bGetData Then
                    ' The end marker may be split over two reads, so the search starts just before
                    ' the new data, in what is already held.
                    Dim iFrom As Integer = Math.Max(0, sMsgData.Length - 4)
                    sInputData = sMsgData & sInputData
                    sMsgData = ""
                    ' Example: held "Hi" & vbCrLf gives iFrom 0; a new read of "." & vbCrLf makes
                    ' the marker appear at 2, so the body is "Hi" and sPending is empty.
                    Dim iEnd As Integer = sInputData.IndexOf(vbCrLf & "." & vbCrLf, iFrom)
                    If iEnd > -1 Then
                        bGetData = False

                        ' iEnd + 5 skips the whole CRLF.CRLF marker; anything sent after it, such
                        ' as QUIT, is handled on the next pass of the loop.
                        sPending = sInputData.Substring(iEnd + 5)
                        sInputData = sInputData.Substring(0, iEnd)
                        sMsgData &= sInputData

                        ' Recipients without "@pgtgm" are passed with the body to
                        ' cGmail.SendEmail, and its Boolean result picks a 250 or 500 reply.
                        If sToEmail.ToLower.IndexOf("@pgtgm") = -1 Then
                            ' regular email
                            If cGmail.SendEmail(sToEmail, sMsgData) = True Then
                                sSMTP.Send(Encoding.Default.GetBytes("250 Message received: PGtGM@localhost" & vbCrLf))
                            Else
                                sSMTP.Send(Encoding.Default.GetBytes("500 Message was not sent. Please check PGtGM debug log" & vbCrLf))
                            End If
                        Else
                            ' we've done an admin command - check this is being sent locally
                            If sSMTP.RemoteEndPoint.ToString.IndexOf("127.0.0.1") > -1 Then
                                Dim sCommandText As String
                                ' Example: "DEL|abc@pgtgm" yields "DEL|abc", which ExecuteAdminCmd
                                ' splits on the bar.
                                sCommandText = sToEmail.Substring(0, sToEmail.ToLower.IndexOf("@pgtgm"))

                                If ExecuteAdminCmd(sCommandText) Then
                                    sSMTP.Send(Encoding.Default.GetBytes("250 Message received: PGtGM@localhost" & vbCrLf))
                                Else
                                    sSMTP.Send(Encoding.Default.GetBytes("500 Command not exec. Please check PGtGM debug log" & vbCrLf))
                                End If
                            Else
                                sSMTP.Send(Encoding.Default.GetBytes("500 Admin commands can only be executed by local users." & vbCrLf))
                            End If
                        End If
                    Else
                        sMsgData &= sInputData
                    End If
                Else
                    ' A command is taken once its line is whole; what follows it waits its turn.
                    sPending = sInputData.Substring(sInputData.IndexOf(vbCrLf) + 2)
                    sInputData = sInputData.Substring(0, sInputData.IndexOf(vbCrLf))

                    ' Left returns the whole line when it is shorter than four characters, so
                    ' short input falls to Case Else.
                    Select Case Left(sInputData, 4).ToUpper
                        Case "HELO"
                            sSMTP.Send(Encoding.Default.GetBytes("250 localhost" & vbCrLf))
                        Case "MAIL"
                            sFromEmail = sInputData.Substring(sInputData.IndexOf(":") + 1)
                            sFromEmail = sFromEmail.Trim(" "c, "<"c, ">"c)

                            ' A sender is accepted only if its address contains Settings.Username,
                            ' compared without case; a refused sender is cleared so that DATA is
                            ' refused.
                            If sFromEmail.ToLower.IndexOf(Settings.Username.ToLower) > -1 Then
                                sSMTP.Send(Encoding.Default.GetBytes("250 Sender <" & sFromEmail & "> Ok" & vbCrLf))
                            Else
                                sFromEmail = ""
                                sSMTP.Send(Encoding.Default.GetBytes("550 PGtGM does not allow external relay from other accounts" & vbCrLf))
                            End If
                        Case "RCPT"
                            sToEmail = sInputData.Substring(sInputData.IndexOf(":") + 1)
                            sToEmail = sToEmail.Trim(" "c, "<"c, ">"c)

                            ' check if it's an admin command
                            If sToEmail.ToLower.IndexOf("@pgtgm") > -1 Then

                                ' only allow if it's from localhost
                                If sSMTP.RemoteEndPoint.ToString.IndexOf("127.0.0.1") > -1 Then
                                    sSMTP.Send(Encoding.Default.GetBytes("250 Recipient <" & sToEmail & "> Ok" & vbCrLf))
                                Else
                                    ' command came from non-local net
                                    sSMTP.Send(Encoding.Default.GetBytes("500 Admin commands can only be executed by local users." & vbCrLf))
                                End If
                            Else
                                sSMTP.Send(Encoding.Default.GetBytes("250 Recipient <" & sToEmail & "> Ok" & vbCrLf))
                            End If
                        Case "DATA"
                            ' Only a sender that MAIL accepted may send; each message starts afresh.
                            If sFromEmail = "" Then
                                sSMTP.Send(Encoding.Default.GetBytes("503 PGtGM needs an accepted MAIL FROM first" & vbCrLf))
                            Else
                                bGetData = True
                                sMsgData = ""
                                sSMTP.Send(Encoding.Default.GetBytes("354 Ok Send data ending with <CRLF>.<CRLF>" & vbCrLf))
                            End If
                        Case "QUIT"
                            sSMTP.Send(Encoding.Default.GetBytes("221 localhost PGtGM smtp server closing connection" & vbCrLf))
                            ' After the close, the BeginReceive below fails and is logged by its
                            ' own Catch.
                            sSMTP.Close()
                        Case "RSET"
                            ' Clearing sFromEmail means a later DATA gets 503 until a new MAIL is
                            ' accepted.
                            sFromEmail = ""
                            sToEmail = ""
                            sMsgData = ""
                            sSMTP.Send(Encoding.Default.GetBytes("250 conversation reset" & vbCrLf))
                        Case Else
                            sSMTP.Send(Encoding.Default.GetBytes("500 PGtGM does not support this command" & vbCrLf))
                    End Select
                End If
            Loop

            Try
                ' Re-arming on the same instance keeps sPending, bGetData and the addresses from
                ' one read to the next.
                sSMTP.BeginReceive(bDataArray, 0, bDataArray.Length, SocketFlags.None, AddressOf SMTPData, sSMTP)
            Catch exd As Exception
                cDebug.WriteLine("!! SMTPData->sSMTP.BeginReceive caused error: " & exd.Message)
            End Try

        Catch ex As Exception
            cDebug.WriteLine("!! SMTPData caused error: " & ex.Message)
            ' The session cannot go on, so the client is not left waiting for an answer.
            CType(iAR.AsyncState, Socket).Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the admin verb before the bar on the message id after it, returning True only when a
    ''' known verb completes without an exception.
    ''' </summary>
    Private Function ExecuteAdminCmd(ByVal sCommandText As String) As Boolean

        Try
            ' A command with no bar leaves a single element, so reading aCommandText(1) throws and
            ' the function returns False.
            Dim aCommandText() As String = sCommandText.Split("|"c)

            Select Case aCommandText(0).ToUpper
                Case "DEL"
                    cGmail.ExecMessageCommand(aCommandText(1), clsMailHandler.MessageCommands.Delete)
                    fTray.ShowBalloon("PGtGM Admin Command", "Successfully deleted message '" & aCommandText(1) & "'")
                Case "UNR"
                    cGmail.ExecMessageCommand(aCommandText(1), clsMailHandler.MessageCommands.Unread)
                    fTray.ShowBalloon("PGtGM Admin Command", "Successfully marked as unread message '" & aCommandText(1) & "'")
                Case "REA"
                    cGmail.ExecMessageCommand(aCommandText(1), clsMailHandler.MessageCommands.Read)
                    fTray.ShowBalloon("PGtGM Admin Command", "Successfully marked as read message '" & aCommandText(1) & "'")
                Case Else
                    ' Unknown verbs are thrown so that they take the same logging and False path
                    ' as other failures.
                    Throw New ArgumentException("Unknown admin command " & aCommandText(0))
            End Select

            ExecuteAdminCmd = True
        Catch ex As Exception
            cDebug.WriteLine("!! ExecuteAdminCmd caused error: " & ex.Message)
            ExecuteAdminCmd = False
        End Try
    End Function
End Class
