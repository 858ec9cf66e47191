Namespace CN8.Views
	Partial Public Class ExportDialog
		Private components As System.ComponentModel.IContainer
        Private WithEvents grpContents As System.Windows.Forms.GroupBox
        Private WithEvents optApplyPattern As Gui.Controls.FlatRadioButton
        Private WithEvents optExportSelection As Gui.Controls.FlatRadioButton
        Private WithEvents chkPrint As Gui.Controls.FlatCheckBox
        Private WithEvents lblFrom As System.Windows.Forms.Label
        Private WithEvents lblTo As System.Windows.Forms.Label
        Private WithEvents lblPatternDesc As System.Windows.Forms.Label
        Private WithEvents txtMask As Gui.Controls.FlatText

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If (Not components Is Nothing) Then components.Dispose()
				_actor = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub
		<System.Diagnostics.DebuggerStepThrough()>
		Private Sub InitializeComponent()
            Me.grpContents = New System.Windows.Forms.GroupBox()
            Me.optExportSelection = New Gui.Controls.FlatRadioButton()
            Me.lblFrom = New System.Windows.Forms.Label()
            Me.lblTo = New System.Windows.Forms.Label()
            Me.optApplyPattern = New Gui.Controls.FlatRadioButton()
            Me.txtMask = New Gui.Controls.FlatText()
            Me.lblPatternDesc = New System.Windows.Forms.Label()
            Me.chkPrint = New Gui.Controls.FlatCheckBox()
            Me.PanelContents.SuspendLayout
            Me.grpContents.SuspendLayout
            Me.SuspendLayout
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 244)
            Me.GroupButtons.Size = New System.Drawing.Size(360, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(360, 56)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.grpContents)
            Me.PanelContents.Location = New System.Drawing.Point(1, 56)
            Me.PanelContents.Size = New System.Drawing.Size(360, 188)
            '
            'grpContents
            '
            Me.grpContents.Controls.Add(Me.optExportSelection)
            Me.grpContents.Controls.Add(Me.lblFrom)
            Me.grpContents.Controls.Add(Me.lblTo)
            Me.grpContents.Controls.Add(Me.optApplyPattern)
            Me.grpContents.Controls.Add(Me.txtMask)
            Me.grpContents.Controls.Add(Me.lblPatternDesc)
            Me.grpContents.Controls.Add(Me.chkPrint)
            Me.grpContents.Dock = System.Windows.Forms.DockStyle.Fill
            Me.grpContents.Location = New System.Drawing.Point(0, 0)
            Me.grpContents.Name = "grpContents"
            Me.grpContents.Size = New System.Drawing.Size(360, 188)
            Me.grpContents.TabIndex = 0
            Me.grpContents.TabStop = false
            '
            'optExportSelection
            '
            Me.optExportSelection.Checked = true
            Me.optExportSelection.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.optExportSelection.Location = New System.Drawing.Point(16, 16)
            Me.optExportSelection.Name = "optExportSelection"
            Me.optExportSelection.Size = New System.Drawing.Size(200, 24)
            Me.optExportSelection.TabIndex = 0
            Me.optExportSelection.TabStop = true
            Me.optExportSelection.Text = "ExportSelection"
            '
            'lblFrom
            '
            Me.lblFrom.AutoSize = true
            Me.lblFrom.Location = New System.Drawing.Point(30, 48)
            Me.lblFrom.Name = "lblFrom"
            Me.lblFrom.Size = New System.Drawing.Size(30, 13)
            Me.lblFrom.TabIndex = 4
            Me.lblFrom.Tag = "$"
            Me.lblFrom.Text = "From"
            '
            'lblTo
            '
            Me.lblTo.AutoSize = true
            Me.lblTo.Location = New System.Drawing.Point(30, 80)
            Me.lblTo.Name = "lblTo"
            Me.lblTo.Size = New System.Drawing.Size(20, 13)
            Me.lblTo.TabIndex = 5
            Me.lblTo.Tag = "$"
            Me.lblTo.Text = "To"
            '
            'optApplyPattern
            '
            Me.optApplyPattern.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.optApplyPattern.Location = New System.Drawing.Point(16, 104)
            Me.optApplyPattern.Name = "optApplyPattern"
            Me.optApplyPattern.Size = New System.Drawing.Size(200, 24)
            Me.optApplyPattern.TabIndex = 1
            Me.optApplyPattern.Text = "ApplyPattern"
            '
            'txtMask
            '
            Me.txtMask.CaptionWidth = 0
            Me.txtMask.FieldColor = System.Drawing.SystemColors.Window
            Me.txtMask.FieldWidth = 96
            Me.txtMask.Location = New System.Drawing.Point(216, 104)
            Me.txtMask.Mask = Nothing
            Me.txtMask.MaxLength = 10
            Me.txtMask.Name = "txtMask"
            Me.txtMask.ShowCaption = true
            Me.txtMask.Size = New System.Drawing.Size(96, 22)
            Me.txtMask.TabIndex = 2
            Me.txtMask.Text = "Caption"
            Me.txtMask.Value = ""
            '
            'lblPatternDesc
            '
            Me.lblPatternDesc.Location = New System.Drawing.Point(30, 136)
            Me.lblPatternDesc.Name = "lblPatternDesc"
            Me.lblPatternDesc.Size = New System.Drawing.Size(282, 56)
            Me.lblPatternDesc.TabIndex = 6
            Me.lblPatternDesc.Text = "PatternDesc"
            '
            'chkPrint
            '
            Me.chkPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.chkPrint.Location = New System.Drawing.Point(16, 201)
            Me.chkPrint.Name = "chkPrint"
            Me.chkPrint.Size = New System.Drawing.Size(200, 24)
            Me.chkPrint.TabIndex = 3
            Me.chkPrint.Text = "Print"
            '
            'ExportDialog
            '
            Me.ClientSize = New System.Drawing.Size(362, 296)
            Me.Name = "ExportDialog"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "Export"
            Me.PanelContents.ResumeLayout(false)
            Me.grpContents.ResumeLayout(false)
            Me.grpContents.PerformLayout
            Me.ResumeLayout(false)

		End Sub
	End Class
End Namespace
