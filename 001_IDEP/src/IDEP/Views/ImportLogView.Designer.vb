Namespace IDEP.Views
    Partial Class ImportLogView
        Inherits ViewX.ManagedForm

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                If _summaryCols IsNot Nothing Then
                    _summaryCols.Dispose()
                End If
                If _detailsCols IsNot Nothing Then
                    _detailsCols.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Private WithEvents grdSummary As Gui.Grid.ListGrid
        Private WithEvents lblSummary As System.Windows.Forms.Label
        Private WithEvents grdDetails As Gui.Grid.ListGrid
        Private WithEvents lblDetails As System.Windows.Forms.Label
        Private WithEvents lblImportType As EntryControls.LabelEntry
        Private WithEvents LabelEntry1 As EntryControls.LabelEntry
        Private WithEvents lblImportName As EntryControls.LabelEntry
        Private WithEvents lblPathName As EntryControls.LabelEntry
        Private WithEvents btnPrint As Gui.Controls.FlatButton
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.grdSummary = New Gui.Grid.ListGrid
            Me.lblSummary = New System.Windows.Forms.Label
            Me.grdDetails = New Gui.Grid.ListGrid
            Me.lblDetails = New System.Windows.Forms.Label
            Me.lblImportType = New EntryControls.LabelEntry
            Me.LabelEntry1 = New EntryControls.LabelEntry
            Me.lblImportName = New EntryControls.LabelEntry
            Me.lblPathName = New EntryControls.LabelEntry
            Me.btnPrint = New Gui.Controls.FlatButton
            Me.GroupButtons.SuspendLayout()
            Me.GroupTop.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.grdDetails, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Controls.Add(Me.btnPrint)
            Me.GroupButtons.Location = New System.Drawing.Point(1, 540)
            Me.GroupButtons.Size = New System.Drawing.Size(646, 52)
            Me.GroupButtons.Controls.SetChildIndex(Me.btnPrint, 0)
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.lblPathName)
            Me.GroupTop.Controls.Add(Me.lblImportName)
            Me.GroupTop.Controls.Add(Me.LabelEntry1)
            Me.GroupTop.Controls.Add(Me.lblImportType)
            Me.GroupTop.Size = New System.Drawing.Size(646, 96)
            Me.GroupTop.Visible = True
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.lblSummary)
            Me.PanelContents.Controls.Add(Me.grdSummary)
            Me.PanelContents.Controls.Add(Me.lblDetails)
            Me.PanelContents.Controls.Add(Me.grdDetails)
            Me.PanelContents.Location = New System.Drawing.Point(1, 96)
            Me.PanelContents.Size = New System.Drawing.Size(646, 444)
            '
            'grdSummary
            '
            Me.grdSummary.AllowNavigation = False
            Me.grdSummary.AlternatingBackColor = System.Drawing.Color.LightGray
            Me.grdSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.grdSummary.BackColor = System.Drawing.Color.Gainsboro
            Me.grdSummary.BackgroundColor = System.Drawing.Color.Silver
            Me.grdSummary.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.grdSummary.CaptionBackColor = System.Drawing.Color.LightSteelBlue
            Me.grdSummary.CaptionForeColor = System.Drawing.Color.SteelBlue
            Me.grdSummary.CaptionVisible = False
            Me.grdSummary.DataMember = ""
            Me.grdSummary.FlatMode = True
            Me.grdSummary.Font = New System.Drawing.Font("Tahoma", 8.0!)
            Me.grdSummary.ForeColor = System.Drawing.Color.Black
            Me.grdSummary.GridLineColor = System.Drawing.Color.DimGray
            Me.grdSummary.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
            Me.grdSummary.HeaderBackColor = System.Drawing.Color.DarkGray
            Me.grdSummary.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
            Me.grdSummary.HeaderForeColor = System.Drawing.SystemColors.WindowText
            Me.grdSummary.LinkColor = System.Drawing.Color.SteelBlue
            Me.grdSummary.Location = New System.Drawing.Point(8, 24)
            Me.grdSummary.Name = "grdSummary"
            Me.grdSummary.ParentRowsBackColor = System.Drawing.Color.DarkGray
            Me.grdSummary.ParentRowsForeColor = System.Drawing.Color.Black
            Me.grdSummary.ReadOnly = True
            Me.grdSummary.RowHeaderWidth = 12
            Me.grdSummary.SelectionBackColor = System.Drawing.Color.CadetBlue
            Me.grdSummary.SelectionForeColor = System.Drawing.Color.White
            Me.grdSummary.SingleSelectionMode = False
            Me.grdSummary.Size = New System.Drawing.Size(632, 120)
            Me.grdSummary.SortField = ""
            Me.grdSummary.TabIndex = 21
            '
            'lblSummary
            '
            Me.lblSummary.Location = New System.Drawing.Point(8, 8)
            Me.lblSummary.Name = "lblSummary"
            Me.lblSummary.Size = New System.Drawing.Size(144, 19)
            Me.lblSummary.TabIndex = 22
            Me.lblSummary.Text = "Summary"
            '
            'grdDetails
            '
            Me.grdDetails.AllowNavigation = False
            Me.grdDetails.AlternatingBackColor = System.Drawing.Color.LightGray
            Me.grdDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.grdDetails.BackColor = System.Drawing.Color.Gainsboro
            Me.grdDetails.BackgroundColor = System.Drawing.Color.Silver
            Me.grdDetails.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.grdDetails.CaptionBackColor = System.Drawing.Color.LightSteelBlue
            Me.grdDetails.CaptionForeColor = System.Drawing.Color.SteelBlue
            Me.grdDetails.CaptionVisible = False
            Me.grdDetails.DataMember = ""
            Me.grdDetails.FlatMode = True
            Me.grdDetails.Font = New System.Drawing.Font("Tahoma", 8.0!)
            Me.grdDetails.ForeColor = System.Drawing.Color.Black
            Me.grdDetails.GridLineColor = System.Drawing.Color.DimGray
            Me.grdDetails.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
            Me.grdDetails.HeaderBackColor = System.Drawing.Color.DarkGray
            Me.grdDetails.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
            Me.grdDetails.HeaderForeColor = System.Drawing.SystemColors.WindowText
            Me.grdDetails.LinkColor = System.Drawing.Color.SteelBlue
            Me.grdDetails.Location = New System.Drawing.Point(8, 208)
            Me.grdDetails.Name = "grdDetails"
            Me.grdDetails.ParentRowsBackColor = System.Drawing.Color.DarkGray
            Me.grdDetails.ParentRowsForeColor = System.Drawing.Color.Black
            Me.grdDetails.ReadOnly = True
            Me.grdDetails.RowHeaderWidth = 12
            Me.grdDetails.SelectionBackColor = System.Drawing.Color.CadetBlue
            Me.grdDetails.SelectionForeColor = System.Drawing.Color.White
            Me.grdDetails.SingleSelectionMode = False
            Me.grdDetails.Size = New System.Drawing.Size(632, 221)
            Me.grdDetails.SortField = ""
            Me.grdDetails.TabIndex = 23
            '
            'lblDetails
            '
            Me.lblDetails.Location = New System.Drawing.Point(8, 160)
            Me.lblDetails.Name = "lblDetails"
            Me.lblDetails.Size = New System.Drawing.Size(144, 19)
            Me.lblDetails.TabIndex = 24
            Me.lblDetails.Text = "Details"
            '
            'lblImportType
            '
            Me.lblImportType.CaptionWidth = 200
            Me.lblImportType.Field = Nothing
            Me.lblImportType.Format = Nothing
            Me.lblImportType.Location = New System.Drawing.Point(8, 16)
            Me.lblImportType.Name = "lblImportType"
            Me.lblImportType.Size = New System.Drawing.Size(624, 24)
            Me.lblImportType.TabIndex = 1
            Me.lblImportType.TabStop = False
            Me.lblImportType.Text = "ImportType"
            Me.lblImportType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblImportType.TextValue = ""
            Me.lblImportType.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblImportType.ValueFormatter = Nothing
            '
            'LabelEntry1
            '
            Me.LabelEntry1.CaptionWidth = 150
            Me.LabelEntry1.Field = Nothing
            Me.LabelEntry1.Format = Nothing
            Me.LabelEntry1.Location = New System.Drawing.Point(168, 56)
            Me.LabelEntry1.Name = "LabelEntry1"
            Me.LabelEntry1.Size = New System.Drawing.Size(300, 24)
            Me.LabelEntry1.TabIndex = 2
            Me.LabelEntry1.TabStop = False
            Me.LabelEntry1.Text = "LabelEntry1"
            Me.LabelEntry1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.LabelEntry1.TextValue = ""
            Me.LabelEntry1.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.LabelEntry1.ValueFormatter = Nothing
            '
            'lblImportName
            '
            Me.lblImportName.CaptionWidth = 200
            Me.lblImportName.Field = Nothing
            Me.lblImportName.Format = Nothing
            Me.lblImportName.Location = New System.Drawing.Point(8, 40)
            Me.lblImportName.Name = "lblImportName"
            Me.lblImportName.Size = New System.Drawing.Size(624, 24)
            Me.lblImportName.TabIndex = 3
            Me.lblImportName.TabStop = False
            Me.lblImportName.Text = "ImportName"
            Me.lblImportName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblImportName.TextValue = ""
            Me.lblImportName.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblImportName.ValueFormatter = Nothing
            '
            'lblPathName
            '
            Me.lblPathName.CaptionWidth = 200
            Me.lblPathName.Field = Nothing
            Me.lblPathName.Format = Nothing
            Me.lblPathName.Location = New System.Drawing.Point(8, 64)
            Me.lblPathName.Name = "lblPathName"
            Me.lblPathName.Size = New System.Drawing.Size(624, 24)
            Me.lblPathName.TabIndex = 4
            Me.lblPathName.TabStop = False
            Me.lblPathName.Text = "PathName"
            Me.lblPathName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblPathName.TextValue = ""
            Me.lblPathName.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblPathName.ValueFormatter = Nothing
            '
            'btnPrint
            '
            Me.btnPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnPrint.Location = New System.Drawing.Point(136, 13)
            Me.btnPrint.Name = "btnPrint"
            Me.btnPrint.Size = New System.Drawing.Size(96, 26)
            Me.btnPrint.TabIndex = 6
            Me.btnPrint.Text = "Print"
            '
            'ImportLogView
            '
            Me.ClientSize = New System.Drawing.Size(648, 592)
            Me.Name = "ImportLogView"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.GroupButtons.ResumeLayout(False)
            Me.GroupButtons.PerformLayout()
            Me.GroupTop.ResumeLayout(False)
            Me.PanelContents.ResumeLayout(False)
            CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.grdDetails, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
