Imports EntryControls

Namespace IDEP.Views
    Partial Class ReturnDetails
        Inherits ViewX.DetailsForm

#Region " Windows Form Designer generated code "

        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
                Me.myFieldSet = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Public WithEvents chkMoveThreshold As CheckBox
        Private WithEvents lblInvoiceTotal As LabelEntry
        Private WithEvents lblIsApproved As LabelEntry
        Private WithEvents lblReturnNumber As LabelEntry
        Private WithEvents fldValuesInEuro As EnumEntry
        Private WithEvents lblStatisticalTotal As LabelEntry
        Private WithEvents lblUnitsTotal As LabelEntry
        Private WithEvents pnlLeft As Panel
        Private WithEvents fldIsLastReturn As EnumEntry
        Private WithEvents fldIsFirstReturn As EnumEntry
        Private WithEvents fldReturnType As EnumEntry
        Private WithEvents fldReferenceReturn As EnumEntry
        Private WithEvents fldReturnFlow As EnumEntry
        Private WithEvents lblReturnCategory As EntryControls.LabelEntry
        Private WithEvents pckReturnCategory As EntryControls.EnumEntry
        Private WithEvents lblNetMassTotal As LabelEntry
        Private WithEvents lblLineCount As LabelEntry
        Private WithEvents lblAggregatedLineCount As LabelEntry
        Private WithEvents lblIsSent As LabelEntry
        Private WithEvents lblSendDate As LabelEntry
        Private WithEvents lblIsCorrect As LabelEntry
        Private WithEvents lblSendUser As LabelEntry
        Private WithEvents lblSendMedium As LabelEntry
        Private WithEvents lblIsArchived As LabelEntry
        Private WithEvents fldReturnPeriod As EnumEntry
        Private Sub InitializeComponent()
            Me.lblInvoiceTotal = New EntryControls.LabelEntry
            Me.lblIsApproved = New EntryControls.LabelEntry
            Me.lblReturnNumber = New EntryControls.LabelEntry
            Me.fldValuesInEuro = New EntryControls.EnumEntry
            Me.lblStatisticalTotal = New EntryControls.LabelEntry
            Me.lblUnitsTotal = New EntryControls.LabelEntry
            Me.pnlLeft = New System.Windows.Forms.Panel
            Me.fldIsLastReturn = New EntryControls.EnumEntry
            Me.fldIsFirstReturn = New EntryControls.EnumEntry
            Me.fldReturnType = New EntryControls.EnumEntry
            Me.fldReferenceReturn = New EntryControls.EnumEntry
            Me.fldReturnFlow = New EntryControls.EnumEntry
            Me.lblReturnCategory = New EntryControls.LabelEntry
            Me.pckReturnCategory = New EntryControls.EnumEntry
            Me.fldReturnPeriod = New EntryControls.EnumEntry
            Me.lblNetMassTotal = New EntryControls.LabelEntry
            Me.lblLineCount = New EntryControls.LabelEntry
            Me.lblAggregatedLineCount = New EntryControls.LabelEntry
            Me.lblIsSent = New EntryControls.LabelEntry
            Me.lblSendDate = New EntryControls.LabelEntry
            Me.lblIsCorrect = New EntryControls.LabelEntry
            Me.lblSendUser = New EntryControls.LabelEntry
            Me.lblSendMedium = New EntryControls.LabelEntry
            Me.lblIsArchived = New EntryControls.LabelEntry
            Me.chkMoveThreshold = New System.Windows.Forms.CheckBox()
            Me.GroupTop.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            Me.pnlLeft.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 401)
            Me.GroupButtons.Size = New System.Drawing.Size(718, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.fldValuesInEuro)
            Me.GroupTop.Controls.Add(Me.lblReturnNumber)
            Me.GroupTop.Size = New System.Drawing.Size(718, 56)
            Me.GroupTop.Visible = True
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.pnlLeft)
            Me.PanelContents.Controls.Add(Me.lblInvoiceTotal)
            Me.PanelContents.Controls.Add(Me.lblStatisticalTotal)
            Me.PanelContents.Controls.Add(Me.lblUnitsTotal)
            Me.PanelContents.Controls.Add(Me.lblNetMassTotal)
            Me.PanelContents.Controls.Add(Me.lblLineCount)
            Me.PanelContents.Controls.Add(Me.lblAggregatedLineCount)
            Me.PanelContents.Controls.Add(Me.lblIsCorrect)
            Me.PanelContents.Controls.Add(Me.lblIsApproved)
            Me.PanelContents.Controls.Add(Me.lblIsSent)
            Me.PanelContents.Controls.Add(Me.lblSendDate)
            Me.PanelContents.Controls.Add(Me.lblSendUser)
            Me.PanelContents.Controls.Add(Me.lblSendMedium)
            Me.PanelContents.Controls.Add(Me.lblIsArchived)
            Me.PanelContents.Location = New System.Drawing.Point(1, 56)
            Me.PanelContents.Size = New System.Drawing.Size(718, 345)
            '
            'lblInvoiceTotal
            '
            Me.lblInvoiceTotal.CaptionWidth = 150
            Me.lblInvoiceTotal.Field = Nothing
            Me.lblInvoiceTotal.Format = Nothing
            Me.lblInvoiceTotal.Location = New System.Drawing.Point(16, 200)
            Me.lblInvoiceTotal.Name = "lblInvoiceTotal"
            Me.lblInvoiceTotal.Size = New System.Drawing.Size(300, 24)
            Me.lblInvoiceTotal.TabIndex = 0
            Me.lblInvoiceTotal.TabStop = False
            Me.lblInvoiceTotal.Text = "InvoiceTotal"
            Me.lblInvoiceTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblInvoiceTotal.TextValue = ""
            Me.lblInvoiceTotal.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblInvoiceTotal.ValueFormatter = Nothing
            '
            'lblIsApproved
            '
            Me.lblIsApproved.CaptionWidth = 150
            Me.lblIsApproved.Field = Nothing
            Me.lblIsApproved.Format = Nothing
            Me.lblIsApproved.Location = New System.Drawing.Point(408, 40)
            Me.lblIsApproved.Name = "lblIsApproved"
            Me.lblIsApproved.Size = New System.Drawing.Size(300, 24)
            Me.lblIsApproved.TabIndex = 5
            Me.lblIsApproved.TabStop = False
            Me.lblIsApproved.Text = "IsApproved"
            Me.lblIsApproved.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsApproved.TextValue = ""
            Me.lblIsApproved.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsApproved.ValueFormatter = Nothing
            '
            'lblReturnNumber
            '
            Me.lblReturnNumber.CaptionWidth = 150
            Me.lblReturnNumber.Field = Nothing
            Me.lblReturnNumber.Format = Nothing
            Me.lblReturnNumber.Location = New System.Drawing.Point(8, 16)
            Me.lblReturnNumber.Name = "lblReturnNumber"
            Me.lblReturnNumber.Size = New System.Drawing.Size(300, 24)
            Me.lblReturnNumber.TabIndex = 0
            Me.lblReturnNumber.TabStop = False
            Me.lblReturnNumber.Text = "ReturnNumber"
            Me.lblReturnNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnNumber.TextValue = ""
            Me.lblReturnNumber.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnNumber.ValueFormatter = Nothing
            '
            'fldValuesInEuro
            '
            Me.fldValuesInEuro.Alt2ndColumnFormatter = Nothing
            Me.fldValuesInEuro.CaptionWidth = 180
            Me.fldValuesInEuro.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldValuesInEuro.Field = Nothing
            Me.fldValuesInEuro.FreeEdit = False
            Me.fldValuesInEuro.Location = New System.Drawing.Point(344, 16)
            Me.fldValuesInEuro.Name = "fldValuesInEuro"
            Me.fldValuesInEuro.NoDropList = False
            Me.fldValuesInEuro.OverruleAutomaticTab = False
            Me.fldValuesInEuro.Size = New System.Drawing.Size(272, 24)
            Me.fldValuesInEuro.TabIndex = 1
            Me.fldValuesInEuro.Text = "ValuesInEuro"
            Me.fldValuesInEuro.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblStatisticalTotal
            '
            Me.lblStatisticalTotal.CaptionWidth = 150
            Me.lblStatisticalTotal.Field = Nothing
            Me.lblStatisticalTotal.Format = Nothing
            Me.lblStatisticalTotal.Location = New System.Drawing.Point(16, 232)
            Me.lblStatisticalTotal.Name = "lblStatisticalTotal"
            Me.lblStatisticalTotal.Size = New System.Drawing.Size(300, 24)
            Me.lblStatisticalTotal.TabIndex = 1
            Me.lblStatisticalTotal.TabStop = False
            Me.lblStatisticalTotal.Text = "StatisticalTotal"
            Me.lblStatisticalTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblStatisticalTotal.TextValue = ""
            Me.lblStatisticalTotal.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblStatisticalTotal.ValueFormatter = Nothing
            '
            'lblUnitsTotal
            '
            Me.lblUnitsTotal.CaptionWidth = 150
            Me.lblUnitsTotal.Field = Nothing
            Me.lblUnitsTotal.Format = Nothing
            Me.lblUnitsTotal.Location = New System.Drawing.Point(16, 256)
            Me.lblUnitsTotal.Name = "lblUnitsTotal"
            Me.lblUnitsTotal.Size = New System.Drawing.Size(300, 24)
            Me.lblUnitsTotal.TabIndex = 2
            Me.lblUnitsTotal.TabStop = False
            Me.lblUnitsTotal.Text = "UnitsTotal"
            Me.lblUnitsTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblUnitsTotal.TextValue = ""
            Me.lblUnitsTotal.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblUnitsTotal.ValueFormatter = Nothing
            '
            'pnlLeft
            '
            Me.pnlLeft.Controls.Add(Me.fldIsLastReturn)
            Me.pnlLeft.Controls.Add(Me.fldIsFirstReturn)
            Me.pnlLeft.Controls.Add(Me.fldReturnType)
            Me.pnlLeft.Controls.Add(Me.fldReferenceReturn)
            Me.pnlLeft.Controls.Add(Me.fldReturnFlow)
            Me.pnlLeft.Controls.Add(Me.lblReturnCategory)
            Me.pnlLeft.Controls.Add(Me.fldReturnPeriod)
            Me.pnlLeft.Controls.Add(Me.pckReturnCategory)
            Me.pnlLeft.Controls.Add(Me.chkMoveThreshold)
            Me.pnlLeft.Location = New System.Drawing.Point(16, 8)
            Me.pnlLeft.Name = "pnlLeft"
            Me.pnlLeft.Size = New System.Drawing.Size(376, 192)
            Me.pnlLeft.TabIndex = 0
            '
            'fldIsLastReturn
            '
            Me.fldIsLastReturn.Alt2ndColumnFormatter = Nothing
            Me.fldIsLastReturn.CaptionWidth = 150
            Me.fldIsLastReturn.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldIsLastReturn.Field = Nothing
            Me.fldIsLastReturn.FreeEdit = False
            Me.fldIsLastReturn.Location = New System.Drawing.Point(0, 26)
            Me.fldIsLastReturn.Name = "fldIsLastReturn"
            Me.fldIsLastReturn.NoDropList = False
            Me.fldIsLastReturn.OverruleAutomaticTab = False
            Me.fldIsLastReturn.Size = New System.Drawing.Size(240, 24)
            Me.fldIsLastReturn.TabIndex = 1
            Me.fldIsLastReturn.Text = "IsLastReturn"
            Me.fldIsLastReturn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldIsFirstReturn
            '
            Me.fldIsFirstReturn.Alt2ndColumnFormatter = Nothing
            Me.fldIsFirstReturn.CaptionWidth = 150
            Me.fldIsFirstReturn.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldIsFirstReturn.Field = Nothing
            Me.fldIsFirstReturn.FreeEdit = False
            Me.fldIsFirstReturn.Location = New System.Drawing.Point(0, 0)
            Me.fldIsFirstReturn.Name = "fldIsFirstReturn"
            Me.fldIsFirstReturn.NoDropList = False
            Me.fldIsFirstReturn.OverruleAutomaticTab = False
            Me.fldIsFirstReturn.Size = New System.Drawing.Size(240, 24)
            Me.fldIsFirstReturn.TabIndex = 0
            Me.fldIsFirstReturn.Text = "IsFirstReturn"
            Me.fldIsFirstReturn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnType
            '
            Me.fldReturnType.Alt2ndColumnFormatter = Nothing
            Me.fldReturnType.CaptionWidth = 150
            Me.fldReturnType.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnType.Field = Nothing
            Me.fldReturnType.FreeEdit = False
            Me.fldReturnType.Location = New System.Drawing.Point(0, 52)
            Me.fldReturnType.Name = "fldReturnType"
            Me.fldReturnType.NoDropList = False
            Me.fldReturnType.OverruleAutomaticTab = False
            Me.fldReturnType.Size = New System.Drawing.Size(368, 24)
            Me.fldReturnType.TabIndex = 2
            Me.fldReturnType.Text = "ReturnType"
            Me.fldReturnType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReferenceReturn
            '
            Me.fldReferenceReturn.Alt2ndColumnFormatter = Nothing
            Me.fldReferenceReturn.CaptionWidth = 150
            Me.fldReferenceReturn.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReferenceReturn.Field = Nothing
            Me.fldReferenceReturn.FreeEdit = False
            Me.fldReferenceReturn.Location = New System.Drawing.Point(0, 78)
            Me.fldReferenceReturn.Name = "fldReferenceReturn"
            Me.fldReferenceReturn.NoDropList = False
            Me.fldReferenceReturn.OverruleAutomaticTab = False
            Me.fldReferenceReturn.Size = New System.Drawing.Size(300, 24)
            Me.fldReferenceReturn.TabIndex = 3
            Me.fldReferenceReturn.Text = "ReferenceReturn"
            Me.fldReferenceReturn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnFlow
            '
            Me.fldReturnFlow.Alt2ndColumnFormatter = Nothing
            Me.fldReturnFlow.CaptionWidth = 150
            Me.fldReturnFlow.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnFlow.Field = Nothing
            Me.fldReturnFlow.FreeEdit = False
            Me.fldReturnFlow.Location = New System.Drawing.Point(0, 104)
            Me.fldReturnFlow.Name = "fldReturnFlow"
            Me.fldReturnFlow.NoDropList = False
            Me.fldReturnFlow.OverruleAutomaticTab = False
            Me.fldReturnFlow.Size = New System.Drawing.Size(300, 24)
            Me.fldReturnFlow.TabIndex = 4
            Me.fldReturnFlow.Text = "ReturnFlow"
            Me.fldReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblReturnCategory
            '
            Me.lblReturnCategory.CaptionWidth = 150
            Me.lblReturnCategory.Field = Nothing
            Me.lblReturnCategory.Format = Nothing
            Me.lblReturnCategory.Location = New System.Drawing.Point(0, 130)
            Me.lblReturnCategory.Name = "lblReturnCategory"
            Me.lblReturnCategory.Size = New System.Drawing.Size(368, 24)
            Me.lblReturnCategory.TabIndex = 5
            Me.lblReturnCategory.TabStop = False
            Me.lblReturnCategory.Text = "ReturnCategory"
            Me.lblReturnCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnCategory.TextValue = ""
            Me.lblReturnCategory.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnCategory.ValueFormatter = Nothing
            '
            'pckReturnCategory
            '
            Me.pckReturnCategory.Alt2ndColumnFormatter = Nothing
            Me.pckReturnCategory.CaptionWidth = 150
            Me.pckReturnCategory.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckReturnCategory.Field = Nothing
            Me.pckReturnCategory.FreeEdit = False
            Me.pckReturnCategory.Location = New System.Drawing.Point(0, 0)
            Me.pckReturnCategory.Name = "pckReturnCategory"
            Me.pckReturnCategory.NoDropList = False
            Me.pckReturnCategory.OverruleAutomaticTab = False
            Me.pckReturnCategory.Size = New System.Drawing.Size(368, 24)
            Me.pckReturnCategory.TabIndex = 0
            Me.pckReturnCategory.Text = "ReturnCategory"
            Me.pckReturnCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnPeriod
            '
            Me.fldReturnPeriod.Alt2ndColumnFormatter = Nothing
            Me.fldReturnPeriod.CaptionWidth = 150
            Me.fldReturnPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnPeriod.Field = Nothing
            Me.fldReturnPeriod.FreeEdit = False
            Me.fldReturnPeriod.Location = New System.Drawing.Point(0, 160)
            Me.fldReturnPeriod.Name = "fldReturnPeriod"
            Me.fldReturnPeriod.NoDropList = False
            Me.fldReturnPeriod.OverruleAutomaticTab = False
            Me.fldReturnPeriod.Size = New System.Drawing.Size(368, 24)
            Me.fldReturnPeriod.TabIndex = 6
            Me.fldReturnPeriod.Text = "ReturnPeriod"
            Me.fldReturnPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblNetMassTotal
            '
            Me.lblNetMassTotal.CaptionWidth = 150
            Me.lblNetMassTotal.Field = Nothing
            Me.lblNetMassTotal.Format = Nothing
            Me.lblNetMassTotal.Location = New System.Drawing.Point(16, 288)
            Me.lblNetMassTotal.Name = "lblNetMassTotal"
            Me.lblNetMassTotal.Size = New System.Drawing.Size(300, 24)
            Me.lblNetMassTotal.TabIndex = 3
            Me.lblNetMassTotal.TabStop = False
            Me.lblNetMassTotal.Text = "NetMassTotal"
            Me.lblNetMassTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblNetMassTotal.TextValue = ""
            Me.lblNetMassTotal.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblNetMassTotal.ValueFormatter = Nothing
            '
            'lblLineCount
            '
            Me.lblLineCount.CaptionWidth = 150
            Me.lblLineCount.Field = Nothing
            Me.lblLineCount.Format = Nothing
            Me.lblLineCount.Location = New System.Drawing.Point(408, 16)
            Me.lblLineCount.Name = "lblLineCount"
            Me.lblLineCount.Size = New System.Drawing.Size(300, 24)
            Me.lblLineCount.TabIndex = 4
            Me.lblLineCount.TabStop = False
            Me.lblLineCount.Text = "LineCount"
            Me.lblLineCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblLineCount.TextValue = ""
            Me.lblLineCount.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblLineCount.ValueFormatter = Nothing
            '
            'lblAggregatedLineCount
            '
            Me.lblAggregatedLineCount.CaptionWidth = 150
            Me.lblAggregatedLineCount.Field = Nothing
            Me.lblAggregatedLineCount.Format = Nothing
            Me.lblAggregatedLineCount.Location = New System.Drawing.Point(408, 72)
            Me.lblAggregatedLineCount.Name = "lblAggregatedLineCount"
            Me.lblAggregatedLineCount.Size = New System.Drawing.Size(300, 24)
            Me.lblAggregatedLineCount.TabIndex = 6
            Me.lblAggregatedLineCount.TabStop = False
            Me.lblAggregatedLineCount.Text = "AggregatedLineCount"
            Me.lblAggregatedLineCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblAggregatedLineCount.TextValue = ""
            Me.lblAggregatedLineCount.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblAggregatedLineCount.ValueFormatter = Nothing
            '
            'lblIsSent
            '
            Me.lblIsSent.CaptionWidth = 150
            Me.lblIsSent.Field = Nothing
            Me.lblIsSent.Format = Nothing
            Me.lblIsSent.Location = New System.Drawing.Point(408, 96)
            Me.lblIsSent.Name = "lblIsSent"
            Me.lblIsSent.Size = New System.Drawing.Size(300, 24)
            Me.lblIsSent.TabIndex = 7
            Me.lblIsSent.TabStop = False
            Me.lblIsSent.Text = "IsSent"
            Me.lblIsSent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsSent.TextValue = ""
            Me.lblIsSent.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsSent.ValueFormatter = Nothing
            '
            'lblSendDate
            '
            Me.lblSendDate.CaptionWidth = 150
            Me.lblSendDate.Field = Nothing
            Me.lblSendDate.Format = Nothing
            Me.lblSendDate.Location = New System.Drawing.Point(408, 128)
            Me.lblSendDate.Name = "lblSendDate"
            Me.lblSendDate.Size = New System.Drawing.Size(300, 24)
            Me.lblSendDate.TabIndex = 8
            Me.lblSendDate.TabStop = False
            Me.lblSendDate.Text = "SendDate"
            Me.lblSendDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendDate.TextValue = ""
            Me.lblSendDate.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendDate.ValueFormatter = Nothing
            '
            'lblIsCorrect
            '
            Me.lblIsCorrect.CaptionWidth = 150
            Me.lblIsCorrect.Field = Nothing
            Me.lblIsCorrect.Format = Nothing
            Me.lblIsCorrect.Location = New System.Drawing.Point(408, 240)
            Me.lblIsCorrect.Name = "lblIsCorrect"
            Me.lblIsCorrect.Size = New System.Drawing.Size(300, 24)
            Me.lblIsCorrect.TabIndex = 12
            Me.lblIsCorrect.TabStop = False
            Me.lblIsCorrect.Text = "IsCorrect"
            Me.lblIsCorrect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsCorrect.TextValue = ""
            Me.lblIsCorrect.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsCorrect.ValueFormatter = Nothing
            '
            'lblSendUser
            '
            Me.lblSendUser.CaptionWidth = 150
            Me.lblSendUser.Field = Nothing
            Me.lblSendUser.Format = Nothing
            Me.lblSendUser.Location = New System.Drawing.Point(408, 152)
            Me.lblSendUser.Name = "lblSendUser"
            Me.lblSendUser.Size = New System.Drawing.Size(300, 24)
            Me.lblSendUser.TabIndex = 9
            Me.lblSendUser.TabStop = False
            Me.lblSendUser.Text = "SendUser"
            Me.lblSendUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendUser.TextValue = ""
            Me.lblSendUser.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendUser.ValueFormatter = Nothing
            '
            'lblSendMedium
            '
            Me.lblSendMedium.CaptionWidth = 150
            Me.lblSendMedium.Field = Nothing
            Me.lblSendMedium.Format = Nothing
            Me.lblSendMedium.Location = New System.Drawing.Point(408, 184)
            Me.lblSendMedium.Name = "lblSendMedium"
            Me.lblSendMedium.Size = New System.Drawing.Size(300, 24)
            Me.lblSendMedium.TabIndex = 10
            Me.lblSendMedium.TabStop = False
            Me.lblSendMedium.Text = "SendMedium"
            Me.lblSendMedium.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendMedium.TextValue = ""
            Me.lblSendMedium.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblSendMedium.ValueFormatter = Nothing
            '
            'lblIsArchived
            '
            Me.lblIsArchived.CaptionWidth = 150
            Me.lblIsArchived.Field = Nothing
            Me.lblIsArchived.Format = Nothing
            Me.lblIsArchived.Location = New System.Drawing.Point(408, 208)
            Me.lblIsArchived.Name = "lblIsArchived"
            Me.lblIsArchived.Size = New System.Drawing.Size(300, 24)
            Me.lblIsArchived.TabIndex = 11
            Me.lblIsArchived.TabStop = False
            Me.lblIsArchived.Text = "IsArchived"
            Me.lblIsArchived.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsArchived.TextValue = ""
            Me.lblIsArchived.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsArchived.ValueFormatter = Nothing
            '
            'chkMoveThreshold
            '
            Me.chkMoveThreshold.AutoSize = False
            Me.chkMoveThreshold.Location = New System.Drawing.Point(16, 328)
            Me.chkMoveThreshold.Name = "chkMoveThreshold"
            Me.chkMoveThreshold.Size = New System.Drawing.Size(360, 48)
            Me.chkMoveThreshold.TabIndex = 13
            Me.chkMoveThreshold.Text = "Create a 'hophop' declaration instead of the original 'hiphip' declaration"
            Me.chkMoveThreshold.UseVisualStyleBackColor = True
            '
            'ReturnDetails
            '
            Me.ClientSize = New System.Drawing.Size(720, 453)
            Me.MinimumSize = New System.Drawing.Size(330, 173)
            Me.Name = "ReturnDetails"
            Me.Tag = "$skip"
            Me.GroupTop.ResumeLayout(False)
            Me.PanelContents.ResumeLayout(False)
            Me.PanelContents.PerformLayout()
            Me.pnlLeft.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class
End Namespace
