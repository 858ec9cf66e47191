Namespace IDEP.Views
Partial Class FactorDetails
    Inherits ViewX.DetailsForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' our reference goes out of scope
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If

            myFieldSet = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' control references
    Private WithEvents fldFactorName As EntryControls.TextEntry
    Private WithEvents fldDescription As EntryControls.TextEntry
    Private WithEvents fldUnitQualifier As EntryControls.EnumEntry
    Private WithEvents fldFactor As EntryControls.NumberEntry

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fldFactorName = New EntryControls.TextEntry
        Me.fldUnitQualifier = New EntryControls.EnumEntry
        Me.fldDescription = New EntryControls.TextEntry
        Me.fldFactor = New EntryControls.NumberEntry
        Me.PanelContents.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 180)
        Me.GroupButtons.Size = New System.Drawing.Size(382, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(382, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.fldFactorName)
        Me.PanelContents.Controls.Add(Me.fldUnitQualifier)
        Me.PanelContents.Controls.Add(Me.fldFactor)
        Me.PanelContents.Controls.Add(Me.fldDescription)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(382, 124)
        '
        'fldFactorName
        '
        Me.fldFactorName.CaptionWidth = 150
        Me.fldFactorName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldFactorName.DropDownButton = False
        Me.fldFactorName.Field = Nothing
        Me.fldFactorName.Location = New System.Drawing.Point(8, 8)
        Me.fldFactorName.Multiline = False
        Me.fldFactorName.Name = "fldFactorName"
        Me.fldFactorName.Size = New System.Drawing.Size(300, 24)
        Me.fldFactorName.TabIndex = 0
        Me.fldFactorName.Text = "FactorName"
        Me.fldFactorName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldUnitQualifier
        '
        Me.fldUnitQualifier.Alt2ndColumnFormatter = Nothing
        Me.fldUnitQualifier.CaptionWidth = 150
        Me.fldUnitQualifier.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldUnitQualifier.Field = Nothing
        Me.fldUnitQualifier.FreeEdit = False
        Me.fldUnitQualifier.Location = New System.Drawing.Point(8, 40)
        Me.fldUnitQualifier.Name = "fldUnitQualifier"
        Me.fldUnitQualifier.NoDropList = False
        Me.fldUnitQualifier.OverruleAutomaticTab = False
        Me.fldUnitQualifier.Size = New System.Drawing.Size(300, 24)
        Me.fldUnitQualifier.TabIndex = 1
        Me.fldUnitQualifier.Text = "UnitQualifier"
        Me.fldUnitQualifier.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldDescription
        '
        Me.fldDescription.CaptionWidth = 150
        Me.fldDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldDescription.DropDownButton = False
        Me.fldDescription.Field = Nothing
        Me.fldDescription.Location = New System.Drawing.Point(8, 104)
        Me.fldDescription.Multiline = False
        Me.fldDescription.Name = "fldDescription"
        Me.fldDescription.Size = New System.Drawing.Size(360, 24)
        Me.fldDescription.TabIndex = 3
        Me.fldDescription.Text = "Description"
        Me.fldDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldFactor
        '
        Me.fldFactor.CaptionWidth = 150
        Me.fldFactor.DropDownButton = False
        Me.fldFactor.Field = Nothing
        Me.fldFactor.Location = New System.Drawing.Point(8, 72)
        Me.fldFactor.Name = "fldFactor"
        Me.fldFactor.Size = New System.Drawing.Size(300, 24)
        Me.fldFactor.TabIndex = 2
        Me.fldFactor.Text = "Factor"
        Me.fldFactor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FactorDetails
        '
        Me.ClientSize = New System.Drawing.Size(384, 232)
        Me.Name = "FactorDetails"
        Me.PanelContents.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
