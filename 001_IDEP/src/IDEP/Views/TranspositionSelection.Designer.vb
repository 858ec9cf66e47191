Namespace IDEP.Views
    Partial Class TranspositionSelection
        Inherits ViewX.DetailsForm

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer
        Private WithEvents lblCode As System.Windows.Forms.Label
        Private WithEvents lstCodes As System.Windows.Forms.ListBox

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.lblCode = New System.Windows.Forms.Label
            Me.lstCodes = New System.Windows.Forms.ListBox
            Me.PanelContents.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 220)
            Me.GroupButtons.Size = New System.Drawing.Size(494, 52)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.lblCode)
            Me.PanelContents.Controls.Add(Me.lstCodes)
            Me.PanelContents.Size = New System.Drawing.Size(494, 220)
            '
            'lblCode
            '
            Me.lblCode.Location = New System.Drawing.Point(8, 8)
            Me.lblCode.Name = "lblCode"
            Me.lblCode.Size = New System.Drawing.Size(478, 16)
            Me.lblCode.TabIndex = 0
            Me.lblCode.Text = "CN8Code"
            '
            'lstCodes
            '
            Me.lstCodes.HorizontalScrollbar = True
            Me.lstCodes.IntegralHeight = False
            Me.lstCodes.Location = New System.Drawing.Point(8, 28)
            Me.lstCodes.Name = "lstCodes"
            Me.lstCodes.Size = New System.Drawing.Size(478, 184)
            Me.lstCodes.TabIndex = 1
            '
            'TranspositionSelection
            '
            Me.ClientSize = New System.Drawing.Size(496, 272)
            Me.Name = "TranspositionSelection"
            Me.PanelContents.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
