Namespace IDEP.Screens
    Partial Public Class About
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Private WithEvents picBanner As System.Windows.Forms.PictureBox
        Private WithEvents picLogo As System.Windows.Forms.PictureBox
        Private WithEvents lblInfo As System.Windows.Forms.Label
        Private WithEvents lblBranding As System.Windows.Forms.Label
        Private WithEvents lnkUrl As System.Windows.Forms.LinkLabel
        Private WithEvents btnClose As System.Windows.Forms.Button

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then components.Dispose()
                If picBanner.Image IsNot Nothing Then picBanner.Image.Dispose()
                If picLogo.Image IsNot Nothing Then picLogo.Image.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.picBanner = New System.Windows.Forms.PictureBox()
            Me.picLogo = New System.Windows.Forms.PictureBox()
            Me.lblInfo = New System.Windows.Forms.Label()
            Me.lblBranding = New System.Windows.Forms.Label()
            Me.lnkUrl = New System.Windows.Forms.LinkLabel()
            Me.btnClose = New System.Windows.Forms.Button()
            CType(Me.picBanner, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'picBanner
            '
            Me.picBanner.Location = New System.Drawing.Point(0, 0)
            Me.picBanner.Name = "picBanner"
            Me.picBanner.Size = New System.Drawing.Size(440, 60)
            Me.picBanner.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
            Me.picBanner.TabIndex = 0
            Me.picBanner.TabStop = False
            '
            'picLogo
            '
            Me.picLogo.Location = New System.Drawing.Point(8, 68)
            Me.picLogo.Name = "picLogo"
            Me.picLogo.Size = New System.Drawing.Size(96, 96)
            Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
            Me.picLogo.TabIndex = 1
            Me.picLogo.TabStop = False
            '
            'lblInfo
            '
            Me.lblInfo.Location = New System.Drawing.Point(112, 68)
            Me.lblInfo.Name = "lblInfo"
            Me.lblInfo.Size = New System.Drawing.Size(320, 76)
            Me.lblInfo.TabIndex = 2
            '
            'lblBranding
            '
            Me.lblBranding.Location = New System.Drawing.Point(112, 148)
            Me.lblBranding.Name = "lblBranding"
            Me.lblBranding.Size = New System.Drawing.Size(320, 16)
            Me.lblBranding.TabIndex = 3
            '
            'lnkUrl
            '
            Me.lnkUrl.Location = New System.Drawing.Point(8, 180)
            Me.lnkUrl.Name = "lnkUrl"
            Me.lnkUrl.Size = New System.Drawing.Size(320, 16)
            Me.lnkUrl.TabIndex = 4
            Me.lnkUrl.TabStop = True
            '
            'btnClose
            '
            Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnClose.Location = New System.Drawing.Point(344, 176)
            Me.btnClose.Name = "btnClose"
            Me.btnClose.Size = New System.Drawing.Size(88, 24)
            Me.btnClose.TabIndex = 0
            Me.btnClose.Text = "Close"
            '
            'About
            '
            Me.AcceptButton = Me.btnClose
            Me.CancelButton = Me.btnClose
            Me.ClientSize = New System.Drawing.Size(440, 208)
            Me.Controls.Add(Me.picBanner)
            Me.Controls.Add(Me.picLogo)
            Me.Controls.Add(Me.lblInfo)
            Me.Controls.Add(Me.lblBranding)
            Me.Controls.Add(Me.lnkUrl)
            Me.Controls.Add(Me.btnClose)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "About"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "About"
            CType(Me.picBanner, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
