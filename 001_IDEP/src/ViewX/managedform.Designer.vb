Namespace ViewX
	Partial Class ManagedForm
		Inherits System.Windows.Forms.Form

		Private WithEvents btnHelp As Gui.Controls.FlatButton
		Private WithEvents btnCancel As Gui.Controls.FlatButton
		Private WithEvents btnOk As Gui.Controls.FlatButton
		Private WithEvents _helpProvider As System.Windows.Forms.HelpProvider
		Private WithEvents _toolTip As System.Windows.Forms.ToolTip
		Private WithEvents lblMessage As Label
		Protected WithEvents GroupButtons As System.Windows.Forms.GroupBox
		Protected WithEvents GroupTop As System.Windows.Forms.GroupBox
		Protected WithEvents PanelContents As System.Windows.Forms.Panel
		Private WithEvents errorIndicator As System.Windows.Forms.PictureBox

		' Required by the Windows Form Designer
		Private components As System.ComponentModel.IContainer

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
				If Not (_helpProvider Is Nothing) Then
					_helpProvider.HelpNamespace = Nothing
				End If
				If Not (_childForms Is Nothing) Then
					_childForms.Clear()
					_childForms = Nothing
				End If
				If Not (_menuBuilder Is Nothing) Then
					_menuBuilder.Dispose()
					_menuBuilder = Nothing
				End If
				If Not (_actor Is Nothing) Then
					If _actor.Sticky Then
						_actor.View = Nothing
					Else
						_actor.Dispose()
					End If
					_actor = Nothing
				End If
				_parentForm = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub

		' NOTE: The following procedure is required by the Windows Form Designer
		' It can be modified using the Windows Form Designer.  
		' Do not modify it using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			Me.components = New System.ComponentModel.Container
			Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ManagedForm))
			Me._helpProvider = New System.Windows.Forms.HelpProvider
			Me.GroupButtons = New System.Windows.Forms.GroupBox
			Me.errorIndicator = New System.Windows.Forms.PictureBox
			Me.btnOk = New Gui.Controls.FlatButton
			Me.btnHelp = New Gui.Controls.FlatButton
			Me.btnCancel = New Gui.Controls.FlatButton
			Me.lblMessage = New System.Windows.Forms.Label
			Me.GroupTop = New System.Windows.Forms.GroupBox
			Me._toolTip = New System.Windows.Forms.ToolTip(Me.components)
			Me.PanelContents = New System.Windows.Forms.Panel
			Me.GroupButtons.SuspendLayout()
			CType(Me.errorIndicator, System.ComponentModel.ISupportInitialize).BeginInit()
			Me.SuspendLayout()
			'
			'_helpProvider
			'
			Me._helpProvider.HelpNamespace = ""
			'
			'GroupButtons
			'
			Me.GroupButtons.Controls.Add(Me.errorIndicator)
			Me.GroupButtons.Controls.Add(Me.btnOk)
			Me.GroupButtons.Controls.Add(Me.btnHelp)
			Me.GroupButtons.Controls.Add(Me.btnCancel)
			Me.GroupButtons.Controls.Add(Me.lblMessage)
			Me.GroupButtons.Dock = System.Windows.Forms.DockStyle.Bottom
			Me.GroupButtons.Location = New System.Drawing.Point(1, 228)
			Me.GroupButtons.Name = "GroupButtons"
			Me.GroupButtons.Size = New System.Drawing.Size(566, 52)
			Me.GroupButtons.TabIndex = 2
			Me.GroupButtons.TabStop = False
			'
			'errorIndicator
			'
			Me.errorIndicator.Anchor = System.Windows.Forms.AnchorStyles.Left
			Me.errorIndicator.Image = CType(resources.GetObject("errorIndicator.Image"), System.Drawing.Image)
			Me.errorIndicator.Location = New System.Drawing.Point(7, 1)
			Me.errorIndicator.Name = "errorIndicator"
			Me.errorIndicator.Size = New System.Drawing.Size(12, 12)
			Me.errorIndicator.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
			Me.errorIndicator.TabIndex = 4
			Me.errorIndicator.TabStop = False
			Me.errorIndicator.Tag = "@"
			Me.errorIndicator.Visible = False
			'
			'btnOk
			'
			' The buttons keep their top: anchored only right, Mono moved them up at each layout of the strip.
			Me.btnOk.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
			Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
			Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.btnOk.Location = New System.Drawing.Point(254, 13)
			Me.btnOk.Name = "btnOk"
			Me.btnOk.Size = New System.Drawing.Size(96, 26)
			Me.btnOk.TabIndex = 0
			Me.btnOk.Tag = ""
			Me.btnOk.Text = "OK"
			'
			'btnHelp
			'
			Me.btnHelp.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
			Me.btnHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.btnHelp.Location = New System.Drawing.Point(462, 13)
			Me.btnHelp.Name = "btnHelp"
			Me.btnHelp.Size = New System.Drawing.Size(96, 26)
			Me.btnHelp.TabIndex = 2
			Me.btnHelp.Text = "Help"
			'
			'btnCancel
			'
			Me.btnCancel.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
			Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
			Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.btnCancel.Location = New System.Drawing.Point(358, 13)
			Me.btnCancel.Name = "btnCancel"
			Me.btnCancel.Size = New System.Drawing.Size(96, 26)
			Me.btnCancel.TabIndex = 1
			Me.btnCancel.Text = "Cancel"
			'
			'lblMessage
			'
			Me.lblMessage.AutoSize = True
			Me.lblMessage.CausesValidation = False
			Me.lblMessage.ForeColor = System.Drawing.Color.Red
			Me.lblMessage.Location = New System.Drawing.Point(7, 1)
			Me.lblMessage.Name = "lblMessage"
			Me.lblMessage.Size = New System.Drawing.Size(50, 13)
			Me.lblMessage.TabIndex = 3
			Me.lblMessage.Tag = "$"
			Me.lblMessage.Text = "Message"
			Me.lblMessage.UseMnemonic = False
			Me.lblMessage.Visible = False
			'
			'GroupTop
			'
			Me.GroupTop.Dock = System.Windows.Forms.DockStyle.Top
			Me.GroupTop.Location = New System.Drawing.Point(1, 0)
			Me.GroupTop.Name = "GroupTop"
			Me.GroupTop.Size = New System.Drawing.Size(566, 56)
			Me.GroupTop.TabIndex = 1
			Me.GroupTop.TabStop = False
			Me.GroupTop.Visible = False
			'
			'PanelContents
			'
			Me.PanelContents.AutoScroll = True
			Me.PanelContents.Dock = System.Windows.Forms.DockStyle.Fill
			Me.PanelContents.Location = New System.Drawing.Point(1, 56)
			Me.PanelContents.Name = "PanelContents"
			Me.PanelContents.Size = New System.Drawing.Size(566, 172)
			Me.PanelContents.TabIndex = 0
			'
			'ManagedForm
			'
			Me.AcceptButton = Me.btnOk
			Me.CancelButton = Me.btnCancel
			Me.ClientSize = New System.Drawing.Size(568, 280)
			Me.Controls.Add(Me.PanelContents)
			Me.Controls.Add(Me.GroupTop)
			Me.Controls.Add(Me.GroupButtons)
			Me.HelpButton = True
			Me.MaximizeBox = False
			Me.MinimizeBox = False
			Me.MinimumSize = New System.Drawing.Size(370, 200)
			Me.Name = "ManagedForm"
			Me.Padding = New System.Windows.Forms.Padding(1, 0, 1, 0)
			Me.ShowInTaskbar = False
			Me.Text = "ManagedForm"
			Me.GroupButtons.ResumeLayout(False)
			Me.GroupButtons.PerformLayout()
			CType(Me.errorIndicator, System.ComponentModel.ISupportInitialize).EndInit()
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
