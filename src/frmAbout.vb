' An About dialog that plays an embedded MIDI tune through the Windows MCI string interface. On
' load it copies the resource to weasel.mid in the working directory if that file is missing. The
' music checkbox then opens and plays that file under the MCI alias "midi", or closes the alias
' when unchecked. Closing the form closes the alias as well, and two link labels open web pages.
Partial Public Class frmAbout

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' ANSI entry point; every call here passes an empty reply buffer of length 0 and no callback
    ''' window, so replies and return codes are ignored.
    ''' </summary>
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As IntPtr) As Integer

    Public Sub PlayMidiFile(ByVal sMidiFile As String)
        Try
            Dim strCmd As String, strRet As String

            ' Stop and close any earlier "midi" alias first, so the open below does not fail
            ' because the alias is still in use.
            strCmd = "stop midi"
            strRet = ""
            mciSendString(strCmd, strRet, 0, IntPtr.Zero)

            strCmd = "close midi"
            strRet = ""
            mciSendString(strCmd, strRet, 0, IntPtr.Zero)

            ' The "sequencer!" prefix names the MCI device type for the file explicitly.
            strCmd = "open sequencer!" & sMidiFile & " alias midi"
            strRet = ""
            mciSendString(strCmd, strRet, 0, IntPtr.Zero)

            strCmd = "play midi"
            strRet = ""
            mciSendString(strCmd, strRet, 0, IntPtr.Zero)
        Catch ex As Exception
            cDebug.WriteLine("!! PlayMidiFile caused error: " & ex.Message)
        End Try
    End Sub

    Private Sub frmAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Extract only once; an existing file in the working directory is reused as is.
            If Not IO.File.Exists("weasel.mid") Then
                Dim fs As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("POP_Goes_the_Gmail.weasel.mid")
                Dim weasel As New IO.FileStream("weasel.mid", IO.FileMode.Create)
                ' Upper bound fs.Length gives fs.Length+1 elements, and the write below counts to
                ' that upper bound, so a 1000-byte resource yields indices 0..1000 and 1000 bytes
                ' written.
                Dim weaselBytes(fs.Length) As Byte
                fs.Read(weaselBytes, 0, fs.Length)
                weasel.Write(weaselBytes, 0, weaselBytes.GetUpperBound(0))
                weasel.Flush()
                weasel.Close()
                fs.Close()
            End If
        Catch ex As Exception
            cDebug.WriteLine("!! frmAbout_Load caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closing the alias stops playback, so the tune does not outlive the dialog.
    ''' </summary>
    Private Sub frmAbout_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim strCmd As String, strRet As String

        strCmd = "close midi"
        strRet = ""
        mciSendString(strCmd, strRet, 0, IntPtr.Zero)
    End Sub

    Private Sub lnkPGtGM_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkPGtGM.LinkClicked
        System.Diagnostics.Process.Start("http://pgtgm.example/")
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub chkMusic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMusic.CheckedChanged
        If chkMusic.Checked Then
            PlayMidiFile("weasel.mid")
        Else
            Dim strCmd As String, strRet As String

            ' Closing rather than only stopping means the next check reopens the file and plays it
            ' from the start.
            strCmd = "close midi"
            strRet = ""
            mciSendString(strCmd, strRet, 0, IntPtr.Zero)
        End If
    End Sub

    Private Sub lnkRokey_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRokey.LinkClicked
        System.Diagnostics.Process.Start("http://t.example")
    End Sub
End Class
