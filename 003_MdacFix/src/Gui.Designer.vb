Partial Class Gui
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents grpTop As System.Windows.Forms.GroupBox
    Private WithEvents grpButtons As System.Windows.Forms.GroupBox
    Private WithEvents txtLog As System.Windows.Forms.TextBox
    Private WithEvents btnFix As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnViewLog As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
  Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Gui))
  Me.grpTop = New System.Windows.Forms.GroupBox()
  Me.txtLog = New System.Windows.Forms.TextBox()
  Me.Label1 = New System.Windows.Forms.Label()
  Me.grpButtons = New System.Windows.Forms.GroupBox()
  Me.btnViewLog = New System.Windows.Forms.Button()
  Me.btnCancel = New System.Windows.Forms.Button()
  Me.btnFix = New System.Windows.Forms.Button()
  Me.PictureBox1 = New System.Windows.Forms.PictureBox()
  Me.grpTop.SuspendLayout()
  Me.grpButtons.SuspendLayout()
  Me.SuspendLayout()
  '
  'grpTop
  '
  Me.grpTop.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.grpTop.Controls.Add(Me.txtLog)
  Me.grpTop.Controls.Add(Me.Label1)
  Me.grpTop.Location = New System.Drawing.Point(0, 0)
  Me.grpTop.Name = "grpTop"
  Me.grpTop.Size = New System.Drawing.Size(702, 424)
  Me.grpTop.TabIndex = 0
  Me.grpTop.TabStop = False
  '
  'txtLog
  '
  Me.txtLog.BackColor = System.Drawing.Color.Black
  Me.txtLog.Dock = System.Windows.Forms.DockStyle.Fill
  Me.txtLog.Font = New System.Drawing.Font("Courier New", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
  Me.txtLog.ForeColor = System.Drawing.Color.Lime
  Me.txtLog.Location = New System.Drawing.Point(3, 80)
  Me.txtLog.Multiline = True
  Me.txtLog.Name = "txtLog"
  Me.txtLog.ReadOnly = True
  Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
  Me.txtLog.Size = New System.Drawing.Size(696, 341)
  Me.txtLog.TabIndex = 1
  Me.txtLog.TabStop = False
  Me.txtLog.Text = ""
  '
  'Label1
  '
  Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
  Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
  Me.Label1.Location = New System.Drawing.Point(3, 18)
  Me.Label1.Name = "Label1"
  Me.Label1.Size = New System.Drawing.Size(696, 62)
  Me.Label1.TabIndex = 0
  Me.Label1.Text = "This tool checks and repairs, if necessary, the MDAC installation on this PC. Ple" & _
      "ase press FIX to start the repair operation if this is necessary. Press EXIT to q" & _
      "uit this tool."
  '
  'grpButtons
  '
  Me.grpButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
  Me.grpButtons.Controls.Add(Me.PictureBox1)
  Me.grpButtons.Controls.Add(Me.btnViewLog)
  Me.grpButtons.Controls.Add(Me.btnCancel)
  Me.grpButtons.Controls.Add(Me.btnFix)
  Me.grpButtons.Location = New System.Drawing.Point(0, 424)
  Me.grpButtons.Name = "grpButtons"
  Me.grpButtons.Size = New System.Drawing.Size(702, 72)
  Me.grpButtons.TabIndex = 1
  Me.grpButtons.TabStop = False
  '
  'btnViewLog
  '
  Me.btnViewLog.Location = New System.Drawing.Point(592, 24)
  Me.btnViewLog.Name = "btnViewLog"
  Me.btnViewLog.Size = New System.Drawing.Size(96, 40)
  Me.btnViewLog.TabIndex = 2
  Me.btnViewLog.Text = "&View Log"
  '
  'btnCancel
  '
  Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
  Me.btnCancel.Location = New System.Drawing.Point(152, 24)
  Me.btnCancel.Name = "btnCancel"
  Me.btnCancel.Size = New System.Drawing.Size(96, 40)
  Me.btnCancel.TabIndex = 1
  Me.btnCancel.Text = "&EXIT"
  '
  'btnFix
  '
  Me.btnFix.Location = New System.Drawing.Point(24, 24)
  Me.btnFix.Name = "btnFix"
  Me.btnFix.Size = New System.Drawing.Size(96, 40)
  Me.btnFix.TabIndex = 0
  Me.btnFix.Text = "&FIX"
  '
  'PictureBox1
  '
  Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
  Me.PictureBox1.Location = New System.Drawing.Point(496, 16)
  Me.PictureBox1.Name = "PictureBox1"
  Me.PictureBox1.Size = New System.Drawing.Size(80, 48)
  Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
  Me.PictureBox1.TabIndex = 3
  Me.PictureBox1.TabStop = False
  '
  'Gui
  '
  Me.AcceptButton = Me.btnFix
  Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
  Me.CancelButton = Me.btnCancel
  Me.ClientSize = New System.Drawing.Size(702, 496)
  Me.Controls.Add(Me.grpButtons)
  Me.Controls.Add(Me.grpTop)
  Me.MaximizeBox = False
  Me.MinimizeBox = False
  Me.Name = "Gui"
  Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
  Me.Text = "MDAC Checker and Fix Utility"
  Me.grpTop.ResumeLayout(False)
  Me.grpButtons.ResumeLayout(False)
  Me.ResumeLayout(False)

 End Sub
End Class
