' Keeps one shared CN8 browser that finds per-language, per-year CN8 XML files under a base
' directory, loads them on demand into a Cn8Data dataset and opens list views through a CN8Actor.
' Configure stores the host form, progress provider, folder and language, then runs Initialise,
' which builds the year list that most other members read. The DataSource indexer loads tables
' lazily through GetRequiredData, and changing Year or Language disposes the dataset so the next
' read reloads it. Code picking is a handshake: StartSelection stores a FillerMethod, the actor's
' Selected event runs OnSelected, which passes the chosen code to it, and EndSelection clears it.
' When no selected-chapters file exists, the views route through ReportChapters and
' SelectChapters, which save a chapter choice and rebuild the data from the full file.
Option Strict On
Option Explicit On
Option Infer Off

Imports CN8.Schemas

Namespace CN8
''' <summary>
''' Singleton entry point to the CN8 Browser.
''' </summary>
Public Class Browser
    Implements IDisposable

#Region "Static variables"
    ''' <summary>
    ''' Created on the first read of Instance and cleared by Dispose, so a later read of Instance
    ''' builds a fresh Browser that has not been configured.
    ''' </summary>
    Private Shared _singleton As Browser
#End Region

#Region "Private variables"
    ''' <summary>
    ''' Set by StartSelection. OnSelected hands the chosen code to it, and EndSelection clears it
    ''' only when given an equal delegate.
    ''' </summary>
    Private _filler As FillerMethod
    Private _mdiParent As Form
    Private _progressBar As Gui.Controls.ProgressBarProvider
    Private _actor As CN8Actor
    Private _dataSource As Cn8Data
    ''' <summary>
    ''' Zero means no year is chosen. GetRequiredData then creates an empty dataset without reading
    ''' any file.
    ''' </summary>
    Private _year As Integer            'Selected year
    ''' <summary>
    ''' Boxed Integer years parsed from Cn8_YYYY.xml names, kept in the order GetFiles returns them.
    ''' The last entry is the fallback whenever a requested year is zero or not listed.
    ''' </summary>
    Private _years As ArrayList         'Available years
    Private _language As Culture.EU.Language
    Private _baseDirectory As String
    ''' <summary>
    ''' Shared, yet Configure writes it per call. OnSelected reads it to close the view after a code
    ''' is accepted.
    ''' </summary>
    Private Shared _autoClose As Boolean
    ''' <summary>
    ''' True when the selected-chapters file existed at Initialise, or after SelectChapters saves a
    ''' choice. Description and ReportChapters gate on it.
    ''' </summary>
    Private _chaptersSelected As Boolean
    Private _standalone As Boolean
#End Region

#Region "Defaults for constants"
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Lazily creates the instance with no locking, so it assumes all callers are on one thread.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As Browser
        Get
            If (_singleton Is Nothing) Then
                _singleton = New Browser
            End If
            Return _singleton
        End Get
    End Property
    'The following property is set when the InvokeKeywords method is
    'called with the Keywords button of the VIEWS tool bar passed
    'as the sender.  This allows the CN8 method, of IDEPActor to 
    'use the SelectedKeywordCode to identify the keyword from which
    'the import action is initiated.  It does not persist beyond
    'the current call.
    Private Shared _selectedKeywordCode As String
    Public Shared Property SelectedKeywordCode() As String
        Get
            Return _selectedKeywordCode
        End Get
        Set(ByVal Value As String)
            _selectedKeywordCode = Value
        End Set
    End Property
    Public Shared Property AutoClose() As Boolean
        Get
            Return _autoClose
        End Get
        Set(ByVal Value As Boolean)
            _autoClose = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns what Initialise returns, so False means no year file was found. A non-critical
    ''' exception is reported and also gives False, while a critical one is rethrown wrapped in
    ''' AppException.
    ''' </summary>
    Public Function Configure(ByVal parentForm As Form, ByVal progressProvider As Gui.Controls.ProgressBarProvider, ByVal baseDirectory As String, ByVal language As Culture.EU.Language, ByVal standalone As Boolean, ByVal autoClose As Boolean) As Boolean
        Try
            _autoClose = autoClose
            _mdiParent = parentForm
            _progressBar = progressProvider
            _baseDirectory = baseDirectory
            _language = language
            _standalone = standalone
            Return Initialise()
        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw New EH.AppException(excep)
            End If
            Return False
        End Try
    End Function
    Private Function Initialise() As Boolean
        ' Rebuilt on every call, so after a Language change the years of the previous language are
        ' gone. A missing folder leaves the list empty and the function returns False.
        _years = New ArrayList
        If IO.Directory.Exists(Me.Deploy(Cn8Type.AllOfOneLanguage)) Then
            Dim files As String() = IO.Directory.GetFiles(Me.Deploy(Cn8Type.AllOfOneLanguage), "Cn8_*.xml")
            For n As Integer = 0 To files.Length - 1
                Dim filename As String = files(n)
                ' The year is read from characters 4 to 7 of the name without its extension. For
                ' example, "Cn8_2015.xml" gives "Cn8_2015", whose Substring(4, 4) is "2015", or
                ' 2015. The invariant culture keeps parsing independent of the user's locale.
                _years.Add(Convert.ToInt32(IO.Path.GetFileNameWithoutExtension(filename).Substring(4, 4), Globalization.CultureInfo.InvariantCulture()))
            Next
        End If
        XmlLoadSave.ConfigureLanguageFeatures(_language)
        ' Checks only that the file exists. Its content is read later by
        ' XmlLoadSave.LoadSelectedChapters.
        _chaptersSelected = IO.File.Exists(Me.Deploy(Cn8Type.SelectedChapters))
        If _years.Count > 0 Then
            ' Prefers the current calendar year, otherwise the last listed year. With no years,
            ' _year keeps its old value.
            If _years.Contains(DateTime.Now.Year) Then
                _year = DateTime.Now.Year
            Else
                _year = CInt(_years(_years.Count - 1))
            End If
            Return True
        Else
            Return False
        End If
    End Function
    Public Property Year() As Integer
        Get
            Return _year
        End Get
        Set(ByVal Value As Integer)
            ' Zero asks for the last listed year.
            If Value = 0 AndAlso _years.Count > 0 Then
                Value = CInt(_years(_years.Count - 1))
            End If
            ' Acts only when the year really changes. An unlisted value also falls back to the
            ' last listed year, so StartSelection compares the result afterwards to detect a miss.
            ' Disposing the dataset makes the next DataSource read load the new year's files.
            If _years.Count <> 0 AndAlso _year <> Value Then
                If _years.Contains(Value) Then
                    _year = Value
                Else
                    _year = CInt(_years(_years.Count - 1))
                End If
                If _dataSource IsNot Nothing Then
                    _dataSource.Dispose()
                    _dataSource = Nothing
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property Years() As ArrayList
        Get
            Return _years
        End Get
    End Property
    Public ReadOnly Property Standalone() As Boolean
        Get
            Return _standalone
        End Get
    End Property
    ''' <summary>
    ''' Builds paths from the current language and _year. The three folder or fixed-file kinds
    ''' return early without a year, and an unmatched kind keeps the empty prefix, giving
    ''' "_YYYY.xml".
    ''' </summary>
    Public Function Deploy(ByVal kind As Cn8Type) As String
        Dim prefix As String = String.Empty
        Select Case kind
            Case Cn8Type.Official
                prefix = "Off"
            Case Cn8Type.SelfExplanatory
                prefix = "Sex"
            Case Cn8Type.Text
                prefix = "Txt"
            Case Cn8Type.Full
                prefix = "Cn8"
            Case Cn8Type.Chapters
                prefix = "Chp"
            Case Cn8Type.AllOfOneLanguage
                Return IO.Path.Combine(_baseDirectory, String.Format(Globalization.CultureInfo.InvariantCulture(), "Cn8Data/{0}/", Culture.EU.ConvertLanguage(_language)))
            Case Cn8Type.AllOfAllLanguages
                Return IO.Path.Combine(_baseDirectory, "Cn8Data/")
            Case Cn8Type.SelectedChapters
                Return IO.Path.Combine(_baseDirectory, "Cn8Data/Chp.xml")
        End Select
        ' For example, Official with year 2015 gives "Cn8Data/<language>/Off_2015.xml". Year 0
        ' gives "Off_0000.xml".
        Return IO.Path.Combine(_baseDirectory, String.Format(Globalization.CultureInfo.InvariantCulture(), "Cn8Data/{0}/{1}_{2}.xml", Culture.EU.ConvertLanguage(_language), prefix, _year.ToString("0000", Globalization.CultureInfo.InvariantCulture())))
    End Function
    ''' <summary>
    ''' Created once and subscribed once to Selected. Dispose removes the same handler before
    ''' disposing it.
    ''' </summary>
    Private ReadOnly Property Actor() As CN8Actor
        Get
            If (_actor Is Nothing) Then
                _actor = New CN8Actor(Me)
                AddHandler _actor.Selected, AddressOf Me.OnSelected
            End If
            Return _actor
        End Get
    End Property
    Public ReadOnly Property ProgressBar() As Gui.Controls.ProgressBarProvider
        Get
            Return _progressBar
        End Get
    End Property
    Public Property Language() As Culture.EU.Language
        Get
            Return _language
        End Get
        Set(ByVal Value As Culture.EU.Language)
            _language = Value
            ' Language is assigned first so that Initialise scans the new language folder. Setting
            ' _year to 0 afterwards discards the year Initialise picked, so it stays 0 until Year
            ' is set or Show falls back to the last listed year.
            Initialise()
            _year = 0
            If _dataSource IsNot Nothing Then
                _dataSource.Dispose()
                _dataSource = Nothing
            End If
        End Set
    End Property
    Public ReadOnly Property MdiParent() As Form
        Get
            Return _mdiParent
        End Get
    End Property
    ''' <summary>
    ''' Creates the dataset even when no year is set, so DataSource returns empty tables rather than
    ''' Nothing. A failure to load the chapter selection only warns, and loading still goes on.
    ''' </summary>
    Private Sub GetRequiredData(ByVal view As ViewMode)
        Try
            If _dataSource Is Nothing Then
                _dataSource = New Cn8Data()
                _dataSource.Locale = System.Globalization.CultureInfo.InvariantCulture
            End If
            If _year = 0 Then Exit Sub
            Dim loadCn8 As New XmlLoadSave(_progressBar)
            loadCn8.Cn8Data = _dataSource
            If Not XmlLoadSave.LoadSelectedChapters() Then
                Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("Cn8ChapterNotLoaded"))
            End If

            'Only load the required data if it is more recent than the
            'official data (from which it is constructed).
            If Not IO.File.Exists(Me.Deploy(Cn8Type.Official)) OrElse IO.File.GetLastWriteTime(Me.Deploy(Cn8Type.Full)) > IO.File.GetLastWriteTime(Me.Deploy(Cn8Type.Official)) Then
                ' Reached when there is no official file or the full file is newer.
                ' RemoveAllCurrentlySplitData deletes the official files, so after a chapter
                ' change this branch runs for every language and year.
                loadCn8.LoadCn8Xml(Me.Deploy(Cn8Type.Full), Cn8Type.Full)
                loadCn8.FilterCn8()
            Else
                ' In this branch Keywords loads the self-explanatory file, and Texts loads only
                ' the text file below.
                If view = ViewMode.Official Then
                    loadCn8.LoadCn8Xml(Me.Deploy(Cn8Type.Official), Cn8Type.Official)
                Else
                    If view = ViewMode.SelfExplanatory Or view = ViewMode.Keywords Then
                        loadCn8.LoadCn8Xml(Me.Deploy(Cn8Type.SelfExplanatory), Cn8Type.SelfExplanatory)
                    End If
                End If
                'Text is independent of Official or Self-Explanoratory
                If _dataSource.Texts.Rows.Count = 0 Then
                    loadCn8.LoadCn8Xml(Me.Deploy(Cn8Type.Text), Cn8Type.Text)
                End If
            End If
            loadCn8 = Nothing
            If _progressBar IsNot Nothing Then _progressBar.Reset()
        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw New EH.AppException(excep)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' And binds tighter than Or, so each view is tested only against its own table being empty.
    ''' Because OrElse short-circuits, the tables are never read while the dataset is Nothing. A
    ''' table that stays empty after loading triggers another load on every read.
    ''' </summary>
    Default Public ReadOnly Property DataSource(ByVal view As ViewMode) As DataTable
        Get
            If _dataSource Is Nothing OrElse ( _
                view = ViewMode.Texts And _dataSource.Texts.Rows.Count = 0 Or _
                view = ViewMode.Official And _dataSource.OfficialText.Rows.Count = 0 Or _
                view = ViewMode.Keywords And _dataSource.Keywords.Rows.Count = 0 Or _
                view = ViewMode.SelfExplanatory And _dataSource.SelfExpText.Rows.Count = 0) Then
                GetRequiredData(view)
            End If
            ' Stays Nothing only if GetRequiredData failed before creating the dataset.
            If _dataSource Is Nothing Then Return Nothing
            Select Case view
                Case ViewMode.Official
                    Return _dataSource.OfficialText

                Case ViewMode.SelfExplanatory
                    Return _dataSource.SelfExpText

                Case ViewMode.Keywords
                    Return _dataSource.Keywords

                Case ViewMode.Texts
                    Return _dataSource.Texts

            End Select
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Caps the description at 140 characters.
    ''' </summary>
    Public Overloads Shared Function Description(ByVal code As String, ByVal year As Integer, ByVal quiet As Boolean) As String
        Return Description(code, year, quiet, False)
    End Function
    ''' <summary>
    ''' A code is padded and formatted before lookup. For example, "1234567" becomes "01234567" and
    ''' then "0123 45 67" for FindByCN8Code. Setting Instance.Year changes the year for the whole
    ''' browser and, when it differs, drops the loaded data.
    ''' </summary>
    Public Overloads Shared Function Description(ByVal code As String, ByVal year As Integer, ByVal quiet As Boolean, ByVal fullText As Boolean) As String

        Dim permitted As Integer = 140
        If fullText Then permitted = 9999

        'The CN8Browser does not show for a blank code.
        If code Is Nothing OrElse code.Length = 0 Then Return Nothing

        'Description vetoed if chapters have not been selected.
        If Not Instance._chaptersSelected Then
            If Not quiet Then
                Localisation.Message.ShowInformation("InstallChapters")
            End If
            Return Nothing
        End If

        If Not Instance.Years.Contains(year) Then Return Nothing
        Instance.Year = year
        Dim row As Schemas.Cn8Data.SelfExpTextRow = CType(Instance.DataSource(ViewMode.SelfExplanatory), Schemas.Cn8Data.SelfExpTextDataTable).FindByCN8Code(FormatCn8Code(code.PadLeft(8, "0"c)))
        If row IsNot Nothing Then
            Return Strings.Utility.Left(CStr(row.Description), permitted)
        Else
            ' Fallback when the self-explanatory table has no row: a localised caption keyed by
            ' the padded code. When no translation exists, " -- " is returned if the year or the
            ' goods code is unknown to the IDEP context, and Nothing otherwise.
            Dim retval As String = Localisation.ResourceManager.GetCaption(code.PadLeft(8, "0"c), "CnaDescription")
            If Localisation.ResourceManager.NoTranslation(retval) Then
                If IDEP.Context.OverallContext.YearContext(year) Is Nothing OrElse _
                  IDEP.Context.OverallContext.YearContext(year).CcCN8GoodsCodes(code) Is Nothing Then
                    Return " -- "
                Else
                    Return Nothing
                End If
            Else
                Return Strings.Utility.Left(retval, permitted)
            End If
        End If
    End Function
    ''' <summary>
    ''' The view must open before selection mode starts and before the filler is stored. If Show
    ''' fails, no callback is kept.
    ''' </summary>
    Public Shared Sub StartSelection(ByVal currentCode As String, ByVal year As Integer, ByVal filler As FillerMethod)
        Instance.Year = year
        If Instance.Year <> year Then
            Localisation.Message.ShowWarning("Cn8YearNotFound", year)
            Exit Sub
        End If
        If Instance.Show(ViewMode.SelfExplanatory) Then
            Instance.Actor.SelectionMode = True
            Instance.Actor.GotoCode(currentCode, True)
            Instance._filler = filler
        End If
    End Sub
    Public Shared Sub EndSelection(ByVal filler As FillerMethod)
        ' Delegate equality compares both the target and the method, so any delegate for the same
        ' method on the same object ends the selection.
        If filler IsNot Nothing AndAlso filler.Equals(Instance._filler) Then
            Instance._filler = Nothing
            Instance.Actor.SelectionMode = False
        End If
    End Sub
    Private Sub OnSelected(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The filler returns True to accept the code. A False result leaves selection mode on
            ' so that the user can pick again.
            If _filler IsNot Nothing AndAlso Actor.HasSelection AndAlso _filler.Invoke(Actor.SelectedCode) Then
                Actor.SelectionMode = False
                If _autoClose Then
                    Actor.View.Close()
                End If
            End If
        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw (New EH.AppException(excep))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns False when no years exist, when the year is not listed, or when chapters are still
    ''' missing. The view mode is set on the actor before these checks.
    ''' </summary>
    Private Function Show(ByVal mode As ViewMode) As Boolean
        Try
            If _years.Count = 0 Then Return False
            Actor.ViewMode = mode
            If Not _years.Contains(_year) Then
                ' A zero year is replaced by the last listed year, but this call still returns
                ' False, so the caller must call Show again.
                If _year = 0 Then
                    _year = CInt(_years(_years.Count - 1))
                Else
                    Localisation.Message.ShowWarning("Cn8YearNotFound", _year)
                End If
                Return False
            End If

            If Not ReportChapters(mode) Then Return False

            ' An existing CN8 form is reused without opening a second list.
            If ViewX.Manager.FormExists(Mnemonics.CN8Context) Then Return True

            Dim obj As New Views.List(Actor, _mdiParent)

            obj.Show()
            Actor.GotoCode(obj.Cn8Code, True)
            Return True
        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw New EH.AppException(excep)
            End If
            Return False
        End Try
    End Function
    Public Shared Function InvokeSelfExplanatoryText(ByVal sender As Object) As Boolean
        ' Returns True whether or not Show opened the view.
        Instance.Show(ViewMode.SelfExplanatory)
        Return True
    End Function
    Public Shared Function InvokeOfficialText(ByVal sender As Object) As Boolean
        Instance.Show(ViewMode.Official)
        ' A string sender is taken as a CN8 code to jump to once the official view is shown.
        If sender IsNot Nothing AndAlso TypeOf sender Is String Then
            Instance.Actor.GotoCode(sender.ToString, True)
        End If
        Return True
    End Function
    Public Shared Function InvokeKeywords(ByVal sender As Object) As Boolean

        'Forget the previously selected keyword, if any
        _selectedKeywordCode = Nothing

        Try
            If Not Instance.ReportChapters(ViewMode.Keywords) Then Return False
            '
            '  Load the key words and the self explanatory text into memory before displaying
            '
            If Instance.DataSource(ViewMode.Keywords).Rows.Count <> Nothing Then Exit Try
            If Instance.DataSource(ViewMode.SelfExplanatory) IsNot Nothing Then Exit Try
        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw New EH.AppException(excep)
            End If
        End Try

        Application.DoEvents()
        '
        '   Show the view.
        '   While the view is active store the selected keyword code in a private variable.
        '   In the OnRowEntered event handler of the CN8List_Out View we check
        '   whether we have a keyword code. If we have one we switch to the Self Explanatory text view.
        If sender IsNot Nothing Then
            ' The Keywords button skips opening the self-explanatory view. Any other non-null
            ' sender needs Show to succeed, while a null sender goes straight to Actor.Keywords.
            If Not (CBool(TypeOf sender Is Gui.Controls.FlatButton) AndAlso CStr(CType(sender, Gui.Controls.FlatButton).Name) = "btnKeyword") AndAlso Not Instance.Show(ViewMode.SelfExplanatory) Then
                Return False
            End If
        End If
        Return Instance.Actor.Keywords(sender)
    End Function
    Public Shared Function InvokeIntroText(ByVal sender As Object) As Boolean
        If Not Instance.ReportChapters(ViewMode.Texts) Then Return False
        Instance.Actor.ShowTexts(TextKind.Introductory)
        Return True
    End Function
    ''' <summary>
    ''' When chapters are missing, names the view that needs them and runs the selection dialog. It
    ''' returns True only when a choice is confirmed with OK.
    ''' </summary>
    Private Function ReportChapters(ByVal mode As ViewMode) As Boolean
        If _chaptersSelected Then Return True
        Dim modeName As String
        Select Case mode
            Case ViewMode.Official
                modeName = Localisation.ResourceManager.GetCaption("OfficialMode", "Literal")
            Case ViewMode.SelfExplanatory
                modeName = Localisation.ResourceManager.GetCaption("SelfExplanatoryMode", "Literal")
            Case ViewMode.Texts
                modeName = Localisation.ResourceManager.GetCaption("IntroText", "CN8")
            Case ViewMode.Keywords
                modeName = Localisation.ResourceManager.GetCaption("Keywords", "CN8")
            Case Else
                Debug.Assert(False, "ReportChapters", "Unexpected value for parameter 'mode'")
                modeName = String.Empty
        End Select

        Localisation.Message.ShowInformation("InstallChapters", modeName)
        Return SelectChapters()
    End Function
    Private Function SelectChapters() As Boolean
        Return SelectChapters(Nothing)
    End Function
    ''' <summary>
    ''' With no chapter given, the user picks in a dialog. Otherwise the first row whose column 2
    ''' ends with the given text has column 1 set to True, and OK is assumed. A Nothing chapter list
    ''' leaves the Try, and the function ends returning its default False.
    ''' </summary>
    Private Function SelectChapters(ByVal chapterToAdd As String) As Boolean

        Dim load As New XmlLoadSave(_progressBar)
        Dim table As DataTable = Nothing
        Dim selectDlg As Views.SelectChapters = Nothing

        Try

            table = load.LoadLangAndYearDependentChapterList() 'Year filter removed to provide Text view on all chapter available on the CDs
            If table Is Nothing Then Exit Try

            Dim result As DialogResult
            If chapterToAdd Is Nothing Then
                selectDlg = New Views.SelectChapters
                selectDlg.SectionsAndChapters = table
                result = selectDlg.ShowDialog(_mdiParent)
                Application.DoEvents()
            Else
                Dim row As DataRow = Nothing
                For Each r As DataRow In table.Rows
                    ' EndsWith compares suffixes, so "07" matches any value ending in "07".
                    If r.Item(2).ToString.EndsWith(chapterToAdd) Then
                        row = r
                        Exit For
                    End If
                Next
                If row Is Nothing Then
                    result = DialogResult.Cancel
                Else
                    result = DialogResult.OK
                    row.Item(1) = True
                End If
            End If

            If result = DialogResult.OK Then
                ' Closes any open view through its cancel button before its data is replaced.
                If Actor.View IsNot Nothing Then
                    Actor.View.CancelButton.PerformClick()
                End If

                XmlLoadSave.SaveChapters(table, Cn8Type.SelectedChapters)

                'Data must exist from a previous read of the CDs
                'The restart from Cn8 file is then done.
                'Remove all existing splitted data (off, Sex, Txt, Cn8) in all languages
                RemoveAllCurrentlySplitData()
                'Reload data a first time
                _dataSource = New Cn8Data
                load.Cn8Data = _dataSource
                load.LoadCn8Xml(Me.Deploy(Cn8Type.Full), Cn8Type.Full)
                load.FilterCn8()
                _chaptersSelected = True
                UpdateLineDetails()
            End If
            Return result = DialogResult.OK


        Catch excep As Exception
            EH.Handler.Report(excep)
            If EH.Handler.IsCritical(excep) Then
                Throw New EH.AppException(excep)
            End If
            Return False
        Finally
            If table IsNot Nothing Then
                table.Dispose()
                table = Nothing
            End If
            If selectDlg IsNot Nothing Then
                selectDlg.Dispose()
                selectDlg = Nothing
            End If

            load = Nothing
            _progressBar.Reset()
        End Try
    End Function
    ''' <summary>
    ''' Acts only when the active control is a line-details or goods-code view with a blank
    ''' description and a valid, visible, tab-stop code field. It writes an empty string and then
    ''' the original value back into the code field, so the code is assigned again.
    ''' </summary>
    Private Sub UpdateLineDetails()
        If MdiParent.ActiveControl IsNot Nothing Then
            Dim goodsCodeEntry As EntryControls.AnyEntry = Nothing
            Dim goodsDescriptionEntry As EntryControls.AnyEntry = Nothing
            If TypeOf MdiParent.ActiveControl Is IDEP.Views.LineDetails Then
                goodsCodeEntry = CType(MdiParent.ActiveControl, IDEP.Views.LineDetails).fldGoodsCode
                goodsDescriptionEntry = CType(MdiParent.ActiveControl, IDEP.Views.LineDetails).fldGoodsDescription
            ElseIf TypeOf MdiParent.ActiveControl Is IDEP.Views.GoodsCodeDetails Then
                goodsCodeEntry = CType(MdiParent.ActiveControl, IDEP.Views.GoodsCodeDetails).fldCN8Code
                goodsDescriptionEntry = CType(MdiParent.ActiveControl, IDEP.Views.GoodsCodeDetails).fldGoodsDescription
            End If
            If goodsDescriptionEntry Is Nothing OrElse goodsCodeEntry Is Nothing OrElse goodsDescriptionEntry.Field Is Nothing OrElse goodsCodeEntry.Field Is Nothing Then Exit Sub

            If goodsDescriptionEntry.Field.AnyValue Is Nothing OrElse goodsDescriptionEntry.Field.AnyValue Is String.Empty Then
                If goodsCodeEntry.Field.IsValid AndAlso goodsCodeEntry.Visible AndAlso goodsCodeEntry.TabStop Then
                    Dim goodsCode As Object = goodsCodeEntry.Field.AnyValue
                    goodsCodeEntry.Field.AnyValue = String.Empty
                    goodsCodeEntry.Field.AnyValue = goodsCode
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes the Off_, Sex_ and Txt_ files in every language folder. The Cn8_ files stay, because
    ''' SelectChapters reloads from the full file right after this call.
    ''' </summary>
    Private Sub RemoveAllCurrentlySplitData()
        For Each s As String In IO.Directory.GetDirectories(Me.Deploy(Cn8Type.AllOfAllLanguages))
            FileSystem.Utility.DeleteFiles(IO.Path.Combine(s, "Off_*.xml"))
            FileSystem.Utility.DeleteFiles(IO.Path.Combine(s, "Sex_*.xml"))
            FileSystem.Utility.DeleteFiles(IO.Path.Combine(s, "Txt_*.xml"))
        Next
    End Sub
    Public Shared Function InvokeAddChapter(ByVal chapter As String) As Boolean
        Return Instance.SelectChapters(chapter)
    End Function
    Public Shared Function InvokeSelectChapters(ByVal sender As Object) As Boolean
        Return Instance.SelectChapters()
    End Function
    ''' <summary>
    ''' Clears the selection below index, then walks up to row 0. Each non-"other" row lowers the
    ''' kept level by one, so only one ancestor per level stays selected. For example, with levels
    ''' 0,1,2,2,2 and index 4 not "other", rows 4, 1 and 0 are selected. If row 4 is "other", rows 3
    ''' and 2 at its level are kept as well.
    ''' </summary>
    Public Sub MinimalHierarchy(ByVal index As Integer)
        Dim dropping As Boolean
        Dim hierarchyLevel As Integer

        For n As Integer = _dataSource.OfficialText.Rows.Count - 1 To index + 1 Step -1
            _dataSource.OfficialText(n).Selected = False
        Next

        hierarchyLevel = _dataSource.OfficialText(index).HierarchyLevel
        Do While index >= 0
            With _dataSource.OfficialText(index)
                If .HierarchyLevel = hierarchyLevel And dropping Then
                    .Selected = True

                ElseIf .HierarchyLevel <= hierarchyLevel Then
                    .Selected = True

                    If .IsOther Then
                        dropping = True
                        hierarchyLevel = .HierarchyLevel
                    Else
                        dropping = False
                        hierarchyLevel = .HierarchyLevel - 1
                    End If

                Else
                    .Selected = False
                End If
            End With

            index -= 1
        Loop
    End Sub
    ''' <summary>
    ''' Selects only the level 0 rows. It writes only the rows whose flag differs, so rows that are
    ''' already right are left untouched.
    ''' </summary>
    Public Sub EnableHierarchicalSearch()

        For Each r As Cn8Data.OfficialTextRow In _dataSource.OfficialText
            If r.Selected <> (r.HierarchyLevel = 0) Then
                r.Selected = (r.HierarchyLevel = 0)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Index starts at 0 and passes forward untouched until the row with offKey is found. It then
    ''' selects the rows at the requested level, selects the rows at a lower level and lowers the
    ''' bound to theirs, and deselects deeper rows. At the end of the table it walks back from the
    ''' start row with the level reset. If offKey is absent, index becomes -1 and nothing changes.
    ''' </summary>
    Public Sub ConstructHierarchy(ByVal offKey As Decimal, ByVal requestedHierarchyLevel As Integer)
        Dim hierarchyLevel As Integer = requestedHierarchyLevel
        Dim dataSourceCount As Integer = _dataSource.OfficialText.Count
        Dim startIndex As Integer = -1
        Dim index As Integer
        Dim step_ As Integer = 1

        Do While index >= 0
            With _dataSource.OfficialText(index)
                If startIndex < 0 Then
                    If .OffKey = offKey Then startIndex = index
                ElseIf .HierarchyLevel = hierarchyLevel Then
                    If Not .Selected Then .Selected = True
                    'Leave the hierarchyLevel unchanged to catch the next item at the same level
                ElseIf .HierarchyLevel < hierarchyLevel Then
                    If Not .Selected Then .Selected = True
                    hierarchyLevel = .HierarchyLevel
                ElseIf .Selected Then
                    .Selected = False
                End If
            End With
            index += step_
            If index = dataSourceCount Then
                step_ = -1
                index = startIndex
                hierarchyLevel = requestedHierarchyLevel
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Scans every footnote-code row and appends each matching literal followed by a newline. With
    ''' no match it returns an empty string.
    ''' </summary>
    Public Function GetFootnote(ByVal offKey As Decimal) As String

        Dim l As New System.Text.StringBuilder

        For Each r As Cn8Data.FootNoteCodesRow In _dataSource.FootNoteCodes
            If r.OffKey = offKey Then
                l.Append(_dataSource.FootNoteLiterals.FindByKey(r.RefLiteral).Text)
                l.Append(Environment.NewLine)
            End If
        Next

        Return l.ToString
    End Function
    Public Function GetChapterText(ByVal key As Decimal) As String
        Dim row As Cn8Data.TextsRow = _dataSource.Texts.FindByOffKey(key)
        If row Is Nothing Then Return Nothing
        Return row.Text
    End Function
    ''' <summary>
    ''' Removes only spaces, so "0123 45 67" becomes "01234567".
    ''' </summary>
    Public Shared Function NormaliseCn8Code(ByVal code As String) As String
        If code Is Nothing Then Return Nothing
        Return code.Replace(" ", "")
    End Function
    ''' <summary>
    ''' Splits the code as 4, 2 and 2 characters. "01234567" gives "0123 45 67", while a shorter
    ''' code is padded and then trimmed, so "012345" gives "0123 45". Characters past the eighth are
    ''' dropped.
    ''' </summary>
    Public Shared Function FormatCn8Code(ByVal code As String) As String
        If code Is Nothing Then Return Nothing
        If code.Length <> 8 Then code = code.PadRight(8)
        Return (code.Substring(0, 4) & " " & code.Substring(4, 2) & " " & code.Substring(6, 2)).TrimEnd
    End Function
    ''' <summary>
    ''' Removes the Selected handler before disposing the actor. It clears _singleton so the next
    ''' Instance read builds a new browser, while the shared AutoClose and SelectedKeywordCode
    ''' values remain.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If _actor IsNot Nothing Then
                RemoveHandler _actor.Selected, AddressOf Me.OnSelected
                _actor.Dispose()
                _actor = Nothing
            End If
            If _dataSource IsNot Nothing Then
                _dataSource.Dispose()
                _dataSource = Nothing
            End If
            _mdiParent = Nothing

            _singleton = Nothing
            _filler = Nothing
            _progressBar = Nothing
            If _years IsNot Nothing Then
                _years.Clear()
                _years = Nothing
            End If
        End If

    End Sub
#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Returns True to accept the code, after which OnSelected ends selection mode.
    ''' </summary>
    Public Delegate Function FillerMethod(ByVal code As String) As Boolean
End Class

End Namespace
