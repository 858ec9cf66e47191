Namespace IDEP.Views
    Partial Class ImportDefinitionDetails
        Inherits ViewX.DetailsForm

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
                Me.myFieldSet = Nothing
            End If

            If Not _unUsedFieldscols Is Nothing Then
                _unUsedFieldscols.Dispose()
                _unUsedFieldscols = Nothing
            End If
            If Not _usedFieldscols Is Nothing Then
                _usedFieldscols.Dispose()
                _usedFieldscols = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer
        Private WithEvents fldImportName As EntryControls.TextEntry
        Private WithEvents fldDescription As EntryControls.TextEntry
        Private WithEvents fldTableName As EntryControls.EnumEntry
        Private WithEvents fldReturnFlow As EntryControls.EnumEntry
        Private WithEvents fldFlowFormat As EntryControls.TextEntry
        Private WithEvents fldReturnPeriod As EntryControls.EnumEntry
        Private WithEvents fldPeriodFormat As EntryControls.TextEntry
        Private WithEvents fldImportType As EntryControls.EnumEntry
        Private WithEvents fldFileType As EntryControls.EnumEntry
        Private WithEvents grpMain As System.Windows.Forms.GroupBox
        Private WithEvents fldDelimiter As EntryControls.TextEntry
        Private WithEvents pnlFileAndDelimiter As System.Windows.Forms.Panel
        Private WithEvents fldDeclarant As EntryControls.EnumEntry
        Private WithEvents fldReplaceDuplicates As EntryControls.EnumEntry
        Private WithEvents grpFields As System.Windows.Forms.GroupBox
        Private WithEvents btnAdd As Gui.Controls.FlatButton
        Private WithEvents btnRemoveAll As Gui.Controls.FlatButton
        Private WithEvents btnRemove As Gui.Controls.FlatButton
        Private WithEvents btnAddAll As Gui.Controls.FlatButton
        Private WithEvents pnlButs As System.Windows.Forms.Panel
        Private WithEvents lblUnusedFields As System.Windows.Forms.Label
        Private WithEvents lblUserFields As System.Windows.Forms.Label
        Private WithEvents grdUsedFields As Gui.Grid.ListGrid
        Private WithEvents grdUnUsedFields As Gui.Grid.ListGrid
        Private WithEvents fldTextType As EntryControls.EnumEntry
        Private WithEvents btnDown As Gui.Controls.FlatButton
        Private WithEvents btnUp As Gui.Controls.FlatButton
        Private WithEvents fldRowsToSkip As EntryControls.NumberEntry
        Private WithEvents fldContainsPsiGC As EntryControls.EnumEntry
        Private WithEvents pnlPathName As System.Windows.Forms.Panel
        Private WithEvents fldPathName As EntryControls.TextEntry
        Private WithEvents pnlSkipRowsPsiGc As System.Windows.Forms.Panel
        Private WithEvents btnPreview As Gui.Controls.FlatButton
        Private WithEvents btnMapFields As Gui.Controls.FlatButton
        Private WithEvents lblDragDropTip As System.Windows.Forms.Label
        Friend WithEvents lblTryRowSelect As System.Windows.Forms.Label
        Friend WithEvents pnlTryRowSelect As System.Windows.Forms.Panel
        Private WithEvents btnValAllLeft As Gui.Controls.FlatButton
        Private WithEvents btnValRight As Gui.Controls.FlatButton
        Private WithEvents btnValAllRight As Gui.Controls.FlatButton
        Private WithEvents btnValLeft As Gui.Controls.FlatButton
        Friend WithEvents txtValue As System.Windows.Forms.TextBox
        Private WithEvents btnBrowse As Gui.Controls.FlatButton

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

            Me.fldImportName = New EntryControls.TextEntry
            Me.fldDescription = New EntryControls.TextEntry
            Me.fldTableName = New EntryControls.EnumEntry
            Me.fldDeclarant = New EntryControls.EnumEntry
            Me.fldReturnFlow = New EntryControls.EnumEntry
            Me.fldFlowFormat = New EntryControls.TextEntry
            Me.fldReturnPeriod = New EntryControls.EnumEntry
            Me.fldPeriodFormat = New EntryControls.TextEntry
            Me.fldImportType = New EntryControls.EnumEntry
            Me.fldFileType = New EntryControls.EnumEntry
            Me.grpMain = New System.Windows.Forms.GroupBox
            Me.btnMapFields = New Gui.Controls.FlatButton
            Me.pnlPathName = New System.Windows.Forms.Panel
            Me.fldPathName = New EntryControls.TextEntry
            Me.btnBrowse = New Gui.Controls.FlatButton
            Me.btnPreview = New Gui.Controls.FlatButton
            Me.pnlFileAndDelimiter = New System.Windows.Forms.Panel
            Me.fldTextType = New EntryControls.EnumEntry
            Me.fldDelimiter = New EntryControls.TextEntry
            Me.pnlSkipRowsPsiGc = New System.Windows.Forms.Panel
            Me.fldRowsToSkip = New EntryControls.NumberEntry
            Me.fldContainsPsiGC = New EntryControls.EnumEntry
            Me.fldReplaceDuplicates = New EntryControls.EnumEntry
            Me.grpFields = New System.Windows.Forms.GroupBox
            Me.pnlTryRowSelect = New System.Windows.Forms.Panel
            Me.txtValue = New System.Windows.Forms.TextBox
            Me.btnValRight = New Gui.Controls.FlatButton
            Me.btnValAllRight = New Gui.Controls.FlatButton
            Me.btnValLeft = New Gui.Controls.FlatButton
            Me.btnValAllLeft = New Gui.Controls.FlatButton
            Me.lblTryRowSelect = New System.Windows.Forms.Label
            Me.grdUnUsedFields = New Gui.Grid.ListGrid
            Me.grdUsedFields = New Gui.Grid.ListGrid
            Me.lblUnusedFields = New System.Windows.Forms.Label
            Me.pnlButs = New System.Windows.Forms.Panel
            Me.btnAdd = New Gui.Controls.FlatButton
            Me.btnRemoveAll = New Gui.Controls.FlatButton
            Me.btnRemove = New Gui.Controls.FlatButton
            Me.btnAddAll = New Gui.Controls.FlatButton
            Me.btnDown = New Gui.Controls.FlatButton
            Me.btnUp = New Gui.Controls.FlatButton
            Me.lblUserFields = New System.Windows.Forms.Label
            Me.lblDragDropTip = New System.Windows.Forms.Label
            Me.PanelContents.SuspendLayout()
            Me.grpMain.SuspendLayout()
            Me.pnlPathName.SuspendLayout()
            Me.pnlFileAndDelimiter.SuspendLayout()
            Me.pnlSkipRowsPsiGc.SuspendLayout()
            Me.grpFields.SuspendLayout()
            Me.pnlTryRowSelect.SuspendLayout()
            CType(Me.grdUnUsedFields, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.grdUsedFields, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.pnlButs.SuspendLayout()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Location = New System.Drawing.Point(1, 652)
            Me.GroupButtons.Size = New System.Drawing.Size(625, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(625, 57)
            '
            'PanelContents
            '
            Me.PanelContents.BackColor = System.Drawing.SystemColors.Control
            Me.PanelContents.Controls.Add(Me.grpMain)
            Me.PanelContents.Controls.Add(Me.grpFields)
            Me.PanelContents.Controls.Add(Me.lblDragDropTip)
            Me.PanelContents.Location = New System.Drawing.Point(1, 57)
            Me.PanelContents.Size = New System.Drawing.Size(625, 595)
            '
            'fldImportName
            '
            Me.fldImportName.CaptionWidth = 150
            Me.fldImportName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldImportName.DropDownButton = False
            Me.fldImportName.Field = Nothing
            Me.fldImportName.Location = New System.Drawing.Point(0, 9)
            Me.fldImportName.Multiline = False
            Me.fldImportName.Name = "fldImportName"
            Me.fldImportName.Size = New System.Drawing.Size(385, 24)
            Me.fldImportName.TabIndex = 0
            Me.fldImportName.Text = "ImportName"
            Me.fldImportName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDescription
            '
            Me.fldDescription.CaptionWidth = 150
            Me.fldDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDescription.DropDownButton = False
            Me.fldDescription.Field = Nothing
            Me.fldDescription.Location = New System.Drawing.Point(0, 32)
            Me.fldDescription.Multiline = False
            Me.fldDescription.Name = "fldDescription"
            Me.fldDescription.Size = New System.Drawing.Size(592, 24)
            Me.fldDescription.TabIndex = 1
            Me.fldDescription.Text = "Description"
            Me.fldDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldTableName
            '
            Me.fldTableName.Alt2ndColumnFormatter = Nothing
            Me.fldTableName.CaptionWidth = 150
            Me.fldTableName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldTableName.Field = Nothing
            Me.fldTableName.FreeEdit = False
            Me.fldTableName.Location = New System.Drawing.Point(0, 106)
            Me.fldTableName.Name = "fldTableName"
            Me.fldTableName.NoDropList = False
            Me.fldTableName.OverruleAutomaticTab = False
            Me.fldTableName.Size = New System.Drawing.Size(451, 24)
            Me.fldTableName.TabIndex = 3
            Me.fldTableName.Text = "ExternalName"
            Me.fldTableName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDeclarant
            '
            Me.fldDeclarant.Alt2ndColumnFormatter = Nothing
            Me.fldDeclarant.CaptionWidth = 150
            Me.fldDeclarant.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDeclarant.Field = Nothing
            Me.fldDeclarant.FreeEdit = False
            Me.fldDeclarant.Location = New System.Drawing.Point(0, 200)
            Me.fldDeclarant.Name = "fldDeclarant"
            Me.fldDeclarant.NoDropList = False
            Me.fldDeclarant.OverruleAutomaticTab = False
            Me.fldDeclarant.Size = New System.Drawing.Size(375, 24)
            Me.fldDeclarant.TabIndex = 4
            Me.fldDeclarant.Text = "Declarant"
            Me.fldDeclarant.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnFlow
            '
            Me.fldReturnFlow.Alt2ndColumnFormatter = Nothing
            Me.fldReturnFlow.CaptionWidth = 150
            Me.fldReturnFlow.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnFlow.Field = Nothing
            Me.fldReturnFlow.FreeEdit = False
            Me.fldReturnFlow.Location = New System.Drawing.Point(0, 248)
            Me.fldReturnFlow.Name = "fldReturnFlow"
            Me.fldReturnFlow.NoDropList = False
            Me.fldReturnFlow.OverruleAutomaticTab = False
            Me.fldReturnFlow.Size = New System.Drawing.Size(375, 24)
            Me.fldReturnFlow.TabIndex = 6
            Me.fldReturnFlow.Text = "ReturnFlow"
            Me.fldReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldFlowFormat
            '
            Me.fldFlowFormat.CaptionWidth = 150
            Me.fldFlowFormat.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.fldFlowFormat.DropDownButton = False
            Me.fldFlowFormat.Field = Nothing
            Me.fldFlowFormat.Location = New System.Drawing.Point(344, 248)
            Me.fldFlowFormat.Multiline = False
            Me.fldFlowFormat.Name = "fldFlowFormat"
            Me.fldFlowFormat.Size = New System.Drawing.Size(250, 24)
            Me.fldFlowFormat.TabIndex = 6
            Me.fldFlowFormat.Text = "FlowFormat"
            Me.fldFlowFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReturnPeriod
            '
            Me.fldReturnPeriod.Alt2ndColumnFormatter = Nothing
            Me.fldReturnPeriod.CaptionWidth = 150
            Me.fldReturnPeriod.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReturnPeriod.Field = Nothing
            Me.fldReturnPeriod.FreeEdit = False
            Me.fldReturnPeriod.Location = New System.Drawing.Point(0, 224)
            Me.fldReturnPeriod.Name = "fldReturnPeriod"
            Me.fldReturnPeriod.NoDropList = False
            Me.fldReturnPeriod.OverruleAutomaticTab = False
            Me.fldReturnPeriod.Size = New System.Drawing.Size(375, 24)
            Me.fldReturnPeriod.TabIndex = 9
            Me.fldReturnPeriod.Text = "ReturnPeriod"
            Me.fldReturnPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldPeriodFormat
            '
            Me.fldPeriodFormat.CaptionWidth = 150
            Me.fldPeriodFormat.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            Me.fldPeriodFormat.DropDownButton = False
            Me.fldPeriodFormat.Field = Nothing
            Me.fldPeriodFormat.Location = New System.Drawing.Point(344, 224)
            Me.fldPeriodFormat.Multiline = False
            Me.fldPeriodFormat.Name = "fldPeriodFormat"
            Me.fldPeriodFormat.Size = New System.Drawing.Size(250, 24)
            Me.fldPeriodFormat.TabIndex = 7
            Me.fldPeriodFormat.Text = "PeriodFormat"
            Me.fldPeriodFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldImportType
            '
            Me.fldImportType.Alt2ndColumnFormatter = Nothing
            Me.fldImportType.CaptionWidth = 150
            Me.fldImportType.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldImportType.Field = Nothing
            Me.fldImportType.FreeEdit = False
            Me.fldImportType.Location = New System.Drawing.Point(0, 58)
            Me.fldImportType.Name = "fldImportType"
            Me.fldImportType.NoDropList = False
            Me.fldImportType.OverruleAutomaticTab = False
            Me.fldImportType.Size = New System.Drawing.Size(592, 24)
            Me.fldImportType.TabIndex = 2
            Me.fldImportType.Text = "ImportType"
            Me.fldImportType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldFileType
            '
            Me.fldFileType.Alt2ndColumnFormatter = Nothing
            Me.fldFileType.CaptionWidth = 150
            Me.fldFileType.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldFileType.Field = Nothing
            Me.fldFileType.FreeEdit = False
            Me.fldFileType.Location = New System.Drawing.Point(0, 0)
            Me.fldFileType.Name = "fldFileType"
            Me.fldFileType.NoDropList = False
            Me.fldFileType.OverruleAutomaticTab = False
            Me.fldFileType.Size = New System.Drawing.Size(328, 24)
            Me.fldFileType.TabIndex = 0
            Me.fldFileType.Text = "ExternalFormat"
            Me.fldFileType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'grpMain
            '
            Me.grpMain.Controls.Add(Me.fldImportName)
            Me.grpMain.Controls.Add(Me.fldDescription)
            Me.grpMain.Controls.Add(Me.btnMapFields)
            Me.grpMain.Controls.Add(Me.fldImportType)
            Me.grpMain.Controls.Add(Me.pnlPathName)
            Me.grpMain.Controls.Add(Me.fldTableName)
            Me.grpMain.Controls.Add(Me.pnlFileAndDelimiter)
            Me.grpMain.Controls.Add(Me.pnlSkipRowsPsiGc)
            Me.grpMain.Controls.Add(Me.fldDeclarant)
            Me.grpMain.Controls.Add(Me.fldReturnPeriod)
            Me.grpMain.Controls.Add(Me.fldReturnFlow)
            Me.grpMain.Controls.Add(Me.fldPeriodFormat)
            Me.grpMain.Controls.Add(Me.fldFlowFormat)
            Me.grpMain.Controls.Add(Me.fldReplaceDuplicates)
            Me.grpMain.Location = New System.Drawing.Point(0, 0)
            Me.grpMain.Name = "grpMain"
            Me.grpMain.Size = New System.Drawing.Size(622, 328)
            Me.grpMain.TabIndex = 14
            Me.grpMain.TabStop = False
            '
            'btnMapFields
            '
            Me.btnMapFields.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnMapFields.Location = New System.Drawing.Point(499, 106)
            Me.btnMapFields.Name = "btnMapFields"
            Me.btnMapFields.Size = New System.Drawing.Size(96, 20)
            Me.btnMapFields.TabIndex = 1
            Me.btnMapFields.TabStop = False
            Me.btnMapFields.Text = "MapFields"
            Me.btnMapFields.Visible = False
            '
            'pnlPathName
            '
            Me.pnlPathName.AllowDrop = True
            Me.pnlPathName.Controls.Add(Me.fldPathName)
            Me.pnlPathName.Controls.Add(Me.btnBrowse)
            Me.pnlPathName.Controls.Add(Me.btnPreview)
            Me.pnlPathName.Location = New System.Drawing.Point(0, 80)
            Me.pnlPathName.Name = "pnlPathName"
            Me.pnlPathName.Size = New System.Drawing.Size(600, 24)
            Me.pnlPathName.TabIndex = 18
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
            Me.fldPathName.Size = New System.Drawing.Size(470, 24)
            Me.fldPathName.TabIndex = 0
            Me.fldPathName.Text = "PathName"
            Me.fldPathName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'btnBrowse
            '
            Me.btnBrowse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnBrowse.Location = New System.Drawing.Point(473, 0)
            Me.btnBrowse.Name = "btnBrowse"
            Me.btnBrowse.Size = New System.Drawing.Size(20, 20)
            Me.btnBrowse.TabIndex = 1
            Me.btnBrowse.TabStop = False
            '
            'btnPreview
            '
            Me.btnPreview.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnPreview.Location = New System.Drawing.Point(496, 2)
            Me.btnPreview.Name = "btnPreview"
            Me.btnPreview.Size = New System.Drawing.Size(96, 20)
            Me.btnPreview.TabIndex = 1
            Me.btnPreview.TabStop = False
            Me.btnPreview.Text = "Preview"
            '
            'pnlFileAndDelimiter
            '
            Me.pnlFileAndDelimiter.Controls.Add(Me.fldFileType)
            Me.pnlFileAndDelimiter.Controls.Add(Me.fldTextType)
            Me.pnlFileAndDelimiter.Controls.Add(Me.fldDelimiter)
            Me.pnlFileAndDelimiter.Location = New System.Drawing.Point(0, 136)
            Me.pnlFileAndDelimiter.Name = "pnlFileAndDelimiter"
            Me.pnlFileAndDelimiter.Size = New System.Drawing.Size(592, 24)
            Me.pnlFileAndDelimiter.TabIndex = 14
            '
            'fldTextType
            '
            Me.fldTextType.Alt2ndColumnFormatter = Nothing
            Me.fldTextType.CaptionWidth = 1
            Me.fldTextType.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldTextType.Field = Nothing
            Me.fldTextType.FreeEdit = False
            Me.fldTextType.Location = New System.Drawing.Point(344, 0)
            Me.fldTextType.Name = "fldTextType"
            Me.fldTextType.NoDropList = False
            Me.fldTextType.OverruleAutomaticTab = False
            Me.fldTextType.Size = New System.Drawing.Size(128, 24)
            Me.fldTextType.TabIndex = 1
            Me.fldTextType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldDelimiter
            '
            Me.fldDelimiter.CaptionWidth = 1
            Me.fldDelimiter.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldDelimiter.DropDownButton = False
            Me.fldDelimiter.Field = Nothing
            Me.fldDelimiter.Location = New System.Drawing.Point(480, 0)
            Me.fldDelimiter.Multiline = False
            Me.fldDelimiter.Name = "fldDelimiter"
            Me.fldDelimiter.Size = New System.Drawing.Size(24, 24)
            Me.fldDelimiter.TabIndex = 2
            Me.fldDelimiter.Tag = "$skip"
            Me.fldDelimiter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlSkipRowsPsiGc
            '
            Me.pnlSkipRowsPsiGc.Controls.Add(Me.fldRowsToSkip)
            Me.pnlSkipRowsPsiGc.Controls.Add(Me.fldContainsPsiGC)
            Me.pnlSkipRowsPsiGc.Location = New System.Drawing.Point(0, 168)
            Me.pnlSkipRowsPsiGc.Name = "pnlSkipRowsPsiGc"
            Me.pnlSkipRowsPsiGc.Size = New System.Drawing.Size(592, 24)
            Me.pnlSkipRowsPsiGc.TabIndex = 17
            '
            'fldRowsToSkip
            '
            Me.fldRowsToSkip.CaptionWidth = 200
            Me.fldRowsToSkip.DropDownButton = False
            Me.fldRowsToSkip.Field = Nothing
            Me.fldRowsToSkip.Location = New System.Drawing.Point(0, 0)
            Me.fldRowsToSkip.Name = "fldRowsToSkip"
            Me.fldRowsToSkip.Size = New System.Drawing.Size(224, 24)
            Me.fldRowsToSkip.TabIndex = 0
            Me.fldRowsToSkip.Text = "RowsToSkip"
            Me.fldRowsToSkip.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldContainsPsiGC
            '
            Me.fldContainsPsiGC.Alt2ndColumnFormatter = Nothing
            Me.fldContainsPsiGC.CaptionWidth = 100
            Me.fldContainsPsiGC.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldContainsPsiGC.Field = Nothing
            Me.fldContainsPsiGC.FreeEdit = False
            Me.fldContainsPsiGC.Location = New System.Drawing.Point(270, 0)
            Me.fldContainsPsiGC.Name = "fldContainsPsiGC"
            Me.fldContainsPsiGC.NoDropList = False
            Me.fldContainsPsiGC.OverruleAutomaticTab = False
            Me.fldContainsPsiGC.Size = New System.Drawing.Size(228, 24)
            Me.fldContainsPsiGC.TabIndex = 1
            Me.fldContainsPsiGC.Text = "ImportGoodsCode"
            Me.fldContainsPsiGC.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'fldReplaceDuplicates
            '
            Me.fldReplaceDuplicates.Alt2ndColumnFormatter = Nothing
            Me.fldReplaceDuplicates.CaptionWidth = 150
            Me.fldReplaceDuplicates.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
            Me.fldReplaceDuplicates.Field = Nothing
            Me.fldReplaceDuplicates.FreeEdit = False
            Me.fldReplaceDuplicates.Location = New System.Drawing.Point(0, 272)
            Me.fldReplaceDuplicates.Name = "fldReplaceDuplicates"
            Me.fldReplaceDuplicates.NoDropList = False
            Me.fldReplaceDuplicates.OverruleAutomaticTab = False
            Me.fldReplaceDuplicates.Size = New System.Drawing.Size(226, 24)
            Me.fldReplaceDuplicates.TabIndex = 15
            Me.fldReplaceDuplicates.Text = "ReplaceCorrectDuplicates"
            Me.fldReplaceDuplicates.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'grpFields
            '
            Me.grpFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
            Me.grpFields.BackColor = System.Drawing.SystemColors.Control
            Me.grpFields.Controls.Add(Me.pnlTryRowSelect)
            Me.grpFields.Controls.Add(Me.lblTryRowSelect)
            Me.grpFields.Controls.Add(Me.grdUnUsedFields)
            Me.grpFields.Controls.Add(Me.grdUsedFields)
            Me.grpFields.Controls.Add(Me.lblUnusedFields)
            Me.grpFields.Controls.Add(Me.pnlButs)
            Me.grpFields.Controls.Add(Me.lblUserFields)
            Me.grpFields.Location = New System.Drawing.Point(0, 330)
            Me.grpFields.MinimumSize = New System.Drawing.Size(600, 100)
            Me.grpFields.Name = "grpFields"
            Me.grpFields.Size = New System.Drawing.Size(622, 236)
            Me.grpFields.TabIndex = 15
            Me.grpFields.TabStop = False
            '
            'pnlTryRowSelect
            '
            Me.pnlTryRowSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.pnlTryRowSelect.Controls.Add(Me.txtValue)
            Me.pnlTryRowSelect.Controls.Add(Me.btnValRight)
            Me.pnlTryRowSelect.Controls.Add(Me.btnValAllRight)
            Me.pnlTryRowSelect.Controls.Add(Me.btnValLeft)
            Me.pnlTryRowSelect.Controls.Add(Me.btnValAllLeft)
            Me.pnlTryRowSelect.Location = New System.Drawing.Point(482, 10)
            Me.pnlTryRowSelect.Name = "pnlTryRowSelect"
            Me.pnlTryRowSelect.Size = New System.Drawing.Size(140, 17)
            Me.pnlTryRowSelect.TabIndex = 23
            Me.pnlTryRowSelect.Visible = False
            '
            'txtValue
            '
            Me.txtValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.txtValue.Location = New System.Drawing.Point(33, 1)
            Me.txtValue.Name = "txtValue"
            Me.txtValue.Size = New System.Drawing.Size(72, 15)
            Me.txtValue.TabIndex = 2
            Me.txtValue.Tag = "$Skip"
            Me.txtValue.Text = "1"
            Me.txtValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
            '
            'btnValRight
            '
            Me.btnValRight.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnValRight.BackColor = System.Drawing.SystemColors.Control
            Me.btnValRight.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnValRight.Location = New System.Drawing.Point(107, 0)
            Me.btnValRight.Margin = New System.Windows.Forms.Padding(0)
            Me.btnValRight.Name = "btnValRight"
            Me.btnValRight.Size = New System.Drawing.Size(17, 17)
            Me.btnValRight.TabIndex = 1
            Me.btnValRight.Tag = "$Skip"
            Me.btnValRight.UseVisualStyleBackColor = False
            '
            'btnValAllRight
            '
            Me.btnValAllRight.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnValAllRight.BackColor = System.Drawing.SystemColors.Control
            Me.btnValAllRight.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnValAllRight.Location = New System.Drawing.Point(123, 0)
            Me.btnValAllRight.Margin = New System.Windows.Forms.Padding(0)
            Me.btnValAllRight.Name = "btnValAllRight"
            Me.btnValAllRight.Size = New System.Drawing.Size(17, 17)
            Me.btnValAllRight.TabIndex = 1
            Me.btnValAllRight.Tag = "$Skip"
            Me.btnValAllRight.UseVisualStyleBackColor = False
            '
            'btnValLeft
            '
            Me.btnValLeft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.btnValLeft.BackColor = System.Drawing.SystemColors.Control
            Me.btnValLeft.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnValLeft.Location = New System.Drawing.Point(16, 0)
            Me.btnValLeft.Margin = New System.Windows.Forms.Padding(0)
            Me.btnValLeft.Name = "btnValLeft"
            Me.btnValLeft.Size = New System.Drawing.Size(17, 17)
            Me.btnValLeft.TabIndex = 1
            Me.btnValLeft.Tag = "$Skip"
            Me.btnValLeft.UseVisualStyleBackColor = False
            '
            'btnValAllLeft
            '
            Me.btnValAllLeft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.btnValAllLeft.BackColor = System.Drawing.SystemColors.Control
            Me.btnValAllLeft.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnValAllLeft.Location = New System.Drawing.Point(0, 0)
            Me.btnValAllLeft.Margin = New System.Windows.Forms.Padding(0)
            Me.btnValAllLeft.Name = "btnValAllLeft"
            Me.btnValAllLeft.Size = New System.Drawing.Size(17, 17)
            Me.btnValAllLeft.TabIndex = 1
            Me.btnValAllLeft.Tag = "$Skip"
            Me.btnValAllLeft.UseVisualStyleBackColor = False
            '
            'lblTryRowSelect
            '
            Me.lblTryRowSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblTryRowSelect.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblTryRowSelect.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.lblTryRowSelect.Location = New System.Drawing.Point(341, 8)
            Me.lblTryRowSelect.Name = "lblTryRowSelect"
            Me.lblTryRowSelect.Size = New System.Drawing.Size(97, 15)
            Me.lblTryRowSelect.TabIndex = 22
            Me.lblTryRowSelect.Text = "TryRowSelect"
            Me.lblTryRowSelect.Visible = False
            '
            'grdUnUsedFields
            '
            Me.grdUnUsedFields.AllowDrop = True
            Me.grdUnUsedFields.AllowNavigation = False
            Me.grdUnUsedFields.AlternatingBackColor = System.Drawing.Color.LightGray
            Me.grdUnUsedFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.grdUnUsedFields.BackColor = System.Drawing.Color.Gainsboro
            Me.grdUnUsedFields.BackgroundColor = System.Drawing.Color.Silver
            Me.grdUnUsedFields.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.grdUnUsedFields.CaptionBackColor = System.Drawing.Color.LightSteelBlue
            Me.grdUnUsedFields.CaptionForeColor = System.Drawing.Color.SteelBlue
            Me.grdUnUsedFields.CaptionVisible = False
            Me.grdUnUsedFields.DataMember = ""
            Me.grdUnUsedFields.FlatMode = True
            Me.grdUnUsedFields.Font = New System.Drawing.Font("Tahoma", 8.0!)
            Me.grdUnUsedFields.ForeColor = System.Drawing.Color.Black
            Me.grdUnUsedFields.GridLineColor = System.Drawing.Color.DimGray
            Me.grdUnUsedFields.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
            Me.grdUnUsedFields.HeaderBackColor = System.Drawing.Color.DarkGray
            Me.grdUnUsedFields.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
            Me.grdUnUsedFields.HeaderForeColor = System.Drawing.SystemColors.WindowText
            Me.grdUnUsedFields.LinkColor = System.Drawing.Color.SteelBlue
            Me.grdUnUsedFields.Location = New System.Drawing.Point(8, 28)
            Me.grdUnUsedFields.Name = "grdUnUsedFields"
            Me.grdUnUsedFields.ParentRowsBackColor = System.Drawing.Color.DarkGray
            Me.grdUnUsedFields.ParentRowsForeColor = System.Drawing.Color.Black
            Me.grdUnUsedFields.ReadOnly = True
            Me.grdUnUsedFields.RowHeaderWidth = 12
            Me.grdUnUsedFields.SelectionBackColor = System.Drawing.Color.CadetBlue
            Me.grdUnUsedFields.SelectionForeColor = System.Drawing.Color.White
            Me.grdUnUsedFields.SingleSelectionMode = False
            Me.grdUnUsedFields.Size = New System.Drawing.Size(200, 202)
            Me.grdUnUsedFields.SortField = ""
            Me.grdUnUsedFields.TabIndex = 0
            '
            'grdUsedFields
            '
            Me.grdUsedFields.AllowDrop = True
            Me.grdUsedFields.AllowNavigation = False
            Me.grdUsedFields.AlternatingBackColor = System.Drawing.Color.LightGray
            Me.grdUsedFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.grdUsedFields.BackColor = System.Drawing.Color.Gainsboro
            Me.grdUsedFields.BackgroundColor = System.Drawing.Color.Silver
            Me.grdUsedFields.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.grdUsedFields.CaptionBackColor = System.Drawing.Color.LightSteelBlue
            Me.grdUsedFields.CaptionForeColor = System.Drawing.Color.SteelBlue
            Me.grdUsedFields.CaptionVisible = False
            Me.grdUsedFields.DataMember = ""
            Me.grdUsedFields.FlatMode = True
            Me.grdUsedFields.Font = New System.Drawing.Font("Tahoma", 8.0!)
            Me.grdUsedFields.ForeColor = System.Drawing.Color.Black
            Me.grdUsedFields.GridLineColor = System.Drawing.Color.DimGray
            Me.grdUsedFields.GridLineStyle = System.Windows.Forms.DataGridLineStyle.None
            Me.grdUsedFields.HeaderBackColor = System.Drawing.Color.DarkGray
            Me.grdUsedFields.HeaderFont = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
            Me.grdUsedFields.HeaderForeColor = System.Drawing.SystemColors.WindowText
            Me.grdUsedFields.LinkColor = System.Drawing.Color.SteelBlue
            Me.grdUsedFields.Location = New System.Drawing.Point(245, 28)
            Me.grdUsedFields.Name = "grdUsedFields"
            Me.grdUsedFields.ParentRowsBackColor = System.Drawing.Color.DarkGray
            Me.grdUsedFields.ParentRowsForeColor = System.Drawing.Color.Black
            Me.grdUsedFields.ReadOnly = True
            Me.grdUsedFields.RowHeaderWidth = 12
            Me.grdUsedFields.SelectionBackColor = System.Drawing.Color.CadetBlue
            Me.grdUsedFields.SelectionForeColor = System.Drawing.Color.White
            Me.grdUsedFields.SingleSelectionMode = False
            Me.grdUsedFields.Size = New System.Drawing.Size(361, 202)
            Me.grdUsedFields.SortField = ""
            Me.grdUsedFields.TabIndex = 2
            '
            'lblUnusedFields
            '
            Me.lblUnusedFields.Location = New System.Drawing.Point(8, 8)
            Me.lblUnusedFields.Name = "lblUnusedFields"
            Me.lblUnusedFields.Size = New System.Drawing.Size(144, 19)
            Me.lblUnusedFields.TabIndex = 20
            Me.lblUnusedFields.Text = "UnusedFields"
            '
            'pnlButs
            '
            Me.pnlButs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.pnlButs.Controls.Add(Me.btnAdd)
            Me.pnlButs.Controls.Add(Me.btnRemoveAll)
            Me.pnlButs.Controls.Add(Me.btnRemove)
            Me.pnlButs.Controls.Add(Me.btnAddAll)
            Me.pnlButs.Controls.Add(Me.btnDown)
            Me.pnlButs.Controls.Add(Me.btnUp)
            Me.pnlButs.Location = New System.Drawing.Point(208, 28)
            Me.pnlButs.Name = "pnlButs"
            Me.pnlButs.Size = New System.Drawing.Size(45, 202)
            Me.pnlButs.TabIndex = 1
            '
            'btnAdd
            '
            Me.btnAdd.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnAdd.Location = New System.Drawing.Point(8, 56)
            Me.btnAdd.Name = "btnAdd"
            Me.btnAdd.Size = New System.Drawing.Size(20, 20)
            Me.btnAdd.TabIndex = 1
            Me.btnAdd.Tag = "$Skip"
            '
            'btnRemoveAll
            '
            Me.btnRemoveAll.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnRemoveAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnRemoveAll.Location = New System.Drawing.Point(8, 104)
            Me.btnRemoveAll.Name = "btnRemoveAll"
            Me.btnRemoveAll.Size = New System.Drawing.Size(20, 20)
            Me.btnRemoveAll.TabIndex = 3
            Me.btnRemoveAll.Tag = "$Skip"
            '
            'btnRemove
            '
            Me.btnRemove.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnRemove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnRemove.Location = New System.Drawing.Point(8, 128)
            Me.btnRemove.Name = "btnRemove"
            Me.btnRemove.Size = New System.Drawing.Size(20, 20)
            Me.btnRemove.TabIndex = 4
            Me.btnRemove.Tag = "$Skip"
            '
            'btnAddAll
            '
            Me.btnAddAll.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnAddAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnAddAll.Location = New System.Drawing.Point(8, 80)
            Me.btnAddAll.Name = "btnAddAll"
            Me.btnAddAll.Size = New System.Drawing.Size(20, 20)
            Me.btnAddAll.TabIndex = 2
            Me.btnAddAll.Tag = "$Skip"
            '
            'btnDown
            '
            Me.btnDown.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnDown.Location = New System.Drawing.Point(8, 152)
            Me.btnDown.Name = "btnDown"
            Me.btnDown.Size = New System.Drawing.Size(20, 20)
            Me.btnDown.TabIndex = 5
            Me.btnDown.Tag = "$Skip"
            '
            'btnUp
            '
            Me.btnUp.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.btnUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnUp.Location = New System.Drawing.Point(8, 32)
            Me.btnUp.Name = "btnUp"
            Me.btnUp.Size = New System.Drawing.Size(20, 20)
            Me.btnUp.TabIndex = 0
            Me.btnUp.Tag = "$Skip"
            '
            'lblUserFields
            '
            Me.lblUserFields.Location = New System.Drawing.Point(248, 8)
            Me.lblUserFields.Name = "lblUserFields"
            Me.lblUserFields.Size = New System.Drawing.Size(144, 19)
            Me.lblUserFields.TabIndex = 20
            Me.lblUserFields.Text = "UsedFields"
            '
            'lblDragDropTip
            '
            Me.lblDragDropTip.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblDragDropTip.ForeColor = System.Drawing.SystemColors.Control
            Me.lblDragDropTip.Location = New System.Drawing.Point(11, 569)
            Me.lblDragDropTip.Name = "lblDragDropTip"
            Me.lblDragDropTip.Size = New System.Drawing.Size(595, 21)
            Me.lblDragDropTip.TabIndex = 17
            Me.lblDragDropTip.Text = "DragDropTip"
            Me.lblDragDropTip.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'ImportDefinitionDetails
            '
            Me.ClientSize = New System.Drawing.Size(627, 704)
            Me.Name = "ImportDefinitionDetails"
            Me.PanelContents.ResumeLayout(False)
            Me.grpMain.ResumeLayout(False)
            Me.pnlPathName.ResumeLayout(False)
            Me.pnlFileAndDelimiter.ResumeLayout(False)
            Me.pnlSkipRowsPsiGc.ResumeLayout(False)
            Me.grpFields.ResumeLayout(False)
            Me.pnlTryRowSelect.ResumeLayout(False)
            Me.pnlTryRowSelect.PerformLayout()
            CType(Me.grdUnUsedFields, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.grdUsedFields, System.ComponentModel.ISupportInitialize).EndInit()
            Me.pnlButs.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
