Namespace IDEP.Screens
    Partial Public Class Logger
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Private WithEvents lstLog As System.Windows.Forms.ListBox
        Private WithEvents prgBar As Gui.Controls.ProgressBar

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If

                CloseLog()
                MyBase.Dispose(disposing)
            End If
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.prgBar = New Global.Gui.Controls.ProgressBar()
            Me.lstLog = New System.Windows.Forms.ListBox()
            Me.SuspendLayout()
            '
            'prgBar
            '
            Me.prgBar.ActionText = ""
            Me.prgBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.prgBar.Location = New System.Drawing.Point(0, 236)
            Me.prgBar.Maximum = 100
            Me.prgBar.Minimum = 0
            Me.prgBar.Name = "prgBar"
            Me.prgBar.ProgressBarColor = System.Drawing.Color.Blue
            Me.prgBar.Size = New System.Drawing.Size(368, 24)
            Me.prgBar.TabIndex = 0
            Me.prgBar.Value = 0
            '
            'lstLog
            '
            Me.lstLog.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.lstLog.Dock = System.Windows.Forms.DockStyle.Fill
            Me.lstLog.Location = New System.Drawing.Point(0, 0)
            Me.lstLog.Name = "lstLog"
            Me.lstLog.Size = New System.Drawing.Size(368, 260)
            Me.lstLog.TabIndex = 1
            '
            'Logger
            '
            Me.ClientSize = New System.Drawing.Size(368, 260)
            Me.ControlBox = False
            Me.Controls.Add(Me.prgBar)
            Me.Controls.Add(Me.lstLog)
            Me.Name = "Logger"
            Me.Text = "Logger"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
