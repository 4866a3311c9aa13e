''' <summary>
''' Splash form that shows a status message and progress value pushed in by callers, and lets the
''' user abort the thread referenced by CheckLatestThread through a link.
''' </summary>
Public Class frmSplash

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Code "

#Region " Splash Screen Code "
    Public Sub UpdateStatus(ByVal sLBLText As String, ByVal iPBRValue As Short)

        ' Pumping pending window messages before and after the update lets the label and bar
        ' repaint while the caller keeps the UI thread busy; the value must lie within the bar's
        ' Minimum and Maximum or ProgressBar throws.
        Application.DoEvents()
        'Update label
        lblStatus.Text = sLBLText
        'Update Progress bar
        pbrLoad.Value = iPBRValue
        Application.DoEvents()

    End Sub

    Private Sub lnkSkipCheck_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSkipCheck.LinkClicked

        cDebug.WriteLine("User aborted new ver check")
        CheckLatestThread.Abort()

    End Sub
#End Region

#End Region

End Class
