Namespace IDEP.Views

    Partial Class Cn8Completer

        ' Dispose.
        ' This method is doing everything it can to ensure that dispose
        ' does not leave hanging references anywhere. It seems to work
        ' and that garbage is being collected as it should be. This
        ' can be regression tested by repeatedly opening and closing
        ' a structure edit and checking the variable count variable
        ' in the memory usage display.

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then

                ' Get rid of designer managed objects.

                If Not components Is Nothing Then
                    components.Dispose()
                End If

                ' Release data source references we were using.

                _seTable = Nothing
                If _completions IsNot Nothing Then
                    _completions.Dispose()
                    _completions = Nothing
                End If
                Me.grdList.DataSource = Nothing
                If _dataView IsNot Nothing Then
                    _dataView.Dispose()
                    _dataView = Nothing
                End If
                If _styles IsNot Nothing Then
                    _styles.Dispose()
                    _styles = Nothing
                End If
                _filler = Nothing
                _originator = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        ' Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.

        Private WithEvents grdList As Gui.Grid.ListGrid
        Private WithEvents btnUpHierarchy As Gui.Controls.FlatButton
        Private WithEvents lblInfo As System.Windows.Forms.Label
        Private WithEvents txtFind As Gui.Controls.FlatText

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.grdList = New Gui.Grid.ListGrid()
            Me.btnUpHierarchy = New Gui.Controls.FlatButton()
            Me.lblInfo = New System.Windows.Forms.Label()
            Me.txtFind = New Gui.Controls.FlatText()
            Me.GroupTop.SuspendLayout()
            Me.PanelContents.SuspendLayout()
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 406)
            Me.GroupButtons.Size = New System.Drawing.Size(729, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Controls.Add(Me.txtFind)
            Me.GroupTop.Controls.Add(Me.lblInfo)
            Me.GroupTop.Controls.Add(Me.btnUpHierarchy)
            Me.GroupTop.Size = New System.Drawing.Size(729, 56)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.grdList)
            Me.PanelContents.Location = New System.Drawing.Point(1, 56)
            Me.PanelContents.Size = New System.Drawing.Size(729, 350)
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
            Me.grdList.SingleSelectionMode = True
            Me.grdList.Size = New System.Drawing.Size(729, 350)
            Me.grdList.SortField = ""
            Me.grdList.TabIndex = 1
            '
            'btnUpHierarchy
            '
            Me.btnUpHierarchy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnUpHierarchy.Location = New System.Drawing.Point(6, 21)
            Me.btnUpHierarchy.Name = "btnUpHierarchy"
            Me.btnUpHierarchy.Size = New System.Drawing.Size(102, 26)
            Me.btnUpHierarchy.TabIndex = 0
            Me.btnUpHierarchy.Text = "UP"
            Me.btnUpHierarchy.UseVisualStyleBackColor = True
            '
            'lblInfo
            '
            Me.lblInfo.Location = New System.Drawing.Point(275, 18)
            Me.lblInfo.Name = "lblInfo"
            Me.lblInfo.Size = New System.Drawing.Size(446, 29)
            Me.lblInfo.TabIndex = 1
            Me.lblInfo.Text = "Info"
            '
            'txtFind
            '
            Me.txtFind.CaptionWidth = 80
            Me.txtFind.FieldColor = System.Drawing.SystemColors.Window
            Me.txtFind.FieldWidth = 66
            Me.txtFind.Location = New System.Drawing.Point(123, 23)
            Me.txtFind.Mask = Nothing
            Me.txtFind.MaxLength = 32767
            Me.txtFind.Name = "txtFind"
            Me.txtFind.ShowCaption = True
            Me.txtFind.Size = New System.Drawing.Size(146, 24)
            Me.txtFind.TabIndex = 6
            Me.txtFind.Text = "Find"
            Me.txtFind.Value = ""
            Me.txtFind.Visible = False
            '
            'Cn8Completer
            '
            Me.ClientSize = New System.Drawing.Size(731, 458)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
            Me.MinimumSize = New System.Drawing.Size(432, 496)
            Me.Name = "Cn8Completer"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.GroupTop.ResumeLayout(False)
            Me.PanelContents.ResumeLayout(False)
            CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    End Class

End Namespace
