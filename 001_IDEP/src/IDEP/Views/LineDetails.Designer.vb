Namespace IDEP.Views
    Partial Class LineDetails
        Inherits ViewX.DetailsForm

        'Form overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                myFieldSet = Nothing
                myLineActor = Nothing
                myActor = Nothing
                myModelRecord = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LineDetails))
            Me.fldDeclarantReference = New EntryControls.TextEntry
            Me.pckProcedure = New EntryControls.EnumEntry
            Me.pckPartnerVat = New EntryControls.EnumEntry
            Me.pckOriginCountry = New EntryControls.EnumEntry
            Me.pckPartnerCountry = New EntryControls.EnumEntry
            Me.pckTransport = New EntryControls.EnumEntry
            Me.pckPort = New EntryControls.EnumEntry
            Me.pckRegion = New EntryControls.EnumEntry
            Me.pckDeliveryTerms = New EntryControls.EnumEntry
            Me.pckLocationId = New EntryControls.EnumEntry
            Me.fldLocationDescription = New EntryControls.TextEntry
            Me.fldDeliveryFreetext = New EntryControls.TextEntry
            Me.pckPsiGoodsCode = New EntryControls.EnumEntry
            Me.fldGoodsDescription = New EntryControls.TextEntry
            Me.fldNetMass = New EntryControls.NumberEntry
            Me.pckCurrency = New EntryControls.EnumEntry
            Me.fldNumberOfConsignments = New EntryControls.NumberEntry
            Me.pckFormulaName = New EntryControls.EnumEntry
            Me.pnlNavigation = New System.Windows.Forms.Panel
            Me.btnLast = New Gui.Controls.FlatButton
            Me.btnNext = New Gui.Controls.FlatButton
            Me.btnPrevious = New Gui.Controls.FlatButton
            Me.btnFirst = New Gui.Controls.FlatButton
            Me.pnlSupplementaryUnits = New System.Windows.Forms.Panel
            Me.fldSupplementaryUnits = New EntryControls.NumberEntry
            Me.lblQualifier = New System.Windows.Forms.Label
            Me.pnlInvoiceValue = New System.Windows.Forms.Panel
            Me.fldInvoiceValueForeign = New EntryControls.NumberEntry
            Me.fldInvoiceValue = New EntryControls.NumberEntry
            Me.pnlStatisticalValue = New System.Windows.Forms.Panel
            Me.fldStatisticalValueForeign = New EntryControls.NumberEntry
            Me.fldStatisticalValue = New EntryControls.NumberEntry
            Me.pnlTransactionCode = New System.Windows.Forms.Panel
            Me.pckTransactionCodeA = New EntryControls.EnumEntry
            Me.pckTransactionCodeB = New EntryControls.EnumEntry
            Me.lblReturnPeriod = New EntryControls.LabelEntry
            Me.lblReturnFlow = New EntryControls.LabelEntry
            Me.lblReturnCategory = New EntryControls.LabelEntry
            Me.lblIsValid = New EntryControls.LabelEntry
            Me.lblCurrencyCode = New System.Windows.Forms.Label
            Me.lblAggregatedLineNumber = New EntryControls.LabelEntry
            Me.lblChangeDate = New EntryControls.LabelEntry
            Me.pnlCN8 = New System.Windows.Forms.Panel
            Me.fldGoodsCode = New EntryControls.TextEntry
            Me.pckAdditionalCode = New EntryControls.EnumEntry
            Me.btnKeyword = New Gui.Controls.FlatButton
            Me.btnAddChapter = New Gui.Controls.FlatButton
            Me.fldModelName = New EntryControls.TextEntry
            Me.fldDescription = New EntryControls.TextEntry
            Me.fldReturnFlow = New EntryControls.EnumEntry
            Me.lblReturnType = New EntryControls.LabelEntry
            Me.pnlLeftColumn = New System.Windows.Forms.Panel
            Me.pckServiceCode = New EntryControls.EnumEntry
            Me.chkNotOftenUsedCountry = New Gui.Controls.FlatCheckBox
            Me.GroupButtons.SuspendLayout()
            Me.GroupTop.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            Me.pnlNavigation.SuspendLayout()
            Me.pnlSupplementaryUnits.SuspendLayout()
            Me.pnlInvoiceValue.SuspendLayout()
            Me.pnlStatisticalValue.SuspendLayout()
            Me.pnlTransactionCode.SuspendLayout()
            Me.pnlCN8.SuspendLayout()
            Me.pnlLeftColumn.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Controls.Add(Me.chkNotOftenUsedCountry)
            Me.GroupButtons.Controls.Add(Me.pnlNavigation)
            Me.GroupButtons.Location = New System.Drawing.Point(1, 291)
            Me.GroupButtons.Size = New System.Drawing.Size(563, 52)
            Me.GroupButtons.Controls.SetChildIndex(Me.pnlNavigation, 0)
            Me.GroupButtons.Controls.SetChildIndex(Me.chkNotOftenUsedCountry, 0)
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.lblReturnType)
            Me.GroupTop.Controls.Add(Me.fldReturnFlow)
            Me.GroupTop.Controls.Add(Me.fldModelName)
            Me.GroupTop.Controls.Add(Me.fldDescription)
            Me.GroupTop.Controls.Add(Me.lblChangeDate)
            Me.GroupTop.Controls.Add(Me.lblAggregatedLineNumber)
            Me.GroupTop.Controls.Add(Me.lblCurrencyCode)
            Me.GroupTop.Controls.Add(Me.lblIsValid)
            Me.GroupTop.Controls.Add(Me.lblReturnCategory)
            Me.GroupTop.Controls.Add(Me.lblReturnFlow)
            Me.GroupTop.Controls.Add(Me.lblReturnPeriod)
            Me.GroupTop.Size = New System.Drawing.Size(563, 80)
            Me.GroupTop.Visible = True
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.pnlLeftColumn)
            Me.PanelContents.Controls.Add(Me.pnlSupplementaryUnits)
            Me.PanelContents.Controls.Add(Me.fldNetMass)
            Me.PanelContents.Controls.Add(Me.pckCurrency)
            Me.PanelContents.Controls.Add(Me.pnlInvoiceValue)
            Me.PanelContents.Controls.Add(Me.pnlStatisticalValue)
            Me.PanelContents.Controls.Add(Me.fldNumberOfConsignments)
            Me.PanelContents.Controls.Add(Me.pckFormulaName)
            Me.PanelContents.Location = New System.Drawing.Point(1, 80)
            Me.PanelContents.Size = New System.Drawing.Size(563, 211)
            '
            'fldDeclarantReference
            '
            Me.fldDeclarantReference.AutoEllipsis = True
            Me.fldDeclarantReference.CaptionWidth = 150
            Me.fldDeclarantReference.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDeclarantReference.DropDownButton = False
            Me.fldDeclarantReference.Field = Nothing
            Me.fldDeclarantReference.Location = New System.Drawing.Point(0, 0)
            Me.fldDeclarantReference.Multiline = False
            Me.fldDeclarantReference.Name = "fldDeclarantReference"
            Me.fldDeclarantReference.Size = New System.Drawing.Size(344, 24)
            Me.fldDeclarantReference.TabIndex = 0
            Me.fldDeclarantReference.Text = "DeclarantReference"
            Me.fldDeclarantReference.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckProcedure
            '
            Me.pckProcedure.Alt2ndColumnFormatter = Nothing
            Me.pckProcedure.AutoEllipsis = True
            Me.pckProcedure.CaptionWidth = 150
            Me.pckProcedure.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckProcedure.Field = Nothing
            Me.pckProcedure.FreeEdit = False
            Me.pckProcedure.Location = New System.Drawing.Point(0, 30)
            Me.pckProcedure.Name = "pckProcedure"
            Me.pckProcedure.NoDropList = False
            Me.pckProcedure.OverruleAutomaticTab = False
            Me.pckProcedure.Size = New System.Drawing.Size(375, 24)
            Me.pckProcedure.TabIndex = 1
            Me.pckProcedure.Text = "Procedure"
            Me.pckProcedure.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckPartnerVat
            '
            Me.pckPartnerVat.Alt2ndColumnFormatter = Nothing
            Me.pckPartnerVat.AutoEllipsis = True
            Me.pckPartnerVat.CaptionWidth = 150
            Me.pckPartnerVat.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.pckPartnerVat.Field = Nothing
            Me.pckPartnerVat.FreeEdit = False
            Me.pckPartnerVat.Location = New System.Drawing.Point(0, 60)
            Me.pckPartnerVat.Name = "pckPartnerVat"
            Me.pckPartnerVat.NoDropList = False
            Me.pckPartnerVat.OverruleAutomaticTab = False
            Me.pckPartnerVat.Size = New System.Drawing.Size(375, 24)
            Me.pckPartnerVat.TabIndex = 2
            Me.pckPartnerVat.Text = "PartnerVat"
            Me.pckPartnerVat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckOriginCountry
            '
            Me.pckOriginCountry.Alt2ndColumnFormatter = Nothing
            Me.pckOriginCountry.AutoEllipsis = True
            Me.pckOriginCountry.CaptionWidth = 150
            Me.pckOriginCountry.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.pckOriginCountry.Field = Nothing
            Me.pckOriginCountry.FreeEdit = False
            Me.pckOriginCountry.Location = New System.Drawing.Point(0, 90)
            Me.pckOriginCountry.Name = "pckOriginCountry"
            Me.pckOriginCountry.NoDropList = False
            Me.pckOriginCountry.OverruleAutomaticTab = False
            Me.pckOriginCountry.Size = New System.Drawing.Size(375, 24)
            Me.pckOriginCountry.TabIndex = 3
            Me.pckOriginCountry.Text = "OriginCountry"
            Me.pckOriginCountry.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckPartnerCountry
            '
            Me.pckPartnerCountry.Alt2ndColumnFormatter = Nothing
            Me.pckPartnerCountry.AutoEllipsis = True
            Me.pckPartnerCountry.CaptionWidth = 150
            Me.pckPartnerCountry.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.pckPartnerCountry.Field = Nothing
            Me.pckPartnerCountry.FreeEdit = False
            Me.pckPartnerCountry.Location = New System.Drawing.Point(0, 120)
            Me.pckPartnerCountry.Name = "pckPartnerCountry"
            Me.pckPartnerCountry.NoDropList = False
            Me.pckPartnerCountry.OverruleAutomaticTab = False
            Me.pckPartnerCountry.Size = New System.Drawing.Size(375, 24)
            Me.pckPartnerCountry.TabIndex = 4
            Me.pckPartnerCountry.Text = "PartnerCountry"
            Me.pckPartnerCountry.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckTransport
            '
            Me.pckTransport.Alt2ndColumnFormatter = Nothing
            Me.pckTransport.AutoEllipsis = True
            Me.pckTransport.CaptionWidth = 150
            Me.pckTransport.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckTransport.Field = Nothing
            Me.pckTransport.FreeEdit = False
            Me.pckTransport.Location = New System.Drawing.Point(0, 210)
            Me.pckTransport.Name = "pckTransport"
            Me.pckTransport.NoDropList = False
            Me.pckTransport.OverruleAutomaticTab = False
            Me.pckTransport.Size = New System.Drawing.Size(375, 24)
            Me.pckTransport.TabIndex = 6
            Me.pckTransport.Text = "TransportMode"
            Me.pckTransport.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckPort
            '
            Me.pckPort.Alt2ndColumnFormatter = Nothing
            Me.pckPort.AutoEllipsis = True
            Me.pckPort.CaptionWidth = 150
            Me.pckPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckPort.Field = Nothing
            Me.pckPort.FreeEdit = False
            Me.pckPort.Location = New System.Drawing.Point(0, 240)
            Me.pckPort.Name = "pckPort"
            Me.pckPort.NoDropList = False
            Me.pckPort.OverruleAutomaticTab = False
            Me.pckPort.Size = New System.Drawing.Size(375, 24)
            Me.pckPort.TabIndex = 7
            Me.pckPort.Text = "Port"
            Me.pckPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckRegion
            '
            Me.pckRegion.Alt2ndColumnFormatter = Nothing
            Me.pckRegion.AutoEllipsis = True
            Me.pckRegion.CaptionWidth = 150
            Me.pckRegion.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckRegion.Field = Nothing
            Me.pckRegion.FreeEdit = False
            Me.pckRegion.Location = New System.Drawing.Point(0, 270)
            Me.pckRegion.Name = "pckRegion"
            Me.pckRegion.NoDropList = False
            Me.pckRegion.OverruleAutomaticTab = False
            Me.pckRegion.Size = New System.Drawing.Size(375, 24)
            Me.pckRegion.TabIndex = 8
            Me.pckRegion.Text = "Region"
            Me.pckRegion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckDeliveryTerms
            '
            Me.pckDeliveryTerms.Alt2ndColumnFormatter = Nothing
            Me.pckDeliveryTerms.AutoEllipsis = True
            Me.pckDeliveryTerms.CaptionWidth = 150
            Me.pckDeliveryTerms.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckDeliveryTerms.Field = Nothing
            Me.pckDeliveryTerms.FreeEdit = False
            Me.pckDeliveryTerms.Location = New System.Drawing.Point(0, 320)
            Me.pckDeliveryTerms.Name = "pckDeliveryTerms"
            Me.pckDeliveryTerms.NoDropList = False
            Me.pckDeliveryTerms.OverruleAutomaticTab = False
            Me.pckDeliveryTerms.Size = New System.Drawing.Size(375, 24)
            Me.pckDeliveryTerms.TabIndex = 10
            Me.pckDeliveryTerms.Text = "DeliveryTerms"
            Me.pckDeliveryTerms.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckLocationId
            '
            Me.pckLocationId.Alt2ndColumnFormatter = Nothing
            Me.pckLocationId.AutoEllipsis = True
            Me.pckLocationId.CaptionWidth = 150
            Me.pckLocationId.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckLocationId.Field = Nothing
            Me.pckLocationId.FreeEdit = False
            Me.pckLocationId.Location = New System.Drawing.Point(0, 350)
            Me.pckLocationId.Name = "pckLocationId"
            Me.pckLocationId.NoDropList = False
            Me.pckLocationId.OverruleAutomaticTab = False
            Me.pckLocationId.Size = New System.Drawing.Size(375, 24)
            Me.pckLocationId.TabIndex = 11
            Me.pckLocationId.Text = "LocationId"
            Me.pckLocationId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldLocationDescription
            '
            Me.fldLocationDescription.AutoEllipsis = True
            Me.fldLocationDescription.CaptionWidth = 150
            Me.fldLocationDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldLocationDescription.DropDownButton = False
            Me.fldLocationDescription.Field = Nothing
            Me.fldLocationDescription.Location = New System.Drawing.Point(0, 294)
            Me.fldLocationDescription.Multiline = False
            Me.fldLocationDescription.Name = "fldLocationDescription"
            Me.fldLocationDescription.Size = New System.Drawing.Size(344, 24)
            Me.fldLocationDescription.TabIndex = 9
            Me.fldLocationDescription.Text = "LocationDescription"
            Me.fldLocationDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDeliveryFreetext
            '
            Me.fldDeliveryFreetext.AutoEllipsis = True
            Me.fldDeliveryFreetext.CaptionWidth = 150
            Me.fldDeliveryFreetext.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDeliveryFreetext.DropDownButton = False
            Me.fldDeliveryFreetext.Field = Nothing
            Me.fldDeliveryFreetext.Location = New System.Drawing.Point(0, 380)
            Me.fldDeliveryFreetext.Multiline = False
            Me.fldDeliveryFreetext.Name = "fldDeliveryFreetext"
            Me.fldDeliveryFreetext.Size = New System.Drawing.Size(344, 24)
            Me.fldDeliveryFreetext.TabIndex = 12
            Me.fldDeliveryFreetext.Text = "DeliveryFreeText"
            Me.fldDeliveryFreetext.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckPsiGoodsCode
            '
            Me.pckPsiGoodsCode.Alt2ndColumnFormatter = Nothing
            Me.pckPsiGoodsCode.AutoEllipsis = True
            Me.pckPsiGoodsCode.CaptionWidth = 150
            Me.pckPsiGoodsCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckPsiGoodsCode.Field = Nothing
            Me.pckPsiGoodsCode.FreeEdit = False
            Me.pckPsiGoodsCode.Location = New System.Drawing.Point(0, 412)
            Me.pckPsiGoodsCode.Name = "pckPsiGoodsCode"
            Me.pckPsiGoodsCode.NoDropList = False
            Me.pckPsiGoodsCode.OverruleAutomaticTab = False
            Me.pckPsiGoodsCode.Size = New System.Drawing.Size(375, 24)
            Me.pckPsiGoodsCode.TabIndex = 13
            Me.pckPsiGoodsCode.Text = "PsiGoodsCode"
            Me.pckPsiGoodsCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldGoodsDescription
            '
            Me.fldGoodsDescription.AutoEllipsis = True
            Me.fldGoodsDescription.CaptionWidth = 0
            Me.fldGoodsDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldGoodsDescription.DropDownButton = False
            Me.fldGoodsDescription.Field = Nothing
            Me.fldGoodsDescription.Location = New System.Drawing.Point(0, 472)
            Me.fldGoodsDescription.Multiline = True
            Me.fldGoodsDescription.Name = "fldGoodsDescription"
            Me.fldGoodsDescription.Size = New System.Drawing.Size(375, 64)
            Me.fldGoodsDescription.TabIndex = 14
            Me.fldGoodsDescription.Text = "GoodsDescription"
            Me.fldGoodsDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldNetMass
            '
            Me.fldNetMass.AutoEllipsis = True
            Me.fldNetMass.CaptionWidth = 150
            Me.fldNetMass.DropDownButton = False
            Me.fldNetMass.Field = Nothing
            Me.fldNetMass.Location = New System.Drawing.Point(392, 40)
            Me.fldNetMass.Name = "fldNetMass"
            Me.fldNetMass.Size = New System.Drawing.Size(288, 24)
            Me.fldNetMass.TabIndex = 15
            Me.fldNetMass.Text = "NetMass"
            Me.fldNetMass.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckCurrency
            '
            Me.pckCurrency.Alt2ndColumnFormatter = Nothing
            Me.pckCurrency.AutoEllipsis = True
            Me.pckCurrency.CaptionWidth = 150
            Me.pckCurrency.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckCurrency.Field = Nothing
            Me.pckCurrency.FreeEdit = False
            Me.pckCurrency.Location = New System.Drawing.Point(384, 80)
            Me.pckCurrency.Name = "pckCurrency"
            Me.pckCurrency.NoDropList = False
            Me.pckCurrency.OverruleAutomaticTab = False
            Me.pckCurrency.Size = New System.Drawing.Size(292, 24)
            Me.pckCurrency.TabIndex = 16
            Me.pckCurrency.Text = "CurrencyCodeForeign"
            Me.pckCurrency.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldNumberOfConsignments
            '
            Me.fldNumberOfConsignments.AutoEllipsis = True
            Me.fldNumberOfConsignments.CaptionWidth = 150
            Me.fldNumberOfConsignments.DropDownButton = False
            Me.fldNumberOfConsignments.Field = Nothing
            Me.fldNumberOfConsignments.Location = New System.Drawing.Point(400, 272)
            Me.fldNumberOfConsignments.Name = "fldNumberOfConsignments"
            Me.fldNumberOfConsignments.Size = New System.Drawing.Size(256, 24)
            Me.fldNumberOfConsignments.TabIndex = 17
            Me.fldNumberOfConsignments.Text = "NumberOfConsignments"
            Me.fldNumberOfConsignments.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckFormulaName
            '
            Me.pckFormulaName.Alt2ndColumnFormatter = Nothing
            Me.pckFormulaName.AutoEllipsis = True
            Me.pckFormulaName.CaptionWidth = 150
            Me.pckFormulaName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckFormulaName.Field = Nothing
            Me.pckFormulaName.FreeEdit = False
            Me.pckFormulaName.Location = New System.Drawing.Point(392, 312)
            Me.pckFormulaName.Name = "pckFormulaName"
            Me.pckFormulaName.NoDropList = False
            Me.pckFormulaName.OverruleAutomaticTab = False
            Me.pckFormulaName.Size = New System.Drawing.Size(248, 24)
            Me.pckFormulaName.TabIndex = 18
            Me.pckFormulaName.Text = "FormulaName"
            Me.pckFormulaName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlNavigation
            '
            Me.pnlNavigation.Anchor = System.Windows.Forms.AnchorStyles.Right
            Me.pnlNavigation.Controls.Add(Me.btnLast)
            Me.pnlNavigation.Controls.Add(Me.btnNext)
            Me.pnlNavigation.Controls.Add(Me.btnPrevious)
            Me.pnlNavigation.Controls.Add(Me.btnFirst)
            Me.pnlNavigation.Location = New System.Drawing.Point(77, 13)
            Me.pnlNavigation.Name = "pnlNavigation"
            Me.pnlNavigation.Size = New System.Drawing.Size(160, 26)
            Me.pnlNavigation.TabIndex = 11
            '
            'btnLast
            '
            Me.btnLast.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnLast.Image = CType(resources.GetObject("btnLast.Image"), System.Drawing.Image)
            Me.btnLast.Location = New System.Drawing.Point(120, 0)
            Me.btnLast.Name = "btnLast"
            Me.btnLast.Size = New System.Drawing.Size(32, 26)
            Me.btnLast.TabIndex = 14
            Me.btnLast.TabStop = False
            Me.btnLast.Tag = ""
            '
            'btnNext
            '
            Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnNext.Image = CType(resources.GetObject("btnNext.Image"), System.Drawing.Image)
            Me.btnNext.Location = New System.Drawing.Point(80, 0)
            Me.btnNext.Name = "btnNext"
            Me.btnNext.Size = New System.Drawing.Size(32, 26)
            Me.btnNext.TabIndex = 13
            Me.btnNext.TabStop = False
            '
            'btnPrevious
            '
            Me.btnPrevious.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnPrevious.Image = CType(resources.GetObject("btnPrevious.Image"), System.Drawing.Image)
            Me.btnPrevious.Location = New System.Drawing.Point(40, 0)
            Me.btnPrevious.Name = "btnPrevious"
            Me.btnPrevious.Size = New System.Drawing.Size(32, 26)
            Me.btnPrevious.TabIndex = 12
            Me.btnPrevious.TabStop = False
            '
            'btnFirst
            '
            Me.btnFirst.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnFirst.Image = CType(resources.GetObject("btnFirst.Image"), System.Drawing.Image)
            Me.btnFirst.Location = New System.Drawing.Point(0, 0)
            Me.btnFirst.Name = "btnFirst"
            Me.btnFirst.Size = New System.Drawing.Size(32, 26)
            Me.btnFirst.TabIndex = 11
            Me.btnFirst.TabStop = False
            Me.btnFirst.Tag = ""
            '
            'pnlSupplementaryUnits
            '
            Me.pnlSupplementaryUnits.Controls.Add(Me.fldSupplementaryUnits)
            Me.pnlSupplementaryUnits.Controls.Add(Me.lblQualifier)
            Me.pnlSupplementaryUnits.Location = New System.Drawing.Point(384, 8)
            Me.pnlSupplementaryUnits.Name = "pnlSupplementaryUnits"
            Me.pnlSupplementaryUnits.Size = New System.Drawing.Size(392, 24)
            Me.pnlSupplementaryUnits.TabIndex = 50
            Me.pnlSupplementaryUnits.Tag = "$"
            '
            'fldSupplementaryUnits
            '
            Me.fldSupplementaryUnits.AutoEllipsis = True
            Me.fldSupplementaryUnits.CaptionWidth = 150
            Me.fldSupplementaryUnits.DropDownButton = False
            Me.fldSupplementaryUnits.Field = Nothing
            Me.fldSupplementaryUnits.Location = New System.Drawing.Point(0, 0)
            Me.fldSupplementaryUnits.Name = "fldSupplementaryUnits"
            Me.fldSupplementaryUnits.Size = New System.Drawing.Size(288, 24)
            Me.fldSupplementaryUnits.TabIndex = 0
            Me.fldSupplementaryUnits.Text = "SupplementaryUnits"
            Me.fldSupplementaryUnits.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblQualifier
            '
            Me.lblQualifier.Location = New System.Drawing.Point(292, 0)
            Me.lblQualifier.Name = "lblQualifier"
            Me.lblQualifier.Size = New System.Drawing.Size(100, 20)
            Me.lblQualifier.TabIndex = 1
            Me.lblQualifier.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlInvoiceValue
            '
            Me.pnlInvoiceValue.Controls.Add(Me.fldInvoiceValueForeign)
            Me.pnlInvoiceValue.Controls.Add(Me.fldInvoiceValue)
            Me.pnlInvoiceValue.Location = New System.Drawing.Point(392, 112)
            Me.pnlInvoiceValue.Name = "pnlInvoiceValue"
            Me.pnlInvoiceValue.Size = New System.Drawing.Size(256, 48)
            Me.pnlInvoiceValue.TabIndex = 51
            '
            'fldInvoiceValueForeign
            '
            Me.fldInvoiceValueForeign.AutoEllipsis = True
            Me.fldInvoiceValueForeign.CaptionWidth = 150
            Me.fldInvoiceValueForeign.DropDownButton = False
            Me.fldInvoiceValueForeign.Field = Nothing
            Me.fldInvoiceValueForeign.Location = New System.Drawing.Point(0, 0)
            Me.fldInvoiceValueForeign.Name = "fldInvoiceValueForeign"
            Me.fldInvoiceValueForeign.Size = New System.Drawing.Size(256, 24)
            Me.fldInvoiceValueForeign.TabIndex = 0
            Me.fldInvoiceValueForeign.Text = "InvoiceValueForeign"
            Me.fldInvoiceValueForeign.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldInvoiceValue
            '
            Me.fldInvoiceValue.AutoEllipsis = True
            Me.fldInvoiceValue.CaptionWidth = 150
            Me.fldInvoiceValue.DropDownButton = False
            Me.fldInvoiceValue.Field = Nothing
            Me.fldInvoiceValue.Location = New System.Drawing.Point(0, 29)
            Me.fldInvoiceValue.Name = "fldInvoiceValue"
            Me.fldInvoiceValue.Size = New System.Drawing.Size(256, 24)
            Me.fldInvoiceValue.TabIndex = 1
            Me.fldInvoiceValue.Text = "InvoiceValue"
            Me.fldInvoiceValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlStatisticalValue
            '
            Me.pnlStatisticalValue.Controls.Add(Me.fldStatisticalValueForeign)
            Me.pnlStatisticalValue.Controls.Add(Me.fldStatisticalValue)
            Me.pnlStatisticalValue.Location = New System.Drawing.Point(392, 168)
            Me.pnlStatisticalValue.Name = "pnlStatisticalValue"
            Me.pnlStatisticalValue.Size = New System.Drawing.Size(256, 56)
            Me.pnlStatisticalValue.TabIndex = 52
            '
            'fldStatisticalValueForeign
            '
            Me.fldStatisticalValueForeign.AutoEllipsis = True
            Me.fldStatisticalValueForeign.CaptionWidth = 150
            Me.fldStatisticalValueForeign.DropDownButton = False
            Me.fldStatisticalValueForeign.Field = Nothing
            Me.fldStatisticalValueForeign.Location = New System.Drawing.Point(0, 0)
            Me.fldStatisticalValueForeign.Name = "fldStatisticalValueForeign"
            Me.fldStatisticalValueForeign.Size = New System.Drawing.Size(256, 24)
            Me.fldStatisticalValueForeign.TabIndex = 0
            Me.fldStatisticalValueForeign.Text = "StatisticalValueForeign"
            Me.fldStatisticalValueForeign.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldStatisticalValue
            '
            Me.fldStatisticalValue.AutoEllipsis = True
            Me.fldStatisticalValue.CaptionWidth = 150
            Me.fldStatisticalValue.DropDownButton = False
            Me.fldStatisticalValue.Field = Nothing
            Me.fldStatisticalValue.Location = New System.Drawing.Point(0, 34)
            Me.fldStatisticalValue.Name = "fldStatisticalValue"
            Me.fldStatisticalValue.Size = New System.Drawing.Size(256, 24)
            Me.fldStatisticalValue.TabIndex = 1
            Me.fldStatisticalValue.Text = "StatisticalValue"
            Me.fldStatisticalValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlTransactionCode
            '
            Me.pnlTransactionCode.Controls.Add(Me.pckTransactionCodeA)
            Me.pnlTransactionCode.Controls.Add(Me.pckTransactionCodeB)
            Me.pnlTransactionCode.Location = New System.Drawing.Point(0, 150)
            Me.pnlTransactionCode.Name = "pnlTransactionCode"
            Me.pnlTransactionCode.Size = New System.Drawing.Size(344, 56)
            Me.pnlTransactionCode.TabIndex = 53
            Me.pnlTransactionCode.TabStop = True
            '
            'pckTransactionCodeA
            '
            Me.pckTransactionCodeA.Alt2ndColumnFormatter = Nothing
            Me.pckTransactionCodeA.AutoEllipsis = True
            Me.pckTransactionCodeA.CaptionWidth = 150
            Me.pckTransactionCodeA.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.pckTransactionCodeA.Field = Nothing
            Me.pckTransactionCodeA.FreeEdit = False
            Me.pckTransactionCodeA.Location = New System.Drawing.Point(0, 0)
            Me.pckTransactionCodeA.Name = "pckTransactionCodeA"
            Me.pckTransactionCodeA.NoDropList = False
            Me.pckTransactionCodeA.OverruleAutomaticTab = False
            Me.pckTransactionCodeA.Size = New System.Drawing.Size(375, 24)
            Me.pckTransactionCodeA.TabIndex = 0
            Me.pckTransactionCodeA.Text = "TransactionCodeA"
            Me.pckTransactionCodeA.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckTransactionCodeB
            '
            Me.pckTransactionCodeB.Alt2ndColumnFormatter = Nothing
            Me.pckTransactionCodeB.AutoEllipsis = True
            Me.pckTransactionCodeB.CaptionWidth = 150
            Me.pckTransactionCodeB.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.pckTransactionCodeB.Field = Nothing
            Me.pckTransactionCodeB.FreeEdit = False
            Me.pckTransactionCodeB.Location = New System.Drawing.Point(0, 29)
            Me.pckTransactionCodeB.Name = "pckTransactionCodeB"
            Me.pckTransactionCodeB.NoDropList = False
            Me.pckTransactionCodeB.OverruleAutomaticTab = False
            Me.pckTransactionCodeB.Size = New System.Drawing.Size(375, 24)
            Me.pckTransactionCodeB.TabIndex = 1
            Me.pckTransactionCodeB.Text = "TransactionCodeB"
            Me.pckTransactionCodeB.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblReturnPeriod
            '
            Me.lblReturnPeriod.AutoEllipsis = False
            Me.lblReturnPeriod.CaptionWidth = 150
            Me.lblReturnPeriod.Field = Nothing
            Me.lblReturnPeriod.Format = Nothing
            Me.lblReturnPeriod.Location = New System.Drawing.Point(8, 16)
            Me.lblReturnPeriod.Name = "lblReturnPeriod"
            Me.lblReturnPeriod.Size = New System.Drawing.Size(264, 22)
            Me.lblReturnPeriod.TabIndex = 3
            Me.lblReturnPeriod.TabStop = False
            Me.lblReturnPeriod.Text = "ReturnPeriod"
            Me.lblReturnPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnPeriod.TextValue = ""
            Me.lblReturnPeriod.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnPeriod.ValueFormatter = Nothing
            '
            'lblReturnFlow
            '
            Me.lblReturnFlow.AutoEllipsis = False
            Me.lblReturnFlow.CaptionWidth = 150
            Me.lblReturnFlow.Field = Nothing
            Me.lblReturnFlow.Format = Nothing
            Me.lblReturnFlow.Location = New System.Drawing.Point(8, 40)
            Me.lblReturnFlow.Name = "lblReturnFlow"
            Me.lblReturnFlow.Size = New System.Drawing.Size(264, 22)
            Me.lblReturnFlow.TabIndex = 4
            Me.lblReturnFlow.TabStop = False
            Me.lblReturnFlow.Text = "ReturnFlow"
            Me.lblReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnFlow.TextValue = ""
            Me.lblReturnFlow.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnFlow.ValueFormatter = Nothing
            '
            'lblReturnCategory
            '
            Me.lblReturnCategory.AutoEllipsis = False
            Me.lblReturnCategory.CaptionWidth = 150
            Me.lblReturnCategory.Field = Nothing
            Me.lblReturnCategory.Format = Nothing
            Me.lblReturnCategory.Location = New System.Drawing.Point(280, 16)
            Me.lblReturnCategory.Name = "lblReturnCategory"
            Me.lblReturnCategory.Size = New System.Drawing.Size(264, 22)
            Me.lblReturnCategory.TabIndex = 5
            Me.lblReturnCategory.TabStop = False
            Me.lblReturnCategory.Text = "ReturnCategory"
            Me.lblReturnCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnCategory.TextValue = ""
            Me.lblReturnCategory.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnCategory.ValueFormatter = Nothing
            '
            'lblIsValid
            '
            Me.lblIsValid.AutoEllipsis = False
            Me.lblIsValid.CaptionWidth = 150
            Me.lblIsValid.Field = Nothing
            Me.lblIsValid.Format = Nothing
            Me.lblIsValid.Location = New System.Drawing.Point(576, 16)
            Me.lblIsValid.Name = "lblIsValid"
            Me.lblIsValid.Size = New System.Drawing.Size(264, 22)
            Me.lblIsValid.TabIndex = 10
            Me.lblIsValid.TabStop = False
            Me.lblIsValid.Text = "IsValid"
            Me.lblIsValid.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsValid.TextValue = ""
            Me.lblIsValid.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblIsValid.ValueFormatter = Nothing
            '
            'lblCurrencyCode
            '
            Me.lblCurrencyCode.Anchor = System.Windows.Forms.AnchorStyles.Right
            Me.lblCurrencyCode.Location = New System.Drawing.Point(501, 44)
            Me.lblCurrencyCode.Name = "lblCurrencyCode"
            Me.lblCurrencyCode.Size = New System.Drawing.Size(48, 22)
            Me.lblCurrencyCode.TabIndex = 11
            Me.lblCurrencyCode.Tag = "$"
            Me.lblCurrencyCode.Text = "CurrencyIndicator"
            Me.lblCurrencyCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'lblAggregatedLineNumber
            '
            Me.lblAggregatedLineNumber.AutoEllipsis = False
            Me.lblAggregatedLineNumber.CaptionWidth = 150
            Me.lblAggregatedLineNumber.Field = Nothing
            Me.lblAggregatedLineNumber.Format = Nothing
            Me.lblAggregatedLineNumber.Location = New System.Drawing.Point(584, 40)
            Me.lblAggregatedLineNumber.Name = "lblAggregatedLineNumber"
            Me.lblAggregatedLineNumber.Size = New System.Drawing.Size(300, 24)
            Me.lblAggregatedLineNumber.TabIndex = 12
            Me.lblAggregatedLineNumber.TabStop = False
            Me.lblAggregatedLineNumber.Text = "AggregatedLineNumber"
            Me.lblAggregatedLineNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblAggregatedLineNumber.TextValue = ""
            Me.lblAggregatedLineNumber.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblAggregatedLineNumber.ValueFormatter = Nothing
            '
            'lblChangeDate
            '
            Me.lblChangeDate.AutoEllipsis = False
            Me.lblChangeDate.CaptionWidth = 150
            Me.lblChangeDate.Field = Nothing
            Me.lblChangeDate.Format = Nothing
            Me.lblChangeDate.Location = New System.Drawing.Point(280, 40)
            Me.lblChangeDate.Name = "lblChangeDate"
            Me.lblChangeDate.Size = New System.Drawing.Size(300, 24)
            Me.lblChangeDate.TabIndex = 13
            Me.lblChangeDate.TabStop = False
            Me.lblChangeDate.Text = "ChangeDate"
            Me.lblChangeDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblChangeDate.TextValue = ""
            Me.lblChangeDate.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblChangeDate.ValueFormatter = Nothing
            '
            'pnlCN8
            '
            Me.pnlCN8.Controls.Add(Me.fldGoodsCode)
            Me.pnlCN8.Controls.Add(Me.pckAdditionalCode)
            Me.pnlCN8.Controls.Add(Me.btnKeyword)
            Me.pnlCN8.Controls.Add(Me.btnAddChapter)
            Me.pnlCN8.Location = New System.Drawing.Point(0, 443)
            Me.pnlCN8.Name = "pnlCN8"
            Me.pnlCN8.Size = New System.Drawing.Size(340, 24)
            Me.pnlCN8.TabIndex = 54
            '
            'fldGoodsCode
            '
            Me.fldGoodsCode.AutoEllipsis = True
            Me.fldGoodsCode.CaptionWidth = 150
            Me.fldGoodsCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldGoodsCode.DropDownButton = False
            Me.fldGoodsCode.Field = Nothing
            Me.fldGoodsCode.Location = New System.Drawing.Point(0, 0)
            Me.fldGoodsCode.Multiline = False
            Me.fldGoodsCode.Name = "fldGoodsCode"
            Me.fldGoodsCode.Size = New System.Drawing.Size(240, 24)
            Me.fldGoodsCode.TabIndex = 0
            Me.fldGoodsCode.Text = "CN8Code"
            Me.fldGoodsCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pckAdditionalCode
            '
            Me.pckAdditionalCode.Alt2ndColumnFormatter = Nothing
            Me.pckAdditionalCode.AutoEllipsis = True
            Me.pckAdditionalCode.CaptionWidth = 1
            Me.pckAdditionalCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckAdditionalCode.Field = Nothing
            Me.pckAdditionalCode.FreeEdit = False
            Me.pckAdditionalCode.Location = New System.Drawing.Point(256, 0)
            Me.pckAdditionalCode.Name = "pckAdditionalCode"
            Me.pckAdditionalCode.NoDropList = False
            Me.pckAdditionalCode.OverruleAutomaticTab = False
            Me.pckAdditionalCode.Size = New System.Drawing.Size(45, 24)
            Me.pckAdditionalCode.TabIndex = 1
            Me.pckAdditionalCode.Tag = "$"
            Me.pckAdditionalCode.Text = "AdditionalCode"
            Me.pckAdditionalCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'btnKeyword
            '
            Me.btnKeyword.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnKeyword.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnKeyword.Location = New System.Drawing.Point(310, 2)
            Me.btnKeyword.Name = "btnKeyword"
            Me.btnKeyword.Size = New System.Drawing.Size(19, 19)
            Me.btnKeyword.TabIndex = 0
            Me.btnKeyword.TabStop = False
            Me.btnKeyword.Tag = "$"
            '
            'btnAddChapter
            '
            Me.btnAddChapter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnAddChapter.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnAddChapter.Location = New System.Drawing.Point(333, 2)
            Me.btnAddChapter.Name = "btnAddChapter"
            Me.btnAddChapter.Size = New System.Drawing.Size(19, 19)
            Me.btnAddChapter.TabIndex = 1
            Me.btnAddChapter.Tag = "$Skip"
            '
            'fldModelName
            '
            Me.fldModelName.AutoEllipsis = True
            Me.fldModelName.CaptionWidth = 150
            Me.fldModelName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldModelName.DropDownButton = False
            Me.fldModelName.Field = Nothing
            Me.fldModelName.Location = New System.Drawing.Point(416, 48)
            Me.fldModelName.Multiline = False
            Me.fldModelName.Name = "fldModelName"
            Me.fldModelName.Size = New System.Drawing.Size(344, 24)
            Me.fldModelName.TabIndex = 14
            Me.fldModelName.Text = "ModelName"
            Me.fldModelName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDescription
            '
            Me.fldDescription.AutoEllipsis = True
            Me.fldDescription.CaptionWidth = 150
            Me.fldDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDescription.DropDownButton = False
            Me.fldDescription.Field = Nothing
            Me.fldDescription.Location = New System.Drawing.Point(688, 16)
            Me.fldDescription.Multiline = False
            Me.fldDescription.Name = "fldDescription"
            Me.fldDescription.Size = New System.Drawing.Size(384, 24)
            Me.fldDescription.TabIndex = 16
            Me.fldDescription.Text = "Description"
            Me.fldDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnFlow
            '
            Me.fldReturnFlow.Alt2ndColumnFormatter = Nothing
            Me.fldReturnFlow.AutoEllipsis = True
            Me.fldReturnFlow.CaptionWidth = 150
            Me.fldReturnFlow.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnFlow.Field = Nothing
            Me.fldReturnFlow.FreeEdit = False
            Me.fldReturnFlow.Location = New System.Drawing.Point(192, 48)
            Me.fldReturnFlow.Name = "fldReturnFlow"
            Me.fldReturnFlow.NoDropList = False
            Me.fldReturnFlow.OverruleAutomaticTab = False
            Me.fldReturnFlow.Size = New System.Drawing.Size(300, 24)
            Me.fldReturnFlow.TabIndex = 17
            Me.fldReturnFlow.Text = "ReturnFlow"
            Me.fldReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblReturnType
            '
            Me.lblReturnType.AutoEllipsis = False
            Me.lblReturnType.CaptionWidth = 150
            Me.lblReturnType.Field = Nothing
            Me.lblReturnType.Format = Nothing
            Me.lblReturnType.Location = New System.Drawing.Point(80, 48)
            Me.lblReturnType.Name = "lblReturnType"
            Me.lblReturnType.Size = New System.Drawing.Size(264, 22)
            Me.lblReturnType.TabIndex = 18
            Me.lblReturnType.TabStop = False
            Me.lblReturnType.Text = "ReturnType"
            Me.lblReturnType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnType.TextValue = ""
            Me.lblReturnType.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblReturnType.ValueFormatter = Nothing
            '
            'pnlLeftColumn
            '
            Me.pnlLeftColumn.Controls.Add(Me.fldDeclarantReference)
            Me.pnlLeftColumn.Controls.Add(Me.pckProcedure)
            Me.pnlLeftColumn.Controls.Add(Me.pckPartnerVat)
            Me.pnlLeftColumn.Controls.Add(Me.pckPartnerCountry)
            Me.pnlLeftColumn.Controls.Add(Me.pckOriginCountry)
            Me.pnlLeftColumn.Controls.Add(Me.pnlTransactionCode)
            Me.pnlLeftColumn.Controls.Add(Me.pckTransport)
            Me.pnlLeftColumn.Controls.Add(Me.pckPort)
            Me.pnlLeftColumn.Controls.Add(Me.pckRegion)
            Me.pnlLeftColumn.Controls.Add(Me.pckDeliveryTerms)
            Me.pnlLeftColumn.Controls.Add(Me.pckLocationId)
            Me.pnlLeftColumn.Controls.Add(Me.fldLocationDescription)
            Me.pnlLeftColumn.Controls.Add(Me.fldDeliveryFreetext)
            Me.pnlLeftColumn.Controls.Add(Me.pckPsiGoodsCode)
            Me.pnlLeftColumn.Controls.Add(Me.pnlCN8)
            Me.pnlLeftColumn.Controls.Add(Me.pckServiceCode)
            Me.pnlLeftColumn.Controls.Add(Me.fldGoodsDescription)
            Me.pnlLeftColumn.Location = New System.Drawing.Point(0, 0)
            Me.pnlLeftColumn.Name = "pnlLeftColumn"
            Me.pnlLeftColumn.Size = New System.Drawing.Size(376, 577)
            Me.pnlLeftColumn.TabIndex = 0
            '
            'pckServiceCode
            '
            Me.pckServiceCode.Alt2ndColumnFormatter = Nothing
            Me.pckServiceCode.AutoEllipsis = True
            Me.pckServiceCode.CaptionWidth = 150
            Me.pckServiceCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.pckServiceCode.Field = Nothing
            Me.pckServiceCode.FreeEdit = False
            Me.pckServiceCode.Location = New System.Drawing.Point(0, 542)
            Me.pckServiceCode.Name = "pckServiceCode"
            Me.pckServiceCode.NoDropList = False
            Me.pckServiceCode.OverruleAutomaticTab = False
            Me.pckServiceCode.Size = New System.Drawing.Size(220, 24)
            Me.pckServiceCode.TabIndex = 13
            Me.pckServiceCode.Text = "ServiceCode"
            Me.pckServiceCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'chkNotOftenUsedCountry
            '
            Me.chkNotOftenUsedCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.chkNotOftenUsedCountry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.chkNotOftenUsedCountry.ForeColor = System.Drawing.Color.Red
            Me.chkNotOftenUsedCountry.Location = New System.Drawing.Point(6, 12)
            Me.chkNotOftenUsedCountry.Name = "chkNotOftenUsedCountry"
            Me.chkNotOftenUsedCountry.Size = New System.Drawing.Size(60, 40)
            Me.chkNotOftenUsedCountry.TabIndex = 12
            Me.chkNotOftenUsedCountry.Text = "NotOftenUsedCountry"
            Me.chkNotOftenUsedCountry.UseVisualStyleBackColor = True
            Me.chkNotOftenUsedCountry.Visible = False
            '
            'LineDetails
            '
            Me.ClientSize = New System.Drawing.Size(565, 343)
            Me.Name = "LineDetails"
            Me.Text = "LineDetails"
            Me.GroupButtons.ResumeLayout(False)
            Me.GroupButtons.PerformLayout()
            Me.GroupTop.ResumeLayout(False)
            Me.PanelContents.ResumeLayout(False)
            Me.pnlNavigation.ResumeLayout(False)
            Me.pnlSupplementaryUnits.ResumeLayout(False)
            Me.pnlInvoiceValue.ResumeLayout(False)
            Me.pnlStatisticalValue.ResumeLayout(False)
            Me.pnlTransactionCode.ResumeLayout(False)
            Me.pnlCN8.ResumeLayout(False)
            Me.pnlLeftColumn.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

        Private WithEvents fldDeclarantReference As EntryControls.TextEntry
        Private WithEvents pckProcedure As EntryControls.EnumEntry
        Private WithEvents pckPartnerVat As EntryControls.EnumEntry
        Private WithEvents pckOriginCountry As EntryControls.EnumEntry
        Private WithEvents pckPartnerCountry As EntryControls.EnumEntry
        Private WithEvents pckTransport As EntryControls.EnumEntry
        Private WithEvents pckPort As EntryControls.EnumEntry
        Private WithEvents pckRegion As EntryControls.EnumEntry
        Private WithEvents pckDeliveryTerms As EntryControls.EnumEntry
        Private WithEvents pckLocationId As EntryControls.EnumEntry
        Private WithEvents fldLocationDescription As EntryControls.TextEntry
        Private WithEvents fldDeliveryFreetext As EntryControls.TextEntry
        Private WithEvents pckPsiGoodsCode As EntryControls.EnumEntry
        Public WithEvents fldGoodsDescription As EntryControls.TextEntry
        Private WithEvents fldNetMass As EntryControls.NumberEntry
        Private WithEvents pckCurrency As EntryControls.EnumEntry
        Private WithEvents fldNumberOfConsignments As EntryControls.NumberEntry
        Private WithEvents pckFormulaName As EntryControls.EnumEntry
        Private WithEvents pnlNavigation As System.Windows.Forms.Panel
        Private WithEvents btnLast As Gui.Controls.FlatButton
        Private WithEvents btnNext As Gui.Controls.FlatButton
        Private WithEvents btnPrevious As Gui.Controls.FlatButton
        Private WithEvents btnFirst As Gui.Controls.FlatButton
        Private WithEvents fldSupplementaryUnits As EntryControls.NumberEntry
        Private WithEvents lblQualifier As System.Windows.Forms.Label
        Private WithEvents fldInvoiceValue As EntryControls.NumberEntry
        Private WithEvents fldInvoiceValueForeign As EntryControls.NumberEntry
        Private WithEvents fldStatisticalValue As EntryControls.NumberEntry
        Private WithEvents fldStatisticalValueForeign As EntryControls.NumberEntry
        Private WithEvents pnlSupplementaryUnits As System.Windows.Forms.Panel
        Private WithEvents pnlInvoiceValue As System.Windows.Forms.Panel
        Private WithEvents pnlStatisticalValue As System.Windows.Forms.Panel
        Private WithEvents pnlTransactionCode As System.Windows.Forms.Panel
        Private WithEvents pckTransactionCodeA As EntryControls.EnumEntry
        Private WithEvents pckTransactionCodeB As EntryControls.EnumEntry
        Private WithEvents lblReturnPeriod As EntryControls.LabelEntry
        Private WithEvents lblReturnFlow As EntryControls.LabelEntry
        Private WithEvents lblReturnCategory As EntryControls.LabelEntry
        Private WithEvents lblIsValid As EntryControls.LabelEntry
        Private WithEvents lblCurrencyCode As System.Windows.Forms.Label
        Private WithEvents lblAggregatedLineNumber As EntryControls.LabelEntry
        Private WithEvents lblChangeDate As EntryControls.LabelEntry
        Private WithEvents lblReturnType As EntryControls.LabelEntry
        Private WithEvents pnlCN8 As System.Windows.Forms.Panel
        Public WithEvents fldGoodsCode As EntryControls.TextEntry
        Private WithEvents pckAdditionalCode As EntryControls.EnumEntry
        Private WithEvents fldModelName As EntryControls.TextEntry
        Private WithEvents fldDescription As EntryControls.TextEntry
        Private WithEvents fldReturnFlow As EntryControls.EnumEntry
        Private WithEvents pnlLeftColumn As System.Windows.Forms.Panel
        Private WithEvents btnKeyword As Gui.Controls.FlatButton
        Private WithEvents btnAddChapter As Gui.Controls.FlatButton
        Private WithEvents pckServiceCode As EntryControls.EnumEntry
        Private WithEvents chkNotOftenUsedCountry As Gui.Controls.FlatCheckBox

    End Class
End Namespace
