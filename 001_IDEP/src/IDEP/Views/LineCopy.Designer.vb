Namespace IDEP.Views
Partial Class LineCopy
Inherits ViewX.ManagedForm

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
            If Not myFieldSet Is Nothing Then
                myFieldSet.Dispose()
                myFieldSet = Nothing
            End If
            _lineListActor = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pckPsi = New EntryControls.EnumEntry
        Me.lblPsiName = New System.Windows.Forms.Label
        Me.fldToLine = New EntryControls.NumberEntry
        Me.fldFromLine = New EntryControls.NumberEntry
        Me.fldReturnNumber = New EntryControls.EnumEntry
        Me.PanelContents.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 204)
        Me.GroupButtons.Size = New System.Drawing.Size(382, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(382, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.pckPsi)
        Me.PanelContents.Controls.Add(Me.lblPsiName)
        Me.PanelContents.Controls.Add(Me.fldReturnNumber)
        Me.PanelContents.Controls.Add(Me.fldFromLine)
        Me.PanelContents.Controls.Add(Me.fldToLine)
        Me.PanelContents.Size = New System.Drawing.Size(382, 148)
        '
        'pckPsi
        '
        Me.pckPsi.Alt2ndColumnFormatter = Nothing
        Me.pckPsi.CaptionWidth = 180
        Me.pckPsi.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckPsi.Field = Nothing
        Me.pckPsi.FreeEdit = False
        Me.pckPsi.Location = New System.Drawing.Point(-72, 8)
        Me.pckPsi.Name = "pckPsi"
        Me.pckPsi.NoDropList = False
        Me.pckPsi.OverruleAutomaticTab = False
        Me.pckPsi.Size = New System.Drawing.Size(416, 24)
        Me.pckPsi.TabIndex = 0
        Me.pckPsi.Text = "PSI"
        Me.pckPsi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPsiName
        '
        Me.lblPsiName.AutoSize = True
        Me.lblPsiName.Location = New System.Drawing.Point(8, 32)
        Me.lblPsiName.Name = "lblPsiName"
        Me.lblPsiName.Size = New System.Drawing.Size(49, 13)
        Me.lblPsiName.TabIndex = 4
        Me.lblPsiName.Tag = "$"
        Me.lblPsiName.Text = "PsiName"
        '
        'fldToLine
        '
        Me.fldToLine.CaptionWidth = 150
        Me.fldToLine.DropDownButton = False
        Me.fldToLine.Field = Nothing
        Me.fldToLine.Location = New System.Drawing.Point(8, 120)
        Me.fldToLine.Name = "fldToLine"
        Me.fldToLine.Size = New System.Drawing.Size(300, 24)
        Me.fldToLine.TabIndex = 3
        Me.fldToLine.Text = "ToLine"
        Me.fldToLine.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldFromLine
        '
        Me.fldFromLine.CaptionWidth = 150
        Me.fldFromLine.DropDownButton = False
        Me.fldFromLine.Field = Nothing
        Me.fldFromLine.Location = New System.Drawing.Point(8, 88)
        Me.fldFromLine.Name = "fldFromLine"
        Me.fldFromLine.Size = New System.Drawing.Size(300, 24)
        Me.fldFromLine.TabIndex = 2
        Me.fldFromLine.Text = "FromLine"
        Me.fldFromLine.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldReturnNumber
        '
        Me.fldReturnNumber.Alt2ndColumnFormatter = Nothing
        Me.fldReturnNumber.CaptionWidth = 150
        Me.fldReturnNumber.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldReturnNumber.Field = Nothing
        Me.fldReturnNumber.FreeEdit = False
        Me.fldReturnNumber.Location = New System.Drawing.Point(8, 56)
        Me.fldReturnNumber.Name = "fldReturnNumber"
        Me.fldReturnNumber.NoDropList = False
        Me.fldReturnNumber.OverruleAutomaticTab = False
        Me.fldReturnNumber.Size = New System.Drawing.Size(300, 24)
        Me.fldReturnNumber.TabIndex = 1
        Me.fldReturnNumber.Text = "ReturnNumber"
        Me.fldReturnNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LineCopy
        '
        Me.ClientSize = New System.Drawing.Size(384, 256)
        Me.Name = "LineCopy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.PanelContents.ResumeLayout(False)
        Me.PanelContents.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents pckPsi As EntryControls.EnumEntry
    Private WithEvents lblPsiName As System.Windows.Forms.Label
    Private WithEvents fldToLine As EntryControls.NumberEntry
    Private WithEvents fldFromLine As EntryControls.NumberEntry
    Private WithEvents fldReturnNumber As EntryControls.EnumEntry

End Class
End Namespace
