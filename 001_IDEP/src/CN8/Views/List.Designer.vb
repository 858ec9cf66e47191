Namespace CN8.Views

Partial Class List
    Inherits ViewX.DetailsForm

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            _actor = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private WithEvents txtDescription As Windows.Forms.TextBox

    Private WithEvents grdList As Gui.Grid.ListGrid

    Private WithEvents txtCn8Code As Gui.Controls.FlatText

#Region " Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.grdList = New Gui.Grid.ListGrid
        Me.txtCn8Code = New Gui.Controls.FlatText
        Me.GroupTop.SuspendLayout()
        Me.PanelContents.SuspendLayout()
        CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 316)
        Me.GroupButtons.Size = New System.Drawing.Size(590, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Controls.Add(Me.txtCn8Code)
        Me.GroupTop.Size = New System.Drawing.Size(590, 48)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.grdList)
        Me.PanelContents.Controls.Add(Me.txtDescription)
        Me.PanelContents.Location = New System.Drawing.Point(1, 48)
        Me.PanelContents.Size = New System.Drawing.Size(590, 268)
        '
        'txtDescription
        '
        Me.txtDescription.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtDescription.Location = New System.Drawing.Point(0, 212)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.Size = New System.Drawing.Size(590, 56)
        Me.txtDescription.TabIndex = 1
        Me.txtDescription.TabStop = False
        Me.txtDescription.Tag = "$"
        Me.txtDescription.Text = "Description"
        '
        'grdList
        '
        Me.grdList.AllowNavigation = False
        Me.grdList.AlternatingBackColor = System.Drawing.Color.LightGray
        Me.grdList.BackColor = System.Drawing.Color.Gainsboro
        Me.grdList.BackgroundColor = System.Drawing.Color.Silver
        Me.grdList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdList.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        Me.grdList.CaptionForeColor = System.Drawing.Color.SteelBlue
        Me.grdList.CaptionVisible = False
        Me.grdList.DataMember = ""
        Me.grdList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdList.FlatMode = True
        Me.grdList.ForeColor = System.Drawing.Color.Black
        Me.grdList.GridLineColor = System.Drawing.Color.DimGray
        Me.grdList.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        Me.grdList.HeaderBackColor = System.Drawing.Color.DarkGray
        Me.grdList.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.grdList.HeaderForeColor = System.Drawing.SystemColors.WindowText
        Me.grdList.LinkColor = System.Drawing.Color.SteelBlue
        Me.grdList.Location = New System.Drawing.Point(0, 0)
        Me.grdList.Name = "grdList"
        Me.grdList.ReadOnly = True
        Me.grdList.RowHeaderWidth = 12
        Me.grdList.SelectionBackColor = System.Drawing.Color.CadetBlue
        Me.grdList.SelectionForeColor = System.Drawing.Color.White
        Me.grdList.SingleSelectionMode = False
        Me.grdList.Size = New System.Drawing.Size(590, 212)
        Me.grdList.SortField = ""
        Me.grdList.TabIndex = 0
        '
        'txtCn8Code
        '
        Me.txtCn8Code.CaptionWidth = 120
        Me.txtCn8Code.FieldColor = System.Drawing.SystemColors.Window
        Me.txtCn8Code.FieldWidth = 69
        Me.txtCn8Code.Location = New System.Drawing.Point(8, 16)
        Me.txtCn8Code.Mask = Nothing
        Me.txtCn8Code.MaxLength = 8
        Me.txtCn8Code.Name = "txtCn8Code"
        Me.txtCn8Code.ShowCaption = True
        Me.txtCn8Code.Size = New System.Drawing.Size(189, 22)
        Me.txtCn8Code.TabIndex = 0
        Me.txtCn8Code.Text = "Cn8Code"
        Me.txtCn8Code.Value = ""
        '
        'List
        '
        Me.ClientSize = New System.Drawing.Size(592, 368)
        Me.Name = "List"
        Me.GroupTop.ResumeLayout(False)
        Me.PanelContents.ResumeLayout(False)
        Me.PanelContents.PerformLayout()
        CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class

End Namespace
