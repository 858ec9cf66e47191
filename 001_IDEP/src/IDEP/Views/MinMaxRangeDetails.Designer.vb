Namespace IDEP.Views
Partial Class MinMaxRangeDetails
    Inherits ViewX.DetailsForm

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
            Me.myFieldSet = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents pnlCN8Code As System.Windows.Forms.Panel
    Private WithEvents fldCN8Code As EntryControls.EnumEntry
    Private WithEvents lblQualifier As System.Windows.Forms.Label

    Private WithEvents fldGoodsDescription As EntryControls.TextEntry
    Private WithEvents fldMinUnitValue As EntryControls.NumberEntry
    Private WithEvents fldMaxUnitValue As EntryControls.NumberEntry
    Private WithEvents fldMinNetMassValue As EntryControls.NumberEntry
    Private WithEvents fldMaxNetMassValue As EntryControls.NumberEntry
    Private WithEvents fldMinUnitNetMass As EntryControls.NumberEntry
    Private WithEvents fldMaxUnitNetMass As EntryControls.NumberEntry

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pnlCN8Code = New System.Windows.Forms.Panel
        Me.fldCN8Code = New EntryControls.EnumEntry
        Me.lblQualifier = New System.Windows.Forms.Label
        Me.fldGoodsDescription = New EntryControls.TextEntry
        Me.fldMinUnitValue = New EntryControls.NumberEntry
        Me.fldMaxUnitValue = New EntryControls.NumberEntry
        Me.fldMinNetMassValue = New EntryControls.NumberEntry
        Me.fldMaxNetMassValue = New EntryControls.NumberEntry
        Me.fldMinUnitNetMass = New EntryControls.NumberEntry
        Me.fldMaxUnitNetMass = New EntryControls.NumberEntry
        Me.PanelContents.SuspendLayout()
        Me.pnlCN8Code.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 420)
        Me.GroupButtons.Size = New System.Drawing.Size(414, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(414, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.pnlCN8Code)
        Me.PanelContents.Controls.Add(Me.fldGoodsDescription)
        Me.PanelContents.Controls.Add(Me.fldMinUnitValue)
        Me.PanelContents.Controls.Add(Me.fldMaxUnitValue)
        Me.PanelContents.Controls.Add(Me.fldMinNetMassValue)
        Me.PanelContents.Controls.Add(Me.fldMaxNetMassValue)
        Me.PanelContents.Controls.Add(Me.fldMinUnitNetMass)
        Me.PanelContents.Controls.Add(Me.fldMaxUnitNetMass)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(414, 364)
        '
        'pnlCN8Code
        '
        Me.pnlCN8Code.Controls.Add(Me.fldCN8Code)
        Me.pnlCN8Code.Controls.Add(Me.lblQualifier)
        Me.pnlCN8Code.Location = New System.Drawing.Point(16, 16)
        Me.pnlCN8Code.Name = "pnlCN8Code"
        Me.pnlCN8Code.Size = New System.Drawing.Size(352, 24)
        Me.pnlCN8Code.TabIndex = 4
        Me.pnlCN8Code.Tag = "$"
        '
        'fldCN8Code
        '
        Me.fldCN8Code.Alt2ndColumnFormatter = Nothing
        Me.fldCN8Code.CaptionWidth = 150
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
        'lblQualifier
        '
        Me.lblQualifier.Location = New System.Drawing.Point(248, 0)
        Me.lblQualifier.Name = "lblQualifier"
        Me.lblQualifier.Size = New System.Drawing.Size(100, 24)
        Me.lblQualifier.TabIndex = 1
        Me.lblQualifier.Tag = "$"
        Me.lblQualifier.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldGoodsDescription
        '
        Me.fldGoodsDescription.CaptionWidth = 0
        Me.fldGoodsDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldGoodsDescription.DropDownButton = False
        Me.fldGoodsDescription.Field = Nothing
        Me.fldGoodsDescription.Location = New System.Drawing.Point(16, 56)
        Me.fldGoodsDescription.Multiline = True
        Me.fldGoodsDescription.Name = "fldGoodsDescription"
        Me.fldGoodsDescription.Size = New System.Drawing.Size(384, 80)
        Me.fldGoodsDescription.TabIndex = 1
        Me.fldGoodsDescription.Text = "GoodsDescription"
        Me.fldGoodsDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMinUnitValue
        '
        Me.fldMinUnitValue.CaptionWidth = 210
        Me.fldMinUnitValue.DropDownButton = False
        Me.fldMinUnitValue.Field = Nothing
        Me.fldMinUnitValue.Location = New System.Drawing.Point(16, 152)
        Me.fldMinUnitValue.Name = "fldMinUnitValue"
        Me.fldMinUnitValue.Size = New System.Drawing.Size(350, 24)
        Me.fldMinUnitValue.TabIndex = 2
        Me.fldMinUnitValue.Text = "MinUnitValue"
        Me.fldMinUnitValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMaxUnitValue
        '
        Me.fldMaxUnitValue.CaptionWidth = 210
        Me.fldMaxUnitValue.DropDownButton = False
        Me.fldMaxUnitValue.Field = Nothing
        Me.fldMaxUnitValue.Location = New System.Drawing.Point(16, 184)
        Me.fldMaxUnitValue.Name = "fldMaxUnitValue"
        Me.fldMaxUnitValue.Size = New System.Drawing.Size(350, 24)
        Me.fldMaxUnitValue.TabIndex = 3
        Me.fldMaxUnitValue.Text = "MaxUnitValue"
        Me.fldMaxUnitValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMinNetMassValue
        '
        Me.fldMinNetMassValue.CaptionWidth = 210
        Me.fldMinNetMassValue.DropDownButton = False
        Me.fldMinNetMassValue.Field = Nothing
        Me.fldMinNetMassValue.Location = New System.Drawing.Point(16, 216)
        Me.fldMinNetMassValue.Name = "fldMinNetMassValue"
        Me.fldMinNetMassValue.Size = New System.Drawing.Size(350, 24)
        Me.fldMinNetMassValue.TabIndex = 4
        Me.fldMinNetMassValue.Text = "MinNetMassValue"
        Me.fldMinNetMassValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMaxNetMassValue
        '
        Me.fldMaxNetMassValue.CaptionWidth = 210
        Me.fldMaxNetMassValue.DropDownButton = False
        Me.fldMaxNetMassValue.Field = Nothing
        Me.fldMaxNetMassValue.Location = New System.Drawing.Point(16, 248)
        Me.fldMaxNetMassValue.Name = "fldMaxNetMassValue"
        Me.fldMaxNetMassValue.Size = New System.Drawing.Size(350, 24)
        Me.fldMaxNetMassValue.TabIndex = 5
        Me.fldMaxNetMassValue.Text = "MaxNetMassValue"
        Me.fldMaxNetMassValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMinUnitNetMass
        '
        Me.fldMinUnitNetMass.CaptionWidth = 210
        Me.fldMinUnitNetMass.DropDownButton = False
        Me.fldMinUnitNetMass.Field = Nothing
        Me.fldMinUnitNetMass.Location = New System.Drawing.Point(16, 280)
        Me.fldMinUnitNetMass.Name = "fldMinUnitNetMass"
        Me.fldMinUnitNetMass.Size = New System.Drawing.Size(350, 24)
        Me.fldMinUnitNetMass.TabIndex = 6
        Me.fldMinUnitNetMass.Text = "MinUnitNetMass"
        Me.fldMinUnitNetMass.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldMaxUnitNetMass
        '
        Me.fldMaxUnitNetMass.CaptionWidth = 210
        Me.fldMaxUnitNetMass.DropDownButton = False
        Me.fldMaxUnitNetMass.Field = Nothing
        Me.fldMaxUnitNetMass.Location = New System.Drawing.Point(16, 312)
        Me.fldMaxUnitNetMass.Name = "fldMaxUnitNetMass"
        Me.fldMaxUnitNetMass.Size = New System.Drawing.Size(350, 24)
        Me.fldMaxUnitNetMass.TabIndex = 7
        Me.fldMaxUnitNetMass.Text = "MaxUnitNetMass"
        Me.fldMaxUnitNetMass.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MinMaxRangeDetails
        '
        Me.ClientSize = New System.Drawing.Size(416, 472)
        Me.Name = "MinMaxRangeDetails"
        Me.PanelContents.ResumeLayout(False)
        Me.pnlCN8Code.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
