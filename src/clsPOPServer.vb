Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The POP3 server that hands a mail client the unread inbox conversations of cGmail. The
''' text of each message is fetched at sign-in, so that STAT and LIST give the sizes that RETR
''' sends.
''' </summary>
Public Class clsPOPServer
    ''' <summary>
    ''' Set only after the listener is bound and accepting, so a failed StartServer leaves it False
    ''' and the call can be tried again.
    ''' </summary>
    Dim m_bRunning As Boolean

    Dim sPOPListen As Socket
    ''' <summary>
    ''' Receive buffer of 4096 bytes; each session object fills its own, because that object's
    ''' POPData is the callback that reads it.
    ''' </summary>
    Dim bDataArray(4095) As Byte

    ''' <summary>
    ''' The session state from here down is used only on the per-connection objects that POPAccept
    ''' creates, not on the listening instance; the three lists run in parallel, so index i of each
    ''' describes the same message.
    ''' </summary>
    Dim sUser As String
    Dim bSignedIn As Boolean
    Dim aMailIDs As New ArrayList
    Dim aMailText As New ArrayList
    Dim aDeleted As New ArrayList
    ''' <summary>
    ''' Bytes of a command line not yet ended by CRLF, kept from one read to the next.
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
                Dim ipaPOP As IPAddress

                ' Loopback is the default, so only programs on this machine can connect unless
                ' AllowExternalClients is set.
                If Settings.AllowExternalClients = True Then
                    ipaPOP = IPAddress.Any
                Else
                    ipaPOP = IPAddress.Loopback
                End If

                sPOPListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sPOPListen.Bind(New IPEndPoint(ipaPOP, Settings.POP3Port))
                sPOPListen.Listen(10)
                sPOPListen.BeginAccept(AddressOf POPAccept, sPOPListen)
                m_bRunning = True
            Catch ex As Exception
                cDebug.WriteLine("!! StartServerPOP caused error: " & ex.Message)
                ' The original error is logged and replaced by a WebException naming the port,
                ' whose message modMain shows to the user.
                Throw New WebException("Could not start POP server. There may already be an application using port " & Settings.POP3Port)
            End Try
        End If
    End Sub

    Public Sub StopServer()
        If m_bRunning = True Then
            ' Closing the listener completes the pending accept, whose EndAccept then throws;
            ' POPAccept logs it, and the accept loop ends. Connections already open are not closed
            ' here.
            sPOPListen.Close()
            m_bRunning = False
        End If
    End Sub

    Public Sub POPAccept(ByVal iAR As IAsyncResult)
        Try
            Dim sPOPTemp As Socket = CType(iAR.AsyncState, Socket)
            ' The greeting is sent first. Then the session's read is armed with the socket as its
            ' state. Only after that is the listener re-armed for the next client.
            Dim sPOP As Socket = sPOPTemp.EndAccept(iAR)
            ' As in clsSMTPServer, a clsPOPServer of its own holds this connection's session.
            Dim cSession As New clsPOPServer

            sPOP.Send(Encoding.Default.GetBytes("+OK PGtGM POP3 server ready." & vbCrLf))

            sPOP.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, AddressOf cSession.POPData, sPOP)

            sPOPTemp.BeginAccept(AddressOf POPAccept, sPOPTemp)
        Catch ex As Exception
            cDebug.WriteLine("!! POPAccept caused error: " & ex.Message)
        End Try
    End Sub

    Public Sub POPData(ByVal iAR As IAsyncResult)
        Try
            Dim sPOP As Socket = CType(iAR.AsyncState, Socket)

            Dim iBytesRead As Integer = sPOP.EndReceive(iAR)
            ' A read of zero bytes means the client closed its side.
            If iBytesRead = 0 Then
                sPOP.Close()
                Exit Sub
            End If

            ' Each whole command line is answered in turn; a part of one waits for the next read.
            sPending &= Encoding.Default.GetString(bDataArray, 0, iBytesRead)
            ' Example: reads of "USER bob\r\nPA" and then "SS x\r\n" answer USER and keep "PA",
            ' then answer "PASS x" on the second pass.
            Do While sPending.IndexOf(vbCrLf) > -1
                ' Only the first space-separated word after the command becomes the argument; any
                ' further words are dropped.
                Dim aInput() As String = sPending.Substring(0, sPending.IndexOf(vbCrLf)).Split(" "c)
                sPending = sPending.Substring(sPending.IndexOf(vbCrLf) + 2)
                Dim sCommand As String = aInput(0).ToUpper
                Dim sArgument As String = ""
                If aInput.Length > 1 Then sArgument = aInput(1)
                Dim sReply As String = "-ERR PGtGM does not support this command"
                Dim i As Integer

                ' Only USER, PASS and QUIT are answered before sign-in.
                If Not bSignedIn And sCommand <> "USER" And sCommand <> "PASS" And sCommand <> "QUIT" Then sCommand = ""

                Select Case sCommand
                    Case "USER"
                        sUser = sArgument
                        sReply = "+OK Send your password"
                    Case "PASS"
                        ' The sUser test stops an empty Username setting from ever matching. The
                        ' maildrop is loaded before the session counts as signed in, and a second
                        ' PASS reloads it.
                        If sUser <> "" And sUser = Settings.Username And sArgument = Settings.Password Then
                            LoadMaildrop()
                            bSignedIn = True
                            sReply = "+OK " & aMailIDs.Count & " messages"
                        Else
                            sReply = "-ERR Username or password incorrect"
                        End If
                    Case "STAT"
                        ' Count and size cover only messages not marked deleted, using the same
                        ' byte count that RETR announces.
                        Dim iCount As Integer = 0, iSize As Integer = 0
                        For i = 0 To aMailIDs.Count - 1
                            If Not CBool(aDeleted(i)) Then
                                iCount += 1
                                iSize += MailSize(i)
                            End If
                        Next
                        sReply = "+OK " & iCount & " " & iSize
                    Case "LIST", "UIDL"
                        ' The index is looked up before the argument is checked; a number that
                        ' names no message leaves the default -ERR reply.
                        i = MailIndex(sArgument)
                        If sArgument = "" Then
                            sReply = "+OK"
                            ' Numbers stay as they were at sign-in. With three messages and number
                            ' 2 deleted, the listing shows 1 and 3. The closing lone "." ends the
                            ' multi-line reply.
                            For i = 0 To aMailIDs.Count - 1
                                If Not CBool(aDeleted(i)) Then sReply &= vbCrLf & (i + 1) & " " & MailInfo(sCommand, i)
                            Next
                            sReply &= vbCrLf & "."
                        ElseIf i > -1 Then
                            sReply = "+OK " & sArgument & " " & MailInfo(sCommand, i)
                        End If
                    Case "RETR"
                        i = MailIndex(sArgument)
                        If i > -1 Then
                            ' The text already ends with the closing "." line.
                            sPOP.Send(Encoding.Default.GetBytes("+OK " & MailSize(i) & " octets" & vbCrLf & CStr(aMailText(i))))
                            ' The conversation is marked read through cGmail as soon as it is
                            ' sent, whatever DELE or QUIT later do, so the next sign-in leaves it
                            ' out of the maildrop.
                            cGmail.ExecMessageCommand(CStr(aMailIDs(i)), clsMailHandler.MessageCommands.Read)
                            ' The reply has already been sent, so the send after the Select is
                            ' skipped.
                            sReply = Nothing
                        End If
                    Case "DELE"
                        i = MailIndex(sArgument)
                        If i > -1 Then
                            ' Only this session's flag changes. Until RSET, the message drops out
                            ' of STAT, the LIST and UIDL listings and every command that goes
                            ' through MailIndex.
                            aDeleted(i) = True
                            sReply = "+OK message " & sArgument & " deleted"
                        End If
                    Case "RSET"
                        For i = 0 To aMailIDs.Count - 1
                            aDeleted(i) = False
                        Next
                        sReply = "+OK"
                    Case "NOOP"
                        sReply = "+OK"
                    Case "QUIT"
                        sPOP.Send(Encoding.Default.GetBytes("+OK PGtGM POP3 server closing connection" & vbCrLf))
                        sPOP.Close()
                        ' Leaving here skips re-arming the receive, so any lines still in sPending
                        ' are dropped.
                        Exit Sub
                End Select

                If sReply IsNot Nothing Then sPOP.Send(Encoding.Default.GetBytes(sReply & vbCrLf))
            Loop

            Try
                ' The next read is armed only after every complete line in hand has been answered,
                ' so one session's commands never run at once.
                sPOP.BeginReceive(bDataArray, 0, bDataArray.Length, SocketFlags.None, AddressOf POPData, sPOP)
            Catch exd As Exception
                cDebug.WriteLine("!! POPData->sPOP.BeginReceive caused error: " & exd.Message)
            End Try

        Catch ex As Exception
            cDebug.WriteLine("!! POPData caused error: " & ex.Message)
            ' On any error the connection is closed and no further read is armed.
            CType(iAR.AsyncState, Socket).Close()
        End Try
    End Sub

    ''' <summary>
    ''' The maildrop is the unread conversations of the inbox, each with the command menu.
    ''' </summary>
    Private Sub LoadMaildrop()
        ' Clearing all three lists first keeps them aligned and the same length.
        aMailIDs.Clear()
        aMailText.Clear()
        aDeleted.Clear()

        cGmail.RefreshMessageList()
        If cGmail.Messages Is Nothing Then Exit Sub
        For Each mMessage As clsMailHandler.Message In cGmail.Messages
            ' Only unread conversations with an ID are taken. A message whose text OpenMessage
            ' does not return is skipped entirely and gets no number.
            If mMessage.MailID IsNot Nothing AndAlso Not CBool(mMessage.Read) Then
                Dim sText As String = cGmail.OpenMessage(mMessage.MailID, True, False)
                If sText IsNot Nothing Then
                    aMailIDs.Add(mMessage.MailID)
                    aMailText.Add(sText)
                    aDeleted.Add(False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a message number into an index, or -1 when it names no message of this session.
    ''' </summary>
    Private Function MailIndex(ByVal sNumber As String) As Integer
        Dim i As Integer
        ' Example with three messages: "2" gives 1, while "0", "4", "x" or the number of a deleted
        ' message give -1.
        If Not Integer.TryParse(sNumber, i) OrElse i < 1 OrElse i > aMailIDs.Count OrElse CBool(aDeleted(i - 1)) Then Return -1
        Return i - 1
    End Function

    ''' <summary>
    ''' The size in bytes of a message as RETR sends it, less the closing "." line.
    ''' </summary>
    Private Function MailSize(ByVal i As Integer) As Integer
        ' The stored text ends with ".\r\n", whose three bytes are not part of the message, so
        ' 1003 bytes of text give 1000. Encoding.Default matches the encoding used to send, so the
        ' count equals the bytes RETR writes before that line.
        Return Encoding.Default.GetByteCount(CStr(aMailText(i))) - ("." & vbCrLf).Length
    End Function

    Private Function MailInfo(ByVal sCommand As String, ByVal i As Integer) As String
        ' UIDL reports the mail ID, which stays the same across sessions, while LIST reports the
        ' size.
        If sCommand = "UIDL" Then Return CStr(aMailIDs(i))
        Return CStr(MailSize(i))
    End Function
End Class
