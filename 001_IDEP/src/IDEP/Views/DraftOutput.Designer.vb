Namespace IDEP.Views
Partial Class DraftOutput
    Inherits ViewX.DetailsForm

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            If (myFieldSet IsNot Nothing) Then
                myFieldSet.Dispose()
                myFieldSet = Nothing
            End If

            _outputter = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents grpRange As System.Windows.Forms.GroupBox
    Private WithEvents grpDraft As System.Windows.Forms.GroupBox
    Private WithEvents pckFrom As EntryControls.EnumEntry
    Private WithEvents pckTo As EntryControls.EnumEntry
    Private WithEvents pnlOutput As System.Windows.Forms.Panel
    Private WithEvents optDisk As Gui.Controls.FlatRadioButton
    Private WithEvents optPaper As Gui.Controls.FlatRadioButton
    Private WithEvents pnlChecks As System.Windows.Forms.Panel
    Private WithEvents chkErroneousOnly As Gui.Controls.FlatCheckBox
    Private WithEvents chkAggregate As Gui.Controls.FlatCheckBox
    Private WithEvents pckDraftFormat As EntryControls.EnumEntry
    Private WithEvents pnlPathName As System.Windows.Forms.Panel
    Private WithEvents fldPathName As EntryControls.TextEntry
    Private WithEvents btnBrowse As Gui.Controls.FlatButton
    Private WithEvents grpPrinter As System.Windows.Forms.GroupBox
    Private WithEvents lblPrinter As System.Windows.Forms.Label
    Private WithEvents pnlOrientation As System.Windows.Forms.Panel
    Private WithEvents optLandscape As Gui.Controls.FlatRadioButton
    Private WithEvents optPortrait As Gui.Controls.FlatRadioButton
    Private WithEvents chkShowUnitQualifier As Gui.Controls.FlatCheckBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpRange = New System.Windows.Forms.GroupBox
        Me.pckFrom = New EntryControls.EnumEntry
        Me.pckTo = New EntryControls.EnumEntry
        Me.grpDraft = New System.Windows.Forms.GroupBox
        Me.pnlOutput = New System.Windows.Forms.Panel
        Me.optPaper = New Gui.Controls.FlatRadioButton
        Me.optDisk = New Gui.Controls.FlatRadioButton
        Me.pnlChecks = New System.Windows.Forms.Panel
        Me.chkErroneousOnly = New Gui.Controls.FlatCheckBox
        Me.chkAggregate = New Gui.Controls.FlatCheckBox
        Me.chkShowUnitQualifier = New Gui.Controls.FlatCheckBox
        Me.pckDraftFormat = New EntryControls.EnumEntry
        Me.pnlPathName = New System.Windows.Forms.Panel
        Me.fldPathName = New EntryControls.TextEntry
        Me.btnBrowse = New Gui.Controls.FlatButton
        Me.grpPrinter = New System.Windows.Forms.GroupBox
        Me.lblPrinter = New System.Windows.Forms.Label
        Me.pnlOrientation = New System.Windows.Forms.Panel
        Me.optPortrait = New Gui.Controls.FlatRadioButton
        Me.optLandscape = New Gui.Controls.FlatRadioButton
        Me.PanelContents.SuspendLayout()
        Me.grpRange.SuspendLayout()
        Me.grpDraft.SuspendLayout()
        Me.pnlOutput.SuspendLayout()
        Me.pnlChecks.SuspendLayout()
        Me.pnlPathName.SuspendLayout()
        Me.grpPrinter.SuspendLayout()
        Me.pnlOrientation.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 364)
        Me.GroupButtons.Size = New System.Drawing.Size(518, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(518, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.AddRange(New System.Windows.Forms.Control() {Me.grpRange, Me.grpDraft, Me.grpPrinter})
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(518, 308)
        '
        'grpRange
        '
        Me.grpRange.Controls.AddRange(New System.Windows.Forms.Control() {Me.pckFrom, Me.pckTo})
        Me.grpRange.Location = New System.Drawing.Point(8, 8)
        Me.grpRange.Name = "grpRange"
        Me.grpRange.Size = New System.Drawing.Size(320, 96)
        Me.grpRange.TabIndex = 0
        Me.grpRange.TabStop = False
        '
        'pckFrom
        '
        Me.pckFrom.Alt2ndColumnFormatter = Nothing
        Me.pckFrom.CaptionWidth = 150
        Me.pckFrom.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckFrom.Field = Nothing
        Me.pckFrom.FreeEdit = False
        Me.pckFrom.Location = New System.Drawing.Point(8, 16)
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
        Me.pckTo.CaptionWidth = 150
        Me.pckTo.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckTo.Field = Nothing
        Me.pckTo.FreeEdit = False
        Me.pckTo.Location = New System.Drawing.Point(8, 48)
        Me.pckTo.Name = "pckTo"
        Me.pckTo.NoDropList = False
        Me.pckTo.OverruleAutomaticTab = False
        Me.pckTo.Size = New System.Drawing.Size(300, 24)
        Me.pckTo.TabIndex = 1
        Me.pckTo.Text = "To"
        Me.pckTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpDraft
        '
        Me.grpDraft.Controls.AddRange(New System.Windows.Forms.Control() {Me.pnlOutput, Me.pnlChecks, Me.chkShowUnitQualifier, Me.pckDraftFormat, Me.pnlPathName})
        Me.grpDraft.Location = New System.Drawing.Point(8, 112)
        Me.grpDraft.Name = "grpDraft"
        Me.grpDraft.Size = New System.Drawing.Size(496, 152)
        Me.grpDraft.TabIndex = 1
        Me.grpDraft.TabStop = False
        '
        'pnlOutput
        '
        Me.pnlOutput.Controls.AddRange(New System.Windows.Forms.Control() {Me.optPaper, Me.optDisk})
        Me.pnlOutput.Location = New System.Drawing.Point(16, 24)
        Me.pnlOutput.Name = "pnlOutput"
        Me.pnlOutput.Size = New System.Drawing.Size(460, 24)
        Me.pnlOutput.TabIndex = 6
        '
        'optPaper
        '
        Me.optPaper.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optPaper.Location = New System.Drawing.Point(0, 0)
        Me.optPaper.Name = "optPaper"
        Me.optPaper.Size = New System.Drawing.Size(230, 24)
        Me.optPaper.TabIndex = 0
        Me.optPaper.Text = "Print"
        '
        'optDisk
        '
        Me.optDisk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optDisk.Location = New System.Drawing.Point(230, 0)
        Me.optDisk.Name = "optDisk"
        Me.optDisk.Size = New System.Drawing.Size(230, 24)
        Me.optDisk.TabIndex = 1
        Me.optDisk.Text = "Disk"
        '
        'pnlChecks
        '
        Me.pnlChecks.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkErroneousOnly, Me.chkAggregate})
        Me.pnlChecks.Location = New System.Drawing.Point(16, 56)
        Me.pnlChecks.Name = "pnlChecks"
        Me.pnlChecks.Size = New System.Drawing.Size(460, 24)
        Me.pnlChecks.TabIndex = 7
        '
        'chkErroneousOnly
        '
        Me.chkErroneousOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkErroneousOnly.Location = New System.Drawing.Point(230, 0)
        Me.chkErroneousOnly.Name = "chkErroneousOnly"
        Me.chkErroneousOnly.Size = New System.Drawing.Size(230, 24)
        Me.chkErroneousOnly.TabIndex = 1
        Me.chkErroneousOnly.Text = "ErroneousOnly"
        '
        'chkAggregate
        '
        Me.chkAggregate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkAggregate.Location = New System.Drawing.Point(0, 0)
        Me.chkAggregate.Name = "chkAggregate"
        Me.chkAggregate.Size = New System.Drawing.Size(230, 24)
        Me.chkAggregate.TabIndex = 0
        Me.chkAggregate.Text = "Aggregate"
        '
        'chkShowUnitQualifier
        '
        Me.chkShowUnitQualifier.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkShowUnitQualifier.Location = New System.Drawing.Point(133, 64)
        Me.chkShowUnitQualifier.Name = "chkShowUnitQualifier"
        Me.chkShowUnitQualifier.Size = New System.Drawing.Size(230, 24)
        Me.chkShowUnitQualifier.TabIndex = 8
        Me.chkShowUnitQualifier.Text = "ShowUnitQualifier"
        '
        'pckDraftFormat
        '
        Me.pckDraftFormat.Alt2ndColumnFormatter = Nothing
        Me.pckDraftFormat.CaptionWidth = 150
        Me.pckDraftFormat.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckDraftFormat.Field = Nothing
        Me.pckDraftFormat.FreeEdit = False
        Me.pckDraftFormat.Location = New System.Drawing.Point(16, 88)
        Me.pckDraftFormat.Name = "pckDraftFormat"
        Me.pckDraftFormat.NoDropList = False
        Me.pckDraftFormat.OverruleAutomaticTab = False
        Me.pckDraftFormat.Size = New System.Drawing.Size(460, 24)
        Me.pckDraftFormat.TabIndex = 8
        Me.pckDraftFormat.Text = "DraftFormat"
        Me.pckDraftFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlPathName
        '
        Me.pnlPathName.Controls.AddRange(New System.Windows.Forms.Control() {Me.fldPathName, Me.btnBrowse})
        Me.pnlPathName.Location = New System.Drawing.Point(16, 120)
        Me.pnlPathName.Name = "pnlPathName"
        Me.pnlPathName.Size = New System.Drawing.Size(460, 24)
        Me.pnlPathName.TabIndex = 9
        '
        'fldPathName
        '
        Me.fldPathName.CaptionWidth = 150
        Me.fldPathName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldPathName.DropDownButton = False
        Me.fldPathName.Field = Nothing
        Me.fldPathName.Location = New System.Drawing.Point(0, 0)
        Me.fldPathName.Multiline = False
        Me.fldPathName.Name = "fldPathName"
        Me.fldPathName.Size = New System.Drawing.Size(432, 24)
        Me.fldPathName.TabIndex = 0
        Me.fldPathName.Text = "PathName"
        Me.fldPathName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnBrowse
        '
        Me.btnBrowse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBrowse.Location = New System.Drawing.Point(440, 0)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(20, 20)
        Me.btnBrowse.TabIndex = 1
        Me.btnBrowse.TabStop = False
        '
        'grpPrinter
        '
        Me.grpPrinter.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPrinter, Me.pnlOrientation})
        Me.grpPrinter.Location = New System.Drawing.Point(16, 272)
        Me.grpPrinter.Name = "grpPrinter"
        Me.grpPrinter.Size = New System.Drawing.Size(376, 80)
        Me.grpPrinter.TabIndex = 2
        Me.grpPrinter.TabStop = False
        Me.grpPrinter.Text = "PageOrientation"
        '
        'lblPrinter
        '
        Me.lblPrinter.AutoSize = True
        Me.lblPrinter.Location = New System.Drawing.Point(16, 20)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(50, 17)
        Me.lblPrinter.TabIndex = 0
        Me.lblPrinter.Tag = "$"
        Me.lblPrinter.Text = "Printer"
        '
        'pnlOrientation
        '
        Me.pnlOrientation.Controls.AddRange(New System.Windows.Forms.Control() {Me.optPortrait, Me.optLandscape})
        Me.pnlOrientation.Location = New System.Drawing.Point(24, 40)
        Me.pnlOrientation.Name = "pnlOrientation"
        Me.pnlOrientation.Size = New System.Drawing.Size(340, 24)
        Me.pnlOrientation.TabIndex = 1
        '
        'optPortrait
        '
        Me.optPortrait.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optPortrait.Location = New System.Drawing.Point(0, 0)
        Me.optPortrait.Name = "optPortrait"
        Me.optPortrait.Size = New System.Drawing.Size(160, 24)
        Me.optPortrait.TabIndex = 0
        Me.optPortrait.Text = "Portrait"
        '
        'optLandscape
        '
        Me.optLandscape.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optLandscape.Location = New System.Drawing.Point(200, 0)
        Me.optLandscape.Name = "optLandscape"
        Me.optLandscape.Size = New System.Drawing.Size(160, 24)
        Me.optLandscape.TabIndex = 1
        Me.optLandscape.Text = "Landscape"
        '
        'DraftOutput
        '
        Me.ClientSize = New System.Drawing.Size(520, 416)
        Me.Name = "DraftOutput"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.PanelContents.ResumeLayout(False)
        Me.grpRange.ResumeLayout(False)
        Me.grpDraft.ResumeLayout(False)
        Me.pnlOutput.ResumeLayout(False)
        Me.pnlChecks.ResumeLayout(False)
        Me.pnlPathName.ResumeLayout(False)
        Me.grpPrinter.ResumeLayout(False)
        Me.grpPrinter.PerformLayout()
        Me.pnlOrientation.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


End Class
End Namespace
