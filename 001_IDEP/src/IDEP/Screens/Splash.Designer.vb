Namespace IDEP.Screens
    Partial Public Class Splash
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Private WithEvents picLogo As System.Windows.Forms.PictureBox
        Private WithEvents lblVersion As System.Windows.Forms.Label
        Private WithEvents lblInfo As System.Windows.Forms.Label
        Private WithEvents lblInfo2 As System.Windows.Forms.Label
        Private WithEvents prgBar As System.Windows.Forms.ProgressBar
        Private WithEvents btnCancel As System.Windows.Forms.Button

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then components.Dispose()
                If picLogo.Image IsNot Nothing Then picLogo.Image.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.picLogo = New System.Windows.Forms.PictureBox()
            Me.lblVersion = New System.Windows.Forms.Label()
            Me.lblInfo = New System.Windows.Forms.Label()
            Me.lblInfo2 = New System.Windows.Forms.Label()
            Me.prgBar = New System.Windows.Forms.ProgressBar()
            Me.btnCancel = New System.Windows.Forms.Button()
            CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'picLogo
            '
            Me.picLogo.Location = New System.Drawing.Point(0, 0)
            Me.picLogo.Name = "picLogo"
            Me.picLogo.Size = New System.Drawing.Size(400, 200)
            Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
            Me.picLogo.TabIndex = 0
            Me.picLogo.TabStop = False
            '
            'lblVersion
            '
            Me.lblVersion.Location = New System.Drawing.Point(8, 204)
            Me.lblVersion.Name = "lblVersion"
            Me.lblVersion.Size = New System.Drawing.Size(384, 16)
            Me.lblVersion.TabIndex = 1
            '
            'lblInfo
            '
            Me.lblInfo.Location = New System.Drawing.Point(8, 224)
            Me.lblInfo.Name = "lblInfo"
            Me.lblInfo.Size = New System.Drawing.Size(384, 16)
            Me.lblInfo.TabIndex = 2
            '
            'lblInfo2
            '
            Me.lblInfo2.Location = New System.Drawing.Point(8, 244)
            Me.lblInfo2.Name = "lblInfo2"
            Me.lblInfo2.Size = New System.Drawing.Size(384, 16)
            Me.lblInfo2.TabIndex = 3
            '
            'prgBar
            '
            Me.prgBar.Location = New System.Drawing.Point(8, 266)
            Me.prgBar.Name = "prgBar"
            Me.prgBar.Size = New System.Drawing.Size(300, 20)
            Me.prgBar.TabIndex = 4
            Me.prgBar.Visible = False
            '
            'btnCancel
            '
            Me.btnCancel.Location = New System.Drawing.Point(316, 264)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.Size = New System.Drawing.Size(76, 24)
            Me.btnCancel.TabIndex = 5
            Me.btnCancel.Text = "Cancel"
            Me.btnCancel.Visible = False
            '
            'Splash
            '
            Me.BackColor = System.Drawing.Color.White
            Me.ClientSize = New System.Drawing.Size(400, 294)
            Me.Controls.Add(Me.picLogo)
            Me.Controls.Add(Me.lblVersion)
            Me.Controls.Add(Me.lblInfo)
            Me.Controls.Add(Me.lblInfo2)
            Me.Controls.Add(Me.prgBar)
            Me.Controls.Add(Me.btnCancel)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.ControlBox = False
            Me.Name = "Splash"
            Me.ShowInTaskbar = True
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Splash"
            CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
