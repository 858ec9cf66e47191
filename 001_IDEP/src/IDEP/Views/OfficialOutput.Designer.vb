Imports Z = Gui.LayoutManager

Namespace IDEP.Views
Partial Public Class OfficialOutput
	Inherits ViewX.ManagedForm

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	'Form overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
			If myFieldSet IsNot Nothing Then
				myFieldSet.Dispose()
				myFieldSet = Nothing
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private WithEvents grpMedia As GroupBox
	Private WithEvents grpPsi As GroupBox
	Private WithEvents grpSelectReturns As GroupBox

	Private WithEvents optDisk As Gui.Controls.FlatRadioButton
	Private WithEvents optAllPsis As Gui.Controls.FlatRadioButton

	Private WithEvents pckTo As EntryControls.EnumEntry
	Private WithEvents pckFrom As EntryControls.EnumEntry
	Private WithEvents pckRecipient As EntryControls.EnumEntry
	Private WithEvents optTelecom As Gui.Controls.FlatRadioButton
	Private WithEvents optEmail As Gui.Controls.FlatRadioButton
	Private WithEvents optFtp As Gui.Controls.FlatRadioButton
	Private WithEvents optPost As Gui.Controls.FlatRadioButton
	Private WithEvents optCurrentPsi As Gui.Controls.FlatRadioButton
	Private WithEvents optSelectReturns As Gui.Controls.FlatRadioButton
	Private WithEvents optAllEntries As Gui.Controls.FlatRadioButton
	Private WithEvents optInternet As Gui.Controls.FlatRadioButton
	Private WithEvents pnlTop As Panel

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be Modified using the Windows Form Designer.  
	'Do not Modify it using the code editor.
	Private WithEvents myFieldSet As IDEP.FieldSets.Gui.OfficialOutputRecord
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.grpMedia = New System.Windows.Forms.GroupBox
		Me.optDisk = New Gui.Controls.FlatRadioButton
		Me.optTelecom = New Gui.Controls.FlatRadioButton
		Me.optEmail = New Gui.Controls.FlatRadioButton
		Me.optFtp = New Gui.Controls.FlatRadioButton
		Me.optPost = New Gui.Controls.FlatRadioButton
		Me.grpPsi = New System.Windows.Forms.GroupBox
		Me.optAllPsis = New Gui.Controls.FlatRadioButton
		Me.optCurrentPsi = New Gui.Controls.FlatRadioButton
		Me.optAllEntries = New Gui.Controls.FlatRadioButton
		Me.optSelectReturns = New Gui.Controls.FlatRadioButton
		Me.grpSelectReturns = New System.Windows.Forms.GroupBox
		Me.pckFrom = New EntryControls.EnumEntry
		Me.pckTo = New EntryControls.EnumEntry
		Me.pckRecipient = New EntryControls.EnumEntry
		Me.pnlTop = New System.Windows.Forms.Panel
		Me.optInternet = New Gui.Controls.FlatRadioButton
		Me.PanelContents.SuspendLayout()
		Me.grpMedia.SuspendLayout()
		Me.grpPsi.SuspendLayout()
		Me.grpSelectReturns.SuspendLayout()
		Me.pnlTop.SuspendLayout()
		Me.SuspendLayout()

		Me.GroupButtons.Location = New System.Drawing.Point(1, 276)
		Me.GroupButtons.Size = New System.Drawing.Size(502, 52)
		Me.GroupTop.Size = New System.Drawing.Size(502, 56)
		Me.PanelContents.Controls.Add(Me.pnlTop)
		Me.PanelContents.Controls.Add(Me.grpSelectReturns)
		Me.PanelContents.Controls.Add(Me.pckRecipient)
		Me.PanelContents.Size = New System.Drawing.Size(502, 220)
		'
		'grpMedia
		'
		Me.grpMedia.Controls.Add(Me.optDisk)
		Me.grpMedia.Controls.Add(Me.optTelecom)
		Me.grpMedia.Controls.Add(Me.optInternet)
		Me.grpMedia.Controls.Add(Me.optEmail)
		Me.grpMedia.Controls.Add(Me.optFtp)
		Me.grpMedia.Controls.Add(Me.optPost)
		Me.grpMedia.Location = New System.Drawing.Point(0, 0)
		Me.grpMedia.Name = "grpMedia"
		Me.grpMedia.Size = New System.Drawing.Size(232, 144)
		Me.grpMedia.TabIndex = 0
		Me.grpMedia.TabStop = False
		Me.grpMedia.Text = "Media"
		'
		'optDisk
		'
		Me.optDisk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optDisk.Location = New System.Drawing.Point(16, 24)
		Me.optDisk.Name = "optDisk"
		Me.optDisk.Size = New System.Drawing.Size(208, 24)
		Me.optDisk.TabIndex = 0
		Me.optDisk.Text = "Diskette"
		'
		'optTelecom
		'
		Me.optTelecom.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optTelecom.Location = New System.Drawing.Point(12, 56)
		Me.optTelecom.Name = "optTelecom"
		Me.optTelecom.Size = New System.Drawing.Size(208, 24)
		Me.optTelecom.TabIndex = 1
		Me.optTelecom.Text = "Telecom"
		'
		'optEmail
		'
		Me.optEmail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optEmail.Location = New System.Drawing.Point(8, 80)
		Me.optEmail.Name = "optEmail"
		Me.optEmail.Size = New System.Drawing.Size(208, 24)
		Me.optEmail.TabIndex = 2
		Me.optEmail.Text = "Email"
		'
		'optFtp
		'
		Me.optFtp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optFtp.Location = New System.Drawing.Point(16, 104)
		Me.optFtp.Name = "optFtp"
		Me.optFtp.Size = New System.Drawing.Size(208, 24)
		Me.optFtp.TabIndex = 3
		Me.optFtp.Text = "Ftp"
		'
		'optPost
		'
		Me.optPost.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optPost.Location = New System.Drawing.Point(16, 124)
		Me.optPost.Name = "optPost"
		Me.optPost.Size = New System.Drawing.Size(208, 24)
		Me.optPost.TabIndex = 4
		Me.optPost.Text = "OfficialByPost"
		'
		'grpPsi
		'
		Me.grpPsi.Controls.Add(Me.optAllPsis)
		Me.grpPsi.Controls.Add(Me.optCurrentPsi)
		Me.grpPsi.Controls.Add(Me.optAllEntries)
		Me.grpPsi.Controls.Add(Me.optSelectReturns)
		Me.grpPsi.Location = New System.Drawing.Point(248, 0)
		Me.grpPsi.Name = "grpPsi"
		Me.grpPsi.Size = New System.Drawing.Size(232, 136)
		Me.grpPsi.TabIndex = 1
		Me.grpPsi.TabStop = False
		Me.grpPsi.Text = "AllOrCurrentPSI"
		'
		'optAllPsis
		'
		Me.optAllPsis.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optAllPsis.Location = New System.Drawing.Point(8, 16)
		Me.optAllPsis.Name = "optAllPsis"
		Me.optAllPsis.Size = New System.Drawing.Size(208, 24)
		Me.optAllPsis.TabIndex = 1
		Me.optAllPsis.Text = "AllPsis"
		'
		'optCurrentPsi
		'
		Me.optCurrentPsi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optCurrentPsi.Location = New System.Drawing.Point(8, 48)
		Me.optCurrentPsi.Name = "optCurrentPsi"
		Me.optCurrentPsi.Size = New System.Drawing.Size(208, 24)
		Me.optCurrentPsi.TabIndex = 2
		Me.optCurrentPsi.Text = "CurrentPsi"
		'
		'optAllEntries
		'
		Me.optAllEntries.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optAllEntries.Location = New System.Drawing.Point(8, 104)
		Me.optAllEntries.Name = "optAllEntries"
		Me.optAllEntries.Size = New System.Drawing.Size(208, 24)
		Me.optAllEntries.TabIndex = 4
		Me.optAllEntries.Text = "AllEntries"
		'
		'optSelectReturns
		'
		Me.optSelectReturns.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optSelectReturns.Location = New System.Drawing.Point(8, 72)
		Me.optSelectReturns.Name = "optSelectReturns"
		Me.optSelectReturns.Size = New System.Drawing.Size(208, 24)
		Me.optSelectReturns.TabIndex = 3
		Me.optSelectReturns.Text = "SelectReturns"
		'
		'grpSelectReturns
		'
		Me.grpSelectReturns.Controls.Add(Me.pckFrom)
		Me.grpSelectReturns.Controls.Add(Me.pckTo)
		Me.grpSelectReturns.Location = New System.Drawing.Point(0, 160)
		Me.grpSelectReturns.Name = "grpSelectReturns"
		Me.grpSelectReturns.Size = New System.Drawing.Size(472, 80)
		Me.grpSelectReturns.TabIndex = 2
		Me.grpSelectReturns.TabStop = False
		Me.grpSelectReturns.Text = "SelectReturns"
		'
		'pckFrom
		'
		Me.pckFrom.Alt2ndColumnFormatter = Nothing
		Me.pckFrom.AutoEllipsis = True
		Me.pckFrom.CaptionWidth = 150
		Me.pckFrom.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.pckFrom.Field = Nothing
		Me.pckFrom.FreeEdit = False
		Me.pckFrom.Location = New System.Drawing.Point(16, 16)
		Me.pckFrom.Name = "pckFrom"
		Me.pckFrom.NoDropList = False
		Me.pckFrom.OverruleAutomaticTab = False
		Me.pckFrom.Size = New System.Drawing.Size(300, 24)
		Me.pckFrom.TabIndex = 0
		Me.pckFrom.Text = "From"
		Me.pckFrom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'pckTo
		'
		Me.pckTo.Alt2ndColumnFormatter = Nothing
		Me.pckTo.AutoEllipsis = True
		Me.pckTo.CaptionWidth = 150
		Me.pckTo.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.pckTo.Field = Nothing
		Me.pckTo.FreeEdit = False
		Me.pckTo.Location = New System.Drawing.Point(16, 48)
		Me.pckTo.Name = "pckTo"
		Me.pckTo.NoDropList = False
		Me.pckTo.OverruleAutomaticTab = False
		Me.pckTo.Size = New System.Drawing.Size(300, 24)
		Me.pckTo.TabIndex = 1
		Me.pckTo.Text = "To"
		Me.pckTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'pckRecipient
		'
		Me.pckRecipient.Alt2ndColumnFormatter = Nothing
		Me.pckRecipient.AutoEllipsis = True
		Me.pckRecipient.CaptionWidth = 150
		Me.pckRecipient.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.pckRecipient.Field = Nothing
		Me.pckRecipient.FreeEdit = False
		Me.pckRecipient.Location = New System.Drawing.Point(80, 240)
		Me.pckRecipient.Name = "pckRecipient"
		Me.pckRecipient.NoDropList = False
		Me.pckRecipient.OverruleAutomaticTab = False
		Me.pckRecipient.Size = New System.Drawing.Size(300, 24)
		Me.pckRecipient.TabIndex = 3
		Me.pckRecipient.Text = "Recipient"
		Me.pckRecipient.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'pnlTop
		'
		Me.pnlTop.Controls.Add(Me.grpMedia)
		Me.pnlTop.Controls.Add(Me.grpPsi)
		Me.pnlTop.Location = New System.Drawing.Point(16, 8)
		Me.pnlTop.Name = "pnlTop"
		Me.pnlTop.Size = New System.Drawing.Size(480, 144)
		Me.pnlTop.TabIndex = 4
		Me.pnlTop.Tag = "-"
		'
		'optInternet
		'
		Me.optInternet.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optInternet.Location = New System.Drawing.Point(76, 94)
		Me.optInternet.Name = "optInternet"
		Me.optInternet.Size = New System.Drawing.Size(208, 24)
		Me.optInternet.TabIndex = 5
		Me.optInternet.Text = "OfficialByInternet"
		'
		'OfficialOutput
		'
		Me.ClientSize = New System.Drawing.Size(504, 328)
		Me.Name = "OfficialOutput"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.PanelContents.ResumeLayout(False)
		Me.grpMedia.ResumeLayout(False)
		Me.grpPsi.ResumeLayout(False)
		Me.grpSelectReturns.ResumeLayout(False)
		Me.pnlTop.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Private WithEvents chkAutoEmail As Gui.Controls.FlatCheckBox
End Class
End Namespace
