''' <summary>
''' The hidden form that owns the tray icon and its menu. ShowBalloon may be called from the
''' servers' socket threads.
''' </summary>
Public Class frmTray
    Inherits System.Windows.Forms.Form

    Friend WithEvents niTray As New NotifyIcon
    Friend WithEvents mnuAbout As New MenuItem("About")
    Friend WithEvents mnuExit As New MenuItem("Exit")

    Public Sub New()
        MyBase.New()
        ' The icon is taken from frmSplash's resources rather than this form's own.
        niTray.Icon = CType(New Resources.ResourceManager(GetType(frmSplash)).GetObject("$this.Icon"), Icon)
        niTray.Text = "Pop Goes the Gmail"
        niTray.ContextMenu = New ContextMenu(New MenuItem() {mnuAbout, mnuExit})
        niTray.Visible = True
        ' The form is never shown, so its handle is created here; without it, InvokeRequired is
        ' False on every thread and BeginInvoke fails.
        CreateHandle()

        ' These handlers run on whatever thread raises the events, which is why ShowBalloon
        ' marshals to the form's thread.
        AddHandler cGmail.SendingMessage, Sub(sTo As String) ShowBalloon("PGtGM Sending", "Sending message to " & sTo)
        AddHandler cGmail.SendSuccess, Sub(sTo As String) ShowBalloon("PGtGM Sent", "Message sent to " & sTo)
        AddHandler cGmail.SendFailed, Sub(sTo As String) ShowBalloon("PGtGM Send Failed", "Message to " & sTo & " was not sent")
    End Sub

    Public Sub ShowBalloon(ByVal sTitle As String, ByVal sText As String)
        If InvokeRequired Then
            ' BeginInvoke does not wait: the call returns at once, and ShowBalloon runs again on
            ' the form's thread, where InvokeRequired is False.
            BeginInvoke(New Action(Of String, String)(AddressOf ShowBalloon), sTitle, sText)
        Else
            niTray.BalloonTipTitle = sTitle
            niTray.BalloonTipText = sText
            niTray.ShowBalloonTip(5000)
        End If
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAbout.Click
        Dim fAbout As New frmAbout
        fAbout.Show()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        ' Both listeners are closed before the message loop ends, and the icon is hidden so it
        ' does not linger in the tray after exit.
        cSMTPServer.StopServer()
        cPOPServer.StopServer()
        niTray.Visible = False
        Application.Exit()
    End Sub
End Class
