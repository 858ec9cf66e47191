Namespace IDEP.Views
    Partial Class FormulaDetails
        Inherits ViewX.DetailsForm

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                myFieldSet = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Private WithEvents fldFormulaName As EntryControls.TextEntry
        Private WithEvents fldDescription As EntryControls.TextEntry
        Private WithEvents grpFormula As System.Windows.Forms.GroupBox
        Private WithEvents pnlInvoiceValue As System.Windows.Forms.Panel
        Private WithEvents fldMultInvoice As EntryControls.NumberEntry
        Private WithEvents pnlNetMass As System.Windows.Forms.Panel
        Private WithEvents pnlUnits As System.Windows.Forms.Panel
        Private WithEvents pnlConstant As System.Windows.Forms.Panel
        Private WithEvents pnlVariable As System.Windows.Forms.Panel
        Private WithEvents fldMultNetMass As EntryControls.NumberEntry
        Private WithEvents fldMultUnits As EntryControls.NumberEntry
        Private WithEvents fldConstant As EntryControls.NumberEntry
        Private WithEvents fldVariable As EntryControls.TextEntry
        Private WithEvents lblInvoiceValue As System.Windows.Forms.Label
        Private WithEvents lblNetMass As System.Windows.Forms.Label
        Private WithEvents lblSupplementaryUnits As System.Windows.Forms.Label
        Private WithEvents lblConstant As System.Windows.Forms.Label
        Private WithEvents lblFreeVariable As System.Windows.Forms.Label
        Private WithEvents fldUseAnExpression As Gui.Controls.FlatCheckBox

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.fldFormulaName = New EntryControls.TextEntry
            Me.fldDescription = New EntryControls.TextEntry
            Me.grpFormula = New System.Windows.Forms.GroupBox
            Me.pnlInvoiceValue = New System.Windows.Forms.Panel
            Me.fldMultInvoice = New EntryControls.NumberEntry
            Me.lblInvoiceValue = New System.Windows.Forms.Label
            Me.pnlUnits = New System.Windows.Forms.Panel
            Me.fldMultUnits = New EntryControls.NumberEntry
            Me.lblSupplementaryUnits = New System.Windows.Forms.Label
            Me.pnlNetMass = New System.Windows.Forms.Panel
            Me.fldMultNetMass = New EntryControls.NumberEntry
            Me.lblNetMass = New System.Windows.Forms.Label
            Me.pnlConstant = New System.Windows.Forms.Panel
            Me.fldConstant = New EntryControls.NumberEntry
            Me.lblConstant = New System.Windows.Forms.Label
            Me.pnlVariable = New System.Windows.Forms.Panel
            Me.fldVariable = New EntryControls.TextEntry
            Me.lblFreeVariable = New System.Windows.Forms.Label
            Me.fldUseAnExpression = New Gui.Controls.FlatCheckBox
            Me.PanelContents.SuspendLayout()
            Me.grpFormula.SuspendLayout()
            Me.pnlInvoiceValue.SuspendLayout()
            Me.pnlUnits.SuspendLayout()
            Me.pnlNetMass.SuspendLayout()
            Me.pnlConstant.SuspendLayout()
            Me.pnlVariable.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 372)
            Me.GroupButtons.Size = New System.Drawing.Size(494, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(494, 57)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.fldFormulaName)
            Me.PanelContents.Controls.Add(Me.fldDescription)
            Me.PanelContents.Controls.Add(Me.fldUseAnExpression)
            Me.PanelContents.Controls.Add(Me.grpFormula)
            Me.PanelContents.Location = New System.Drawing.Point(1, 57)
            Me.PanelContents.Size = New System.Drawing.Size(494, 315)
            '
            'fldFormulaName
            '
            Me.fldFormulaName.CaptionWidth = 100
            Me.fldFormulaName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldFormulaName.DropDownButton = False
            Me.fldFormulaName.Field = Nothing
            Me.fldFormulaName.Location = New System.Drawing.Point(8, 8)
            Me.fldFormulaName.Multiline = False
            Me.fldFormulaName.Name = "fldFormulaName"
            Me.fldFormulaName.Size = New System.Drawing.Size(328, 24)
            Me.fldFormulaName.TabIndex = 0
            Me.fldFormulaName.Text = "FormulaName"
            Me.fldFormulaName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDescription
            '
            Me.fldDescription.CaptionWidth = 100
            Me.fldDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDescription.DropDownButton = False
            Me.fldDescription.Field = Nothing
            Me.fldDescription.Location = New System.Drawing.Point(10, 46)
            Me.fldDescription.Multiline = False
            Me.fldDescription.Name = "fldDescription"
            Me.fldDescription.Size = New System.Drawing.Size(446, 24)
            Me.fldDescription.TabIndex = 1
            Me.fldDescription.Text = "Description"
            Me.fldDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'grpFormula
            '
            Me.grpFormula.Controls.Add(Me.pnlInvoiceValue)
            Me.grpFormula.Controls.Add(Me.pnlUnits)
            Me.grpFormula.Controls.Add(Me.pnlNetMass)
            Me.grpFormula.Controls.Add(Me.pnlConstant)
            Me.grpFormula.Controls.Add(Me.pnlVariable)
            Me.grpFormula.Location = New System.Drawing.Point(0, 120)
            Me.grpFormula.Name = "grpFormula"
            Me.grpFormula.Size = New System.Drawing.Size(488, 190)
            Me.grpFormula.TabIndex = 5
            Me.grpFormula.TabStop = False
            '
            'pnlInvoiceValue
            '
            Me.pnlInvoiceValue.Controls.Add(Me.fldMultInvoice)
            Me.pnlInvoiceValue.Controls.Add(Me.lblInvoiceValue)
            Me.pnlInvoiceValue.Location = New System.Drawing.Point(8, 16)
            Me.pnlInvoiceValue.Name = "pnlInvoiceValue"
            Me.pnlInvoiceValue.Size = New System.Drawing.Size(475, 24)
            Me.pnlInvoiceValue.TabIndex = 5
            '
            'fldMultInvoice
            '
            Me.fldMultInvoice.CaptionWidth = 150
            Me.fldMultInvoice.DropDownButton = False
            Me.fldMultInvoice.Field = Nothing
            Me.fldMultInvoice.Location = New System.Drawing.Point(0, 0)
            Me.fldMultInvoice.Name = "fldMultInvoice"
            Me.fldMultInvoice.Size = New System.Drawing.Size(256, 24)
            Me.fldMultInvoice.TabIndex = 5
            Me.fldMultInvoice.Text = "StatisticalValue"
            Me.fldMultInvoice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'lblInvoiceValue
            '
            Me.lblInvoiceValue.Location = New System.Drawing.Point(264, 0)
            Me.lblInvoiceValue.Name = "lblInvoiceValue"
            Me.lblInvoiceValue.Size = New System.Drawing.Size(200, 24)
            Me.lblInvoiceValue.TabIndex = 6
            Me.lblInvoiceValue.Text = "InvoiceValue"
            '
            'pnlUnits
            '
            Me.pnlUnits.Controls.Add(Me.fldMultUnits)
            Me.pnlUnits.Controls.Add(Me.lblSupplementaryUnits)
            Me.pnlUnits.Location = New System.Drawing.Point(8, 88)
            Me.pnlUnits.Name = "pnlUnits"
            Me.pnlUnits.Size = New System.Drawing.Size(475, 24)
            Me.pnlUnits.TabIndex = 7
            '
            'fldMultUnits
            '
            Me.fldMultUnits.CaptionWidth = 150
            Me.fldMultUnits.DropDownButton = False
            Me.fldMultUnits.Field = Nothing
            Me.fldMultUnits.Location = New System.Drawing.Point(0, 0)
            Me.fldMultUnits.Name = "fldMultUnits"
            Me.fldMultUnits.Size = New System.Drawing.Size(256, 24)
            Me.fldMultUnits.TabIndex = 5
            Me.fldMultUnits.Tag = "$"
            Me.fldMultUnits.Text = "SupplementaryUnits"
            Me.fldMultUnits.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'lblSupplementaryUnits
            '
            Me.lblSupplementaryUnits.Location = New System.Drawing.Point(264, 0)
            Me.lblSupplementaryUnits.Name = "lblSupplementaryUnits"
            Me.lblSupplementaryUnits.Size = New System.Drawing.Size(200, 24)
            Me.lblSupplementaryUnits.TabIndex = 8
            Me.lblSupplementaryUnits.Text = "SupplementaryUnits"
            '
            'pnlNetMass
            '
            Me.pnlNetMass.Controls.Add(Me.fldMultNetMass)
            Me.pnlNetMass.Controls.Add(Me.lblNetMass)
            Me.pnlNetMass.Location = New System.Drawing.Point(8, 56)
            Me.pnlNetMass.Name = "pnlNetMass"
            Me.pnlNetMass.Size = New System.Drawing.Size(475, 24)
            Me.pnlNetMass.TabIndex = 6
            '
            'fldMultNetMass
            '
            Me.fldMultNetMass.CaptionWidth = 150
            Me.fldMultNetMass.DropDownButton = False
            Me.fldMultNetMass.Field = Nothing
            Me.fldMultNetMass.Location = New System.Drawing.Point(0, 0)
            Me.fldMultNetMass.Name = "fldMultNetMass"
            Me.fldMultNetMass.Size = New System.Drawing.Size(256, 24)
            Me.fldMultNetMass.TabIndex = 5
            Me.fldMultNetMass.Tag = "$"
            Me.fldMultNetMass.Text = "NetMass"
            Me.fldMultNetMass.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'lblNetMass
            '
            Me.lblNetMass.Location = New System.Drawing.Point(264, 0)
            Me.lblNetMass.Name = "lblNetMass"
            Me.lblNetMass.Size = New System.Drawing.Size(200, 24)
            Me.lblNetMass.TabIndex = 7
            Me.lblNetMass.Text = "NetMass"
            '
            'pnlConstant
            '
            Me.pnlConstant.Controls.Add(Me.fldConstant)
            Me.pnlConstant.Controls.Add(Me.lblConstant)
            Me.pnlConstant.Location = New System.Drawing.Point(8, 120)
            Me.pnlConstant.Name = "pnlConstant"
            Me.pnlConstant.Size = New System.Drawing.Size(475, 24)
            Me.pnlConstant.TabIndex = 8
            '
            'fldConstant
            '
            Me.fldConstant.CaptionWidth = 150
            Me.fldConstant.DropDownButton = False
            Me.fldConstant.Field = Nothing
            Me.fldConstant.Location = New System.Drawing.Point(0, 0)
            Me.fldConstant.Name = "fldConstant"
            Me.fldConstant.Size = New System.Drawing.Size(256, 24)
            Me.fldConstant.TabIndex = 5
            Me.fldConstant.Tag = "$"
            Me.fldConstant.Text = "Constant"
            Me.fldConstant.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'lblConstant
            '
            Me.lblConstant.Location = New System.Drawing.Point(264, 0)
            Me.lblConstant.Name = "lblConstant"
            Me.lblConstant.Size = New System.Drawing.Size(200, 24)
            Me.lblConstant.TabIndex = 9
            Me.lblConstant.Text = "Constant"
            '
            'pnlVariable
            '
            Me.pnlVariable.Controls.Add(Me.fldVariable)
            Me.pnlVariable.Controls.Add(Me.lblFreeVariable)
            Me.pnlVariable.Location = New System.Drawing.Point(8, 160)
            Me.pnlVariable.Name = "pnlVariable"
            Me.pnlVariable.Size = New System.Drawing.Size(475, 24)
            Me.pnlVariable.TabIndex = 9
            '
            'fldVariable
            '
            Me.fldVariable.CaptionWidth = 150
            Me.fldVariable.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldVariable.DropDownButton = False
            Me.fldVariable.Field = Nothing
            Me.fldVariable.Location = New System.Drawing.Point(0, 0)
            Me.fldVariable.Multiline = False
            Me.fldVariable.Name = "fldVariable"
            Me.fldVariable.Size = New System.Drawing.Size(256, 24)
            Me.fldVariable.TabIndex = 5
            Me.fldVariable.Tag = "$"
            Me.fldVariable.Text = "FreeVariable"
            Me.fldVariable.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'lblFreeVariable
            '
            Me.lblFreeVariable.Location = New System.Drawing.Point(264, 0)
            Me.lblFreeVariable.Name = "lblFreeVariable"
            Me.lblFreeVariable.Size = New System.Drawing.Size(200, 24)
            Me.lblFreeVariable.TabIndex = 10
            Me.lblFreeVariable.Text = "FreeVariable"
            '
            'fldUseAnExpression
            '
            Me.fldUseAnExpression.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.fldUseAnExpression.Location = New System.Drawing.Point(8, 88)
            Me.fldUseAnExpression.Name = "fldUseAnExpression"
            Me.fldUseAnExpression.Size = New System.Drawing.Size(446, 24)
            Me.fldUseAnExpression.TabIndex = 6
            Me.fldUseAnExpression.Text = "UseAnExpression"
            '
            'FormulaDetails
            '
            Me.ClientSize = New System.Drawing.Size(496, 424)
            Me.Name = "FormulaDetails"
            Me.PanelContents.ResumeLayout(False)
            Me.grpFormula.ResumeLayout(False)
            Me.pnlInvoiceValue.ResumeLayout(False)
            Me.pnlUnits.ResumeLayout(False)
            Me.pnlNetMass.ResumeLayout(False)
            Me.pnlConstant.ResumeLayout(False)
            Me.pnlVariable.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
