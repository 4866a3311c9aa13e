Partial Public Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents tabAbout As System.Windows.Forms.TabControl
    Friend WithEvents tbpAbout As System.Windows.Forms.TabPage
    Friend WithEvents lnkPGtGM As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkEmailMe As System.Windows.Forms.LinkLabel
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblChris As System.Windows.Forms.Label
    Friend WithEvents chkMusic As System.Windows.Forms.CheckBox
    Friend WithEvents tabLog As System.Windows.Forms.TabPage
    Friend WithEvents txtChangeLog As System.Windows.Forms.TextBox
    Friend WithEvents lblWrittenBy As System.Windows.Forms.Label
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents tabClient As System.Windows.Forms.TabPage
    Friend WithEvents lblAddClient As System.Windows.Forms.Label
    Friend WithEvents txtClientSetup As System.Windows.Forms.TextBox
    Friend WithEvents lnkRokey As System.Windows.Forms.LinkLabel
    Friend WithEvents txtThanks As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tabAbout = New System.Windows.Forms.TabControl
        Me.tbpAbout = New System.Windows.Forms.TabPage
        Me.txtThanks = New System.Windows.Forms.TextBox
        Me.lnkRokey = New System.Windows.Forms.LinkLabel
        Me.lblChris = New System.Windows.Forms.Label
        Me.lnkEmailMe = New System.Windows.Forms.LinkLabel
        Me.lblWrittenBy = New System.Windows.Forms.Label
        Me.lblAbout = New System.Windows.Forms.Label
        Me.lnkPGtGM = New System.Windows.Forms.LinkLabel
        Me.tabLog = New System.Windows.Forms.TabPage
        Me.txtChangeLog = New System.Windows.Forms.TextBox
        Me.tabClient = New System.Windows.Forms.TabPage
        Me.txtClientSetup = New System.Windows.Forms.TextBox
        Me.lblAddClient = New System.Windows.Forms.Label
        Me.btnClose = New System.Windows.Forms.Button
        Me.chkMusic = New System.Windows.Forms.CheckBox
        Me.tabAbout.SuspendLayout()
        Me.tbpAbout.SuspendLayout()
        Me.tabLog.SuspendLayout()
        Me.tabClient.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabAbout
        '
        Me.tabAbout.Alignment = System.Windows.Forms.TabAlignment.Bottom
        Me.tabAbout.Controls.Add(Me.tbpAbout)
        Me.tabAbout.Controls.Add(Me.tabLog)
        Me.tabAbout.Controls.Add(Me.tabClient)
        Me.tabAbout.Location = New System.Drawing.Point(4, 4)
        Me.tabAbout.Multiline = True
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.SelectedIndex = 0
        Me.tabAbout.Size = New System.Drawing.Size(344, 260)
        Me.tabAbout.TabIndex = 0
        '
        'tbpAbout
        '
        Me.tbpAbout.Controls.Add(Me.txtThanks)
        Me.tbpAbout.Controls.Add(Me.lnkRokey)
        Me.tbpAbout.Controls.Add(Me.lblChris)
        Me.tbpAbout.Controls.Add(Me.lnkEmailMe)
        Me.tbpAbout.Controls.Add(Me.lblWrittenBy)
        Me.tbpAbout.Controls.Add(Me.lblAbout)
        Me.tbpAbout.Controls.Add(Me.lnkPGtGM)
        Me.tbpAbout.Location = New System.Drawing.Point(24, 4)
        Me.tbpAbout.Name = "tbpAbout"
        Me.tbpAbout.Size = New System.Drawing.Size(316, 252)
        Me.tbpAbout.TabIndex = 0
        Me.tbpAbout.Text = "About"
        '
        'txtThanks
        '
        Me.txtThanks.Location = New System.Drawing.Point(20, 128)
        Me.txtThanks.Multiline = True
        Me.txtThanks.Name = "txtThanks"
        Me.txtThanks.ReadOnly = True
        Me.txtThanks.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtThanks.Size = New System.Drawing.Size(268, 72)
        Me.txtThanks.TabIndex = 18
        Me.txtThanks.Text = "TESTING/DEVELOPMENT" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "-----------------------------" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alex Mercer" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "nightowl (m" & _
        "od)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "bluefin (mod)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "quietstorm (mod)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Paul Verdan" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "zeta" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Tom Ridley" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "loop_back" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Omari" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Lev_T" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "DONATORS" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "----------------------------" & _
        "-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "TVK" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Aaron F" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Milo B" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Victor L" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Hugo N" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "RL" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "QR" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ramon V" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "TN" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ivan P" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Peter G" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Simon J" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "QR (again!)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Lucien B" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Owen T" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Nigel F" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Harold K" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Dean V" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Sid L" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Carl P" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Tom R" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Wen HL" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Leon S" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Bruno W" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Frederick O" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Gareth H" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Stefan M" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Elliot D" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Brightline Co" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Arne Q" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Edgar W" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ray C" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Miles O" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Elliot S" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "xqpZ" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Kurt A" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "DW" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WEBSITES" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "----------------" & _
        "-------------" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Neowin.net"
        '
        'lnkRokey
        '
        Me.lnkRokey.LinkArea = New System.Windows.Forms.LinkArea(114, 16)
        Me.lnkRokey.Location = New System.Drawing.Point(20, 204)
        Me.lnkRokey.Name = "lnkRokey"
        Me.lnkRokey.Size = New System.Drawing.Size(264, 44)
        Me.lnkRokey.TabIndex = 17
        Me.lnkRokey.TabStop = True
        Me.lnkRokey.Text = "Also, special thanks to Talen for allowing me to use the fantastic icons in this " & _
                "application! Visit his website @ http://t.example"
        '
        'lblChris
        '
        Me.lblChris.Location = New System.Drawing.Point(20, 108)
        Me.lblChris.Name = "lblChris"
        Me.lblChris.Size = New System.Drawing.Size(272, 16)
        Me.lblChris.TabIndex = 16
        Me.lblChris.Text = "Thanks to..."
        '
        'lnkEmailMe
        '
        Me.lnkEmailMe.AutoSize = True
        Me.lnkEmailMe.LinkColor = System.Drawing.Color.RoyalBlue
        Me.lnkEmailMe.Location = New System.Drawing.Point(137, 88)
        Me.lnkEmailMe.Name = "lnkEmailMe"
        Me.lnkEmailMe.Size = New System.Drawing.Size(117, 17)
        Me.lnkEmailMe.TabIndex = 15
        Me.lnkEmailMe.TabStop = True
        Me.lnkEmailMe.Text = "AlexMercer@mail.example"
        '
        'lblWrittenBy
        '
        Me.lblWrittenBy.Location = New System.Drawing.Point(20, 88)
        Me.lblWrittenBy.Name = "lblWrittenBy"
        Me.lblWrittenBy.Size = New System.Drawing.Size(260, 16)
        Me.lblWrittenBy.TabIndex = 14
        Me.lblWrittenBy.Text = "Written by Alex Mercer [                                    ]"
        '
        'lblAbout
        '
        Me.lblAbout.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAbout.Location = New System.Drawing.Point(20, 56)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(276, 28)
        Me.lblAbout.TabIndex = 13
        Me.lblAbout.Text = "A POP3 / SMTP server for use with the Gmail google email service."
        '
        'lnkPGtGM
        '
        Me.lnkPGtGM.ActiveLinkColor = System.Drawing.Color.IndianRed
        Me.lnkPGtGM.BackColor = System.Drawing.SystemColors.Control
        Me.lnkPGtGM.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkPGtGM.LinkColor = System.Drawing.Color.RoyalBlue
        Me.lnkPGtGM.Location = New System.Drawing.Point(16, 8)
        Me.lnkPGtGM.Name = "lnkPGtGM"
        Me.lnkPGtGM.Size = New System.Drawing.Size(288, 40)
        Me.lnkPGtGM.TabIndex = 12
        Me.lnkPGtGM.TabStop = True
        Me.lnkPGtGM.Text = "Pop Goes The Gmail"
        '
        'tabLog
        '
        Me.tabLog.Controls.Add(Me.txtChangeLog)
        Me.tabLog.Location = New System.Drawing.Point(24, 4)
        Me.tabLog.Name = "tabLog"
        Me.tabLog.Size = New System.Drawing.Size(316, 252)
        Me.tabLog.TabIndex = 1
        Me.tabLog.Text = "Change Log"
        '
        'txtChangeLog
        '
        Me.txtChangeLog.Location = New System.Drawing.Point(8, 8)
        Me.txtChangeLog.Multiline = True
        Me.txtChangeLog.Name = "txtChangeLog"
        Me.txtChangeLog.ReadOnly = True
        Me.txtChangeLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtChangeLog.Size = New System.Drawing.Size(304, 236)
        Me.txtChangeLog.TabIndex = 0
        Me.txtChangeLog.Text = "POP GOES THE GMAIL CHANGELOG" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "=============" & _
        "========" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alex Mercer : AlexMercer@mail.example" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.1 Inital test version" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.2 Fixed displaying only first" & _
        " 5 messages bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      added better error handling" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.3 Better error display for errors when parsing " & _
        "message arrays. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Prototype SMTP and POP3 server built in" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.4 POP3 server now fully works. " & _
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      You are able to download gmail emails through any email cli" & _
        "ent" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.5 SMTP works, I hope" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Notifies of new messages with tool tip balloon on tray" & _
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed username not found bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Used TripleDES encryption to store password in regis" & _
        "try" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.6 SMTP server accepts attachments" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added Outlook 2003 support" & _
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed login bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added Mozilla mail client support" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added" & _
        " generic mail client support with correct error responses" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added email client setup page to about screen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Mo" & _
        "dified design and layout of main form" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.7 Modified the way PGtGM downloads mails" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added advanced tab with various new options" & _
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added ability to change the POP3 and SMTP ports." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      " & _
        "Added option to disable external clients from using PGtGM" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added message menu function to rcvd emails" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed i" & _
        "ncorrect password giving blank messagebox bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      PGtGM starts on the tray by default" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed u" & _
        "nable to exit Windows bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added update checking on startup" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.8 Allowed user to change port if it is already in u" & _
        "se on startup" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "SMTP server supports RSET" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added better port-in-use checking interface on startup" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed 'contenttype text/plain' SMTP server bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added proxy support" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      XML output of messagelist everytime a check commences" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " Added co" & _
        "nfirm exit option" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed password incorrect doing nothing bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "    Removed shameless adverti" & _
        "sing on outgoing emails!" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed main form not being displayed problem" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed consta" & _
        "nt notification of new messages" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0.9 Fixed attachment sending bug (I hope)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Now supports multiple To and CC addre" & _
        "sses" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Added debug log feature" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Moved back to Mentalis.org SSL dll" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Tightened up s" & _
        "ecurity on SMTP server" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Started work on IMAP support (doesn't work yet)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Fixed port " & _
        "not saved/max of 60 bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "      Improved general error handling" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "1.0 Worked a bit more on IMAP (not complete)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Fixed firefox/thebat rejection relay bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Removed password from box (thanks whoever advised me!)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Several mail formatting bugs fixed. Plenty mor" & _
        "e to come" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Fixed another attachment bug" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Added a couple of custom donator features" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "       Double" & _
        " clicking the debug box clears data from memory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "** I'M AWAY ON HOLIDAY FR" & _
        "OM JUL 8TH-28TH SO DON'T EXPECT UPDATES OR RESPONSES TO MAILS! **"
        '
        'tabClient
        '
        Me.tabClient.Controls.Add(Me.txtClientSetup)
        Me.tabClient.Controls.Add(Me.lblAddClient)
        Me.tabClient.Location = New System.Drawing.Point(24, 4)
        Me.tabClient.Name = "tabClient"
        Me.tabClient.Size = New System.Drawing.Size(316, 252)
        Me.tabClient.TabIndex = 2
        Me.tabClient.Text = "E-mail Client Setup"
        '
        'txtClientSetup
        '
        Me.txtClientSetup.Location = New System.Drawing.Point(12, 48)
        Me.txtClientSetup.Multiline = True
        Me.txtClientSetup.Name = "txtClientSetup"
        Me.txtClientSetup.ReadOnly = True
        Me.txtClientSetup.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtClientSetup.Size = New System.Drawing.Size(300, 192)
        Me.txtClientSetup.TabIndex = 1
        Me.txtClientSetup.Text = "Email address:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your full gmail email address]" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Incoming mail server (POP3):" & _
        Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  localhost" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
        "Outgoing mail server (SMTP):" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  localhost" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
        "Username:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your gmail username, without the @gmail.com part]" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "P" & _
        "assword:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your gmail account password]"
        '
        'lblAddClient
        '
        Me.lblAddClient.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddClient.Location = New System.Drawing.Point(8, 8)
        Me.lblAddClient.Name = "lblAddClient"
        Me.lblAddClient.Size = New System.Drawing.Size(264, 32)
        Me.lblAddClient.TabIndex = 0
        Me.lblAddClient.Text = "Add an account to your email client with the following settings:"
        '
        'btnClose
        '
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnClose.Location = New System.Drawing.Point(260, 272)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(88, 24)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        '
        'chkMusic
        '
        Me.chkMusic.Checked = True
        Me.chkMusic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMusic.Location = New System.Drawing.Point(28, 276)
        Me.chkMusic.Name = "chkMusic"
        Me.chkMusic.Size = New System.Drawing.Size(160, 16)
        Me.chkMusic.TabIndex = 6
        Me.chkMusic.Text = "Pop Goes the Weasel Music"
        '
        'frmAbout
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(352, 303)
        Me.Controls.Add(Me.chkMusic)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.tabAbout)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About PGtGM"
        Me.tabAbout.ResumeLayout(False)
        Me.tbpAbout.ResumeLayout(False)
        Me.tabLog.ResumeLayout(False)
        Me.tabClient.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
