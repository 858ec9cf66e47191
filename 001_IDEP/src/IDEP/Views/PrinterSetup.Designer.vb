Namespace IDEP.Views

Partial Public Class PrinterSetup

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
			If _printers IsNot Nothing Then
				_printers.Clear()
				_printers = Nothing
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	#Region "Windows Form Designer generated code"

	' Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	<DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.grpContents = New System.Windows.Forms.GroupBox
		Me.lblDefaultPrinter = New System.Windows.Forms.Label
		Me.pckPrinters = New EntryControls.EnumEntry
		Me.pnlRadio = New System.Windows.Forms.Panel
		Me.lblPageOrientation = New System.Windows.Forms.Label
		Me.optPortrait = New Gui.Controls.FlatRadioButton
		Me.optLandscape = New Gui.Controls.FlatRadioButton
		Me.pnlButtons = New System.Windows.Forms.Panel
		Me.chkSafePrinting = New Gui.Controls.FlatCheckBox
		Me.btnTest = New Gui.Controls.FlatButton
		Me.PanelContents.SuspendLayout()
		Me.grpContents.SuspendLayout()
		Me.pnlRadio.SuspendLayout()
		Me.pnlButtons.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupButtons
		'
		Me.GroupButtons.Location = New System.Drawing.Point(1, 308)
		Me.GroupButtons.Size = New System.Drawing.Size(360, 52)
		'
		'GroupTop
		'
		Me.GroupTop.Size = New System.Drawing.Size(360, 56)
		'
		'PanelContents
		'
		Me.PanelContents.Controls.Add(Me.grpContents)
		Me.PanelContents.Size = New System.Drawing.Size(360, 252)
		'
		'grpContents
		'
		Me.grpContents.Controls.Add(Me.lblDefaultPrinter)
		Me.grpContents.Controls.Add(Me.pckPrinters)
		Me.grpContents.Controls.Add(Me.pnlRadio)
		Me.grpContents.Controls.Add(Me.pnlButtons)
		Me.grpContents.Location = New System.Drawing.Point(16, 8)
		Me.grpContents.Name = "grpContents"
		Me.grpContents.Size = New System.Drawing.Size(320, 232)
		Me.grpContents.TabIndex = 0
		Me.grpContents.TabStop = False
		'
		'lblDefaultPrinter
		'
		Me.lblDefaultPrinter.Location = New System.Drawing.Point(24, 24)
		Me.lblDefaultPrinter.Name = "lblDefaultPrinter"
		Me.lblDefaultPrinter.Size = New System.Drawing.Size(288, 23)
		Me.lblDefaultPrinter.TabIndex = 0
		Me.lblDefaultPrinter.Text = "DefaultPrinter"
		Me.lblDefaultPrinter.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'pckPrinters
		'
		Me.pckPrinters.Alt2ndColumnFormatter = Nothing
		Me.pckPrinters.CaptionWidth = 1
		Me.pckPrinters.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
		Me.pckPrinters.Field = Nothing
		Me.pckPrinters.FreeEdit = False
		Me.pckPrinters.Location = New System.Drawing.Point(16, 48)
		Me.pckPrinters.Name = "pckPrinters"
		Me.pckPrinters.NoDropList = False
		Me.pckPrinters.OverruleAutomaticTab = False
		Me.pckPrinters.Size = New System.Drawing.Size(300, 24)
		Me.pckPrinters.TabIndex = 1
		Me.pckPrinters.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'pnlRadio
		'
		Me.pnlRadio.Controls.Add(Me.lblPageOrientation)
		Me.pnlRadio.Controls.Add(Me.optPortrait)
		Me.pnlRadio.Controls.Add(Me.optLandscape)
		Me.pnlRadio.Location = New System.Drawing.Point(24, 88)
		Me.pnlRadio.Name = "pnlRadio"
		Me.pnlRadio.Size = New System.Drawing.Size(248, 96)
		Me.pnlRadio.TabIndex = 2
		'
		'lblPageOrientation
		'
		Me.lblPageOrientation.Location = New System.Drawing.Point(0, 0)
		Me.lblPageOrientation.Name = "lblPageOrientation"
		Me.lblPageOrientation.Size = New System.Drawing.Size(232, 23)
		Me.lblPageOrientation.TabIndex = 0
		Me.lblPageOrientation.Text = "PageOrientation"
		'
		'optPortrait
		'
		Me.optPortrait.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optPortrait.Location = New System.Drawing.Point(0, 32)
		Me.optPortrait.Name = "optPortrait"
		Me.optPortrait.Size = New System.Drawing.Size(232, 24)
		Me.optPortrait.TabIndex = 1
		Me.optPortrait.Text = "Portrait"
		'
		'optLandscape
		'
		Me.optLandscape.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.optLandscape.Location = New System.Drawing.Point(0, 64)
		Me.optLandscape.Name = "optLandscape"
		Me.optLandscape.Size = New System.Drawing.Size(232, 24)
		Me.optLandscape.TabIndex = 2
		Me.optLandscape.Text = "Landscape"
		'
		'pnlButtons
		'
		Me.pnlButtons.Controls.Add(Me.chkSafePrinting)
		Me.pnlButtons.Controls.Add(Me.btnTest)
		Me.pnlButtons.Location = New System.Drawing.Point(16, 192)
		Me.pnlButtons.Name = "pnlButtons"
		Me.pnlButtons.Size = New System.Drawing.Size(216, 24)
		Me.pnlButtons.TabIndex = 3
		'
		'chkSafePrinting
		'
		Me.chkSafePrinting.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.chkSafePrinting.Location = New System.Drawing.Point(0, 0)
		Me.chkSafePrinting.Name = "chkSafePrinting"
		Me.chkSafePrinting.Size = New System.Drawing.Size(104, 24)
		Me.chkSafePrinting.TabIndex = 0
		Me.chkSafePrinting.Text = "SafePrinting"
		'
		'btnTest
		'
		Me.btnTest.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnTest.Location = New System.Drawing.Point(104, 0)
		Me.btnTest.Name = "btnTest"
		Me.btnTest.Size = New System.Drawing.Size(96, 26)
		Me.btnTest.TabIndex = 1
		Me.btnTest.Text = "Test"
		'
		'PrinterSetup
		'
		Me.ClientSize = New System.Drawing.Size(362, 360)
		Me.Name = "PrinterSetup"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.PanelContents.ResumeLayout(False)
		Me.grpContents.ResumeLayout(False)
		Me.pnlRadio.ResumeLayout(False)
		Me.pnlButtons.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

	Private WithEvents grpContents As GroupBox
	Private WithEvents btnTest As Gui.Controls.FlatButton
	Private WithEvents chkSafePrinting As Gui.Controls.FlatCheckBox
	Private WithEvents pckPrinters As EntryControls.EnumEntry
	Private WithEvents lblDefaultPrinter As Label
	Private WithEvents pnlButtons As Panel
	Private WithEvents pnlRadio As Panel
	Private WithEvents lblPageOrientation As Label
	Private WithEvents optPortrait As Gui.Controls.FlatRadioButton
	Private WithEvents optLandscape As Gui.Controls.FlatRadioButton

	#End Region

End Class

End Namespace
