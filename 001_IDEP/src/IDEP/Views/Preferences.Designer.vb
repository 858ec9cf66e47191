Namespace IDEP.Views
Partial Class Preferences
    Inherits ViewX.ManagedForm
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            For i As Integer = 0 To 2
                RemoveHandler lblListColour(i).Click, AddressOf Me.ListColorLabelClicked
            Next
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tabPreferences = New System.Windows.Forms.TabControl()
        Me.tpgKeys = New System.Windows.Forms.TabPage()
        Me.chkEnterAsTab = New Gui.Controls.FlatCheckBox()
        Me.chkAutoTab = New Gui.Controls.FlatCheckBox()
        Me.tpgWorkarea = New System.Windows.Forms.TabPage()
        Me.lblWorkareaInfo = New System.Windows.Forms.Label()
        Me.chkSwitchWorkspace = New Gui.Controls.FlatCheckBox()
        Me.chkUseWorkArea = New Gui.Controls.FlatCheckBox()
        Me.chkAutoCloseCn8 = New Gui.Controls.FlatCheckBox()
        Me.chkCompleteCn8 = New Gui.Controls.FlatCheckBox()
        Me.chkLocalToolBar = New Gui.Controls.FlatCheckBox()
        Me.chkAutomaticBackup = New Gui.Controls.FlatCheckBox()
        Me.chkDontRemindBackup = New Gui.Controls.FlatCheckBox()
        Me.tpgColors = New System.Windows.Forms.TabPage()
        Me.lblColorsInfo = New System.Windows.Forms.Label()
        Me.chkCentering = New Gui.Controls.FlatCheckBox()
        Me.chkUseCurrencyCode = New Gui.Controls.FlatCheckBox()
        Me.chkUseColoring = New Gui.Controls.FlatCheckBox()
        Me.lblApprovedColor = New System.Windows.Forms.Label()
        Me.lblSentColor = New System.Windows.Forms.Label()
        Me.lblArchivedColor = New System.Windows.Forms.Label()
        Me.btnColorDefaults = New Gui.Controls.FlatButton()
        Me.tpgFieldColors = New System.Windows.Forms.TabPage()
        Me.lblFieldColorsInfo = New System.Windows.Forms.Label()
        Me.lblOptionalFieldColor = New System.Windows.Forms.Label()
        Me.lblEmptyFieldColor = New System.Windows.Forms.Label()
        Me.lblCorrectFieldColor = New System.Windows.Forms.Label()
        Me.lblInvalidFieldColor = New System.Windows.Forms.Label()
        Me.btnFieldColorDefaults = New Gui.Controls.FlatButton()
        Me.dlgColor = New System.Windows.Forms.ColorDialog()
        Me.PanelContents.SuspendLayout()
        Me.tabPreferences.SuspendLayout()
        Me.tpgKeys.SuspendLayout()
        Me.tpgWorkarea.SuspendLayout()
        Me.tpgColors.SuspendLayout()
        Me.tpgFieldColors.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 447)
        Me.GroupButtons.Size = New System.Drawing.Size(374, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(374, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.tabPreferences)
        Me.PanelContents.Size = New System.Drawing.Size(374, 391)
        '
        'tabPreferences
        '
        Me.tabPreferences.Controls.Add(Me.tpgKeys)
        Me.tabPreferences.Controls.Add(Me.tpgWorkarea)
        Me.tabPreferences.Controls.Add(Me.tpgColors)
        Me.tabPreferences.Controls.Add(Me.tpgFieldColors)
        Me.tabPreferences.Location = New System.Drawing.Point(0, 0)
        Me.tabPreferences.Name = "tabPreferences"
        Me.tabPreferences.SelectedIndex = 0
        Me.tabPreferences.Size = New System.Drawing.Size(311, 385)
        Me.tabPreferences.TabIndex = 0
        '
        'tpgKeys
        '
        Me.tpgKeys.Controls.Add(Me.chkEnterAsTab)
        Me.tpgKeys.Controls.Add(Me.chkAutoTab)
        Me.tpgKeys.Location = New System.Drawing.Point(4, 25)
        Me.tpgKeys.Name = "tpgKeys"
        Me.tpgKeys.Size = New System.Drawing.Size(310, 307)
        Me.tpgKeys.TabIndex = 2
        Me.tpgKeys.Text = "Keys"
        '
        'chkEnterAsTab
        '
        Me.chkEnterAsTab.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkEnterAsTab.Location = New System.Drawing.Point(8, 48)
        Me.chkEnterAsTab.Name = "chkEnterAsTab"
        Me.chkEnterAsTab.Size = New System.Drawing.Size(360, 34)
        Me.chkEnterAsTab.TabIndex = 1
        Me.chkEnterAsTab.Text = "EnterAsTab"
        '
        'chkAutoTab
        '
        Me.chkAutoTab.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAutoTab.Location = New System.Drawing.Point(8, 16)
        Me.chkAutoTab.Name = "chkAutoTab"
        Me.chkAutoTab.Size = New System.Drawing.Size(360, 34)
        Me.chkAutoTab.TabIndex = 0
        Me.chkAutoTab.Text = "AutoTab"
        '
        'tpgWorkarea
        '
        Me.tpgWorkarea.Controls.Add(Me.lblWorkareaInfo)
        Me.tpgWorkarea.Controls.Add(Me.chkSwitchWorkspace)
        Me.tpgWorkarea.Controls.Add(Me.chkUseWorkArea)
        Me.tpgWorkarea.Controls.Add(Me.chkAutoCloseCn8)
        Me.tpgWorkarea.Controls.Add(Me.chkCompleteCn8)
        Me.tpgWorkarea.Controls.Add(Me.chkLocalToolBar)
        Me.tpgWorkarea.Controls.Add(Me.chkAutomaticBackup)
        Me.tpgWorkarea.Controls.Add(Me.chkDontRemindBackup)
        Me.tpgWorkarea.Location = New System.Drawing.Point(4, 25)
        Me.tpgWorkarea.Name = "tpgWorkarea"
        Me.tpgWorkarea.Size = New System.Drawing.Size(303, 356)
        Me.tpgWorkarea.TabIndex = 1
        Me.tpgWorkarea.Text = "Workarea"
        '
        'lblWorkareaInfo
        '
        Me.lblWorkareaInfo.AutoSize = True
        Me.lblWorkareaInfo.Location = New System.Drawing.Point(16, 16)
        Me.lblWorkareaInfo.Name = "lblWorkareaInfo"
        Me.lblWorkareaInfo.Size = New System.Drawing.Size(93, 17)
        Me.lblWorkareaInfo.TabIndex = 0
        Me.lblWorkareaInfo.Text = "WorkareaInfo"
        '
        'chkSwitchWorkspace
        '
        Me.chkSwitchWorkspace.Checked = True
        Me.chkSwitchWorkspace.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSwitchWorkspace.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkSwitchWorkspace.Location = New System.Drawing.Point(16, 72)
        Me.chkSwitchWorkspace.Name = "chkSwitchWorkspace"
        Me.chkSwitchWorkspace.Size = New System.Drawing.Size(360, 34)
        Me.chkSwitchWorkspace.TabIndex = 3
        Me.chkSwitchWorkspace.Text = "SwitchWorkspace"
        '
        'chkUseWorkArea
        '
        Me.chkUseWorkArea.Checked = True
        Me.chkUseWorkArea.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseWorkArea.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkUseWorkArea.Location = New System.Drawing.Point(16, 48)
        Me.chkUseWorkArea.Name = "chkUseWorkArea"
        Me.chkUseWorkArea.Size = New System.Drawing.Size(360, 34)
        Me.chkUseWorkArea.TabIndex = 1
        Me.chkUseWorkArea.Text = "Workspace"
        '
        'chkAutoCloseCn8
        '
        Me.chkAutoCloseCn8.Checked = True
        Me.chkAutoCloseCn8.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoCloseCn8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAutoCloseCn8.Location = New System.Drawing.Point(16, 104)
        Me.chkAutoCloseCn8.Name = "chkAutoCloseCn8"
        Me.chkAutoCloseCn8.Size = New System.Drawing.Size(360, 34)
        Me.chkAutoCloseCn8.TabIndex = 4
        Me.chkAutoCloseCn8.Text = "AutoCloseCn8"
        '
        'chkCompleteCn8
        '
        Me.chkCompleteCn8.Checked = True
        Me.chkCompleteCn8.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCompleteCn8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkCompleteCn8.Location = New System.Drawing.Point(16, 104)
        Me.chkCompleteCn8.Name = "chkCompleteCn8"
        Me.chkCompleteCn8.Size = New System.Drawing.Size(360, 34)
        Me.chkCompleteCn8.TabIndex = 4
        Me.chkCompleteCn8.Text = "CompleteCn8"
        '
        'chkLocalToolBar
        '
        Me.chkLocalToolBar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkLocalToolBar.Location = New System.Drawing.Point(16, 136)
        Me.chkLocalToolBar.Name = "chkLocalToolBar"
        Me.chkLocalToolBar.Size = New System.Drawing.Size(360, 34)
        Me.chkLocalToolBar.TabIndex = 1
        Me.chkLocalToolBar.Text = "LocalToolBar"
        '
        'chkAutomaticBackup
        '
        Me.chkAutomaticBackup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAutomaticBackup.Location = New System.Drawing.Point(16, 160)
        Me.chkAutomaticBackup.Name = "chkAutomaticBackup"
        Me.chkAutomaticBackup.Size = New System.Drawing.Size(360, 34)
        Me.chkAutomaticBackup.TabIndex = 1
        Me.chkAutomaticBackup.Text = "AutomaticBackup"
        '
        'chkDontRemindBackup
        '
        Me.chkDontRemindBackup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkDontRemindBackup.Location = New System.Drawing.Point(16, 184)
        Me.chkDontRemindBackup.Name = "chkDontRemindBackup"
        Me.chkDontRemindBackup.Size = New System.Drawing.Size(360, 34)
        Me.chkDontRemindBackup.TabIndex = 1
        Me.chkDontRemindBackup.Text = "DontRemindBackup"
        '
        'tpgColors
        '
        Me.tpgColors.Controls.Add(Me.lblColorsInfo)
        Me.tpgColors.Controls.Add(Me.chkCentering)
        Me.tpgColors.Controls.Add(Me.chkUseCurrencyCode)
        Me.tpgColors.Controls.Add(Me.chkUseColoring)
        Me.tpgColors.Controls.Add(Me.lblApprovedColor)
        Me.tpgColors.Controls.Add(Me.lblSentColor)
        Me.tpgColors.Controls.Add(Me.lblArchivedColor)
        Me.tpgColors.Controls.Add(Me.btnColorDefaults)
        Me.tpgColors.Location = New System.Drawing.Point(4, 25)
        Me.tpgColors.Name = "tpgColors"
        Me.tpgColors.Size = New System.Drawing.Size(310, 307)
        Me.tpgColors.TabIndex = 0
        Me.tpgColors.Text = "Colors"
        '
        'lblColorsInfo
        '
        Me.lblColorsInfo.AutoSize = True
        Me.lblColorsInfo.Location = New System.Drawing.Point(16, 8)
        Me.lblColorsInfo.Name = "lblColorsInfo"
        Me.lblColorsInfo.Size = New System.Drawing.Size(71, 17)
        Me.lblColorsInfo.TabIndex = 0
        Me.lblColorsInfo.Text = "ColorsInfo"
        '
        'chkCentering
        '
        Me.chkCentering.Checked = True
        Me.chkCentering.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCentering.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkCentering.Location = New System.Drawing.Point(16, 96)
        Me.chkCentering.Name = "chkCentering"
        Me.chkCentering.Size = New System.Drawing.Size(360, 34)
        Me.chkCentering.TabIndex = 6
        Me.chkCentering.Text = "Centering"
        '
        'chkUseCurrencyCode
        '
        Me.chkUseCurrencyCode.Checked = True
        Me.chkUseCurrencyCode.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseCurrencyCode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkUseCurrencyCode.Location = New System.Drawing.Point(16, 32)
        Me.chkUseCurrencyCode.Name = "chkUseCurrencyCode"
        Me.chkUseCurrencyCode.Size = New System.Drawing.Size(360, 34)
        Me.chkUseCurrencyCode.TabIndex = 0
        Me.chkUseCurrencyCode.Text = "UseCurrencyCode"
        '
        'chkUseColoring
        '
        Me.chkUseColoring.Checked = True
        Me.chkUseColoring.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseColoring.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkUseColoring.Location = New System.Drawing.Point(16, 62)
        Me.chkUseColoring.Name = "chkUseColoring"
        Me.chkUseColoring.Size = New System.Drawing.Size(360, 34)
        Me.chkUseColoring.TabIndex = 1
        Me.chkUseColoring.Text = "UseColoring"
        '
        'lblApprovedColor
        '
        Me.lblApprovedColor.Location = New System.Drawing.Point(16, 175)
        Me.lblApprovedColor.Name = "lblApprovedColor"
        Me.lblApprovedColor.Size = New System.Drawing.Size(360, 22)
        Me.lblApprovedColor.TabIndex = 4
        Me.lblApprovedColor.Text = "IsApproved"
        Me.lblApprovedColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSentColor
        '
        Me.lblSentColor.Location = New System.Drawing.Point(16, 143)
        Me.lblSentColor.Name = "lblSentColor"
        Me.lblSentColor.Size = New System.Drawing.Size(360, 22)
        Me.lblSentColor.TabIndex = 3
        Me.lblSentColor.Text = "IsSent"
        Me.lblSentColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblArchivedColor
        '
        Me.lblArchivedColor.Location = New System.Drawing.Point(16, 111)
        Me.lblArchivedColor.Name = "lblArchivedColor"
        Me.lblArchivedColor.Size = New System.Drawing.Size(360, 22)
        Me.lblArchivedColor.TabIndex = 2
        Me.lblArchivedColor.Text = "IsArchived"
        Me.lblArchivedColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnColorDefaults
        '
        Me.btnColorDefaults.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnColorDefaults.Location = New System.Drawing.Point(16, 207)
        Me.btnColorDefaults.Name = "btnColorDefaults"
        Me.btnColorDefaults.Size = New System.Drawing.Size(96, 26)
        Me.btnColorDefaults.TabIndex = 5
        Me.btnColorDefaults.Text = "Defaults"
        '
        'tpgFieldColors
        '
        Me.tpgFieldColors.Controls.Add(Me.lblFieldColorsInfo)
        Me.tpgFieldColors.Controls.Add(Me.lblOptionalFieldColor)
        Me.tpgFieldColors.Controls.Add(Me.lblEmptyFieldColor)
        Me.tpgFieldColors.Controls.Add(Me.lblCorrectFieldColor)
        Me.tpgFieldColors.Controls.Add(Me.lblInvalidFieldColor)
        Me.tpgFieldColors.Controls.Add(Me.btnFieldColorDefaults)
        Me.tpgFieldColors.Location = New System.Drawing.Point(4, 25)
        Me.tpgFieldColors.Name = "tpgFieldColors"
        Me.tpgFieldColors.Size = New System.Drawing.Size(310, 307)
        Me.tpgFieldColors.TabIndex = 3
        Me.tpgFieldColors.Text = "FieldColors"
        '
        'lblFieldColorsInfo
        '
        Me.lblFieldColorsInfo.AutoSize = True
        Me.lblFieldColorsInfo.Location = New System.Drawing.Point(16, 16)
        Me.lblFieldColorsInfo.Name = "lblFieldColorsInfo"
        Me.lblFieldColorsInfo.Size = New System.Drawing.Size(101, 17)
        Me.lblFieldColorsInfo.TabIndex = 0
        Me.lblFieldColorsInfo.Text = "FieldColorsInfo"
        '
        'lblOptionalFieldColor
        '
        Me.lblOptionalFieldColor.Location = New System.Drawing.Point(8, 56)
        Me.lblOptionalFieldColor.Name = "lblOptionalFieldColor"
        Me.lblOptionalFieldColor.Size = New System.Drawing.Size(360, 22)
        Me.lblOptionalFieldColor.TabIndex = 1
        Me.lblOptionalFieldColor.Text = "Default"
        Me.lblOptionalFieldColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblEmptyFieldColor
        '
        Me.lblEmptyFieldColor.Location = New System.Drawing.Point(8, 96)
        Me.lblEmptyFieldColor.Name = "lblEmptyFieldColor"
        Me.lblEmptyFieldColor.Size = New System.Drawing.Size(360, 22)
        Me.lblEmptyFieldColor.TabIndex = 2
        Me.lblEmptyFieldColor.Text = "Empty"
        Me.lblEmptyFieldColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCorrectFieldColor
        '
        Me.lblCorrectFieldColor.Location = New System.Drawing.Point(8, 128)
        Me.lblCorrectFieldColor.Name = "lblCorrectFieldColor"
        Me.lblCorrectFieldColor.Size = New System.Drawing.Size(360, 22)
        Me.lblCorrectFieldColor.TabIndex = 3
        Me.lblCorrectFieldColor.Text = "Mandatory"
        Me.lblCorrectFieldColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblInvalidFieldColor
        '
        Me.lblInvalidFieldColor.Location = New System.Drawing.Point(8, 160)
        Me.lblInvalidFieldColor.Name = "lblInvalidFieldColor"
        Me.lblInvalidFieldColor.Size = New System.Drawing.Size(360, 22)
        Me.lblInvalidFieldColor.TabIndex = 4
        Me.lblInvalidFieldColor.Text = "Error"
        Me.lblInvalidFieldColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnFieldColorDefaults
        '
        Me.btnFieldColorDefaults.BackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.btnFieldColorDefaults.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFieldColorDefaults.Location = New System.Drawing.Point(8, 200)
        Me.btnFieldColorDefaults.Name = "btnFieldColorDefaults"
        Me.btnFieldColorDefaults.Size = New System.Drawing.Size(96, 26)
        Me.btnFieldColorDefaults.TabIndex = 5
        Me.btnFieldColorDefaults.Text = "Defaults"
        Me.btnFieldColorDefaults.UseVisualStyleBackColor = False
        '
        'dlgColor
        '
        Me.dlgColor.AnyColor = True
        '
        'Preferences
        '
        Me.ClientSize = New System.Drawing.Size(376, 499)
        Me.Name = "Preferences"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.PanelContents.ResumeLayout(False)
        Me.tabPreferences.ResumeLayout(False)
        Me.tpgKeys.ResumeLayout(False)
        Me.tpgWorkarea.ResumeLayout(False)
        Me.tpgWorkarea.PerformLayout()
        Me.tpgColors.ResumeLayout(False)
        Me.tpgColors.PerformLayout()
        Me.tpgFieldColors.ResumeLayout(False)
        Me.tpgFieldColors.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

  Private WithEvents tabPreferences As System.Windows.Forms.TabControl
  Private WithEvents tpgColors As System.Windows.Forms.TabPage
  Private WithEvents chkUseColoring As Gui.Controls.FlatCheckBox
  Private WithEvents dlgColor As System.Windows.Forms.ColorDialog
  Private WithEvents lblArchivedColor As System.Windows.Forms.Label
  Private WithEvents lblSentColor As System.Windows.Forms.Label
  Private WithEvents lblApprovedColor As System.Windows.Forms.Label
  Private WithEvents btnColorDefaults As Gui.Controls.FlatButton
  Private WithEvents tpgWorkarea As System.Windows.Forms.TabPage
  Private WithEvents chkUseWorkArea As Gui.Controls.FlatCheckBox
  Private WithEvents lblColorsInfo As System.Windows.Forms.Label
  Private WithEvents lblWorkareaInfo As System.Windows.Forms.Label
  Private WithEvents tpgKeys As System.Windows.Forms.TabPage
  Private WithEvents chkAutoTab As Gui.Controls.FlatCheckBox
  Private WithEvents chkCompleteCn8 As Gui.Controls.FlatCheckBox
  Private WithEvents chkEnterAsTab As Gui.Controls.FlatCheckBox
  Private WithEvents chkLocalToolBar As Gui.Controls.FlatCheckBox
  Private WithEvents chkDontRemindBackup As Gui.Controls.FlatCheckBox
  Private WithEvents chkAutomaticBackup As Gui.Controls.FlatCheckBox
  Private WithEvents chkUseCurrencyCode As Gui.Controls.FlatCheckBox
  Private WithEvents chkSwitchWorkspace As Gui.Controls.FlatCheckBox
  Private WithEvents chkAutoCloseCn8 As Gui.Controls.FlatCheckBox
  Private WithEvents chkCentering As Gui.Controls.FlatCheckBox
  Private WithEvents tpgFieldColors As System.Windows.Forms.TabPage
  Private WithEvents lblFieldColorsInfo As System.Windows.Forms.Label
  Private WithEvents lblOptionalFieldColor As System.Windows.Forms.Label
  Private WithEvents lblEmptyFieldColor As System.Windows.Forms.Label
  Private WithEvents lblCorrectFieldColor As System.Windows.Forms.Label
  Private WithEvents lblInvalidFieldColor As System.Windows.Forms.Label
  Private WithEvents btnFieldColorDefaults As Gui.Controls.FlatButton
End Class
End Namespace
