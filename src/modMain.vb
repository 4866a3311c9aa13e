''' <summary>
''' The start of the program and the objects that the forms and servers share.
''' </summary>
Module modMain
    ''' <summary>
    ''' These objects are shared by the forms, the servers and their socket threads; the servers
    ''' read Settings only when started, so Load must run first.
    ''' </summary>
    Public cDebug As New clsDebug
    Public cGmail As New clsMailHandler
    Public fTray As frmTray
    Public CheckLatestThread As Threading.Thread
    Public cSMTPServer As New clsSMTPServer
    Public cPOPServer As New clsPOPServer

    Public Sub Main()
        cDebug.WriteLine("PGtGM " & Application.ProductVersion & " starting")
        Dim fSplash As New frmSplash
        fSplash.Show()
        fSplash.UpdateStatus("Starting...", 0)

        fSplash.UpdateStatus("Loading settings...", 1)
        Settings.Load()

        fSplash.UpdateStatus("Checking for a newer version...", 2)
        CheckLatestThread = New Threading.Thread(AddressOf CheckLatest)
        CheckLatestThread.IsBackground = True
        fSplash.lnkSkipCheck.Visible = True
        CheckLatestThread.Start()
        ' The UI thread keeps pumping messages while it waits, so the splash stays responsive and
        ' its skip link can be clicked; it polls every 50 ms until the check thread ends.
        Do While CheckLatestThread.IsAlive
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        fSplash.lnkSkipCheck.Visible = False

        fSplash.UpdateStatus("Creating tray icon...", 4)
        ' The tray form is created before the servers so its handlers on cGmail's send events are
        ' in place before any mail arrives.
        fTray = New frmTray

        fSplash.UpdateStatus("Starting SMTP server...", 6)
        ' A server that cannot start only produces a message box, so the other server and the tray
        ' still come up.
        StartServer(AddressOf cSMTPServer.StartServer)
        fSplash.UpdateStatus("Starting POP3 server...", 7)
        StartServer(AddressOf cPOPServer.StartServer)

        fSplash.UpdateStatus("Ready", 8)
        fSplash.Close()
        ' Run has no main form, so it returns only when the tray's Exit item calls
        ' Application.Exit.
        Application.Run()
        cDebug.WriteLine("PGtGM closed")
    End Sub

    Private Sub StartServer(ByVal dStart As MethodInvoker)
        Try
            dStart()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "PGtGM", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on CheckLatestThread: reads the latest version number from the program's site and,
    ''' when it is newer than this one, offers to open the site.
    ''' </summary>
    Public Sub CheckLatest()
        Try
            Dim sLatest As String = cGmail.DownloadData("http://pgtgm.example/latest.txt", "http://pgtgm.example/", "").Trim
            cDebug.WriteLine("Latest version on the site: " & sLatest)
            ' For example, "1.3" is newer than 1.2.0.0. A text that Version cannot parse throws,
            ' and the Catch below logs it.
            If New Version(sLatest) > Reflection.Assembly.GetExecutingAssembly.GetName.Version Then
                If MessageBox.Show("A newer version of Pop Goes the Gmail (" & sLatest & ") is available." & vbCrLf & vbCrLf & "Open the web site now?", "PGtGM Update", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    Process.Start("http://pgtgm.example/")
                End If
            End If
        Catch ex As Exception
            cDebug.WriteLine("!! CheckLatest caused error: " & ex.Message)
        End Try
    End Sub
End Module
