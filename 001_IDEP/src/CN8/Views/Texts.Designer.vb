Namespace CN8.Views
	Partial Public Class Texts
		Inherits ViewX.DetailsForm

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso components IsNot Nothing Then components.Dispose()
			MyBase.Dispose(disposing)
		End Sub

		Private components As System.ComponentModel.IContainer
		Private WithEvents txtInfo As System.Windows.Forms.TextBox

		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
			Me.txtInfo = New System.Windows.Forms.TextBox
			Me.PanelContents.SuspendLayout()
			Me.SuspendLayout()
			'
			'GroupButtons
			'
			Me.GroupButtons.Location = New System.Drawing.Point(1, 340)
			Me.GroupButtons.Size = New System.Drawing.Size(598, 52)
			'
			'PanelContents
			'
			Me.PanelContents.Controls.Add(Me.txtInfo)
			Me.PanelContents.Size = New System.Drawing.Size(598, 340)
			'
			'txtInfo
			'
			Me.txtInfo.BackColor = System.Drawing.SystemColors.Window
			Me.txtInfo.Dock = System.Windows.Forms.DockStyle.Fill
			Me.txtInfo.Multiline = True
			Me.txtInfo.Name = "txtInfo"
			Me.txtInfo.ReadOnly = True
			Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
			Me.txtInfo.TabIndex = 0
			Me.txtInfo.Tag = "Info"
			Me.txtInfo.WordWrap = True
			'
			'Texts
			'
			Me.ClientSize = New System.Drawing.Size(600, 392)
			Me.Name = "Texts"
			Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
			Me.PanelContents.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
