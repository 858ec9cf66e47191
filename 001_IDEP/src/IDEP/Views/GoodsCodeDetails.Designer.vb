Namespace IDEP.Views
Partial Class GoodsCodeDetails
	Inherits ViewX.DetailsForm

	'UserControl overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
			myFieldSet = Nothing
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Control Designer
	Private components As System.ComponentModel.IContainer

	' NOTE: The following procedure is required by the Component Designer
	' It can be modified using the Component Designer.  Do not modify it
	' using the code editor.
	Private WithEvents fldPsiGoodsCode As EntryControls.TextEntry
    Public WithEvents fldGoodsDescription As EntryControls.TextEntry
    Private WithEvents fldCopyGoodsCodeDescription As EntryControls.EnumEntry
    Private WithEvents fldAdditionalCode As EntryControls.EnumEntry
    Private WithEvents fldFactorName As EntryControls.EnumEntry
    Private WithEvents pnlCN8Code As System.Windows.Forms.Panel
    Private WithEvents lblQualifier As System.Windows.Forms.Label
    Public WithEvents fldCN8Code As EntryControls.EnumEntry
    Private WithEvents btnAddChapter As Gui.Controls.FlatButton
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fldPsiGoodsCode = New EntryControls.TextEntry
        Me.fldGoodsDescription = New EntryControls.TextEntry
        Me.fldCopyGoodsCodeDescription = New EntryControls.EnumEntry
        Me.fldAdditionalCode = New EntryControls.EnumEntry
        Me.fldFactorName = New EntryControls.EnumEntry
        Me.pnlCN8Code = New System.Windows.Forms.Panel
        Me.fldCN8Code = New EntryControls.EnumEntry
        Me.btnAddChapter = New Gui.Controls.FlatButton
        Me.lblQualifier = New System.Windows.Forms.Label
        Me.PanelContents.SuspendLayout()
        Me.pnlCN8Code.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 292)
        Me.GroupButtons.Size = New System.Drawing.Size(526, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(526, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.fldPsiGoodsCode)
        Me.PanelContents.Controls.Add(Me.fldCopyGoodsCodeDescription)
        Me.PanelContents.Controls.Add(Me.pnlCN8Code)
        Me.PanelContents.Controls.Add(Me.fldAdditionalCode)
        Me.PanelContents.Controls.Add(Me.fldFactorName)
        Me.PanelContents.Controls.Add(Me.fldGoodsDescription)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(526, 236)
        '
        'fldPsiGoodsCode
        '
        Me.fldPsiGoodsCode.CaptionWidth = 150
        Me.fldPsiGoodsCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldPsiGoodsCode.DropDownButton = False
        Me.fldPsiGoodsCode.Field = Nothing
        Me.fldPsiGoodsCode.Location = New System.Drawing.Point(32, 8)
        Me.fldPsiGoodsCode.Multiline = False
        Me.fldPsiGoodsCode.Name = "fldPsiGoodsCode"
        Me.fldPsiGoodsCode.Size = New System.Drawing.Size(384, 24)
        Me.fldPsiGoodsCode.TabIndex = 0
        Me.fldPsiGoodsCode.Text = "PsiGoodsCode"
        Me.fldPsiGoodsCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldGoodsDescription
        '
        Me.fldGoodsDescription.CaptionWidth = 0
        Me.fldGoodsDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldGoodsDescription.DropDownButton = False
        Me.fldGoodsDescription.Field = Nothing
        Me.fldGoodsDescription.Location = New System.Drawing.Point(8, 168)
        Me.fldGoodsDescription.Multiline = True
        Me.fldGoodsDescription.Name = "fldGoodsDescription"
        Me.fldGoodsDescription.Size = New System.Drawing.Size(384, 80)
        Me.fldGoodsDescription.TabIndex = 5
        Me.fldGoodsDescription.Text = "GoodsDescription"
        Me.fldGoodsDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldCopyGoodsCodeDescription
        '
        Me.fldCopyGoodsCodeDescription.Alt2ndColumnFormatter = Nothing
        Me.fldCopyGoodsCodeDescription.CaptionWidth = _
            180
        Me.fldCopyGoodsCodeDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldCopyGoodsCodeDescription.Field = Nothing
        Me.fldCopyGoodsCodeDescription.FreeEdit = False
        Me.fldCopyGoodsCodeDescription.Location = New System.Drawing.Point(16, 40)
        Me.fldCopyGoodsCodeDescription.Name = "fldCopyGoodsCodeDescription"
        Me.fldCopyGoodsCodeDescription.NoDropList = False
        Me.fldCopyGoodsCodeDescription.OverruleAutomaticTab = _
            False
        Me.fldCopyGoodsCodeDescription.Size = New System.Drawing.Size(248, 24)
        Me.fldCopyGoodsCodeDescription.TabIndex = 1
        Me.fldCopyGoodsCodeDescription.Text = "ReturnGoodsCodeDescription"
        Me.fldCopyGoodsCodeDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldAdditionalCode
        '
        Me.fldAdditionalCode.Alt2ndColumnFormatter = Nothing
        Me.fldAdditionalCode.CaptionWidth = 150
        Me.fldAdditionalCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldAdditionalCode.Field = Nothing
        Me.fldAdditionalCode.FreeEdit = False
        Me.fldAdditionalCode.Location = New System.Drawing.Point(16, 104)
        Me.fldAdditionalCode.Name = "fldAdditionalCode"
        Me.fldAdditionalCode.NoDropList = False
        Me.fldAdditionalCode.OverruleAutomaticTab = False
        Me.fldAdditionalCode.Size = New System.Drawing.Size(384, 24)
        Me.fldAdditionalCode.TabIndex = 3
        Me.fldAdditionalCode.Text = "AdditionalCode"
        Me.fldAdditionalCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldFactorName
        '
        Me.fldFactorName.Alt2ndColumnFormatter = Nothing
        Me.fldFactorName.CaptionWidth = 150
        Me.fldFactorName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldFactorName.Field = Nothing
        Me.fldFactorName.FreeEdit = False
        Me.fldFactorName.Location = New System.Drawing.Point(16, 136)
        Me.fldFactorName.Name = "fldFactorName"
        Me.fldFactorName.NoDropList = False
        Me.fldFactorName.OverruleAutomaticTab = False
        Me.fldFactorName.Size = New System.Drawing.Size(384, 24)
        Me.fldFactorName.TabIndex = 4
        Me.fldFactorName.Text = "FactorName"
        Me.fldFactorName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlCN8Code
        '
        Me.pnlCN8Code.Controls.Add(Me.fldCN8Code)
        Me.pnlCN8Code.Controls.Add(Me.btnAddChapter)
        Me.pnlCN8Code.Controls.Add(Me.lblQualifier)
        Me.pnlCN8Code.Location = New System.Drawing.Point(16, 72)
        Me.pnlCN8Code.Name = "pnlCN8Code"
        Me.pnlCN8Code.Size = New System.Drawing.Size(384, 24)
        Me.pnlCN8Code.TabIndex = 2
        Me.pnlCN8Code.Tag = "$"
        '
        'fldCN8Code
        '
        Me.fldCN8Code.Alt2ndColumnFormatter = Nothing
        Me.fldCN8Code.CaptionWidth = _
            150
        Me.fldCN8Code.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldCN8Code.Field = Nothing
        Me.fldCN8Code.FreeEdit = False
        Me.fldCN8Code.Location = New System.Drawing.Point(0, 0)
        Me.fldCN8Code.Name = "fldCN8Code"
        Me.fldCN8Code.NoDropList = False
        Me.fldCN8Code.OverruleAutomaticTab = False
        Me.fldCN8Code.Size = New System.Drawing.Size(240, 24)
        Me.fldCN8Code.TabIndex = 0
        Me.fldCN8Code.Text = "CN8Code"
        Me.fldCN8Code.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnAddChapter
        '
        Me.btnAddChapter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAddChapter.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddChapter.Location = New System.Drawing.Point(240, 2)
        Me.btnAddChapter.Name = "btnAddChapter"
        Me.btnAddChapter.Size = New System.Drawing.Size(21, 21)
        Me.btnAddChapter.TabIndex = 9
        Me.btnAddChapter.Tag = "$Skip"
        '
        'lblQualifier
        '
        Me.lblQualifier.Location = New System.Drawing.Point(264, 0)
        Me.lblQualifier.Name = "lblQualifier"
        Me.lblQualifier.Size = New System.Drawing.Size(100, 24)
        Me.lblQualifier.TabIndex = 1
        Me.lblQualifier.Tag = "$"
        Me.lblQualifier.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GoodsCodeDetails
        '
        Me.ClientSize = New System.Drawing.Size(528, 344)
        Me.Name = "GoodsCodeDetails"
        Me.PanelContents.ResumeLayout(False)
        Me.pnlCN8Code.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
