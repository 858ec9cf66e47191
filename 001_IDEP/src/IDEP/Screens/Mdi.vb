' Main MDI window of the application. It builds its menus and toolbar in one of three shapes: safe
' mode, CN8-only mode, or the full mode whose items depend on member state, user rights and
' OverallContext feature flags. Many menu callbacks first return when a form with the same context
' name is already open; otherwise they create a ListActor and wrap it in a ListForm child.
' UpdateView enables or disables items according to whether a PsiContext is current, and SwitchPsi
' changes that context. OnLoad starts StartupActions, which disables the window and runs three
' worker threads. EndApplication reads their busy flags before letting the window close.
Imports System.IO
Imports Microsoft.Win32
Imports System.Data.OleDb

Imports System.Threading

Imports System.Windows.Forms
Imports System.Resources
Imports System.ComponentModel
Imports System.Text

Imports IDEP.Types
Imports IDEP.Settings
Imports IDEP.Constants
Imports IDEP.Actors
Imports IDEP.Views
Imports IDEP.CacheObjects
Imports IDEP.Context
Imports System.Globalization

Namespace IDEP.Screens
    Partial Public Class Mdi
        Implements ViewX.IManagedForm
        Implements ViewX.ISupportsForceFocus

        ''' <summary>
        ''' Localisation context used for captions, menu texts and toolbar texts. The CN8
        ''' constructors change it to "CN8". AddMoreHelp also reads it to choose cn8_help.xml
        ''' instead of help.xml.
        ''' </summary>
        Private _contextName As String = "IDEP"
        ''' <summary>
        ''' Set in SetupForm and again in ChangeUILanguage. UpdateView adds the current PSI id and
        ''' name to it to form the window caption, and About and LatestInfo reuse it as their title.
        ''' </summary>
        Private _applicationTitle As String

        ''' <summary>
        ''' Created only for super users in IdepModeMenu and stays Nothing otherwise, which is why
        ''' UpdateView tests it before use. ApproveAll_Invoke takes the operation description from
        ''' its Text.
        ''' </summary>
        Private mnuApproveAll As MenuHandling.MenuItem
        ''' <summary>
        ''' One instance is shared by the Parties menu, the toolbar and the context menu cloned in
        ''' OnLoad. UpdateView enables it only when more than one declarant is cached.
        ''' </summary>
        Private mnuChangePsi As MenuHandling.MenuItem
        ''' <summary>
        ''' Created together with the separator below, and only for super users.
        ''' SwitchArchiveOptions shows both or hides both according to
        ''' OverallContext.ArchiveEnabled.
        ''' </summary>
        Private mnuDeclarationMaintenance As MenuHandling.MenuItem
        Private sepDeclarationMaintenance As MenuHandling.MenuItem
        ''' <summary>
        ''' Its ToolTipText holds the address that AccessWeb_Invoke opens, so the tooltip is data
        ''' and not only display text.
        ''' </summary>
        Private mnuAccessWeb As MenuHandling.MenuItem
        ''' <summary>
        ''' Both items exist only for a super user when at least one official channel is enabled.
        ''' UpdateView then shows them, or hides them together, according to the OfficialBy flags.
        ''' </summary>
        Private mnuSepEdi As MenuHandling.MenuItem
        Private mnuEdiSettings As MenuHandling.MenuItem

        ''' <summary>
        ''' Exists only when the SeparateImportMenu feature setting is on. When the setting is off
        ''' it stays Nothing: UpdateView and SwitchToSafeMode test it, and an "import" row in the
        ''' help XML then adds nothing.
        ''' </summary>
        Private mnuImport As MenuHandling.MenuItem
        ''' <summary>
        ''' Rebuilt by every HelpMenu call. IdepModeMenu adds the instance that exists at that
        ''' moment to the toolbar as the help button.
        ''' </summary>
        Private mnuHelpContents As MenuHandling.MenuItem

        'PROGRESSBAR===========================================================================
        Private _progressBar As System.Windows.Forms.ProgressBar
        ''' <summary>
        ''' Wraps the status-bar progress bar, the text panel and the button panel. Long operations
        ''' and the startup threads report through it, and EndApplication sets its Interrupted flag
        ''' to ask their loops to stop.
        ''' </summary>
        Private _progressBarProvider As Gui.Controls.ProgressBarProvider
        ''' <summary>
        ''' Raised during an ApproveAll run so that each SwitchPsi in the loop skips the deadline
        ''' warnings and the PSI checks.
        ''' </summary>
        Private _suppressWarnings As Boolean
        ''' <summary>
        ''' Taken from preferences. When True, SwitchPsi first tries to restore the saved work area
        ''' and opens the returns list only if the restore fails.
        ''' </summary>
        Private _switchWorkArea As Boolean

        'GEOMETRY=============================================================================
        Private _geometry As Gui.Geometry

        'UPGRADE=============================================================================
        Private _upgradeAvailable As Boolean
        ''' <summary>
        ''' Each startup worker sets its own flag. EndApplication refuses to close while any flag is
        ''' set, or, after the user agrees to interrupt, waits up to 40 x 250 ms = 10 s for them.
        ''' PerformStartupActions_3 polls the second flag.
        ''' </summary>
        Private _thread1Busy As Boolean
        Private _thread2Busy As Boolean
        Private _thread3Busy As Boolean
        ' The thread that makes the window. Mono's InvokeRequired stays False while the form loads
        ' (the start-up threads begin in OnLoad), so Enable and SwitchToSafeMode test this as well.
        Private ReadOnly _uiThread As Thread = Thread.CurrentThread
        ''' <summary>
        ''' Kept so that ImportLog_Invoke can bring back an open log window instead of creating a
        ''' second one. CloseImportLog detaches it from this parent before closing it.
        ''' </summary>
        Private _importLogView As ImportLogView

        'MISCELLANEOUS=======================================================================
        Private _quickStart As Boolean

        ''' <summary>
        ''' Filled only by the quick-start constructor, where 0 becomes the current year. SetupForm
        ''' passes the year to the CN8 browser, and OnLoad opens the official text for _cn8Code.
        ''' </summary>
        Private _cn8Year As Integer
        Private _cn8Code As String
        ''' <summary>
        ''' Written by the Cn8Language property, which accepts values only under MemberState.LU.
        ''' EndApplication copies the browser language back into it on a normal exit.
        ''' </summary>
        Private _cn8Language As Culture.EU.Language

        ''' <summary>
        ''' Created on demand by Cn8Completer_Invoke or SynchroniseCn8Completer. It is disposed and
        ''' set to Nothing when preferences turn it off, when the language changes, in CloseAllForms
        ''' and in OnClosed.
        ''' </summary>
        Private _cn8Completer As Cn8Completer
        ''' <summary>
        ''' True only when the CN8 menu is visible, the completer caption is not "$OMIT$" and the
        ''' CompleteCn8 preference is on. Both completer entry points return at once while it is
        ''' False.
        ''' </summary>
        Private _useCn8Completer As Boolean

        ''' <summary>
        ''' At most one latest-info window is kept; LatestInfo_Invoke and ChangeUILanguage dispose
        ''' the previous one before replacing it.
        ''' </summary>
        Private _latestInfo As LatestInfo

        Const _threadedStartup As Boolean = True

        ''' <summary>
        ''' Makes OnPaint raise the send-email warning once for the life of the window rather than
        ''' on every repaint.
        ''' </summary>
        Private _warningsHandled As Boolean

#Region " Constructors "

        ''' <summary>
        ''' Builds only the designer controls; it does not run SetupForm. The other constructors
        ''' chain to it and then call SetupForm themselves.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub


        ''' <summary>
        ''' Constructor for CN8 MODE (no PSI's).
        ''' </summary>
        ''' <param name="cn8Mode"></param>
        Public Sub New(ByVal cn8Mode As Boolean)
            ' The cn8Mode argument changes only the localisation context. Which menu layout is
            ' built is decided by Main.Cn8Mode inside SetupForm.
            Me.New()
            If cn8Mode Then
                _contextName = "CN8"
            End If
            Try
                ' Geometry is captured from the designer location, size and state before
                ' SetupForm, so WndProc always has an object whose size and location it can
                ' update.
                _geometry = New Gui.Geometry(Location, ClientSize, WindowState)
                SetupForm()
            Catch ex As Exception
                ' A setup failure is reported. Unless the handler marks it critical it is
                ' swallowed, so the window still opens with whatever part of the menus was already
                ' built.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        ''' <summary>
        ''' For quickstart with specific cn8.
        ''' </summary>
        ''' <param name="cn8Year"></param>
        ''' <param name="cn8Code"></param>
        Public Sub New(ByVal cn8Year As Integer, ByVal cn8Code As String)
            Me.New()
            _cn8Year = cn8Year
            ' A year of 0 means "current year", so a caller can pass 0 and still get a usable CN8
            ' year.
            If _cn8Year = 0 Then _cn8Year = DateTime.Now.Year
            ' Strings.Utility.Left is called with length 8 on the code; OnLoad later passes the
            ' result to CN8.Browser.InvokeOfficialText.
            _cn8Code = Strings.Utility.Left(cn8Code, 8)
            _contextName = "CN8"
            ' Quick start makes StartupActions skip the announcement check's successors (the three
            ' worker threads) and makes OnPaint skip the send-email warning.
            _quickStart = True
            Try
                _geometry = New Gui.Geometry(Location, ClientSize, WindowState)
                SetupForm()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub
#End Region

#Region "Start & Setup"
        Public ReadOnly Property Geometry() As Gui.Geometry Implements ViewX.IManagedForm.Geometry
            Get
                ' WindowState is refreshed on every read. Size and Location change only in
                ' WndProc, while the window is Normal, so a maximised window still reports its
                ' last normal bounds.
                _geometry.WindowState = Me.WindowState
                Return _geometry
            End Get
        End Property

        Public Property SuppressWarnings() As Boolean
            Get
                Return _suppressWarnings
            End Get
            Set(ByVal Value As Boolean)
                _suppressWarnings = Value
            End Set
        End Property

        Public Property QuickStart() As Boolean
            Get
                Return _quickStart
            End Get
            Set(ByVal Value As Boolean)
                _quickStart = Value
            End Set
        End Property

        Public Property Cn8Language() As Culture.EU.Language
            Get
                Return _cn8Language
            End Get
            Set(ByVal Value As Culture.EU.Language)
                ' Outside MemberState.LU the setter silently does nothing. Under LU, Undefined is
                ' stored but not pushed to the browser, and any other language also resets the
                ' browser year to 0.
                If Not OverallContext.MemberState = Culture.EU.MemberState.LU Then Exit Property
                _cn8Language = Value
                'Careful: never change language (in cn8 mode) in cn8 code, quantity unit,
                'or supplementary quantity sections.
                If _cn8Language <> Culture.EU.Language.Undefined Then
                    CN8.Browser.Instance.Language = _cn8Language
                    CN8.Browser.Instance.Year = 0 'reset
                End If
            End Set
        End Property

        ''' <summary>
        ''' Minimal layout for safe mode. Data menus are hidden, File gets only Exit, Help and
        ''' Maintenance get fixed items, and both toolbars are hidden. SetupForm returns right after
        ''' this, so no WorkArea callbacks are registered in safe mode.
        ''' </summary>
        Private Sub SafeModeMenu()
            mnuParties.Visible = False
            mnuPsiLists.Visible = False
            mnuSystem.Visible = False
            mnuWindow.Visible = False
            mnuCN8.Visible = False


            ' F3 is the exit shortcut here and in full mode; CnModeMenu uses Alt+F10 instead.
            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("Exit", AddressOf ExitInvoke, MenuHandling.ImageIndex.Undefined, Shortcut.F3))

            ' Only BE gets the LatestInfo item, which matches LatestInfo_Invoke returning False
            ' for every other member state.
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then
                mnuHelp.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("HelpContents", AddressOf Me.HelpContents_Invoke, MenuHandling.ImageIndex.Help, Shortcut.CtrlF1), _
                                                            New MenuHandling.MenuItem("HelpThisForm", AddressOf Me.HelpThisForm_Invoke, MenuHandling.ImageIndex.Undefined, Shortcut.ShiftF1), _
                                                            New MenuHandling.MenuItem("-"), _
                                                        New MenuHandling.MenuItem("LatestInfo", AddressOf Me.LatestInfo_Invoke, MenuHandling.ImageIndex.Texts), _
                                                            New MenuHandling.MenuItem("-"), _
                                                            New MenuHandling.MenuItem("HelpAbout", AddressOf Me.HelpAbout_Invoke, MenuHandling.ImageIndex.Idep)})
            Else
                mnuHelp.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("HelpContents", AddressOf Me.HelpContents_Invoke, MenuHandling.ImageIndex.Help, Shortcut.CtrlF1), _
                                                               New MenuHandling.MenuItem("HelpThisForm", AddressOf Me.HelpThisForm_Invoke, MenuHandling.ImageIndex.Undefined, Shortcut.ShiftF1), _
                                                               New MenuHandling.MenuItem("-"), _
                                                               New MenuHandling.MenuItem("HelpAbout", AddressOf Me.HelpAbout_Invoke, MenuHandling.ImageIndex.Idep)})
            End If


            ' Both optional tools go in at index 3, right after HelpContents, HelpThisForm and the
            ' separator. If both files exist, Diagnostics is inserted second and pushes the other
            ' item down, giving the order Contents, ThisForm, separator, Diagnostics, MdacFix and
            ' so on.
            If File.Exists(Deployment.Deploy("MdacFix.exe")) Then _
               mnuHelp.MenuItems.Add(3, New MenuHandling.MenuItem("MdacFix", AddressOf Me.MdacFix_Invoke))
            If File.Exists(Deployment.Deploy("ideptest.exe")) Then _
               mnuHelp.MenuItems.Add(3, New MenuHandling.MenuItem("Diagnostics", AddressOf Me.Diagnostics_Invoke))

            ' Compact and Repair share Compact_Invoke, which tells them apart by the Key of the
            ' clicked menu item.
            mnuMaintenance.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("Backup", AddressOf Me.Backup_Invoke), _
                                                        New MenuHandling.MenuItem("Restore", AddressOf Me.Restore_Invoke), _
                                                        New MenuHandling.MenuItem("Compact", AddressOf Me.Compact_Invoke), _
                                                        New MenuHandling.MenuItem("Repair", AddressOf Me.Compact_Invoke)})

            tbTools.Visible = False
            tbContext.Visible = False
            ' Handler initialisation and localisation run after every item is added, the same
            ' order SetupForm follows for the other two layouts.
            MenuHandling.MenuHandler.Initialise(mnuMain, tbContext, tbTools, imList, Nothing, Me)
            MenuHandling.ToolBarHandler.Initialise(tbTools)
            Localisation.Utility.LocaliseControls(Me, _contextName)
            Localisation.Utility.LocaliseMenu(mnuMain, _contextName)
            ' The suffix is appended after localisation has set the caption; SwitchToSafeMode
            ' appends the same suffix when safe mode is entered later at runtime.
            Me.Text = Me.Text & " *** SAFE MODE ***"
        End Sub

        ''' <summary>
        ''' reset the menus and toolbars in case a language is changed on-the-fly
        ''' </summary>
        Private Sub HelpMenu()
            If mnuHelpContents IsNot Nothing Then
                mnuHelpContents.Dispose()
            End If

            ' The top-level Help item is removed, disposed and recreated, so items from a previous
            ' language and earlier extra-help entries do not survive a call from ChangeUILanguage.
            If mnuHelp IsNot Nothing Then
                mnuMain.MenuItems.Remove(mnuHelp)
                mnuHelp.Dispose()
                mnuHelp = New MenuHandling.MenuItem()
                mnuHelp.Callback = Nothing
                mnuHelp.DontTranslate = False
                mnuHelp.Index = 7
                mnuHelp.Key = Nothing
                mnuHelp.Text = "Help"
                mnuHelp.ToolTipText = Nothing
                mnuMain.MenuItems.Add(mnuHelp)
            End If
            ' A new HelpContents item is created on every call; only the instance from the first
            ' call in IdepModeMenu ends up on the toolbar.
            mnuHelpContents = New MenuHandling.MenuItem("HelpContents", AddressOf HelpContents_Invoke, MenuHandling.ImageIndex.Help, Shortcut.CtrlF1)
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then
                mnuHelp.MenuItems.AddRange(New MenuHandling.MenuItem() {mnuHelpContents, _
                                                           New MenuHandling.MenuItem("HelpThisForm", AddressOf HelpThisForm_Invoke, MenuHandling.ImageIndex.Undefined, Shortcut.ShiftF1), _
                                                           New MenuHandling.MenuItem("HelpSupport", AddressOf HelpSupport_Invoke), _
                                                               New MenuHandling.MenuItem("-"), _
                                                               New MenuHandling.MenuItem("LatestInfo", AddressOf Me.LatestInfo_Invoke, MenuHandling.ImageIndex.Texts), _
                                                               New MenuHandling.MenuItem("-"), _
                                                               New MenuHandling.MenuItem("HelpAbout", AddressOf HelpAbout_Invoke, MenuHandling.ImageIndex.Idep)})
            Else
                mnuHelp.MenuItems.AddRange(New MenuHandling.MenuItem() {mnuHelpContents, _
                                                           New MenuHandling.MenuItem("HelpThisForm", AddressOf HelpThisForm_Invoke, MenuHandling.ImageIndex.Undefined, Shortcut.ShiftF1), _
                                                           New MenuHandling.MenuItem("HelpSupport", AddressOf HelpSupport_Invoke), _
                                                               New MenuHandling.MenuItem("-"), _
                                                               New MenuHandling.MenuItem("HelpAbout", AddressOf HelpAbout_Invoke, MenuHandling.ImageIndex.Idep)})
            End If
            ' AddMoreHelp must run after the standard help items exist, because its "help" target
            ' inserts at index 4, counted within those items.
            AddMoreHelp()
            ' The insert happens after the extra help. With the list Contents, ThisForm, Support,
            ' separator, an insert at 3 places Diagnostics just before that separator.
            If File.Exists(Deployment.Deploy("ideptest.exe")) Then _
               mnuHelp.MenuItems.Add(3, New MenuHandling.MenuItem("Diagnostics", AddressOf Me.Diagnostics_Invoke))
            ' HelpMenu can run after MenuHandler.Initialise, from ChangeUILanguage, so the rebuilt
            ' items are wired here. AddMoreHelp deliberately leaves Help-menu items for this call.
            MenuHandling.MenuHandler.AddHandlers(mnuHelp.MenuItems)
        End Sub

        ''' <summary>
        ''' Index 3 of this menu must stay the Cn8Completer item: SetupForm and Preferences_Invoke
        ''' switch MenuItems(3) visibility directly, so the first four entries may not be reordered.
        ''' </summary>
        Private Sub Cn8Menu()
            mnuCN8.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("SelfExplanatoryText", AddressOf CN8.Browser.InvokeSelfExplanatoryText), _
                                                        New MenuHandling.MenuItem("OfficialText", AddressOf CN8.Browser.InvokeOfficialText), _
                                    New MenuHandling.MenuItem("Keywords", AddressOf CN8.Browser.InvokeKeywords, MenuHandling.ImageIndex.Keywords), _
                                                        New MenuHandling.MenuItem("Cn8Completer", AddressOf Cn8Completer_Invoke)})
            ' The IntroText entry and its separator are added for every member state except LU.
            If OverallContext.MemberState <> Culture.EU.MemberState.LU Then
                mnuCN8.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("-"), _
                                                          New MenuHandling.MenuItem("IntroText", AddressOf CN8.Browser.InvokeIntroText, MenuHandling.ImageIndex.Texts)})
            End If

            mnuCN8.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("-"), _
                                                      New MenuHandling.MenuItem("Chapter", AddressOf CN8.Browser.InvokeSelectChapters)})
        End Sub

        ''' <summary>
        ''' CN8-only layout. It removes the PSI, parties, system, maintenance and window menus,
        ''' builds the CN8 and Help menus, flattens the status panel borders, and hides the main
        ''' tools bar before handlers are initialised.
        ''' </summary>
        Private Sub CnModeMenu()
            mnuFile.Text = "File"
            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("Exit", AddressOf ExitInvoke, MenuHandling.ImageIndex.Undefined, Shortcut.AltF10))
            mnuMain.MenuItems.Remove(mnuPsiLists)
            mnuMain.MenuItems.Remove(mnuParties)
            mnuMain.MenuItems.Remove(mnuSystem)
            mnuMain.MenuItems.Remove(mnuMaintenance)
            mnuMain.MenuItems.Remove(mnuWindow)

            Cn8Menu()
            HelpMenu()

            pnlProgress.BorderStyle = StatusBarPanelBorderStyle.None
            pnlText.BorderStyle = StatusBarPanelBorderStyle.None
            pnlUserInfo.BorderStyle = StatusBarPanelBorderStyle.None

            tbTools.Visible = False
            ' The local-toolbar option is set on ViewX.ManagedForm, a shared setting, at the same
            ' time the main tools bar is hidden.
            ViewX.ManagedForm.LocalToolBar = True
            MenuHandling.MenuHandler.Initialise(mnuMain, tbContext, tbTools, imList, Nothing, Me)
            MenuHandling.ToolBarHandler.Initialise(tbTools)
        End Sub

        ''' <summary>
        ''' Full layout. Items created under a condition stay Nothing when the condition is false,
        ''' and those locals are still passed to ToolBarHandler.Add at the end. The keys given here
        ''' are the names UpdateView later uses to enable or disable menu items and buttons.
        ''' </summary>
        Private Sub IdepModeMenu()
            'FILE-------------------------------------------------------------------------------------
            Dim mnuItem As MenuHandling.MenuItem = New MenuHandling.MenuItem("Edit", AddressOf Returns_Invoke, MenuHandling.ImageIndex.EditHeader)
            mnuFile.MenuItems.Add(mnuItem)
            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("-"))

            Dim mnuDraftOutput As MenuHandling.MenuItem = New MenuHandling.MenuItem("DraftOutput", AddressOf DraftOutput_Invoke, MenuHandling.ImageIndex.DraftOutput)
            mnuFile.MenuItems.Add(mnuDraftOutput)

            Dim mnuOfficialOutput As MenuHandling.MenuItem = Nothing
            ' Official output exists only for super users, both in the File menu and on the
            ' toolbar, where a Nothing item is passed when it is missing.
            If OverallContext.User.IsSuperUser Then
                mnuOfficialOutput = New MenuHandling.MenuItem("OfficialOutput", AddressOf OfficialOutput_Invoke, MenuHandling.ImageIndex.OfficialOutput)
                mnuFile.MenuItems.Add(mnuOfficialOutput)
            End If

            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("-"))

            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("Log", AddressOf Log_Invoke, MenuHandling.ImageIndex.EdiLog))

            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("-"))

            Dim mnuListDeclarations As MenuHandling.MenuItem = New MenuHandling.MenuItem("ListDeclarations", AddressOf ListDeclarations_Invoke, MenuHandling.ImageIndex.Overview)
            mnuFile.MenuItems.Add(mnuListDeclarations)
            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("Report", AddressOf Report_Invoke, MenuHandling.ImageIndex.Report))
            ' Deadlines need both the UseDeadlines flag and a translated caption; a missing
            ' translation hides the item even when the feature is on.
            If OverallContext.UseDeadlines AndAlso Not Localisation.ResourceManager.NoTranslation(Localisation.ResourceManager.GetCaptionUI("ViewDeadLines", _contextName)) Then _
              mnuFile.MenuItems.Add(New MenuHandling.MenuItem("ViewDeadLines", AddressOf ViewDeadLines_Invoke, MenuHandling.ImageIndex.Deadlines))
            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("-"))

            mnuFile.MenuItems.Add(New MenuHandling.MenuItem("Exit", AddressOf ExitInvoke, MenuHandling.ImageIndex.Undefined, Shortcut.F3))

            'PSILISTS--------------------------------------------------------------------------------
            Dim mnuItemNet As MenuHandling.MenuItem = New MenuHandling.MenuItem("NetMassFactors", AddressOf NetMassFactors_Invoke, MenuHandling.ImageIndex.Factor)
            mnuPsiLists.MenuItems.Add(mnuItemNet)
            Dim mnuItemLineModel As MenuHandling.MenuItem = New MenuHandling.MenuItem("LineModels", AddressOf LineModels_Invoke, MenuHandling.ImageIndex.LineModels)
            mnuPsiLists.MenuItems.Add(mnuItemLineModel)
            Dim mnuItemPgc As MenuHandling.MenuItem = New MenuHandling.MenuItem("PsiGoodsCodes", AddressOf PsiGoodsCodes_Invoke, MenuHandling.ImageIndex.GoodsCodes)
            mnuPsiLists.MenuItems.Add(mnuItemPgc)
            Dim mnuItemFormula As MenuHandling.MenuItem = Nothing
            Dim mnuItemPsiPartner As MenuHandling.MenuItem = Nothing
            Dim mnuRanges As MenuHandling.MenuItem = Nothing
            ' The optional PSI lists follow OverallContext feature flags. Their list callbacks are
            ' still registered with WorkArea in SetupForm whether or not the item exists.
            If OverallContext.UseStatisticalFormulas Then
                mnuItemFormula = New MenuHandling.MenuItem("StatisticalFormulas", AddressOf StatisticalFormulas_Invoke, MenuHandling.ImageIndex.Formulas)
                mnuPsiLists.MenuItems.Add(mnuItemFormula)
            End If

            If OverallContext.UsePsiPartners Then
                mnuItemPsiPartner = New MenuHandling.MenuItem("PsiPartners", AddressOf PsiPartners_Invoke, MenuHandling.ImageIndex.Partners)
                mnuPsiLists.MenuItems.Add(mnuItemPsiPartner)
            End If

            If OverallContext.UsePsiRanges Then
                mnuRanges = New MenuHandling.MenuItem("MinMaxRanges", AddressOf MinMaxRanges_Invoke, MenuHandling.ImageIndex.MinMaxRanges)
                mnuPsiLists.MenuItems.Add(mnuRanges)
            End If

            ' PsiCopy appears only for users who may edit; UpdateView then also requires more than
            ' one declarant.
            If OverallContext.User.EditAllowed Then
                mnuPsiLists.MenuItems.Add(New MenuHandling.MenuItem("-"))
                mnuPsiLists.MenuItems.Add(New MenuHandling.MenuItem("PsiCopy", AddressOf PsiCopy_Invoke, MenuHandling.ImageIndex.PsiCopy))
            End If

            'special: used in context menu
            mnuChangePsi = New MenuHandling.MenuItem("ChangePSI", AddressOf ChangePsi_Invoke, MenuHandling.ImageIndex.ChangePsi)

            'PARTIES-----------------------------------------------------------------------------------
            mnuParties.MenuItems.AddRange( _
               New MenuHandling.MenuItem() { _
                  New MenuHandling.MenuItem("Psis", AddressOf Psis_Invoke, MenuHandling.ImageIndex.Psi), _
                  New MenuHandling.MenuItem("Users", AddressOf Users_Invoke, MenuHandling.ImageIndex.User), _
                  New MenuHandling.MenuItem("SetTPD", AddressOf Me.SetTPD_Invoke, MenuHandling.ImageIndex.Tpd), _
                  New MenuHandling.MenuItem("-"), mnuChangePsi _
                  } _
               )

            ' Inserting at 3 turns Psis, Users, SetTPD, separator, ChangePSI into Psis, Users,
            ' SetTPD, ApproveAll, separator, ChangePSI. OnLoad clones this menu into the context
            ' menu, where UpdateView mirrors the state by key.
            If OverallContext.User.IsSuperUser Then
                mnuApproveAll = New MenuHandling.MenuItem("ApproveAll", AddressOf ApproveAll_Invoke, MenuHandling.ImageIndex.ApproveAll)
                mnuParties.MenuItems.Add(3, mnuApproveAll)
            End If

            'IMPORT----------------------------------------------------------------------------------------------
            Dim featureSettings As New Settings.Features
            ' The setting decides where the import items live: in their own top-level menu
            ' inserted at index 3, or as a shorter set in System further down.
            Dim separateImportMenu As Boolean = featureSettings.SeparateImportMenu
            If separateImportMenu Then
                mnuImport = New MenuHandling.MenuItem("Import")
                mnuImport.MenuItems.Add(New MenuHandling.MenuItem("Formats", AddressOf Formats_Invoke, MenuHandling.ImageIndex.ImportFields))

                If OverallContext.User.EditAllowed Then
                    mnuImport.MenuItems.Add(New MenuHandling.MenuItem("-"))
                    ' Each import item is skipped when its caption is marked not applicable, so a
                    ' member state can drop individual import kinds through resources alone.
                    If Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ImportInCurrentDeclaration")) Then
                        mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportInCurrentDeclaration", AddressOf DeclarationImport_Invoke, MenuHandling.ImageIndex.Import))
                    End If

                    If Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ImportInNewDeclaration")) Then
                        mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportInNewDeclaration", AddressOf AddAndImport_Invoke, MenuHandling.ImageIndex.AddAndImport))
                    End If

                    mnuImport.MenuItems.Add(New MenuHandling.MenuItem("MultiPsiImport", AddressOf MultiPsiImport_Invoke, MenuHandling.ImageIndex.MultiImport))

                    If Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ImportPSIGoodsCodes")) Then
                        mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportPSIGoodsCodes", AddressOf ImportPSIGoodsCodes_Invoke, MenuHandling.ImageIndex.ImportPSIGoodsCodes))
                    End If
                    If Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ImportExchangeRates")) Then
                        mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportExchangeRates", AddressOf ImportExchangeRates_Invoke, MenuHandling.ImageIndex.ImportExchangeRates))
                    End If
                    ' The partner VAT import also needs the PSI partner feature, because
                    ' ImportPartnerVats_Invoke opens the partner list.
                    If OverallContext.UsePsiPartners AndAlso Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ImportPartnerVats")) Then
                        mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportPartnerVats", AddressOf ImportPartnerVats_Invoke, MenuHandling.ImageIndex.ImportPartnerVats))
                    End If

                    mnuImport.MenuItems.Add(New MenuHandling.MenuItem("-"))
                End If
                mnuImport.MenuItems.Add(New MenuHandling.MenuItem("ImportLog", AddressOf ImportLog_Invoke, MenuHandling.ImageIndex.AnyList))
                mnuMain.MenuItems.Add(3, mnuImport)
            End If

            ' The export menu exists only for DK with ETS enabled. All five items share
            ' Export_Invoke, which passes the clicked item's Key on as the metadata name.
            If OverallContext.EtsEnabled AndAlso OverallContext.MemberState = Culture.EU.MemberState.DK Then
                Dim mnuExport As MenuHandling.MenuItem = New MenuHandling.MenuItem("Export")
                mnuExport.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("CountryCodes", AddressOf Me.Export_Invoke), _
                                                    New MenuHandling.MenuItem("PartnerCountries", AddressOf Me.Export_Invoke), _
                                                    New MenuHandling.MenuItem("ServiceCodes", AddressOf Me.Export_Invoke), _
                                                    New MenuHandling.MenuItem("TransactionCodes", AddressOf Me.Export_Invoke), _
                                                    New MenuHandling.MenuItem("CN8Codes", AddressOf Me.Export_Invoke)})
                ' Inserted at top-level index 4, which places it after Import when the separate
                ' import menu was inserted at 3.
                mnuMain.MenuItems.Add(4, mnuExport)
            End If

            'SYSTEM---------------------------------------------------------------------------
            Dim mnuItemExchange As MenuHandling.MenuItem = New MenuHandling.MenuItem("ExchangeRates", AddressOf ExchangeRates_Invoke, MenuHandling.ImageIndex.ExchangeRates)
            mnuSystem.MenuItems.Add(mnuItemExchange)

            ' Without the separate menu only Formats, MultiPsiImport and ImportLog are offered, in
            ' System. The per-list imports and the new-declaration import exist only in the
            ' separate menu.
            If Not separateImportMenu Then
                mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("-"))
                mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("Formats", AddressOf Formats_Invoke, MenuHandling.ImageIndex.ImportFields))
                If OverallContext.User.EditAllowed Then
                    mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("MultiPsiImport", AddressOf Me.MultiPsiImport_Invoke, MenuHandling.ImageIndex.Import))
                End If
                mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("ImportLog", AddressOf Me.ImportLog_Invoke))
            End If

            mnuSystem.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("-"), _
                                                         New MenuHandling.MenuItem("AdminParameters", AddressOf Me.AdminParameters_Invoke), _
                                                         New MenuHandling.MenuItem("SelectPrinter", AddressOf Me.SelectPrinter_Invoke), _
                                                         New MenuHandling.MenuItem("Preferences", AddressOf Me.Preferences_Invoke)})
            If OverallContext.MemberState = Culture.EU.MemberState.LU Then
                mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("EditViews", AddressOf Me.Views_Invoke))
            End If
            ' The Edi items are created when any official channel is enabled. UpdateView then
            ' shows them only while one of the OfficialBy flags is in use, hiding the separator
            ' together with the item.
            If OverallContext.User.IsSuperUser And (OverallContext.OfficialByFtpEnabled Or OverallContext.OfficialByTelecomEnabled Or OverallContext.OfficialByEmailEnabled Or OverallContext.OfficialByPostEnabled) Then
                mnuSepEdi = New MenuHandling.MenuItem("-")
                mnuSystem.MenuItems.Add(mnuSepEdi)
                mnuEdiSettings = New MenuHandling.MenuItem("EdiSettings", AddressOf Me.EdiSettings_Invoke)
                mnuSystem.MenuItems.Add(mnuEdiSettings)
            End If
            mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("-"))
            mnuSystem.MenuItems.Add(New MenuHandling.MenuItem("Recipient", AddressOf Me.Recipient_Invoke))

            ' The whole Maintenance menu is built for super users only; for everyone else it is
            ' hidden at the end of this If.
            If OverallContext.User.IsSuperUser Then
                mnuDeclarationMaintenance = New MenuHandling.MenuItem("DeclarationMaintenance")

                mnuDeclarationMaintenance.MenuItems.AddRange(New MenuHandling.MenuItem() { _
                  New MenuHandling.MenuItem("Archive", AddressOf Me.Archive_Invoke, MenuHandling.ImageIndex.ArchiveAction), _
                  New MenuHandling.MenuItem("DeArchive", AddressOf Me.DeArchive_Invoke, MenuHandling.ImageIndex.Dearchive), _
                  New MenuHandling.MenuItem("DeleteHeaders", AddressOf Me.DeleteHeaders_Invoke)})
                sepDeclarationMaintenance = New MenuHandling.MenuItem("-")
                ' SwitchArchiveOptions reads both fields, so it may run only after the two
                ' assignments just above.
                SwitchArchiveOptions()
                mnuMaintenance.MenuItems.AddRange(New MenuHandling.MenuItem() {mnuDeclarationMaintenance, _
                                                                  sepDeclarationMaintenance, _
                                                                  New MenuHandling.MenuItem("Backup", AddressOf Me.Backup_Invoke), _
                                                                  New MenuHandling.MenuItem("Restore", AddressOf Me.Restore_Invoke), _
                                                                  New MenuHandling.MenuItem("Compact", AddressOf Me.Compact_Invoke), _
                                                                  New MenuHandling.MenuItem("Repair", AddressOf Me.Compact_Invoke)})
                mnuMaintenance.MenuItems.AddRange(New MenuHandling.MenuItem() {New MenuHandling.MenuItem("-"), _
                                                                  New MenuHandling.MenuItem("Download", AddressOf Download_Invoke), _
                                                                  New MenuHandling.MenuItem("DownloadLog", AddressOf DownloadLog_Invoke)})

                If OverallContext.RegistrationRequired Then
                    mnuMaintenance.MenuItems.Add(New MenuHandling.MenuItem("-"))
                    mnuMaintenance.MenuItems.Add(New MenuHandling.MenuItem("Registration", AddressOf Me.Registration_Invoke))
                End If

                ' The upgrade items need a base address for Maintenance.UpgradeManager; without
                ' one neither they nor the CfuDuringStart toggle appear.
                If OverallContext.BaseUrl IsNot Nothing Then
                    mnuMaintenance.MenuItems.Add(New MenuHandling.MenuItem("-"))
                    mnuMaintenance.MenuItems.Add(New MenuHandling.MenuItem("CheckForUpgrades", AddressOf Upgrade_Invoke))
                    'Information upgrades and installFeatures(only available in unrestricted, local countries for Belux for now)
                    If Not Main.IsClient OrElse OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        ' InstallFeatures reuses Upgrade_Invoke, which derives checkIfAny from
                        ' whether the clicked Key is "CheckForUpgrades".
                        If Not String.IsNullOrEmpty(Localisation.ResourceManager.GetCaptionUI("InstallFeatures", _contextName)) Then _
                           mnuMaintenance.MenuItems.Add(New MenuHandling.MenuItem("InstallFeatures", AddressOf Me.Upgrade_Invoke))
                    End If

                    If OverallContext.AllowCfuDuringStart Then
                        Dim mnuStartupCfu As MenuHandling.MenuItem = New MenuHandling.MenuItem("CfuDuringStart", AddressOf CfuDuringStart_Invoke)
                        mnuMaintenance.MenuItems.Add(mnuStartupCfu)
                        ' The check mark starts from the stored Features setting;
                        ' CfuDuringStart_Invoke flips it and writes it back.
                        mnuStartupCfu.Checked = featureSettings.CfuDuringStart
                    End If
                End If

                'access to web
                Dim webString As String = Localisation.ResourceManager.GetCaptionUI("AccessWeb", _contextName)
                If webString.IndexOf("#") > 1 Then
                    mnuAccessWeb = New MenuHandling.MenuItem("AccessWeb", AddressOf Me.AccessWeb_Invoke)
                    mnuMaintenance.MenuItems.Add(mnuAccessWeb)
                    mnuAccessWeb.Text = Strings.Utility.BeforeFirst(webString, "#")
                    mnuAccessWeb.DontTranslate = True
                    Dim myAccessWebUri As String = Strings.Utility.AfterFirst(webString, "#")
                    If myAccessWebUri.IndexOf("://") > 0 Then
                        mnuAccessWeb.ToolTipText = myAccessWebUri
                    Else
                        mnuAccessWeb.ToolTipText = "http://" & myAccessWebUri
                        mnuAccessWeb.Underline = True
                    End If
                End If

            Else
                mnuMaintenance.Visible = False
            End If

            'CN8-------------------------------------------------------------------------------
            Cn8Menu()

            'WINDOW----------------------------------------------------------------------------
            Dim mnuChangeLang As MenuHandling.MenuItem = Nothing
            ' The UI language switch, and its toolbar button further down, appear only when more
            ' than one language is deployed.
            If Deployment.LanguageCount > 1 Then
                mnuChangeLang = New MenuHandling.MenuItem("UILanguage", AddressOf Me.ChangeUILanguage, MenuHandling.ImageIndex.UILanguage)
                mnuWindow.MenuItems.Add(mnuChangeLang)
                mnuWindow.MenuItems.Add(New MenuHandling.MenuItem("-"))
            End If

            Dim mnuItemSnapshot As MenuHandling.MenuItem = New MenuHandling.MenuItem("PrintForm", AddressOf PrintForm_Invoke, MenuHandling.ImageIndex.Snapshot)
            mnuWindow.MenuItems.AddRange(New MenuHandling.MenuItem() {mnuItemSnapshot, New MenuHandling.MenuItem("-"), _
                                                                      New MenuHandling.MenuItem("Cascade", AddressOf Me.Cascade_Invoke, MenuHandling.ImageIndex.Cascade), _
                                                                      New MenuHandling.MenuItem("TileVertical", AddressOf Me.TileVertical_Invoke, MenuHandling.ImageIndex.TileVertical), _
                                                                      New MenuHandling.MenuItem("CloseAll", AddressOf Me.CloseAll_Invoke, MenuHandling.ImageIndex.CloseAll) _
                                                                      })
            'HELP--------------------------------------------------------------------------
            HelpMenu()

            ' Initialise runs once every menu exists and before the toolbar buttons are added; the
            ' buttons below take their images and callbacks from the menu items.
            MenuHandling.MenuHandler.Initialise(mnuMain, tbContext, tbTools, imList, Nothing, Me)
            MenuHandling.ToolBarHandler.Initialise(tbTools)

            MenuHandling.ToolBarHandler.Add(mnuItem, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuListDeclarations, _contextName)
            ' The CN8 button is added by key and not from a menu item; SetupForm disables it by
            ' that key when the CN8 browser cannot be configured.
            MenuHandling.ToolBarHandler.Add("CN8", "CN8", MenuHandling.ImageIndex.CN8, AddressOf CN8.Browser.InvokeOfficialText)
            MenuHandling.ToolBarHandler.Add(mnuOfficialOutput, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuDraftOutput, _contextName)
            MenuHandling.ToolBarHandler.Separator()
            MenuHandling.ToolBarHandler.Add(mnuItemSnapshot, _contextName)
            MenuHandling.ToolBarHandler.Separator()
            MenuHandling.ToolBarHandler.Add(mnuHelpContents, _contextName)
            MenuHandling.ToolBarHandler.Separator()
            MenuHandling.ToolBarHandler.Add(mnuItemLineModel, _contextName)

            MenuHandling.ToolBarHandler.Add(mnuItemPgc, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuItemPsiPartner, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuItemNet, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuItemFormula, _contextName)
            MenuHandling.ToolBarHandler.Add(mnuRanges, _contextName)

            MenuHandling.ToolBarHandler.Add(mnuItemExchange, _contextName)
            MenuHandling.ToolBarHandler.Separator()
            MenuHandling.ToolBarHandler.Add(mnuChangePsi, _contextName)
            If Deployment.LanguageCount > 1 Then
                MenuHandling.ToolBarHandler.Separator()
                MenuHandling.ToolBarHandler.Add(mnuChangeLang, _contextName)
            End If

            'temp settings
            featureSettings = Nothing

            ' The EditViews key is created only under LU; its enabled state follows
            ' Extensions.View.ViewManager.Enabled.
            MenuHandling.MenuHandler.Enabled("EditViews") = Extensions.View.ViewManager.Enabled
        End Sub
        ''' <summary>
        ''' Requires mnuDeclarationMaintenance and its separator, which IdepModeMenu creates only
        ''' for super users. It is public so archive-state changes elsewhere can refresh the two
        ''' items.
        ''' </summary>
        Public Sub SwitchArchiveOptions()
            mnuDeclarationMaintenance.Visible = OverallContext.ArchiveEnabled
            sepDeclarationMaintenance.Visible = mnuDeclarationMaintenance.Visible
        End Sub

        Private Shared Function MsAllowsCn8Completer() As Boolean
            ' A caption of "$OMIT$" in the current resources means the member state does not offer
            ' the CN8 completer at all, whatever the user preference says.
            Return Localisation.ResourceManager.GetCaption("Cn8Completer") <> "$OMIT$"
        End Function

        ''' <summary>
        ''' Sets toolbar sizes, the title and the status-bar progress bar, then builds one of the
        ''' three menu layouts. In the non-safe layouts it also localises the menus, registers the
        ''' WorkArea callbacks, configures the CN8 browser, applies preferences and sets the MDI
        ''' background.
        ''' </summary>
        Private Sub SetupForm()
            ' toolbars ---------------------------------------------------
            tbTools.Height = 24
            ' A left-docked context bar is sized by width and a top-docked one by height, so 24
            ' pixels is the bar's thickness either way.
            If tbContext.Dock = DockStyle.Left Then
                tbContext.Width = 24
            Else
                tbContext.Height = 24
            End If

            'set frame title---------------------------------------------
            _applicationTitle = Localisation.ResourceManager.GetCaption(_contextName, "Title")
            Me.Text = _applicationTitle

            'statusbar-------------------------------------------------------
            _progressBar = New System.Windows.Forms.ProgressBar
            ' The bar is parented to the status bar and placed over the progress panel: x =
            ' pnlText.Width and width = pnlProgress.Width, so it sits right after the text panel.
            _progressBar.Parent = sbStatus
            _progressBar.Width = pnlProgress.Width
            _progressBar.Location = New System.Drawing.Point(pnlText.Width, 0)
            _progressBarProvider = New Gui.Controls.ProgressBarProvider(_progressBar, pnlText, pnlButton)

            'MENU INITIALISATIONS---------------------------------------------------------------
            If OverallContext.SafeMode Then
                SafeModeMenu()
                CN8.Browser.Instance.Configure(Me, _progressBarProvider, Deployment.BaseDirectory, Deployment.Language, Main.Cn8Mode, True)
                Return
            End If

            If Main.Cn8Mode Then
                CnModeMenu()
            Else
                IdepModeMenu()
            End If

            'localisation----------------------------------------------------------
            Localisation.Utility.LocaliseControls(Me, _contextName)
            Localisation.Utility.LocaliseMenu(mnuMain, _contextName)


            Dim prefs As Settings.Preferences
            ' Caption fallback chain for each CN8 item: the normal localisation first, then the
            ' item key in the "CN8" context, and for the two text modes finally the "Literal"
            ' captions.
            For Each mnu As MenuHandling.MenuItem In mnuCN8.MenuItems
                If Localisation.ResourceManager.NoTranslation(mnu.Text) Then mnu.Text = Localisation.ResourceManager.GetCaptionUI(mnu.Key, "CN8")
                If Localisation.ResourceManager.NoTranslation(mnu.Text) Then
                    Select Case mnu.Key
                        Case "OfficialText"
                            mnu.Text = Localisation.ResourceManager.GetCaptionUI("OfficialMode", "Literal")
                        Case "SelfExplanatoryText"
                            mnu.Text = Localisation.ResourceManager.GetCaptionUI("SelfExplanatoryMode", "Literal")
                    End Select
                End If
            Next mnu

            'operations---------------------------------------------------------------------------------------------------
            WorkArea.RegisterCallback("ExchangeRates", AddressOf ExchangeRates_Invoke)
            WorkArea.RegisterCallback("NetMassFactors", AddressOf NetMassFactors_Invoke)
            WorkArea.RegisterCallback("StatisticalFormulas", AddressOf StatisticalFormulas_Invoke)
            WorkArea.RegisterCallback("PsiGoodsCodes", AddressOf PsiGoodsCodes_Invoke)
            WorkArea.RegisterCallback("LineModels", AddressOf LineModels_Invoke)
            WorkArea.RegisterCallback("MinMaxRanges", AddressOf MinMaxRanges_Invoke)
            WorkArea.RegisterCallback("PsiPartners", AddressOf PsiPartners_Invoke)
            WorkArea.RegisterCallback("Declarants", AddressOf Psis_Invoke)
            WorkArea.RegisterCallback("ReturnHeaders", AddressOf Returns_Invoke)
            WorkArea.RegisterCallback("ImportDefinitions", AddressOf Formats_Invoke)
            WorkArea.RegisterCallback("CN8", AddressOf CN8.Browser.InvokeOfficialText)
            WorkArea.RegisterCallback("EdiLog", AddressOf Log_Invoke)
            WorkArea.RegisterCallback("Archives", AddressOf DeArchive_Invoke)
            WorkArea.RegisterCallback("Restore", AddressOf Me.Restore_Invoke)

            WorkArea.RegisterCallback("ImportLog", AddressOf Me.ImportLog_Invoke)

            WorkArea.RegisterCallback("Users", AddressOf Users_Invoke)
            WorkArea.RegisterCallback(OverviewListActor.OverviewMode.Returns.ToString(), AddressOf Me.ListDeclarations_Invoke)
            WorkArea.RegisterCallback(OverviewListActor.OverviewMode.Archive.ToString(), AddressOf Me.Archive_Invoke)
            WorkArea.RegisterCallback(OverviewListActor.OverviewMode.DeleteHeaders.ToString(), AddressOf Me.DeleteHeaders_Invoke)

            prefs = New Settings.Preferences
            ' If the browser cannot be configured, the CN8 menu and its toolbar button are
            ' disabled. In CN8 mode the browser year becomes _cn8Year, which stays 0 unless the
            ' quick-start constructor set it.
            If Not CN8.Browser.Instance.Configure(Me, _progressBarProvider, Deployment.BaseDirectory, Deployment.Language, Main.Cn8Mode, prefs.AutoCloseCn8) Then
                mnuCN8.Enabled = False
                MenuHandling.ToolBarHandler.Enabled("CN8") = False
            Else
                If Main.Cn8Mode Then CN8.Browser.Instance.Year = _cn8Year
            End If
            UpdateView()

            ' The completer item, index 3, is hidden first and shown again only when the CN8 menu
            ' is visible, resources allow it and the CompleteCn8 preference is on; the same test
            ' drives _useCn8Completer.
            mnuCN8.MenuItems.Item(3).Visible = False
            _useCn8Completer = False
            If mnuCN8.Visible AndAlso MsAllowsCn8Completer() Then
                Dim allowCompleter As Boolean = prefs.CompleteCn8
                mnuCN8.MenuItems.Item(3).Visible = allowCompleter
                _useCn8Completer = allowCompleter
            End If

            WorkArea.Active = prefs.UseWorkArea
            _switchWorkArea = prefs.SwitchWorkArea
            Gui.Grid.ColumnStyles.Centering = prefs.Centering
            prefs = Nothing

            ' The background goes on the MdiClient control, which fills the MDI area and hides the
            ' form's own background; the loop stops at the first MdiClient found.
            Dim bg As Image = Deployment.Image("background")
            If bg IsNot Nothing Then
                For Each ctrl As Control In Me.Controls
                    If TypeOf ctrl Is MdiClient Then
                        ctrl.BackgroundImage = bg
                        ctrl.BackgroundImageLayout = ImageLayout.Stretch
                        Exit For
                    End If
                Next
            End If
            Me.BackgroundImageLayout = ImageLayout.Stretch
        End Sub

        ''' <summary>
        ''' Rebuilds the extra help entries from help.xml, or cn8_help.xml in the CN8 context, in
        ''' the current language. Each Menu row with a Label adds one item. A row with a File
        ''' becomes a clickable link. A row without a File becomes a submenu, and later rows with an
        ''' empty Target go into it.
        ''' </summary>
        Private Sub AddMoreHelp()
            Dim usedKeys As List(Of MenuHandling.MenuItem) = New List(Of MenuHandling.MenuItem)()

            'Remove existing items - reset
            For Each topMenu As MenuHandling.MenuItem In mnuMain.MenuItems
                For Each subMenu As MenuHandling.MenuItem In topMenu.MenuItems
                    ' Items are collected first and removed afterwards, because removing them
                    ' inside the For Each over the same collection would break the enumeration.
                    If subMenu.DontTranslate AndAlso Not usedKeys.Contains(subMenu) Then usedKeys.Add(subMenu)
                Next subMenu
                If usedKeys.Count > 0 Then
                    For Each subMenu As MenuHandling.MenuItem In usedKeys
                        topMenu.MenuItems.Remove(subMenu)
                        subMenu.Callback = Nothing
                        subMenu.Dispose()
                    Next subMenu
                End If
                usedKeys.Clear()
            Next topMenu
            Dim helpFile As String
            If _contextName = "CN8" Then
                helpFile = Deployment.LanguageFile("cn8_help.xml")
            Else
                helpFile = Deployment.LanguageFile("help.xml")
            End If
            If File.Exists(helpFile) Then
                Dim dt As DataTable = Nothing
                Dim ds As DataSet = Nothing
                Dim lastItem As MenuHandling.MenuItem = Nothing
                Dim sr As StreamReader = Nothing
                Try
                    sr = New StreamReader(helpFile, Encoding.Default)
                    ' Nine flags, indexes 0 to 8, one for each menuIndex in the Select below. They
                    ' record which menus already got their leading separator during this call.
                    Dim menuHasMoreHelp(8) As Boolean

                    dt = New DataTable("Menu")
                    dt.Locale = CultureInfo.InvariantCulture
                    dt.Columns.Add("Label", GetType(String))
                    dt.Columns.Add("File", GetType(String))
                    dt.Columns.Add("Target", GetType(String))
                    dt.Columns.Add("Decoration", GetType(String))
                    ds = New DataSet("Help")
                    ds.Locale = CultureInfo.InvariantCulture
                    ds.Tables.Add(dt)
                    ' The columns are defined beforehand, so a row missing an element reads as
                    ' DBNull, whose ToString() is an empty string; a missing File therefore makes
                    ' a submenu and a missing Target means "continue".
                    ds.ReadXml(sr)

                    For Each row As DataRow In dt.Rows
                        Dim fileName As String = row("File").ToString()
                        Dim label As String = row("Label").ToString()
                        Dim decoration As String = row("Decoration").ToString()
                        ' A row without a label is skipped entirely and does not change lastItem,
                        ' so the next empty-Target row still goes to the same place.
                        If label = String.Empty Then Continue For

                        'normal behaviour
                        Dim separatorPosition As Integer = 0
                        Dim targetMenu As MenuHandling.MenuItem = Nothing
                        Dim menuIndex As Integer
                        ' Targets are matched after lower-casing with the invariant culture, so
                        ' "Help" and "HELP" behave like "help". An unknown target leaves
                        ' targetMenu Nothing and the row is dropped.
                        Dim target As String = row("Target").ToString().ToLower(CultureInfo.InvariantCulture)
                        If target = String.Empty Then
                            ' With no target and no open submenu the row goes to Help. With an
                            ' open submenu it goes into that submenu. menuIndex has no
                            ' initializer, so it keeps the value from the row that opened the
                            ' submenu, whose flag is already set, and no separator is added inside
                            ' the submenu.
                            If lastItem Is Nothing Then
                                targetMenu = mnuHelp
                                menuIndex = 2 'insert before last separator
                                ' Help inserts at index 4. In the non-BE list Contents, ThisForm,
                                ' Support, separator, About, the separator goes in at 4 and the
                                ' item at 4 before it. Each later row also goes in at 4, so it
                                ' lands above the rows added before it.
                                separatorPosition = 4
                            Else
                                targetMenu = lastItem
                            End If
                        Else
                            'new menu - any other menu than the current (if any)
                            lastItem = Nothing

                            Select Case target
                                Case "cn8"
                                    targetMenu = mnuCN8
                                    menuIndex = 0
                                Case "file"
                                    targetMenu = mnuFile
                                    menuIndex = 1
                                Case "help"
                                    targetMenu = mnuHelp
                                    menuIndex = 2 'insert before last separator
                                    separatorPosition = 4
                                Case "import"
                                    targetMenu = mnuImport
                                    menuIndex = 3
                                Case "maintenance"
                                    targetMenu = mnuMaintenance
                                    menuIndex = 4
                                Case "parties"
                                    targetMenu = mnuParties
                                    menuIndex = 5
                                Case "psilists"
                                    targetMenu = mnuPsiLists
                                    menuIndex = 6
                                Case "system"
                                    targetMenu = mnuSystem
                                    menuIndex = 7
                                Case "window"
                                    targetMenu = mnuWindow
                                    menuIndex = 8
                                    separatorPosition = 5
                            End Select
                        End If

                        If targetMenu IsNot Nothing Then
                            ' A fixed position beyond the menu's length is clamped: a Help menu
                            ' holding three items gets its separator and entries appended at index
                            ' 3.
                            If separatorPosition > targetMenu.MenuItems.Count Then separatorPosition = targetMenu.MenuItems.Count

                            'Initially add one separator to it
                            If Not menuHasMoreHelp(menuIndex) Then
                                Dim mnuItem As MenuHandling.MenuItem = New MenuHandling.MenuItem("-")
                                mnuItem.DontTranslate = True
                                ' Position 0 means "append". After the separator the position
                                ' becomes the item count, so in these menus entries keep their
                                ' order from the file.
                                If separatorPosition = 0 Then
                                    targetMenu.MenuItems.Add(mnuItem)
                                Else
                                    targetMenu.MenuItems.Add(separatorPosition, mnuItem)
                                End If
                                menuHasMoreHelp(menuIndex) = True
                            End If

                            If separatorPosition = 0 Then separatorPosition = targetMenu.MenuItems.Count
                            Dim addIt As MenuHandling.MenuItem
                            If fileName <> String.Empty Then
                                addIt = New MenuHandling.MenuItem(fileName)
                                If fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                                    addIt.ImageIndex = MenuHandling.ImageIndex.Pdf
                                End If
                                ' Contains is ordinal and case-sensitive here, so ".xlsx" also
                                ' gets the spreadsheet icon while ".XLS" does not; the PDF and
                                ' http tests above ignore case.
                                If fileName.Contains(".xls") Then
                                    addIt.ImageIndex = MenuHandling.ImageIndex.Xls
                                End If
                                If fileName.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                                    addIt.Underline = True
                                End If
                                If Not String.IsNullOrEmpty(decoration) Then
                                    ' Decoration matches substrings without regard to case, so one
                                    ' Decoration value may hold both "no icon" and "no underline"
                                    ' and cancel the defaults set just above.
                                    If decoration.IndexOf("no icon", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                        addIt.ImageIndex = MenuHandling.ImageIndex.Undefined
                                    End If
                                    If decoration.IndexOf("no underline", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                        addIt.Underline = False
                                    End If
                                End If
                                addIt.DontTranslate = True
                                addIt.Text = label
                                addIt.Callback = New MenuHandling.EventHandler(AddressOf AdditionalHelp_Invoke)
                                ' The link is handed to AdditionalHelp_Invoke through ToolTipText,
                                ' copied from the Key that the MenuItem(fileName) constructor
                                ' received, so the tooltip shows the target and also stores it.
                                addIt.ToolTipText = addIt.Key
                            Else
                                addIt = New MenuHandling.MenuItem()
                                addIt.DontTranslate = True
                                addIt.Text = label
                                ' A submenu entry has no callback of its own; rows with an empty
                                ' Target that follow it are added to its MenuItems.
                                lastItem = addIt
                            End If
                            targetMenu.MenuItems.Add(separatorPosition, addIt)
                            ' Help-menu entries are wired by the AddHandlers call at the end of
                            ' HelpMenu, so wiring them here too is avoided.
                            If targetMenu IsNot mnuHelp Then MenuHandling.MenuHandler.AddHandlers(addIt)
                        End If
                    Next row

                Catch ex As Exception
                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then Throw
                Finally
                    If sr IsNot Nothing Then
                        sr.Close()
                        sr = Nothing
                    End If
                    If dt IsNot Nothing Then
                        dt.Dispose()
                        dt = Nothing
                    End If
                    If ds IsNot Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                End Try
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Refreshes menu and toolbar state, the title and the user-info panel from
        ''' PsiContext.Current and OverallContext. It returns at once in CN8 mode, where none of
        ''' these PSI items exist.
        ''' </summary>
        Public Sub UpdateView()
            If Main.Cn8Mode Then Return
            Dim ctx As PsiContext = PsiContext.Current
            Dim psiSelected As Boolean = ctx IsNot Nothing

            If mnuPsiLists IsNot Nothing Then mnuPsiLists.Visible = psiSelected
            'key function list
            If mnuImport IsNot Nothing Then mnuImport.Visible = psiSelected

            'toolbar
            If psiSelected Then
                ' LineModels needs an arrival or a dispatch category on the current PSI. Under LU
                ' the button is also hidden, not just disabled, when neither category is set.
                MenuHandling.ToolBarHandler.Enabled("LineModels") = ctx.CategoryArrival <> ReturnCategory.Null OrElse ctx.CategoryDispatch <> ReturnCategory.Null
                If OverallContext.MemberState = Culture.EU.MemberState.LU Then MenuHandling.ToolBarHandler.Visible("LineModels") = MenuHandling.ToolBarHandler.Enabled("LineModels")
            Else
                MenuHandling.ToolBarHandler.Enabled("LineModels") = False
            End If
            MenuHandling.ToolBarHandler.Enabled("PsiGoodsCodes") = psiSelected
            MenuHandling.ToolBarHandler.Enabled("PsiPartners") = psiSelected
            MenuHandling.ToolBarHandler.Enabled("NetMassFactors") = psiSelected
            MenuHandling.ToolBarHandler.Enabled("StatisticalFormulas") = psiSelected
            MenuHandling.ToolBarHandler.Enabled("MinMaxRanges") = psiSelected

            'menu
            MenuHandling.MenuHandler.Enabled("Edit") = psiSelected
            MenuHandling.MenuHandler.Enabled("OfficialOutput") = psiSelected
            MenuHandling.MenuHandler.Enabled("DraftOutput") = psiSelected
            ' The thresholds differ by action: ChangePSI and PsiCopy need at least two declarants,
            ' MultiPsiImport one. With a single declarant, MultiPsiImport is enabled and the other
            ' two are not.
            MenuHandling.MenuHandler.Enabled("ChangePSI") = OverallContext.CcDeclarants.Count > 1
            MenuHandling.MenuHandler.Enabled("ListDeclarations") = psiSelected
            MenuHandling.MenuHandler.Enabled("Report") = psiSelected
            MenuHandling.MenuHandler.Enabled("MultiPsiImport") = OverallContext.CcDeclarants.Count > 0
            MenuHandling.MenuHandler.Enabled("PsiCopy") = OverallContext.CcDeclarants.Count > 1
            If mnuChangePsi IsNot Nothing Then mnuChangePsi.Enabled = OverallContext.CcDeclarants.Count > 1

            If mnuEdiSettings IsNot Nothing Then
                ' Visibility follows the OfficialBy flags, while creation in IdepModeMenu depended
                ' on the Enabled variants; the separator mirrors the item.
                mnuEdiSettings.Visible = OverallContext.OfficialByEmail OrElse OverallContext.OfficialByTelecom OrElse OverallContext.OfficialByFtp OrElse OverallContext.OfficialByPost
                mnuSepEdi.Visible = mnuEdiSettings.Visible
            End If

            If mnuDeclarationMaintenance IsNot Nothing Then
                mnuDeclarationMaintenance.Enabled = psiSelected
            End If

            If mnuApproveAll IsNot Nothing Then
                ' DK shows ApproveAll whatever the TPD state; other member states show it only
                ' while TPD is active. Either way it needs a current PSI to be enabled.
                If OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    mnuApproveAll.Visible = True
                Else
                    mnuApproveAll.Visible = OverallContext.TpdActive
                End If
                mnuApproveAll.Enabled = psiSelected
            End If

            'context menu on NotifyIcon
            Dim myContextMenu As System.Windows.Forms.ContextMenu = Me.ContextMenu
            If myContextMenu IsNot Nothing Then
                For Each mnu As MenuHandling.MenuItem In myContextMenu.MenuItems
                    Dim associated As MenuHandling.MenuItem = Nothing
                    Select Case mnu.Key
                        Case "ApproveAll"
                            associated = mnuApproveAll
                        Case "ChangePSI"
                            associated = mnuChangePsi
                    End Select
                    If associated IsNot Nothing Then
                        mnu.Enabled = associated.Enabled
                        mnu.Visible = associated.Visible
                    End If
                Next mnu
            End If

            'title
            If psiSelected Then
                ' With a PSI selected the caption becomes "<title> - <formatted id> (<name>)",
                ' using the invariant culture for the format.
                Me.Text = String.Format(CultureInfo.InvariantCulture, "{0} - {1} ({2})", _applicationTitle, Formatters.FormatPsi(ctx.Id), ctx.Name)
            Else
                Me.Text = _applicationTitle
            End If

            ' The panel shows "<user id> - <role>", where role is SuperUser, Modify or Consult in
            ' that order of priority, with " & TPD" added while TPD is active.
            Dim userVerb As String
            Dim userPart As String = OverallContext.User.Id & " - "
            If OverallContext.User.IsSuperUser Then
                userVerb = userPart & Localisation.ResourceManager.GetCaption("SuperUser", _contextName)
            ElseIf OverallContext.User.EditAllowed Then
                userVerb = userPart & Localisation.ResourceManager.GetCaption("Modify", _contextName)
            Else
                userVerb = userPart & Localisation.ResourceManager.GetCaption("Consult", _contextName)
            End If
            If OverallContext.TpdActive Then userVerb &= " & " & Localisation.ResourceManager.GetCaption("TPD", _contextName)

            UserInfo = userVerb
        End Sub

        Private Sub sbStatus_PanelClick(ByVal sender As Object, ByVal e As System.Windows.Forms.StatusBarPanelClickEventArgs) _
           Handles sbStatus.PanelClick
            ' Only a left double-click on the user-info panel opens the TPD dialog; other buttons,
            ' single clicks and other panels are ignored.
            If e.Button <> MouseButtons.Left OrElse e.Clicks <> 2 Then Exit Sub
            If e.StatusBarPanel Is pnlUserInfo Then SetTPD_Invoke(sender)
        End Sub

        <Browsable(False)> _
        Private Property UserInfo() As String
            Get
                Return pnlUserInfo.Text
            End Get
            Set(ByVal Value As String)
                pnlUserInfo.Text = Value
            End Set
        End Property

        Public ReadOnly Property ProgressBar() As Gui.Controls.ProgressBarProvider
            Get
                Return _progressBarProvider
            End Get
        End Property

#Region "TOP MENU-ACTIONS "

        ''' <summary>
        ''' Switch to the specified PSI = changes PSI context, closes open forms of the old context, sets window menu toolbuttons
        ''' and translates other toolbuttons.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        Public Function SwitchPsi(ByVal id As String) As Boolean
            ' Public entry with no prompt. It returns False when the id is already current or when
            ' open PSI forms refuse to close.
            Return SwitchPsi(id, False)
        End Function

        ''' <summary>
        ''' 13.01.14: possibility to be called by "Change PSI" toolbar button: when Psi is not specified,
        ''' then a prompt will appear for psi selection.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        Private Function SwitchPsi(ByVal id As String, ByVal prompt As Boolean) As Boolean
            ' In prompt mode the picker opens with the current PSI preselected; cancelling returns
            ' Nothing and the method returns False without touching any state.
            If prompt Then
                id = Prompting.ListPicker.PickValue(Prompting.PickTable.Psis, PsiContext.CurrentId)
                If id Is Nothing Then Return False
            End If
            If PsiContext.IsCurrentId(id) Then Return False

            ' The work area is saved before the forms of the "Psi" context are closed. If any of
            ' them refuses, nothing is switched and the old PSI stays current.
            WorkArea.Save()
            If Not ViewX.Manager.CloseForms("Psi") Then Return False
            If PsiContext.SetCurrentId(id) Then
                UpdateView()
                ' A Nothing id, as SwitchToSafeMode passes, only clears the context and refreshes
                ' the view; no warnings, checks or lists follow.
                If id IsNot Nothing Then
                    Try
                        ' Periodic cache refresh is held off while the checks run and the lists
                        ' open. The Finally turns it back on even when a check throws.
                        Caching.CacheManager.SuspendPeriodicRefresh = True
                        If Not SuppressWarnings Then
                            ' Under LU the deadline warning runs only when the new PSI has an
                            ' arrival or dispatch category; elsewhere it always runs unless
                            ' warnings are suppressed.
                            If OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse PsiContext.Current.CategoryArrival <> ReturnCategory.Null OrElse PsiContext.Current.CategoryDispatch <> ReturnCategory.Null Then _
                               Operations.Warnings.WarnDeadline(False, Nothing)
                            Operations.Psi.PerformChecks(Nothing, PsiContext.Current.Connection)
                        End If
                        ' Without the work-area preference the returns list always opens; with it,
                        ' a failed restore falls back to the returns list, and a successful one
                        ' only pumps messages.
                        If Not _switchWorkArea Then
                            Me.Returns_Invoke(Nothing)
                        ElseIf Not WorkArea.Restore() Then
                            Returns_Invoke(Nothing)
                        Else
                            Application.DoEvents()
                        End If
                    Catch ex As Exception
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then Throw
                    Finally
                        Caching.CacheManager.SuspendPeriodicRefresh = False
                    End Try
                End If
            End If
            Application.DoEvents()
            Return True
        End Function

        ''' <summary>
        ''' copy a new psi if there is not yet a psi present in the application at all
        ''' </summary>
        ''' <returns></returns>
        Private Function AddPsi() As Boolean
            ' Runs only for a super user in full, non-safe mode when no declarant exists yet. It
            ' opens the PSI list and asks its actor to add one; OnLoad calls it on every start.
            If Main.Cn8Mode Then Return False
            If OverallContext.SafeMode Then Return False
            If OverallContext.CcDeclarants.Count > 0 Then Return False
            If Not OverallContext.User.IsSuperUser Then Return False

            'If we are here, the PSI handling is active and we have Admin rights
            Psis_Invoke(Nothing)
            Dim psiList As PsiListActor = CType(FindActor(GetType(PsiListActor)), PsiListActor)
            If psiList Is Nothing Then Return False

            Return psiList.AddPsi()

        End Function

        ''' <summary>
        ''' Returns the actor of the first MDI child ListForm whose actor is exactly of actorType.
        ''' Subclasses do not match, and Nothing is returned when no such child is open.
        ''' </summary>
        Public Function FindActor(ByVal actorType As Type) As ActorX.ListActor
            For Each subForm As Form In Me.MdiChildren
                Dim lf As ViewX.ListForm = TryCast(subForm, ViewX.ListForm)
                If lf Is Nothing Then Continue For
                Dim act As ActorX.ActorBase = lf.Actor
                If act.GetType() IsNot actorType Then Continue For
                Return CType(act, ActorX.ListActor)
            Next subForm
            Return Nothing
        End Function

        Private Function SpawnList(ByVal actorType As Type) As Boolean
            Return SpawnList(actorType, False)
        End Function

        ''' <summary>
        ''' The actor is created by reflection with one Boolean argument,
        ''' OverallContext.User.EditAllowed, so any actor type passed here needs a public
        ''' constructor taking a single Boolean. With needPsi set, nothing happens and False is
        ''' returned when no PSI is current.
        ''' </summary>
        Private Function SpawnList(ByVal actorType As Type, ByVal needPsi As Boolean) As Boolean
            'lists that are not companies will require a company ID (needPsi=true)
            If needPsi AndAlso PsiContext.Current Is Nothing Then Return False

            'Call a listActor when a form is not yet open.
            Dim spawnedActor As ActorX.ListActor = CType(Activator.CreateInstance(actorType, New Object() {OverallContext.User.EditAllowed}), ActorX.ListActor)

            Return ShowList(spawnedActor)
        End Function

        Private Function ShowList(ByVal spawnedActor As ActorX.ListActor) As Boolean
            If spawnedActor Is Nothing Then Return False

            ' The ListForm takes this window as its parent and is shown immediately, so FindActor
            ' can find the new actor as soon as this returns.
            Dim managedList As ViewX.ListForm = New ViewX.ListForm(spawnedActor, Me)
            managedList.Show()
            Return True
        End Function

        Public Sub ShowReturnsList()
            Me.Returns_Invoke(Nothing)
        End Sub

        ''' <summary>
        ''' Returns True when the list is already open. This is the precondition that DoApproveAll,
        ''' AddAndImport_Invoke and Preferences_Invoke rely on before they look up the
        ''' ReturnListActor.
        ''' </summary>
        Private Function Returns_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("ReturnHeaders") Then Return True
            Return SpawnList(GetType(ReturnListActor), True)
        End Function

        Private Function DraftOutput_Invoke(ByVal sender As Object) As Boolean
            ' When the returns list is open its actor produces the output, with True as second
            ' argument; otherwise, or if that actor cannot be found, the generic output routine is
            ' used.
            If ViewX.Manager.FormExists("ReturnHeaders") Then
                Dim rla As ReturnListActor = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
                If rla Is Nothing Then Return Output.Utility.CallOutput(Output.Kind.Draft)
                Return rla.CallOutput(Output.Kind.Draft, True)
            End If
            Return Output.Utility.CallOutput(Output.Kind.Draft)
        End Function

        Private Function OfficialOutput_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("ReturnHeaders") Then
                Dim rla As ReturnListActor = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
                If rla Is Nothing Then Return Output.Utility.CallOutput(Output.Kind.Official)
                Return rla.CallOutput(Output.Kind.Official, True)
            End If
            Return Output.Utility.CallOutput(Output.Kind.Official)
        End Function

        Private Function Log_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("EdiLog") Then Return True
            Return SpawnList(GetType(EdiLogListActor), False)
        End Function

        Private Function ListDeclarations_Invoke(ByVal sender As Object) As Boolean
            ' The overview opens with False where DeleteHeaders_Invoke passes EditAllowed, so this
            ' declaration overview never follows the user's edit right.
            If ViewX.Manager.FormExists(OverviewListActor.OverviewMode.Returns.ToString()) Then Return True
            Dim ola As OverviewListActor = New OverviewListActor(OverviewListActor.OverviewMode.Returns, False)
            Dim managedList As New Views.OverviewList(ola, Me)
            managedList.Show()
            Return True
        End Function

        Private Function Cn8Completer_Invoke(ByVal sender As Object) As Boolean

            If Not _useCn8Completer Then Return False

            ' The completer is created on first use and reused afterwards. Setting WindowState and
            ' Visible before Show brings back a window the user minimised or hid.
            If _cn8Completer Is Nothing Then
                _cn8Completer = New Cn8Completer
            End If
            _cn8Completer.WindowState = FormWindowState.Normal
            _cn8Completer.Visible = True
            _cn8Completer.Show()
            Return True
        End Function

        ''' <summary>
        ''' Called from CN8 lookups in other forms. The first call creates and shows the completer;
        ''' later calls do nothing once the user has hidden it, so closing the window is respected.
        ''' </summary>
        Public Sub SynchroniseCn8Completer(ByVal cn8Code As String, ByVal filler As CN8.Browser.FillerMethod, ByVal originator As Form)
            If Not _useCn8Completer Then Return

            If _cn8Completer Is Nothing Then
                _cn8Completer = New Cn8Completer
                _cn8Completer.Show()
            ElseIf Not _cn8Completer.Visible Then
                Return
            End If
            _cn8Completer.Synchronise(cn8Code, filler, originator)
        End Sub

        Private Function Report_Invoke(ByVal sender As Object) As Boolean
            Output.Utility.CallOutput(Output.Kind.Report)
            Return True
        End Function

        Private Function ViewDeadLines_Invoke(ByVal sender As Object) As Boolean
            Prompting.ListPicker.PickValue(Prompting.PickTable.Deadlines)
            Return True
        End Function

        Public Function ExitInvoke(ByVal sender As Object) As Boolean
            ' The cursor is reset before Close because EndApplication treats a wait cursor as a
            ' busy application and would ask whether to interrupt.
            _ignoreClosing = True
            Cursor = Cursors.Default
            Me.Close()

            Return True
        End Function

        'MASTER DATA-----------------------------------------------------------------------------
        Private Function NetMassFactors_Invoke(ByVal sender As Object) As Boolean
            ' The master-data lists below share one pattern: reuse an open form of that name,
            ' otherwise open the list only when a PSI is current, returning False when none is.
            If ViewX.Manager.FormExists("NetMassFactors") Then Return True
            Return SpawnList(GetType(FactorListActor), True)
        End Function

        Private Function LineModels_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("LineModels") Then Return True
            Return SpawnList(GetType(LineModelListActor), True)
        End Function

        Private Function StatisticalFormulas_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("StatisticalFormulas") Then Return True
            Return SpawnList(GetType(FormulaListActor), True)
        End Function

        Private Function PsiPartners_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("PsiPartners") Then Return True
            Return SpawnList(GetType(PartnerListActor), True)
        End Function

        Private Function PsiGoodsCodes_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("PsiGoodsCodes") Then Return True
            Return SpawnList(GetType(GoodsCodeListActor), True)
        End Function

        Private Function MinMaxRanges_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("MinMaxRanges") Then Return True
            Return SpawnList(GetType(MinMaxRangeListActor), True)
        End Function

        Private Function PsiCopy_Invoke(ByVal sender As Object) As Boolean
            ' A copy that did not happen returns True with nothing refreshed. After a copy, the
            ' PSI caches are reloaded and each open ListForm child re-reads its rows.
            If Not PsiActor.CopyPsiData(PsiContext.CurrentId) Then Return True

            PsiContext.RefreshCaches()
            For Each subForm As Form In MdiChildren
                Dim psiList As ViewX.ListForm = TryCast(subForm, ViewX.ListForm)
                If psiList Is Nothing Then Continue For
                psiList.RefreshList()
            Next

            Return True
        End Function

        Private Function Psis_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("Declarants") Then Return True
            ' The PSI and user lists do not need a current PSI, so they can be opened before any
            ' declarant exists, as AddPsi does.
            Return SpawnList(GetType(PsiListActor))
        End Function

        Private Function Users_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("Users") Then Return True
            Return SpawnList(GetType(UsersListActor))
        End Function

        Private Function SetTPD_Invoke(ByVal sender As Object) As Boolean
            Dim tpdActor As TpdActor = New TpdActor
            Dim tpdView As TpdDetails = New TpdDetails(tpdActor)
            ' The dialog is disposed right after ShowDialog. On OK, UpdateView refreshes the TPD
            ' suffix in the user panel and the TPD-dependent visibility of ApproveAll.
            Dim result As DialogResult = tpdView.ShowDialog(Me)
            tpdView.Dispose()
            If result = DialogResult.OK Then
                UpdateView()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Public entry that forwards the Boolean as the sender: True approves across all
        ''' declarants, False only the current PSI.
        ''' </summary>
        Public Sub ApproveAll(ByVal allPsis As Boolean)
            ApproveAll_Invoke(allPsis)
        End Sub
        ''' <summary>
        ''' Approves the returns of one PSI, switching to it first if needed. A failed switch yields
        ''' an error count of -99999, which the caller treats as "stop the whole run"; any other
        ''' failure yields zero counts so the run continues.
        ''' </summary>
        Private Function DoApproveAll(ByVal psi As String) As ApproveAllResult
            Try

                'SWITCH PSI------------------------------------------------------
                If Not psi.Equals(PsiContext.CurrentId) Then
                    If Not SwitchPsi(psi) Then _
                        Return New ApproveAllResult(-99999, -99999, 0)
                End If

                If Not Returns_Invoke(Nothing) Then _
                   Return New ApproveAllResult(0, 0, 0)
                Dim listActor As ReturnListActor = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
                If listActor Is Nothing Then _
                   Return New ApproveAllResult(0, 0, 0)

                Return listActor.ApproveAll()
            Catch ex As Exception
                EH.Handler.Report(ex, psi)
                If EH.Handler.IsCritical(ex) Then Throw
                Return New ApproveAllResult(0, 0, 0)
            End Try
        End Function

        Private Function ApproveAll_Invoke(ByVal sender As Object) As Boolean
            Dim allPsis As Boolean
            ' A Boolean sender chooses the scope; a click on the menu item passes the item itself
            ' and therefore approves all PSIs.
            If TypeOf sender Is Boolean Then
                allPsis = CType(sender, Boolean)
            Else
                allPsis = True
            End If

            Dim operationDescription As String = mnuApproveAll.Text.Replace("&", String.Empty)

            ' Tested before the Try, so a refusal returns without reaching the Finally that
            ' releases the lock and resets the progress bar.
            If Not Operations.Support.MaintenanceOperationPossible("ApproveAll") Then Return False

            Dim saveWorkarea As Boolean = WorkArea.Active
            Try
                Caching.CacheManager.SuspendPeriodicRefresh = True
                ' The progress maximum is the declarant count even in single-PSI mode, where the
                ' loop makes only one step.
                ProgressBar.Configure(0, OverallContext.CcDeclarants.Count, 1, operationDescription)
                ProgressBar.MayInterrupt = True
                _suppressWarnings = True
                Dim startPsi As String = PsiContext.CurrentId

                WorkArea.Active = False
                ' Cancelling here still runs the Finally, which restores refresh, the work area,
                ' the warning flag, the progress bar and the lock.
                If Not Localisation.Message.Confirm("StartOperation", operationDescription) Then Return False

                'ready------------------
                Dim declarantCache As New Caching.Cache("Declarants")
                If allPsis Then
                    For Each item As Caching.CacheItem In OverallContext.CcDeclarants
                        declarantCache.Add(item.Key, item.Description)
                    Next
                Else
                    declarantCache.Add(PsiContext.CurrentId, PsiContext.CurrentId)
                End If

                Dim psiNumber As Integer
                Dim errorCount As Integer
                Dim approveCount As Integer
                For Each psi As Caching.CacheItem In declarantCache
                    psiNumber += 1
                    ProgressBar.Increment(Formatters.FormatPsi(psi.Key))
                    Dim approved As ApproveAllResult = DoApproveAll(psi.Key)
                    ' A negative error count, the -99999 switch failure, ends the run without
                    ' adding that PSI's counts; an interrupt from the progress button ends it
                    ' after the current PSI.
                    If approved.ErrorCount < 0 Then Exit For
                    errorCount += approved.ErrorCount
                    approveCount += approved.ApproveCount
                    If ProgressBar.Interrupted Then Exit For
                Next psi

                WorkArea.Active = saveWorkarea
                ' The run ends on the PSI that was current at its start. If that is already
                ' current, SwitchPsi returns False and changes nothing.
                SwitchPsi(startPsi)

                'summarise
                Dim summary As New StringBuilder
                ' Three summary lines give the PSIs processed, the returns approved and the
                ' errors, and become the detail text of the complete or aborted message.
                summary.AppendFormat("   {0}: {1}{2}", Localisation.ResourceManager.GetCaption("Psis", "Summary"), psiNumber, Environment.NewLine)
                summary.AppendFormat("   {0}: {1}{2}", Localisation.ResourceManager.GetCaption("ReturnHeaders", "Summary"), approveCount, Environment.NewLine)
                summary.AppendFormat("   {0}: {1}{2}", Localisation.ResourceManager.GetCaption("Errors", "Summary"), errorCount, Environment.NewLine)

                If ProgressBar.Interrupted Then
                    Localisation.Message.ShowInformation("OperationAborted", operationDescription, summary.ToString())
                Else
                    Localisation.Message.ShowInformation("OperationComplete", operationDescription, summary.ToString())
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                Caching.CacheManager.SuspendPeriodicRefresh = False
                Operations.Support.ReleaseLock()
                ProgressBar.Reset()
                _suppressWarnings = False
                WorkArea.Active = saveWorkarea
            End Try
            Return True
        End Function

        Private Function ChangePsi_Invoke(ByVal sender As Object) As Boolean
            Return SwitchPsi(Nothing, True)
        End Function

        Private Function ExchangeRates_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("ExchangeRates") Then Return True
            ' Exchange rates use their own list form type, not the generic ListForm of SpawnList,
            ' and need no current PSI.
            Dim lma As New ExchangeRateListActor(OverallContext.User.EditAllowed)
            Dim ler As New ExchangeRateList(lma, Me)
            ler.Show()
            Return True
        End Function

        Private Function Formats_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("ImportDefinitions") Then Return True
            Return SpawnList(GetType(ImportDefinitionListActor))
        End Function

        Private Function Export_Invoke(ByVal sender As Object) As Boolean
            Dim mnu As MenuHandling.MenuItem = TryCast(sender, MenuHandling.MenuItem)
            If mnu Is Nothing Then Return False

            ' The menu Key, such as "CountryCodes", is passed on as the kind of metadata to
            ' export; a non-menu sender returns False.
            Return ErpSupport.Exporter.ExportMetadata(mnu.Key)
        End Function

        ''' <summary>
        ''' Opens the returns list if needed and asks its actor for a new header in Add mode. Every
        ''' ReturnDetails child whose actor is in Add mode is then flagged to start an import once
        ''' the header is created; only forms already among the MDI children at that point are
        ''' flagged.
        ''' </summary>
        Private Function AddAndImport_Invoke(ByVal sender As Object) As Boolean
            Dim rla As ReturnListActor = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
            If rla Is Nothing Then
                If Not Returns_Invoke(Nothing) Then Return False '(first open the returns list)
                rla = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
                If rla Is Nothing Then Return False
            End If

            rla.ShowHeaderDetails(ActorX.Mode.Add, Nothing)

            For Each subForm As Form In MdiChildren
                Dim rdf As ReturnDetails = TryCast(subForm, ReturnDetails)
                If rdf Is Nothing Then Continue For
                Dim rma As ReturnActor = TryCast(rdf.Actor, ReturnActor)
                If rma Is Nothing Then Continue For
                If rma.Mode <> ActorX.Mode.Add Then Continue For
                rma.StartImportAfterCreate = True
            Next
        End Function

        Private Function DeclarationImport_Invoke(ByVal sender As Object) As Boolean
            Return ImportDeclaration()
        End Function

        Private Function ImportPSIGoodsCodes_Invoke(ByVal sender As Object) As Boolean
            ' The three per-list imports share one order: an import definition of the matching
            ' type must exist, the list is opened or reused, its actor is found, and DoImport runs
            ' with no arguments.
            If Not ImportDefinitionExists(ImportType.PsiGoodsCode) Then Return False
            If Not PsiGoodsCodes_Invoke(Nothing) Then Return False
            Dim pga As GoodsCodeListActor = CType(Me.FindActor(GetType(GoodsCodeListActor)), GoodsCodeListActor)
            If pga Is Nothing Then Return False
            pga.DoImport(Nothing)
        End Function

        Private Function ImportExchangeRates_Invoke(ByVal sender As Object) As Boolean
            If Not ImportDefinitionExists(ImportType.ExchangeRate) Then Return False
            If Not ExchangeRates_Invoke(Nothing) Then Return False
            Dim era As ExchangeRateListActor = CType(Me.FindActor(GetType(ExchangeRateListActor)), ExchangeRateListActor)
            If era Is Nothing Then Return False
            era.DoImport(Nothing)
        End Function

        Private Function ImportPartnerVats_Invoke(ByVal sender As Object) As Boolean
            If Not ImportDefinitionExists(ImportType.TradePartner) Then Return False
            If Not PsiPartners_Invoke(Nothing) Then Return False
            Dim psa As PartnerListActor = CType(Me.FindActor(GetType(PartnerListActor)), PartnerListActor)
            If psa Is Nothing Then Return False
            psa.DoImport(Nothing)
        End Function

        ''' <summary>
        ''' A definition matches when its cached Description equals the enum name of findType.
        ''' Otherwise the user is told to create a format first, named by the localised ImportType
        ''' caption.
        ''' </summary>
        Private Shared Function ImportDefinitionExists(ByVal findType As ImportType) As Boolean
            For Each importDefinition As Caching.CacheItem In OverallContext.CcImportDefinitions
                If importDefinition.Description <> findType.ToString() Then Continue For
                Return True
            Next importDefinition

            Dim msgToShow As String = Localisation.ResourceManager.GetCaption(findType.ToString(), "ImportType")

            Localisation.Message.ShowWarning("CreateFormatFirst", msgToShow)
            Return False
        End Function

        'MULTI PSI IMPORT-------------------------------------------------------------------
        Public Function ImportDeclaration() As Boolean
            Dim lineModelActor As LineListActor = Nothing
            If Not ImportDefinitionExists(ImportType.Line) Then Return False

            '1. We verify whether a line list has to be spawned (not needed if a list is already open).
            lineModelActor = GetWritableLineList()
            If lineModelActor Is Nothing Then
                Dim listActor As ReturnListActor = CType(Me.FindActor(GetType(ReturnListActor)), ReturnListActor)
                If Not listActor Is Nothing Then
                    ' The actor's default indexer, given SingleRow, returns the single selected
                    ' row, or Nothing when no single row is selected.
                    Dim sel As Gui.Grid.Selection = listActor(Gui.Grid.SelectionKind.SingleRow)
                    If Not sel Is Nothing AndAlso Not Rows.Utility.GetBoolean(sel.Row, "IsApproved") Then
                        listActor.ShowLinesList(sel.Row)
                        lineModelActor = GetWritableLineList()
                    End If
                End If
            End If

            '2. Now we can import, of course only if there is a linelist open.
            If Not lineModelActor Is Nothing Then
                lineModelActor.ImportLines(Nothing)
            Else
                Localisation.Message.ShowWarning("SelectDeclarationFirst")
            End If
        End Function

        ''' <summary>
        ''' Looks among the MDI children for the single LineList whose actor is not in Consult mode.
        ''' A second one gives a warning and Nothing, so the import never has to guess the target;
        ''' the first match has already been restored and brought to front by then.
        ''' </summary>
        Private Function GetWritableLineList() As LineListActor
            '1. We verify whether a line list has to be spawned (not needed if a list is already open).
            Dim newLineListActor As LineListActor = Nothing
            For Each subForm As Form In MdiChildren
                ' Only LineList forms count, and lists in Consult mode are skipped.
                If Not subForm.IsMdiChild Then Continue For
                If Not TypeOf subForm Is LineList Then Continue For
                Dim lineListForm As ViewX.ListForm = TryCast(subForm, ViewX.ListForm)
                If lineListForm Is Nothing Then Continue For
                Dim listActor As LineListActor = CType(lineListForm.Actor, LineListActor)
                If listActor.Mode = ActorX.Mode.Consult Then Continue For
                If newLineListActor IsNot Nothing Then
                    Localisation.Message.ShowWarning("MultipleOpenReturns")
                    Return Nothing
                End If
                newLineListActor = listActor
                If newLineListActor IsNot Nothing Then
                    'editable line found; move mdi management to it
                    If subForm.WindowState = FormWindowState.Minimized Then subForm.WindowState = FormWindowState.Normal
                    subForm.BringToFront()
                End If
            Next subForm
            Return newLineListActor
        End Function

        Private Function MultiPsiImport_Invoke(ByVal sender As Object) As Boolean
            ' Modal dialog whose import manager is created without arguments and disposed after
            ' the dialog closes, along with the dialog itself.
            Dim pdf As ImportDetails = New ImportDetails(ImportType.MultiPsi)
            Dim mpi As Import.Manager = New Import.Manager(Nothing, Nothing)
            pdf.ImportHandler = mpi
            pdf.ShowDialog(Me)
            pdf.Dispose()
            mpi.Dispose()
            mpi = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Called when the logview is closed, because the other version does not
        ''' work when one of the child dialogues has a modeless window, eg the detail
        ''' window of Import Errors.
        ''' </summary>
        Public Sub CloseImportLog()
            If _importLogView Is Nothing OrElse _importLogView.IsDisposed Then Return
            ' Clearing MdiParent before Close detaches the log from this window first; the summary
            ' above gives the case where the other way of closing does not work.
            _importLogView.MdiParent = Nothing
            _importLogView.Close()
            _importLogView.Dispose()
        End Sub


        Private Function ImportLog_Invoke(ByVal sender As Object) As Boolean
            'existing form? ---------------------------
            If _importLogView IsNot Nothing AndAlso Not _importLogView.IsDisposed Then
                ' A live log window is re-attached to this parent and selected instead of being
                ' rebuilt from file.
                _importLogView.MdiParent = Me
                _importLogView.Select()
                Return True
            End If
            'a fresh start ----------------------------
            If File.Exists(Deployment.Deploy("ImportLog")) Then
                Dim importLog As Import.Schemas.ImportLog = New Import.Schemas.ImportLog
                importLog.ReadXml(Deployment.Deploy("ImportLog"))

                ' The log type comes from the description of the first Information record, parsed
                ' as an ImportType name; a name that is not in the enum makes Enum.Parse throw.
                ' Without the log file nothing opens, and True is still returned.
                Dim logDescription As String = importLog.Information(0).Description
                Dim logType As ImportType = CType([Enum].Parse(GetType(ImportType), logDescription), ImportType)
                _importLogView = New ImportLogView(importLog, logType)
                _importLogView.MdiParent = Me
                _importLogView.Show()
            End If
            Return True

        End Function

        Private Function AdminParameters_Invoke(ByVal sender As Object) As Boolean
            Dim dat As AdminParametersActor = New AdminParametersActor
            Dim daf As AdminParameters = New AdminParameters(dat)
            ' The dialog is disposed before the result is checked. On OK, UpdateView picks up
            ' changed parameters such as the deadline and TPD flags.
            Dim result As DialogResult = daf.ShowDialog(Me)
            daf.Dispose()
            If result = DialogResult.OK Then
                Me.UpdateView()
            End If
            Return True
        End Function

        Private Function SelectPrinter_Invoke(ByVal sender As Object) As Boolean
            Dim tmp As PrinterSetup
            tmp = New PrinterSetup
            tmp.ShowDialog(Me)
            tmp.Dispose()
            Return True
        End Function

        Private Function Preferences_Invoke(ByVal sender As Object) As Boolean
            Dim prefs As Views.Preferences = New Views.Preferences
            Dim dlgResult As DialogResult = prefs.ShowDialog(Me)
            If dlgResult = DialogResult.OK Then
                ' Accepted preferences are pushed into shared settings on other classes, so they
                ' take effect for forms opened afterwards as well as the completer state here.
                EntryControls.AnyEntry.AutomaticTab = prefs.AutomaticTabSetting
                ViewX.ManagedForm.EnterAsTab = prefs.EnterAsTabSetting
                ViewX.ManagedForm.LocalToolBar = prefs.LocalToolBarSetting
                _switchWorkArea = prefs.SwitchWorkAreaSetting
                Gui.Grid.ColumnStyles.Centering = prefs.CenteringSetting
                CN8.Browser.AutoClose = prefs.AutoCloseCn8Setting
                If mnuCN8.Visible Then
                    ' Turning the completer off disposes any existing instance, so the next time
                    ' it is enabled a fresh one is created.
                    If prefs.CompleteCn8Setting AndAlso MsAllowsCn8Completer() Then
                        mnuCN8.MenuItems(3).Visible = True
                        _useCn8Completer = True
                    Else
                        If Not _cn8Completer Is Nothing Then
                            CType(_cn8Completer, IDisposable).Dispose()
                            _cn8Completer = Nothing
                        End If
                        mnuCN8.MenuItems(3).Visible = False
                        _useCn8Completer = False
                    End If
                End If
                ' When list settings changed, the returns list is closed and reopened only if
                ' closing succeeded, so the list shows the new settings.
                If prefs.ListsAffected AndAlso ViewX.Manager.CloseForms("ReturnHeaders") Then _
                   Returns_Invoke(Nothing)
            End If
            prefs.Dispose()
            prefs = Nothing
            Return True
        End Function

        Private Function Views_Invoke(ByVal sender As Object) As Boolean
            Dim vegf As Extensions.View.ViewEditor = Nothing
            Try
                vegf = New Extensions.View.ViewEditor()
                ' On OK with affected lists, the related line forms are closed through
                ' ViewX.Manager.CloseForms; no list is reopened here.
                If vegf.ShowDialog(Me) = DialogResult.OK Then
                    'Refresh changed views  
                    If vegf.ListsAffected Then ViewX.Manager.CloseForms("ReturnLines ")
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                If vegf IsNot Nothing Then
                    vegf.Dispose()
                    vegf = Nothing
                End If
            End Try
        End Function

        Private Function EdiSettings_Invoke(ByVal sender As Object) As Boolean
            Dim edis As Views.EdiSettings = New Views.EdiSettings
            edis.ShowDialog(Me)
            edis.Dispose()
            Return True
        End Function

        Private Function Recipient_Invoke(ByVal sender As Object) As Boolean
            Prompting.ListPicker.PickValue(Prompting.PickTable.CollectionCentres)
            Return True
        End Function

        Private Function Archive_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists(OverviewListActor.OverviewMode.Archive.ToString()) Then Return True
            Dim ola As OverviewListActor = New OverviewListActor(OverviewListActor.OverviewMode.Archive, False)
            Dim managedList As New Views.OverviewList(ola, Me)
            managedList.Show()
            Return True
        End Function


        Private Function DeArchive_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("Archives") Then Return True

            Dim lma As DeArchiveListActor = New DeArchiveListActor(OverallContext.User.EditAllowed)
            Dim ler As FileList = New FileList(lma, Me)
            ler.Show()
            Return True
        End Function

        Private Function DeleteHeaders_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists(OverviewListActor.OverviewMode.DeleteHeaders.ToString()) Then Return True
            ' Unlike the other overview modes, this one gets the user's edit right, since deleting
            ' headers changes data.
            Dim ola As OverviewListActor = New OverviewListActor(OverviewListActor.OverviewMode.DeleteHeaders, OverallContext.User.EditAllowed)
            Dim managedList As New Views.OverviewList(ola, Me)
            managedList.Show()
            Return True
        End Function

        Private Function Backup_Invoke(ByVal sender As Object) As Boolean
            Try
                ' The whole window is disabled during the backup; the Finally enables it again
                ' even when Backup throws.
                Me.Enable(False)
                Return Maintenance.BackupRestore.Backup()
            Finally
                Me.Enable(True)
            End Try
        End Function

        Private Function Restore_Invoke(ByVal sender As Object) As Boolean
            If ViewX.Manager.FormExists("Restore") Then Return True
            Dim lma As RestoreListActor = New RestoreListActor(OverallContext.User.EditAllowed)
            Dim ler As FileList = New FileList(lma, Me)
            ler.Show()
            Return True
        End Function

        Private Function Compact_Invoke(ByVal sender As Object) As Boolean
            Dim isRepair As Boolean = False
            Dim mnu As MenuHandling.MenuItem = TryCast(sender, MenuHandling.MenuItem)
            ' A sender that is not a menu item means compact; only the item with Key "Repair"
            ' selects repair.
            If mnu IsNot Nothing Then _
                isRepair = mnu.Key = "Repair"
            Dim szOperation As String

            If isRepair Then
                szOperation = Localisation.ResourceManager.GetCaption("Repair", _contextName)
                If Not Operations.Support.MaintenanceOperationPossible("Repair") Then Return False
            Else
                szOperation = Localisation.ResourceManager.GetCaption("Compact", _contextName)
                If Not Operations.Support.MaintenanceOperationPossible("Compact") Then Return False
            End If
            Dim connectionsClosed As Boolean
            Try
                ' The confirmation sits inside the Try, so cancelling still releases the
                ' maintenance lock in the Finally.
                If Not Localisation.Message.Confirm("StartOperation", szOperation) Then Return False
                WorkArea.Save()
                '1:close everything-------------------------------- 
                If Not CloseAllForms() Then Return False
                If Not OverallContext.CloseConnections() Then Return False
                connectionsClosed = True

                '2:tell IDEP to compact local database and all PSI databases---------
                '2:the compact prior to backup does not convert to Belux;
                '  it is first done for all respective Psi's; later in routine
                '  CreateImage, the Psis are only converted if required.
                Dim dbList As Collections.ArrayList = New Collections.ArrayList
                Dim dbFile As String = Deployment.Deploy("Local")

                dbList.Add(dbFile)

                ' The list always starts with the local database. In safe mode it adds every .mdb
                ' file in the PSI folder; otherwise it adds one file per cached declarant, by key.
                If OverallContext.SafeMode Then
                    Dim files As String() = Directory.GetFiles(Path.GetDirectoryName(Deployment.Deploy("Psi", "*")), "*.mdb")
                    For Each dbFileName As String In files
                        dbList.Add(dbFileName)
                    Next dbFileName
                Else
                    For Each declarant As Caching.CacheItem In OverallContext.CcDeclarants
                        dbList.Add(Deployment.Deploy("Psi", declarant.Key))
                    Next declarant
                End If

                'THis is the only place outside backrest that all psi conversion is allowed
                Enable(False)

                Dim compactCount As Integer
                ProgressBar.Configure(0, dbList.Count, 1, szOperation)
                ProgressBar.MayInterrupt = True

                ' Each file counts as one progress step. Only successful compacts are counted, so
                ' the report may read "3/4"; an interrupt stops after the current file.
                For Each dbPath As String In dbList
                    ProgressBar.Increment()
                    If Database.Utility.Compact(dbPath, False, isRepair) Then compactCount += 1
                    If ProgressBar.Interrupted Then Exit For
                Next dbPath
                ' Connections are reopened here and the flag cleared, so the Finally does not
                ' reopen them a second time.
                OverallContext.ReopenConnections()
                connectionsClosed = False
                'database FixLineCount in case of fatal crash/restore
                Operations.Psi.FixLineCountIfNeeded()
                WorkArea.Restore()

                '3:reporting---------------------------------------
                Dim szInfo As String = String.Format(CultureInfo.InvariantCulture, "{0}/{1}", compactCount, dbList.Count)
                If ProgressBar.Interrupted Then
                    Localisation.Message.ShowInformation("OperationAborted", szOperation, szInfo)
                Else
                    Localisation.Message.ShowInformation("OperationComplete", szOperation, szInfo)
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                ' Reopens connections only when an exception struck while they were closed, then
                ' re-enables the window and releases the lock on every path.
                If connectionsClosed Then OverallContext.ReopenConnections()
                Enable(True)
                ProgressBar.Reset()
                Operations.Support.ReleaseLock()
            End Try
            Return True

        End Function

        Private Function Download_Invoke(ByVal sender As Object) As Boolean
            Dim downloader As Maintenance.Download = Nothing
            Try
                downloader = New Maintenance.Download
                ' The view is refreshed only when the download reports success, for example to
                ' pick up new declarant or rate data.
                If downloader.Perform() Then Me.UpdateView()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                If downloader IsNot Nothing Then
                    downloader.Dispose()
                    downloader = Nothing
                End If
            End Try
        End Function

        Private Function DownloadLog_Invoke(ByVal sender As Object) As Boolean
            Return Maintenance.Download.ShowLog()
        End Function

        Private Function Upgrade_Invoke(ByVal sender As Object) As Boolean
            ' The flag is cleared first, so it is True only when this run installed something.
            _upgradeAvailable = False
            Dim upgrader As Maintenance.UpgradeManager = Nothing
            Dim isSucces As Boolean
            Try
                upgrader = New Maintenance.UpgradeManager(OverallContext.BaseUrl)
                ' Client installations outside BE only report whether an upgrade exists. Other
                ' installations install, passing True as checkIfAny for CheckForUpgrades and False
                ' for InstallFeatures.
                If Main.IsClient AndAlso OverallContext.MemberState <> Culture.EU.MemberState.BE Then
                    'in client mode installation is presented as upgrading so there is less confusion
                    If upgrader.UpgradeAvailable Then
                        Localisation.Message.ShowInformation("UpgradeAvailable", upgrader.Info, upgrader.ExtraInfo)
                    Else
                        Localisation.Message.ShowWarning("NoUpgradeAvailable")
                    End If
                Else
                    Dim checkIfAny As Boolean = CType(sender, MenuHandling.MenuItem).Key = "CheckForUpgrades"
                    isSucces = upgrader.Install(checkIfAny)
                End If

                upgrader.Dispose()
                upgrader = Nothing

                'terminate the application after successful upgrade
                If isSucces Then
                    _upgradeAvailable = True
                    ExitInvoke(Nothing)
                End If

            Finally
                If upgrader IsNot Nothing Then
                    upgrader.Dispose()
                    upgrader = Nothing
                End If
            End Try
            Return True
        End Function

        Private Function CfuDuringStart_Invoke(ByVal sender As Object) As Boolean
            Dim cfuItem As MenuHandling.MenuItem = Nothing
            cfuItem = TryCast(sender, MenuHandling.MenuItem)
            If cfuItem Is Nothing Then Return False

            Dim featureSettings As Settings.Features = New Settings.Features
            ' The check mark is toggled and the new state written to the Features setting that
            ' IdepModeMenu reads on the next start.
            cfuItem.Checked = Not cfuItem.Checked
            featureSettings.CfuDuringStart = cfuItem.Checked
            Return True
        End Function

        Private Function AccessWeb_Invoke(ByVal sender As Object) As Boolean
            SystemSupport.Utility.Open(mnuAccessWeb.ToolTipText)
            Return True
        End Function

        Private Function Cascade_Invoke(ByVal sender As Object) As Boolean
            Me.LayoutMdi(MdiLayout.Cascade)
            Return True
        End Function
        Private Function TileVertical_Invoke(ByVal sender As Object) As Boolean
            Me.LayoutMdi(MdiLayout.TileVertical)
            Return True
        End Function

        Private Function CloseAll_Invoke(ByVal sender As Object) As Boolean
            ' The work area is reset before the forms close, and the result reports whether every
            ' child closed.
            WorkArea.Reset()
            Return ViewX.Manager.CloseAllForms()
        End Function

        ''___________________________
        ''Help

        Private Function AdditionalHelp_Invoke(ByVal sender As Object) As Boolean
            Dim helpLocation As String = Nothing
            Dim mnu As MenuHandling.MenuItem = Nothing
            Try

                mnu = TryCast(sender, MenuHandling.MenuItem)
                If mnu Is Nothing Then Return False

                helpLocation = mnu.ToolTipText
                If helpLocation Is Nothing OrElse helpLocation.Length = 0 Then Return True

                ' Web and mail addresses are opened as they are; these prefix tests are
                ' case-sensitive.
                If helpLocation.StartsWith("http:") OrElse helpLocation.StartsWith("https:") OrElse helpLocation.StartsWith("mailto:") Then
                    SystemSupport.Utility.Open(helpLocation)
                    Return True
                End If

                ' "@H" links point into the help system: "@Hguide.pdf#intro" gives the file
                ' "guide.pdf" and the anchor "intro".
                If helpLocation.StartsWith("@H") Then
                    'link to a resource in a help file
                    Dim pdfFile As String = Strings.Utility.BeforeFirst(helpLocation.Substring(2), "#")
                    Dim jumpAnchor As String = Strings.Utility.AfterFirst(helpLocation, "#")
                    HelpSupport.Utility.ShowHelpTopic(Me, pdfFile, jumpAnchor)
                    Return True
                End If

                'link to a normal file
                If Not IO.Path.IsPathRooted(helpLocation) Then
                    helpLocation = IO.Path.GetFullPath(IO.Path.Combine(Deployment.MemberStateDirectory(), helpLocation))
                End If

                If IO.File.Exists(helpLocation) Then
                    SystemSupport.Utility.Open(helpLocation)
                Else
                    Localisation.Message.ShowInformation("NoHelp", helpLocation)
                End If
            Catch ex As Exception
                'well... don't bother
                Localisation.Message.ShowInformation("NoHelp", helpLocation)
                EH.Handler.Ignore(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
            Return True
        End Function

        Private Function HelpContents_Invoke(ByVal sender As Object) As Boolean
            ' The table of contents opens first, then a topic: CN8 mode prefers "cn8_contents" and
            ' falls back to "contents" when that topic does not exist.
            HelpSupport.Utility.ShowTableOfContents(Me)

            If Main.Cn8Mode Then
                Dim anchor As String = "cn8_contents"
                If HelpSupport.Utility.TopicExists(anchor) Then
                    HelpSupport.Utility.ShowHelpTopic(Me, anchor)
                Else
                    HelpSupport.Utility.ShowHelpTopic(Me, "contents")
                End If
            Else
                HelpSupport.Utility.ShowHelpTopic(Me, "contents")
            End If
            Return True
        End Function

        Private Function HelpThisForm_Invoke(ByVal sender As Object) As Boolean
            Dim anchor As String
            ' The active child's ContextName is the help anchor, so each managed form gets its own
            ' topic; with no managed form active the general "idep" topic opens.
            If TypeOf Me.ActiveMdiChild Is ViewX.ManagedForm Then
                anchor = CType(Me.ActiveMdiChild, ViewX.ManagedForm).ContextName
            Else
                anchor = "idep"
            End If
            HelpSupport.Utility.ShowHelpTopic(Me, anchor)
            Return True
        End Function

        Private Function HelpSupport_Invoke(ByVal sender As Object) As Boolean
            HelpSupport.Utility.ShowHelpTopic(Me, "support")
            Return True
        End Function

        Private Function Diagnostics_Invoke(ByVal sender As Object) As Boolean
            Process.Start(Deployment.Deploy("ideptest.exe"))
            Return True
        End Function

        Private Function MdacFix_Invoke(ByVal sender As Object) As Boolean
            ' The user confirms first; the deployed executable is then launched as a separate
            ' process and this window does not wait for it.
            If Not Localisation.Message.Confirm("Proceed", Localisation.ResourceManager.GetCaptionUI("MdacFix", _contextName)) Then Return False
            Process.Start(Deployment.Deploy("MdacFix.exe"))
            Return True
        End Function
        ''___________________________
        ''Language
        Public Function ChangeUILanguage(ByVal sender As Object) As Boolean
            Dim memberStateDirectory As String = Deployment.MemberStateDirectory()
            '1. get choice
            Dim caption As String = Localisation.ResourceManager.GetCaption("UILanguage", "Title")
            Dim prompt As Prompting.Prompter = New Prompting.Prompter(caption, "UILanguage")
            Dim ownLanguage As Culture.EU.Language = Deployment.Language
            Dim lang As Culture.EU.Language
            ' A folder is offered only if its name converts to a known language and it holds a
            ' Gui.xml. The option value is the folder name, which ConvertLanguage reads back into
            ' a Language after the prompt.
            For Each subFolder As String In Directory.GetDirectories(memberStateDirectory, "??")
                Dim adjacent As String = Path.GetFileName(subFolder)
                lang = Culture.EU.ConvertLanguage(adjacent)
                If lang = Culture.EU.Language.Undefined Then Continue For
                If Not File.Exists(Path.Combine(subFolder, "Gui.xml")) Then Continue For
                Dim lgn As String = Culture.EU.NativeLanguageName(lang)
                prompt.AddRadioChoice(lgn, False, adjacent)
                If lang = ownLanguage Then
                    prompt.SelectedOption = adjacent
                End If
            Next subFolder
            lang = Culture.EU.ConvertLanguage(prompt.PromptOption())
            prompt.Dispose()
            prompt = Nothing
            ' A cancelled prompt or the current language returns False before anything is saved or
            ' closed.
            If lang = Culture.EU.Language.Undefined OrElse lang = ownLanguage Then Return False
            If Not _latestInfo Is Nothing Then
                CType(_latestInfo, IDisposable).Dispose()
                _latestInfo = Nothing
            End If

            '2. save current data and close all forms
            WorkArea.Save()
            ' If a form refuses to close the switch stops here. The latest-info window has already
            ' been disposed, but nothing else has changed.
            If Not ViewX.Manager.CloseAllForms() Then Return False

            '3. dispose all 
            If Not _cn8Completer Is Nothing Then
                CType(_cn8Completer, IDisposable).Dispose()
                _cn8Completer = Nothing
            End If

            ' The order matters: deployment first, so the later loaders find the new language
            ' files, then GUI and help resources, constants, messages, context data, formatters
            ' and language context.
            Deployment.Initialise(OverallContext.MemberState, lang)
            ' Localise messages and help file
            Localisation.ResourceManager.LoadGui()
            Localisation.ResourceManager.LoadHelp()
            HelpSupport.Utility.Initialise(Deployment.Deploy("Help"))
            ' Localise constants data (could be placed in DEP file).
            Localisation.Constants.Initialise()
            Localisation.Utility.Initialise()
            Localisation.Message.Initialise(Localisation.ResourceManager.GetCaption("MessageNumber", "IDEP"))

            OverallContext.DoLocalisations()
            OverallContext.ReloadRefly()

            Formatters.Initialise()
            LanguageContext.Load()

            '4. reset menus
            Localisation.Utility.LocaliseControls(Me, _contextName)
            'menus --------------------------------
            'not local contexts
            HelpMenu()

            Localisation.Utility.LocaliseMenu(mnuMain, _contextName)
            For Each mnu As MenuHandling.MenuItem In mnuCN8.MenuItems
                If Localisation.ResourceManager.NoTranslation(mnu.Text) Then mnu.Text = Localisation.ResourceManager.GetCaptionUI(mnu.Key, "CN8")
                If Localisation.ResourceManager.NoTranslation(mnu.Text) Then
                    Select Case mnu.Key
                        Case "OfficialText"
                            mnu.Text = Localisation.ResourceManager.GetCaptionUI("OfficialMode", "Literal")
                        Case "SelfExplanatoryText"
                            mnu.Text = Localisation.ResourceManager.GetCaptionUI("SelfExplanatoryMode", "Literal")
                    End Select
                End If
            Next mnu

            _applicationTitle = Localisation.ResourceManager.GetCaption(_contextName, "Title")
            Me.Text = _applicationTitle
            MenuHandling.ToolBarHandler.Localise(tbTools, _contextName)

            '5. switch data
            Dim currentCn8Year As Integer = CN8.Browser.Instance.Year
            CN8.Browser.Instance.Language = lang
            CN8.Browser.Instance.Year = currentCn8Year
            WorkArea.Restore()
            UpdateView()
            Dim user As Configuration.UserSettings = New Configuration.UserSettings("Login", False, False)
            user.Save("DefaultLanguage", Culture.EU.ConvertLanguage(lang))

            ' Shown with a Nothing sender, so only in BE and only when the ShowInfo preference
            ' allows it.
            LatestInfo_Invoke(Nothing)
            Return True
        End Function

        Private Function Registration_Invoke(ByVal sender As Object) As Boolean
            Dim reg As Register = New Register()
            reg.ShowDialog()
            reg.Dispose()
        End Function

        Private Function LatestInfo_Invoke(ByVal sender As Object) As Boolean
            ' Latest info is a BE-only window. Automatic calls, those with a Nothing sender, also
            ' respect the ShowInfo preference, which defaults to True; menu clicks always show it.
            If OverallContext.MemberState <> Culture.EU.MemberState.BE Then Return False

            If sender Is Nothing AndAlso Not New Configuration.UserSettings("Preferences", True, True).GetBoolean("ShowInfo", True) Then Return False

            If Not _latestInfo Is Nothing Then
                CType(_latestInfo, IDisposable).Dispose()
                _latestInfo = Nothing
            End If

            _latestInfo = New LatestInfo
            _latestInfo.Icon = MenuHandling.MenuHandler.GetIcon(MenuHandling.ImageIndex.Texts)
            _latestInfo.CloseButtonText = Localisation.ResourceManager.GetCaptionUI("Close", _contextName)
            _latestInfo.Text = _applicationTitle & " " & Localisation.ResourceManager.GetCaption("LatestInfo", _contextName)
            _latestInfo.MdiParent = Me
            _latestInfo.StartPosition = FormStartPosition.Manual
            ' The window is placed manually half its own width from the left and 100 pixels from
            ' the top: a 600-pixel-wide window lands at x = 300.
            _latestInfo.Left = _latestInfo.Width \ 2
            _latestInfo.Top = 100
            _latestInfo.Show()

            Return True
        End Function

        Private Function HelpAbout_Invoke(ByVal sender As Object) As Boolean
            Dim aboutForm As About = New About
            aboutForm.CloseButtonText = Localisation.ResourceManager.GetCaptionUI("Close", _contextName)
            aboutForm.Text = _applicationTitle
            Dim link As String = Localisation.ResourceManager.GetCaptionUI("AboutUrl", _contextName)
            ' The link caption "text#address" falls back to the AccessWeb caption. If neither has
            ' a '#' beyond index 1, an http or https base address is offered under the text
            ' "Internet".
            If Localisation.ResourceManager.NoTranslation(link) Then
                link = Localisation.ResourceManager.GetCaptionUI("AccessWeb", _contextName)
            End If
            If link.IndexOf("#") > 1 Then
                aboutForm.LinkText = Strings.Utility.BeforeFirst(link, "#")
                aboutForm.Url = New Uri(Strings.Utility.AfterFirst(link, "#"))
            Else
                If OverallContext.BaseUrl IsNot Nothing AndAlso _
                   (OverallContext.BaseUrl.Scheme = Uri.UriSchemeHttp OrElse _
                    OverallContext.BaseUrl.Scheme = Uri.UriSchemeHttps) Then
                    aboutForm.LinkText = "Internet"
                    aboutForm.Url = OverallContext.BaseUrl
                End If
            End If
            aboutForm.Icon = MenuHandling.MenuHandler.GetIcon(MenuHandling.ImageIndex.Idep)
            aboutForm.Banner = Deployment.LanguageFile("Copyright.gif")
            aboutForm.Logo = Deployment.MemberStateFile("images", "idep")

            Dim infoLine As String = Localisation.ResourceManager.GetCaption("AboutInfo", "About")
            ' The "\n" pairs in these templates are literal backslash-n characters, as VB strings
            ' have no escapes; they reach aboutForm.Info unchanged.
            If Localisation.ResourceManager.NoTranslation(infoLine) Then infoLine = "{0}\n{1} {2} {3} ({4})"
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then
                infoLine = "{0}\nREG={1}" & vbTab & vbTab & "META={3}" & vbTab & "{4}\nDIR={2}"
                ' The BE template uses its placeholders out of order: {1} registration year, {3}
                ' release, {4} "CLIENT" or empty, and {2} the current directory on the last line.
                aboutForm.Info = String.Format(CultureInfo.InvariantCulture, infoLine, SystemSupport.VersionInfo.Summary, OverallContext.MaxRegistrationYear, Environment.CurrentDirectory, OverallContext.Release, If(Main.IsClient, "CLIENT", String.Empty))
            Else
                Dim infoPart As String = String.Empty
                If Main.IsClient Then infoPart &= " CLIENT"
                ' The other templates get the summary with " CLIENT" appended when applicable,
                ' then release, the Version property, the member state code and the localised
                ' language name.
                aboutForm.Info = String.Format(CultureInfo.InvariantCulture, infoLine, SystemSupport.VersionInfo.Summary & infoPart, OverallContext.Release, OverallContext.Version, OverallContext.MemberState.ToString(), Localisation.ResourceManager.GetCaption(Culture.EU.ConvertLanguage(Deployment.Language), "Language"))
            End If

            Dim branding As String = Localisation.ResourceManager.GetCaption("Branding", "About")
            ' Branding is set only when a translation exists, so the About form keeps its own
            ' default otherwise.
            If Not Localisation.ResourceManager.NoTranslation(branding) Then aboutForm.Branding = branding
            aboutForm.ShowDialog(Me)
            aboutForm.Dispose()
            aboutForm = Nothing
            Return True
        End Function

        Private Function PrintForm_Invoke(ByVal sender As Object) As Boolean

            ' Only the active MDI child is printed; with no child open nothing happens and False
            ' is returned.
            Dim snapShotForm As Form = Me.ActiveMdiChild
            If snapShotForm Is Nothing Then Return False
            Dim sp As Printing.SnapshotPrinter = New Printing.SnapshotPrinter(Me)
            Return sp.Print(snapShotForm)

        End Function
#End Region

#Region "STATUS BAR"

        Public Property Info() As String
            Get
                Return pnlText.Text
            End Get
            Set(ByVal Value As String)
                pnlText.Text = Value
            End Set
        End Property

#End Region

#Region "TOOLBAR HANDLING"

        ''' <summary>
        ''' Both toolbars share one handler. The button's Tag tells MenuHandler which menu callback
        ''' to run, so toolbar buttons and menu items always run the same code.
        ''' </summary>
        Private Sub ToolBarButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) _
           Handles tbTools.ButtonClick, tbContext.ButtonClick
            If e.Button Is Nothing Then Exit Sub
            MenuHandling.MenuHandler.DispatchButton(e.Button, e.Button.Tag)
        End Sub
#End Region

#Region "END APPLICATION"

        ''' <summary>
        ''' Decides whether the window may close. A busy application needs confirmation to
        ''' interrupt, background threads are waited for or block the close, the user confirms or is
        ''' told why the application exits, and state is saved only on a normal exit.
        ''' </summary>
        Private Function EndApplication() As Boolean
            '1) Is the application busy? ---------------------------------------------
            Dim interruptAllowed As Boolean
            ' Busy means any of: file locks held, a wait cursor, a progress bar that is not at 0,
            ' or an emergency.txt file in the member-state folder. Agreeing to interrupt sets
            ' Interrupted, which the long-running loops check.
            If FileSystem.LockManager.LocksExist OrElse Me.Cursor Is Cursors.WaitCursor OrElse _
               _progressBar.Value <> 0 OrElse File.Exists(Deployment.MemberStateFile("emergency.txt")) Then
                If Not Localisation.Message.Confirm("InteruptOperation") Then Return False
                interruptAllowed = True
                _progressBarProvider.Interrupted = True
            End If
            If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal

            '2) Is IDEP doing a background task ---------------------------------------
            Dim retries As Integer
            ' Without interruption a busy startup thread blocks the close with no message. With
            ' interruption the loop waits at most 40 x 250 ms, about 10 s, then closes whatever
            ' the threads are doing.
            If Not interruptAllowed Then
                If _thread1Busy OrElse _thread2Busy OrElse _thread3Busy Then Return False
            Else
                While retries < 40 AndAlso (_thread1Busy OrElse _thread2Busy OrElse _thread3Busy)
                    Application.DoEvents()
                    Thread.Sleep(250)
                    retries += 1
                End While
            End If

            '3) confirmation messages for clean prior to exit ------------------------
            If Not Main.Cn8Mode Then
                ' A pending restore or a finished upgrade only informs the user, with no choice;
                ' otherwise the user may still cancel the exit.
                If File.Exists(Deployment.Deploy("Restore_IP.txt")) Then
                    Localisation.Message.ShowInformation("ExitAfterRestore")
                ElseIf _upgradeAvailable Then
                    Localisation.Message.ShowInformation("ExitAfterDownload")
                ElseIf Not Localisation.Message.Confirm("ExitIdep") Then
                    Return False
                End If
            End If

            '4) Cleanup actions ------------------------------------------------------
            If Not interruptAllowed AndAlso Not OverallContext.SafeMode Then
                WorkArea.Instance.Remove(Me)
                If Not _upgradeAvailable Then WorkArea.Save()
                Dim prefs As Settings.Preferences = New Settings.Preferences
                prefs.StartupPsi = PsiContext.CurrentId
                _cn8Language = CN8.Browser.Instance.Language
            End If

            '5) Exit : close the MDI Form ----------------------
            If interruptAllowed Then
                CloseAllForms()
                Return True
            Else
                Return CloseAllForms()
            End If
        End Function

        Private Function CloseAllForms() As Boolean
            '2) close all Mdi Children------------------------------------------------
            Dim count As Integer
            ' Children are closed from the last index down, so each index is still valid after the
            ' child before it leaves. Each is shown and restored from minimised first, so any
            ' prompt it raises is visible.
            For i As Integer = MdiChildren.Length - 1 To 0 Step -1
                count = MdiChildren.Length
                Dim subForm As Form = MdiChildren(i)
                subForm.Show()
                If subForm.WindowState = FormWindowState.Minimized Then subForm.WindowState = FormWindowState.Normal
                subForm.Close()
                subForm = Nothing
                'if a form was not closed, abort
                If count = MdiChildren.Length Then Return False
            Next i
            If Not _cn8Completer Is Nothing Then
                CType(_cn8Completer, IDisposable).Dispose()
                _cn8Completer = Nothing
            End If

            Return MdiChildren.Length = 0
        End Function

#End Region

#Region "STARTUP ACTIONS"
        ''' <summary>
        ''' Starts the startup workers, writes identification traces when registration is required,
        ''' then opens the first view. In CN8 mode that is the official text under a splash;
        ''' otherwise the restored work area or the returns list. After that it offers to create a
        ''' first PSI, builds the context menu and shows latest info.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            nicIcon.Visible = False

            StartupActions()

            If OverallContext.RegistrationRequired Then
                Try
                    Trace.WriteLine(VatCheck.ComputeUSID, "USID")
                    ' The drive is the first two characters of SystemRoot, "C:" for a system
                    ' folder on C; the volume serial is only written to the trace log.
                    Dim systemDrive As String = Environment.GetEnvironmentVariable("SystemRoot").Substring(0, 2)
                    Dim objHDD As Management.ManagementObject = New Management.ManagementObject(String.Format(CultureInfo.InvariantCulture, "Win32_Logicaldisk='{0}'", systemDrive))
                    If objHDD Is Nothing Then
                        Trace.WriteLine("Can't get disk info", "SERIAL#")
                    Else
                        ' Trim with "0"c removes zeros at both ends of the serial before it is
                        ' logged.
                        Trace.WriteLine(objHDD.Properties("VolumeSerialnumber").Value.ToString.Trim("0"c), "SERIAL#")
                    End If
                Catch ex As Exception
                    If EH.Handler.IsCritical(ex) Then Throw
                    EH.Handler.Log(ex, "Get Volume Serial#")
                End Try
            End If

            If OverallContext.SafeMode Then
                Localisation.Message.ShowWarning("StartupProblem")
            Else
                Me.Icon = MenuHandling.MenuHandler.GetIcon(MenuHandling.ImageIndex.Idep)
                'Also add the other forms in the workarea mechanism, so they can be restored if needed.
                WorkArea.Instance.Add(Me)

                If Main.Cn8Mode Then
                    Dim spl As Splash = Nothing
                    Try
                        'needed here for the opening speed 
                        Cursor = Cursors.WaitCursor
                        spl = New Splash()
                        spl.Logo = Deployment.MemberStateFile("images", "splash")
                        spl.Text = Localisation.ResourceManager.GetCaption("CN8", "Title")
                        spl.Version = SystemSupport.VersionInfo.Summary

                        Dim defaultMessage As String = Localisation.ResourceManager.GetCaption("OpeningInProgress", "CN8").Replace("#", " ")

                        spl.ShowInfo(defaultMessage)

                        spl.Show()
                        CN8.Browser.InvokeOfficialText(_cn8Code)
                    Catch ex As Exception
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then Throw
                    Finally
                        If spl IsNot Nothing Then
                            spl.Close()
                            spl.Dispose()
                            spl = Nothing
                        End If
                        Cursor = Cursors.Default
                    End Try

                ElseIf Not WorkArea.Restore() Then
                    Me.Returns_Invoke(Me)
                End If

                AddPsi()
            End If

            ''___________________________
            ''Setup context menu
            If mnuParties IsNot Nothing Then
                ' The context menu holds clones of the Parties items. UpdateView keeps ApproveAll
                ' and ChangePSI in step with the originals by matching keys.
                Dim myContextMenu As New System.Windows.Forms.ContextMenu
                For Each m As MenuHandling.MenuItem In mnuParties.MenuItems
                    myContextMenu.MenuItems.Add(CType(m.CloneMenu(), MenuItem))
                Next
                Me.ContextMenu = myContextMenu
            End If
            LatestInfo_Invoke(Nothing)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            ' The flag is set before the warning call, so repaints caused by the warning's own
            ' dialog do not raise it again.
            If Not _quickStart AndAlso Not _warningsHandled Then
                _warningsHandled = True
                IDEP.Operations.Warnings.WarnSendEmail(True)
            End If
        End Sub

        Private Delegate Sub Enabler(ByVal value As Boolean) 'call with Thread.Invoke()
        ''' <summary>
        ''' May be called from the startup threads. On any thread other than the UI thread it
        ''' marshals itself and blocks until the UI thread has finished, because EndInvoke waits for
        ''' the BeginInvoke result.
        ''' </summary>
        Public Sub Enable(ByVal value As Boolean)
            If Me.InvokeRequired OrElse Thread.CurrentThread IsNot _uiThread Then
                Me.EndInvoke(Me.BeginInvoke(New Enabler(AddressOf Enable), New Object() {value}))
                Exit Sub
            End If

            ' Disables or enables every control, MDI child and top-level menu, while the status
            ' bar is kept enabled so its panels, including the one handed to the progress
            ' provider, still respond.
            For Each ctrl As Control In Me.Controls
                ctrl.Enabled = value
            Next ctrl

            For Each subForm As Form In MdiChildren
                subForm.Enabled = value
                If value Then
                    ' Shrinking each child by one pixel and growing it back makes it lay out and
                    ' repaint after being re-enabled.
                    subForm.Width -= 1
                    subForm.Width += 1
                End If
            Next subForm

            For Each topItem As MenuHandling.MenuItem In mnuMain.MenuItems
                topItem.Enabled = value
            Next topItem
            sbStatus.Enabled = True
            ' Under SE an open exchange-rate list reloads its rows when the window is re-enabled,
            ' for example after the startup thread has downloaded rates.
            If value AndAlso OverallContext.MemberState = Culture.EU.MemberState.SE Then
                Dim era As ActorX.ListActor = Me.FindActor(GetType(ExchangeRateListActor))
                If Not era Is Nothing Then era.RefreshList(False)
            End If
        End Sub

        Private Delegate Sub SafeModeSwitcher()
        ''' <summary>
        ''' Enters safe mode at runtime, called from the second startup thread. It marshals to the
        ''' UI thread like Enable, hides the data menus, closes all forms and the completer, clears
        ''' the current PSI and hides both toolbars.
        ''' </summary>
        Private Sub SwitchToSafeMode()
            If Me.InvokeRequired OrElse Thread.CurrentThread IsNot _uiThread Then
                Me.EndInvoke(Me.BeginInvoke(New SafeModeSwitcher(AddressOf SwitchToSafeMode)))
                Exit Sub
            End If
            mnuParties.Visible = False
            mnuPsiLists.Visible = False
            mnuSystem.Visible = False
            mnuWindow.Visible = False
            mnuCN8.Visible = False
            If mnuImport IsNot Nothing Then
                mnuImport.Visible = False
            End If
            ViewX.Manager.CloseAllForms()

            If Not _cn8Completer Is Nothing Then
                CType(_cn8Completer, IDisposable).Dispose()
                _cn8Completer = Nothing
            End If

            SwitchPsi(Nothing)
            tbTools.Visible = False
            tbContext.Visible = False
            Me.Text = Me.Text & " *** SAFE MODE ***"
            Localisation.Message.ShowWarning("StartupProblem")
        End Sub

        Private Sub ShowAnnouncement()
            Try
                ' Runs on its own thread so the start does not wait for the message box. A
                ' "*ONCE*" prefix is six characters, so "*ONCE* Hello" is shown as "Hello".
                Dim messageText As String = Localisation.ResourceManager.GetMessage("Announcement")
                If Not messageText Is Nothing AndAlso messageText.StartsWith("*ONCE*", StringComparison.Ordinal) Then _
                   messageText = messageText.Substring(6).Trim()
                Localisation.Message.ShowInformation(messageText)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        ''' <summary>
        ''' Shows the announcement if one applies. Then, unless this is a quick start or safe mode,
        ''' it disables the window, suspends cache refresh and starts three foreground worker
        ''' threads; the second worker's Finally undoes both.
        ''' </summary>
        Private Sub StartupActions()
            If Localisation.ResourceManager.MessageExists("Announcement") Then
                Dim messageText As String = Localisation.ResourceManager.GetMessage("Announcement")
                If Not messageText Is Nothing Then messageText = messageText.Trim()
                ' An empty message or one starting with "SKIP" is never shown.
                If Not String.IsNullOrEmpty(messageText) AndAlso Not messageText.StartsWith("SKIP", StringComparison.Ordinal) Then
                    ' AndAlso binds tighter than OrElse. Ordinary announcements are always shown,
                    ' while "*ONCE*" ones appear only right after an upgrade and never in BE.
                    If Not messageText.StartsWith("*ONCE*", StringComparison.Ordinal) OrElse Main.Upgraded AndAlso OverallContext.MemberState <> Culture.EU.MemberState.BE Then
                        Dim t As Thread = New Thread(AddressOf ShowAnnouncement)
                        t.Name = "ShowAnnouncement"
                        t.IsBackground = False
                        t.Start()
                    End If
                End If
            End If

            ' Quick start and safe mode return before the form is disabled, so they need no worker
            ' to enable it again.
            If _quickStart OrElse OverallContext.SafeMode Then Exit Sub

            'For an application with a potentially long splash time 
            '(because checks, deadlines, and warnings can occur,
            '      mixed with requests to download latest rates), multi-threading
            'at startup is desirable.
            Enable(False)
            Caching.CacheManager.SuspendPeriodicRefresh = True
            Try
                Dim t As Thread

                t = New Thread(AddressOf PerformStartupActions_1)
                t.Name = "Actions1"
                ' Foreground threads keep the process alive until they finish, even after the main
                ' window closes.
                t.IsBackground = False
                t.Start()

                t = New Thread(AddressOf PerformStartupActions_2)
                t.Name = "Actions2"
                t.IsBackground = False
                _thread2Busy = True
                t.Start()

                t = New Thread(AddressOf PerformStartupActions_3)
                t.Name = "Actions3"
                t.IsBackground = False
                ' _thread2Busy is set before Actions2 starts, so Actions3, which polls that flag
                ' right away, waits for Actions2 however late it is scheduled.
                Thread.Sleep(250)
                t.Start()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                ' If a thread could not be started, the window is enabled and refresh resumed
                ' here, because the second worker that would do so may never run.
                Enable(True)
                Caching.CacheManager.SuspendPeriodicRefresh = False
            End Try
        End Sub

        ''' <summary>
        ''' Warns that an upgrade is needed once the current year passes OverallContext.MaxYear.
        ''' With NoUpgradeMessJanuary set there is a grace month: for MaxYear Y, January of Y+1
        ''' stays silent, while February of Y+1 or any month of Y+2 warns.
        ''' </summary>
        Private Sub PerformStartupActions_1()
            _thread1Busy = True
            Try

                If DateTime.Now.Year > OverallContext.MaxYear Then
                    Dim mayComplainNow As Boolean
                    If OverallContext.NoUpgradeMessJanuary Then
                        If DateTime.Now.Year > OverallContext.MaxYear + 1 Then
                            mayComplainNow = True
                        ElseIf DateTime.Now.Month > 1 Then
                            mayComplainNow = True
                        Else
                            mayComplainNow = False
                        End If
                    Else
                        mayComplainNow = True
                    End If
                    ' The warning also needs a RequestUpgrade message in the resources, so a
                    ' member state can turn it off by leaving the message out.
                    If mayComplainNow AndAlso Localisation.ResourceManager.MessageExists("RequestUpgrade") Then
                        Localisation.Message.ShowWarning("RequestUpgrade")
                    End If
                End If

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                _thread1Busy = False
            End Try
        End Sub

        ''' <summary>
        ''' Main startup worker. It cleans logs, releases stale locks in single-user mode, waits for
        ''' OverallContext to be ready, switches to safe mode if needed, shows the post-upgrade
        ''' progress, then runs the information, deadline, PSI-check and exchange-rate steps. Its
        ''' Finally re-enables the window for the whole startup.
        ''' </summary>
        Private Sub PerformStartupActions_2()
            Dim steps As Integer
            _thread2Busy = True
            Dim connectionLocal As Jalvedor.Database.PritalorDataConnection = Nothing
            Dim connectionPsi As Jalvedor.Database.PritalorDataConnection = Nothing
            Dim missingFiles As StringBuilder = Nothing
            Try
                'Less essential, also can be copied from another thread if speed is an issue)
                Operations.Support.CleanupLogs()
                Operations.Support.CleanupSavedPreRepairs()

                connectionLocal = New Jalvedor.Database.PritalorDataConnection("Local")
                connectionLocal.Open()
                ' A PSI connection is opened only when a current PSI exists; the later steps
                ' receive Nothing otherwise.
                If PsiContext.IsPresent Then
                    connectionPsi = New Jalvedor.Database.PritalorDataConnection("Psi", PsiContext.CurrentId)
                    connectionPsi.Open()
                End If

                'Ready to start
                _progressBarProvider.Reset()

                If Not FileSystem.LockManager.IsMultiUserMode Then
                    'Next steps only for SINGLE USER
                    'Poor Man's Maintenance: auto-release locks
                    Dim operationText As String = Localisation.ResourceManager.GetCaption("OpeningInProgress", Me.Name).Replace("#", " ")
                    ' There is one progress step per local lock table and one per declarant: five
                    ' declarants give 3 + 5 = 8 steps.
                    _progressBarProvider.Configure(0, 3 + OverallContext.CcDeclarants.Count, 1, operationText)
                    _progressBarProvider.MayInterrupt = True
                    For Each lockTable As String In New String() {"Declarants", "ExchangeRates", "ImportDefinitions"}
                        _progressBarProvider.Increment(operationText)
                        connectionLocal.PurgeLocks(lockTable)
                        If _progressBarProvider.Interrupted Then Exit For
                    Next lockTable
                    missingFiles = New StringBuilder(OverallContext.CcDeclarants.Count * 30)
                    For Each declarant As Caching.CacheItem In OverallContext.CcDeclarants
                        If _progressBarProvider.Interrupted Then Exit For
                        _progressBarProvider.Increment(operationText)
                        ' A PSI whose locks cannot be purged is listed, one tab-indented key per
                        ' line, and reported after the thread finishes.
                        If Not PsiContext.PurgeLocks(declarant.Key, connectionPsi) Then
                            missingFiles.Append(ControlChars.Tab)
                            missingFiles.Append(declarant.Key)
                            missingFiles.Append(vbCrLf)
                        End If
                    Next declarant
                End If

                'wait for possibly other threads ready, otherwise the message "system ready" comes too early
                While steps < 40 AndAlso Not OverallContext.Ready
                    If _progressBarProvider.Interrupted Then Exit While
                    Thread.Sleep(250)
                    steps += 1
                End While
                If OverallContext.SafeMode Then SwitchToSafeMode()
                _progressBarProvider.Reset()

                ' After an upgrade the bar runs 30 steps of 250 ms, 7.5 s in all, unless
                ' interrupted; this is shown progress only, with no work behind it.
                If Main.Upgraded Then
                    _progressBarProvider.Configure(0, 30, 1, Nothing)
                    Dim operationDescription As String = Localisation.ResourceManager.GetCaption("UpgradePsi", _contextName) & " [2]"
                    steps = 0
                    While steps < 30 And Not _progressBarProvider.Interrupted
                        _progressBarProvider.Show(steps, operationDescription)
                        Thread.Sleep(250)
                        steps += 1
                    End While
                    _progressBarProvider.Reset()
                End If

                'Cn8 changed?
                Dim msg As String = OverallContext.GetExtraInfo
                ' The "*NOASYNC*" prefix is passed on with the message text to
                ' Localisation.Message.ShowInformation.
                If Not String.IsNullOrEmpty(msg) Then Localisation.Message.ShowInformation("*NOASYNC*" & msg)

                'approaching deadlines? 
                If OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse PsiContext.Current Is Nothing OrElse PsiContext.Current.CategoryArrival <> ReturnCategory.Null OrElse PsiContext.Current.CategoryDispatch <> ReturnCategory.Null Then _
                      Operations.Warnings.WarnDeadline(True, connectionPsi)

                'historical discrepancies? 
                Operations.Psi.PerformChecks(connectionLocal, connectionPsi)

                'exchange rates
                If OverallContext.ExSE2_LoadCnaExchangeRates(False) = OverallContext.LoadExchangeRatesResult.RatesUpdated Then
                    Localisation.Message.ShowInformation("DownloadNewRatesOk")
                End If

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                ' The window is enabled before the connections are disposed. The missing-files
                ' warning comes after _thread2Busy is cleared, so the third worker may already be
                ' running while it shows.
                Enable(True)
                If Not connectionLocal Is Nothing Then
                    connectionLocal.Dispose()
                    connectionLocal = Nothing
                End If
                If Not connectionPsi Is Nothing Then
                    connectionPsi.Dispose()
                    connectionPsi = Nothing
                End If
                Caching.CacheManager.SuspendPeriodicRefresh = False
                _progressBarProvider.Reset()
                _thread2Busy = False
                If missingFiles IsNot Nothing AndAlso missingFiles.Length > 0 Then _
                   Localisation.Message.ShowWarning("FileDoesNotExist", missingFiles.ToString())
                Jalvedor.Database.Utility.WaitForClosed()
            End Try
        End Sub

        ''' <summary>
        ''' Deletes old automatic backups, then makes at most one new backup per day when the
        ''' preference allows and the PSI data is within the size limit. noData tells the caller
        ''' that no PSI data exists, so no manual reminder is needed.
        ''' </summary>
        Private Function AutomaticBackup(ByRef noData As Boolean) As Boolean
            noData = False
            Try
                Dim backupFolder As String = IO.Path.Combine(Environment.CurrentDirectory, "Backup")
                Dim specifiedBackupFolder As String = Maintenance.BackupRestore.BackupDirectory
                ' When the configured folder equals the default Backup folder it is set to
                ' Nothing, so cleanup does not visit the same folder twice; the automatic folder
                ' is the configured one when there is one.
                If backupFolder.Equals(specifiedBackupFolder, StringComparison.OrdinalIgnoreCase) Then specifiedBackupFolder = Nothing
                Dim automaticBackupFolder As String = If(specifiedBackupFolder, backupFolder)
                'Cleanup of all but last three months' backups
                For Each folderName As String In {backupFolder, specifiedBackupFolder}
                    If String.IsNullOrEmpty(folderName) OrElse Not IO.Directory.Exists(folderName) Then Continue For
                    Dim threshold As Date = Date.Today.AddMonths(-3)
                    Dim countEraseFiles As Boolean = False
                    Dim backupFiles As String() = IO.Directory.GetFiles(folderName, OverallContext.MemberState.ToString() & "_IDEPBAK_*.*")
                    ' Names carry the date as yyyyMMdd, so a name sort is chronological. The scan
                    ' runs from newest to oldest and starts deleting only after meeting a file
                    ' newer than three months; if every file is older, none is deleted, and at
                    ' least one backup stays.
                    Array.Sort(backupFiles)
                    For i As Integer = backupFiles.Length - 1 To 0 Step -1
                        Dim backupFile As String = backupFiles(i)
                        If Not countEraseFiles Then
                            If Date.Compare(IO.File.GetCreationTime(backupFile), threshold) > 0 Then countEraseFiles = True
                        End If
                        If countEraseFiles Then
                            If Date.Compare(IO.File.GetCreationTime(backupFile), threshold) <= 0 Then
                                FileSystem.Utility.DeleteFile(backupFile, True)
                                EH.Handler.Log(Nothing, "Automatically delete old backup", backupFile)
                            End If
                        End If
                    Next i
                Next

                Dim prefs As Settings.Preferences = New Settings.Preferences()
                ' A disabled preference returns False, so the reminder may follow. A backup
                ' already made today returns True, so neither a backup nor a reminder follows.
                If Not prefs.AutomaticBackup Then Return False
                If Date.Compare(prefs.LastBackupDate, Date.Today) >= 0 Then Return True
                ' The default limit is 300. BE and FR keep it, other member states may override it
                ' with the BackupSize caption, and zero or less disables automatic backup.
                Dim limitSizeMb As Integer = 300
                Select Case OverallContext.MemberState
                    Case Culture.EU.MemberState.BE, Culture.EU.MemberState.FR
                    Case Else
                        Dim lms As String = Localisation.ResourceManager.GetCaption("BackupSize")
                        If Not Localisation.ResourceManager.NoTranslation(lms) AndAlso lms.Length > 0 Then
                            limitSizeMb = Jalvedor.Alternative.ToInt32(lms)
                        End If
                End Select
                If limitSizeMb <= 0 Then
                    Return False
                End If
                ' The limit is per week, so 300 becomes 2100 MB, compared with the total size of
                ' the .mdb files in the PSI folder.
                limitSizeMb = limitSizeMb * 7 'limitSizeMb is in MB per week of backup.
                Dim PsiFolder As String = IO.Path.GetDirectoryName(Deployment.Deploy("Psi", "*"))
                If Not IO.Directory.Exists(PsiFolder) Then
                    noData = True
                    Return False
                End If
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(PsiFolder)
                Dim totalSize As Long
                Dim psiFile As IO.FileInfo
                For Each psiFile In di.GetFiles("*.mdb")
                    totalSize += psiFile.Length
                Next

                ' Empty PSI data sets noData and returns False, while data over the limit returns
                ' False with noData False, which leads the caller to its manual backup reminder.
                noData = totalSize = 0
                If totalSize = 0 OrElse totalSize / 1024 / 1024 > limitSizeMb Then Return False

                ' The file is named member state, _IDEPBAK_, then today as yyyyMMdd, with
                ' extension .pritalor. This matches the cleanup pattern above and allows one automatic
                ' backup per day.
                If Not FileSystem.Utility.CreateDirectory(automaticBackupFolder) Then Return False

                '3) Perform backup-------------------------------------------------------
                Dim backupFileName As String = IO.Path.Combine(automaticBackupFolder, OverallContext.MemberState.ToString() & "_IDEPBAK_" & Date.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".pritalor")
                ' The window is disabled only around the backup itself; the Finally enables it on
                ' every return path, including the earlier ones.
                Enable(False)
                Caching.CacheManager.SuspendPeriodicRefresh = True
                If Maintenance.BackupRestore.Backup(backupFileName) Then
                    prefs.LastBackupDate = Date.Today
                    Return True
                End If

                Return False
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                Enable(True)
                Caching.CacheManager.SuspendPeriodicRefresh = False
            End Try
        End Function

        ''' <summary>
        ''' Waits for the second worker to finish so the backup does not overlap lock purging and
        ''' checks, then tries the automatic backup and otherwise shows a backup reminder when it is
        ''' due.
        ''' </summary>
        Private Sub PerformStartupActions_3()
            _thread3Busy = True
            Dim flagNoData As Boolean
            Try
                While _thread2Busy
                    Thread.Sleep(250)
                End While

                'Is an automatic backup to be performed?
                If AutomaticBackup(flagNoData) Then Exit Sub

                'Do we need to remind for a manual backup?
                If flagNoData Then Exit Sub

                Dim backupRequest As String = Localisation.ResourceManager.GetMessage("RemindBackup")
                ' A missing message, or one returned as its own key, means the member state has no
                ' reminder.
                If String.IsNullOrEmpty(backupRequest) OrElse backupRequest = "RemindBackup" Then Exit Sub

                Dim prefs As Settings.Preferences = New Settings.Preferences
                If prefs.DontRemindBackup Then Exit Sub
                Dim delay As String = Localisation.ResourceManager.GetCaption("RemindBackup")
                Dim monthly As Boolean = True
                Dim span As Integer = 3
                ' The caption's first character selects months ("M") or days, and the digits
                ' follow: "M6" is six months and "D14" fourteen days. A one-character caption
                ' keeps the default of three months, and "14" counts days because its first
                ' character is not "M".
                If Not Localisation.ResourceManager.NoTranslation(delay) AndAlso delay.Length > 1 Then
                    monthly = CStr(delay.Chars(0)) = "M"
                    span = Jalvedor.Alternative.ToInt32(delay.TrimStart("M"c, "D"c))
                End If
                ' A span of 0 turns the reminder off; a negative span falls back to 3.
                If span = 0 Then Exit Sub
                If span < 0 Then span = 3
                Dim dt As Date = Date.Today
                Dim reminderDate As Date
                If monthly Then
                    reminderDate = prefs.LastBackupReminder.AddMonths(span)
                Else
                    reminderDate = prefs.LastBackupReminder.AddDays(span)
                End If

                ' The reminder is due once the last reminder plus the span is on or before today.
                ' Today is then stored, so the next reminder comes a full span later.
                If Date.Compare(reminderDate, dt) > 0 Then Exit Sub 'no reminder yet
                prefs.LastBackupReminder = dt
                Localisation.Message.ShowWarning(backupRequest)
            Finally
                _thread3Busy = False
            End Try
        End Sub
#End Region

#Region "SHUTDOWN"

        ''' <summary>
        ''' Disposes the completer and the shared menu and toolbar handlers after the window has
        ''' closed, since no menu action can run anymore.
        ''' </summary>
        Protected Overrides Sub OnClosed(ByVal e As EventArgs)
            If Not _cn8Completer Is Nothing Then
                CType(_cn8Completer, IDisposable).Dispose()
                _cn8Completer = Nothing
            End If
            MenuHandling.MenuHandler.Dispose()
            MenuHandling.ToolBarHandler.Dispose()
            MyBase.OnClosed(e)
        End Sub

        ''' <summary>
        ''' Child managed forms read this through the IManagedForm interface.
        ''' </summary>
        Public ReadOnly Property ParentClosing() As Boolean Implements ViewX.IManagedForm.ParentClosing
            Get
                Return _ignoreClosing
            End Get
        End Property

        Private _ignoreClosing As Boolean

        Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
            ' The flag is reset before EndApplication runs, and the close is cancelled whenever
            ' EndApplication returns False.
            _ignoreClosing = False
            e.Cancel = Not EndApplication()
            MyBase.OnClosing(e)
        End Sub

        <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
        Protected Overrides Sub WndProc(ByRef m As Message)

            Dim msg As Integer = m.Msg

            ' Before minimise, maximise or a title-bar double-click, the current bounds are stored
            ' while the window is still Normal. Not applies to the whole comparison here, so the
            ' Exit Select skips every state other than Normal.
            Select Case msg
                Case WM_SYSCOMMAND
                    Dim command As Integer = m.WParam.ToInt32
                    Select Case command
                        Case SC_CLOSE
                            _ignoreClosing = True
                        Case SC_MINIMIZE, SC_MAXIMIZE
                            If Not WindowState = FormWindowState.Normal = True Then Exit Select
                            _geometry.Size = Me.ClientSize
                            _geometry.Location = Me.Location
                    End Select
                Case WM_NCLBUTTONDBLCLK ' Windows message id for double-clicking on titlebar or maximze
                    If Not WindowState = FormWindowState.Normal = True Then Exit Select
                    _geometry.Size = Me.ClientSize
                    _geometry.Location = Me.Location
                ' Close commands and session-end messages set the flag; in every case the message
                ' is still passed on to the base WndProc.
                Case WM_QUERYENDSESSION, WM_ENDSESSION
                    _ignoreClosing = True
            End Select
            MyBase.WndProc(m)

        End Sub
        ''' <summary>
        ''' Standard Win32 message and system-command identifiers tested in WndProc.
        ''' </summary>
        Const WM_QUERYENDSESSION As Integer = &H11     ' sent to determine whether the session may end

        Const WM_ENDSESSION As Integer = &H16       ' sent to request for shutdown
        Const WM_SYSCOMMAND As Integer = &H112
        Const SC_CLOSE As Integer = &HF060
        Const WM_NCLBUTTONDBLCLK As Integer = &HA3
        Const SC_MINIMIZE As Integer = &HF020
        Const SC_MAXIMIZE As Integer = &HF030
        Const SC_RESTORE As Integer = &HF120

#End Region

        Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
            ' F1 on the main window opens the help contents before the base class raises
            ' HelpRequested.
            HelpContents_Invoke(Me)
            MyBase.OnHelpRequested(hevent)
        End Sub

        ''' <summary>
        ''' Part of ISupportsForceFocus. It makes the given child the active control, activates it
        ''' as MDI child and focuses it; failures are ignored unless critical.
        ''' </summary>
        Private Sub ISupportsForceFocus_ForceFocus(ByVal theForm As System.Windows.Forms.Form) Implements ViewX.ISupportsForceFocus.ForceFocus
            If theForm Is Nothing Then Return
            Try
                Me.ActiveControl = theForm
                Me.ActivateMdiChild(theForm)
                theForm.Focus()
            Catch ex As Exception
                EH.Handler.Ignore(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub
    End Class
End Namespace
