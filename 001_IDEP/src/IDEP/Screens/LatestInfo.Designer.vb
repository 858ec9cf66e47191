Namespace IDEP.Screens
    Partial Public Class LatestInfo
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Private WithEvents txtInfo As System.Windows.Forms.TextBox
        Private WithEvents btnClose As System.Windows.Forms.Button

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.txtInfo = New System.Windows.Forms.TextBox()
            Me.btnClose = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'txtInfo
            '
            Me.txtInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.txtInfo.BackColor = System.Drawing.SystemColors.Window
            Me.txtInfo.Location = New System.Drawing.Point(8, 8)
            Me.txtInfo.Multiline = True
            Me.txtInfo.Name = "txtInfo"
            Me.txtInfo.ReadOnly = True
            Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtInfo.Size = New System.Drawing.Size(584, 300)
            Me.txtInfo.TabIndex = 1
            '
            'btnClose
            '
            Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnClose.Location = New System.Drawing.Point(504, 316)
            Me.btnClose.Name = "btnClose"
            Me.btnClose.Size = New System.Drawing.Size(88, 24)
            Me.btnClose.TabIndex = 0
            Me.btnClose.Text = "Close"
            '
            'LatestInfo
            '
            Me.AcceptButton = Me.btnClose
            Me.CancelButton = Me.btnClose
            Me.ClientSize = New System.Drawing.Size(600, 348)
            Me.Controls.Add(Me.txtInfo)
            Me.Controls.Add(Me.btnClose)
            Me.MinimizeBox = False
            Me.Name = "LatestInfo"
            Me.Text = "LatestInfo"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
