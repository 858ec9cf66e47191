Namespace IDEP.Views
Partial Class UserDetails
	Inherits ViewX.DetailsForm

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
			myFieldSet = Nothing		'on close dispose all links on active (date)
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	'Windows Form Designer is for IDE only
	<Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.grpRequired = New System.Windows.Forms.GroupBox
		Me.fldUser = New EntryControls.TextEntry
		Me.fldPassword = New EntryControls.TextEntry
		Me.optSuperUser = New Gui.Controls.FlatRadioButton
		Me.optEditor = New Gui.Controls.FlatRadioButton
		Me.optConsultOnly = New Gui.Controls.FlatRadioButton
		Me.grpOptional = New System.Windows.Forms.GroupBox
		Me.fldUserName = New EntryControls.TextEntry
		Me.fldContact = New EntryControls.TextEntry
		Me.fldDepartment = New EntryControls.TextEntry
		Me.fldFunction = New EntryControls.TextEntry
		Me.fldDefaultPsi = New EntryControls.EnumEntry
		Me.PanelContents.SuspendLayout()
		Me.grpRequired.SuspendLayout()
		Me.grpOptional.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupButtons
		'
		Me.GroupButtons.Location = New System.Drawing.Point(1, 436)
		Me.GroupButtons.Size = New System.Drawing.Size(478, 52)
		'
		'GroupTop
		'
		Me.GroupTop.Size = New System.Drawing.Size(478, 56)
		'
		'PanelContents
		'
		Me.PanelContents.Controls.Add(Me.grpRequired)
		Me.PanelContents.Controls.Add(Me.grpOptional)
		Me.PanelContents.Location = New System.Drawing.Point(1, 56)
		Me.PanelContents.Size = New System.Drawing.Size(478, 380)
		'
		'grpRequired
		'
		Me.grpRequired.Controls.Add(Me.fldUser)
		Me.grpRequired.Controls.Add(Me.fldPassword)
		Me.grpRequired.Controls.Add(Me.optSuperUser)
		Me.grpRequired.Controls.Add(Me.optEditor)
		Me.grpRequired.Controls.Add(Me.optConsultOnly)
		Me.grpRequired.Location = New System.Drawing.Point(0, 5)
		Me.grpRequired.Name = "grpRequired"
		Me.grpRequired.Size = New System.Drawing.Size(472, 171)
		Me.grpRequired.TabIndex = 10
		Me.grpRequired.TabStop = False
		'
		'fldUser
		'
		Me.fldUser.CaptionWidth = 200
		Me.fldUser.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldUser.DropDownButton = False
		Me.fldUser.Field = Nothing
		Me.fldUser.Location = New System.Drawing.Point(8, 24)
		Me.fldUser.Multiline = False
		Me.fldUser.Name = "fldUser"
		Me.fldUser.Size = New System.Drawing.Size(440, 24)
		Me.fldUser.TabIndex = 11
		Me.fldUser.Text = "User"
		Me.fldUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldPassword
		'
		Me.fldPassword.CaptionWidth = 200
		Me.fldPassword.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldPassword.DropDownButton = False
		Me.fldPassword.Field = Nothing
		Me.fldPassword.Location = New System.Drawing.Point(8, 56)
		Me.fldPassword.Multiline = False
		Me.fldPassword.Name = "fldPassword"
		Me.fldPassword.Size = New System.Drawing.Size(440, 24)
		Me.fldPassword.TabIndex = 10
		Me.fldPassword.Text = "Password"
		Me.fldPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'optSuperUser
		'
		Me.optSuperUser.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.optSuperUser.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optSuperUser.Location = New System.Drawing.Point(8, 88)
		Me.optSuperUser.Name = "optSuperUser"
		Me.optSuperUser.Size = New System.Drawing.Size(216, 24)
		Me.optSuperUser.TabIndex = 14
		Me.optSuperUser.Text = "SuperUser"
		'
		'optEditor
		'
		Me.optEditor.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.optEditor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optEditor.Location = New System.Drawing.Point(8, 112)
		Me.optEditor.Name = "optEditor"
		Me.optEditor.Size = New System.Drawing.Size(216, 24)
		Me.optEditor.TabIndex = 14
		Me.optEditor.Text = "Editor"
		'
		'optConsultOnly
		'
		Me.optConsultOnly.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.optConsultOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optConsultOnly.Location = New System.Drawing.Point(8, 136)
		Me.optConsultOnly.Name = "optConsultOnly"
		Me.optConsultOnly.Size = New System.Drawing.Size(216, 24)
		Me.optConsultOnly.TabIndex = 14
		Me.optConsultOnly.Text = "ConsultOnly"
		'
		'grpOptional
		'
		Me.grpOptional.Controls.Add(Me.fldUserName)
		Me.grpOptional.Controls.Add(Me.fldContact)
		Me.grpOptional.Controls.Add(Me.fldDepartment)
		Me.grpOptional.Controls.Add(Me.fldFunction)
		Me.grpOptional.Controls.Add(Me.fldDefaultPsi)
		Me.grpOptional.Location = New System.Drawing.Point(0, 184)
		Me.grpOptional.Name = "grpOptional"
		Me.grpOptional.Size = New System.Drawing.Size(472, 200)
		Me.grpOptional.TabIndex = 11
		Me.grpOptional.TabStop = False
		'
		'fldUserName
		'
		Me.fldUserName.CaptionWidth = 200
		Me.fldUserName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldUserName.DropDownButton = False
		Me.fldUserName.Field = Nothing
		Me.fldUserName.Location = New System.Drawing.Point(8, 16)
		Me.fldUserName.Multiline = False
		Me.fldUserName.Name = "fldUserName"
		Me.fldUserName.Size = New System.Drawing.Size(440, 24)
		Me.fldUserName.TabIndex = 15
		Me.fldUserName.Text = "UserName"
		Me.fldUserName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldContact
		'
		Me.fldContact.CaptionWidth = 200
		Me.fldContact.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldContact.DropDownButton = False
		Me.fldContact.Field = Nothing
		Me.fldContact.Location = New System.Drawing.Point(8, 48)
		Me.fldContact.Multiline = False
		Me.fldContact.Name = "fldContact"
		Me.fldContact.Size = New System.Drawing.Size(440, 24)
		Me.fldContact.TabIndex = 14
		Me.fldContact.Text = "Contact"
		Me.fldContact.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldDepartment
		'
		Me.fldDepartment.CaptionWidth = 200
		Me.fldDepartment.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldDepartment.DropDownButton = False
		Me.fldDepartment.Field = Nothing
		Me.fldDepartment.Location = New System.Drawing.Point(8, 80)
		Me.fldDepartment.Multiline = False
		Me.fldDepartment.Name = "fldDepartment"
		Me.fldDepartment.Size = New System.Drawing.Size(440, 24)
		Me.fldDepartment.TabIndex = 15
		Me.fldDepartment.Text = "Department"
		Me.fldDepartment.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldFunction
		'
		Me.fldFunction.CaptionWidth = 200
		Me.fldFunction.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldFunction.DropDownButton = False
		Me.fldFunction.Field = Nothing
		Me.fldFunction.Location = New System.Drawing.Point(8, 112)
		Me.fldFunction.Multiline = False
		Me.fldFunction.Name = "fldFunction"
		Me.fldFunction.Size = New System.Drawing.Size(440, 24)
		Me.fldFunction.TabIndex = 14
		Me.fldFunction.Text = "Function"
		Me.fldFunction.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'fldDefaultPsi
		'
		Me.fldDefaultPsi.Alt2ndColumnFormatter = Nothing
		Me.fldDefaultPsi.CaptionWidth = 200
		Me.fldDefaultPsi.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.fldDefaultPsi.Field = Nothing
		Me.fldDefaultPsi.FreeEdit = False
		Me.fldDefaultPsi.Location = New System.Drawing.Point(8, 144)
		Me.fldDefaultPsi.Name = "fldDefaultPsi"
		Me.fldDefaultPsi.NoDropList = False
		Me.fldDefaultPsi.OverruleAutomaticTab = False
		Me.fldDefaultPsi.Size = New System.Drawing.Size(440, 24)
		Me.fldDefaultPsi.TabIndex = 16
		Me.fldDefaultPsi.Text = "DefaultPsi"
		Me.fldDefaultPsi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'UserDetails
		'
		Me.ClientSize = New System.Drawing.Size(480, 488)
		Me.MinimumSize = New System.Drawing.Size(350, 200)
		Me.Name = "UserDetails"
		Me.PanelContents.ResumeLayout(False)
		Me.grpRequired.ResumeLayout(False)
		Me.grpOptional.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

	Private WithEvents grpRequired As System.Windows.Forms.GroupBox
	Private WithEvents fldUser As EntryControls.TextEntry
	Private WithEvents fldPassword As EntryControls.TextEntry
	Private WithEvents fldDefaultPsi As EntryControls.EnumEntry
	Private WithEvents fldUserName As EntryControls.TextEntry
	Private WithEvents fldContact As EntryControls.TextEntry
	Private WithEvents fldDepartment As EntryControls.TextEntry
	Private WithEvents fldFunction As EntryControls.TextEntry
	Private WithEvents grpOptional As System.Windows.Forms.GroupBox
	Private WithEvents optSuperUser As Gui.Controls.FlatRadioButton
	Private WithEvents optEditor As Gui.Controls.FlatRadioButton
	Private WithEvents optConsultOnly As Gui.Controls.FlatRadioButton
End Class
End Namespace
