Namespace IDEP.Prompting.Views
    Partial Class PickListView

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If _dataView IsNot Nothing Then
                    _dataView.Dispose()
                    _dataView = Nothing
                End If
                If _columnStyles IsNot Nothing Then
                    _columnStyles.Dispose()
                    _columnStyles = Nothing
                End If
                If components IsNot Nothing Then components.Dispose()
                _cache = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code"

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.grdList = New Gui.Grid.ListGrid()
            Me.txtFind = New Gui.Controls.FlatText()
            Me.lblInfo = New System.Windows.Forms.Label()
            Me.btnPrint = New Gui.Controls.FlatButton()
            Me.GroupButtons.SuspendLayout()
            Me.GroupTop.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Controls.Add(Me.btnPrint)
            Me.GroupButtons.Location = New System.Drawing.Point(1, 188)
            Me.GroupButtons.Size = New System.Drawing.Size(390, 52)
            Me.GroupButtons.Controls.SetChildIndex(Me.btnPrint, 0)
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.lblInfo)
            Me.GroupTop.Controls.Add(Me.txtFind)
            Me.GroupTop.Size = New System.Drawing.Size(390, 48)
            Me.GroupTop.Visible = True
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.grdList)
            Me.PanelContents.Location = New System.Drawing.Point(1, 48)
            Me.PanelContents.Size = New System.Drawing.Size(390, 140)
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
            Me.grdList.Font = New System.Drawing.Font("Tahoma", 8.0!)
            Me.grdList.ForeColor = System.Drawing.Color.Black
            Me.grdList.GridLineColor = System.Drawing.Color.DimGray
            Me.grdList.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
            Me.grdList.HeaderBackColor = System.Drawing.Color.DarkGray
            Me.grdList.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
            Me.grdList.HeaderForeColor = System.Drawing.SystemColors.WindowText
            Me.grdList.LinkColor = System.Drawing.Color.SteelBlue
            Me.grdList.Location = New System.Drawing.Point(0, 0)
            Me.grdList.Name = "grdList"
            Me.grdList.ParentRowsBackColor = System.Drawing.Color.DarkGray
            Me.grdList.ParentRowsForeColor = System.Drawing.Color.Black
            Me.grdList.ReadOnly = True
            Me.grdList.RowHeaderWidth = 12
            Me.grdList.SelectionBackColor = System.Drawing.Color.CadetBlue
            Me.grdList.SelectionForeColor = System.Drawing.Color.White
            Me.grdList.SingleSelectionMode = False
            Me.grdList.Size = New System.Drawing.Size(390, 140)
            Me.grdList.SortField = ""
            Me.grdList.TabIndex = 1
            '
            'txtFind
            '
            Me.txtFind.CaptionWidth = 80
            Me.txtFind.FieldColor = System.Drawing.SystemColors.Window
            Me.txtFind.FieldWidth = 90
            Me.txtFind.Location = New System.Drawing.Point(8, 16)
            Me.txtFind.Mask = Nothing
            Me.txtFind.MaxLength = 32767
            Me.txtFind.Name = "txtFind"
            Me.txtFind.ShowCaption = True
            Me.txtFind.Size = New System.Drawing.Size(170, 24)
            Me.txtFind.TabIndex = 5
            Me.txtFind.Text = "Find"
            Me.txtFind.Value = ""
            '
            'lblInfo
            '
            Me.lblInfo.AutoSize = True
            Me.lblInfo.Location = New System.Drawing.Point(264, 16)
            Me.lblInfo.Name = "lblInfo"
            Me.lblInfo.Size = New System.Drawing.Size(24, 13)
            Me.lblInfo.TabIndex = 2
            Me.lblInfo.Tag = "$"
            Me.lblInfo.Text = "info"
            '
            'btnPrint
            '
            Me.btnPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnPrint.Location = New System.Drawing.Point(144, 16)
            Me.btnPrint.Name = "btnPrint"
            Me.btnPrint.Size = New System.Drawing.Size(96, 26)
            Me.btnPrint.TabIndex = 8
            Me.btnPrint.Text = "Print"
            '
            'PickListView
            '
            Me.ClientSize = New System.Drawing.Size(392, 240)
            Me.Name = "PickListView"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.GroupButtons.ResumeLayout(False)
            Me.GroupButtons.PerformLayout()
            Me.GroupTop.ResumeLayout(False)
            Me.GroupTop.PerformLayout()
            Me.PanelContents.ResumeLayout(False)
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub
#End Region

        Private WithEvents grdList As Gui.Grid.ListGrid
        Private WithEvents txtFind As Gui.Controls.FlatText
        Private WithEvents lblInfo As System.Windows.Forms.Label
        Private WithEvents btnPrint As Gui.Controls.FlatButton
    End Class
End Namespace
