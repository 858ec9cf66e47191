' Collects import settings through a validated field set, lets the user either pick a local file
' or download a URL into a temporary file, and then runs the import on a background thread. The
' typed constructor builds the field set and binds it to the controls. The field set's Evaluated
' event enables or disables OK, and Load lays out the panel and wires the browse button. OnOkClick
' copies the fields into the handler's import definition and starts the import through a
' delegate's BeginInvoke. The completion callback marshals back to the UI thread to report the
' result, refresh caches, release the multi-PSI lock and close the dialog. ImportHandler must be
' assigned before the form loads, and periodic cache refresh stays suspended from Load until
' Closed.
Imports Caching
Imports FileSystem
Imports Gui
Imports Localisation
Imports MenuHandling
Imports Validation

Namespace IDEP.Views
    Public Class ImportDetails

        ''' <summary>
        ''' Its Evaluated event drives the OK button's enabled state.
        ''' </summary>
        Private WithEvents myFieldSet As FieldSets.ImportRecord

        ''' <summary>
        ''' PSI that was current before a multi-PSI import switched away, restored by
        ''' SwitchBackToActivePsi.
        ''' </summary>
        Dim _activePsi As String
        ''' <summary>
        ''' True from the start of the import until completion cleanup; OnCancelClick uses it to
        ''' decide whether the dialog may close yet.
        ''' </summary>
        Dim _busy As Boolean
        Dim _importHandler As Import.Manager
        ''' <summary>
        ''' Fixed at construction from the import type and consulted again on OK, in the catch block
        ''' and on completion.
        ''' </summary>
        Dim _multiPsiMode As Boolean
        ''' <summary>
        ''' Created on the first download and reused for later downloads from the same dialog.
        ''' </summary>
        Dim _logger As Inet.Logger
        Dim _connector As Inet.Connector
        ''' <summary>
        ''' Records whether the browse button currently shows the download image; True makes a click
        ''' download the URL instead of opening a file prompt.
        ''' </summary>
        Dim _canDownload As Boolean
        ''' <summary>
        ''' Path of the downloaded copy; deleted after the import and again when the form closes.
        ''' </summary>
        Dim _tempFile As String

        ''' <summary>
        ''' Leaves myFieldSet and _progressBar unset, and the handlers below use both; only the
        ''' typed constructor creates them.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal importType As CacheObjects.ImportType)
            MyBase.New()
            InitializeComponent()
            ' Context name used for caption lookups such as "SpecifyPath" in the browse prompt.
            AssignContextName("Import")
            myFieldSet = New FieldSets.ImportRecord(importType)
            ConnectControls(myFieldSet)
            prgBar.ProgressBarColor = Colours.BackgroundColor(Colours.ColorIndex.Correct)
            ' Both download and import progress are reported through this provider wrapping
            ' prgBar.
            _progressBar = New Gui.Controls.ProgressBarProvider(prgBar)
            _multiPsiMode = (importType = CacheObjects.ImportType.MultiPsi)
        End Sub

        ''' <summary>
        ''' Load sets this handler's Progress callback, so it must be assigned before the form is
        ''' shown.
        ''' </summary>
        Public Property ImportHandler() As Import.Manager
            Get
                Return (_importHandler)
            End Get
            Set(ByVal value As Import.Manager)
                _importHandler = value
            End Set
        End Property

        Protected Overrides Sub OnUpdateView()
            ' Full re-evaluation raises Evaluated, which re-syncs the OK button.
            myFieldSet.EvaluateAll(True)
        End Sub

        Private Sub ConnectControls(ByVal record As FieldSets.ImportRecord)
            ' A Nothing record leaves every control unbound.
            If (Not record Is Nothing) Then
                With record
                    Validation.Utility.ConnectControl(.ImportName, fldImportName)
                    fldImportName.AssignShowFields(CacheColumn.Description, CacheColumn.Extra)
                    Validation.Utility.ConnectControl(.PathName, fldPathName)
                    Validation.Utility.ConnectControl(.TableName, fldTableName)
                    ' Passes a one-element array holding the default CacheColumn value.
                    fldTableName.AssignShowFields(New CacheColumn(0) {})
                    Validation.Utility.ConnectControl(.Psi, fldPsi)
                    Validation.Utility.ConnectControl(.ReturnPeriod, fldReturnPeriod)
                    Validation.Utility.ConnectControl(.ReturnFlow, fldReturnFlow)
                    fldReturnFlow.AssignAlternateShowFields()
                    Validation.Utility.ConnectControl(.PeriodFormat, fldPeriodFormat)
                    Validation.Utility.ConnectControl(.FlowFormat, fldFlowFormat)
                    Utility.ConnectF2Handler(fldImportName)
                    ' Evaluating after all bindings exist gives OK its initial state from the
                    ' loaded values.
                    .EvaluateAll(True)
                End With
            End If
        End Sub

        Private Sub ImportDetails_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            LayoutManager.AlignCaptions(PanelContents)
            ' Import progress goes to the same bar as download progress.
            _importHandler.Progress = New Import.Progress(AddressOf _progressBar.ShowInterrupted)

            LayoutManager.LayoutContainer(PanelContents)
            ' The format fields take the same slots as the period and flow fields, so each pair
            ' shares one position on screen.
            fldPeriodFormat.Location = fldReturnPeriod.Location
            fldFlowFormat.Location = fldReturnFlow.Location

            ' The progress bar goes below the last row used by the mode: the flow format row for
            ' multi-PSI, otherwise the table name row.
            If (myFieldSet.ImportType = CacheObjects.ImportType.MultiPsi) Then
                LayoutManager.Position(prgBar, fldFlowFormat, LayoutManager.AttachPosition.Below)
            Else
                LayoutManager.Position(prgBar, fldTableName, LayoutManager.AttachPosition.Below)
            End If

            LayoutManager.ShrinkToFit(PanelContents)

            ShrinkToFit(False, False)
            ' Reset to False in ImportDetails_Closed.
            CacheManager.SuspendPeriodicRefresh = True

            ' F2 in the path field runs the same handler as clicking the browse button.
            Utility.ConnectF2Handler(fldPathName, btnBrowse, AddressOf btnBrowse_Click)

            If (_canDownload) Then
                btnBrowse.SetImage(MenuHandler.GetImage(ImageIndex.Download))
            Else
                btnBrowse.SetImage(MenuHandler.GetImage(ImageIndex.PickPath))
            End If
        End Sub

        Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
            ' OK stays disabled while any field is invalid.
            OkButton.Enabled = isValid
        End Sub

        Private Shared Function IsUrl(ByVal value As String) As Boolean
            If ((value Is Nothing) OrElse (value.Length = 0)) Then
                Return (False)
            End If

            Dim valueLowered As String = value.ToLower(Globalization.CultureInfo.InvariantCulture)
            Return (valueLowered.StartsWith("http://") Or valueLowered.StartsWith("ftp://"))
        End Function

        ''' <summary>
        ''' Changes the button only when the path's URL-ness disagrees with _canDownload, so
        ''' repeated updates with the same kind of path do nothing.
        ''' </summary>
        Private Sub ToggleImage()
            Dim indexToUse As ImageIndex

            If (IsUrl(myFieldSet.PathName.Value)) Then
                indexToUse = ImageIndex.Download
                If (_canDownload) Then
                    Exit Sub
                End If
            Else
                indexToUse = ImageIndex.PickPath
                If (Not _canDownload) Then
                    Exit Sub
                End If
            End If

            _canDownload = (indexToUse = ImageIndex.Download)
            btnBrowse.SetImage(MenuHandler.GetImage(indexToUse))
        End Sub

        Private Sub fldPathName_Updated() Handles fldPathName.Updated
            btnBrowse.Visible = fldPathName.Visible
            If myFieldSet.PathName.Visible Then
                ToggleImage()
            End If
            ' Clears the green or red colour left by an earlier download once the path changes.
            btnBrowse.BackColor = SystemColors.Control
        End Sub

        Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            If (_canDownload) Then
                ' Logger and connector are created lazily on the first download only.
                If (_logger Is Nothing) Then
                    _logger = New Inet.Logger(Deployment.Deploy("Inet.txt"))
                End If

                If _connector Is Nothing Then
                    _connector = New Inet.Connector(_logger, IDEP.Settings.Preferences.ProxyConfiguration)
                End If

                ' Replaced on each click so download progress drives the shared bar.
                _connector.ProgressCallback = New Inet.Progress(AddressOf _progressBar.ShowInterrupted)

                Dim urlToDownload As String = myFieldSet.PathName.Value
                ' The temp file keeps the URL's extension, for example ".csv" for ".../data.csv".
                _tempFile = FileSystem.Utility.GetTempFileName(IO.Path.GetExtension(urlToDownload))

                _progressBar.Reset()
                prgBar.Visible = True
                Cursor = Cursors.WaitCursor

                ' On success the field set receives the local copy; on failure the temp file is
                ' removed and the button turns red.
                If _connector.DownloadFile(urlToDownload, _tempFile, True) Then
                    myFieldSet.DownloadedFile.Value = _tempFile
                    btnBrowse.BackColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
                Else
                    Localisation.Message.ShowWarning("FileDoesNotExist", urlToDownload)
                    FileSystem.Utility.DeleteFile(_tempFile)
                    btnBrowse.BackColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid)
                End If

                Cursor = Cursors.Default
                _progressBar.Reset()
                ' The download path never opens the file prompt.
                Exit Sub
            End If

            Dim field As TextField = myFieldSet.PathName
            Dim captionToUse As String = ResourceManager.GetCaption("SpecifyPath", ContextName)
            Dim filter As String
            Dim initialDir As String

            ' Filters are cleared before and after the prompt so additions made here do not leak
            ' into other prompts.
            Prompt.ResetFilter()
            filter = Nothing

            ' Default extension comes from the delimiter: none gives "sdf", tab gives "txt", any
            ' other gives "csv".
            If (myFieldSet.CurDefinition.FileType = FileType.Text) Then
                Select Case myFieldSet.CurDefinition.Delimiter
                    Case String.Empty
                        filter = "sdf"

                    Case vbTab
                        filter = "txt"

                    Case Else
                        filter = "csv"
                End Select

                ' Tokens in the import name override the delimiter choice, case-sensitively; the
                ' last matching token wins, so a name containing both "CSV" and "SDV" ends with
                ' "sdv".
                For Each possibleFilter As String In New String() {"SDF", "CSV", "ITX", "SDV"}
                    If (myFieldSet.ImportName.Value.IndexOf(possibleFilter) >= 0) Then
                        filter = possibleFilter.ToLower(Globalization.CultureInfo.InvariantCulture)

                        If (IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.BE) Then
                            If possibleFilter = "ITX" OrElse possibleFilter = "SDV" Then
                                Prompt.AddFilter(possibleFilter)
                            End If
                        End If
                    End If
                Next

                ' For BE, an "XML" token in the name overrides every earlier choice.
                If (IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.BE) Then
                    If myFieldSet.ImportName.Value.IndexOf("XML") >= 0 Then
                        filter = "xml"
                        Prompt.AddFilter("XML")
                    End If
                End If
            End If

            initialDir = field.Value

            With New IDEP.Settings.Preferences
                ' An empty path falls back to the MRU folder plus a backslash. A default extension
                ' then adds a pattern, e.g. MRU "C:\In" with "csv" gives "C:\In\*.csv", and it
                ' replaces the filter.
                If (initialDir = String.Empty) Then
                    initialDir = .MruImportPath
                    If (Not initialDir Is Nothing) Then
                        initialDir = initialDir & "\"
                    End If

                    If (myFieldSet.DefaultExtension <> String.Empty) Then
                        initialDir = initialDir & "*." & myFieldSet.DefaultExtension
                        filter = myFieldSet.DefaultExtension
                    End If
                End If

                Dim fileName As String = Prompt.GetFile(initialDir, captionToUse, myFieldSet.CurDefinition.FileType, False, filter)
                If (Not fileName Is Nothing) Then
                    field.Value = fileName
                    ' The MRU folder is updated only when the chosen name differs from the
                    ' starting value.
                    If (Not fileName = initialDir) Then
                        .MruImportPath = IO.Path.GetDirectoryName(fileName)
                    End If
                End If
            End With

            Prompt.ResetFilter()
        End Sub

        Protected Overrides Sub OnOkClick()
            ' Kept False so the dialog stays open while the import runs; completion or failure
            ' sets it back.
            MayClose = False

            If (_multiPsiMode) Then
                'Switch the current psi and lock the multipsi import; then continue.
                _activePsi = Context.PsiContext.CurrentId
                ' Switching with Nothing must succeed before the lock is taken; if it fails,
                ' nothing else has changed.
                If (Not Main.MainWindow.SwitchPsi(Nothing)) Then
                    MayClose = True
                    Exit Sub
                End If
                ' If the lock is unavailable, the earlier PSI switch is undone before giving up.
                If (Not Operations.Support.AcquireLock("MultiPsiImport")) Then
                    SwitchBackToActivePsi()
                    MayClose = True
                    Exit Sub
                End If
            End If

            _progressBar.Reset()
            Cursor = Cursors.WaitCursor
            prgBar.Visible = True

            ' A fresh definition is filled from the fields, so nothing from a previous run carries
            ' over.
            _importHandler.ImportDefinition = New CacheObjects.ImportDefinitionCacheObject(Nothing)
            myFieldSet.SaveData(_importHandler.ImportDefinition)

            _importHandler.CcFieldOrder = myFieldSet.CcFieldOrder

            ' Inputs stay disabled until the dialog closes or the catch block restores them.
            PanelContents.Enabled = False
            OkButton.Enabled = False
            ' Lets the catch block resume the grid only if this method suspended it.
            Dim gridSuspended As Boolean = False

            Try
                _importHandler.Logger = New Import.ImportLogger(_importHandler.ImportDefinition, myFieldSet.PathName.Value)
                _busy = True

                If (_multiPsiMode) Then
                    _thread = New Threading.ThreadStart(AddressOf _importHandler.MultiPsiImport)
                    ' BeginInvoke runs the import on a thread-pool thread and calls
                    ' AfterImport(ar) there when it finishes.
                    _thread.BeginInvoke(AddressOf AfterImport, Nothing)
                Else
                    ' Only single-PSI imports suspend the connected grid; completion resumes it
                    ' whenever a grid is connected.
                    If (Not (_importHandler.ConnectedGrid Is Nothing)) Then
                        _importHandler.ConnectedGrid.SuspendUpdating()
                        gridSuspended = True
                    End If

                    _thread = New Threading.ThreadStart(AddressOf _importHandler.Import)
                    _thread.BeginInvoke(AddressOf AfterImport, Nothing)
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If

                ' Restores the state set up above so the user can correct the input and retry.
                MayClose = True
                _busy = False
                _progressBar.Reset()
                Cursor = Cursors.Default
                PanelContents.Enabled = True
                OkButton.Enabled = True
                If (gridSuspended) Then
                    _importHandler.ConnectedGrid.ResumeUpdating()
                End If
                If (_multiPsiMode) Then
                    SwitchBackToActivePsi()
                    FileSystem.LockManager.ReleaseLock("MultiPsiImport")
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the worker thread after the import ends, whether it succeeded or threw.
        ''' </summary>
        Private Sub AfterImport(ByVal ar As IAsyncResult)
            Dim cleanupReached As Boolean = False
            Try
                If Not (_thread Is Nothing) Then
                    ' EndInvoke rethrows any exception the import raised. It is reported in the
                    ' Catch below, and in that case the UI cleanup in AfterImport() is run from
                    ' there.
                    _thread.EndInvoke(ar)
                End If
                ' Set before cleanup so that an exception thrown by cleanup itself does not
                ' trigger a second cleanup in the Catch.
                cleanupReached = True
                AfterImport()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If (Not cleanupReached) Then
                    AfterImport()
                End If
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Switches back to the PSI that was current before the multi-PSI import, with warnings
        ''' suppressed for that switch only.
        ''' </summary>
        Private Sub SwitchBackToActivePsi()
            Main.MainWindow.SuppressWarnings = True
            Main.MainWindow.SwitchPsi(_activePsi)
            Main.MainWindow.SuppressWarnings = False
        End Sub

        Private Sub AfterImport()
            If Me.InvokeRequired Then
                ' Re-enters through Invoke so all control and form access happens on the UI
                ' thread.
                Me.Invoke(New AfterImportCallback(AddressOf AfterImport))
                Exit Sub
            End If

            Try
                _busy = False
                MayClose = True
                _progressBar.Reset()
                Cursor = Cursors.Default
                ' NoData ends the handler with a warning and no log; otherwise LogAndQuit writes
                ' the log using this form.
                If (_importHandler.NoData) Then
                    _importHandler.Quit()
                    Localisation.Message.ShowWarning("NoInformation", ResourceManager.GetCaption("Import"))
                Else
                    _importHandler.LogAndQuit(Me)
                End If

                ' Cache refresh depends on the import type: per-PSI caches for combined and
                ' multi-PSI imports, overall caches for exchange rates.
                Select Case _importHandler.ImportDefinition.ImportType
                    Case CacheObjects.ImportType.Combined, CacheObjects.ImportType.MultiPsi
                        Context.PsiContext.RefreshCaches()

                    Case CacheObjects.ImportType.ExchangeRate
                        Context.OverallContext.RefreshCaches()
                End Select

                If _importHandler.Success Then
                    If _importHandler.ImportDefinition.ImportType = CacheObjects.ImportType.Line OrElse
                       _importHandler.ImportDefinition.ImportType = CacheObjects.ImportType.Ets Then

                        ' DirectCast requires the handler's field set to be a LineRecord for line
                        ' and ETS imports.
                        Dim lineFieldSet As FieldSets.LineRecord = DirectCast(_importHandler.FieldSet, FieldSets.LineRecord)
                        lineFieldSet.HeaderContext.LineCount = lineFieldSet.LineNumber
                    End If
                    DialogResult = System.Windows.Forms.DialogResult.OK
                Else
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                End If

                ' Mirrors the OK setup: the previous PSI is restored and the lock released.
                If (_multiPsiMode) Then
                    SwitchBackToActivePsi()
                    FileSystem.LockManager.ReleaseLock("MultiPsiImport")
                End If

                ' The temp file is also deleted in ImportDetails_Closed.
                FileSystem.Utility.DeleteFile(_tempFile)

                If (Not _importHandler.ConnectedGrid Is Nothing) Then
                    _importHandler.ConnectedGrid.ResumeUpdating()
                End If

                Me.Close()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            Finally
                ' Runs even after a reported error, so the dialog can always be closed afterwards.
                MayClose = True
            End Try
        End Sub

        ''' <summary>
        ''' Signature matches the parameterless AfterImport so it can be passed to Invoke.
        ''' </summary>
        Private Delegate Sub AfterImportCallback()

        Private Sub ImportDetails_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
            FileSystem.Utility.DeleteFile(_tempFile)
            CacheManager.SuspendPeriodicRefresh = False
        End Sub

        ''' <summary>
        ''' Cancellation is always requested; while the import runs the dialog stays open and the
        ''' bar is marked interrupted, and completion then closes it.
        ''' </summary>
        Protected Overrides Sub OnCancelClick()
            _importHandler.CancelImport()

            If _busy Then
                MayClose = False
                _progressBar.Interrupted = True
            Else
                MayClose = True
            End If

            MyBase.OnCancelClick()
        End Sub

        Private _progressBar As Gui.Controls.ProgressBarProvider
        ''' <summary>
        ''' Kept so EndInvoke is called on the same delegate that called BeginInvoke.
        ''' </summary>
        Private _thread As Threading.ThreadStart

    End Class
End Namespace
