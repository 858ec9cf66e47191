Namespace IDEP.Views
Partial Class Report
    Inherits ViewX.DetailsForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not (myFieldSet Is Nothing) Then
                myFieldSet.Dispose()
                myFieldSet = Nothing
            End If
            If Not _outputter Is Nothing Then
                _outputter.Dispose()
                _outputter =  Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents grpOptions As System.Windows.Forms.GroupBox
    Private WithEvents grpReport As System.Windows.Forms.GroupBox
    Private WithEvents optPartnerCountry As Gui.Controls.FlatRadioButton
    Private WithEvents optOriginCountry As Gui.Controls.FlatRadioButton
    Private WithEvents optPartnerVat As Gui.Controls.FlatRadioButton
    Private WithEvents optTotalsByPsi As Gui.Controls.FlatRadioButton
    Private WithEvents optCn8Code As Gui.Controls.FlatRadioButton
    Private WithEvents optTransactionsByPartner As Gui.Controls.FlatRadioButton
    Private WithEvents optProcedure As Gui.Controls.FlatRadioButton
    Private WithEvents pckReturnFlow As EntryControls.EnumEntry
    Private WithEvents pckFromPeriod As EntryControls.EnumEntry
    Private WithEvents pckToPeriod As EntryControls.EnumEntry
    Private WithEvents chkUsePsiGoodsCode As Gui.Controls.FlatCheckBox
    Private WithEvents lblSelection As System.Windows.Forms.Label
    Private WithEvents pckSelection As EntryControls.EnumEntry
    Private WithEvents lblPrinter As System.Windows.Forms.Label
    Private WithEvents pnlOrientation As System.Windows.Forms.Panel
    Private WithEvents optPortrait As Gui.Controls.FlatRadioButton
    Private WithEvents optLandscape As Gui.Controls.FlatRadioButton
    Private WithEvents optSpecialTotal As Gui.Controls.FlatRadioButton
    Private WithEvents chkShowUnitQualifier As Gui.Controls.FlatCheckBox
    Friend WithEvents pckReturnNumber As EntryControls.EnumEntry

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.grpOptions = New System.Windows.Forms.GroupBox()
        Me.optPartnerCountry = New Gui.Controls.FlatRadioButton()
        Me.optOriginCountry = New Gui.Controls.FlatRadioButton()
        Me.optPartnerVat = New Gui.Controls.FlatRadioButton()
        Me.optTotalsByPsi = New Gui.Controls.FlatRadioButton()
        Me.optCn8Code = New Gui.Controls.FlatRadioButton()
        Me.optProcedure = New Gui.Controls.FlatRadioButton()
        Me.optTransactionsByPartner = New Gui.Controls.FlatRadioButton()
        Me.optSpecialTotal = New Gui.Controls.FlatRadioButton()
        Me.grpReport = New System.Windows.Forms.GroupBox()
        Me.pckReturnFlow = New EntryControls.EnumEntry()
        Me.pckFromPeriod = New EntryControls.EnumEntry()
        Me.pckToPeriod = New EntryControls.EnumEntry()
        Me.pckReturnNumber = New EntryControls.EnumEntry()
        Me.lblSelection = New System.Windows.Forms.Label()
        Me.pckSelection = New EntryControls.EnumEntry()
        Me.chkShowUnitQualifier = New Gui.Controls.FlatCheckBox()
        Me.chkUsePsiGoodsCode = New Gui.Controls.FlatCheckBox()
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.pnlOrientation = New System.Windows.Forms.Panel()
        Me.optPortrait = New Gui.Controls.FlatRadioButton()
        Me.optLandscape = New Gui.Controls.FlatRadioButton()
        Me.PanelContents.SuspendLayout()
        Me.grpOptions.SuspendLayout()
        Me.grpReport.SuspendLayout()
        Me.pnlOrientation.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 364)
        Me.GroupButtons.Size = New System.Drawing.Size(750, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(750, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.grpOptions)
        Me.PanelContents.Controls.Add(Me.grpReport)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(750, 308)
        '
        'grpOptions
        '
        Me.grpOptions.Controls.Add(Me.optPartnerCountry)
        Me.grpOptions.Controls.Add(Me.optOriginCountry)
        Me.grpOptions.Controls.Add(Me.optPartnerVat)
        Me.grpOptions.Controls.Add(Me.optTotalsByPsi)
        Me.grpOptions.Controls.Add(Me.optCn8Code)
        Me.grpOptions.Controls.Add(Me.optProcedure)
        Me.grpOptions.Controls.Add(Me.optTransactionsByPartner)
        Me.grpOptions.Controls.Add(Me.optSpecialTotal)
        Me.grpOptions.Location = New System.Drawing.Point(8, 8)
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.Size = New System.Drawing.Size(336, 280)
        Me.grpOptions.TabIndex = 0
        Me.grpOptions.TabStop = False
        '
        'optPartnerCountry
        '
        Me.optPartnerCountry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optPartnerCountry.Location = New System.Drawing.Point(16, 32)
        Me.optPartnerCountry.Name = "optPartnerCountry"
        Me.optPartnerCountry.Size = New System.Drawing.Size(300, 24)
        Me.optPartnerCountry.TabIndex = 0
        Me.optPartnerCountry.Text = "PartnerCountry"
        '
        'optOriginCountry
        '
        Me.optOriginCountry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optOriginCountry.Location = New System.Drawing.Point(16, 56)
        Me.optOriginCountry.Name = "optOriginCountry"
        Me.optOriginCountry.Size = New System.Drawing.Size(300, 24)
        Me.optOriginCountry.TabIndex = 1
        Me.optOriginCountry.Text = "OriginCountry"
        '
        'optPartnerVat
        '
        Me.optPartnerVat.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optPartnerVat.Location = New System.Drawing.Point(16, 88)
        Me.optPartnerVat.Name = "optPartnerVat"
        Me.optPartnerVat.Size = New System.Drawing.Size(300, 24)
        Me.optPartnerVat.TabIndex = 2
        Me.optPartnerVat.Text = "PartnerVat"
        '
        'optTotalsByPsi
        '
        Me.optTotalsByPsi.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optTotalsByPsi.Location = New System.Drawing.Point(16, 120)
        Me.optTotalsByPsi.Name = "optTotalsByPsi"
        Me.optTotalsByPsi.Size = New System.Drawing.Size(300, 24)
        Me.optTotalsByPsi.TabIndex = 3
        Me.optTotalsByPsi.Text = "TotalsByPsi"
        '
        'optCn8Code
        '
        Me.optCn8Code.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optCn8Code.Location = New System.Drawing.Point(16, 152)
        Me.optCn8Code.Name = "optCn8Code"
        Me.optCn8Code.Size = New System.Drawing.Size(300, 24)
        Me.optCn8Code.TabIndex = 4
        Me.optCn8Code.Text = "Cn8Code"
        '
        'optProcedure
        '
        Me.optProcedure.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optProcedure.Location = New System.Drawing.Point(16, 176)
        Me.optProcedure.Name = "optProcedure"
        Me.optProcedure.Size = New System.Drawing.Size(300, 24)
        Me.optProcedure.TabIndex = 5
        Me.optProcedure.Text = "Procedure"
        '
        'optTransactionsByPartner
        '
        Me.optTransactionsByPartner.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optTransactionsByPartner.Location = New System.Drawing.Point(16, 208)
        Me.optTransactionsByPartner.Name = "optTransactionsByPartner"
        Me.optTransactionsByPartner.Size = New System.Drawing.Size(300, 24)
        Me.optTransactionsByPartner.TabIndex = 6
        Me.optTransactionsByPartner.Text = "TransactionsByPartner"
        '
        'optSpecialTotal
        '
        Me.optSpecialTotal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optSpecialTotal.Location = New System.Drawing.Point(24, 240)
        Me.optSpecialTotal.Name = "optSpecialTotal"
        Me.optSpecialTotal.Size = New System.Drawing.Size(300, 24)
        Me.optSpecialTotal.TabIndex = 7
        Me.optSpecialTotal.Text = "Total"
        '
        'grpReport
        '
        Me.grpReport.Controls.Add(Me.pckReturnFlow)
        Me.grpReport.Controls.Add(Me.pckFromPeriod)
        Me.grpReport.Controls.Add(Me.pckToPeriod)
        Me.grpReport.Controls.Add(Me.pckReturnNumber)
        Me.grpReport.Controls.Add(Me.lblSelection)
        Me.grpReport.Controls.Add(Me.pckSelection)
        Me.grpReport.Controls.Add(Me.chkShowUnitQualifier)
        Me.grpReport.Controls.Add(Me.chkUsePsiGoodsCode)
        Me.grpReport.Controls.Add(Me.lblPrinter)
        Me.grpReport.Controls.Add(Me.pnlOrientation)
        Me.grpReport.Location = New System.Drawing.Point(352, 8)
        Me.grpReport.Name = "grpReport"
        Me.grpReport.Size = New System.Drawing.Size(376, 312)
        Me.grpReport.TabIndex = 1
        Me.grpReport.TabStop = False
        '
        'pckReturnFlow
        '
        Me.pckReturnFlow.Alt2ndColumnFormatter = Nothing
        Me.pckReturnFlow.CaptionWidth = 150
        Me.pckReturnFlow.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckReturnFlow.Field = Nothing
        Me.pckReturnFlow.FreeEdit = False
        Me.pckReturnFlow.Location = New System.Drawing.Point(16, 32)
        Me.pckReturnFlow.Name = "pckReturnFlow"
        Me.pckReturnFlow.NoDropList = False
        Me.pckReturnFlow.OverruleAutomaticTab = False
        Me.pckReturnFlow.Size = New System.Drawing.Size(320, 24)
        Me.pckReturnFlow.TabIndex = 0
        Me.pckReturnFlow.Text = "ReturnFlow"
        Me.pckReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pckFromPeriod
        '
        Me.pckFromPeriod.Alt2ndColumnFormatter = Nothing
        Me.pckFromPeriod.CaptionWidth = 150
        Me.pckFromPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckFromPeriod.Field = Nothing
        Me.pckFromPeriod.FreeEdit = False
        Me.pckFromPeriod.Location = New System.Drawing.Point(16, 64)
        Me.pckFromPeriod.Name = "pckFromPeriod"
        Me.pckFromPeriod.NoDropList = False
        Me.pckFromPeriod.OverruleAutomaticTab = False
        Me.pckFromPeriod.Size = New System.Drawing.Size(320, 24)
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
        Me.pckToPeriod.Location = New System.Drawing.Point(16, 96)
        Me.pckToPeriod.Name = "pckToPeriod"
        Me.pckToPeriod.NoDropList = False
        Me.pckToPeriod.OverruleAutomaticTab = False
        Me.pckToPeriod.Size = New System.Drawing.Size(320, 24)
        Me.pckToPeriod.TabIndex = 2
        Me.pckToPeriod.Text = "ToPeriod"
        Me.pckToPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pckReturnNumber
        '
        Me.pckReturnNumber.Alt2ndColumnFormatter = Nothing
        Me.pckReturnNumber.CaptionWidth = 150
        Me.pckReturnNumber.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckReturnNumber.Field = Nothing
        Me.pckReturnNumber.FreeEdit = False
        Me.pckReturnNumber.Location = New System.Drawing.Point(16, 128)
        Me.pckReturnNumber.Name = "pckReturnNumber"
        Me.pckReturnNumber.NoDropList = False
        Me.pckReturnNumber.OverruleAutomaticTab = False
        Me.pckReturnNumber.Size = New System.Drawing.Size(320, 24)
        Me.pckReturnNumber.TabIndex = 2
        Me.pckReturnNumber.Text = "ReturnNumber"
        Me.pckReturnNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSelection
        '
        Me.lblSelection.AutoSize = True
        Me.lblSelection.Location = New System.Drawing.Point(16, 152)
        Me.lblSelection.Name = "lblSelection"
        Me.lblSelection.Size = New System.Drawing.Size(49, 13)
        Me.lblSelection.TabIndex = 3
        Me.lblSelection.Text = "selection"
        '
        'pckSelection
        '
        Me.pckSelection.Alt2ndColumnFormatter = Nothing
        Me.pckSelection.CaptionWidth = 1
        Me.pckSelection.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckSelection.Field = Nothing
        Me.pckSelection.FreeEdit = False
        Me.pckSelection.Location = New System.Drawing.Point(16, 176)
        Me.pckSelection.Name = "pckSelection"
        Me.pckSelection.NoDropList = False
        Me.pckSelection.OverruleAutomaticTab = False
        Me.pckSelection.Size = New System.Drawing.Size(278, 24)
        Me.pckSelection.TabIndex = 4
        Me.pckSelection.Text = "Selection"
        Me.pckSelection.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkShowUnitQualifier
        '
        Me.chkShowUnitQualifier.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkShowUnitQualifier.Location = New System.Drawing.Point(32, 232)
        Me.chkShowUnitQualifier.Name = "chkShowUnitQualifier"
        Me.chkShowUnitQualifier.Size = New System.Drawing.Size(300, 24)
        Me.chkShowUnitQualifier.TabIndex = 6
        Me.chkShowUnitQualifier.Text = "ShowUnitQualifier"
        '
        'chkUsePsiGoodsCode
        '
        Me.chkUsePsiGoodsCode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkUsePsiGoodsCode.Location = New System.Drawing.Point(16, 208)
        Me.chkUsePsiGoodsCode.Name = "chkUsePsiGoodsCode"
        Me.chkUsePsiGoodsCode.Size = New System.Drawing.Size(300, 24)
        Me.chkUsePsiGoodsCode.TabIndex = 5
        Me.chkUsePsiGoodsCode.Text = "UsePsiGoodsCode"
        '
        'lblPrinter
        '
        Me.lblPrinter.AutoSize = True
        Me.lblPrinter.Location = New System.Drawing.Point(16, 248)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.Size = New System.Drawing.Size(37, 13)
        Me.lblPrinter.TabIndex = 7
        Me.lblPrinter.Tag = "$"
        Me.lblPrinter.Text = "Printer"
        '
        'pnlOrientation
        '
        Me.pnlOrientation.Controls.Add(Me.optPortrait)
        Me.pnlOrientation.Controls.Add(Me.optLandscape)
        Me.pnlOrientation.Location = New System.Drawing.Point(24, 272)
        Me.pnlOrientation.Name = "pnlOrientation"
        Me.pnlOrientation.Size = New System.Drawing.Size(296, 24)
        Me.pnlOrientation.TabIndex = 7
        Me.pnlOrientation.TabStop = True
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
        Me.optLandscape.Location = New System.Drawing.Point(152, 0)
        Me.optLandscape.Name = "optLandscape"
        Me.optLandscape.Size = New System.Drawing.Size(160, 24)
        Me.optLandscape.TabIndex = 1
        Me.optLandscape.TabStop = True
        Me.optLandscape.Text = "Landscape"
        '
        'Report
        '
        Me.ClientSize = New System.Drawing.Size(752, 416)
        Me.Name = "Report"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.PanelContents.ResumeLayout(False)
        Me.grpOptions.ResumeLayout(False)
        Me.grpReport.ResumeLayout(False)
        Me.grpReport.PerformLayout()
        Me.pnlOrientation.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
