Namespace IDEP.Extensions.View
Partial Class ViewEditor
    Inherits ViewX.DetailsForm

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            Cleanup()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents grpCategories As GroupBox
    Private WithEvents grdCategories As Gui.Grid.ListGrid
    Private WithEvents grpFields As GroupBox
    Private WithEvents grdUsed As Gui.Grid.ListGrid
    Private WithEvents pnlButs As Panel
    Private WithEvents btnAdd As Gui.Controls.FlatButton
    Private WithEvents btnRemoveAll As Gui.Controls.FlatButton
    Private WithEvents btnRemove As Gui.Controls.FlatButton
    Private WithEvents btnAddAll As Gui.Controls.FlatButton
    Private WithEvents btnDown As Gui.Controls.FlatButton
    Private WithEvents btnUp As Gui.Controls.FlatButton
    Private WithEvents grdUnused As Gui.Grid.ListGrid
    Private WithEvents btnRenumber As Gui.Controls.FlatButton
    Private WithEvents lblComments As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        grpCategories = New System.Windows.Forms.GroupBox
        lblComments = New System.Windows.Forms.Label
        grdCategories = New Gui.Grid.ListGrid
        grpFields = New System.Windows.Forms.GroupBox
        grdUsed = New Gui.Grid.ListGrid
        pnlButs = New System.Windows.Forms.Panel
        btnAdd = New Gui.Controls.FlatButton
        btnRemoveAll = New Gui.Controls.FlatButton
        btnRemove = New Gui.Controls.FlatButton
        btnAddAll = New Gui.Controls.FlatButton
        btnDown = New Gui.Controls.FlatButton
        btnUp = New Gui.Controls.FlatButton
        grdUnused = New Gui.Grid.ListGrid
        btnRenumber = New Gui.Controls.FlatButton
        GroupButtons.SuspendLayout()
        PanelContents.SuspendLayout()
        grpCategories.SuspendLayout()
        CType(grdCategories, System.ComponentModel.ISupportInitialize).BeginInit()
        grpFields.SuspendLayout()
        CType(grdUsed, System.ComponentModel.ISupportInitialize).BeginInit()
        pnlButs.SuspendLayout()
        CType(grdUnused, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'GroupButtons
        '
        GroupButtons.Controls.Add(btnRenumber)
        GroupButtons.Location = New System.Drawing.Point(1, 484)
        GroupButtons.Size = New System.Drawing.Size(590, 52)
        GroupButtons.Controls.SetChildIndex(btnRenumber, 0)
        '
        'GroupTop
        '
        GroupTop.Size = New System.Drawing.Size(590, 56)
        '
        'PanelContents
        '
        PanelContents.Controls.Add(grpFields)
        PanelContents.Controls.Add(grpCategories)
        PanelContents.Location = New System.Drawing.Point(1, 56)
        PanelContents.Size = New System.Drawing.Size(590, 428)
        '
        'grpCategories
        '
        grpCategories.Controls.Add(lblComments)
        grpCategories.Controls.Add(grdCategories)
        grpCategories.Dock = System.Windows.Forms.DockStyle.Top
        grpCategories.Location = New System.Drawing.Point(0, 0)
        grpCategories.Name = "grpCategories"
        grpCategories.Size = New System.Drawing.Size(590, 136)
        grpCategories.TabIndex = 0
        grpCategories.TabStop = False
        '
        'lblComments
        '
        lblComments.Location = New System.Drawing.Point(8, 24)
        lblComments.Name = "lblComments"
        lblComments.Size = New System.Drawing.Size(100, 23)
        lblComments.TabIndex = 2
        lblComments.Text = "Comments"
        '
        'grdCategories
        '
        grdCategories.AllowNavigation = False
        grdCategories.AlternatingBackColor = System.Drawing.Color.LightGray
        grdCategories.BackColor = System.Drawing.Color.Gainsboro
        grdCategories.BackgroundColor = System.Drawing.Color.Silver
        grdCategories.BorderStyle = System.Windows.Forms.BorderStyle.None
        grdCategories.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        grdCategories.CaptionForeColor = System.Drawing.Color.SteelBlue
        grdCategories.CaptionVisible = False
        grdCategories.DataMember = ""
        grdCategories.FlatMode = True
        grdCategories.Font = New System.Drawing.Font("Tahoma", 8.0!)
        grdCategories.ForeColor = System.Drawing.Color.Black
        grdCategories.GridLineColor = System.Drawing.Color.DimGray
        grdCategories.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        grdCategories.HeaderBackColor = System.Drawing.Color.DarkGray
        grdCategories.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        grdCategories.HeaderForeColor = System.Drawing.SystemColors.WindowText
        grdCategories.LinkColor = System.Drawing.Color.SteelBlue
        grdCategories.Location = New System.Drawing.Point(48, 16)
        grdCategories.Name = "grdCategories"
        grdCategories.ParentRowsBackColor = System.Drawing.Color.DarkGray
        grdCategories.ParentRowsForeColor = System.Drawing.Color.Black
        grdCategories.ReadOnly = True
        grdCategories.RowHeaderWidth = 12
        grdCategories.SelectionBackColor = System.Drawing.Color.CadetBlue
        grdCategories.SelectionForeColor = System.Drawing.Color.White
        grdCategories.SingleSelectionMode = False
        grdCategories.Size = New System.Drawing.Size(536, 107)
        grdCategories.SortField = ""
        grdCategories.TabIndex = 1
        '
        'grpFields
        '
        grpFields.Controls.Add(grdUsed)
        grpFields.Controls.Add(pnlButs)
        grpFields.Controls.Add(grdUnused)
        grpFields.Dock = System.Windows.Forms.DockStyle.Fill
        grpFields.Location = New System.Drawing.Point(0, 136)
        grpFields.Name = "grpFields"
        grpFields.Size = New System.Drawing.Size(590, 292)
        grpFields.TabIndex = 16
        grpFields.TabStop = False
        '
        'grdUsed
        '
        grdUsed.AllowNavigation = False
        grdUsed.AlternatingBackColor = System.Drawing.Color.LightGray
        grdUsed.BackColor = System.Drawing.Color.Gainsboro
        grdUsed.BackgroundColor = System.Drawing.Color.Silver
        grdUsed.BorderStyle = System.Windows.Forms.BorderStyle.None
        grdUsed.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        grdUsed.CaptionForeColor = System.Drawing.Color.SteelBlue
        grdUsed.CaptionVisible = False
        grdUsed.DataMember = ""
        grdUsed.Dock = System.Windows.Forms.DockStyle.Fill
        grdUsed.FlatMode = True
        grdUsed.Font = New System.Drawing.Font("Tahoma", 8.0!)
        grdUsed.ForeColor = System.Drawing.Color.Black
        grdUsed.GridLineColor = System.Drawing.Color.DimGray
        grdUsed.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        grdUsed.HeaderBackColor = System.Drawing.Color.DarkGray
        grdUsed.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        grdUsed.HeaderForeColor = System.Drawing.SystemColors.WindowText
        grdUsed.LinkColor = System.Drawing.Color.SteelBlue
        grdUsed.Location = New System.Drawing.Point(279, 16)
        grdUsed.Name = "grdUsed"
        grdUsed.ParentRowsBackColor = System.Drawing.Color.DarkGray
        grdUsed.ParentRowsForeColor = System.Drawing.Color.Black
        grdUsed.ReadOnly = True
        grdUsed.RowHeaderWidth = 12
        grdUsed.SelectionBackColor = System.Drawing.Color.CadetBlue
        grdUsed.SelectionForeColor = System.Drawing.Color.White
        grdUsed.SingleSelectionMode = False
        grdUsed.Size = New System.Drawing.Size(308, 273)
        grdUsed.SortField = ""
        grdUsed.TabIndex = 2
        '
        'pnlButs
        '
        pnlButs.Controls.Add(btnAdd)
        pnlButs.Controls.Add(btnRemoveAll)
        pnlButs.Controls.Add(btnRemove)
        pnlButs.Controls.Add(btnAddAll)
        pnlButs.Controls.Add(btnDown)
        pnlButs.Controls.Add(btnUp)
        pnlButs.Dock = System.Windows.Forms.DockStyle.Left
        pnlButs.Location = New System.Drawing.Point(232, 16)
        pnlButs.Name = "pnlButs"
        pnlButs.Size = New System.Drawing.Size(47, 273)
        pnlButs.TabIndex = 1
        '
        'btnAdd
        '
        btnAdd.Anchor = System.Windows.Forms.AnchorStyles.None
        btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnAdd.Location = New System.Drawing.Point(13, 91)
        btnAdd.Name = "btnAdd"
        btnAdd.Size = New System.Drawing.Size(20, 20)
        btnAdd.TabIndex = 1
        btnAdd.Tag = "$Skip"
        '
        'btnRemoveAll
        '
        btnRemoveAll.Anchor = System.Windows.Forms.AnchorStyles.None
        btnRemoveAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnRemoveAll.Location = New System.Drawing.Point(13, 139)
        btnRemoveAll.Name = "btnRemoveAll"
        btnRemoveAll.Size = New System.Drawing.Size(20, 20)
        btnRemoveAll.TabIndex = 3
        btnRemoveAll.Tag = "$Skip"
        '
        'btnRemove
        '
        btnRemove.Anchor = System.Windows.Forms.AnchorStyles.None
        btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnRemove.Location = New System.Drawing.Point(13, 163)
        btnRemove.Name = "btnRemove"
        btnRemove.Size = New System.Drawing.Size(20, 20)
        btnRemove.TabIndex = 4
        btnRemove.Tag = "$Skip"
        '
        'btnAddAll
        '
        btnAddAll.Anchor = System.Windows.Forms.AnchorStyles.None
        btnAddAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnAddAll.Location = New System.Drawing.Point(13, 115)
        btnAddAll.Name = "btnAddAll"
        btnAddAll.Size = New System.Drawing.Size(20, 20)
        btnAddAll.TabIndex = 2
        btnAddAll.Tag = "$Skip"
        '
        'btnDown
        '
        btnDown.Anchor = System.Windows.Forms.AnchorStyles.None
        btnDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnDown.Location = New System.Drawing.Point(13, 187)
        btnDown.Name = "btnDown"
        btnDown.Size = New System.Drawing.Size(20, 20)
        btnDown.TabIndex = 5
        btnDown.Tag = "$Skip"
        '
        'btnUp
        '
        btnUp.Anchor = System.Windows.Forms.AnchorStyles.None
        btnUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnUp.Location = New System.Drawing.Point(13, 67)
        btnUp.Name = "btnUp"
        btnUp.Size = New System.Drawing.Size(20, 20)
        btnUp.TabIndex = 0
        btnUp.Tag = "$Skip"
        '
        'grdUnused
        '
        grdUnused.AllowNavigation = False
        grdUnused.AlternatingBackColor = System.Drawing.Color.LightGray
        grdUnused.BackColor = System.Drawing.Color.Gainsboro
        grdUnused.BackgroundColor = System.Drawing.Color.Silver
        grdUnused.BorderStyle = System.Windows.Forms.BorderStyle.None
        grdUnused.CaptionBackColor = System.Drawing.Color.LightSteelBlue
        grdUnused.CaptionForeColor = System.Drawing.Color.SteelBlue
        grdUnused.CaptionVisible = False
        grdUnused.DataMember = ""
        grdUnused.Dock = System.Windows.Forms.DockStyle.Left
        grdUnused.FlatMode = True
        grdUnused.Font = New System.Drawing.Font("Tahoma", 8.0!)
        grdUnused.ForeColor = System.Drawing.Color.Black
        grdUnused.GridLineColor = System.Drawing.Color.DimGray
        grdUnused.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
        grdUnused.HeaderBackColor = System.Drawing.Color.DarkGray
        grdUnused.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        grdUnused.HeaderForeColor = System.Drawing.SystemColors.WindowText
        grdUnused.LinkColor = System.Drawing.Color.SteelBlue
        grdUnused.Location = New System.Drawing.Point(3, 16)
        grdUnused.Name = "grdUnused"
        grdUnused.ParentRowsBackColor = System.Drawing.Color.DarkGray
        grdUnused.ParentRowsForeColor = System.Drawing.Color.Black
        grdUnused.ReadOnly = True
        grdUnused.RowHeaderWidth = 12
        grdUnused.SelectionBackColor = System.Drawing.Color.CadetBlue
        grdUnused.SelectionForeColor = System.Drawing.Color.White
        grdUnused.SingleSelectionMode = False
        grdUnused.Size = New System.Drawing.Size(229, 273)
        grdUnused.SortField = ""
        grdUnused.TabIndex = 0
        '
        'btnRenumber
        '
        btnRenumber.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btnRenumber.Location = New System.Drawing.Point(116, 13)
        btnRenumber.Name = "btnRenumber"
        btnRenumber.Size = New System.Drawing.Size(96, 26)
        btnRenumber.TabIndex = 9
        btnRenumber.Text = "Renumber"
        '
        'ViewEditor
        '
        ClientSize = New System.Drawing.Size(592, 536)
        Name = "ViewEditor"
        Text = "ViewEditor"
        GroupButtons.ResumeLayout(False)
        GroupButtons.PerformLayout()
        PanelContents.ResumeLayout(False)
        grpCategories.ResumeLayout(False)
        CType(grdCategories, System.ComponentModel.ISupportInitialize).EndInit()
        grpFields.ResumeLayout(False)
        CType(grdUsed, System.ComponentModel.ISupportInitialize).EndInit()
        pnlButs.ResumeLayout(False)
        CType(grdUnused, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)

    End Sub

End Class
End Namespace
