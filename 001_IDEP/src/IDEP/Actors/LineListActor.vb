' Shows the lines of one return in an editable or read-only grid, in one of three forms picked by
' the constructor: plain return lines, aggregated lines (consult only), or the plain lines that
' belong to one aggregated line number. The constructor sets the table and sort field, and
' ConfigureDataSource and CreateColumnStyles turn them into the selection SQL and the grid
' columns. OnInitialise builds the menu, and OnUpdate enables its items and sets the window title.
' The menu handlers copy, import, delete, filter erroneous lines and show totals, and they share
' one HeaderContext. After each change they recompute the header's line count, totals and
' correctness, then save it along with the parent list actor.
Imports Actor = ActorX.ListActor
Imports ImageIndex = MenuHandling.ImageIndex
Imports System.Globalization.CultureInfo
Imports IDEP.FieldSets
Imports IDEP.Context
Imports IDEP.Extensions
Imports IDEP.Types
Imports IDEP.Operations
Imports Jalvedor.Database
Imports IDEP.CacheObjects
Imports Jalvedor

Namespace IDEP.Actors

    Public Class LineListActor
        Inherits Actor

        ''' <summary>
        ''' The FROM table of the selection and the name of the column-style table; when it equals
        ''' IdBase, CreateColumnStyles hides the AggregatedLineNumber column.
        ''' </summary>
        Private _TABLENAME As String      ' via constructors: "ReturnLines" or "AggregatedLines"
        ''' <summary>
        ''' Sort key of the selection, prompt field, first column in the fixed layout and the field
        ''' counted in Totals; ShowDetails reads a selected line's number from it.
        ''' </summary>
        Private _ORDERFIELD As String     ' via constructors: "LineNumber" or "AggregatedLineNumber"

        ''' <summary>
        ''' Serves as the actor id base, the plain-lines table name and the table name given to the
        ''' copy adapter.
        ''' </summary>
        Public Const IdBase As String = "ReturnLines"
        Private _psiContext As PsiContext
        Private _headerContext As HeaderContext

        ''' <summary>
        ''' True only through the aggregated-lines constructor; it hides DeclarantReference for
        ''' non-ETS categories, changes the menu and negates the return number in detail window ids.
        ''' </summary>
        Private _aggregated As Boolean
        ''' <summary>
        ''' Non-zero only through the third constructor; zero means the whole return is listed,
        ''' non-zero restricts the selection to that aggregated line and is appended to the title.
        ''' </summary>
        Private _aggregatedLineNumber As Integer

        ''' <summary>
        ''' Toggled by ErroneousLines; while True the adapter keeps only rows with IsValid = 0, and
        ''' DeleteAllAndSave deletes only invalid lines.
        ''' </summary>
        Private _errorMode As Boolean
        ''' <summary>
        ''' Built once on Initialising and reused on each later update, which may append the
        ''' erroneous-lines caption.
        ''' </summary>
        Private _title As String

        ''' <summary>
        ''' Non-Nothing only while DeleteFromList runs; Save then skips per-line header updates and
        ''' ignores these rows when looking for invalid lines.
        ''' </summary>
        Private _rowsToDelete As ArrayList

        ''' <summary>
        ''' Editable list of ReturnLines ordered by LineNumber, with its own HeaderContext built
        ''' from the psi context.
        ''' </summary>
        Public Sub New(ByVal psiContext As PsiContext, ByVal editable As Boolean) ' normal case

            MyBase.New(IdBase, "Psi", editable)

            _psiContext = psiContext
            _headerContext = New HeaderContext(psiContext)

            _TABLENAME = IdBase
            _ORDERFIELD = "LineNumber"
            PromptFieldName = _ORDERFIELD

            IconImage = ImageIndex.LineList
        End Sub

        ''' <summary>
        ''' Always read-only: Mode is forced to Consult, so OnInitialise adds only the Consult,
        ''' ViewHeader and DetailedLines entries plus Print and Refresh.
        ''' </summary>
        Public Sub New(ByVal psiContext As PsiContext) 'aggregated lines 

            MyBase.New("AggregatedLines", "Psi", False)

            _aggregated = True
            _psiContext = psiContext
            _headerContext = New HeaderContext(psiContext)

            _ORDERFIELD = "AggregatedLineNumber"
            _TABLENAME = "AggregatedLines"
            PromptFieldName = _ORDERFIELD
            Mode = ActorX.Mode.Consult

            IconImage = ImageIndex.LineList
        End Sub

        ''' <summary>
        ''' Used by DetailedLines: reuses the parent's HeaderContext instead of creating one, and
        ''' fields are set only when hc is given.
        ''' </summary>
        Public Sub New(ByVal hc As HeaderContext, ByVal aggregatedLineNumber As Integer)

            MyBase.New(IdBase, "Psi", False)
            'editable=false in this case

            If Not hc Is Nothing Then

                _psiContext = hc.PsiContext
                _headerContext = hc
                _TABLENAME = IdBase
                _ORDERFIELD = "LineNumber"
                PromptFieldName = _ORDERFIELD

                _aggregatedLineNumber = aggregatedLineNumber
                IconImage = ImageIndex.LineList

            End If
        End Sub

        ''' <summary>
        ''' Only clears the references; the header context is not disposed here, and in the third
        ''' constructor it is the caller's object.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            _headerContext = Nothing
            _psiContext = Nothing

            MyBase.Dispose(disposing)
        End Sub

        Public ReadOnly Property Aggregated() As Boolean
            Get
                Return _aggregated
            End Get
        End Property

        Public ReadOnly Property ErrorMode() As Boolean
            Get
                Return _errorMode
            End Get
        End Property

        Protected Overrides Function ConfigureDataSource() As String ' returns a selection sql
            Me.Connection = _psiContext.Connection

            Dim sqlSelection As String
            If _aggregatedLineNumber = 0 Then ' list of lines
                sqlSelection = String.Format(InvariantCulture, "SELECT * FROM {2} WHERE ReturnNumber={0} ORDER BY {1}", _
                    ReturnNumber, _ORDERFIELD, _TABLENAME)
                ' The adapter loads the lines in pages of the configured chunk size; ImportLines
                ' later recomputes these pages.
                Me.Adapter = New ReturnLinesAdapter(Me.Connection, sqlSelection, _TABLENAME, Configuration.ApplicationSettings.ChunkSize)

            Else ' list of lines per aggregatedLineNumber
                sqlSelection = String.Format(InvariantCulture, "SELECT * FROM {2} WHERE ReturnNumber={0} AND AggregatedLineNumber={3} ORDER BY {1}", _
                    ReturnNumber, _ORDERFIELD, _TABLENAME, _aggregatedLineNumber)
            End If
            Return sqlSelection
        End Function

        ''' <summary>
        ''' Uses the ordered view defined for the return's category and year when one exists,
        ''' otherwise a fixed column set; then sets alignment, colouring, sample widths and ETS
        ''' captions for both cases.
        ''' </summary>
        Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles

            Dim styles As Gui.Grid.ColumnStyles = New Gui.Grid.ColumnStyles(_TABLENAME)
            Dim preferences As Settings.Preferences = New Settings.Preferences()

            ' True only for aggregated lines outside the ETS category; it removes the
            ' DeclarantReference column in both layouts.
            Dim dropDeclref As Boolean = _headerContext.ReturnCategory <> ReturnCategory.ETS AndAlso _aggregated
            With styles

                ' Pipe-delimited list of column names whose content is centred.
                .CenterColumns = "|CN8Code|PartnerCountry|ChangeDate|ChangeUser|"
                Dim orderedView As Extensions.View.OrderedView = Extensions.View.ViewManager.GetView(_headerContext.ReturnCategory, _headerContext.Year)

                If orderedView Is Nothing Then

                    .Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)

                    If Not dropDeclref Then .Add("DeclarantReference", Gui.Grid.ColumnType.Text)


                    .Add("CN8Code", Gui.Grid.ColumnType.Text)
                    .Add("PartnerCountry", Gui.Grid.ColumnType.Text)
                    ' The currency code is shown when the preference is on, unless the member
                    ' state is LU and the category is ETS at the same time.
                    .Add("InvoiceValue", Gui.Grid.ColumnType.Text, Culture.Settings.CurrencyFormat(0, preferences.UseCurrencyCode AndAlso (OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse _headerContext.ReturnCategory <> ReturnCategory.ETS)))
                    .Add("IsValid", Gui.Grid.ColumnType.YesNo)
                    .Add("ChangeDate", Gui.Grid.ColumnType.Text, "dd/MM/yyyy HH:mm")
                    .Add("ChangeUser", Gui.Grid.ColumnType.Text)

                Else

                    For Each viewItem As Extensions.View.ViewItem In orderedView

                        If viewItem.Center Then .CenterColumns = "|" + viewItem.FieldName + "|"
                        ' The empty branches drop a column: PartnerVat on arrivals, OriginCountry
                        ' on dispatches, AggregatedLineNumber in the plain ReturnLines table and
                        ' DeclarantReference when dropDeclref holds.
                        If (viewItem.FieldName = "PartnerVat" AndAlso _headerContext.ReturnFlow = ReturnFlow.Arrival) Then
                        ElseIf (viewItem.FieldName = "OriginCountry" AndAlso _headerContext.ReturnFlow = ReturnFlow.Dispatch) Then
                        ElseIf (viewItem.FieldName = "AggregatedLineNumber" AndAlso _TABLENAME = IdBase) Then
                        ElseIf (viewItem.FieldName = "DeclarantReference" AndAlso dropDeclref) Then

                        Else
                            If viewItem.IsBoolean Then ' backwards compatibility
                                .Add(viewItem.FieldName, Gui.Grid.ColumnType.YesNo)
                            Else
                                If viewItem.Formatter Is Nothing Then
                                    ' For LU and ETS, the quoted euro sign is removed from the
                                    ' view's format text before use.
                                    If OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso _headerContext.ReturnCategory = ReturnCategory.ETS AndAlso Not viewItem.Format Is Nothing Then
                                        .Add(viewItem.FieldName, Gui.Grid.ColumnType.Text, viewItem.Format.Replace("'€'", ""))
                                    Else
                                        .Add(viewItem.FieldName, Gui.Grid.ColumnType.Text, viewItem.Format)
                                    End If

                                Else
                                    ' A view item with its own formatter object is added through
                                    ' AddL instead of a format string.
                                    .AddL(viewItem.FieldName, viewItem.Formatter)
                                End If

                            End If
                        End If

                        ' Set for every view item, including those whose column was dropped above.
                        .MaxValue(viewItem.FieldName) = viewItem.MaxValue

                    Next
                End If

                If .Column(_ORDERFIELD) IsNot Nothing Then .Column(_ORDERFIELD).Alignment = HorizontalAlignment.Right
                If OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso Not .Column("DeclarantReference") Is Nothing Then
                    .Column("DeclarantReference").Alignment = HorizontalAlignment.Right
                End If
                If preferences.UseColoring Then
                    ' The condition tests column index 3 for False; Save reads the same index 3 as
                    ' a line's validity flag.
                    styles.ColorCondition(3, False, Color.Red)
                End If

                'adapt maxvalues to size of run numbers:

                .MaxValue(_ORDERFIELD) = "999999"
                .MaxValue("DeclarantReference") = "LUFR-01016666WW"
                .MaxValue("CN8Code") = "99999999"
                .MaxValue("PartnerCountry") = "WW"
                ' The sample date uses the same pattern as the ChangeDate column so the width fits
                ' a real value.
                .MaxValue("ChangeDate") = DateTime.Now.ToString("dd/MM/yyyy HH:mm", Culture.Settings.LocalCulture)
                .MaxValue("ChangeUser") = "IDEPIDEP"

                ' Builds the widest invoice value from the year's field length: a length of 5
                ' gives "99999.33333", i.e. 99999.33333, which is then formatted with the column's
                ' currency format.
                Dim pattern As Decimal = Convert.ToDecimal(New String("9"c, _headerContext.YearInfo.FieldLength("InvoiceValue")) + ".33333", InvariantCulture)
                .MaxValue("InvoiceValue") = pattern.ToString(Culture.Settings.CurrencyFormat(0, preferences.UseCurrencyCode), Culture.Settings.LocalCulture)

            End With
            ' ETS returns relabel the value columns as income and expenditure and use the ETS
            ' caption for OriginCountry.
            If _headerContext.ReturnCategory = ReturnCategory.ETS Then

                Dim colstyle As DataGridColumnStyle = styles.Column("InvoiceValue")
                If colstyle IsNot Nothing Then colstyle.HeaderText = Localisation.ResourceManager.GetCaption("EtsIncomeValue", Name)
                colstyle = styles.Column("StatisticalValue")
                If colstyle IsNot Nothing Then colstyle.HeaderText = Localisation.ResourceManager.GetCaption("EtsExpenditureValue", Name)
                colstyle = styles.Column("OriginCountry")
                If colstyle IsNot Nothing Then colstyle.HeaderText = Localisation.ResourceManager.GetCaption("OriginCountry", "ETS")
            End If
            Return styles
        End Function

        ''' <summary>
        ''' Returns 0 when no header context is set, which then appears in the selection SQL.
        ''' </summary>
        Public ReadOnly Property ReturnNumber() As Integer
            Get
                If _headerContext Is Nothing Then Return 0
                Return _headerContext.ReturnNumber
            End Get
        End Property

        Public ReadOnly Property HeaderContext() As HeaderContext
            Get
                Return _headerContext
            End Get
        End Property

        ''' <summary>
        ''' Activating and Updating refresh menu states from the loaded rows; Initialising builds
        ''' the title once.
        ''' </summary>
        Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)

            Select Case state

                Case ViewX.UpdateState.Activating, ViewX.UpdateState.Updating

                    ' Counts only the rows currently in the table, which may be one page or the
                    ' erroneous-lines filter.
                    Dim hasData As Boolean = (DataSet.Tables(0).Rows.Count <> 0)
                    Menu("TotalsByReference") = hasData

                    Menu("Consult") = hasData
                    ' Modify and Delete exist only outside Consult mode, matching the entries
                    ' added in OnInitialise.
                    If Mode <> ActorX.Mode.Consult Then
                        Menu("Modify") = hasData
                        Menu("Delete") = hasData
                    End If

                    ' The Errors item exists only for non-aggregated lists. With a correct header
                    ' it stays enabled only while error mode is on, so the user can leave it;
                    ' otherwise it is enabled and its check mark follows the mode.
                    If Not _aggregated Then
                        If _headerContext.IsCorrect Then
                            Menu("Errors") = _errorMode
                        Else
                            Menu("Errors") = True
                            Menu.Checked("Errors") = _errorMode
                        End If

                        If _errorMode Then View.Text = _title + " " + Localisation.ResourceManager.GetCaption("ErroneousLines", Name) Else View.Text = _title

                    End If

                    SetCorrectLabel()

                Case ViewX.UpdateState.Initialising

                    Dim modeText As String

                    Select Case Me.Mode
                        Case ActorX.Mode.Add
                            modeText = Localisation.ResourceManager.GetCaption("Modify", "AddLines")
                        Case ActorX.Mode.Consult
                            modeText = Localisation.ResourceManager.GetCaption("Consult", Name)
                        Case ActorX.Mode.Modify
                            modeText = Localisation.ResourceManager.GetCaption("Modify", Name)
                        Case Else
                            modeText = String.Empty
                    End Select

                    ' Example: consult mode for return 12 gives "<Consult caption> <title caption>
                    ' <formatted 12>", with two spaces before the number.
                    If _aggregated Then
                        _title = String.Format(InvariantCulture, "{0} {1}  {2}", modeText, Localisation.ResourceManager.GetCaption("AggregatedLines", "Title"), Formatters.FormatReturnNumber(ReturnNumber))
                    Else
                        _title = String.Format(InvariantCulture, "{0} {1}  {2}", modeText, Localisation.ResourceManager.GetCaption(IdBase, "Title"), Formatters.FormatReturnNumber(ReturnNumber))
                        If _aggregatedLineNumber <> 0 Then _title += " " + Localisation.ResourceManager.GetCaption("AggregatedLineNumber") + " " + Formatters.FormatLineNumber(_aggregatedLineNumber)
                    End If

                    ' A default text containing braces is used as a format string: {0} mode text,
                    ' {1} workstation, {2} return number; it replaces the title built above.
                    If View.DefaultText.IndexOf("{"c) >= 0 AndAlso View.DefaultText.IndexOf("}"c) >= 0 Then

                        _title = String.Format(InvariantCulture, View.DefaultText, modeText, OverallContext.Workstation, ReturnNumber)
                        If Not _aggregated AndAlso _aggregatedLineNumber <> 0 Then _title += " " + Localisation.ResourceManager.GetCaption("AggregatedLineNumber") + " " + Formatters.FormatLineNumber(_aggregatedLineNumber)
                    End If

                    ' A period whose year is not found shows a message and turns off Find in the
                    ' list.
                    If _headerContext.PeriodMismatch Then

                        View.Message = Localisation.Message.GetMessage("PeriodYearNotFound", _headerContext.Year)
                        ListView.FindEnabled = False
                    End If

                    Call SetCorrectLabel()
                    ' Moves to the last row so the highest line number is current when the window
                    ' opens.
                    ListView.MoveLast()
                    View.Text = _title

            End Select

        End Sub

        ''' <summary>
        ''' Loads the current row into the header context; on a period mismatch the row is unlocked
        ''' if it was being edited and the list falls back to Consult.
        ''' </summary>
        Protected Overrides Sub OnLoadDataRow()

            _headerContext.LoadDataRow(Me.DataRow)

            If _headerContext.PeriodMismatch Then
                If Mode <> ActorX.Mode.Consult Then SetLock(False, Me.DataRow)
                Mode = ActorX.Mode.Consult
            End If
        End Sub

#Region " Menu (Actions) "

        ''' <summary>
        ''' The parent list actor must be a ReturnListActor, or the CType fails.
        ''' </summary>
        Private Function ViewHeader(ByVal sender As Object) As Boolean

            Return CType(ListActor, ReturnListActor).ViewHeader(_headerContext.DataRow)
        End Function

        ''' <summary>
        ''' Reads the aggregated line number from column index 2 of the selected row and opens a
        ''' consult list of its plain lines. An open window with the same id counts as success and
        ''' no new one is created.
        ''' </summary>
        Private Function DetailedLines(ByVal sender As Object) As Boolean
            'Show all lines per aggregatedLineNumber selection
            Dim sel As Gui.Grid.Selection = Me(Gui.Grid.SelectionKind.SingleRow)
            If sel Is Nothing Then Return False

            Dim lineNumber As Integer = Rows.Utility.GetInteger(sel.Row, 2)
            Dim id As String = ComputeId(ActorX.Mode.Consult, IdBase, lineNumber, ReturnNumber)

            If ViewX.Manager.FormExists(id) Then Return True

            ' The child shares this header context and the parent list actor, so its changes reach
            ' the same header and parent.
            Dim childActor = New LineListActor(_headerContext, lineNumber) With {.Id = id, .ListActor = ListActor}

            Dim actview = New Views.LineList(childActor, View)
            actview.Show()

            Return True
        End Function

        Public Function Copy(ByVal fromPsi As String, ByVal fromReturnNumber As Integer, ByVal fromLine As Integer, ByVal toLine As Integer, ByVal operation As String) As Boolean


            Dim newLines As Integer = 0
            Dim selectLineSql As String
            Dim sourceAdapter As ReturnLinesAdapter = Nothing
            Dim sourceDataSet As DataSet = Nothing
            Dim sourceLine As LineRecord = Nothing
            Dim sourceConnection As PritalorDataConnection = Nothing

            Try
                ' The current connection is reused for the same psi; any other psi gets its own
                ' connection, which is disposed only by this method.
                If fromPsi = _psiContext.Id Then sourceConnection = _psiContext.Connection Else sourceConnection = New PritalorDataConnection("Psi", fromPsi)
                sourceLine = New LineRecord(_headerContext, _psiContext)

                ' attach to ReturnLines (or "AggregatedLines" ?)
                selectLineSql = String.Format(InvariantCulture, "SELECT * FROM ReturnLines WHERE ReturnNumber = {0} AND LineNumber >= {1} AND LineNumber <= {2} ORDER BY LineNumber", fromReturnNumber, fromLine, toLine)
                ' The large chunk size lets one Fill load the whole source range.
                sourceAdapter = New ReturnLinesAdapter(sourceConnection, selectLineSql, IdBase, 1000000)
                ' retrieve all source rows

                sourceDataSet = New DataSet()
                sourceDataSet.Locale = InvariantCulture
                Dim sourceRows As Integer = sourceAdapter.Fill(sourceDataSet, False)
                ' No matching source rows: an information message is shown and nothing is written.
                If sourceRows = 0 Then
                    Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("Copy", Name))
                    Return False
                End If

                ' select all records
                ' add them to the DataSet
                ' then adapter.Update();


                Main.ProgressBar.Configure(0, sourceRows, 50, operation)
                Main.ProgressBar.MayInterrupt = True

                ' Recounts the lines first so the new numbers follow the stored last line.
                _headerContext.CalculateLineCount()

                Dim lc As Integer = _headerContext.LineCount

                Dim table As DataTable = Me.DataSet.Tables(0)

                For Each sourceRecord As DataRow In sourceDataSet.Tables(0).Rows
                    lc += 1
                    sourceLine.LoadDataRow(sourceRecord)

                    ' Numeric fields are blanked unless the year allows copying them, and every
                    ' field is then re-evaluated against this return's header.
                    If Not _headerContext.YearInfo.CopyNumericData Then sourceLine.ClearNumericFields()
                    sourceLine.EvaluateAll(True)

                    Dim row As DataRow = Me.NewRow
                    sourceLine.SaveDataRow(row)
                    ' Columns 0 and 1 hold the return number and line number, so the source values
                    ' are replaced; DeleteFromList also reads column 1 as the line number.
                    row(0) = _headerContext.ReturnNumber
                    row(1) = lc
                    table.Rows.Add(row)

                    ' When the table holds more rows than the chunk size, the rows are written and
                    ' the table cleared, so the loaded table never grows past one chunk.
                    If table.Rows.Count > Configuration.ApplicationSettings.ChunkSize Then
                        Me.Adapter.Update(Me.DataSet)
                        Me.DataSet.Clear()
                    End If
                    newLines = newLines + 1
                    ' The bar advances once per 50 rows, matching the step given to Configure. The
                    ' interrupt check on each row stops the loop, keeping the rows already added;
                    ' lc counts only those.
                    If newLines = 50 Then
                        If Main.ProgressBar.Interrupted Then Exit For
                        Main.ProgressBar.Increment()
                        newLines = 0
                    End If
                    If Main.ProgressBar.Interrupted Then Exit For
                Next

                ' Writes the rows still pending after the last flush or an interrupt.
                If DataSet.HasChanges Then Adapter.Update(DataSet)
                If fromPsi <> _psiContext.Id Then
                    sourceConnection.Dispose()
                    sourceConnection = Nothing
                End If

                Main.ProgressBar.Reset()

                ' Header totals are recalculated from the stored lines before the new count and
                ' correctness are saved.
                Header.Perform(Action.RecalculateHeader, _headerContext)
                _headerContext.LineCount = lc
                _headerContext.IsCorrect = Not _headerContext.HasIncorrectLines
                _headerContext.Save()

                Return True

            Catch ex As Exception

                ' The error is reported; critical errors are rethrown wrapped, others return
                ' False. Finally releases the source adapter, dataset and record, and the separate
                ' connection if it is still open.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)

                Return False
            Finally

                If Not sourceAdapter Is Nothing Then
                    sourceAdapter.Dispose()
                    sourceAdapter = Nothing
                End If
                If Not sourceDataSet Is Nothing Then
                    sourceDataSet.Dispose()
                    sourceDataSet = Nothing
                End If
                If Not sourceLine Is Nothing Then
                    sourceLine.Dispose()
                    sourceLine = Nothing
                End If
                If fromPsi <> _psiContext.Id AndAlso sourceConnection IsNot Nothing Then
                    sourceConnection.Dispose()
                    sourceConnection = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' True suspends grid repainting and False resumes it.
        ''' </summary>
        Public Sub SuspendUpdating(ByVal suspend As Boolean)

            If suspend Then
                Me.ListView.Grid.SuspendUpdating()
            Else
                Me.ListView.Grid.ResumeUpdating()
            End If
        End Sub

        ''' <summary>
        ''' Menu handler: refused while the view has users. The LineCopy dialog receives this actor;
        ''' the grid is resumed and the parent list saved whatever the dialog result, and only OK
        ''' moves to the last line and refreshes.
        ''' </summary>
        Private Function Copy(ByVal sender As Object) As Boolean

            If Me.View.Users <> 0 Then

                Localisation.Message.ShowWarning("AlreadyInUse")
                Return False
            End If

            Dim copyView As New IDEP.Views.LineCopy(_psiContext.Id, Me)
            Dim dr As DialogResult = copyView.ShowDialog(Main.MainWindow)

            Me.SuspendUpdating(False)

            Me.ListActor.Save()
            If dr = Windows.Forms.DialogResult.OK Then
                Me.ListView.MoveLast()
                Me.Update()
            End If

            copyView.Dispose()
            Return (dr = Windows.Forms.DialogResult.OK)
        End Function

        ''' <summary>
        ''' Toggles the erroneous-lines filter and refuses while an editable list has open users.
        ''' Asking for the filter on a correct header shows a message and leaves the mode off.
        ''' </summary>
        Private Function ErroneousLines(ByVal sender As Object) As Boolean

            If Mode <> ActorX.Mode.Consult AndAlso Me.ListView.Users <> 0 Then

                Return False
            End If

            _errorMode = Not _errorMode

            If _errorMode Then
                If _headerContext.IsCorrect Then
                    Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("ErroneousLines", Name))
                    _errorMode = False
                Else

                    DirectCast(Me.Adapter, ReturnLinesAdapter).Filter(Me.DataSet, "IsValid = 0")
                End If
            Else
                DirectCast(Me.Adapter, ReturnLinesAdapter).Filter(Me.DataSet, Nothing)
            End If

            ' Refreshes the menu and appends the erroneous-lines caption to the title.
            Update()

            Return True
        End Function

        ''' <summary>
        ''' Groups this return's lines by declarant reference and shows the sums in a modal list.
        ''' Each value is rounded before summing: INT(10.4+0.5) is 10 and INT(10.5+0.5) is 11.
        ''' </summary>
        Private Function Totals(ByVal sender As Object) As Boolean

            If Me.DataSet.Tables(0).Rows.Count = 0 Then

                Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("TotalsByReference", Name))
                Return False
            Else

                Dim ds As DataSet = Nothing
                Dim la As PritalorDataAdapter = Nothing
                Dim listForm As ViewX.ListForm = Nothing
                Dim styles As Gui.Grid.ColumnStyles = Nothing

                Try
                    styles = New Gui.Grid.ColumnStyles("TotalsByReference")

                    Dim sql As String = "SELECT DeclarantReference"
                    styles.Add("DeclarantReference", Gui.Grid.ColumnType.Text)

                    ' A value column is summed only if the year counts that field in thresholds.
                    If _headerContext.YearInfo.ApplicableInThresholds("InvoiceValue") Then

                        sql += ", " + "SUM(INT(InvoiceValue+0.5)) AS TotalInvoiceValue"
                        styles.Add("TotalInvoiceValue", Gui.Grid.ColumnType.Text, Culture.Settings.CurrencyFormat(0, True))
                    End If

                    If _headerContext.YearInfo.ApplicableInThresholds("StatisticalValue") Then

                        sql += ", " + "SUM(INT(StatisticalValue+0.5)) AS TotalStatisticalValue"
                        styles.Add("TotalStatisticalValue", Gui.Grid.ColumnType.Text, Culture.Settings.CurrencyFormat(0, True))
                    End If

                    styles.Add("LineCount", Gui.Grid.ColumnType.Text)
                    styles.Column("LineCount").Alignment = HorizontalAlignment.Right
                    If OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso Gui.Grid.ColumnStyles.Centering Then
                        styles.Column("LineCount").Alignment = HorizontalAlignment.Center
                    Else
                        styles.Column("LineCount").Alignment = HorizontalAlignment.Right
                    End If

                    ' Example with both values for return 12: "SELECT DeclarantReference,
                    ' SUM(INT(InvoiceValue+0.5)) AS TotalInvoiceValue,
                    ' SUM(INT(StatisticalValue+0.5)) AS TotalStatisticalValue, COUNT(LineNumber)
                    ' AS LineCount FROM ReturnLines GROUP BY ReturnNumber, DeclarantReference
                    ' HAVING ReturnNumber = 12 ORDER BY DeclarantReference".
                    sql += ", " + "COUNT(" + _ORDERFIELD + ") AS LineCount"

                    sql += " FROM ReturnLines"
                    sql += " GROUP BY ReturnNumber, DeclarantReference "
                    sql = String.Concat(sql, " HAVING ReturnNumber = ", _headerContext.ReturnNumber)
                    sql += " ORDER BY DeclarantReference"

                    ds = New DataSet
                    ds.Locale = System.Globalization.CultureInfo.InvariantCulture
                    la = New PritalorDataAdapter(_psiContext.Connection, sql, "TotalsByReference")
                    la.Fill(ds)

                    'no additional list actor is necessary because all necessary info is present in datasource

                    listForm = New ViewX.ListForm("TotalsByReference", ds.Tables(0).DefaultView, styles)
                    ' The form shows the dataset's own view, so Finally disposes it only after the
                    ' dialog closes.
                    listForm.ShowDialog(View)

                    Return True

                Catch ex As Exception

                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                    Return False

                Finally

                    If Not ds Is Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                    If Not la Is Nothing Then
                        la.Dispose()
                        la = Nothing
                    End If
                    If Not styles Is Nothing Then
                        styles.Dispose()
                        styles = Nothing
                    End If
                    If Not listForm Is Nothing Then
                        listForm.Dispose()
                        listForm = Nothing
                    End If
                End Try
            End If
        End Function

#End Region

        ''' <summary>
        ''' The menu item names added here must match those enabled in OnUpdate. Edit and import
        ''' actions exist only outside Consult mode, and TotalsByReference is left out for LU ETS
        ''' returns.
        ''' </summary>
        Protected Overrides Sub OnInitialise()

            With Menu

                If Mode <> ActorX.Mode.Consult Then

                    .Add("Add", AddressOf Me.Add, ImageIndex.Add)
                    .Add("Modify", AddressOf Me.Edit, ImageIndex.Modify)
                    .Add("Consult", AddressOf Me.Consult, ImageIndex.Consult)
                    .Add("Delete", AddressOf Me.DeleteFromList, ImageIndex.Delete)
                    .Separator()
                    .Add("Import", AddressOf Me.ImportLines, ImageIndex.Import, Shortcut.F9)
                    ' Resolves to the private Copy overload with the menu-handler signature.
                    .Add("Copy", AddressOf Copy, ImageIndex.Copy, Shortcut.ShiftF6)
                    .Separator()

                Else
                    .Add("Consult", AddressOf Me.Consult, ImageIndex.Consult)

                End If
                .Add("ViewHeader", AddressOf Me.ViewHeader, ImageIndex.ViewHeader, Shortcut.F11)
                If _aggregated Then
                    .Add("DetailedLines", AddressOf Me.DetailedLines, ImageIndex.Undefined, Shortcut.F8)
                Else
                    If OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse _headerContext.ReturnCategory <> ReturnCategory.ETS Then .Add("TotalsByReference", AddressOf Me.Totals, ImageIndex.Totals, Shortcut.ShiftF7)
                    .Add("Errors", AddressOf ErroneousLines, ImageIndex.ErroneousLines, Shortcut.F8)


                End If

                .Separator()
                .Add("Print", AddressOf Me.PrintList, ImageIndex.Print, Shortcut.F2)
                .Add("Refresh", AddressOf Me.RefreshList, ImageIndex.Refresh, Shortcut.F12)

            End With
        End Sub

        ''' <summary>
        ''' A Boolean sender is passed through, while any other sender, such as a menu click,
        ''' refreshes with True.
        ''' </summary>
        Public Overrides Function RefreshList(ByVal sender As Object) As Boolean
            If TypeOf sender Is Boolean Then Return MyBase.RefreshList(sender) Else Return MyBase.RefreshList(True)
        End Function

        ''' <summary>
        ''' Refused while the view has users. The import manager writes through this list's adapter,
        ''' dataset and grid. Its field set starts at the current line count, so imported lines
        ''' follow the existing ones.
        ''' </summary>
        Public Function ImportLines(ByVal sender As Object) As Boolean

            If Me.View.Users <> 0 Then

                Localisation.Message.ShowWarning("AlreadyInUse")
                Return False
            End If

            Dim importView As Views.ImportDetails = Nothing

            If _headerContext.ReturnCategory = ReturnCategory.ETS Then
                importView = New Views.ImportDetails(ImportType.Ets)
            Else
                importView = New Views.ImportDetails(ImportType.Line)
            End If

            Dim handler As New Import.Manager(Me.Adapter, Me.DataSet, Me.ListView.Grid)
            Dim fs As New LineRecord(_headerContext, _psiContext)
            fs.ReturnNumber = Me.ReturnNumber
            _headerContext.CalculateLineCount()
            fs.LineNumber = _headerContext.LineCount
            handler.FieldSet = fs
            importView.ImportHandler = handler

            ' Runs modally; all header updates below happen only after the import dialog closes.
            importView.ShowDialog()

            fs.Dispose()
            importView.Dispose()
            handler.Dispose()

            Header.Perform(Action.RecalculateHeader, _headerContext)
            _headerContext.IsCorrect = Not _headerContext.HasIncorrectLines
            ' A correct header with no lines is marked incorrect when the year's return types
            ' include the Null type.
            If Me.HeaderContext.IsCorrect AndAlso _headerContext.LineCount = 0 AndAlso _headerContext.YearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Null)) Then Me.HeaderContext.IsCorrect = False

            _headerContext.Save()
            Me.ListActor.Save()

            Dim listadapter As ReturnLinesAdapter = DirectCast(Me.Adapter, ReturnLinesAdapter)
            ' Pages are recomputed for the new line count, and the table is reloaded only when the
            ' last page is shown, since new lines are appended there.
            listadapter.ComputeChunks(_headerContext.LineCount)
            If listadapter.CurrentChunkPage = listadapter.Chunks Then listadapter.Fill(Me.DataSet)
            Me.ListView.MoveLast()
            listadapter = Nothing

            Me.Update()

            Return True
        End Function

        ''' <summary>
        ''' Add needs no selection and no open users, and its line number stays 0; other modes need
        ''' one selected valid row, whose number comes from the order field.
        ''' </summary>
        Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean

            Dim order As Integer
            Dim sel As Gui.Grid.Selection = Nothing
            If showMode <> ActorX.Mode.Add Then

                sel = Me(Gui.Grid.SelectionKind.SingleRow)
                If sel Is Nothing Then Return False
                Dim row As DataRow = sel.Row
                If Rows.Utility.IsInvalidRow(row) Then

                    Localisation.Message.ShowInformation("NoInformation", "*")
                    Return False
                End If

                order = Rows.Utility.GetInteger(row, _ORDERFIELD)

            Else
                If Me.ListView.Users <> 0 Then

                    Return False
                End If
            End If

            Dim id As String
            If _aggregated Then
                id = ComputeId(showMode, "DetailLine", -ReturnNumber, order)
            Else
                id = ComputeId(showMode, "DetailLine", ReturnNumber, order)

            End If

            If ViewX.Manager.FormExists(id) Then Return True

            Dim detailActor As LineActor
            If _aggregated Then
                detailActor = New LineActor(_psiContext, _headerContext, _aggregated)
            Else
                detailActor = New LineActor(_psiContext, _headerContext)
            End If

            ' An actor that cannot be spawned is disposed and no window opens.
            If Not SpawnActor(detailActor, showMode, id, sel) Then
                detailActor.Dispose()
                detailActor = Nothing
                Return False

            End If

            If showMode = ActorX.Mode.Add Then detailActor.NewLine()
            Dim detailsView As Views.LineDetails = New Views.LineDetails(detailActor, Me)
            detailsView.Show()

            Return True

        End Function

        ''' <summary>
        ''' A Nothing sender comes from DeleteCurrent and skips the open-users check. The first
        ''' selected row's line number is kept so that row can be found again after the list is
        ''' reloaded.
        ''' </summary>
        Protected Overrides Function DeleteFromList(ByVal sender As Object) As Boolean

            If (Not sender Is Nothing AndAlso Me.ListView.Users <> 0) Then

                Return False
            End If

            Main.ProgressBar.Configure(0, ListView.Grid.SelectionCount, 1, Localisation.ResourceManager.GetCaption("Delete", Name))

            Dim firstLine As Integer
            Dim deleted As Boolean = True
            Try

                Dim sel As Gui.Grid.Selection = SelectionGetter.Invoke(Gui.Grid.SelectionKind.MultipleRows)
                If sel Is Nothing Then Return False

                _rowsToDelete = sel.MultipleRows
                firstLine = CInt(DirectCast(_rowsToDelete(0), DataRow)(1))

                If Not ConfirmOperation("ConfirmDelete", _rowsToDelete) Then Return False

                ' The adapter gets the selected rows for the save; Finally clears both references
                ' whatever happens.
                CType(Adapter, ReturnLinesAdapter).DeletedRows = _rowsToDelete

                ' When the view reports that every row is selected, the lines are deleted by one
                ' SQL statement instead of row by row.
                If CType(Me.View, Views.LineList).AllSelected Then

                    DeleteAllAndSave()
                    CType(Me.View, Views.LineList).AllSelected = False
                    Me.Update()

                Else : Save()

                End If

            Catch ex As Exception

                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                deleted = False

            Finally

                Me._rowsToDelete = Nothing
                CType(Me.Adapter, ReturnLinesAdapter).DeletedRows = Nothing
            End Try

            Main.ProgressBar.Reset()

            ' The table is emptied and refilled so the grid shows the stored state after the
            ' delete.
            Me.DataSet.Clear()
            Me.Adapter.Fill(Me.DataSet)

            If firstLine > 0 Then CType(Me.View, Views.LineList).FindAndSelect(firstLine.ToString(InvariantCulture))

            Return deleted
        End Function

        ''' <summary>
        ''' Selects the given row and deletes it with a Nothing sender, so the open-users check is
        ''' skipped.
        ''' </summary>
        Public Function DeleteCurrent(ByVal rowPosition As Integer) As Boolean

            Me.ListView.Grid.ForceSelect(rowPosition)
            Return Me.DeleteFromList(Nothing)
        End Function

        ''' <summary>
        ''' Returns the base Save result, or False if an error occurs before it. Critical errors are
        ''' rethrown wrapped and others only reported.
        ''' </summary>
        Public Overrides Function Save() As Boolean

            Dim saved As Boolean
            Try
                Dim gotBadLines As Boolean

                For Each dr As DataRow In Me.DataSet.Tables(0).Rows

                    ' Outside a delete, each changed row updates the header totals one line at a
                    ' time.
                    If Me._rowsToDelete Is Nothing AndAlso dr.RowState <> DataRowState.Unchanged Then Header.RecalculateHeaderPerLine(Me._headerContext, dr)

                    ' Rows being deleted are ignored; any remaining row whose index 3 flag is
                    ' false counts as a bad line.
                    If Me._rowsToDelete Is Nothing OrElse Not Me._rowsToDelete.Contains(dr) Then If Not Rows.Utility.GetBoolean(dr, 3) Then gotBadLines = True

                Next

                saved = MyBase.Save()
                Me._headerContext.CalculateLineCount()

                ' A delete recalculates the whole header, since the per-line updates above were
                ' skipped.
                If Not Me._rowsToDelete Is Nothing Then Header.Perform(Action.RecalculateHeader, Me._headerContext)

                ' Any bad line makes the header incorrect; an incorrect header is rechecked
                ' against the stored lines, and a correct one stays correct.
                If gotBadLines Then

                    Me._headerContext.IsCorrect = False

                ElseIf Not Me._headerContext.IsCorrect Then
                    Me._headerContext.IsCorrect = Not Me._headerContext.HasIncorrectLines
                End If

                ' An empty return is incorrect when the year's return types include the Null type,
                ' or ETS is enabled for a fiscal return, unless its own type is Null.
                If Me._headerContext.LineCount = 0 AndAlso (Me._headerContext.YearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Null)) OrElse OverallContext.EtsEnabled AndAlso Me._headerContext.ReturnCategory = ReturnCategory.Fiscal) Then
                    If Me._headerContext.ReturnType <> ReturnType.Null Then Me._headerContext.IsCorrect = False
                End If

                Me._headerContext.Save()
                Me.ListActor.Save()

                Me.Update()

            Catch ex As Exception : EH.Handler.Report(ex) : If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
            Return saved
        End Function

        Private Sub DeleteAllAndSave()

            ' Example for return 12: "DELETE  *  FROM ReturnLines WHERE ReturnNumber=12"; error
            ' mode appends " AND IsValid=0".
            Dim sql As String = String.Format(InvariantCulture, "DELETE {1} FROM ReturnLines WHERE ReturnNumber={0}", ReturnNumber, " * ")

            If Me._errorMode Then
                sql += " AND IsValid=0"

                Me.Connection.AdoConnection.Execute(sql)
                ' The adapter's DeleteAll flag is on only while this Save runs, and Save then
                ' recomputes the header from the remaining lines.
                DirectCast(Me.Adapter, ReturnLinesAdapter).DeleteAll = True
                Me.Save()
                DirectCast(Me.Adapter, ReturnLinesAdapter).DeleteAll = False

            Else
                Me.Connection.AdoConnection.Execute(sql)
                _headerContext.LineCount = 0
                ' Same empty-return rule as in Save: a fiscal return with ETS enabled and a type
                ' other than Null becomes incorrect, and a return of type Null stays correct.
                _headerContext.IsCorrect = Not ((_headerContext.YearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Null)) OrElse (OverallContext.EtsEnabled AndAlso _headerContext.ReturnCategory = ReturnCategory.Fiscal)) AndAlso _headerContext.ReturnType <> ReturnType.Null)
                ' All lines are gone, so the totals are set to zero directly instead of being
                ' recalculated.
                _headerContext.InvoiceTotal = Decimal.Zero
                _headerContext.StatisticalTotal = Decimal.Zero
                _headerContext.NetMassTotal = Decimal.Zero
                _headerContext.UnitsTotal = Decimal.Zero

                _headerContext.Save()
                Me.ListActor.Save()
            End If
        End Sub

        ''' <summary>
        ''' Copies the header's correctness to the LineList view, which must be the view type.
        ''' </summary>
        Private Sub SetCorrectLabel()
            CType(Me.View, Views.LineList).IsCorrect = _headerContext.IsCorrect
        End Sub

    End Class
End Namespace
