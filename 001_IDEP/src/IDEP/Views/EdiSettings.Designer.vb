Option Strict On
Option Explicit On
Option Infer Off

Namespace IDEP.Views
Partial Class EdiSettings
	Inherits ViewX.ManagedForm

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
			If Not _settingsRecord Is Nothing Then
				_settingsRecord.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private WithEvents tpgEmailSettings As System.Windows.Forms.TabPage
	Private WithEvents tpgFtpSettings As System.Windows.Forms.TabPage
	Private WithEvents tpgModemSetup As System.Windows.Forms.TabPage
	Private WithEvents tabEdiSettings As System.Windows.Forms.TabControl
	Private WithEvents btnModemSetup As Gui.Controls.FlatButton
	Private WithEvents btnFtpDefaults As Gui.Controls.FlatButton
	Private WithEvents fldFtpPortNumber As EntryControls.NumberEntry
	Private WithEvents fldFtpServer As EntryControls.TextEntry
	Private WithEvents fldFtpPassword As EntryControls.TextEntry
	Private WithEvents fldFtpUsername As EntryControls.TextEntry
	Private WithEvents chkFtpWithDun As Gui.Controls.FlatCheckBox
	Private WithEvents chkFtpLogging As Gui.Controls.FlatCheckBox
	Private WithEvents chkFtpBatch As Gui.Controls.FlatCheckBox
	Private WithEvents chkFtpProxyWithLogin As Gui.Controls.FlatCheckBox
	Private WithEvents btnEmailDefaults As Gui.Controls.FlatButton
	Private WithEvents lblInfo As System.Windows.Forms.Label
	Private WithEvents chkEmailWithDun As Gui.Controls.FlatCheckBox
	Private WithEvents chkEmailLogging As Gui.Controls.FlatCheckBox
	Private WithEvents chkEmailProxyWithLogin As Gui.Controls.FlatCheckBox
	Private WithEvents lblMailSystem As System.Windows.Forms.Label
	Private WithEvents chkAutoEmail As Gui.Controls.FlatCheckBox
	Private WithEvents grpAddressing As System.Windows.Forms.GroupBox
	Private WithEvents fldMessage As EntryControls.TextEntry
	Private WithEvents fldSubject As EntryControls.TextEntry
	Private WithEvents fldEmailAddress As EntryControls.TextEntry
	Private WithEvents pnlAdvanced As System.Windows.Forms.Panel
	Private WithEvents grpRadio As System.Windows.Forms.GroupBox
	Private WithEvents optSmtp As Gui.Controls.FlatRadioButton
	Private WithEvents optMapi As Gui.Controls.FlatRadioButton
	Private WithEvents optOffice365 As Gui.Controls.FlatRadioButton
	Private WithEvents optOutlook As Gui.Controls.FlatRadioButton
	Private WithEvents optGmail As Gui.Controls.FlatRadioButton
	Private WithEvents chkForceLogin As Gui.Controls.FlatCheckBox
	Private WithEvents grpSMTPFields As System.Windows.Forms.GroupBox
	Private WithEvents fldDisplayName As EntryControls.TextEntry
	Private WithEvents fldEmailServer As EntryControls.TextEntry
	Private WithEvents fldEmailPortNumber As EntryControls.NumberEntry
	Private WithEvents grpAuthentication As System.Windows.Forms.GroupBox
	Private WithEvents lnkAppPassword As System.Windows.Forms.LinkLabel
	Private WithEvents fldEmailUsername As EntryControls.TextEntry
	Private WithEvents fldEmailPassword As EntryControls.TextEntry
	Private WithEvents pnlBasicSettings As System.Windows.Forms.Panel
	Private WithEvents chkAuthentication As Gui.Controls.FlatCheckBox
	Private WithEvents fldFromEmail As EntryControls.TextEntry
	Private WithEvents pnlFtpSettings As System.Windows.Forms.Panel
	Private WithEvents tpgProxy As System.Windows.Forms.TabPage
	Private WithEvents fldProxyDomain As EntryControls.TextEntry
	Private WithEvents fldProxyPassword As EntryControls.TextEntry
	Private WithEvents fldProxyUsername As EntryControls.TextEntry
	Private WithEvents fldProxyAddress As EntryControls.TextEntry
	Private WithEvents pnlProxyAddress As System.Windows.Forms.Panel
	Private WithEvents btnDefaultProxy As Gui.Controls.FlatButton
	Private WithEvents tpgPostSettings As System.Windows.Forms.TabPage
	Private WithEvents fldPostUsername As EntryControls.TextEntry
	Private WithEvents fldPostPassword As EntryControls.TextEntry
	Private WithEvents chkPostLogging As Gui.Controls.FlatCheckBox
	Private WithEvents lnkPOST_URL As System.Windows.Forms.LinkLabel

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.tabEdiSettings = New System.Windows.Forms.TabControl()
		Me.tpgEmailSettings = New System.Windows.Forms.TabPage()
		Me.chkAutoEmail = New Gui.Controls.FlatCheckBox()
		Me.pnlBasicSettings = New System.Windows.Forms.Panel()
		Me.lblMailSystem = New System.Windows.Forms.Label()
		Me.grpAddressing = New System.Windows.Forms.GroupBox()
		Me.fldEmailAddress = New EntryControls.TextEntry()
		Me.fldSubject = New EntryControls.TextEntry()
		Me.fldMessage = New EntryControls.TextEntry()
		Me.chkEmailLogging = New Gui.Controls.FlatCheckBox()
		Me.chkEmailProxyWithLogin = New Gui.Controls.FlatCheckBox()
		Me.chkEmailWithDun = New Gui.Controls.FlatCheckBox()
		Me.btnEmailDefaults = New Gui.Controls.FlatButton()
		Me.lblInfo = New System.Windows.Forms.Label()
		Me.pnlAdvanced = New System.Windows.Forms.Panel()
		Me.grpRadio = New System.Windows.Forms.GroupBox()
		Me.optSmtp = New Gui.Controls.FlatRadioButton()
		Me.optMapi = New Gui.Controls.FlatRadioButton()
		Me.optOffice365 = New Gui.Controls.FlatRadioButton()
		Me.optOutlook = New Gui.Controls.FlatRadioButton()
		Me.optGmail = New Gui.Controls.FlatRadioButton()
		Me.chkForceLogin = New Gui.Controls.FlatCheckBox()
		Me.chkAuthentication = New Gui.Controls.FlatCheckBox()
		Me.grpSMTPFields = New System.Windows.Forms.GroupBox()
		Me.fldFromEmail = New EntryControls.TextEntry()
		Me.fldDisplayName = New EntryControls.TextEntry()
		Me.fldEmailServer = New EntryControls.TextEntry()
		Me.fldEmailPortNumber = New EntryControls.NumberEntry()
		Me.grpAuthentication = New System.Windows.Forms.GroupBox()
		Me.lnkAppPassword = New System.Windows.Forms.LinkLabel()
		Me.fldEmailUsername = New EntryControls.TextEntry()
		Me.fldEmailPassword = New EntryControls.TextEntry()
		Me.tpgModemSetup = New System.Windows.Forms.TabPage()
		Me.btnModemSetup = New Gui.Controls.FlatButton()
		Me.tpgFtpSettings = New System.Windows.Forms.TabPage()
		Me.pnlFtpSettings = New System.Windows.Forms.Panel()
		Me.fldFtpUsername = New EntryControls.TextEntry()
		Me.fldFtpPassword = New EntryControls.TextEntry()
		Me.fldFtpServer = New EntryControls.TextEntry()
		Me.fldFtpPortNumber = New EntryControls.NumberEntry()
		Me.chkFtpLogging = New Gui.Controls.FlatCheckBox()
		Me.chkFtpBatch = New Gui.Controls.FlatCheckBox()
		Me.chkFtpProxyWithLogin = New Gui.Controls.FlatCheckBox()
		Me.chkFtpWithDun = New Gui.Controls.FlatCheckBox()
		Me.btnFtpDefaults = New Gui.Controls.FlatButton()
		Me.tpgPostSettings = New System.Windows.Forms.TabPage()
		Me.lnkPOST_URL = New System.Windows.Forms.LinkLabel()
		Me.fldPostUsername = New EntryControls.TextEntry()
		Me.fldPostPassword = New EntryControls.TextEntry()
		Me.chkPostLogging = New Gui.Controls.FlatCheckBox()
		Me.tpgProxy = New System.Windows.Forms.TabPage()
		Me.pnlProxyAddress = New System.Windows.Forms.Panel()
		Me.fldProxyAddress = New EntryControls.TextEntry()
		Me.btnDefaultProxy = New Gui.Controls.FlatButton()
		Me.fldProxyUsername = New EntryControls.TextEntry()
		Me.fldProxyPassword = New EntryControls.TextEntry()
		Me.fldProxyDomain = New EntryControls.TextEntry()
		Me.PanelContents.SuspendLayout()
		Me.tabEdiSettings.SuspendLayout()
		Me.tpgEmailSettings.SuspendLayout()
		Me.pnlBasicSettings.SuspendLayout()
		Me.grpAddressing.SuspendLayout()
		Me.pnlAdvanced.SuspendLayout()
		Me.grpRadio.SuspendLayout()
		Me.grpSMTPFields.SuspendLayout()
		Me.grpAuthentication.SuspendLayout()
		Me.tpgModemSetup.SuspendLayout()
		Me.tpgFtpSettings.SuspendLayout()
		Me.pnlFtpSettings.SuspendLayout()
		Me.tpgPostSettings.SuspendLayout()
		Me.tpgProxy.SuspendLayout()
		Me.pnlProxyAddress.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupButtons
		'
		Me.GroupButtons.Location = New System.Drawing.Point(1, 460)
		Me.GroupButtons.Size = New System.Drawing.Size(734, 52)
		'
		'GroupTop
		'
		Me.GroupTop.Size = New System.Drawing.Size(734, 56)
		'
		'PanelContents
		'
		Me.PanelContents.Controls.Add(Me.tabEdiSettings)
		Me.PanelContents.Size = New System.Drawing.Size(734, 404)
		'
		'tabEdiSettings
		'
		Me.tabEdiSettings.Controls.Add(Me.tpgEmailSettings)
		Me.tabEdiSettings.Controls.Add(Me.tpgModemSetup)
		Me.tabEdiSettings.Controls.Add(Me.tpgFtpSettings)
		Me.tabEdiSettings.Controls.Add(Me.tpgPostSettings)
		Me.tabEdiSettings.Controls.Add(Me.tpgProxy)
		Me.tabEdiSettings.Location = New System.Drawing.Point(8, 8)
		Me.tabEdiSettings.Name = "tabEdiSettings"
		Me.tabEdiSettings.SelectedIndex = 0
		Me.tabEdiSettings.Size = New System.Drawing.Size(736, 456)
		Me.tabEdiSettings.TabIndex = 0
		'
		'tpgEmailSettings
		'
		Me.tpgEmailSettings.Controls.Add(Me.chkAutoEmail)
		Me.tpgEmailSettings.Controls.Add(Me.pnlBasicSettings)
		Me.tpgEmailSettings.Controls.Add(Me.pnlAdvanced)
		Me.tpgEmailSettings.Location = New System.Drawing.Point(4, 29)
		Me.tpgEmailSettings.Name = "tpgEmailSettings"
		Me.tpgEmailSettings.Size = New System.Drawing.Size(728, 423)
		Me.tpgEmailSettings.TabIndex = 2
		Me.tpgEmailSettings.Text = "EmailSettings"
		'
		'chkAutoEmail
		'
		Me.chkAutoEmail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkAutoEmail.Location = New System.Drawing.Point(16, 8)
		Me.chkAutoEmail.Name = "chkAutoEmail"
		Me.chkAutoEmail.Size = New System.Drawing.Size(280, 24)
		Me.chkAutoEmail.TabIndex = 11
		Me.chkAutoEmail.Text = "AutoEmail"
		'
		'pnlBasicSettings
		'
		Me.pnlBasicSettings.Controls.Add(Me.lblMailSystem)
		Me.pnlBasicSettings.Controls.Add(Me.grpAddressing)
		Me.pnlBasicSettings.Controls.Add(Me.chkEmailLogging)
		Me.pnlBasicSettings.Controls.Add(Me.chkEmailProxyWithLogin)
		Me.pnlBasicSettings.Controls.Add(Me.chkEmailWithDun)
		Me.pnlBasicSettings.Controls.Add(Me.btnEmailDefaults)
		Me.pnlBasicSettings.Controls.Add(Me.lblInfo)
		Me.pnlBasicSettings.Location = New System.Drawing.Point(16, 32)
		Me.pnlBasicSettings.Name = "pnlBasicSettings"
		Me.pnlBasicSettings.Size = New System.Drawing.Size(360, 352)
		Me.pnlBasicSettings.TabIndex = 22
		'
		'lblMailSystem
		'
		Me.lblMailSystem.AutoSize = True
		Me.lblMailSystem.Location = New System.Drawing.Point(16, 8)
		Me.lblMailSystem.Name = "lblMailSystem"
		Me.lblMailSystem.Size = New System.Drawing.Size(94, 20)
		Me.lblMailSystem.TabIndex = 10
		Me.lblMailSystem.Text = "Mail System"
		'
		'grpAddressing
		'
		Me.grpAddressing.Controls.Add(Me.fldEmailAddress)
		Me.grpAddressing.Controls.Add(Me.fldSubject)
		Me.grpAddressing.Controls.Add(Me.fldMessage)
		Me.grpAddressing.Location = New System.Drawing.Point(0, 40)
		Me.grpAddressing.Name = "grpAddressing"
		Me.grpAddressing.Size = New System.Drawing.Size(360, 152)
		Me.grpAddressing.TabIndex = 17
		Me.grpAddressing.TabStop = False
		'
		'fldEmailAddress
		'
		Me.fldEmailAddress.AutoEllipsis = True
		Me.fldEmailAddress.CaptionWidth = 150
		Me.fldEmailAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldEmailAddress.DropDownButton = False
		Me.fldEmailAddress.Field = Nothing
		Me.fldEmailAddress.Location = New System.Drawing.Point(8, 16)
		Me.fldEmailAddress.Multiline = False
		Me.fldEmailAddress.Name = "fldEmailAddress"
		Me.fldEmailAddress.Size = New System.Drawing.Size(344, 24)
		Me.fldEmailAddress.TabIndex = 15
		Me.fldEmailAddress.Text = "EmailAddress"
		Me.fldEmailAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldSubject
		'
		Me.fldSubject.AutoEllipsis = True
		Me.fldSubject.CaptionWidth = 150
		Me.fldSubject.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldSubject.DropDownButton = False
		Me.fldSubject.Field = Nothing
		Me.fldSubject.Location = New System.Drawing.Point(8, 48)
		Me.fldSubject.Multiline = False
		Me.fldSubject.Name = "fldSubject"
		Me.fldSubject.Size = New System.Drawing.Size(344, 24)
		Me.fldSubject.TabIndex = 16
		Me.fldSubject.Text = "Subject"
		Me.fldSubject.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldMessage
		'
		Me.fldMessage.AutoEllipsis = True
		Me.fldMessage.CaptionWidth = 0
		Me.fldMessage.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldMessage.DropDownButton = False
		Me.fldMessage.Field = Nothing
		Me.fldMessage.Location = New System.Drawing.Point(8, 80)
		Me.fldMessage.Multiline = True
		Me.fldMessage.Name = "fldMessage"
		Me.fldMessage.Size = New System.Drawing.Size(344, 64)
		Me.fldMessage.TabIndex = 17
		Me.fldMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'chkEmailLogging
		'
		Me.chkEmailLogging.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkEmailLogging.Location = New System.Drawing.Point(24, 200)
		Me.chkEmailLogging.Name = "chkEmailLogging"
		Me.chkEmailLogging.Size = New System.Drawing.Size(280, 24)
		Me.chkEmailLogging.TabIndex = 5
		Me.chkEmailLogging.Text = "Logging"
		'
		'chkEmailProxyWithLogin
		'
		Me.chkEmailProxyWithLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkEmailProxyWithLogin.Location = New System.Drawing.Point(24, 232)
		Me.chkEmailProxyWithLogin.Name = "chkEmailProxyWithLogin"
		Me.chkEmailProxyWithLogin.Size = New System.Drawing.Size(280, 24)
		Me.chkEmailProxyWithLogin.TabIndex = 6
		Me.chkEmailProxyWithLogin.Text = "ProxyWithLogin"
		'
		'chkEmailWithDun
		'
		Me.chkEmailWithDun.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkEmailWithDun.Location = New System.Drawing.Point(8, 256)
		Me.chkEmailWithDun.Name = "chkEmailWithDun"
		Me.chkEmailWithDun.Size = New System.Drawing.Size(344, 24)
		Me.chkEmailWithDun.TabIndex = 7
		Me.chkEmailWithDun.Text = "WithDun"
		'
		'btnEmailDefaults
		'
		Me.btnEmailDefaults.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnEmailDefaults.Location = New System.Drawing.Point(24, 288)
		Me.btnEmailDefaults.Name = "btnEmailDefaults"
		Me.btnEmailDefaults.Size = New System.Drawing.Size(96, 26)
		Me.btnEmailDefaults.TabIndex = 4
		Me.btnEmailDefaults.Text = "Defaults"
		'
		'lblInfo
		'
		Me.lblInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblInfo.ForeColor = System.Drawing.Color.Maroon
		Me.lblInfo.Location = New System.Drawing.Point(0, 125)
		Me.lblInfo.Margin = New System.Windows.Forms.Padding(3, 10, 3, 0)
		Me.lblInfo.Name = "lblInfo"
		Me.lblInfo.Padding = New System.Windows.Forms.Padding(10)
		Me.lblInfo.Size = New System.Drawing.Size(360, 227)
		Me.lblInfo.TabIndex = 10
		Me.lblInfo.Text = "INFO"
		'
		'pnlAdvanced
		'
		Me.pnlAdvanced.Controls.Add(Me.grpRadio)
		Me.pnlAdvanced.Controls.Add(Me.grpSMTPFields)
		Me.pnlAdvanced.Controls.Add(Me.grpAuthentication)
		Me.pnlAdvanced.Location = New System.Drawing.Point(384, 16)
		Me.pnlAdvanced.Name = "pnlAdvanced"
		Me.pnlAdvanced.Size = New System.Drawing.Size(360, 384)
		Me.pnlAdvanced.TabIndex = 21
		'
		'grpRadio
		'
		Me.grpRadio.Controls.Add(Me.optSmtp)
		Me.grpRadio.Controls.Add(Me.optMapi)
		Me.grpRadio.Controls.Add(Me.optOffice365)
		Me.grpRadio.Controls.Add(Me.optOutlook)
		Me.grpRadio.Controls.Add(Me.optGmail)
		Me.grpRadio.Controls.Add(Me.chkForceLogin)
		Me.grpRadio.Controls.Add(Me.chkAuthentication)
		Me.grpRadio.Location = New System.Drawing.Point(0, 0)
		Me.grpRadio.Name = "grpRadio"
		Me.grpRadio.Size = New System.Drawing.Size(360, 152)
		Me.grpRadio.TabIndex = 21
		Me.grpRadio.TabStop = False
		'
		'optSmtp
		'
		Me.optSmtp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optSmtp.Location = New System.Drawing.Point(8, 40)
		Me.optSmtp.Name = "optSmtp"
		Me.optSmtp.Size = New System.Drawing.Size(232, 24)
		Me.optSmtp.TabIndex = 2
		Me.optSmtp.Text = "SMTP"
		'
		'optMapi
		'
		Me.optMapi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optMapi.Location = New System.Drawing.Point(8, 16)
		Me.optMapi.Name = "optMapi"
		Me.optMapi.Size = New System.Drawing.Size(232, 24)
		Me.optMapi.TabIndex = 1
		Me.optMapi.Text = "MAPI"
		'
		'optOffice365
		'
		Me.optOffice365.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optOffice365.Location = New System.Drawing.Point(8, 16)
		Me.optOffice365.Name = "optOffice365"
		Me.optOffice365.Size = New System.Drawing.Size(232, 24)
		Me.optOffice365.TabIndex = 2
		Me.optOffice365.Text = "OFFICE365"
		'
		'optOutlook
		'
		Me.optOutlook.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optOutlook.Location = New System.Drawing.Point(8, 16)
		Me.optOutlook.Name = "optOutlook"
		Me.optOutlook.Size = New System.Drawing.Size(232, 24)
		Me.optOutlook.TabIndex = 4
		Me.optOutlook.Text = "OUTLOOK"
		'
		'optGmail
		'
		Me.optGmail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optGmail.Location = New System.Drawing.Point(8, 16)
		Me.optGmail.Name = "optGmail"
		Me.optGmail.Size = New System.Drawing.Size(232, 24)
		Me.optGmail.TabIndex = 5
		Me.optGmail.Text = "GMAIL"
		'
		'chkForceLogin
		'
		Me.chkForceLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkForceLogin.Location = New System.Drawing.Point(16, 72)
		Me.chkForceLogin.Name = "chkForceLogin"
		Me.chkForceLogin.Size = New System.Drawing.Size(344, 24)
		Me.chkForceLogin.TabIndex = 20
		Me.chkForceLogin.Text = "ForceLogin"
		'
		'chkAuthentication
		'
		Me.chkAuthentication.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkAuthentication.Location = New System.Drawing.Point(16, 104)
		Me.chkAuthentication.Name = "chkAuthentication"
		Me.chkAuthentication.Size = New System.Drawing.Size(344, 24)
		Me.chkAuthentication.TabIndex = 21
		Me.chkAuthentication.Text = "Authentication"
		'
		'grpSMTPFields
		'
		Me.grpSMTPFields.Controls.Add(Me.fldFromEmail)
		Me.grpSMTPFields.Controls.Add(Me.fldDisplayName)
		Me.grpSMTPFields.Controls.Add(Me.fldEmailServer)
		Me.grpSMTPFields.Controls.Add(Me.fldEmailPortNumber)
		Me.grpSMTPFields.Location = New System.Drawing.Point(0, 240)
		Me.grpSMTPFields.Margin = New System.Windows.Forms.Padding(3, 10, 3, 3)
		Me.grpSMTPFields.Name = "grpSMTPFields"
		Me.grpSMTPFields.Size = New System.Drawing.Size(360, 144)
		Me.grpSMTPFields.TabIndex = 22
		Me.grpSMTPFields.TabStop = False
		'
		'fldFromEmail
		'
		Me.fldFromEmail.AutoEllipsis = True
		Me.fldFromEmail.CaptionWidth = 150
		Me.fldFromEmail.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldFromEmail.DropDownButton = False
		Me.fldFromEmail.Field = Nothing
		Me.fldFromEmail.Location = New System.Drawing.Point(8, 8)
		Me.fldFromEmail.Multiline = False
		Me.fldFromEmail.Name = "fldFromEmail"
		Me.fldFromEmail.Size = New System.Drawing.Size(344, 24)
		Me.fldFromEmail.TabIndex = 19
		Me.fldFromEmail.Text = "FromEmail"
		Me.fldFromEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldDisplayName
		'
		Me.fldDisplayName.AutoEllipsis = True
		Me.fldDisplayName.CaptionWidth = 150
		Me.fldDisplayName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldDisplayName.DropDownButton = False
		Me.fldDisplayName.Field = Nothing
		Me.fldDisplayName.Location = New System.Drawing.Point(8, 40)
		Me.fldDisplayName.Multiline = False
		Me.fldDisplayName.Name = "fldDisplayName"
		Me.fldDisplayName.Size = New System.Drawing.Size(344, 24)
		Me.fldDisplayName.TabIndex = 20
		Me.fldDisplayName.Text = "DisplayName"
		Me.fldDisplayName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldEmailServer
		'
		Me.fldEmailServer.AutoEllipsis = True
		Me.fldEmailServer.CaptionWidth = 150
		Me.fldEmailServer.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldEmailServer.DropDownButton = False
		Me.fldEmailServer.Field = Nothing
		Me.fldEmailServer.Location = New System.Drawing.Point(8, 72)
		Me.fldEmailServer.Multiline = False
		Me.fldEmailServer.Name = "fldEmailServer"
		Me.fldEmailServer.Size = New System.Drawing.Size(344, 24)
		Me.fldEmailServer.TabIndex = 17
		Me.fldEmailServer.Text = "Server"
		Me.fldEmailServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldEmailPortNumber
		'
		Me.fldEmailPortNumber.AutoEllipsis = True
		Me.fldEmailPortNumber.CaptionWidth = 150
		Me.fldEmailPortNumber.DropDownButton = False
		Me.fldEmailPortNumber.Field = Nothing
		Me.fldEmailPortNumber.Location = New System.Drawing.Point(8, 96)
		Me.fldEmailPortNumber.Name = "fldEmailPortNumber"
		Me.fldEmailPortNumber.Size = New System.Drawing.Size(184, 24)
		Me.fldEmailPortNumber.TabIndex = 18
		Me.fldEmailPortNumber.Text = "PortNumber"
		Me.fldEmailPortNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'grpAuthentication
		'
		Me.grpAuthentication.Controls.Add(Me.lnkAppPassword)
		Me.grpAuthentication.Controls.Add(Me.fldEmailUsername)
		Me.grpAuthentication.Controls.Add(Me.fldEmailPassword)
		Me.grpAuthentication.Location = New System.Drawing.Point(0, 160)
		Me.grpAuthentication.Margin = New System.Windows.Forms.Padding(3, 10, 3, 3)
		Me.grpAuthentication.Name = "grpAuthentication"
		Me.grpAuthentication.Size = New System.Drawing.Size(360, 80)
		Me.grpAuthentication.TabIndex = 23
		Me.grpAuthentication.TabStop = False
		'
		'lnkAppPassword
		'
		Me.lnkAppPassword.AutoSize = True
		Me.lnkAppPassword.Location = New System.Drawing.Point(8, 20)
		Me.lnkAppPassword.Name = "lnkAppPassword"
		Me.lnkAppPassword.Size = New System.Drawing.Size(138, 20)
		Me.lnkAppPassword.TabIndex = 1
		Me.lnkAppPassword.TabStop = True
		Me.lnkAppPassword.Text = "APP PASSOWRD"
		'
		'fldEmailUsername
		'
		Me.fldEmailUsername.AutoEllipsis = True
		Me.fldEmailUsername.CaptionWidth = 150
		Me.fldEmailUsername.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldEmailUsername.DropDownButton = False
		Me.fldEmailUsername.Field = Nothing
		Me.fldEmailUsername.Location = New System.Drawing.Point(8, 16)
		Me.fldEmailUsername.Multiline = False
		Me.fldEmailUsername.Name = "fldEmailUsername"
		Me.fldEmailUsername.Size = New System.Drawing.Size(344, 24)
		Me.fldEmailUsername.TabIndex = 2
		Me.fldEmailUsername.Text = "Username"
		Me.fldEmailUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldEmailPassword
		'
		Me.fldEmailPassword.AutoEllipsis = True
		Me.fldEmailPassword.CaptionWidth = 150
		Me.fldEmailPassword.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldEmailPassword.DropDownButton = False
		Me.fldEmailPassword.Field = Nothing
		Me.fldEmailPassword.Location = New System.Drawing.Point(8, 48)
		Me.fldEmailPassword.Multiline = False
		Me.fldEmailPassword.Name = "fldEmailPassword"
		Me.fldEmailPassword.Size = New System.Drawing.Size(344, 24)
		Me.fldEmailPassword.TabIndex = 3
		Me.fldEmailPassword.Text = "Password"
		Me.fldEmailPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'tpgModemSetup
		'
		Me.tpgModemSetup.Controls.Add(Me.btnModemSetup)
		Me.tpgModemSetup.Location = New System.Drawing.Point(4, 29)
		Me.tpgModemSetup.Name = "tpgModemSetup"
		Me.tpgModemSetup.Size = New System.Drawing.Size(728, 423)
		Me.tpgModemSetup.TabIndex = 0
		Me.tpgModemSetup.Text = "ModemSetup"
		'
		'btnModemSetup
		'
		Me.btnModemSetup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnModemSetup.Location = New System.Drawing.Point(16, 16)
		Me.btnModemSetup.Name = "btnModemSetup"
		Me.btnModemSetup.Size = New System.Drawing.Size(96, 26)
		Me.btnModemSetup.TabIndex = 0
		Me.btnModemSetup.Text = "ModemSetup"
		'
		'tpgFtpSettings
		'
		Me.tpgFtpSettings.Controls.Add(Me.pnlFtpSettings)
		Me.tpgFtpSettings.Location = New System.Drawing.Point(4, 29)
		Me.tpgFtpSettings.Name = "tpgFtpSettings"
		Me.tpgFtpSettings.Size = New System.Drawing.Size(728, 423)
		Me.tpgFtpSettings.TabIndex = 1
		Me.tpgFtpSettings.Text = "FtpSettings"
		'
		'pnlFtpSettings
		'
		Me.pnlFtpSettings.Controls.Add(Me.fldFtpUsername)
		Me.pnlFtpSettings.Controls.Add(Me.fldFtpPassword)
		Me.pnlFtpSettings.Controls.Add(Me.fldFtpServer)
		Me.pnlFtpSettings.Controls.Add(Me.fldFtpPortNumber)
		Me.pnlFtpSettings.Controls.Add(Me.chkFtpLogging)
		Me.pnlFtpSettings.Controls.Add(Me.chkFtpBatch)
		Me.pnlFtpSettings.Controls.Add(Me.chkFtpProxyWithLogin)
		Me.pnlFtpSettings.Controls.Add(Me.chkFtpWithDun)
		Me.pnlFtpSettings.Controls.Add(Me.btnFtpDefaults)
		Me.pnlFtpSettings.Location = New System.Drawing.Point(16, 8)
		Me.pnlFtpSettings.Name = "pnlFtpSettings"
		Me.pnlFtpSettings.Size = New System.Drawing.Size(376, 296)
		Me.pnlFtpSettings.TabIndex = 8
		'
		'fldFtpUsername
		'
		Me.fldFtpUsername.AutoEllipsis = True
		Me.fldFtpUsername.CaptionWidth = 150
		Me.fldFtpUsername.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldFtpUsername.DropDownButton = False
		Me.fldFtpUsername.Field = Nothing
		Me.fldFtpUsername.Location = New System.Drawing.Point(24, 16)
		Me.fldFtpUsername.Multiline = False
		Me.fldFtpUsername.Name = "fldFtpUsername"
		Me.fldFtpUsername.Size = New System.Drawing.Size(300, 24)
		Me.fldFtpUsername.TabIndex = 0
		Me.fldFtpUsername.Text = "Username"
		Me.fldFtpUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldFtpPassword
		'
		Me.fldFtpPassword.AutoEllipsis = True
		Me.fldFtpPassword.CaptionWidth = 150
		Me.fldFtpPassword.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldFtpPassword.DropDownButton = False
		Me.fldFtpPassword.Field = Nothing
		Me.fldFtpPassword.Location = New System.Drawing.Point(32, 48)
		Me.fldFtpPassword.Multiline = False
		Me.fldFtpPassword.Name = "fldFtpPassword"
		Me.fldFtpPassword.Size = New System.Drawing.Size(300, 24)
		Me.fldFtpPassword.TabIndex = 1
		Me.fldFtpPassword.Text = "Password"
		Me.fldFtpPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldFtpServer
		'
		Me.fldFtpServer.AutoEllipsis = True
		Me.fldFtpServer.CaptionWidth = 150
		Me.fldFtpServer.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldFtpServer.DropDownButton = False
		Me.fldFtpServer.Field = Nothing
		Me.fldFtpServer.Location = New System.Drawing.Point(30, 81)
		Me.fldFtpServer.Multiline = False
		Me.fldFtpServer.Name = "fldFtpServer"
		Me.fldFtpServer.Size = New System.Drawing.Size(300, 24)
		Me.fldFtpServer.TabIndex = 2
		Me.fldFtpServer.Text = "Server"
		Me.fldFtpServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldFtpPortNumber
		'
		Me.fldFtpPortNumber.AutoEllipsis = True
		Me.fldFtpPortNumber.CaptionWidth = 150
		Me.fldFtpPortNumber.DropDownButton = False
		Me.fldFtpPortNumber.Field = Nothing
		Me.fldFtpPortNumber.Location = New System.Drawing.Point(16, 112)
		Me.fldFtpPortNumber.Name = "fldFtpPortNumber"
		Me.fldFtpPortNumber.Size = New System.Drawing.Size(184, 24)
		Me.fldFtpPortNumber.TabIndex = 3
		Me.fldFtpPortNumber.Text = "PortNumber"
		Me.fldFtpPortNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'chkFtpLogging
		'
		Me.chkFtpLogging.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkFtpLogging.Location = New System.Drawing.Point(40, 104)
		Me.chkFtpLogging.Name = "chkFtpLogging"
		Me.chkFtpLogging.Size = New System.Drawing.Size(280, 24)
		Me.chkFtpLogging.TabIndex = 2
		Me.chkFtpLogging.Text = "Logging"
		'
		'chkFtpBatch
		'
		Me.chkFtpBatch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkFtpBatch.Location = New System.Drawing.Point(40, 130)
		Me.chkFtpBatch.Name = "chkFtpBatch"
		Me.chkFtpBatch.Size = New System.Drawing.Size(280, 24)
		Me.chkFtpBatch.TabIndex = 2
		Me.chkFtpBatch.Text = "UseFTPBAT"
		'
		'chkFtpProxyWithLogin
		'
		Me.chkFtpProxyWithLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkFtpProxyWithLogin.Location = New System.Drawing.Point(24, 184)
		Me.chkFtpProxyWithLogin.Name = "chkFtpProxyWithLogin"
		Me.chkFtpProxyWithLogin.Size = New System.Drawing.Size(280, 24)
		Me.chkFtpProxyWithLogin.TabIndex = 6
		Me.chkFtpProxyWithLogin.Text = "ProxyWithLogin"
		'
		'chkFtpWithDun
		'
		Me.chkFtpWithDun.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkFtpWithDun.Location = New System.Drawing.Point(32, 216)
		Me.chkFtpWithDun.Name = "chkFtpWithDun"
		Me.chkFtpWithDun.Size = New System.Drawing.Size(344, 24)
		Me.chkFtpWithDun.TabIndex = 7
		Me.chkFtpWithDun.Text = "WithDun"
		'
		'btnFtpDefaults
		'
		Me.btnFtpDefaults.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnFtpDefaults.Location = New System.Drawing.Point(24, 248)
		Me.btnFtpDefaults.Name = "btnFtpDefaults"
		Me.btnFtpDefaults.Size = New System.Drawing.Size(96, 26)
		Me.btnFtpDefaults.TabIndex = 4
		Me.btnFtpDefaults.Text = "Defaults"
		'
		'tpgPostSettings
		'
		Me.tpgPostSettings.Controls.Add(Me.lnkPOST_URL)
		Me.tpgPostSettings.Controls.Add(Me.fldPostUsername)
		Me.tpgPostSettings.Controls.Add(Me.fldPostPassword)
		Me.tpgPostSettings.Controls.Add(Me.chkPostLogging)
		Me.tpgPostSettings.Location = New System.Drawing.Point(4, 29)
		Me.tpgPostSettings.Name = "tpgPostSettings"
		Me.tpgPostSettings.Size = New System.Drawing.Size(728, 423)
		Me.tpgPostSettings.TabIndex = 3
		Me.tpgPostSettings.Text = "PostSettings"
		'
		'lnkPOST_URL
		'
		Me.lnkPOST_URL.Location = New System.Drawing.Point(40, 144)
		Me.lnkPOST_URL.Name = "lnkPOST_URL"
		Me.lnkPOST_URL.Size = New System.Drawing.Size(344, 16)
		Me.lnkPOST_URL.TabIndex = 3
		Me.lnkPOST_URL.TabStop = True
		Me.lnkPOST_URL.Text = "POST_URL"
		'
		'fldPostUsername
		'
		Me.fldPostUsername.AutoEllipsis = True
		Me.fldPostUsername.CaptionWidth = 150
		Me.fldPostUsername.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldPostUsername.DropDownButton = False
		Me.fldPostUsername.Field = Nothing
		Me.fldPostUsername.Location = New System.Drawing.Point(40, 24)
		Me.fldPostUsername.Multiline = False
		Me.fldPostUsername.Name = "fldPostUsername"
		Me.fldPostUsername.Size = New System.Drawing.Size(272, 24)
		Me.fldPostUsername.TabIndex = 0
		Me.fldPostUsername.Text = "Username"
		Me.fldPostUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldPostPassword
		'
		Me.fldPostPassword.AutoEllipsis = True
		Me.fldPostPassword.CaptionWidth = 150
		Me.fldPostPassword.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldPostPassword.DropDownButton = False
		Me.fldPostPassword.Field = Nothing
		Me.fldPostPassword.Location = New System.Drawing.Point(40, 64)
		Me.fldPostPassword.Multiline = False
		Me.fldPostPassword.Name = "fldPostPassword"
		Me.fldPostPassword.Size = New System.Drawing.Size(272, 24)
		Me.fldPostPassword.TabIndex = 1
		Me.fldPostPassword.Text = "Password"
		Me.fldPostPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'chkPostLogging
		'
		Me.chkPostLogging.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkPostLogging.Location = New System.Drawing.Point(40, 104)
		Me.chkPostLogging.Name = "chkPostLogging"
		Me.chkPostLogging.Size = New System.Drawing.Size(280, 24)
		Me.chkPostLogging.TabIndex = 2
		Me.chkPostLogging.Text = "Logging"
		'
		'tpgProxy
		'
		Me.tpgProxy.Controls.Add(Me.pnlProxyAddress)
		Me.tpgProxy.Controls.Add(Me.fldProxyUsername)
		Me.tpgProxy.Controls.Add(Me.fldProxyPassword)
		Me.tpgProxy.Controls.Add(Me.fldProxyDomain)
		Me.tpgProxy.Location = New System.Drawing.Point(4, 29)
		Me.tpgProxy.Name = "tpgProxy"
		Me.tpgProxy.Size = New System.Drawing.Size(728, 423)
		Me.tpgProxy.TabIndex = 3
		Me.tpgProxy.Text = "Proxy"
		'
		'pnlProxyAddress
		'
		Me.pnlProxyAddress.Controls.Add(Me.fldProxyAddress)
		Me.pnlProxyAddress.Controls.Add(Me.btnDefaultProxy)
		Me.pnlProxyAddress.Location = New System.Drawing.Point(24, 32)
		Me.pnlProxyAddress.Name = "pnlProxyAddress"
		Me.pnlProxyAddress.Size = New System.Drawing.Size(424, 24)
		Me.pnlProxyAddress.TabIndex = 0
		'
		'fldProxyAddress
		'
		Me.fldProxyAddress.AutoEllipsis = True
		Me.fldProxyAddress.CaptionWidth = 150
		Me.fldProxyAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldProxyAddress.DropDownButton = False
		Me.fldProxyAddress.Field = Nothing
		Me.fldProxyAddress.Location = New System.Drawing.Point(0, 0)
		Me.fldProxyAddress.Multiline = False
		Me.fldProxyAddress.Name = "fldProxyAddress"
		Me.fldProxyAddress.Size = New System.Drawing.Size(320, 24)
		Me.fldProxyAddress.TabIndex = 0
		Me.fldProxyAddress.Text = "ProxyAddress"
		Me.fldProxyAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'btnDefaultProxy
		'
		Me.btnDefaultProxy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnDefaultProxy.Location = New System.Drawing.Point(344, 2)
		Me.btnDefaultProxy.Name = "btnDefaultProxy"
		Me.btnDefaultProxy.Size = New System.Drawing.Size(24, 20)
		Me.btnDefaultProxy.TabIndex = 2
		Me.btnDefaultProxy.Tag = "$skip"
		Me.btnDefaultProxy.Text = "DefaultProxy"
		'
		'fldProxyUsername
		'
		Me.fldProxyUsername.AutoEllipsis = True
		Me.fldProxyUsername.CaptionWidth = 150
		Me.fldProxyUsername.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldProxyUsername.DropDownButton = False
		Me.fldProxyUsername.Field = Nothing
		Me.fldProxyUsername.Location = New System.Drawing.Point(24, 64)
		Me.fldProxyUsername.Multiline = False
		Me.fldProxyUsername.Name = "fldProxyUsername"
		Me.fldProxyUsername.Size = New System.Drawing.Size(272, 24)
		Me.fldProxyUsername.TabIndex = 2
		Me.fldProxyUsername.Text = "ProxyUsername"
		Me.fldProxyUsername.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldProxyPassword
		'
		Me.fldProxyPassword.AutoEllipsis = True
		Me.fldProxyPassword.CaptionWidth = 150
		Me.fldProxyPassword.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldProxyPassword.DropDownButton = False
		Me.fldProxyPassword.Field = Nothing
		Me.fldProxyPassword.Location = New System.Drawing.Point(24, 104)
		Me.fldProxyPassword.Multiline = False
		Me.fldProxyPassword.Name = "fldProxyPassword"
		Me.fldProxyPassword.Size = New System.Drawing.Size(272, 24)
		Me.fldProxyPassword.TabIndex = 3
		Me.fldProxyPassword.Text = "ProxyPassword"
		Me.fldProxyPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldProxyDomain
		'
		Me.fldProxyDomain.AutoEllipsis = True
		Me.fldProxyDomain.CaptionWidth = 150
		Me.fldProxyDomain.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldProxyDomain.DropDownButton = False
		Me.fldProxyDomain.Field = Nothing
		Me.fldProxyDomain.Location = New System.Drawing.Point(24, 144)
		Me.fldProxyDomain.Multiline = False
		Me.fldProxyDomain.Name = "fldProxyDomain"
		Me.fldProxyDomain.Size = New System.Drawing.Size(272, 24)
		Me.fldProxyDomain.TabIndex = 4
		Me.fldProxyDomain.Text = "ProxyDomain"
		Me.fldProxyDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'EdiSettings
		'
		Me.ClientSize = New System.Drawing.Size(736, 512)
		Me.Name = "EdiSettings"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.PanelContents.ResumeLayout(False)
		Me.tabEdiSettings.ResumeLayout(False)
		Me.tpgEmailSettings.ResumeLayout(False)
		Me.pnlBasicSettings.ResumeLayout(False)
		Me.pnlBasicSettings.PerformLayout()
		Me.grpAddressing.ResumeLayout(False)
		Me.pnlAdvanced.ResumeLayout(False)
		Me.grpRadio.ResumeLayout(False)
		Me.grpSMTPFields.ResumeLayout(False)
		Me.grpAuthentication.ResumeLayout(False)
		Me.grpAuthentication.PerformLayout()
		Me.tpgModemSetup.ResumeLayout(False)
		Me.tpgFtpSettings.ResumeLayout(False)
		Me.pnlFtpSettings.ResumeLayout(False)
		Me.tpgPostSettings.ResumeLayout(False)
		Me.tpgProxy.ResumeLayout(False)
		Me.pnlProxyAddress.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

End Class
End Namespace
