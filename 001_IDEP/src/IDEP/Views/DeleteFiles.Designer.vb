Namespace IDEP.Views
    Partial Class DeleteFiles
        Inherits ViewX.DetailsForm

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer
        Private WithEvents lblFiles As System.Windows.Forms.Label
        Private WithEvents lblDirectory As System.Windows.Forms.Label
        Private WithEvents lstFiles As System.Windows.Forms.CheckedListBox
        Private WithEvents chkAll As Gui.Controls.FlatCheckBox

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.lblFiles = New System.Windows.Forms.Label
            Me.lblDirectory = New System.Windows.Forms.Label
            Me.lstFiles = New System.Windows.Forms.CheckedListBox
            Me.chkAll = New Gui.Controls.FlatCheckBox
            Me.PanelContents.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 300)
            Me.GroupButtons.Size = New System.Drawing.Size(494, 52)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.lblFiles)
            Me.PanelContents.Controls.Add(Me.lblDirectory)
            Me.PanelContents.Controls.Add(Me.lstFiles)
            Me.PanelContents.Controls.Add(Me.chkAll)
            Me.PanelContents.Size = New System.Drawing.Size(494, 300)
            '
            'lblFiles
            '
            Me.lblFiles.Location = New System.Drawing.Point(8, 8)
            Me.lblFiles.Name = "lblFiles"
            Me.lblFiles.Size = New System.Drawing.Size(478, 16)
            Me.lblFiles.TabIndex = 0
            Me.lblFiles.Text = "FilesToBeSent"
            '
            'lblDirectory
            '
            Me.lblDirectory.Location = New System.Drawing.Point(8, 28)
            Me.lblDirectory.Name = "lblDirectory"
            Me.lblDirectory.Size = New System.Drawing.Size(478, 16)
            Me.lblDirectory.TabIndex = 1
            '
            'lstFiles
            '
            Me.lstFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lstFiles.CheckOnClick = True
            Me.lstFiles.Location = New System.Drawing.Point(8, 48)
            Me.lstFiles.Name = "lstFiles"
            Me.lstFiles.Size = New System.Drawing.Size(478, 214)
            Me.lstFiles.TabIndex = 2
            '
            'chkAll
            '
            Me.chkAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.chkAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.chkAll.Location = New System.Drawing.Point(8, 270)
            Me.chkAll.Name = "chkAll"
            Me.chkAll.Size = New System.Drawing.Size(200, 22)
            Me.chkAll.TabIndex = 3
            Me.chkAll.Text = "SelectAll"
            '
            'DeleteFiles
            '
            Me.ClientSize = New System.Drawing.Size(496, 352)
            Me.Name = "DeleteFiles"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.PanelContents.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
