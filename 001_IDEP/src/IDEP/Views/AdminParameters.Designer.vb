Option Strict Off
Option Explicit On
Namespace IDEP.Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdminParameters
#Region "Windows Form Designer generated code "
	Inherits ViewX.DetailsForm
	
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	
	'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
            myFieldSet = Nothing
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Private WithEvents btnPrint As Gui.Controls.FlatButton
	Private WithEvents grpContents As System.Windows.Forms.GroupBox
	Private WithEvents fldIncrementalNumber As EntryControls.NumberEntry
	Private WithEvents pnlOutputPath As System.Windows.Forms.Panel
	Private WithEvents fldTelecomOutputPath As EntryControls.TextEntry
	Private WithEvents pnlInputPath As System.Windows.Forms.Panel
	Private WithEvents fldTelecomInputPath As EntryControls.TextEntry
	Private WithEvents fldWorkstation As EntryControls.TextEntry
	Private WithEvents fldReverseRoutingAddress As EntryControls.TextEntry
	Private WithEvents fldOfficialByEmail As EntryControls.EnumEntry
	Private WithEvents fldOfficialByFtp As EntryControls.EnumEntry
	Private WithEvents fldOfficialByTelecom As EntryControls.EnumEntry
	Private WithEvents fldOfficialOnDiskette As EntryControls.EnumEntry
	Private WithEvents fldOfficialByPost As EntryControls.EnumEntry
	Private WithEvents fldLastInterchangeNumber As EntryControls.NumberEntry
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnPrint = New Gui.Controls.FlatButton
        Me.grpContents = New System.Windows.Forms.GroupBox
        Me.pnlSwitches = New System.Windows.Forms.Panel
        Me.fldOfficialByInternet = New EntryControls.EnumEntry
        Me.fldOfficialByEmail = New EntryControls.EnumEntry
        Me.fldOfficialByFtp = New EntryControls.EnumEntry
        Me.fldOfficialByTelecom = New EntryControls.EnumEntry
        Me.fldOfficialOnDiskette = New EntryControls.EnumEntry
        Me.fldOfficialByPost = New EntryControls.EnumEntry
        Me.pnlInputPath = New System.Windows.Forms.Panel
        Me.fldTelecomInputPath = New EntryControls.TextEntry
        Me.btnInputPath = New Gui.Controls.FlatButton
        Me.pnlOutputPath = New System.Windows.Forms.Panel
        Me.fldTelecomOutputPath = New EntryControls.TextEntry
        Me.btnOutputPath = New Gui.Controls.FlatButton
        Me.pnlStuff = New System.Windows.Forms.Panel
        Me.fldReverseRoutingAddress = New EntryControls.TextEntry
        Me.fldWorkstation = New EntryControls.TextEntry
        Me.fldLastInterchangeNumber = New EntryControls.NumberEntry
        Me.fldIncrementalNumber = New EntryControls.NumberEntry
        Me.fldArchiveEnabled = New EntryControls.EnumEntry
        Me.fldAutomaticEuro = New EntryControls.EnumEntry
        Me.GroupButtons.SuspendLayout()
        Me.PanelContents.SuspendLayout()
        Me.grpContents.SuspendLayout()
        Me.pnlSwitches.SuspendLayout()
        Me.pnlInputPath.SuspendLayout()
        Me.pnlOutputPath.SuspendLayout()
        Me.pnlStuff.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Controls.Add(Me.btnPrint)
        Me.GroupButtons.Location = New System.Drawing.Point(1, 332)
        Me.GroupButtons.Size = New System.Drawing.Size(662, 52)
        Me.GroupButtons.Controls.SetChildIndex(Me.btnPrint, 0)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(662, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.grpContents)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(662, 276)
        '
        'btnPrint
        '
        Me.btnPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPrint.Location = New System.Drawing.Point(160, 13)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(96, 26)
        Me.btnPrint.TabIndex = 5
        Me.btnPrint.Text = "Print"
        '
        'grpContents
        '
        Me.grpContents.Controls.Add(Me.pnlSwitches)
        Me.grpContents.Controls.Add(Me.pnlInputPath)
        Me.grpContents.Controls.Add(Me.pnlOutputPath)
        Me.grpContents.Controls.Add(Me.pnlStuff)
        Me.grpContents.Controls.Add(Me.fldArchiveEnabled)
        Me.grpContents.Controls.Add(Me.fldAutomaticEuro)
        Me.grpContents.Location = New System.Drawing.Point(0, 0)
        Me.grpContents.Name = "grpContents"
        Me.grpContents.Size = New System.Drawing.Size(640, 272)
        Me.grpContents.TabIndex = 0
        Me.grpContents.TabStop = False
        '
        'pnlSwitches
        '
        Me.pnlSwitches.Controls.Add(Me.fldOfficialByEmail)
        Me.pnlSwitches.Controls.Add(Me.fldOfficialByInternet)
        Me.pnlSwitches.Controls.Add(Me.fldOfficialByFtp)
        Me.pnlSwitches.Controls.Add(Me.fldOfficialByTelecom)
        Me.pnlSwitches.Controls.Add(Me.fldOfficialOnDiskette)
        Me.pnlSwitches.Controls.Add(Me.fldOfficialByPost)
        Me.pnlSwitches.Location = New System.Drawing.Point(8, 16)
        Me.pnlSwitches.Name = "pnlSwitches"
        Me.pnlSwitches.Size = New System.Drawing.Size(592, 96)
        Me.pnlSwitches.TabIndex = 0
        Me.pnlSwitches.Tag = "-"
        '
        'fldOfficialByInternet
        '
        Me.fldOfficialByInternet.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialByInternet.AutoEllipsis = True
        Me.fldOfficialByInternet.CaptionWidth = 210
        Me.fldOfficialByInternet.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialByInternet.Field = Nothing
        Me.fldOfficialByInternet.FreeEdit = False
        Me.fldOfficialByInternet.Location = New System.Drawing.Point(296, 69)
        Me.fldOfficialByInternet.Name = "fldOfficialByInternet"
        Me.fldOfficialByInternet.NoDropList = False
        Me.fldOfficialByInternet.OverruleAutomaticTab = False
        Me.fldOfficialByInternet.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialByInternet.TabIndex = 5
        Me.fldOfficialByInternet.Text = "OfficialByInternet"
        Me.fldOfficialByInternet.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOfficialByEmail
        '
        Me.fldOfficialByEmail.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialByEmail.AutoEllipsis = True
        Me.fldOfficialByEmail.CaptionWidth = 210
        Me.fldOfficialByEmail.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialByEmail.Field = Nothing
        Me.fldOfficialByEmail.FreeEdit = False
        Me.fldOfficialByEmail.Location = New System.Drawing.Point(8, 8)
        Me.fldOfficialByEmail.Name = "fldOfficialByEmail"
        Me.fldOfficialByEmail.NoDropList = False
        Me.fldOfficialByEmail.OverruleAutomaticTab = False
        Me.fldOfficialByEmail.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialByEmail.TabIndex = 0
        Me.fldOfficialByEmail.Text = "OfficialByEmail"
        Me.fldOfficialByEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOfficialByFtp
        '
        Me.fldOfficialByFtp.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialByFtp.AutoEllipsis = True
        Me.fldOfficialByFtp.CaptionWidth = 210
        Me.fldOfficialByFtp.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialByFtp.Field = Nothing
        Me.fldOfficialByFtp.FreeEdit = False
        Me.fldOfficialByFtp.Location = New System.Drawing.Point(8, 40)
        Me.fldOfficialByFtp.Name = "fldOfficialByFtp"
        Me.fldOfficialByFtp.NoDropList = False
        Me.fldOfficialByFtp.OverruleAutomaticTab = False
        Me.fldOfficialByFtp.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialByFtp.TabIndex = 1
        Me.fldOfficialByFtp.Text = "OfficialByFtp"
        Me.fldOfficialByFtp.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOfficialByTelecom
        '
        Me.fldOfficialByTelecom.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialByTelecom.AutoEllipsis = True
        Me.fldOfficialByTelecom.CaptionWidth = 210
        Me.fldOfficialByTelecom.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialByTelecom.Field = Nothing
        Me.fldOfficialByTelecom.FreeEdit = False
        Me.fldOfficialByTelecom.Location = New System.Drawing.Point(293, 8)
        Me.fldOfficialByTelecom.Name = "fldOfficialByTelecom"
        Me.fldOfficialByTelecom.NoDropList = False
        Me.fldOfficialByTelecom.OverruleAutomaticTab = False
        Me.fldOfficialByTelecom.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialByTelecom.TabIndex = 3
        Me.fldOfficialByTelecom.Text = "OfficialByTelecom"
        Me.fldOfficialByTelecom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOfficialOnDiskette
        '
        Me.fldOfficialOnDiskette.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialOnDiskette.AutoEllipsis = True
        Me.fldOfficialOnDiskette.CaptionWidth = 210
        Me.fldOfficialOnDiskette.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialOnDiskette.Field = Nothing
        Me.fldOfficialOnDiskette.FreeEdit = False
        Me.fldOfficialOnDiskette.Location = New System.Drawing.Point(296, 40)
        Me.fldOfficialOnDiskette.Name = "fldOfficialOnDiskette"
        Me.fldOfficialOnDiskette.NoDropList = False
        Me.fldOfficialOnDiskette.OverruleAutomaticTab = False
        Me.fldOfficialOnDiskette.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialOnDiskette.TabIndex = 4
        Me.fldOfficialOnDiskette.Text = "OfficialOnDiskette"
        Me.fldOfficialOnDiskette.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOfficialByPost
        '
        Me.fldOfficialByPost.Alt2ndColumnFormatter = Nothing
        Me.fldOfficialByPost.AutoEllipsis = True
        Me.fldOfficialByPost.CaptionWidth = 210
        Me.fldOfficialByPost.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOfficialByPost.Field = Nothing
        Me.fldOfficialByPost.FreeEdit = False
        Me.fldOfficialByPost.Location = New System.Drawing.Point(8, 72)
        Me.fldOfficialByPost.Name = "fldOfficialByPost"
        Me.fldOfficialByPost.NoDropList = False
        Me.fldOfficialByPost.OverruleAutomaticTab = False
        Me.fldOfficialByPost.Size = New System.Drawing.Size(280, 24)
        Me.fldOfficialByPost.TabIndex = 2
        Me.fldOfficialByPost.Text = "OfficialByPost"
        Me.fldOfficialByPost.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlInputPath
        '
        Me.pnlInputPath.Controls.Add(Me.fldTelecomInputPath)
        Me.pnlInputPath.Controls.Add(Me.btnInputPath)
        Me.pnlInputPath.Location = New System.Drawing.Point(8, 104)
        Me.pnlInputPath.Name = "pnlInputPath"
        Me.pnlInputPath.Size = New System.Drawing.Size(592, 24)
        Me.pnlInputPath.TabIndex = 1
        '
        'fldTelecomInputPath
        '
        Me.fldTelecomInputPath.AutoEllipsis = True
        Me.fldTelecomInputPath.CaptionWidth = 170
        Me.fldTelecomInputPath.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldTelecomInputPath.DropDownButton = False
        Me.fldTelecomInputPath.Field = Nothing
        Me.fldTelecomInputPath.Location = New System.Drawing.Point(0, 0)
        Me.fldTelecomInputPath.Multiline = False
        Me.fldTelecomInputPath.Name = "fldTelecomInputPath"
        Me.fldTelecomInputPath.Size = New System.Drawing.Size(554, 24)
        Me.fldTelecomInputPath.TabIndex = 0
        Me.fldTelecomInputPath.Text = "TelecomInputPath"
        Me.fldTelecomInputPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnInputPath
        '
        Me.btnInputPath.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnInputPath.Location = New System.Drawing.Point(560, 0)
        Me.btnInputPath.Name = "btnInputPath"
        Me.btnInputPath.Size = New System.Drawing.Size(20, 20)
        Me.btnInputPath.TabIndex = 1
        Me.btnInputPath.TabStop = False
        '
        'pnlOutputPath
        '
        Me.pnlOutputPath.Controls.Add(Me.fldTelecomOutputPath)
        Me.pnlOutputPath.Controls.Add(Me.btnOutputPath)
        Me.pnlOutputPath.Location = New System.Drawing.Point(8, 136)
        Me.pnlOutputPath.Name = "pnlOutputPath"
        Me.pnlOutputPath.Size = New System.Drawing.Size(592, 24)
        Me.pnlOutputPath.TabIndex = 2
        '
        'fldTelecomOutputPath
        '
        Me.fldTelecomOutputPath.AutoEllipsis = True
        Me.fldTelecomOutputPath.CaptionWidth = 170
        Me.fldTelecomOutputPath.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldTelecomOutputPath.DropDownButton = False
        Me.fldTelecomOutputPath.Field = Nothing
        Me.fldTelecomOutputPath.Location = New System.Drawing.Point(0, 0)
        Me.fldTelecomOutputPath.Multiline = False
        Me.fldTelecomOutputPath.Name = "fldTelecomOutputPath"
        Me.fldTelecomOutputPath.Size = New System.Drawing.Size(554, 24)
        Me.fldTelecomOutputPath.TabIndex = 0
        Me.fldTelecomOutputPath.Text = "TelecomOutputPath"
        Me.fldTelecomOutputPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnOutputPath
        '
        Me.btnOutputPath.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOutputPath.Location = New System.Drawing.Point(560, 0)
        Me.btnOutputPath.Name = "btnOutputPath"
        Me.btnOutputPath.Size = New System.Drawing.Size(20, 20)
        Me.btnOutputPath.TabIndex = 1
        Me.btnOutputPath.TabStop = False
        '
        'pnlStuff
        '
        Me.pnlStuff.Controls.Add(Me.fldReverseRoutingAddress)
        Me.pnlStuff.Controls.Add(Me.fldWorkstation)
        Me.pnlStuff.Controls.Add(Me.fldLastInterchangeNumber)
        Me.pnlStuff.Controls.Add(Me.fldIncrementalNumber)
        Me.pnlStuff.Location = New System.Drawing.Point(16, 176)
        Me.pnlStuff.Name = "pnlStuff"
        Me.pnlStuff.Size = New System.Drawing.Size(584, 64)
        Me.pnlStuff.TabIndex = 6
        Me.pnlStuff.Tag = "-"
        '
        'fldReverseRoutingAddress
        '
        Me.fldReverseRoutingAddress.AutoEllipsis = True
        Me.fldReverseRoutingAddress.CaptionWidth = 170
        Me.fldReverseRoutingAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldReverseRoutingAddress.DropDownButton = False
        Me.fldReverseRoutingAddress.Field = Nothing
        Me.fldReverseRoutingAddress.Location = New System.Drawing.Point(0, 0)
        Me.fldReverseRoutingAddress.Multiline = False
        Me.fldReverseRoutingAddress.Name = "fldReverseRoutingAddress"
        Me.fldReverseRoutingAddress.Size = New System.Drawing.Size(312, 24)
        Me.fldReverseRoutingAddress.TabIndex = 4
        Me.fldReverseRoutingAddress.Text = "ReverseRoutingAddress"
        Me.fldReverseRoutingAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldWorkstation
        '
        Me.fldWorkstation.AutoEllipsis = True
        Me.fldWorkstation.CaptionWidth = 170
        Me.fldWorkstation.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.fldWorkstation.DropDownButton = False
        Me.fldWorkstation.Field = Nothing
        Me.fldWorkstation.Location = New System.Drawing.Point(344, 0)
        Me.fldWorkstation.Multiline = False
        Me.fldWorkstation.Name = "fldWorkstation"
        Me.fldWorkstation.Size = New System.Drawing.Size(208, 24)
        Me.fldWorkstation.TabIndex = 3
        Me.fldWorkstation.Text = "Workstation"
        Me.fldWorkstation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldLastInterchangeNumber
        '
        Me.fldLastInterchangeNumber.AutoEllipsis = True
        Me.fldLastInterchangeNumber.CaptionWidth = 170
        Me.fldLastInterchangeNumber.DropDownButton = False
        Me.fldLastInterchangeNumber.Field = Nothing
        Me.fldLastInterchangeNumber.Location = New System.Drawing.Point(0, 32)
        Me.fldLastInterchangeNumber.Name = "fldLastInterchangeNumber"
        Me.fldLastInterchangeNumber.Size = New System.Drawing.Size(224, 24)
        Me.fldLastInterchangeNumber.TabIndex = 0
        Me.fldLastInterchangeNumber.Text = "LastInterchangeNumber"
        Me.fldLastInterchangeNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldIncrementalNumber
        '
        Me.fldIncrementalNumber.AutoEllipsis = True
        Me.fldIncrementalNumber.CaptionWidth = 210
        Me.fldIncrementalNumber.DropDownButton = False
        Me.fldIncrementalNumber.Field = Nothing
        Me.fldIncrementalNumber.Location = New System.Drawing.Point(304, 32)
        Me.fldIncrementalNumber.Name = "fldIncrementalNumber"
        Me.fldIncrementalNumber.Size = New System.Drawing.Size(264, 24)
        Me.fldIncrementalNumber.TabIndex = 1
        Me.fldIncrementalNumber.Text = "IncrementalNumber"
        Me.fldIncrementalNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldArchiveEnabled
        '
        Me.fldArchiveEnabled.Alt2ndColumnFormatter = Nothing
        Me.fldArchiveEnabled.AutoEllipsis = True
        Me.fldArchiveEnabled.CaptionWidth = 210
        Me.fldArchiveEnabled.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldArchiveEnabled.Field = Nothing
        Me.fldArchiveEnabled.FreeEdit = False
        Me.fldArchiveEnabled.Location = New System.Drawing.Point(16, 238)
        Me.fldArchiveEnabled.Name = "fldArchiveEnabled"
        Me.fldArchiveEnabled.NoDropList = False
        Me.fldArchiveEnabled.OverruleAutomaticTab = False
        Me.fldArchiveEnabled.Size = New System.Drawing.Size(280, 24)
        Me.fldArchiveEnabled.TabIndex = 7
        Me.fldArchiveEnabled.Text = "ArchiveEnabled"
        Me.fldArchiveEnabled.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldAutomaticEuro
        '
        Me.fldAutomaticEuro.Alt2ndColumnFormatter = Nothing
        Me.fldAutomaticEuro.AutoEllipsis = True
        Me.fldAutomaticEuro.CaptionWidth = 210
        Me.fldAutomaticEuro.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldAutomaticEuro.Field = Nothing
        Me.fldAutomaticEuro.FreeEdit = False
        Me.fldAutomaticEuro.Location = New System.Drawing.Point(301, 238)
        Me.fldAutomaticEuro.Name = "fldAutomaticEuro"
        Me.fldAutomaticEuro.NoDropList = False
        Me.fldAutomaticEuro.OverruleAutomaticTab = False
        Me.fldAutomaticEuro.Size = New System.Drawing.Size(280, 24)
        Me.fldAutomaticEuro.TabIndex = 8
        Me.fldAutomaticEuro.Text = "AutomaticEuro"
        Me.fldAutomaticEuro.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AdminParameters
        '
        Me.ClientSize = New System.Drawing.Size(664, 384)
        Me.MinimumSize = New System.Drawing.Size(0, 0)
        Me.Name = "AdminParameters"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.GroupButtons.ResumeLayout(False)
        Me.GroupButtons.PerformLayout()
        Me.PanelContents.ResumeLayout(False)
        Me.grpContents.ResumeLayout(False)
        Me.pnlSwitches.ResumeLayout(False)
        Me.pnlInputPath.ResumeLayout(False)
        Me.pnlOutputPath.ResumeLayout(False)
        Me.pnlStuff.ResumeLayout(False)
        Me.ResumeLayout(False)

End Sub
	Private WithEvents btnInputPath As Gui.Controls.FlatButton
	Private WithEvents btnOutputPath As Gui.Controls.FlatButton
	Private WithEvents pnlSwitches As System.Windows.Forms.Panel
	Private WithEvents fldArchiveEnabled As EntryControls.EnumEntry
	Private WithEvents fldAutomaticEuro As EntryControls.EnumEntry
	Private WithEvents fldOfficialByInternet As EntryControls.EnumEntry
    Private WithEvents pnlStuff As System.Windows.Forms.Panel
#End Region
End Class
End Namespace
