Namespace IDEP.Views
Partial Class PsiCopy
    Inherits ViewX.ManagedForm

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If _declarants IsNot Nothing Then
                _declarants = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents pckPsi As EntryControls.EnumEntry
    Private WithEvents grpTables As System.Windows.Forms.GroupBox
    Private chkDiscardDuplicates As Gui.Controls.FlatCheckBox
    Private chkNetMassFactors As Gui.Controls.FlatCheckBox
    Private chkPsiGoodsCodes As Gui.Controls.FlatCheckBox
    Private chkLineModels As Gui.Controls.FlatCheckBox
    Private chkPsiPartners As Gui.Controls.FlatCheckBox
    Private chkStatisticalFormulas As Gui.Controls.FlatCheckBox
    Private chkMinMaxRanges As Gui.Controls.FlatCheckBox
    Private WithEvents lblPsiName As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pckPsi = New EntryControls.EnumEntry
        Me.grpTables = New System.Windows.Forms.GroupBox
        Me.chkNetMassFactors = New Gui.Controls.FlatCheckBox
        Me.chkPsiGoodsCodes = New Gui.Controls.FlatCheckBox
        Me.chkLineModels = New Gui.Controls.FlatCheckBox
        Me.chkPsiPartners = New Gui.Controls.FlatCheckBox
        Me.chkStatisticalFormulas = New Gui.Controls.FlatCheckBox
        Me.chkMinMaxRanges = New Gui.Controls.FlatCheckBox
        Me.chkDiscardDuplicates = New Gui.Controls.FlatCheckBox
        Me.lblPsiName = New System.Windows.Forms.Label
        Me.PanelContents.SuspendLayout()
        Me.grpTables.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 340)
        Me.GroupButtons.Size = New System.Drawing.Size(454, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(454, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.pckPsi)
        Me.PanelContents.Controls.Add(Me.lblPsiName)
        Me.PanelContents.Controls.Add(Me.grpTables)
        Me.PanelContents.Controls.Add(Me.chkDiscardDuplicates)
        Me.PanelContents.Size = New System.Drawing.Size(454, 284)
        '
        'pckPsi
        '
        Me.pckPsi.Alt2ndColumnFormatter = Nothing
        Me.pckPsi.CaptionWidth = 180
        Me.pckPsi.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckPsi.Field = Nothing
        Me.pckPsi.FreeEdit = False
        Me.pckPsi.Location = New System.Drawing.Point(32, 0)
        Me.pckPsi.Name = "pckPsi"
        Me.pckPsi.NoDropList = False
        Me.pckPsi.OverruleAutomaticTab = False
        Me.pckPsi.Size = New System.Drawing.Size(360, 24)
        Me.pckPsi.TabIndex = 0
        Me.pckPsi.Text = "PSI"
        Me.pckPsi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpTables
        '
        Me.grpTables.Controls.Add(Me.chkNetMassFactors)
        Me.grpTables.Controls.Add(Me.chkPsiGoodsCodes)
        Me.grpTables.Controls.Add(Me.chkLineModels)
        Me.grpTables.Controls.Add(Me.chkPsiPartners)
        Me.grpTables.Controls.Add(Me.chkStatisticalFormulas)
        Me.grpTables.Controls.Add(Me.chkMinMaxRanges)
        Me.grpTables.Location = New System.Drawing.Point(32, 56)
        Me.grpTables.Name = "grpTables"
        Me.grpTables.Size = New System.Drawing.Size(408, 184)
        Me.grpTables.TabIndex = 2
        Me.grpTables.TabStop = False
        Me.grpTables.Tag = "layout"
        '
        'chkNetMassFactors
        '
        Me.chkNetMassFactors.Checked = True
        Me.chkNetMassFactors.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNetMassFactors.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkNetMassFactors.Location = New System.Drawing.Point(8, 32)
        Me.chkNetMassFactors.Name = "chkNetMassFactors"
        Me.chkNetMassFactors.Size = New System.Drawing.Size(384, 24)
        Me.chkNetMassFactors.TabIndex = 0
        Me.chkNetMassFactors.Text = "NetMassFactors"
        '
        'chkPsiGoodsCodes
        '
        Me.chkPsiGoodsCodes.Checked = True
        Me.chkPsiGoodsCodes.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPsiGoodsCodes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkPsiGoodsCodes.Location = New System.Drawing.Point(8, 56)
        Me.chkPsiGoodsCodes.Name = "chkPsiGoodsCodes"
        Me.chkPsiGoodsCodes.Size = New System.Drawing.Size(384, 24)
        Me.chkPsiGoodsCodes.TabIndex = 1
        Me.chkPsiGoodsCodes.Text = "PsiGoodsCodes"
        '
        'chkLineModels
        '
        Me.chkLineModels.Checked = True
        Me.chkLineModels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLineModels.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkLineModels.Location = New System.Drawing.Point(8, 80)
        Me.chkLineModels.Name = "chkLineModels"
        Me.chkLineModels.Size = New System.Drawing.Size(384, 24)
        Me.chkLineModels.TabIndex = 2
        Me.chkLineModels.Text = "LineModels"
        '
        'chkPsiPartners
        '
        Me.chkPsiPartners.Checked = True
        Me.chkPsiPartners.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPsiPartners.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkPsiPartners.Location = New System.Drawing.Point(8, 104)
        Me.chkPsiPartners.Name = "chkPsiPartners"
        Me.chkPsiPartners.Size = New System.Drawing.Size(384, 24)
        Me.chkPsiPartners.TabIndex = 3
        Me.chkPsiPartners.Text = "PsiPartners"
        '
        'chkStatisticalFormulas
        '
        Me.chkStatisticalFormulas.Checked = True
        Me.chkStatisticalFormulas.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStatisticalFormulas.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkStatisticalFormulas.Location = New System.Drawing.Point(8, 128)
        Me.chkStatisticalFormulas.Name = "chkStatisticalFormulas"
        Me.chkStatisticalFormulas.Size = New System.Drawing.Size(384, 24)
        Me.chkStatisticalFormulas.TabIndex = 4
        Me.chkStatisticalFormulas.Text = "StatisticalFormulas"
        '
        'chkMinMaxRanges
        '
        Me.chkMinMaxRanges.Checked = True
        Me.chkMinMaxRanges.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMinMaxRanges.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkMinMaxRanges.Location = New System.Drawing.Point(8, 152)
        Me.chkMinMaxRanges.Name = "chkMinMaxRanges"
        Me.chkMinMaxRanges.Size = New System.Drawing.Size(384, 24)
        Me.chkMinMaxRanges.TabIndex = 5
        Me.chkMinMaxRanges.Text = "MinMaxRanges"
        '
        'chkDiscardDuplicates
        '
        Me.chkDiscardDuplicates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkDiscardDuplicates.Location = New System.Drawing.Point(40, 248)
        Me.chkDiscardDuplicates.Name = "chkDiscardDuplicates"
        Me.chkDiscardDuplicates.Size = New System.Drawing.Size(384, 24)
        Me.chkDiscardDuplicates.TabIndex = 3
        Me.chkDiscardDuplicates.Text = "DiscardDuplicates"
        '
        'lblPsiName
        '
        Me.lblPsiName.AutoSize = True
        Me.lblPsiName.Location = New System.Drawing.Point(32, 32)
        Me.lblPsiName.Name = "lblPsiName"
        Me.lblPsiName.Size = New System.Drawing.Size(49, 13)
        Me.lblPsiName.TabIndex = 4
        Me.lblPsiName.Tag = "$"
        Me.lblPsiName.Text = "PsiName"
        '
        'PsiCopy
        '
        Me.ClientSize = New System.Drawing.Size(456, 392)
        Me.Name = "PsiCopy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.PanelContents.ResumeLayout(False)
        Me.PanelContents.PerformLayout()
        Me.grpTables.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
