''' <summary>The start, the splash, the About box, the settings file and the debug log.</summary>
Public Class ProgramTests
    ''' <summary>
    ''' Both the program and its Settings.ini sit in this folder.
    ''' </summary>
    ReadOnly sFolder As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub StartChecksTheSiteAndOpensBothServers()
        StandIn.Restart()
        ' Settings.ini holds key=value lines. The ports chosen here must match the ones
        ' WaitForPort and the clients below use.
        File.WriteAllText(Path.Combine(sFolder, "Settings.ini"), "Username=someone" & vbLf & "Password=secret" & vbLf & "POP3Port=2110" & vbLf & "SMTPPort=2025" & vbLf)
        ' The program runs as a separate mono process with nothing to stop it but Kill in Finally.
        Dim pProgram As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(sFolder, "POPGoestheGmail.exe") & """") With {.UseShellExecute = False})
        Try
            ' Only the POP3 port is awaited; the SMTP greeting read next shows that the second
            ' server is up too.
            WaitForPort(2110)
            Using lcSMTP As New LineClient(2025), lcPOP As New LineClient(2110)
                Assert.StartsWith("220", lcSMTP.Reply())
                Assert.StartsWith("+OK", lcPOP.Reply())
                lcPOP.Cmd("USER someone")
                ' The two messages are the unread conversations 1001 and 1003; 1004 is already
                ' read.
                Assert.Equal("+OK 2 messages", lcPOP.Cmd("PASS secret"))
            End Using
            Assert.Contains("  Latest version on the site: 1.0", File.ReadAllText(cDebug.LogFile))
        Finally
            pProgram.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreReadFromTheFileNextToTheProgram()
        ' "a=b" shows that only the first "=" splits the key from the value. The "#" line is a
        ' comment and sets nothing.
        File.WriteAllText(Path.Combine(sFolder, "Settings.ini"), "Username=me" & vbLf & "Password=a=b" & vbLf & "POP3Port=1110" & vbLf & "AllowExternalClients=True" & vbLf & "# a note" & vbLf)
        Settings.Load()
        Assert.Equal("me", Settings.Username)
        Assert.Equal("a=b", Settings.Password)
        Assert.Equal(1110, Settings.POP3Port)
        Assert.True(Settings.AllowExternalClients)
        ' Settings is shared by all tests, so this flag is put back.
        Settings.AllowExternalClients = False
    End Sub

    <Fact>
    Public Sub DebugLogKeepsEveryLineWhole()
        ' A unique marker picks this test's lines out of the shared log file.
        Dim sMarker As String = "log test " & Guid.NewGuid.ToString("N") & " "
        ' Four tasks of 50 lines each write 200 lines at once. Each line must still come out
        ' whole, on a line of its own.
        Dim tWriters = Enumerable.Range(1, 4).Select(Function(t) Tasks.Task.Run(Sub()
                                                                                   For i As Integer = 1 To 50
                                                                                       cDebug.WriteLine(sMarker & t & "." & i)
                                                                                   Next
                                                                               End Sub)).ToArray()
        Tasks.Task.WaitAll(tWriters)
        Dim aLines() As String = File.ReadAllLines(cDebug.LogFile).Where(Function(s) s.Contains(sMarker)).ToArray()
        Assert.Equal(200, aLines.Length)
        ' Every line is a millisecond timestamp, two spaces, then the text exactly as given, with
        ' no pieces of other lines mixed in.
        Assert.All(aLines, Sub(s) Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}  " & sMarker & "\d\.\d+$", s))
    End Sub

    <Fact>
    Public Sub SplashShowsTheStepsAndSkipCheckAbortsTheCheck()
        Using fSplash As New frmSplash
            fSplash.Show()
            Assert.NotNull(fSplash.picLoadingIcon.Image)
            fSplash.UpdateStatus("Loading settings...", 8)
            Assert.Equal("Loading settings...", fSplash.lblStatus.Text)
            Assert.Equal(8, fSplash.pbrLoad.Value)

            ' A thread sleeping forever can only be ended by Interrupt or Abort. Join returning
            ' True within 5 seconds therefore shows that the skip link stopped CheckLatestThread.
            CheckLatestThread = New Thread(Sub() Thread.Sleep(Timeout.Infinite))
            CheckLatestThread.Start()
            ' The click handler is private, so it is called by reflection, with the link as the
            ' sender.
            GetType(frmSplash).GetMethod("lnkSkipCheck_LinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fSplash, {fSplash.lnkSkipCheck, Nothing})
            Assert.True(CheckLatestThread.Join(5000))
        End Using
    End Sub

    <Fact>
    Public Sub AboutBoxExtractsTheTunePlaysItAndCloses()
        ' The file is removed first, so finding it after Show proves the form wrote it from the
        ' embedded resource into the working folder.
        File.Delete("weasel.mid")
        Dim fAbout As New frmAbout
        fAbout.Show()
        Dim msTune As New MemoryStream
        GetType(frmAbout).Assembly.GetManifestResourceStream("POP_Goes_the_Gmail.weasel.mid").CopyTo(msTune)
        Assert.Equal(msTune.ToArray(), File.ReadAllBytes("weasel.mid"))
        Assert.Equal({"About", "Change Log", "E-mail Client Setup"}, fAbout.tabAbout.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        ' Turning music off and on again runs the check box's handler both ways; any exception
        ' fails the test.
        fAbout.chkMusic.Checked = False
        fAbout.chkMusic.Checked = True
        ' Close must dispose the form, not just hide it.
        fAbout.btnClose.PerformClick()
        Assert.True(fAbout.IsDisposed)
    End Sub
End Class
