Namespace IDEP.Views

    Partial Public Class SentMessages : Inherits ViewX.ListForm

        Private components As System.ComponentModel.IContainer
        Private WithEvents lblInfo0 As System.Windows.Forms.Label
        Private WithEvents lblInfo1 As System.Windows.Forms.Label
        Private WithEvents lnkInfo2 As System.Windows.Forms.LinkLabel
        Private WithEvents lblInfo3 As System.Windows.Forms.Label
        Private WithEvents btnView As Gui.Controls.FlatButton

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.lblInfo0 = New System.Windows.Forms.Label
            Me.lblInfo1 = New System.Windows.Forms.Label
            Me.lnkInfo2 = New System.Windows.Forms.LinkLabel
            Me.lblInfo3 = New System.Windows.Forms.Label
            Me.btnView = New Gui.Controls.FlatButton
            Me.GroupTop.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.lblInfo0)
            Me.GroupTop.Controls.Add(Me.lblInfo1)
            Me.GroupTop.Controls.Add(Me.lnkInfo2)
            Me.GroupTop.Controls.Add(Me.lblInfo3)
            Me.GroupTop.Controls.Add(Me.btnView)
            Me.GroupTop.Size = New System.Drawing.Size(622, 96)
            Me.GroupTop.Visible = True
            '
            'PanelContents
            '
            Me.PanelContents.Location = New System.Drawing.Point(1, 96)
            Me.PanelContents.Size = New System.Drawing.Size(622, 164)
            '
            'lblInfo0
            '
            Me.lblInfo0.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblInfo0.Location = New System.Drawing.Point(8, 12)
            Me.lblInfo0.Name = "lblInfo0"
            Me.lblInfo0.Size = New System.Drawing.Size(500, 18)
            Me.lblInfo0.TabIndex = 0
            Me.lblInfo0.Tag = "Info"
            '
            'lblInfo1
            '
            Me.lblInfo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblInfo1.Location = New System.Drawing.Point(8, 32)
            Me.lblInfo1.Name = "lblInfo1"
            Me.lblInfo1.Size = New System.Drawing.Size(500, 18)
            Me.lblInfo1.TabIndex = 1
            Me.lblInfo1.Tag = "Info"
            '
            'lnkInfo2
            '
            Me.lnkInfo2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lnkInfo2.Location = New System.Drawing.Point(8, 52)
            Me.lnkInfo2.Name = "lnkInfo2"
            Me.lnkInfo2.Size = New System.Drawing.Size(500, 18)
            Me.lnkInfo2.TabIndex = 2
            Me.lnkInfo2.Tag = "Info"
            Me.lnkInfo2.Visible = False
            '
            'lblInfo3
            '
            Me.lblInfo3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblInfo3.Location = New System.Drawing.Point(8, 72)
            Me.lblInfo3.Name = "lblInfo3"
            Me.lblInfo3.Size = New System.Drawing.Size(500, 18)
            Me.lblInfo3.TabIndex = 3
            Me.lblInfo3.Tag = "Info"
            '
            'btnView
            '
            Me.btnView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnView.Location = New System.Drawing.Point(518, 28)
            Me.btnView.Name = "btnView"
            Me.btnView.Size = New System.Drawing.Size(96, 26)
            Me.btnView.TabIndex = 4
            Me.btnView.Text = "View"
            Me.btnView.Visible = False
            '
            'SentMessages
            '
            Me.ClientSize = New System.Drawing.Size(624, 312)
            Me.Name = "SentMessages"
            Me.GroupTop.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
