Imports Gui
Imports MenuHandling
Imports Strings
Imports Localisation

Namespace IDEP.Views

    Public Class Cn8Completer
        Inherits ViewX.DetailsForm

#Region "Control initialisation"

        Public Sub New()

            ' This call is required by Windows Form Designer.
            InitializeComponent()

            ' Initialise member variables here, not in Designer.
            RestoreMode = ViewX.RestoreKind.SizeAndLocation
            GroupTop.Visible = True
            AssignContextName("Cn8Completer")

            Me.TopMost = True
            Me.TopLevel = True
            Me.Icon = MenuHandler.GetIcon(ImageIndex.CN8)
            Me.ShowInTaskbar = True

            ' Grab the self explanatory text table.

            _seTable = TryCast(CN8.Browser.Instance(CN8.ViewMode.SelfExplanatory), CN8.Schemas.Cn8Data.SelfExpTextDataTable)
            ' A separate table with the same schema holds the suggestions, and rows are copied
            ' into it by ImportRow.
            _completions = New CN8.Schemas.Cn8Data.SelfExpTextDataTable()
            ' A suggestion is chosen by clicking its row, so no OK button is needed.
            OkButton.Visible = False
        End Sub

        Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
            ' Closing is cancelled and the window is hidden and minimised instead. The same
            ' instance survives for the next Synchronise, and closing it never reaches Dispose.
            e.Cancel = True
            MyBase.OnClosing(e)
            Me.Visible = False
            Me.WindowState = FormWindowState.Minimized
        End Sub

#End Region

#Region "Form Calls"

        ' Load. Code can be added here before the form is displayed on load.

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnUpdateView()

        End Sub

#End Region

#Region "Data handling"

        ' The primary data objects used by this class.

        Private _seTable As CN8.Schemas.Cn8Data.SelfExpTextDataTable

        Private _completions As CN8.Schemas.Cn8Data.SelfExpTextDataTable

        Private _qualifierWidth As Integer

        Private _cn8Width As Integer

        ' Column styles used for the maintenance table.

        Private _styles As Grid.ColumnStyles

        Private _dataView As DataView

        Private Sub AssignDataView()
            If _dataView IsNot Nothing Then
                _dataView.Dispose()
                _dataView = Nothing
            End If
            _dataView = New DataView(_completions, Nothing, Nothing, DataViewRowState.CurrentRows)
            With _dataView
                .AllowEdit = False
                .AllowDelete = False
                .AllowNew = False
            End With
            ' Rows appear in the order Match imported them, exact row first. Sorting is off on
            ' both the grid and the table style so that order stays.
            Me.grdList.AllowSorting = False
            Me.grdList.DataSource = _dataView
            Me.grdList.TableStyles(0).AllowSorting = False
        End Sub

#End Region

#Region "Form"

        ' Set up the form for the current form state.

        Protected Overrides Sub OnSetupForm()

            _styles = New Grid.ColumnStyles("SelfExpText", "CN8")
            _styles.CenterColumns = "|SUqualifier|"
            With _styles
                .Add("CN8Code", Grid.ColumnType.Text)
                .Add("Description", Grid.ColumnType.Text)
                .AddL("SUqualifier", AddressOf CN8.CN8Actor.LookupQualifier)
            End With

            ' Now assign the styles to the grid. This is done here so we can
            ' be sure we've got a title. Otherwise the OnSetCaption function
            ' below will be called with an empty string and tampering with
            ' the grid columns.
            Me.grdList.UseColumnStyles(_styles)

            ' Make columns widths what they need to be.

            Dim grafix As Graphics = Me.CreateGraphics()
            ' The code column fits the wider of its header and a full spaced code, plus 16 pixels.
            ' Both column widths must be set before the size handler below, which reads them.
            Dim w As Integer = grafix.MeasureString(_styles.Column("CN8Code").HeaderText, Me.grdList.HeaderFont).ToSize.Width
            w = Math.Max(grafix.MeasureString("9999 99 99", Me.grdList.Font).ToSize.Width, w)
            _cn8Width = w + 16
            _styles.Column("CN8Code").Width = _cn8Width
            _qualifierWidth = Gui.Utility.CacheWidth(CN8.CN8Actor.Qualifiers, grafix, Me.grdList.Font) + 8
            ' The "FitCN8" caption is tried first; when it has no translation, the "CN8" caption
            ' is used.
            Dim IDEPtag As String = ResourceManager.GetCaption("SUqualifier", "FitCN8")
            If ResourceManager.NoTranslation(IDEPtag) Then
                IDEPtag = ResourceManager.GetCaption("SUqualifier", "CN8")
            End If
            w = grafix.MeasureString(IDEPtag, Me.grdList.HeaderFont).ToSize.Width + 8
            _qualifierWidth = Math.Max(_qualifierWidth, w)
            ' 110 pixels is the floor for the qualifier column, whatever the text widths.
            _qualifierWidth = Math.Max(_qualifierWidth, 110)
            _styles.Column("SUqualifier").Width = _qualifierWidth
            grafix.Dispose()

            ' Set up the column widths.

            grdList_SizeChanged(Nothing, Nothing)

            ' Assign the data view.

            AssignDataView()

            ShrinkToFit(True)

        End Sub

        ' Find out the current code.

        Private Function GetCurrentCode() As String
            Dim selected As Grid.Selection
            selected = grdList.GetSelection(Grid.SelectionKind.SingleRow)
            If selected Is Nothing Then
                Return String.Empty
            Else
                Dim currentRow As DataRow
                currentRow = selected.Row
                If currentRow Is Nothing Then
                    Return String.Empty
                Else
                    ' Spaces are stripped, so "1234 56 78" is returned as "12345678".
                    Return currentRow("CN8Code").ToString.Replace(" ", String.Empty)
                End If
            End If
        End Function

        Private Sub grdList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.Click

            ' Load up the controls with the currently selected values.

            If _filler IsNot Nothing Then
                ' This is also called when no row is selected, and then passes an empty string.
                _filler.Invoke(GetCurrentCode())
            End If
        End Sub

        Private Sub btnUpHierarchy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpHierarchy.Click
            If _filler IsNot Nothing Then
                ' "-" is passed instead of a code; the caller takes it as the request to move one
                ' level up.
                _filler.Invoke("-")
            End If
        End Sub

        Private Sub txtFind_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFind.TextChanged
            grdList.FindAndSelect(Me.txtFind.Value)
            ' Focus goes back to the find box so typing can continue after the grid selects a row.
            Me.ActiveControl = Me.txtFind
            Me.txtFind.Focus()
        End Sub

        ' Assign column sizes when the grid size changes.

        Private Sub grdList_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.SizeChanged
            ' No table style exists until OnSetupForm assigns the column styles, and the size
            ' event can fire before that.
            If Me.grdList.TableStyles.Count <> 0 Then
                Dim w As Integer
                ' Description takes the remaining client width. With a client width of 731, a code
                ' column of 90, a qualifier column of 110, a row header of 12 and a 17-pixel
                ' scroll bar, this gives 731 - 235 = 496, then 499.
                w = Me.ClientWidth - (_cn8Width + _qualifierWidth + Me.grdList.RowHeaderWidth + SystemInformation.VerticalScrollBarWidth + 6)
                Me.grdList.Column("Description").Width = w + 3
            End If
        End Sub

#End Region

#Region "Entry/Exit"

        Private _filler As CN8.Browser.FillerMethod

        Private _originator As Form

        Public Sub Synchronise(ByVal cn8Code As String, _
                               ByVal filler As CN8.Browser.FillerMethod, _
                               ByVal originator As Form)
            ' Both are replaced on every call, so a click answers only the most recent caller.
            _filler = filler
            _originator = originator

            ' The data source of this must be cleared while the table is
            ' updated, or a synchronisation deadlock occurs.

            grdList.DataSource = Nothing
            If _dataView IsNot Nothing Then
                _dataView.Dispose()
                _dataView = Nothing
            End If
            ' Match runs with the grid detached and updating suspended. Its result is not checked,
            ' so a rejected code just shows an empty list.
            grdList.SuspendUpdating()
            Match(cn8Code)
            AssignDataView()
            grdList.ResumeUpdating()
        End Sub

#End Region

#Region "Find and match"

        Private Function Match(ByVal code As String) As Boolean
            If _seTable Is Nothing Then
                Return False
            Else
                ' The list is emptied before any check, so null, non-digit or over-long input
                ' leaves it empty.
                _completions.Clear()

                ' Special cases.

                If code Is Nothing Then
                    Return False
                Else
                    ' Spaces are removed before the digit check, so "1234 56" and "123456" are
                    ' treated alike.
                    code = code.Trim().Replace(" ", String.Empty)
                    For p As Integer = 0 To code.Length - 1
                        If Not Char.IsNumber(code.Chars(p)) Then
                            Return False
                        End If
                    Next

                    ' Decide upon how many digits are to match.

                    Dim matchCount As Integer
                    ' The value is how many characters of the spaced code a suggestion may have:
                    ' one digit more than was typed, counting the spaces. Seven digits give 10,
                    ' the length of "9999 99 99"; eight digits give -1, which accepts only an
                    ' exact row.
                    Select Case code.Length
                        Case 0
                            matchCount = 2
                        Case 1
                            matchCount = 2
                        Case 2
                            matchCount = 3
                        Case 3
                            matchCount = 4
                        Case 4
                            matchCount = 6
                        Case 5
                            matchCount = 7
                        Case 6
                            matchCount = 9
                        Case 7
                            matchCount = 10
                        Case 8
                            matchCount = -1
                        Case Else
                            Return False
                    End Select

                    ' We know now that the code passed in is correct, except
                    ' that it is lacking the space characters that go between
                    ' the two character parts, and that only numbers have
                    ' been passed in. Format it.

                    code = CN8.Browser.FormatCn8Code(code).Trim()

                    ' Match the table to the input code.

                    Try
                        With _seTable.Rows
                            Dim row As CN8.Schemas.Cn8Data.SelfExpTextRow
                            For Each row In _seTable.Rows
                                ' The Selected flag is cleared on every row of the shared table on
                                ' each call, not only on the listed rows.
                                row.Selected = False
                            Next
                            Dim count As Integer = .Count - 1

                            ' Now find the row that is equalling the input code.

                            Dim exactRow As CN8.Schemas.Cn8Data.SelfExpTextRow
                            ' This stays 0 only when no exact row exists, since an exact row at
                            ' index 0 still moves it to 1. The special cases below therefore run
                            ' only without an exact match.
                            Dim targetIndex As Integer
                            exactRow = _seTable.FindByCN8Code(code)
                            If exactRow Is Nothing Then
                                ' Eight digits with no exact row give an empty list.
                                If matchCount = -1 Then
                                    Return False
                                End If
                            Else
                                ' Match fully. Import the row into the table of
                                ' displayed completions.

                                targetIndex = .IndexOf(exactRow)
                                ' The exact row is always listed first, and scanning resumes at
                                ' the row after it.
                                _completions.ImportRow(exactRow)
                                targetIndex += 1
                                If matchCount = -1 Then
                                    Return True
                                End If
                            End If

                            ' Now, the target index is the row that needs to begin
                            ' matching from.

                            Dim lastKey As String = Nothing

                            ' First of all, if the target is the top of the table
                            ' (index 0) and the amount to match is 2, copy in all
                            ' the root level items. This code seems to be a special
                            ' case and may be covered by the other code that was 
                            ' added later but hasn't been tested - for now make
                            ' a special case.

                            If targetIndex = 0 Then

                                ' Firstly, if we're looking for two characters, import
                                ' all those that are two characters in length. We can
                                ' probably combine this special case with the general
                                ' case, but it has been tested and seems correct so 
                                ' maybe leave it.

                                If matchCount = 2 Then
                                    ' Every two-character code in the table is listed, whatever
                                    ' single digit was typed, and the general scan is skipped.
                                    Dim tryRow As CN8.Schemas.Cn8Data.SelfExpTextRow
                                    Dim index As Integer
                                    For index = 0 To count
                                        tryRow = CType(.Item(index), CN8.Schemas.Cn8Data.SelfExpTextRow)
                                        If tryRow.CN8Code.Length = 2 Then
                                            _completions.ImportRow(tryRow)
                                        End If
                                    Next
                                    Return True
                                End If

                                ' Case where a complete and partial ninth level code
                                ' is entered. Import all matching ten digits.

                                If matchCount = 10 Then
                                    ' Only full ten-character codes under the same four-digit
                                    ' heading are searched, and the first one starting with the
                                    ' input becomes the only suggestion. The first row outside the
                                    ' heading ends the search with an empty list. If the heading
                                    ' row is missing, or the table ends first, the general scan
                                    ' below runs.
                                    Dim bFour As String
                                    bFour = Strings.Utility.Left(code, 4)
                                    exactRow = _seTable.FindByCN8Code(bFour)
                                    If exactRow IsNot Nothing Then
                                        Dim indexFirst As Integer
                                        indexFirst = .IndexOf(exactRow)
                                        Dim index As Integer
                                        Dim tryRow As CN8.Schemas.Cn8Data.SelfExpTextRow
                                        Dim thisKey As String
                                        For index = indexFirst To count
                                            tryRow = CType(.Item(index), CN8.Schemas.Cn8Data.SelfExpTextRow)
                                            thisKey = tryRow.CN8Code
                                            If Not thisKey.StartsWith(bFour, StringComparison.Ordinal) Then
                                                Return True
                                            Else
                                                If thisKey.Length = matchCount Then
                                                    If thisKey.StartsWith(code, StringComparison.Ordinal) Then
                                                        _completions.ImportRow(tryRow)
                                                        Return True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            ' Collect code entries by incrementing down the list,
                            ' until they are the correct length and not equal to
                            ' the last item found. These are added to the declared
                            ' completions table.

                            Dim candidate As CN8.Schemas.Cn8Data.SelfExpTextRow
                            Dim comparisonCode As String
                            Dim matching As Boolean
                            Dim exactMatch As Boolean
                            Dim i As Integer
                            ' The scan relies on the table being sorted by spaced code. Rows
                            ' starting with the input must sit together, and the first
                            ' non-matching row that sorts after the input ends the loop.
                            For i = targetIndex To count
                                candidate = CType(.Item(i), CN8.Schemas.Cn8Data.SelfExpTextRow)
                                comparisonCode = candidate.CN8Code
                                matching = comparisonCode.StartsWith(code, StringComparison.Ordinal)

                                ' If an exact match occurs, make sure that it is added
                                ' exactly once.

                                If comparisonCode.Length <= matchCount AndAlso matching Then
                                    _completions.ImportRow(candidate)
                                    lastKey = comparisonCode
                                    exactMatch = True

                                    ' In the case where the code is longer, so more than
                                    ' one item can be added, check that we're not duplicating
                                    ' a complete, previously added code. Here, the candidate
                                    ' is supposed to match up to the the longest hierarchy
                                    ' used.

                                ElseIf matching Then
                                    ' Longer rows are all listed until a row within matchCount is
                                    ' found. After that they are dropped when matchCount is 4 or
                                    ' less; above 4, a row is listed only if it is not under the
                                    ' last listed code. With the spaced input "1234 5", "1234 56"
                                    ' is listed and "1234 56 78" is skipped, while "1234 57 10" is
                                    ' listed.
                                    If Not exactMatch Then
                                        _completions.ImportRow(candidate)
                                        lastKey = comparisonCode
                                    Else
                                        If matchCount > 4 Then
                                            If Not comparisonCode.StartsWith(lastKey, StringComparison.Ordinal) Then
                                                _completions.ImportRow(candidate)
                                                lastKey = comparisonCode
                                            End If
                                        End If
                                    End If

                                    ' Drop out if one below the prospective insertion
                                    ' point is reached.

                                ElseIf comparisonCode > code Then
                                    Exit For
                                End If
                            Next
                            Return True
                        End With
                    Catch ex As Exception
                        ' Non-critical errors give False, and any rows already imported stay
                        ' listed.
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then
                            Throw
                        Else
                            Return False
                        End If
                    End Try
                End If
            End If
        End Function

#End Region

    End Class

End Namespace
