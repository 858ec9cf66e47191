Namespace CN8.Views
	Partial Public Class SelectChapters
		Inherits ViewX.DetailsForm

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso components IsNot Nothing Then components.Dispose()
			MyBase.Dispose(disposing)
		End Sub

		Private components As System.ComponentModel.IContainer
		Private WithEvents tvChapters As System.Windows.Forms.TreeView
		Private WithEvents chkAll As Gui.Controls.FlatCheckBox

		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
			Me.tvChapters = New System.Windows.Forms.TreeView
			Me.chkAll = New Gui.Controls.FlatCheckBox
			Me.PanelContents.SuspendLayout()
			Me.SuspendLayout()
			'
			'GroupButtons
			'
			Me.GroupButtons.Location = New System.Drawing.Point(1, 400)
			Me.GroupButtons.Size = New System.Drawing.Size(558, 52)
			'
			'PanelContents
			'
			Me.PanelContents.Controls.Add(Me.tvChapters)
			Me.PanelContents.Controls.Add(Me.chkAll)
			Me.PanelContents.Size = New System.Drawing.Size(558, 400)
			'
			'tvChapters
			'
			Me.tvChapters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.tvChapters.CheckBoxes = True
			Me.tvChapters.Location = New System.Drawing.Point(8, 8)
			Me.tvChapters.Name = "tvChapters"
			Me.tvChapters.Size = New System.Drawing.Size(542, 356)
			Me.tvChapters.TabIndex = 0
			'
			'chkAll
			'
			Me.chkAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
			Me.chkAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.chkAll.Location = New System.Drawing.Point(8, 372)
			Me.chkAll.Name = "chkAll"
			Me.chkAll.Size = New System.Drawing.Size(200, 22)
			Me.chkAll.TabIndex = 1
			Me.chkAll.Text = "SelectAll"
			'
			'SelectChapters
			'
			Me.ClientSize = New System.Drawing.Size(560, 452)
			Me.Name = "SelectChapters"
			Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
			Me.PanelContents.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
