Namespace IDEP.Views
    Partial Class ImportDetails
        Inherits ViewX.DetailsForm

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                If Not (myFieldSet Is Nothing) Then
                    myFieldSet.Dispose()
                    myFieldSet = Nothing
                End If
                If Not (_connector Is Nothing) Then
                    _connector.Dispose()
                    _connector = Nothing
                End If
                If Not (_logger Is Nothing) Then
                    _logger.Dispose()
                    _logger = Nothing
                End If
                If Not (_progressBar Is Nothing) Then
                    _progressBar.Dispose()
                    _progressBar = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

        Private WithEvents fldPathName As EntryControls.TextEntry
        Private WithEvents fldPeriodFormat As EntryControls.TextEntry
        Private WithEvents fldImportName As EntryControls.EnumEntry
        Private WithEvents fldTableName As EntryControls.EnumEntry
        Private WithEvents fldPsi As EntryControls.EnumEntry
        Private WithEvents fldFlowFormat As EntryControls.TextEntry
        Private WithEvents fldReturnFlow As EntryControls.EnumEntry
        Private WithEvents fldReturnPeriod As EntryControls.EnumEntry
        Private WithEvents pnlPathName As System.Windows.Forms.Panel
        Private WithEvents prgBar As Gui.Controls.ProgressBar
        Private WithEvents btnBrowse As Gui.Controls.FlatButton

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.fldPathName = New EntryControls.TextEntry()
            Me.fldPeriodFormat = New EntryControls.TextEntry()
            Me.fldImportName = New EntryControls.EnumEntry()
            Me.fldTableName = New EntryControls.EnumEntry()
            Me.fldPsi = New EntryControls.EnumEntry()
            Me.fldFlowFormat = New EntryControls.TextEntry()
            Me.fldReturnFlow = New EntryControls.EnumEntry()
            Me.fldReturnPeriod = New EntryControls.EnumEntry()
            Me.pnlPathName = New System.Windows.Forms.Panel()
            Me.btnBrowse = New Gui.Controls.FlatButton()
            Me.prgBar = New Gui.Controls.ProgressBar()
            Me.PanelContents.SuspendLayout()
            Me.pnlPathName.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 380)
            Me.GroupButtons.Size = New System.Drawing.Size(518, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(518, 57)
            '
            'PanelContents
            '
            Me.PanelContents.Controls.Add(Me.fldImportName)
            Me.PanelContents.Controls.Add(Me.pnlPathName)
            Me.PanelContents.Controls.Add(Me.fldTableName)
            Me.PanelContents.Controls.Add(Me.fldPsi)
            Me.PanelContents.Controls.Add(Me.fldReturnPeriod)
            Me.PanelContents.Controls.Add(Me.fldReturnFlow)
            Me.PanelContents.Controls.Add(Me.fldPeriodFormat)
            Me.PanelContents.Controls.Add(Me.fldFlowFormat)
            Me.PanelContents.Controls.Add(Me.prgBar)
            Me.PanelContents.Location = New System.Drawing.Point(1, 57)
            Me.PanelContents.Size = New System.Drawing.Size(518, 323)
            '
            'fldPathName
            '
            Me.fldPathName.CaptionWidth = 150
            Me.fldPathName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldPathName.DropDownButton = False
            Me.fldPathName.Field = Nothing
            Me.fldPathName.Location = New System.Drawing.Point(0, 0)
            Me.fldPathName.Multiline = False
            Me.fldPathName.Name = "fldPathName"
            Me.fldPathName.Size = New System.Drawing.Size(451, 24)
            Me.fldPathName.TabIndex = 0
            Me.fldPathName.Text = "PathName"
            Me.fldPathName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldPeriodFormat
            '
            Me.fldPeriodFormat.CaptionWidth = 150
            Me.fldPeriodFormat.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldPeriodFormat.DropDownButton = False
            Me.fldPeriodFormat.Field = Nothing
            Me.fldPeriodFormat.Location = New System.Drawing.Point(10, 231)
            Me.fldPeriodFormat.Multiline = False
            Me.fldPeriodFormat.Name = "fldPeriodFormat"
            Me.fldPeriodFormat.Size = New System.Drawing.Size(249, 24)
            Me.fldPeriodFormat.TabIndex = 1
            Me.fldPeriodFormat.Text = "PeriodFormat"
            Me.fldPeriodFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldImportName
            '
            Me.fldImportName.Alt2ndColumnFormatter = Nothing
            Me.fldImportName.CaptionWidth = 150
            Me.fldImportName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldImportName.Field = Nothing
            Me.fldImportName.FreeEdit = False
            Me.fldImportName.Location = New System.Drawing.Point(10, 9)
            Me.fldImportName.Name = "fldImportName"
            Me.fldImportName.NoDropList = False
            Me.fldImportName.OverruleAutomaticTab = False
            Me.fldImportName.Size = New System.Drawing.Size(451, 24)
            Me.fldImportName.TabIndex = 4
            Me.fldImportName.Text = "ImportName"
            Me.fldImportName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldTableName
            '
            Me.fldTableName.Alt2ndColumnFormatter = Nothing
            Me.fldTableName.CaptionWidth = 150
            Me.fldTableName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldTableName.Field = Nothing
            Me.fldTableName.FreeEdit = False
            Me.fldTableName.Location = New System.Drawing.Point(10, 83)
            Me.fldTableName.Name = "fldTableName"
            Me.fldTableName.NoDropList = False
            Me.fldTableName.OverruleAutomaticTab = False
            Me.fldTableName.Size = New System.Drawing.Size(451, 24)
            Me.fldTableName.TabIndex = 4
            Me.fldTableName.Text = "ExternalName"
            Me.fldTableName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldPsi
            '
            Me.fldPsi.Alt2ndColumnFormatter = Nothing
            Me.fldPsi.CaptionWidth = 150
            Me.fldPsi.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldPsi.Field = Nothing
            Me.fldPsi.FreeEdit = False
            Me.fldPsi.Location = New System.Drawing.Point(10, 120)
            Me.fldPsi.Name = "fldPsi"
            Me.fldPsi.NoDropList = False
            Me.fldPsi.OverruleAutomaticTab = False
            Me.fldPsi.Size = New System.Drawing.Size(451, 24)
            Me.fldPsi.TabIndex = 4
            Me.fldPsi.Text = "PSI"
            Me.fldPsi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldFlowFormat
            '
            Me.fldFlowFormat.CaptionWidth = 150
            Me.fldFlowFormat.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldFlowFormat.DropDownButton = False
            Me.fldFlowFormat.Field = Nothing
            Me.fldFlowFormat.Location = New System.Drawing.Point(10, 258)
            Me.fldFlowFormat.Multiline = False
            Me.fldFlowFormat.Name = "fldFlowFormat"
            Me.fldFlowFormat.Size = New System.Drawing.Size(249, 24)
            Me.fldFlowFormat.TabIndex = 1
            Me.fldFlowFormat.Text = "FlowFormat"
            Me.fldFlowFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnFlow
            '
            Me.fldReturnFlow.Alt2ndColumnFormatter = Nothing
            Me.fldReturnFlow.CaptionWidth = 150
            Me.fldReturnFlow.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnFlow.Field = Nothing
            Me.fldReturnFlow.FreeEdit = False
            Me.fldReturnFlow.Location = New System.Drawing.Point(10, 194)
            Me.fldReturnFlow.Name = "fldReturnFlow"
            Me.fldReturnFlow.NoDropList = False
            Me.fldReturnFlow.OverruleAutomaticTab = False
            Me.fldReturnFlow.Size = New System.Drawing.Size(384, 24)
            Me.fldReturnFlow.TabIndex = 4
            Me.fldReturnFlow.Text = "ReturnFlow"
            Me.fldReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnPeriod
            '
            Me.fldReturnPeriod.Alt2ndColumnFormatter = Nothing
            Me.fldReturnPeriod.CaptionWidth = 150
            Me.fldReturnPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnPeriod.Field = Nothing
            Me.fldReturnPeriod.FreeEdit = False
            Me.fldReturnPeriod.Location = New System.Drawing.Point(10, 157)
            Me.fldReturnPeriod.Name = "fldReturnPeriod"
            Me.fldReturnPeriod.NoDropList = False
            Me.fldReturnPeriod.OverruleAutomaticTab = False
            Me.fldReturnPeriod.Size = New System.Drawing.Size(384, 24)
            Me.fldReturnPeriod.TabIndex = 4
            Me.fldReturnPeriod.Text = "ReturnPeriod"
            Me.fldReturnPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlPathName
            '
            Me.pnlPathName.Controls.Add(Me.fldPathName)
            Me.pnlPathName.Controls.Add(Me.btnBrowse)
            Me.pnlPathName.Location = New System.Drawing.Point(10, 46)
            Me.pnlPathName.Name = "pnlPathName"
            Me.pnlPathName.Size = New System.Drawing.Size(499, 24)
            Me.pnlPathName.TabIndex = 6
            '
            'btnBrowse
            '
            Me.btnBrowse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnBrowse.Location = New System.Drawing.Point(464, 2)
            Me.btnBrowse.Name = "btnBrowse"
            Me.btnBrowse.Size = New System.Drawing.Size(20, 20)
            Me.btnBrowse.TabIndex = 1
            Me.btnBrowse.TabStop = False
            '
            'prgBar
            '
            Me.prgBar.ActionText = ""
            Me.prgBar.Location = New System.Drawing.Point(8, 296)
            Me.prgBar.Maximum = 100
            Me.prgBar.Minimum = 0
            Me.prgBar.Name = "prgBar"
            Me.prgBar.Size = New System.Drawing.Size(268, 19)
            Me.prgBar.TabIndex = 7
            Me.prgBar.TabStop = False
            Me.prgBar.Tag = "@"
            Me.prgBar.Value = 0
            '
            'ImportDetails
            '
            Me.ClientSize = New System.Drawing.Size(520, 432)
            Me.Name = "ImportDetails"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.PanelContents.ResumeLayout(False)
            Me.pnlPathName.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
