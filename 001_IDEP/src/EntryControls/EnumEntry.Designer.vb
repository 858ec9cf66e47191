#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Gui
Imports Gui.Controls
#End Region

Namespace EntryControls
Partial Class EnumEntry
  Inherits EntryControls.AnyEntry

  'UserControl1 overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
      _showFields = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  Private WithEvents cboField As Gui.Controls.FlatCombo

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.cboField = New Gui.Controls.FlatCombo
    Me.SuspendLayout()
    '
    'cboField
    '
    Me.cboField.AllowDrop = True
    Me.cboField.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cboField.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
    Me.cboField.ControlColor = Gui.Colours.ColorIndex.Optional
    Me.cboField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboField.Location = New System.Drawing.Point(150, 0)
    Me.cboField.Name = "cboField"
    Me.cboField.NoDropList = False
    Me.cboField.Size = New System.Drawing.Size(150, 24)
    Me.cboField.TabIndex = 1
    '
    'EnumEntry
    '
    Me.Controls.Add(Me.cboField)
    Me.Name = "EnumEntry"
    Me.Controls.SetChildIndex(Me.lblCaption, 0)
    Me.Controls.SetChildIndex(Me.cboField, 0)
    Me.ResumeLayout(False)

  End Sub

End Class
End Namespace
