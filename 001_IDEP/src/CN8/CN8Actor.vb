' Runs the CN8 nomenclature window. Menu commands are wired to a Browser object that owns the data
' tables, year, language and progress bar. The mode flags (_viewMode, _hierarchicalMode and
' _minimalSequenceMode) are shared state that DataSource, ColumnStyles and UpdateMenu all read.
' Commands that change a mode usually capture CurrentKey first, call Update, and then call GotoKey
' to return to the same code. Hierarchical and minimal modes switch the grid to a DataView
' filtered on the Selected column. Export and Print both go through ExportSelection; Print writes
' a temporary XML file that the XML printer then lays out.
Option Strict On
Option Explicit On 

Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Imports Actor = ActorX.ActorBase
Imports ActorEventArgs = ActorX.EventArgs
Imports ActorEventType = ActorX.EventType
Imports ActorImage = MenuHandling.ImageIndex
Imports ActorMenu = MenuHandling.MenuBuilder
Imports AppEx = EH.AppException
Imports AppFile = FileSystem.Utility
Imports AppPrint = Printing.XmlPrinter
Imports AppPrinter = System.Drawing.Printing.PrinterSettings
Imports AppSaver = Database.ISaver
Imports AppSaving = Database.DatabaseSaver
Imports ArrayList = System.Collections.ArrayList
Imports Cache = Caching.Cache
Imports CacheItem = Caching.CacheItem
Imports CultureEU = Culture.EU
Imports FileType = FileSystem.FileType
Imports ProgressBar = Gui.Controls.ProgressBarProvider
Imports Str = System.String
Imports WinKey = System.Windows.Forms.Shortcut

Namespace CN8
''' <summary>
''' Actor behind the CN8 list view. The Browser passed in supplies the tables, year, language and
''' progress bar, while this class keeps only the mode flags, the cached column styles and the
''' filtered view.
''' </summary>
Public Class CN8Actor
    Inherits Actor

#Region "Private Data Members"

    ''' <summary>
    ''' Raised by SelectAndQuit, with Nothing as the event arguments, once a ten-character code has
    ''' been chosen in selection mode; listeners then read SelectedCode.
    ''' </summary>
    Public Event Selected (ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Chooses which Browser table is shown, and its integer value is also the slot index into
    ''' _columnStyles.
    ''' </summary>
    Private _viewMode As ViewMode
    ''' <summary>
    ''' When set, UpdateMenu shows SelectAndQuit, and a default action on an eligible row ends the
    ''' selection.
    ''' </summary>
    Private _selectionMode As Boolean
    ''' <summary>
    ''' When either of these two flags is set, DataSource returns _selectedDataView instead of the
    ''' full table; changes of language, year or view mode clear both.
    ''' </summary>
    Private _hierarchicalMode As Boolean
    Private _minimalSequenceMode As Boolean
    ''' <summary>
    ''' Column 0 of the row last acted on in the grid, set by OnViewAction; it is Nothing when that
    ''' row was Nothing.
    ''' </summary>
    Private _selectedCode As String

    Private _browser As Browser
    ''' <summary>
    ''' One lazily built style set per view mode, slots 0 to 2, filled by ColumnStyles and disposed
    ''' when the view closes or the actor is disposed.
    ''' </summary>
    Private _columnStyles(2) As Gui.Grid.ColumnStyles
    Private _grid As Gui.Grid.ListGrid
    ''' <summary>
    ''' Rows of the current Browser table whose Selected column is 'True'. It is created when
    ''' hierarchical or minimal mode is switched on and disposed by OnUpdate once both modes are
    ''' off.
    ''' </summary>
    Private _selectedDataView As DataView
    ''' <summary>
    ''' Maps the symbols N and C to localised captions; LookupNewOrChanged reads it for the grid
    ''' column and for the export.
    ''' </summary>
    Private _ccNewOrChanged As Cache

    ''' <summary>
    ''' Last file chosen for export, offered as the starting file at the next prompt; printing does
    ''' not change it.
    ''' </summary>
    Private _mruExportFile As String

#End Region

#Region "Constructor/Destructor"
    ''' <summary>
    ''' Identifier passed to the base actor; it is also used as the resource section for most
    ''' captions.
    ''' </summary>
    Public Const IdBase As String = "CN8"

    ''' <summary>Constructor.</summary>
    Public Sub New(ByVal theBrowser As Browser)

        MyBase.New(IdBase, True)
        _browser = theBrowser
        IconImage = ActorImage.CN8

        ' Each symbol's caption is fetched separately so N and C show in the UI language; the
        ' export looks up column 6 of official rows in this cache.
        _ccNewOrChanged = New Cache("NewOrChanged")
        Dim c As String = Localisation.ResourceManager.GetCaption("C", "NewOrChangedCache")
        Dim n As String = Localisation.ResourceManager.GetCaption("N", "NewOrChangedCache")

        _ccNewOrChanged.Add("N", n)
        _ccNewOrChanged.Add("C", c)
    End Sub

    ''' <summary>Disposal</summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class is disposed even if releasing one of the
        ' members throws.
        Try
            If disposing Then
                _grid = Nothing
                _browser = Nothing

                If _ccNewOrChanged IsNot Nothing Then
                    _ccNewOrChanged.Clear()
                    _ccNewOrChanged = Nothing
                End If

                ' Subject is inherited; it is disposed and then cleared, so a later Dispose call
                ' skips it.
                If Subject IsNot Nothing Then
                    Subject.Dispose()
                    Subject = Nothing
                End If

                ' Same release as on view close; each slot is checked because styles are built
                ' only for modes that were actually shown.
                For i As Integer = 0 To _columnStyles.Length - 1
                    If _columnStyles(i) IsNot Nothing Then
                        _columnStyles(i).Dispose()
                        _columnStyles(i) = Nothing
                    End If
                Next i

                If _selectedDataView IsNot Nothing Then
                    _selectedDataView.Dispose()
                    _selectedDataView = Nothing
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Shared unit-qualifier cache; its longest caption also sets the qualifier column width in the
    ''' export and in printing.
    ''' </summary>
    Public Shared ReadOnly Property Qualifiers As Cache
        Get
            Return IDEP.Context.OverallContext.CcUnitQualifiers
        End Get
    End Property

    Public ReadOnly Property NewOrChanged() As Cache
        Get
            Return _ccNewOrChanged
        End Get
    End Property

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Delegates to the Browser, so it is usable only while _browser is set, before Dispose.
    ''' </summary>
    Public ReadOnly Property ProgressBar As ProgressBar
        Get
            Return _browser.ProgressBar
        End Get
    End Property

    Public ReadOnly Property HasSelection() As Boolean
        Get
            ' True after any view action on a non-null row, even when the code is not eligible for
            ' selection.
            Return _selectedCode IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property SelectedCode() As String
        Get
            ' The raw column-0 value is passed through Browser.NormaliseCn8Code on every read.
            Return Browser.NormaliseCn8Code(_selectedCode)
        End Get
    End Property

    Public Property SelectionMode As Boolean
        Get
            Return _selectionMode
        End Get

        Set(ByVal value As Boolean)
            ' Update follows so that UpdateMenu, which reads this flag, can show or hide
            ' SelectAndQuit.
            _selectionMode = value
            Update()
        End Set
    End Property

    Public ReadOnly Property HierarchicalMode As Boolean
        Get
            Return _hierarchicalMode
        End Get
    End Property

    Public ReadOnly property MinimalSequenceMode As Boolean
        Get
            Return _minimalSequenceMode
        End Get
    End Property

    Public Property ViewMode() As ViewMode
        Get
            Return _viewMode
        End Get

        Set(ByVal value As ViewMode)
            ' The key is captured only on a real change, before the flags and mode change, because
            ' CurrentKey reads the grid in the old mode's layout; setting the same mode again just
            ' refreshes.
            Dim code As String = Nothing
            If _viewMode <> value Then
                _hierarchicalMode = False
                _minimalSequenceMode = False
                code = CurrentKey()
            End If

            _viewMode = value
            Update()

            ' After the refresh the grid is moved back to the same code in the new table and
            ' centred; this is skipped when there was no current row.
            If code IsNot Nothing Then
                GotoKey(code)
                ScrollToCenter()
            End If
        End Set
    End Property

    Public ReadOnly Property DisplayMode As String
        Get
            ' Diagnostic summary built with String.Concat, so the booleans appear as True or False
            ' next to the view, year and language.
            Return String.Concat("Hier=", _hierarchicalMode, " ", _
                   " MinSeq=", _minimalSequenceMode, " View=", _viewMode, " Year=", _browser.Year, " Language", _browser.Language)
        End Get
    End Property
#End Region

#Region "Construct hierarchy"
    ''' <summary>
    ''' Toggles hierarchical mode for the official view only; in the self-explanatory view it
    ''' returns False without any change, and UpdateMenu also disables the command there.
    ''' </summary>
    Private Function HierarchicalSearch(ByVal sender As Object) As Boolean
        If _viewMode = ViewMode.SelfExplanatory Then Return False

        _hierarchicalMode = Not _hierarchicalMode
        Dim code As String = Nothing
        If _hierarchicalMode Then
            ' On entry, minimal mode is cleared and the grid is detached before the Browser
            ' rebuilds the hierarchy; the filtered view is created once and reused while it
            ' exists, and no row is restored afterwards.
            _minimalSequenceMode = False
            _grid.DataSource = Nothing
            _browser.EnableHierarchicalSearch()
            If _selectedDataView Is Nothing Then
                _selectedDataView = New DataView(_browser(_viewMode), "Selected = 'True'", Nothing, DataViewRowState.CurrentRows)
            End If
        Else
            ' On exit, the current code is read from the filtered rows so that the full list can
            ' be scrolled back to it after Update.
            code = CurrentKey()
        End If
        Update()
        If code IsNot Nothing Then
            GotoKey(code)
            ScrollToCenter()
        End If
        Return True
    End Function

#End Region


    ''' <summary>
    ''' With fromOutside set, the list view's Cn8Code is set on success and cleared on failure; the
    ''' failure branch has no Return, so Visual Basic yields the default False.
    ''' </summary>
    Public Function GotoCode(ByVal cn8Code As String, ByVal fromOutside As Boolean) As Boolean

        If fromOutside Then
            If GotoCode(cn8Code) Then
                CType(View, CN8.Views.List).Cn8Code = cn8Code
                Return True
            Else
                CType(View, CN8.Views.List).Cn8Code = Nothing
            End If
        Else
            Return GotoCode(cn8Code)
        End If
    End Function


    Public Function GotoCode(ByVal cn8Code As String) As Boolean
        ' Nothing or empty is rejected before formatting; the code is passed through
        ' Browser.FormatCn8Code so it matches the key format GotoKey compares against.
        If cn8Code Is Nothing OrElse cn8Code = Str.Empty Then Return False
        Return GotoKey(Browser.FormatCn8Code(cn8Code))
    End Function

    ''' <summary>Goto code.</summary>
    Public Function GotoKey(ByVal key As String) As Boolean
        ' Searches the grid's DataView, which is assumed sorted by code, and scrolls to the row
        ' found. It returns False only for an empty key or an empty view, and True otherwise, even
        ' without an exact match.
        If key Is Nothing OrElse key = Str.Empty Then Return False
        If _viewMode = ViewMode.Official Then
            ' Official keys are compared on eight digits. Spaces are removed and zeros are padded,
            ' so '0101 21' becomes '010121', then '01012100', and is then formatted.
            key = Browser.FormatCn8Code(key.Replace(" ", "").PadRight(8, "0"c))
        End If
        If _grid.DataView.Count = 0 Then Return False

        ' binary search
        With _grid.DataView
            ' The search starts in the middle: with 10 rows, i = 5 and j = 5. Each pass first
            ' halves the step (5, 3, 2, 1) and then moves j by it, and lastStep is set once the
            ' step is already 1 at the start of a pass.
            Dim i As Integer = CInt(.Count() / 2)
            Dim j As Integer = i

            While True
                Dim lastStep As Boolean = (i <= 1)

                i = (i + 1) \ 2

                ' current code
                Dim code As String
                If _viewMode = ViewMode.Official Then
                    ' The row's code is derived from OffKey: 101210000000 is padded left to
                    ' '0101210000000' (13 digits), cut to '01012100', then formatted like the key.
                    code = (CType(.Item(j).Row, Schemas.Cn8Data.OfficialTextRow)).OffKey.ToString(CultureInfo.InvariantCulture).PadLeft(13, "0"c).Substring(0, 8)
                    code = Browser.FormatCn8Code(code)
                Else
                    code = CType(.Item(j).Row, Schemas.Cn8Data.SelfExpTextRow).CN8Code
                End If

                ' Downward moves at lastStep end the loop only when j reaches row 0, so with a
                ' step of 1 the search keeps walking down until the row's code is no longer
                ' greater than the key. An upward move ends the loop after its single step, and j
                ' is kept within the row range in both directions.
                Select Case String.Compare(key, code)
                    Case -1
                        ' code > key
                        j -= i

                        If j <= 0 Then
                            j = 0
                            ' last resort, loop
                            If lastStep Then Exit While
                        End If
                    Case 0
                        If _viewMode = ViewMode.Official Then
                            Dim cn8Code As String = CType(.Item(j).Row, Schemas.Cn8Data.OfficialTextRow).CN8Code
                            Select Case cn8Code
                                Case Str.Empty
                                    '  skip the TOTAL option, which is of no use
                                    j += 1
                                    Exit While
                                Case Else
                                    Exit While
                            End Select
                        Else
                            ' bingo
                            Exit While
                        End If
                    Case 1
                        ' code < key
                        j += i
                        j = Math.Min(j, _grid.DataView.Count - 1)

                        ' last resort, loop
                        If lastStep Then Exit While
                End Select
            End While
            ' j is the final position whether or not the key was found exactly.
            _grid.ScrollToRow(j, False)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Opens the keyword dialog on the Browser's keyword table. On OK the chosen code is stored in
    ''' Browser.SelectedKeywordCode, and when no grid exists yet, True is returned without
    ''' navigating.
    ''' </summary>
    Public Function Keywords(ByVal sender As Object) As Boolean
        Dim f As New Views.Keywords(Me, _browser(ViewMode.Keywords))
        Dim res As DialogResult = f.ShowDialog(View)
        Dim cn8Code As String = f.SelectedCode

        f.Dispose()
        If res = DialogResult.OK Then
            Browser.SelectedKeywordCode = cn8Code
            If _grid Is Nothing Then
                Return True
            Else
                Return GotoCode(cn8Code)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Column 0 as text, which is the column the export writes as CN8Code; it is Nothing for a
    ''' missing row.
    ''' </summary>
    Private Shared Function CurrentCode(ByVal row As DataRow) As String
        If row Is Nothing Then Return Nothing
        Return row.Item(0).ToString
    End Function


    ' returns code of current row, or of previous non empty row.
    Private Function CurrentKey() As String
        ' Returns Nothing when no grid or no current row exists, which makes the callers skip
        ' restoring the position.
        If _grid Is Nothing Then Return Nothing
        If _grid.CurrentRow Is Nothing Then Return Nothing

        If _viewMode = ViewMode.SelfExplanatory Then
            Return CType(_grid.CurrentRow, Schemas.Cn8Data.SelfExpTextRow).CN8Code
        End If

        ' In the official view the scan runs forward from the current row to the first row with a
        ' non-empty code, such as from a heading row to the first coded line below it; it returns
        ' Nothing when no such row follows.
        For i As Integer = _grid.CurrentRowIndex To _grid.DataView.Count - 1
            Dim code As String = CType(_grid(i), Schemas.Cn8Data.OfficialTextRow).CN8Code
            If code <> Str.Empty Then
                Return code
            End If
        Next                            ' no found data
        Return Nothing
    End Function

    ' ==================================================================
    '   Change language
    ' ==================================================================
    Private Function ChangeUILanguage(ByVal sender As Object) As Boolean
        Return IDEP.Main.MainWindow.ChangeUILanguage(sender)
    End Function
    ' ==================================================================
    '   Change language
    ' ==================================================================
    Private Function ChangeLanguage(ByVal sender As Object) As Boolean
        ' Deploy returns a root folder whose subfolders are named by language; each usable one
        ' becomes a radio choice captioned with its native name and keyed by the folder name.
        Dim cn8Root As String = _browser.Deploy(Cn8Type.AllOfAllLanguages)
        Dim prefix As String = Localisation.ResourceManager.GetCaption("Language", IdBase)

        Dim p As New IDEP.Prompting.Prompter(prefix, "Language")

        For Each langFolder As String In Directory.GetDirectories(cn8Root)
            Dim lang As String = Path.GetFileName(langFolder)
            Dim folderLanguage As CultureEU.Language = CultureEU.ConvertLanguage(lang)

            ' A language is offered only for folders whose name maps to a known language and which
            ' hold at least one Cn8*.xml file. The current language is preselected.
            If folderLanguage <> CultureEU.Language.Undefined AndAlso Directory.GetFiles(langFolder, "Cn8*.xml").Length > 0 Then
                Dim caption As String = CultureEU.NativeLanguageName(folderLanguage)
                p.AddRadioChoice(caption, False, lang)
                If _browser.Language = folderLanguage Then
                    p.SelectedOption = lang
                End If
            End If
        Next
        Dim l As CultureEU.Language = CultureEU.ConvertLanguage(p.PromptOption())
        ' The prompter is disposed right after reading the choice, before any state changes.
        p.Dispose()
        p = Nothing

        ' Undefined means no usable choice was made.
        If l = CultureEU.Language.Undefined Then Return False

        ' Picking the language already in use counts as success, with nothing to do.
        If l = _browser.Language Then Return True

        ' we changed language
        _hierarchicalMode = False
        _minimalSequenceMode = False
        ' The key is read before the switch, while the grid still shows the old rows.
        Dim code As String = CurrentKey()

        ' The year is saved and assigned again after the language, so the year shown is the one in
        ' use before the switch.
        Dim y As Integer = _browser.Year

        _browser.Language = l
        _browser.Year = y
        Update()

        ' Returns GotoKey's result, which is False when no key could be captured.
        Return GotoKey(code)
    End Function

    Private Function ToggleYear(ByVal sender As Object) As Boolean
        Dim prefix As String = Localisation.ResourceManager.GetCaption("ToggleYear", IdBase)
        Dim p As New IDEP.Prompting.Prompter(prefix, "ToggleYear")
        ' Each available year becomes a choice whose text and value are the same invariant digits,
        ' so the answer parses back with Convert.ToInt32.
        For Each item As Integer In _browser.Years
            Dim yearText As String = item.ToString(CultureInfo.InvariantCulture)
            p.AddRadioChoice(yearText, False, yearText)
        Next
        p.SelectedOption = _browser.Year.ToString(CultureInfo.InvariantCulture)

        Dim var As String = p.PromptOption()
        p.Dispose()
        p = Nothing
        ' Nothing is treated as a cancelled prompt and reported as handled.
        If var Is Nothing Then Return True

        Dim y As Integer = Convert.ToInt32(var, CultureInfo.InvariantCulture)
        If y = _browser.Year Then Return True

        ' The key is captured and both filtered modes are cleared before Browser.Year replaces the
        ' data.
        Dim code As String = CurrentKey()
        _minimalSequenceMode = False
        _hierarchicalMode = False

        _browser.Year = y
        Update()

        Return GotoKey(code)
    End Function

    ''' <summary>
    ''' Flips only between Official and SelfExplanatory and leaves any other mode as it is; it goes
    ''' through the ViewMode property so the current code is kept across the switch.
    ''' </summary>
    Private Function ToggleView(ByVal sender As Object) As Boolean
        If _viewMode = ViewMode.Official Then
            ViewMode = ViewMode.SelfExplanatory
        ElseIf _viewMode = ViewMode.SelfExplanatory
            ViewMode = ViewMode.Official
        End If
        Return True
    End Function

    ''' <summary>
    ''' Toggles minimal-sequence mode. Unlike HierarchicalSearch, the current key is captured in
    ''' both directions, so the grid returns to the same code both on entry and on exit.
    ''' </summary>
    Private Function MinimalHierarchy(ByVal sender As Object) As Boolean
        _minimalSequenceMode = Not _minimalSequenceMode

        Dim code As String = CurrentKey()
        If _minimalSequenceMode Then
            ' The row index is read before the grid is detached and is handed to the Browser,
            ' which builds the rows for the filtered view from it.
            Dim index As Integer = _grid.CurrentRowIndex
            _grid.DataSource = Nothing
            _browser.MinimalHierarchy(index)
            If _selectedDataView Is Nothing Then
                _selectedDataView = New DataView(_browser(_viewMode), "Selected = 'True'", Nothing, DataViewRowState.CurrentRows)
            End If
        End If

        Update()
        If code IsNot Nothing Then
            GotoKey(code)
            ScrollToCenter()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Scrolls only when a row is current, that is, when CurrentRowIndex is not negative.
    ''' </summary>
    Private Sub ScrollToCenter()
        If _grid.CurrentRowIndex >= 0 Then
            _grid.ScrollToRow(_grid.CurrentRowIndex, False)
        End If
    End Sub

#Region " Navigate Up and Down through Hierarchy "

    ''' <summary>
    ''' Both hierarchy moves work only in hierarchical mode and treat the current row as an official
    ''' row. Moving up rebuilds around the current OffKey one level higher (level 2 becomes 3), with
    ''' grid updating suspended while the Browser rebuilds.
    ''' </summary>
    Public Function UpHierarchy(ByVal sender As Object) As Boolean
        If Not _hierarchicalMode Then Return False
        With CType(_grid.CurrentRow, Schemas.Cn8Data.OfficialTextRow)
            Dim offKey As Decimal = .OffKey
            Dim level As Integer = .HierarchyLevel
            _grid.SuspendUpdating()
            _browser.ConstructHierarchy(offKey, level + 1)
            _grid.ResumeUpdating()
            ScrollToCenter()
        End With
        Return True
    End Function

    Public Function DownHierarchy(ByVal sender As Object) As Boolean
        If Not _hierarchicalMode Then Return False
        With CType(_grid.CurrentRow, Schemas.Cn8Data.OfficialTextRow)
            Dim offKey As Decimal = .OffKey
            Dim level As Integer = .HierarchyLevel
            _grid.SuspendUpdating()
            ' Moving down lowers the level by one but never below 0, so level 0 stays 0.
            _browser.ConstructHierarchy(offKey, Math.Max(0, level - 1))
            _grid.ResumeUpdating()
            ' When the row's level is above 0 after the rebuild, the selection moves one row up,
            ' though never above row 0.
            If .HierarchyLevel > 0 Then
                _grid.ForceSelect(Math.Max(0, _grid.CurrentRowIndex - 1))
            End If
            ScrollToCenter()
        End With
        Return True
    End Function
#End Region

#Region "Exporting selection"
    ''' <summary>
    ''' Writes the grid rows from lowerBound to upperBound whose code matches pattern. It returns
    ''' the number of rows written, -1 when interrupted through the progress bar, -2 after a
    ''' reported non-critical error, or -3 when the type has no saver; critical errors are rethrown
    ''' as AppException.
    ''' </summary>
    Private Function ExportSelection(ByVal output As String, ByVal theType As FileType, ByVal lowerBound As Integer, ByVal upperBound As Integer, ByVal pattern As String) As Integer
        Dim saver As AppSaver = Nothing

        Dim importList As String
        Dim unitPos As Integer
        ' importList names the table or element list. unitPos is the column holding the
        ' unit-qualifier symbol: 8 in official rows and 5 in self-explanatory rows.
        If _viewMode = ViewMode.Official Then
            importList = "OfficialText"
            unitPos = 8
        Else
            importList = "SelfExpText"
            unitPos = 5
        End If

        Select Case theType
            ' Database targets get a declared table, and the qualifier and new-or-changed field
            ' widths are the longest caption in each cache, so captions of 3 and 7 characters give
            ' 7.
            Case FileType.Excel, FileType.Access
                saver = New AppSaving(output, theType)
                With CType(saver, AppSaving)
                    .AddTable(importList, True)
                    .AddField(importList, "CN8Code", Localisation.ResourceManager.GetCaption("CN8Code", IdBase), 10)
                    .AddField(importList, "Description", Localisation.ResourceManager.GetCaption("Description", IdBase), -1)
                    Dim length As Integer = 0
                    For Each item As CacheItem In Qualifiers
                        length = Math.Max(length, item.Description.Length())
                    Next
                    .AddField(importList, "UnitQualifier", Localisation.ResourceManager.GetCaption("UnitQualifier", IdBase), length)
                    If _viewMode = ViewMode.Official Then
                        length = 0
                        For Each item As CacheItem In NewOrChanged
                            length = Math.Max(length, item.Description.Length())
                        Next
                        .AddField(importList, "IsNewOrChanged", Localisation.ResourceManager.GetCaption("IsNewOrChanged", IdBase), length)
                    End If
                    .OpenTable(importList)
                End With

            ' Text and HTML outputs get a first record of localised column headings, which are not
            ' counted as exported; XML gets no heading record.
            Case FileType.Text, FileType.Html
                If theType = FileType.Text Then
                    saver = New Database.TextSaver(output)
                Else
                    saver = New Database.HtmlSaver(output)
                End If

                saver.StartRecord()
                saver.WriteValue("CN8Code", Localisation.ResourceManager.GetCaption("CN8Code", IdBase))
                saver.WriteValue("Description", Localisation.ResourceManager.GetCaption("Description", IdBase))
                saver.WriteValue("Qualifier", Localisation.ResourceManager.GetCaption("UnitQualifier", IdBase))
                If _viewMode = ViewMode.Official Then
                    saver.WriteValue("IsNewOrChanged", Localisation.ResourceManager.GetCaption("IsNewOrChanged", IdBase))
                End If

                saver.EndRecord()

            Case FileType.Xml
                saver = New Database.XmlSaver(output, importList, "Item")
        End Select

        If saver Is Nothing Then
            Return -3
        End If

        Try
            ' fix selection
            Dim v As DataView = _grid.DataView
            Dim count As Integer = 0, exported As Integer = 0
            Dim pos As Integer
            _browser.ProgressBar.Configure(lowerBound, upperBound, 1, Nothing)
            _browser.ProgressBar.MayInterrupt = True
            For pos = lowerBound To upperBound
                ' The interrupt is checked before each row, so an interrupt stops at the next row,
                ' and Finally still closes the saver.
                If _browser.ProgressBar.Interrupted Then Exit For
                With v(pos)
                    Dim unit As String = .Item(0).ToString
                    ' An empty pattern exports every row, and since Visual Basic compares Nothing
                    ' equal to the empty string, Print's Nothing pattern does too. Otherwise Like
                    ' matches the code against the pattern, as in '0101*'.
                    If (pattern = Str.Empty OrElse unit Like pattern) Then
                        saver.StartRecord()
                        saver.WriteValue("CN8Code", .Item(0).ToString)
                        saver.WriteValue("Description", .Item(1).ToString)
                        saver.WriteValue("UnitQualifier", LookupQualifier(.Item(unitPos).ToString))
                        If _viewMode = ViewMode.Official Then
                            ' Column 6 of official rows holds the new-or-changed symbol, which is
                            ' looked up in _ccNewOrChanged.
                            saver.WriteValue("IsNewOrChanged", LookupNewOrChanged(.Item(6)))
                        End If
                        saver.EndRecord()

                        exported += 1
                    End If
                End With

                ' The progress bar is redrawn only when count reaches 100, first at lowerBound +
                ' 100, which keeps redraws rare on long exports.
                If count = 100 Then
                    count = 0
                    _browser.ProgressBar.Show(pos)
                End If
                count += 1
            Next
            If _browser.ProgressBar.Interrupted Then
                Return -1
            End If
            Return exported
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New AppEx(ex)
            Else
                Return -2
            End If
        Finally
            ' Runs on every exit path, including the Return -1 and rethrows: the saver is closed
            ' and the progress bar reset.
            If saver IsNot Nothing Then
                saver.Close()
                saver = Nothing
            End If

            _browser.ProgressBar.Reset()
        End Try
    End Function

    ''' <summary>
    ''' Exports either the grid selection or the whole view. For a file export it asks for a file
    ''' and type; for printing it writes a temporary XML file and prints it. It returns True only
    ''' when at least one row was written and, when printing, the print succeeded.
    ''' </summary>
    Public Function Export(ByVal pattern As String, ByVal useSelection As Boolean, ByVal forPrinting As Boolean) As Boolean
        Dim lowerBound As Integer = -1
        Dim upperBound As Integer = -1

        If useSelection Then
            Dim sel As Gui.Grid.Selection = _grid.GetSelection(Gui.Grid.SelectionKind.Bounds)
            If sel IsNot Nothing Then
                lowerBound = sel.LowerBound
                upperBound = sel.UpperBound
            End If
        Else
            lowerBound = 0
            upperBound = _grid.DataView.Count - 1
        End If

        Dim output As String
        Dim theType As FileType
        If Not forPrinting Then
            output = FileSystem.Prompt.GetFile(_mruExportFile, Localisation.ResourceManager.GetCaption("ExportSelText"), FileType.Any, True)
            theType = FileSystem.Prompt.SelectedType
        Else
            output = AppFile.GetTempFileName("xml")
            theType = FileType.Xml
        End If
        If IDEP.Operations.Warnings.WarnProtectedDirectory(output) Then Return False

        If output Is Nothing Then Return False
        ' FileType.Any means no type was picked, so the type is taken from the file's extension
        ' with Text as fallback, and the extension is then changed to match.
        If theType = FileType.Any Then
            theType = AppFile.FileTypeOfFile(output)
            If theType = FileType.Any Then theType = FileType.Text
        End If

        output = AppFile.ChangeExtension(output, theType)
        If output Is Nothing Then Return False

        Dim noItems As Integer

        If forPrinting Then
            noItems = ExportSelection(output, FileType.Xml, lowerBound, upperBound, pattern)
            ' A count of zero or less skips printing and jumps to the result checks at NoInfo.
            If noItems <= 0 Then GoTo NoInfo

            ' fields CN8Code and Qualifier are fixed, only center text
            Dim printer As New AppPrint(Name, "HeaderInfo", "Item", Nothing, noItems, View)

            printer.ShowProgress = AddressOf _browser.ProgressBar.ShowInterrupted

            Dim qualifierLength As Integer = 0
            For Each item As CacheItem In Qualifiers
                qualifierLength = Math.Max(qualifierLength, item.Description.Length())
            Next
            Dim newOrChangedLength As Integer = 0
            If _viewMode = ViewMode.Official Then
                For Each item As CacheItem In NewOrChanged
                    newOrChangedLength = Math.Max(newOrChangedLength, item.Description.Length())
                Next
            End If

            ' The 110-column width is scaled by 297/210 for landscape with integer division: 110 ×
            ' 297 = 32670, and 32670 \ 210 = 155. Description gets the rest, so 155 − 10 − 5 − 7 =
            ' 133 with captions of 5 and 7 characters.
            Dim width As Integer = 110
            Dim prefs As New IDEP.Settings.Preferences
            If prefs.Landscape Then width = (width * 297) \ 210

            printer.AddDataField("CN8Code", 10, False)
            printer.AddDataField("Description", width - 10 - qualifierLength - newOrChangedLength)

            printer.AddDataField("UnitQualifier", qualifierLength, False)
            If _viewMode = ViewMode.Official Then
                printer.AddDataField("IsNewOrChanged", newOrChangedLength, False)
            End If

            Dim mode As String
            If _viewMode = ViewMode.Official Then
                mode = Localisation.ResourceManager.GetCaption("OfficialMode", "Literal")
            ElseIf _viewMode = ViewMode.SelfExplanatory
                mode = Localisation.ResourceManager.GetCaption("SelfExplanatoryMode", "Literal")
            Else
                mode = Str.Empty
            End If
            ' The header reads caption, mode and year, separated by dashes, with the year
            ' formatted by 0000.
            Dim headerInfo As String = String.Format(CultureInfo.InvariantCulture, "{0} - {1} - {2:0000}", _
                                                     Localisation.ResourceManager.GetCaption(IdBase, IdBase), mode, _browser.Year)

            printer.ShowProgress = AddressOf _browser.ProgressBar.ShowInterrupted
            _browser.ProgressBar.Reset()
            _browser.ProgressBar.MayInterrupt = True
            ' The progress bar is reset before and after printing, so the printer's
            ' ShowInterrupted callback starts and ends in a clean state.
            Dim v As Boolean = printer.Print(headerInfo, output)
            _browser.ProgressBar.Reset()
            Return v
        End If

        ' Only file exports are remembered; an existing file must be confirmed and deleted first,
        ' otherwise nothing is written.
        _mruExportFile = output
        If System.IO.File.Exists(output) Then
            If Not Localisation.Message.Confirm("FileExistsOverwrite", output) Then
                Return False
            End If
            If Not FileSystem.Utility.DeleteFile(output) Then
                Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("Delete"), output)
                Return False
            End If
        End If

        noItems = ExportSelection(output, theType, lowerBound, upperBound, pattern)

NoInfo:
        ' Negative results were already reported or interrupted, so only zero shows the
        ' no-information message with the pattern.
        If noItems < 0 Then Return False
        If noItems = 0 Then
            Localisation.Message.ShowInformation("NoInformation", pattern)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the export dialog with the codes at both ends of the selection. Each end moves forward
    ''' past rows with an empty code, stopping at the last row, so that a real code is found where
    ''' one follows.
    ''' </summary>
    Private Function ExportSelectedText(ByVal sender As Object) As Boolean
        Dim code1, code2 As String
        Dim sel As Gui.Grid.Selection = _grid.GetSelection(Gui.Grid.SelectionKind.Bounds)
        If sel IsNot Nothing Then
            Dim lowerBound As Integer = sel.LowerBound
            Dim upperBound As Integer = sel.UpperBound
            While lowerBound < _grid.DataView.Count - 1 AndAlso CurrentCode(_grid.DataView(lowerBound).Row) = Str.Empty
                lowerBound += 1
            End While
            While upperBound < _grid.DataView.Count - 1 AndAlso CurrentCode(_grid.DataView(upperBound).Row) = Str.Empty
                upperBound += 1
            End While

            code1 = CurrentCode(_grid.DataView.Item(lowerBound).Row)
            code2 = CurrentCode(_grid.DataView.Item(upperBound).Row)
        End If

        Dim f As New Views.ExportDialog(Me, code1, code2)
        f.ShowDialog(_browser.MdiParent)
        f.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Printing uses the grid selection with no pattern.
    ''' </summary>
    Public Overrides Function Print(ByVal sender As Object) As Boolean
        Return Export(Nothing, True, True)
    End Function
#End Region

#Region "Introductory and Chapter Texts"
    ''' <summary>Show text of current node (footnote or chapter).</summary>
    Public Sub ShowTexts(ByVal kind As TextKind)
        Dim f As Views.Texts = Nothing          ' form providing information

        Try
            ' A Nothing or empty texts table ends the call silently; f then stays Nothing, so
            ' Finally skips disposal.
            Dim texts As Schemas.Cn8Data.TextsDataTable = CType(_browser(ViewMode.Texts), Schemas.Cn8Data.TextsDataTable)
            If texts Is Nothing Then Return
            If texts.Count = 0 Then Return

            f = New Views.Texts(kind)

            Select Case kind
                Case TextKind.Introductory
                    ' The introductory text is the first row of the texts table.
                    f.Info = texts(0).Text
                    f.Title = Localisation.ResourceManager.GetCaption("IntroText", IdBase)

                Case TextKind.Chapter
                    Dim chapter As Decimal
                    If Me.ViewMode = ViewMode.Official Then
                        ' The chapter number comes from OffKey padded to 13 digits: the first two
                        ' digits times 1000, plus 1 when digits 3 to 5 are '001' and plus 2
                        ' otherwise. For example, '0100100000000' gives 1000 + 1 = 1001.
                        Dim offKey As String = CType(_grid.CurrentRow, Schemas.Cn8Data.OfficialTextRow).OffKey.ToString(CultureInfo.InvariantCulture).PadLeft(13, "0"c)
                        chapter = Jalvedor.Alternative.ToDecimal(offKey.Substring(0, 2)) * 1000D
                        If offKey.Substring(2, 3) = "001" Then
                            chapter += 1
                        Else
                            chapter += 2
                        End If
                    Else
                        ' Self-explanatory rows use the first two characters of the code times
                        ' 1000 with no offset, so a code starting '01' gives 1000.
                        chapter = CType(CInt(CType(_grid.CurrentRow, Schemas.Cn8Data.SelfExpTextRow).CN8Code.Substring(0, 2)) * 1000, Decimal)
                    End If

                    f.Info = _browser.GetChapterText(chapter)
                    f.Title = Localisation.ResourceManager.GetCaption("ChapterTexts", IdBase)

                Case TextKind.Footnote
                    With CType(_grid.CurrentRow, Schemas.Cn8Data.OfficialTextRow)
                        f.Info = _browser.GetFootnote(.OffKey)
                        f.Title = Localisation.ResourceManager.GetCaption("FootNoteRef", IdBase)
                    End With
            End Select

            f.ShowDialog(_browser.MdiParent)
        Catch ex As Exception
            ' Errors are reported together with the kind, and only critical ones are rethrown; in
            ' every case Finally disposes the form.
            EH.Handler.Report(ex, kind)
            If EH.Handler.IsCritical(ex) Then
                Throw New AppEx(ex)
            End If
        Finally
            If f IsNot Nothing Then
                f.Dispose()
                f = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' In the official view, a row with a footnote reference shows the footnote; otherwise the
    ''' chapter text is shown. A Nothing official row returns False.
    ''' </summary>
    Private Function ShowTexts(ByVal sender As Object) As Boolean
        If Me.ViewMode = ViewMode.Official Then
            Dim row As Schemas.Cn8Data.OfficialTextRow = _
                CType(_grid.CurrentRow, Schemas.Cn8Data.OfficialTextRow)

            If row Is Nothing Then
                Return False

            ElseIf row.FootNoteRef <> Str.Empty Then
                ShowTexts(TextKind.Footnote)
                Return True
            End If
        End If

        ShowTexts(TextKind.Chapter)
        Return True
    End Function
#End Region

    ' ==================================================================
    '   Help menu
    ' ==================================================================
    Private Function HelpContents(ByVal sender As Object) As Boolean
        ' The table of contents opens first, then the cn8 topic.
        HelpSupport.Utility.ShowTableOfContents(_browser.MdiParent)
        HelpSupport.Utility.ShowHelpTopic(_browser.MdiParent, "cn8")
        Return True
    End Function

#Region " 'SelectAndQuit' Function "
    ''' <summary>
    ''' Ends the selection only in selection mode with a selected code of exactly ten characters,
    ''' the same test OnViewAction uses to enable the menu item.
    ''' </summary>
    Public Function SelectAndQuit(ByVal sender As Object) As Boolean
        If Not _selectionMode Then
            Return False
        End If
        If _selectedCode Is Nothing Then
            Return False
        End If
        If _selectedCode.Length <> 10 Then
            Return False
        End If

        View.SendToBack()
        ' Mono's SendToBack raises no Activated: the window now in front is activated, so its menu
        ' takes the place of this one's (whose Print would take the next F2).
        View.MdiParent.ActiveMdiChild.Activate()
        ' The event is raised last, after the window order has changed.
        RaiseEvent Selected(Me, Nothing)
        Return True
    End Function
#End Region

#Region " On Action "
    Private Sub OnViewAction(ByVal sender As Object, ByVal e As ActorEventArgs) Handles Me.ViewAction
        ' Every view action updates the selected code from the row behind the sender, so
        ' HasSelection reflects the last row touched.
        _selectedCode = CurrentCode(Gui.Grid.ListGrid.GetRow(sender))
        Dim eligible As Boolean = (_selectionMode AndAlso _selectedCode IsNot Nothing AndAlso _selectedCode.Length = 10)

        Select Case e.EventType
            Case ActorEventType.DefaultAction
                If eligible Then
                    SelectAndQuit(sender)
                End If

            Case ActorEventType.SelectionChanged
                ' The SelectAndQuit item is enabled or disabled on each selection change by the
                ' same eligibility test.
                Menu.Enabled("SelectAndQuit") = eligible
        End Select
    End Sub
#End Region

    Public ReadOnly Property SelfExplanatoryData() As DataTable
        Get
            Return _browser(ViewMode.SelfExplanatory)
        End Get
    End Property

    Public ReadOnly Property DataSource() As DataView
        Get
            ' In hierarchical or minimal mode this returns the filtered view; otherwise it returns
            ' the default view of the Browser table for the current mode, or Nothing when the
            ' Browser has no such table.
            If _minimalSequenceMode Or _hierarchicalMode Then
                Return _selectedDataView
            End If
            Dim table As DataTable = _browser(_viewMode)
            If table Is Nothing Then Return Nothing
            Return table.DefaultView
        End Get
    End Property

    ''' <summary>
    ''' Used as the Description formatter when registration is required. For years after the last
    ''' registered year, except member state BE with 2016, the text after the last '- ' is replaced
    ''' with the notice: 'Horses - Other' (pos 7) keeps 'Horses - '. With no '- ', or one at index 0
    ''' or 1, the whole text is replaced.
    ''' </summary>
    Public Function GarbleDescription(ByVal symbol As Object) As String
        If symbol Is Nothing Then Return Nothing

        Dim description As String = symbol.ToString
        If _browser.Year > IDEP.Context.OverallContext.MaxRegistrationYear Then
            If IDEP.Context.OverallContext.MemberState <> Culture.EU.MemberState.BE OrElse _browser.Year <> 2016 Then
                Dim t As String = "Register  Package  for  this  Year"
                Dim pos As Integer = description.LastIndexOf("- ")
                If pos > 1 Then
                    description = description.Substring(0, pos + 2) & t
                Else
                    description = t
                End If
            End If
        End If
        Return description
    End Function

    ''' <summary>
    ''' Shared, so it serves both as a column formatter delegate and in the export.
    ''' </summary>
    Public Shared Function LookupQualifier(ByVal symbol As Object) As String
        Return IDEP.Context.OverallContext.LookupQualifier(symbol)
    End Function


    ''' <summary>
    ''' Nothing, DBNull and symbols missing from the cache all give Nothing.
    ''' </summary>
    Private Function LookupNewOrChanged(ByVal symbol As Object) As String
        If symbol Is Nothing OrElse symbol Is System.Convert.DBNull Then Return Nothing
        Dim item As CacheItem = _ccNewOrChanged.Item(symbol)
        If item Is Nothing Then Return Nothing
        Return item.Description
    End Function

    Public ReadOnly Property ColumnStyles() As Gui.Grid.ColumnStyles
        Get
            ' Built once per view mode and cached in the slot given by the mode's integer value;
            ' only Official and SelfExplanatory get styles, and other modes return the empty slot.
            If _columnStyles(CInt(_viewMode)) Is Nothing Then
                Select Case _viewMode
                    Case ViewMode.SelfExplanatory
                        _columnStyles(CInt(_viewMode)) = New Gui.Grid.ColumnStyles("SelfExpText", IdBase)
                        _columnStyles(CInt(_viewMode)).CenterColumns = "|SUqualifier|"

                        With _columnStyles(CInt(_viewMode))
                            .Add("CN8Code", Gui.Grid.ColumnType.Text)
                            ' When registration is required, the description goes through
                            ' GarbleDescription instead of being shown as plain text.
                            If Not IDEP.Context.OverallContext.RegistrationRequired() Then
                                .Add("Description", Gui.Grid.ColumnType.Text)
                            Else
                                .AddL("Description", AddressOf GarbleDescription)
                            End If
                            .AddL("SUqualifier", AddressOf LookupQualifier)
                        End With

                    Case ViewMode.Official
                        _columnStyles(CInt(_viewMode)) = New Gui.Grid.ColumnStyles("OfficialText", IdBase)
                        _columnStyles(CInt(_viewMode)).CenterColumns = "|SUqualifier|"

                        With _columnStyles(CInt(_viewMode))
                            .Add("CN8Code", Gui.Grid.ColumnType.Text)
                            If Not IDEP.Context.OverallContext.RegistrationRequired() Then
                                .Add("Description", Gui.Grid.ColumnType.Text)
                            Else
                                .AddL("Description", AddressOf GarbleDescription)
                            End If
                            .AddL("SUqualifier", AddressOf LookupQualifier)
                            ' The official view adds the footnote reference and new-or-changed
                            ' columns, and both are centred.
                            .Add("FootNoteRef", Gui.Grid.ColumnType.Text)
                            .AddL("IsNewOrChanged", AddressOf LookupNewOrChanged)

                            .Column("FootNoteRef").Alignment = System.Windows.Forms.HorizontalAlignment.Center
                            .Column("IsNewOrChanged").Alignment = System.Windows.Forms.HorizontalAlignment.Center
                        End With
                End Select
            End If
            Return _columnStyles(CInt(_viewMode))
        End Get
    End Property

#Region " Standard Actor Methods "
    ''' <summary>
    ''' Registers each command with its image and shortcut. UILanguage is added only in CN8 mode
    ''' with more than one deployed language, and HelpContents only when the Browser is standalone.
    ''' </summary>
    Protected Overrides Sub OnInitialise()
        With Menu
            .Add("HierarchicalSearch", AddressOf HierarchicalSearch, ActorImage.HierarchicalSearch, WinKey.F4)
            .Add("Keywords", AddressOf Keywords, ActorImage.Keywords, WinKey.F3)
            .Add("Texts", AddressOf ShowTexts, ActorImage.Texts, WinKey.F6)

            .Separator()
            .Add("Language", AddressOf ChangeLanguage, ActorImage.EuFlag)

            If IDEP.Main.Cn8Mode AndAlso IDEP.Deployment.LanguageCount > 1 Then
                .Add("UILanguage", AddressOf ChangeUILanguage, ActorImage.UILanguage)
                .Separator()
            End If

            .Add("ToggleYear", AddressOf ToggleYear, ActorImage.ToggleYear, WinKey.F11)
            .Add("ToggleView", AddressOf ToggleView, ActorImage.ToggleView, WinKey.F7)
            .Add("MinimalHierarchy", AddressOf MinimalHierarchy, ActorImage.MinimalHierarchy, WinKey.F5)
            .Add("DownHierarchy", AddressOf DownHierarchy, ActorImage.DownHierarchy)
            .Add("UpHierarchy", AddressOf UpHierarchy, ActorImage.UpHierarchy)

            .Separator()
            .Add("ExportSelText", AddressOf ExportSelectedText, ActorImage.Export)
            .Add("Print", AddressOf Print, ActorImage.Print, WinKey.F2)
            .Separator()
            .Add("SelectAndQuit", AddressOf SelectAndQuit, ActorImage.SelectAndQuit, WinKey.F9)
            If _browser.Standalone Then
                .Add("HelpContents", AddressOf HelpContents, ActorImage.Help, WinKey.CtrlF1)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Visibility follows the flags: hierarchical mode hides the view, keyword and year commands
    ''' and shows the up and down moves. ToggleYear is also hidden when Years is Nothing or holds a
    ''' single year.
    ''' </summary>
    Private Sub UpdateMenu()
        Menu.Visible("ToggleView") = Not _hierarchicalMode
        Menu.Visible("Keywords") = Not _hierarchicalMode
        Menu.Visible("ToggleYear") = Not _hierarchicalMode

        Menu.Visible("DownHierarchy") = _hierarchicalMode
        Menu.Visible("UpHierarchy") = _hierarchicalMode
        Menu.Visible("SelectAndQuit") = _selectionMode

        Menu.Visible("MinimalHierarchy") = _viewMode = ViewMode.Official AndAlso Not _hierarchicalMode
        If _browser.Years Is Nothing OrElse _browser.Years.Count = 1 Then
            Menu.Visible("ToggleYear") = False
        End If

        Menu.Checked("MinimalHierarchy") = _minimalSequenceMode
        Menu.Checked("HierarchicalSearch") = _hierarchicalMode
        Menu.Checked("ToggleView") = _viewMode = ViewMode.SelfExplanatory

        ' The hierarchy and texts commands are enabled only in the official view.
        Menu.Enabled("HierarchicalSearch") = _viewMode = ViewMode.Official
        Menu.Enabled("Texts") = _viewMode = ViewMode.Official
    End Sub

    ''' <summary>
    ''' Activating and Updating refresh the menu, the title and the grid reference; Closed drops
    ''' every view-bound object and flag so that a reopened view starts on the full table.
    ''' </summary>
    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Activating, ViewX.UpdateState.Updating
                If View IsNot Nothing Then
                    UpdateMenu()

                    Dim prefix As String
                    If _viewMode = ViewMode.Official Then
                        prefix = Localisation.ResourceManager.GetCaption("OfficialMode", "Literal")
                    ElseIf _viewMode = ViewMode.SelfExplanatory
                        prefix = Localisation.ResourceManager.GetCaption("SelfExplanatoryMode", "Literal")
                    Else
                        prefix = Str.Empty
                    End If

                    ' A standalone title shows the mode and the four-digit year, while an embedded
                    ' one is prefixed with the localised CN8 title.
                    If _browser.Standalone Then
                        View.Text = String.Format(CultureInfo.InvariantCulture, "{0} - {1:0000}", prefix, _browser.Year)
                    Else
                        View.Text = String.Format(CultureInfo.InvariantCulture, "{0} [{1}] - [{2:0000}]", Localisation.ResourceManager.GetCaption(IdBase, "Title"), prefix, _browser.Year)
                    End If

                    ' The grid is read from the view on each pass, since Closed clears it.
                    _grid = CType(View, CN8.Views.List).Grid

                    ' Only an Updating pass with both filtered modes off disposes the filtered
                    ' view, so the next toggle builds a fresh one over the current table;
                    ' Activating keeps it.
                    If state <> ViewX.UpdateState.Updating OrElse _minimalSequenceMode OrElse _hierarchicalMode OrElse _selectedDataView Is Nothing Then Exit Sub
                    _selectedDataView.Dispose()
                    _selectedDataView = Nothing
                End If

            Case ViewX.UpdateState.Closed
                _grid = Nothing

                For i As Integer = 0 To _columnStyles.Length - 1
                    If _columnStyles(i) IsNot Nothing Then
                        _columnStyles(i).Dispose()
                        _columnStyles(i) = Nothing
                    End If
                Next i

                If _selectedDataView IsNot Nothing Then
                    _selectedDataView.Dispose()
                    _selectedDataView = Nothing
                End If

                ' The flags are reset so that DataSource returns the full table when the view
                ' opens again.
                _minimalSequenceMode = False
                _hierarchicalMode = False
        End Select
    End Sub

#End Region

End Class
End Namespace
