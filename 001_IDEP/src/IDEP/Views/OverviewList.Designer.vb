Namespace IDEP.Views

	Partial Public Class OverviewList : Inherits ViewX.ListForm

		Private components As System.ComponentModel.IContainer

		Private WithEvents chkAllPsis As Gui.Controls.FlatCheckBox
		Private WithEvents chkReturnsApproved As Gui.Controls.FlatRadioButton
		Private WithEvents chkReturnsArchived As Gui.Controls.FlatRadioButton
		Private WithEvents chkReturnsSent As Gui.Controls.FlatRadioButton
		Private WithEvents chkReturnsCorrect As Gui.Controls.FlatRadioButton
		Private WithEvents chkReturnsError As Gui.Controls.FlatRadioButton
		Private WithEvents pckFromPeriod As EntryControls.EnumEntry
		Private WithEvents pckToPeriod As EntryControls.EnumEntry
		Private WithEvents btnAction As Gui.Controls.FlatButton
		Private WithEvents lblHeaderCount As EntryControls.LabelEntry

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
				' own mess
				myActor = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub

		'----- form appearance and behaviour definition: contents
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			Me.chkAllPsis = New Gui.Controls.FlatCheckBox
			Me.pckFromPeriod = New EntryControls.EnumEntry
			Me.pckToPeriod = New EntryControls.EnumEntry
			Me.chkReturnsApproved = New Gui.Controls.FlatRadioButton
			Me.chkReturnsSent = New Gui.Controls.FlatRadioButton
			Me.chkReturnsArchived = New Gui.Controls.FlatRadioButton
			Me.chkReturnsCorrect = New Gui.Controls.FlatRadioButton
			Me.chkReturnsError = New Gui.Controls.FlatRadioButton
			Me.btnAction = New Gui.Controls.FlatButton
			Me.lblHeaderCount = New EntryControls.LabelEntry
			Me.GroupTop.SuspendLayout()
			Me.SuspendLayout()
			'
			'GroupButtons
			'
			Me.GroupButtons.Location = New System.Drawing.Point(1, 324)
			Me.GroupButtons.Size = New System.Drawing.Size(694, 52)
			'
			'GroupTop
			'
			Me.GroupTop.Controls.Add(Me.pckFromPeriod)
			Me.GroupTop.Controls.Add(Me.pckToPeriod)
			Me.GroupTop.Controls.Add(Me.chkAllPsis)
			Me.GroupTop.Controls.Add(Me.chkReturnsApproved)
			Me.GroupTop.Controls.Add(Me.chkReturnsArchived)
			Me.GroupTop.Controls.Add(Me.chkReturnsSent)
			Me.GroupTop.Controls.Add(Me.chkReturnsCorrect)
			Me.GroupTop.Controls.Add(Me.chkReturnsError)
			Me.GroupTop.Controls.Add(Me.btnAction)
			Me.GroupTop.Controls.Add(Me.lblHeaderCount)
			Me.GroupTop.Size = New System.Drawing.Size(694, 104)
			Me.GroupTop.Visible = True
			'
			'PanelContents
			'
			Me.PanelContents.Location = New System.Drawing.Point(1, 104)
			Me.PanelContents.Size = New System.Drawing.Size(694, 220)
			'
			'chkAllPsis
			'
			Me.chkAllPsis.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkAllPsis.Location = New System.Drawing.Point(16, 16)
			Me.chkAllPsis.Name = "chkAllPsis"
			Me.chkAllPsis.Size = New System.Drawing.Size(150, 22)
			Me.chkAllPsis.TabIndex = 0
			Me.chkAllPsis.Text = "AllPsis"
			'
			'pckFromPeriod
			'
			Me.pckFromPeriod.Alt2ndColumnFormatter = Nothing
			Me.pckFromPeriod.CaptionWidth = 150
			Me.pckFromPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
			Me.pckFromPeriod.Field = Nothing
			Me.pckFromPeriod.FreeEdit = False
			Me.pckFromPeriod.Location = New System.Drawing.Point(8, 40)
			Me.pckFromPeriod.Name = "pckFromPeriod"
			Me.pckFromPeriod.NoDropList = False
			Me.pckFromPeriod.OverruleAutomaticTab = False
			Me.pckFromPeriod.Size = New System.Drawing.Size(360, 24)
			Me.pckFromPeriod.TabIndex = 1
			Me.pckFromPeriod.Text = "FromPeriod"
			Me.pckFromPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
			'
			'pckToPeriod
			'
			Me.pckToPeriod.Alt2ndColumnFormatter = Nothing
			Me.pckToPeriod.CaptionWidth = 150
			Me.pckToPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
			Me.pckToPeriod.Field = Nothing
			Me.pckToPeriod.FreeEdit = False
			Me.pckToPeriod.Location = New System.Drawing.Point(8, 72)
			Me.pckToPeriod.Name = "pckToPeriod"
			Me.pckToPeriod.NoDropList = False
			Me.pckToPeriod.OverruleAutomaticTab = False
			Me.pckToPeriod.Size = New System.Drawing.Size(360, 24)
			Me.pckToPeriod.TabIndex = 2
			Me.pckToPeriod.Text = "ToPeriod"
			Me.pckToPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
			'
			'chkReturnsApproved
			'
			Me.chkReturnsApproved.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkReturnsApproved.Location = New System.Drawing.Point(344, 24)
			Me.chkReturnsApproved.Name = "chkReturnsApproved"
			Me.chkReturnsApproved.Size = New System.Drawing.Size(170, 22)
			Me.chkReturnsApproved.TabIndex = 3
			Me.chkReturnsApproved.Text = "IsApproved"
			'
			'chkReturnsSent
			'
			Me.chkReturnsSent.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkReturnsSent.Location = New System.Drawing.Point(344, 48)
			Me.chkReturnsSent.Name = "chkReturnsSent"
			Me.chkReturnsSent.Size = New System.Drawing.Size(170, 22)
			Me.chkReturnsSent.TabIndex = 4
			Me.chkReturnsSent.Text = "IsSent"
			'
			'chkReturnsArchived
			'
			Me.chkReturnsArchived.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkReturnsArchived.Location = New System.Drawing.Point(344, 72)
			Me.chkReturnsArchived.Name = "chkReturnsArchived"
			Me.chkReturnsArchived.Size = New System.Drawing.Size(170, 22)
			Me.chkReturnsArchived.TabIndex = 5
			Me.chkReturnsArchived.Text = "IsArchived"
			'
			'chkReturnsCorrect
			'
			Me.chkReturnsCorrect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkReturnsCorrect.Location = New System.Drawing.Point(520, 24)
			Me.chkReturnsCorrect.Name = "chkReturnsCorrect"
			Me.chkReturnsCorrect.Size = New System.Drawing.Size(170, 22)
			Me.chkReturnsCorrect.TabIndex = 6
			Me.chkReturnsCorrect.Text = "IsCorrect"
			'
			'chkReturnsError
			'
			Me.chkReturnsError.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkReturnsError.Location = New System.Drawing.Point(520, 48)
			Me.chkReturnsError.Name = "chkReturnsError"
			Me.chkReturnsError.Size = New System.Drawing.Size(170, 22)
			Me.chkReturnsError.TabIndex = 7
			Me.chkReturnsError.Text = "IsInValid"
			'
			'btnAction
			'
			Me.btnAction.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.btnAction.Location = New System.Drawing.Point(536, 72)
			Me.btnAction.Name = "btnAction"
			Me.btnAction.Size = New System.Drawing.Size(128, 24)
			Me.btnAction.TabIndex = 8
			Me.btnAction.Text = "Action"
			'
			'lblHeaderCount
			'
			Me.lblHeaderCount.CaptionWidth = 150
			Me.lblHeaderCount.Field = Nothing
			Me.lblHeaderCount.Format = Nothing
			Me.lblHeaderCount.Location = New System.Drawing.Point(456, 72)
			Me.lblHeaderCount.Name = "lblHeaderCount"
			Me.lblHeaderCount.Size = New System.Drawing.Size(200, 24)
			Me.lblHeaderCount.TabIndex = 13
			Me.lblHeaderCount.TabStop = False
			Me.lblHeaderCount.Text = "HeaderCount"
			Me.lblHeaderCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
			Me.lblHeaderCount.TextValue = ""
			Me.lblHeaderCount.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
			Me.lblHeaderCount.ValueFormatter = Nothing
			Me.lblHeaderCount.Visible = False
			'
			'OverviewList
			'
			Me.ClientSize = New System.Drawing.Size(696, 376)
			Me.FindEnabled = True
			Me.Name = "OverviewList"
			Me.GroupTop.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
