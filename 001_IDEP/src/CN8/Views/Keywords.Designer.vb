Namespace CN8.Views

Partial Class Keywords

    Private components As System.ComponentModel.IContainer

    Private WithEvents grpKeywords As System.Windows.Forms.GroupBox
    Private WithEvents grdList As Gui.Grid.ListGrid
    Private WithEvents lstAvailableKeywords As ListBox
    Private WithEvents lstSelectedKeywords As ListBox
    Private WithEvents btnInsert As Gui.Controls.FlatButton
    Private WithEvents btnDelete As Gui.Controls.FlatButton
    Private WithEvents txtKeyword As Gui.Controls.FlatText
    Private WithEvents lblKeywords As System.Windows.Forms.Label
    Private WithEvents lblSelected As System.Windows.Forms.Label
    Private WithEvents btnDeleteAll As Gui.Controls.FlatButton

    Private WithEvents txtDescription As TextBox

    Private WithEvents pnlList As Panel

    Private WithEvents splHorizontal As Splitter

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      If (components IsNot Nothing) Then
        components.Dispose()
      End If
      _actor = Nothing
      If _styles IsNot Nothing Then
        _styles.Dispose() : _styles = Nothing
      End If
      If _dataView IsNot Nothing Then
        _dataView.Dispose() : _dataView = Nothing
      End If
      _dataTable = Nothing
      _keywords = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

#Region " Windows Form Designer generated code "

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.grpKeywords = New System.Windows.Forms.GroupBox
    Me.btnDeleteAll = New Gui.Controls.FlatButton
    Me.lblSelected = New System.Windows.Forms.Label
    Me.lblKeywords = New System.Windows.Forms.Label
    Me.txtKeyword = New Gui.Controls.FlatText
    Me.btnDelete = New Gui.Controls.FlatButton
    Me.btnInsert = New Gui.Controls.FlatButton
    Me.lstSelectedKeywords = New ListBox
    Me.lstAvailableKeywords = New ListBox
    Me.grdList = New Gui.Grid.ListGrid
    Me.txtDescription = New System.Windows.Forms.TextBox
    Me.pnlList = New System.Windows.Forms.Panel
    Me.splHorizontal = New System.Windows.Forms.Splitter
    Me.PanelContents.SuspendLayout()
    Me.grpKeywords.SuspendLayout()
    CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.pnlList.SuspendLayout()
    Me.SuspendLayout()
    '
    'PanelGroupButtons
    '
    Me.GroupButtons.Location = New System.Drawing.Point(1, 420)
    Me.GroupButtons.Size = New System.Drawing.Size(598, 52)
    '
    'PanelGroupTop
    '
    Me.GroupTop.Size = New System.Drawing.Size(598, 56)
    '
    'PanelContents
    '
    Me.PanelContents.Controls.Add(Me.splHorizontal)
    Me.PanelContents.Controls.Add(Me.pnlList)
    Me.PanelContents.Controls.Add(Me.grpKeywords)
    Me.PanelContents.Location = New System.Drawing.Point(1, 56)
    Me.PanelContents.Size = New System.Drawing.Size(598, 364)
    '
    'grpKeywords
    '
    Me.grpKeywords.Controls.Add(Me.btnDeleteAll)
    Me.grpKeywords.Controls.Add(Me.lblSelected)
    Me.grpKeywords.Controls.Add(Me.lblKeywords)
    Me.grpKeywords.Controls.Add(Me.txtKeyword)
    Me.grpKeywords.Controls.Add(Me.btnDelete)
    Me.grpKeywords.Controls.Add(Me.btnInsert)
    Me.grpKeywords.Controls.Add(Me.lstSelectedKeywords)
    Me.grpKeywords.Controls.Add(Me.lstAvailableKeywords)
    Me.grpKeywords.Dock = System.Windows.Forms.DockStyle.Top
    Me.grpKeywords.Location = New System.Drawing.Point(0, 0)
    Me.grpKeywords.Name = "grpKeywords"
    Me.grpKeywords.Size = New System.Drawing.Size(598, 208)
    Me.grpKeywords.TabIndex = 0
    Me.grpKeywords.TabStop = False
    '
    'btnDeleteAll
    '
    Me.btnDeleteAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btnDeleteAll.Location = New System.Drawing.Point(283, 152)
    Me.btnDeleteAll.Name = "btnDeleteAll"
    Me.btnDeleteAll.Size = New System.Drawing.Size(20, 20)
    Me.btnDeleteAll.TabIndex = 5
    Me.btnDeleteAll.Text = "DeleteAll"
    '
    'lblSelected
    '
    Me.lblSelected.AutoSize = True
    Me.lblSelected.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblSelected.Location = New System.Drawing.Point(328, 24)
    Me.lblSelected.Name = "lblSelected"
    Me.lblSelected.Size = New System.Drawing.Size(49, 13)
    Me.lblSelected.TabIndex = 7
    Me.lblSelected.Text = "Selected"
    '
    'lblKeywords
    '
    Me.lblKeywords.AutoSize = True
    Me.lblKeywords.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.lblKeywords.Location = New System.Drawing.Point(8, 19)
    Me.lblKeywords.Name = "lblKeywords"
    Me.lblKeywords.Size = New System.Drawing.Size(53, 13)
    Me.lblKeywords.TabIndex = 6
    Me.lblKeywords.Text = "Keywords"
    '
    'txtKeyword
    '
    Me.txtKeyword.CaptionWidth = 0
    Me.txtKeyword.FieldColor = System.Drawing.SystemColors.Window
    Me.txtKeyword.FieldWidth = 144
    Me.txtKeyword.Location = New System.Drawing.Point(120, 19)
    Me.txtKeyword.Mask = Nothing
    Me.txtKeyword.MaxLength = 250
    Me.txtKeyword.Name = "txtKeyword"
    Me.txtKeyword.ShowCaption = True
    Me.txtKeyword.Size = New System.Drawing.Size(144, 22)
    Me.txtKeyword.TabIndex = 0
    Me.txtKeyword.Text = "Keyword"
    Me.txtKeyword.Value = ""
    '
    'btnDelete
    '
    Me.btnDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btnDelete.Location = New System.Drawing.Point(283, 112)
    Me.btnDelete.Name = "btnDelete"
    Me.btnDelete.Size = New System.Drawing.Size(20, 20)
    Me.btnDelete.TabIndex = 4
    Me.btnDelete.Text = "Delete"
    '
    'btnInsert
    '
    Me.btnInsert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.btnInsert.Location = New System.Drawing.Point(283, 72)
    Me.btnInsert.Name = "btnInsert"
    Me.btnInsert.Size = New System.Drawing.Size(20, 20)
    Me.btnInsert.TabIndex = 3
    Me.btnInsert.Text = "Insert"
    '
    'lstSelectedKeywords
    '
    Me.lstSelectedKeywords.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.lstSelectedKeywords.Location = New System.Drawing.Point(328, 50)
    Me.lstSelectedKeywords.Name = "lstSelectedKeywords"
    Me.lstSelectedKeywords.Size = New System.Drawing.Size(256, 147)
    Me.lstSelectedKeywords.Sorted = True
    Me.lstSelectedKeywords.TabIndex = 2
    '
    'lstAvailableKeywords
    '
    Me.lstAvailableKeywords.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.lstAvailableKeywords.Location = New System.Drawing.Point(8, 50)
    Me.lstAvailableKeywords.Name = "lstAvailableKeywords"
    Me.lstAvailableKeywords.Size = New System.Drawing.Size(256, 147)
    Me.lstAvailableKeywords.Sorted = True
    Me.lstAvailableKeywords.TabIndex = 1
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
    Me.grdList.Location = New System.Drawing.Point(0, 6)
    Me.grdList.Name = "grdList"
    Me.grdList.ReadOnly = True
    Me.grdList.RowHeaderWidth = 12
    Me.grdList.SelectionBackColor = System.Drawing.Color.CadetBlue
    Me.grdList.SelectionForeColor = System.Drawing.Color.White
    Me.grdList.SingleSelectionMode = False
    Me.grdList.Size = New System.Drawing.Size(598, 94)
    Me.grdList.SortField = ""
    Me.grdList.TabIndex = 0
    '
    'txtDescription
    '
    Me.txtDescription.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.txtDescription.Location = New System.Drawing.Point(0, 100)
    Me.txtDescription.Multiline = True
    Me.txtDescription.Name = "txtDescription"
    Me.txtDescription.ReadOnly = True
    Me.txtDescription.Size = New System.Drawing.Size(598, 56)
    Me.txtDescription.TabIndex = 8
    Me.txtDescription.TabStop = False
    Me.txtDescription.Tag = "$"
    Me.txtDescription.Text = "Description"
    '
    'pnlList
    '
    Me.pnlList.Controls.Add(Me.grdList)
    Me.pnlList.Controls.Add(Me.txtDescription)
    Me.pnlList.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlList.Location = New System.Drawing.Point(0, 208)
    Me.pnlList.Name = "pnlList"
    Me.pnlList.Padding = New System.Windows.Forms.Padding(0, 6, 0, 0)
    Me.pnlList.Size = New System.Drawing.Size(598, 156)
    Me.pnlList.TabIndex = 9
    '
    'splHorizontal
    '
    Me.splHorizontal.Dock = System.Windows.Forms.DockStyle.Top
    Me.splHorizontal.Location = New System.Drawing.Point(0, 208)
    Me.splHorizontal.Name = "splHorizontal"
    Me.splHorizontal.Size = New System.Drawing.Size(598, 5)
    Me.splHorizontal.TabIndex = 10
    Me.splHorizontal.TabStop = False
    '
    'Keywords
    '
    Me.ClientSize = New System.Drawing.Size(600, 472)
    Me.Name = "Keywords"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.PanelContents.ResumeLayout(False)
    Me.grpKeywords.ResumeLayout(False)
    Me.grpKeywords.PerformLayout()
    CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
    Me.pnlList.ResumeLayout(False)
    Me.pnlList.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

#End Region

End Class

End Namespace
