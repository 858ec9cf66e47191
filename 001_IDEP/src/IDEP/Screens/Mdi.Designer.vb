Namespace IDEP.Screens
    Partial Class Mdi
        Inherits System.Windows.Forms.Form

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If

                'PROGRESSBAR===========================================================================
                If Not _progressBarProvider Is Nothing Then _
                   CType(_progressBarProvider, IDisposable).Dispose()
                _progressBarProvider = Nothing

                If Not _progressBar Is Nothing Then _
                   CType(_progressBar, IDisposable).Dispose()
                _progressBar = Nothing

                If Not _cn8Completer Is Nothing Then
                    CType(_cn8Completer, IDisposable).Dispose()
                    _cn8Completer = Nothing
                End If

                If Not _latestInfo Is Nothing Then
                    CType(_latestInfo, IDisposable).Dispose()
                    _latestInfo = Nothing
                End If
            End If
            MyBase.Dispose(disposing)

        End Sub

        ' Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Private WithEvents mnuMain As System.Windows.Forms.MainMenu
        Private WithEvents tbTools As System.Windows.Forms.ToolBar
        Private WithEvents mnuFile As MenuHandling.MenuItem
        Private WithEvents imList As System.Windows.Forms.ImageList
        Private WithEvents tbContext As System.Windows.Forms.ToolBar
        Private WithEvents dummy1 As System.Windows.Forms.ToolBarButton
        Private WithEvents dummy2 As System.Windows.Forms.ToolBarButton
        Private WithEvents mnuPsiLists As MenuHandling.MenuItem
        Private WithEvents mnuParties As MenuHandling.MenuItem
        Private WithEvents mnuSystem As MenuHandling.MenuItem
        Private WithEvents mnuMaintenance As MenuHandling.MenuItem
        Private WithEvents mnuCN8 As MenuHandling.MenuItem
        Private WithEvents mnuWindow As MenuHandling.MenuItem
        Private WithEvents mnuHelp As MenuHandling.MenuItem
        Private WithEvents sbStatus As System.Windows.Forms.StatusBar
        Private WithEvents pnlText As System.Windows.Forms.StatusBarPanel
        Private WithEvents pnlUserInfo As System.Windows.Forms.StatusBarPanel
        Private WithEvents pnlProgress As System.Windows.Forms.StatusBarPanel
        Private WithEvents pnlButton As System.Windows.Forms.StatusBarPanel
        Private WithEvents nicIcon As System.Windows.Forms.NotifyIcon

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Mdi))
            Me.sbStatus = New System.Windows.Forms.StatusBar()
            Me.pnlButton = New System.Windows.Forms.StatusBarPanel()
            Me.pnlText = New System.Windows.Forms.StatusBarPanel()
            Me.pnlProgress = New System.Windows.Forms.StatusBarPanel()
            Me.pnlUserInfo = New System.Windows.Forms.StatusBarPanel()
            Me.tbTools = New System.Windows.Forms.ToolBar()
            Me.dummy2 = New System.Windows.Forms.ToolBarButton()
            Me.imList = New System.Windows.Forms.ImageList(Me.components)
            Me.tbContext = New System.Windows.Forms.ToolBar()
            Me.dummy1 = New System.Windows.Forms.ToolBarButton()
            Me.nicIcon = New System.Windows.Forms.NotifyIcon(Me.components)
            Me.mnuMain = New System.Windows.Forms.MainMenu(Me.components)
            Me.mnuFile = New MenuHandling.MenuItem()
            Me.mnuPsiLists = New MenuHandling.MenuItem()
            Me.mnuParties = New MenuHandling.MenuItem()
            Me.mnuSystem = New MenuHandling.MenuItem()
            Me.mnuMaintenance = New MenuHandling.MenuItem()
            Me.mnuCN8 = New MenuHandling.MenuItem()
            Me.mnuWindow = New MenuHandling.MenuItem()
            Me.mnuHelp = New MenuHandling.MenuItem()
            CType(Me.pnlButton, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.pnlText, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.pnlProgress, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.pnlUserInfo, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'sbStatus
            '
            Me.sbStatus.Location = New System.Drawing.Point(0, 504)
            Me.sbStatus.Name = "sbStatus"
            Me.sbStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.pnlButton, Me.pnlText, Me.pnlProgress, Me.pnlUserInfo})
            Me.sbStatus.ShowPanels = True
            Me.sbStatus.Size = New System.Drawing.Size(824, 22)
            Me.sbStatus.TabIndex = 1
            '
            'pnlButton
            '
            Me.pnlButton.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
            Me.pnlButton.Name = "pnlButton"
            '
            'pnlText
            '
            Me.pnlText.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.Raised
            Me.pnlText.MinWidth = 280
            Me.pnlText.Name = "pnlText"
            Me.pnlText.Width = 280
            '
            'pnlProgress
            '
            Me.pnlProgress.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.Raised
            Me.pnlProgress.MinWidth = 200
            Me.pnlProgress.Name = "pnlProgress"
            Me.pnlProgress.Width = 200
            '
            'pnlUserInfo
            '
            Me.pnlUserInfo.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
            Me.pnlUserInfo.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.Raised
            Me.pnlUserInfo.MinWidth = 50
            Me.pnlUserInfo.Name = "pnlUserInfo"
            Me.pnlUserInfo.Width = 50
            '
            'tbTools
            '
            Me.tbTools.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
            Me.tbTools.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.dummy2})
            Me.tbTools.DropDownArrows = True
            Me.tbTools.ImageList = Me.imList
            Me.tbTools.Location = New System.Drawing.Point(0, 0)
            Me.tbTools.Name = "tbTools"
            Me.tbTools.ShowToolTips = True
            Me.tbTools.Size = New System.Drawing.Size(824, 28)
            Me.tbTools.TabIndex = 2
            '
            'dummy2
            '
            Me.dummy2.Name = "dummy2"
            '
            'imList
            '
            Me.imList.ImageStream = CType(resources.GetObject("imList.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.imList.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
            Me.imList.Images.SetKeyName(0, "")
            Me.imList.Images.SetKeyName(1, "")
            Me.imList.Images.SetKeyName(2, "")
            Me.imList.Images.SetKeyName(3, "")
            Me.imList.Images.SetKeyName(4, "")
            Me.imList.Images.SetKeyName(5, "")
            Me.imList.Images.SetKeyName(6, "")
            Me.imList.Images.SetKeyName(7, "")
            Me.imList.Images.SetKeyName(8, "")
            Me.imList.Images.SetKeyName(9, "")
            Me.imList.Images.SetKeyName(10, "")
            Me.imList.Images.SetKeyName(11, "")
            Me.imList.Images.SetKeyName(12, "")
            Me.imList.Images.SetKeyName(13, "")
            Me.imList.Images.SetKeyName(14, "")
            Me.imList.Images.SetKeyName(15, "")
            Me.imList.Images.SetKeyName(16, "")
            Me.imList.Images.SetKeyName(17, "")
            Me.imList.Images.SetKeyName(18, "")
            Me.imList.Images.SetKeyName(19, "")
            Me.imList.Images.SetKeyName(20, "")
            Me.imList.Images.SetKeyName(21, "")
            Me.imList.Images.SetKeyName(22, "")
            Me.imList.Images.SetKeyName(23, "")
            Me.imList.Images.SetKeyName(24, "")
            Me.imList.Images.SetKeyName(25, "")
            Me.imList.Images.SetKeyName(26, "")
            Me.imList.Images.SetKeyName(27, "")
            Me.imList.Images.SetKeyName(28, "")
            Me.imList.Images.SetKeyName(29, "")
            Me.imList.Images.SetKeyName(30, "")
            Me.imList.Images.SetKeyName(31, "")
            Me.imList.Images.SetKeyName(32, "")
            Me.imList.Images.SetKeyName(33, "")
            Me.imList.Images.SetKeyName(34, "")
            Me.imList.Images.SetKeyName(35, "")
            Me.imList.Images.SetKeyName(36, "")
            Me.imList.Images.SetKeyName(37, "")
            Me.imList.Images.SetKeyName(38, "")
            Me.imList.Images.SetKeyName(39, "")
            Me.imList.Images.SetKeyName(40, "")
            Me.imList.Images.SetKeyName(41, "")
            Me.imList.Images.SetKeyName(42, "")
            Me.imList.Images.SetKeyName(43, "")
            Me.imList.Images.SetKeyName(44, "")
            Me.imList.Images.SetKeyName(45, "")
            Me.imList.Images.SetKeyName(46, "")
            Me.imList.Images.SetKeyName(47, "")
            Me.imList.Images.SetKeyName(48, "")
            Me.imList.Images.SetKeyName(49, "")
            Me.imList.Images.SetKeyName(50, "")
            Me.imList.Images.SetKeyName(51, "")
            Me.imList.Images.SetKeyName(52, "")
            Me.imList.Images.SetKeyName(53, "")
            Me.imList.Images.SetKeyName(54, "")
            Me.imList.Images.SetKeyName(55, "")
            Me.imList.Images.SetKeyName(56, "")
            Me.imList.Images.SetKeyName(57, "")
            Me.imList.Images.SetKeyName(58, "")
            Me.imList.Images.SetKeyName(59, "")
            Me.imList.Images.SetKeyName(60, "")
            Me.imList.Images.SetKeyName(61, "")
            Me.imList.Images.SetKeyName(62, "")
            Me.imList.Images.SetKeyName(63, "")
            Me.imList.Images.SetKeyName(64, "")
            Me.imList.Images.SetKeyName(65, "")
            Me.imList.Images.SetKeyName(66, "")
            Me.imList.Images.SetKeyName(67, "")
            Me.imList.Images.SetKeyName(68, "")
            Me.imList.Images.SetKeyName(69, "")
            Me.imList.Images.SetKeyName(70, "")
            Me.imList.Images.SetKeyName(71, "")
            Me.imList.Images.SetKeyName(72, "")
            Me.imList.Images.SetKeyName(73, "")
            Me.imList.Images.SetKeyName(74, "")
            Me.imList.Images.SetKeyName(75, "")
            Me.imList.Images.SetKeyName(76, "")
            Me.imList.Images.SetKeyName(77, "uiLanguage.bmp")
            Me.imList.Images.SetKeyName(78, "pdf.bmp")
            Me.imList.Images.SetKeyName(79, "page_white_excel.gif")
            Me.imList.Images.SetKeyName(80, "multiImport2.bmp")
            Me.imList.Images.SetKeyName(81, "AddAndImport.bmp")
            Me.imList.Images.SetKeyName(82, "ImportPartnerVats.bmp")
            Me.imList.Images.SetKeyName(83, "ImportPSIGoodsCodes.bmp")
            Me.imList.Images.SetKeyName(84, "ImportEchangeRates.bmp")
            '
            'tbContext
            '
            Me.tbContext.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
            Me.tbContext.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.dummy1})
            Me.tbContext.Dock = System.Windows.Forms.DockStyle.Left
            Me.tbContext.DropDownArrows = True
            Me.tbContext.ImageList = Me.imList
            Me.tbContext.Location = New System.Drawing.Point(0, 28)
            Me.tbContext.Name = "tbContext"
            Me.tbContext.ShowToolTips = True
            Me.tbContext.Size = New System.Drawing.Size(24, 476)
            Me.tbContext.TabIndex = 6
            '
            'dummy1
            '
            Me.dummy1.Name = "dummy1"
            '
            'nicIcon
            '
            Me.nicIcon.Text = "IDEP"
            Me.nicIcon.Visible = True
            '
            'mnuMain
            '
            Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuPsiLists, Me.mnuParties, Me.mnuSystem, Me.mnuMaintenance, Me.mnuCN8, Me.mnuWindow, Me.mnuHelp})
            '
            'mnuFile
            '
            Me.mnuFile.Callback = Nothing
            Me.mnuFile.DontTranslate = False
            Me.mnuFile.Index = 0
            Me.mnuFile.Key = Nothing
            Me.mnuFile.Text = "Main"
            Me.mnuFile.ToolTipText = Nothing
            Me.mnuFile.Underline = False
            '
            'mnuPsiLists
            '
            Me.mnuPsiLists.Callback = Nothing
            Me.mnuPsiLists.DontTranslate = False
            Me.mnuPsiLists.Index = 1
            Me.mnuPsiLists.Key = Nothing
            Me.mnuPsiLists.Text = "PsiLists"
            Me.mnuPsiLists.ToolTipText = Nothing
            Me.mnuPsiLists.Underline = False
            '
            'mnuParties
            '
            Me.mnuParties.Callback = Nothing
            Me.mnuParties.DontTranslate = False
            Me.mnuParties.Index = 2
            Me.mnuParties.Key = Nothing
            Me.mnuParties.Text = "Parties"
            Me.mnuParties.ToolTipText = Nothing
            Me.mnuParties.Underline = False
            '
            'mnuSystem
            '
            Me.mnuSystem.Callback = Nothing
            Me.mnuSystem.DontTranslate = False
            Me.mnuSystem.Index = 3
            Me.mnuSystem.Key = Nothing
            Me.mnuSystem.Text = "System"
            Me.mnuSystem.ToolTipText = Nothing
            Me.mnuSystem.Underline = False
            '
            'mnuMaintenance
            '
            Me.mnuMaintenance.Callback = Nothing
            Me.mnuMaintenance.DontTranslate = False
            Me.mnuMaintenance.Index = 4
            Me.mnuMaintenance.Key = Nothing
            Me.mnuMaintenance.Text = "Maintenance"
            Me.mnuMaintenance.ToolTipText = Nothing
            Me.mnuMaintenance.Underline = False
            '
            'mnuCN8
            '
            Me.mnuCN8.Callback = Nothing
            Me.mnuCN8.DontTranslate = False
            Me.mnuCN8.Index = 5
            Me.mnuCN8.Key = Nothing
            Me.mnuCN8.Text = "CN8"
            Me.mnuCN8.ToolTipText = Nothing
            Me.mnuCN8.Underline = False
            '
            'mnuWindow
            '
            Me.mnuWindow.Callback = Nothing
            Me.mnuWindow.DontTranslate = False
            Me.mnuWindow.Index = 6
            Me.mnuWindow.Key = Nothing
            Me.mnuWindow.MdiList = True
            Me.mnuWindow.Text = "Window"
            Me.mnuWindow.ToolTipText = Nothing
            Me.mnuWindow.Underline = False
            '
            'mnuHelp
            '
            Me.mnuHelp.Callback = Nothing
            Me.mnuHelp.DontTranslate = False
            Me.mnuHelp.Index = 7
            Me.mnuHelp.Key = Nothing
            Me.mnuHelp.Text = "Help"
            Me.mnuHelp.ToolTipText = Nothing
            Me.mnuHelp.Underline = False
            '
            'Mdi
            '
            Me.BackColor = System.Drawing.SystemColors.Control
            Me.ClientSize = New System.Drawing.Size(824, 526)
            Me.Controls.Add(Me.tbContext)
            Me.Controls.Add(Me.sbStatus)
            Me.Controls.Add(Me.tbTools)
            Me.IsMdiContainer = True
            Me.Menu = Me.mnuMain
            Me.MinimumSize = New System.Drawing.Size(740, 560)
            Me.Name = "Mdi"
            Me.Text = "IDEP.NET"
            CType(Me.pnlButton, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.pnlText, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.pnlProgress, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.pnlUserInfo, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
    End Class
End Namespace
