Namespace IDEP.Views
Partial Class Login
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not _fontCn8Languages Is Nothing Then
                _fontCn8Languages.Dispose()
                _fontCn8Languages = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Login))
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.grpMemberStates = New Gui.Controls.GroupBox()
        Me.grpLanguages = New Gui.Controls.GroupBox()
        Me.grpUserPas = New Gui.Controls.GroupBox()
        Me.optCn8 = New Gui.Controls.FlatRadioButton()
        Me.optIdep = New Gui.Controls.FlatRadioButton()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.btnCancel = New Gui.Controls.FlatButton()
        Me.btnOk = New Gui.Controls.FlatButton()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.grpLogo = New Gui.Controls.GroupBox()
        Me.imgCopyRight = New System.Windows.Forms.PictureBox()
        Me.lnkCnaUrl = New System.Windows.Forms.LinkLabel()
        Me._toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlMain.SuspendLayout()
        Me.grpUserPas.SuspendLayout()
        Me.grpLogo.SuspendLayout()
        CType(Me.imgCopyRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.grpMemberStates)
        Me.pnlMain.Controls.Add(Me.grpLanguages)
        Me.pnlMain.Controls.Add(Me.grpUserPas)
        Me.pnlMain.Controls.Add(Me.grpLogo)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(1, 0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(744, 408)
        Me.pnlMain.TabIndex = 0
        '
        'grpMemberStates
        '
        Me.grpMemberStates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpMemberStates.Location = New System.Drawing.Point(5, 5)
        Me.grpMemberStates.Name = "grpMemberStates"
        Me.grpMemberStates.Size = New System.Drawing.Size(360, 95)
        Me.grpMemberStates.TabIndex = 0
        Me.grpMemberStates.TabStop = False
        '
        'grpLanguages
        '
        Me.grpLanguages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpLanguages.Location = New System.Drawing.Point(373, 5)
        Me.grpLanguages.Name = "grpLanguages"
        Me.grpLanguages.Size = New System.Drawing.Size(363, 95)
        Me.grpLanguages.TabIndex = 1
        Me.grpLanguages.TabStop = False
        '
        'grpUserPas
        '
        Me.grpUserPas.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpUserPas.Controls.Add(Me.optCn8)
        Me.grpUserPas.Controls.Add(Me.optIdep)
        Me.grpUserPas.Controls.Add(Me.lblUserName)
        Me.grpUserPas.Controls.Add(Me.txtUsername)
        Me.grpUserPas.Controls.Add(Me.btnCancel)
        Me.grpUserPas.Controls.Add(Me.btnOk)
        Me.grpUserPas.Controls.Add(Me.txtPassword)
        Me.grpUserPas.Controls.Add(Me.lblPassword)
        Me.grpUserPas.Location = New System.Drawing.Point(5, 100)
        Me.grpUserPas.Name = "grpUserPas"
        Me.grpUserPas.Size = New System.Drawing.Size(242, 300)
        Me.grpUserPas.TabIndex = 2
        Me.grpUserPas.TabStop = False
        '
        'optCn8
        '
        Me.optCn8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optCn8.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optCn8.Location = New System.Drawing.Point(10, 32)
        Me.optCn8.Name = "optCn8"
        Me.optCn8.Size = New System.Drawing.Size(176, 24)
        Me.optCn8.TabIndex = 1
        Me.optCn8.Text = "CN8"
        '
        'optIdep
        '
        Me.optIdep.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optIdep.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optIdep.Location = New System.Drawing.Point(10, 56)
        Me.optIdep.Name = "optIdep"
        Me.optIdep.Size = New System.Drawing.Size(176, 24)
        Me.optIdep.TabIndex = 0
        Me.optIdep.Text = "IDEP"
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserName.Location = New System.Drawing.Point(24, 97)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(42, 17)
        Me.lblUserName.TabIndex = 5
        Me.lblUserName.Text = "User:"
        '
        'txtUsername
        '
        Me.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsername.Location = New System.Drawing.Point(24, 123)
        Me.txtUsername.MaxLength = 8
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(144, 23)
        Me.txtUsername.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(121, 256)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(111, 26)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'btnOk
        '
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOk.Location = New System.Drawing.Point(7, 256)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(105, 26)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Text = "OK"
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(24, 198)
        Me.txtPassword.MaxLength = 8
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(144, 23)
        Me.txtPassword.TabIndex = 1
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPassword.Location = New System.Drawing.Point(24, 172)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(73, 17)
        Me.lblPassword.TabIndex = 5
        Me.lblPassword.Text = "Password:"
        '
        'grpLogo
        '
        Me.grpLogo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpLogo.Controls.Add(Me.imgCopyRight)
        Me.grpLogo.Controls.Add(Me.lnkCnaUrl)
        Me.grpLogo.Location = New System.Drawing.Point(254, 100)
        Me.grpLogo.Name = "grpLogo"
        Me.grpLogo.Size = New System.Drawing.Size(482, 300)
        Me.grpLogo.TabIndex = 3
        Me.grpLogo.TabStop = False
        '
        'imgCopyRight
        '
        Me.imgCopyRight.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imgCopyRight.BackColor = System.Drawing.SystemColors.Control
        Me.imgCopyRight.Location = New System.Drawing.Point(5, 10)
        Me.imgCopyRight.Name = "imgCopyRight"
        Me.imgCopyRight.Size = New System.Drawing.Size(470, 251)
        Me.imgCopyRight.TabIndex = 1
        Me.imgCopyRight.TabStop = False
        '
        'lnkCnaUrl
        '
        Me.lnkCnaUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkCnaUrl.AutoSize = True
        Me.lnkCnaUrl.Location = New System.Drawing.Point(8, 273)
        Me.lnkCnaUrl.Name = "lnkCnaUrl"
        Me.lnkCnaUrl.Size = New System.Drawing.Size(29, 13)
        Me.lnkCnaUrl.TabIndex = 0
        Me.lnkCnaUrl.TabStop = True
        Me.lnkCnaUrl.Text = "CNA"
        Me.lnkCnaUrl.Visible = False
        '
        'Login
        '
        Me.AcceptButton = Me.btnOk
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(746, 408)
        Me.Controls.Add(Me.pnlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(750, 432)
        Me.Name = "Login"
        Me.Padding = New System.Windows.Forms.Padding(1, 0, 1, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login"
        Me.pnlMain.ResumeLayout(False)
        Me.grpUserPas.ResumeLayout(False)
        Me.grpUserPas.PerformLayout()
        Me.grpLogo.ResumeLayout(False)
        Me.grpLogo.PerformLayout()
        CType(Me.imgCopyRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlMain As System.Windows.Forms.Panel
    Private WithEvents grpMemberStates As Gui.Controls.GroupBox
    Private WithEvents grpLanguages As Gui.Controls.GroupBox
    Private WithEvents grpUserPas As Gui.Controls.GroupBox
    Private WithEvents lblUserName As System.Windows.Forms.Label
    Private WithEvents txtUsername As System.Windows.Forms.TextBox
    Private WithEvents btnCancel As Gui.Controls.FlatButton
    Private WithEvents btnOk As Gui.Controls.FlatButton
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents lblPassword As System.Windows.Forms.Label
    Private WithEvents grpLogo As Gui.Controls.GroupBox
    Private WithEvents lnkCnaUrl As System.Windows.Forms.LinkLabel
    Private WithEvents _toolTip As System.Windows.Forms.ToolTip
    Private WithEvents optIdep As Gui.Controls.FlatRadioButton
    Private WithEvents optCn8 As Gui.Controls.FlatRadioButton
    Private WithEvents imgCopyRight As System.Windows.Forms.PictureBox
End Class
End Namespace
