Namespace ViewX

    Partial Class ListForm
        Inherits ManagedForm

#Region "Windows Form Designer generated code"

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then

                If Not components Is Nothing Then components.Dispose()

                If Not _listActor Is Nothing Then
                    _listActor.SelectionGetter = Nothing
                    _listActor = Nothing
                End If

            End If
            MyBase.Dispose(disposing)

        End Sub

        Private components As System.ComponentModel.IContainer

        'NOTE: Das Folgende ist für den Windows Form Designer erforderlich.
        'Es kann mit ihm geändert werden.
        Private WithEvents grdList As Gui.Grid.ListGrid
        Private WithEvents txtFind As Gui.Controls.FlatText

        <DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.grdList = New Gui.Grid.ListGrid()
            Me.txtFind = New Gui.Controls.FlatText()
            Me.GroupButtons.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Controls.Add(Me.txtFind)
            Me.GroupButtons.Location = New System.Drawing.Point(1, 260)
            Me.GroupButtons.Size = New System.Drawing.Size(622, 52)
            Me.GroupButtons.Controls.SetChildIndex(Me.txtFind, 0)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(622, 49)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.grdList)
            Me.PanelContents.Location = New System.Drawing.Point(1, 49)
            Me.PanelContents.Size = New System.Drawing.Size(622, 211)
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
            Me.grdList.Size = New System.Drawing.Size(622, 211)
            Me.grdList.SortField = ""
            Me.grdList.TabIndex = 0
            '
            'txtFind
            '
            Me.txtFind.CaptionWidth = 90
            Me.txtFind.FieldColor = System.Drawing.SystemColors.Window
            Me.txtFind.FieldWidth = 74
            Me.txtFind.Location = New System.Drawing.Point(7, 16)
            Me.txtFind.Mask = Nothing
            Me.txtFind.MaxLength = 32767
            Me.txtFind.Name = "txtFind"
            Me.txtFind.ShowCaption = True
            Me.txtFind.Size = New System.Drawing.Size(170, 21)
            Me.txtFind.TabIndex = 5
            Me.txtFind.Text = "Find"
            Me.txtFind.Value = ""
            '
            'ListForm
            '
            Me.ClientSize = New System.Drawing.Size(624, 312)
            Me.MinimumSize = New System.Drawing.Size(308, 173)
            Me.Name = "ListForm"
            Me.Text = "ListForm"
            Me.GroupButtons.ResumeLayout(False)
            Me.GroupButtons.PerformLayout()
            Me.PanelContents.ResumeLayout(False)
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class

End Namespace
