Partial Class frmSplash
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pbrLoad As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents picLoadingIcon As System.Windows.Forms.PictureBox
    Friend WithEvents lblPGtGMLoad As System.Windows.Forms.Label
    Friend WithEvents picBack As System.Windows.Forms.PictureBox
    Friend WithEvents lnkSkipCheck As System.Windows.Forms.LinkLabel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSplash))
        Me.picLoadingIcon = New System.Windows.Forms.PictureBox
        Me.lblPGtGMLoad = New System.Windows.Forms.Label
        Me.picBack = New System.Windows.Forms.PictureBox
        Me.pbrLoad = New System.Windows.Forms.ProgressBar
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lnkSkipCheck = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'picLoadingIcon
        '
        Me.picLoadingIcon.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.picLoadingIcon.Image = CType(resources.GetObject("picLoadingIcon.Image"), System.Drawing.Image)
        Me.picLoadingIcon.Location = New System.Drawing.Point(12, 8)
        Me.picLoadingIcon.Name = "picLoadingIcon"
        Me.picLoadingIcon.Size = New System.Drawing.Size(56, 52)
        Me.picLoadingIcon.TabIndex = 25
        Me.picLoadingIcon.TabStop = False
        '
        'lblPGtGMLoad
        '
        Me.lblPGtGMLoad.AutoSize = True
        Me.lblPGtGMLoad.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.lblPGtGMLoad.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPGtGMLoad.ForeColor = System.Drawing.Color.White
        Me.lblPGtGMLoad.Location = New System.Drawing.Point(76, 20)
        Me.lblPGtGMLoad.Name = "lblPGtGMLoad"
        Me.lblPGtGMLoad.Size = New System.Drawing.Size(332, 29)
        Me.lblPGtGMLoad.TabIndex = 24
        Me.lblPGtGMLoad.Text = "Loading Pop Goes the Gmail..."
        '
        'picBack
        '
        Me.picBack.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.picBack.Location = New System.Drawing.Point(0, -8)
        Me.picBack.Name = "picBack"
        Me.picBack.Size = New System.Drawing.Size(516, 72)
        Me.picBack.TabIndex = 23
        Me.picBack.TabStop = False
        '
        'pbrLoad
        '
        Me.pbrLoad.Location = New System.Drawing.Point(80, 76)
        Me.pbrLoad.Maximum = 8
        Me.pbrLoad.Name = "pbrLoad"
        Me.pbrLoad.Size = New System.Drawing.Size(368, 16)
        Me.pbrLoad.TabIndex = 26
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(80, 104)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(280, 16)
        Me.lblStatus.TabIndex = 27
        Me.lblStatus.Text = "Status Text..."
        '
        'lnkSkipCheck
        '
        Me.lnkSkipCheck.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkSkipCheck.LinkColor = System.Drawing.SystemColors.AppWorkspace
        Me.lnkSkipCheck.Location = New System.Drawing.Point(372, 104)
        Me.lnkSkipCheck.Name = "lnkSkipCheck"
        Me.lnkSkipCheck.Size = New System.Drawing.Size(68, 20)
        Me.lnkSkipCheck.TabIndex = 28
        Me.lnkSkipCheck.TabStop = True
        Me.lnkSkipCheck.Text = "Skip Check"
        Me.lnkSkipCheck.Visible = False
        '
        'frmSplash
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(460, 137)
        Me.Controls.Add(Me.lnkSkipCheck)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pbrLoad)
        Me.Controls.Add(Me.picLoadingIcon)
        Me.Controls.Add(Me.lblPGtGMLoad)
        Me.Controls.Add(Me.picBack)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSplash"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PGtGM Loading..."
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
