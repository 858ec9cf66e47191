Option Explicit On
Option Strict On

Imports Gui.Controls
Imports EntryControls

Namespace IDEP.Screens
Partial Public Class Register
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
            If _fields IsNot Nothing Then
                _fields.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code "

    Private WithEvents btnCancel As Gui.Controls.FlatButton
    Private WithEvents lnkBuyIdepProductCode As System.Windows.Forms.LinkLabel
    Private WithEvents grpButtons As System.Windows.Forms.GroupBox
    Private WithEvents grpTop As System.Windows.Forms.GroupBox
    Private WithEvents lnkCnaUrl As System.Windows.Forms.LinkLabel
    Private WithEvents btnUnregister As Gui.Controls.FlatButton
    Private WithEvents btnRegister As Gui.Controls.FlatButton
    Friend WithEvents fldProductCode As EntryControls.MaskEntry
    Friend WithEvents fldRegistrationCode As EntryControls.MaskEntry
    Friend WithEvents fldUnlockCode As EntryControls.MaskEntry
    Private WithEvents Instruction As RichTextBox
    Private WithEvents btnGenerateProductCode As Gui.Controls.FlatButton
    Private WithEvents UnregisterNotification As System.Windows.Forms.RichTextBox
    Private WithEvents CanRegister As RichTextBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.grpButtons = New System.Windows.Forms.GroupBox()
        Me.lnkCnaUrl = New System.Windows.Forms.LinkLabel()
        Me.btnCancel = New Gui.Controls.FlatButton()
        Me.btnUnregister = New Gui.Controls.FlatButton()
        Me.btnRegister = New Gui.Controls.FlatButton()
        Me.lnkBuyIdepProductCode = New System.Windows.Forms.LinkLabel()
        Me.grpTop = New System.Windows.Forms.GroupBox()
        Me.CanRegister = New System.Windows.Forms.RichTextBox()
        Me.UnregisterNotification = New System.Windows.Forms.RichTextBox()
        Me.btnGenerateProductCode = New Gui.Controls.FlatButton()
        Me.Instruction = New System.Windows.Forms.RichTextBox()
        Me.fldRegistrationCode = New EntryControls.MaskEntry()
        Me.fldUnlockCode = New EntryControls.MaskEntry()
        Me.fldProductCode = New EntryControls.MaskEntry()
        Me._toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpButtons.SuspendLayout()
        Me.grpTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpButtons
        '
        Me.grpButtons.Controls.Add(Me.lnkCnaUrl)
        Me.grpButtons.Controls.Add(Me.btnCancel)
        Me.grpButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.grpButtons.Location = New System.Drawing.Point(1, 498)
        Me.grpButtons.Margin = New System.Windows.Forms.Padding(5)
        Me.grpButtons.Name = "grpButtons"
        Me.grpButtons.Padding = New System.Windows.Forms.Padding(5)
        Me.grpButtons.Size = New System.Drawing.Size(1119, 81)
        Me.grpButtons.TabIndex = 1
        Me.grpButtons.TabStop = False
        '
        'lnkCnaUrl
        '
        Me.lnkCnaUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkCnaUrl.AutoSize = True
        Me.lnkCnaUrl.Location = New System.Drawing.Point(13, 32)
        Me.lnkCnaUrl.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lnkCnaUrl.Name = "lnkCnaUrl"
        Me.lnkCnaUrl.Size = New System.Drawing.Size(50, 24)
        Me.lnkCnaUrl.TabIndex = 1
        Me.lnkCnaUrl.TabStop = True
        Me.lnkCnaUrl.Text = "CNA"
        Me.lnkCnaUrl.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Location = New System.Drawing.Point(955, 21)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(5)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(151, 41)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Close"
        '
        'btnUnregister
        '
        Me.btnUnregister.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUnregister.Location = New System.Drawing.Point(595, 450)
        Me.btnUnregister.Margin = New System.Windows.Forms.Padding(5)
        Me.btnUnregister.Name = "btnUnregister"
        Me.btnUnregister.Size = New System.Drawing.Size(323, 41)
        Me.btnUnregister.TabIndex = 6
        Me.btnUnregister.Text = "Unregister"
        Me.btnUnregister.Visible = False
        '
        'btnRegister
        '
        Me.btnRegister.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRegister.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegister.ForeColor = System.Drawing.Color.Maroon
        Me.btnRegister.Location = New System.Drawing.Point(595, 394)
        Me.btnRegister.Margin = New System.Windows.Forms.Padding(5)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(323, 41)
        Me.btnRegister.TabIndex = 4
        Me.btnRegister.Text = "RegisterOnline"
        Me.btnRegister.Visible = False
        '
        'lnkBuyIdepProductCode
        '
        Me.lnkBuyIdepProductCode.AutoSize = True
        Me.lnkBuyIdepProductCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkBuyIdepProductCode.Location = New System.Drawing.Point(23, 26)
        Me.lnkBuyIdepProductCode.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lnkBuyIdepProductCode.Name = "lnkBuyIdepProductCode"
        Me.lnkBuyIdepProductCode.Size = New System.Drawing.Size(204, 29)
        Me.lnkBuyIdepProductCode.TabIndex = 2
        Me.lnkBuyIdepProductCode.TabStop = True
        Me.lnkBuyIdepProductCode.Text = "BuyProductCode"
        '
        'grpTop
        '
        Me.grpTop.Controls.Add(Me.CanRegister)
        Me.grpTop.Controls.Add(Me.UnregisterNotification)
        Me.grpTop.Controls.Add(Me.btnGenerateProductCode)
        Me.grpTop.Controls.Add(Me.Instruction)
        Me.grpTop.Controls.Add(Me.btnUnregister)
        Me.grpTop.Controls.Add(Me.fldRegistrationCode)
        Me.grpTop.Controls.Add(Me.lnkBuyIdepProductCode)
        Me.grpTop.Controls.Add(Me.btnRegister)
        Me.grpTop.Controls.Add(Me.fldUnlockCode)
        Me.grpTop.Controls.Add(Me.fldProductCode)
        Me.grpTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpTop.Location = New System.Drawing.Point(1, 0)
        Me.grpTop.Margin = New System.Windows.Forms.Padding(5)
        Me.grpTop.Name = "grpTop"
        Me.grpTop.Padding = New System.Windows.Forms.Padding(5)
        Me.grpTop.Size = New System.Drawing.Size(1119, 509)
        Me.grpTop.TabIndex = 0
        Me.grpTop.TabStop = False
        '
        'CanRegister
        '
        Me.CanRegister.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CanRegister.BackColor = System.Drawing.SystemColors.Info
        Me.CanRegister.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CanRegister.Cursor = System.Windows.Forms.Cursors.No
        Me.CanRegister.Location = New System.Drawing.Point(595, 271)
        Me.CanRegister.Margin = New System.Windows.Forms.Padding(5)
        Me.CanRegister.Name = "CanRegister"
        Me.CanRegister.Size = New System.Drawing.Size(502, 107)
        Me.CanRegister.TabIndex = 8
        Me.CanRegister.TabStop = False
        Me.CanRegister.Tag = "$"
        Me.CanRegister.Text = ""
        Me.CanRegister.Visible = False
        '
        'UnregisterNotification
        '
        Me.UnregisterNotification.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.UnregisterNotification.BackColor = System.Drawing.SystemColors.Control
        Me.UnregisterNotification.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.UnregisterNotification.Location = New System.Drawing.Point(482, 271)
        Me.UnregisterNotification.Margin = New System.Windows.Forms.Padding(5)
        Me.UnregisterNotification.Name = "UnregisterNotification"
        Me.UnregisterNotification.Size = New System.Drawing.Size(615, 61)
        Me.UnregisterNotification.TabIndex = 7
        Me.UnregisterNotification.TabStop = False
        Me.UnregisterNotification.Text = ""
        Me.UnregisterNotification.Visible = False
        '
        'btnGenerateProductCode
        '
        Me.btnGenerateProductCode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGenerateProductCode.Location = New System.Drawing.Point(212, 271)
        Me.btnGenerateProductCode.Margin = New System.Windows.Forms.Padding(5)
        Me.btnGenerateProductCode.Name = "btnGenerateProductCode"
        Me.btnGenerateProductCode.Size = New System.Drawing.Size(228, 41)
        Me.btnGenerateProductCode.TabIndex = 1
        Me.btnGenerateProductCode.Text = "Generate Product Code"
        Me.btnGenerateProductCode.Visible = False
        '
        'Instruction
        '
        Me.Instruction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Instruction.BackColor = System.Drawing.SystemColors.Control
        Me.Instruction.Location = New System.Drawing.Point(9, 72)
        Me.Instruction.Margin = New System.Windows.Forms.Padding(5)
        Me.Instruction.Name = "Instruction"
        Me.Instruction.Size = New System.Drawing.Size(1088, 188)
        Me.Instruction.TabIndex = 0
        Me.Instruction.TabStop = False
        Me.Instruction.Text = ""
        '
        'fldRegistrationCode
        '
        Me.fldRegistrationCode.AutoEllipsis = True
        Me.fldRegistrationCode.CaptionWidth = 200
        Me.fldRegistrationCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.fldRegistrationCode.DropDownButton = False
        Me.fldRegistrationCode.Field = Nothing
        Me.fldRegistrationCode.FixedIsoPrefix = ""
        Me.fldRegistrationCode.Location = New System.Drawing.Point(9, 388)
        Me.fldRegistrationCode.Margin = New System.Windows.Forms.Padding(5)
        Me.fldRegistrationCode.Multiline = False
        Me.fldRegistrationCode.Name = "fldRegistrationCode"
        Me.fldRegistrationCode.Selectable = True
        Me.fldRegistrationCode.Size = New System.Drawing.Size(561, 38)
        Me.fldRegistrationCode.TabIndex = 3
        Me.fldRegistrationCode.Text = "RegistrationCode"
        Me.fldRegistrationCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldUnlockCode
        '
        Me.fldUnlockCode.AutoEllipsis = True
        Me.fldUnlockCode.CaptionWidth = 200
        Me.fldUnlockCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.fldUnlockCode.DropDownButton = False
        Me.fldUnlockCode.Field = Nothing
        Me.fldUnlockCode.FixedIsoPrefix = ""
        Me.fldUnlockCode.Location = New System.Drawing.Point(9, 436)
        Me.fldUnlockCode.Margin = New System.Windows.Forms.Padding(5)
        Me.fldUnlockCode.Multiline = False
        Me.fldUnlockCode.Name = "fldUnlockCode"
        Me.fldUnlockCode.Selectable = True
        Me.fldUnlockCode.Size = New System.Drawing.Size(448, 38)
        Me.fldUnlockCode.TabIndex = 5
        Me.fldUnlockCode.Text = "UnlockCode"
        Me.fldUnlockCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldProductCode
        '
        Me.fldProductCode.AutoEllipsis = True
        Me.fldProductCode.CaptionWidth = 200
        Me.fldProductCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.fldProductCode.DropDownButton = False
        Me.fldProductCode.Field = Nothing
        Me.fldProductCode.FixedIsoPrefix = ""
        Me.fldProductCode.Location = New System.Drawing.Point(10, 317)
        Me.fldProductCode.Margin = New System.Windows.Forms.Padding(5)
        Me.fldProductCode.Multiline = False
        Me.fldProductCode.Name = "fldProductCode"
        Me.fldProductCode.Selectable = True
        Me.fldProductCode.Size = New System.Drawing.Size(448, 38)
        Me.fldProductCode.TabIndex = 2
        Me.fldProductCode.Text = "ProductCode"
        Me.fldProductCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Register
        '
        Me.AcceptButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(158.0!, 158.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(1121, 579)
        Me.Controls.Add(Me.grpTop)
        Me.Controls.Add(Me.grpButtons)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1332, 1551)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1133, 612)
        Me.Name = "Register"
        Me.Padding = New System.Windows.Forms.Padding(1, 0, 1, 0)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Registration"
        Me.grpButtons.ResumeLayout(False)
        Me.grpButtons.PerformLayout()
        Me.grpTop.ResumeLayout(False)
        Me.grpTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region  'Windows Form Designer generated code "


#Region "Fields"
    Private WithEvents _toolTip As ToolTip

#End Region  ' Fields

End Class

End Namespace
