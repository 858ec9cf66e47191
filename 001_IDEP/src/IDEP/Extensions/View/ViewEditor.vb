' Lets the user choose, for each return category, which fields a list view shows and in what
' order, working on the per-user view settings table. A categories grid drives two grids over that
' same table: FillUnusedFields filters one view to the selected category's rows with Used = True
' (sorted by Order) and the other to rows with Used = False (sorted by Field). The add, remove,
' move and renumber buttons change only the Used and Order columns, so rows move between grids
' without being copied. OnSetupForm must load the table and build both field grids before it
' selects a category, because that selection refilters them. OK saves through ViewManager.SaveView
' and sets ListsAffected, while Cancel with pending edits asks for confirmation and rejects them.
Imports System.ComponentModel
Imports Rows
Imports System.Collections
Imports IDEP.Context
Imports IDEP.Types
Imports IDEP.Schemas.ViewSettings
Imports ViewX
Imports Localisation

Namespace IDEP.Extensions.View

Public Class ViewEditor
    Inherits DetailsForm

    ''' <summary>
    ''' Upper limit for a field's order: the Order validator rejects values above it and the down
    ''' button stops there.
    ''' </summary>
    Const MAX_ORDER As Integer = 50
    Private _categoryStyles As Gui.Grid.ColumnStyles
    Private _categoryView As System.Data.DataView
    Private _unusedStyles As Gui.Grid.ColumnStyles
    Private _unusedView As System.Data.DataView
    Private _usedStyles As Gui.Grid.ColumnStyles
    Private _usedView As System.Data.DataView
    ''' <summary>
    ''' Backs both field views, so flipping a row's Used flag moves it from one grid to the other.
    ''' </summary>
    Private _userTable As ViewSettingsDataTable
    ''' <summary>
    ''' Code of the selected category, read from column 0 of the selected row; used as the filter
    ''' value and as the key when rows are looked up or added.
    ''' </summary>
    Private _category As String
    ''' <summary>
    ''' Set only in OnOkClick after a save, and read through ListsAffected.
    ''' </summary>
    Private _listsAffected As Boolean

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
        SetIcon(MenuHandling.ImageIndex.Settings)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
    End Sub

    Public ReadOnly Property ListsAffected() As Boolean
        Get
            Return _listsAffected
        End Get
    End Property

    ''' <summary>
    ''' Disposes each owned grid style and view; the null checks let it run before setup or more
    ''' than once.
    ''' </summary>
    Private Sub Cleanup()

        If _categoryStyles IsNot Nothing Then
            _categoryStyles.Dispose()
            _categoryStyles = Nothing
        End If
        If _categoryView IsNot Nothing Then
            _categoryView.Dispose()
            _categoryView = Nothing
        End If
        If _unusedStyles IsNot Nothing Then
            _unusedStyles.Dispose()
            _unusedStyles = Nothing
        End If
        If _usedStyles IsNot Nothing Then
            _usedStyles.Dispose()
            _usedStyles = Nothing
        End If
        If _usedView IsNot Nothing Then
            _usedView.Dispose()
            _usedView = Nothing
        End If
        If _unusedView IsNot Nothing Then
            _unusedView.Dispose()
            _unusedView = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Display text for the Field column: Nothing or DBNull gives an empty string, a missing
    ''' caption gives Nothing, and a caption with a leading "»" loses that character, e.g. "»Weight"
    ''' becomes "Weight".
    ''' </summary>
    Private Function LookupFieldName(ByVal value As Object) As String

        If value Is Nothing OrElse value Is DBNull.Value Then
            Return String.Empty
        Else

            ' In category "E" two stored field names are shown under different caption keys; the
            ' stored value itself is not changed.
            If _category = "E" Then
                If "InvoiceValue".Equals(value) Then
                    value = "EtsIncomeValue"
                ElseIf "StatisticalValue".Equals(value) Then
                    value = "EtsExpenditureValue"
                End If
            End If

            Dim fldNm As String = Localisation.ResourceManager.GetCaption(value.ToString(), "FieldName")
            If fldNm Is Nothing Then
                Return Nothing
            ElseIf fldNm.StartsWith("»") Then
                Return fldNm.Substring(1)
            Else
                Return fldNm
            End If
        End If
    End Function

    ''' <summary>
    ''' Cell validator for the Order column: accepts only values greater than 0 and at most
    ''' MAX_ORDER, so 0 and 51 fail while 1 and 50 pass; a Nothing value fails.
    ''' </summary>
    Private Function FieldOrderValidator(ByVal currentValue As Object, ByVal originalValue As Object, ByVal rowNum As Integer, ByVal colNum As Integer) As Boolean
        If currentValue Is Nothing Then
            Return False
        Else
            Dim newVal As Decimal = Jalvedor.Alternative.ToDecimal(currentValue.ToString())
            If newVal <= 0 Or newVal > MAX_ORDER Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the read-only, single-selection categories grid from the categories cache and sizes
    ''' it to its content, then fits the comments label into the space to its left.
    ''' </summary>
    Private Sub SetupCategories()

        _categoryView = Caching.CacheManager.GetDataView(OverallContext.CategoriesCache, _
                                                 New Caching.CacheColumn() {Caching.CacheColumn.Key, _
                                                 Caching.CacheColumn.Extra, Caching.CacheColumn.Description}, _
                                                 New String() {Nothing, "ReturnCategory", "Description"})

        _categoryStyles = New Gui.Grid.ColumnStyles(OverallContext.CategoriesCache.Name, ContextName)
        _categoryStyles.CenterColumns = "|ReturnCategory|"
        _categoryStyles.Add("ReturnCategory", Gui.Grid.ColumnType.Text)
        _categoryStyles.Add("Description", Gui.Grid.ColumnType.Text)

        grdCategories.UseColumnStyles(_categoryStyles)
        grdCategories.DataSource = _categoryView
        grdCategories.SortField = "ReturnCategory"
        grdCategories.SingleSelectionMode = True
        grdCategories.ReadOnly = True

        Dim pad As Integer = Gui.LayoutManager.VerticalMargin(grpCategories)
        ' One row more than the cache count plus 4 pixels, e.g. 3 categories at row height 20
        ' gives 84 pixels.
        grdCategories.Height = (OverallContext.CategoriesCache.Count + 1) * grdCategories.RowHeight + 4
        grdCategories.Width = grdCategories.AutoSizeColumns() + grdCategories.RowHeaderWidth + 6
        ' Right-aligns the grid 20 pixels from the form's right edge; the label's width is then
        ' whatever remains to its left.
        grdCategories.Left = Me.Width - grdCategories.Width - 20
        grdCategories.Top = pad
        grpCategories.Height = grdCategories.Height + 2 * pad

        lblComments.Top = grdCategories.Top
        lblComments.Height = grdCategories.Height
        lblComments.Left = Gui.LayoutManager.HorizontalSpacing
        lblComments.Width = grdCategories.Left - lblComments.Left

    End Sub

    ''' <summary>
    ''' Builds the read-only unused-fields grid; it needs _userTable, so it does nothing when there
    ''' are no user settings.
    ''' </summary>
    Private Sub SetupUnusedFields()

        If _userTable IsNot Nothing Then
            _unusedStyles = New Gui.Grid.ColumnStyles("ViewSettings")
            _unusedStyles.AddL("Field", AddressOf LookupFieldName)
            _unusedStyles.Column("Field").HeaderText = Localisation.ResourceManager.GetCaption("UnusedFields", ContextName)

            ' Stretches the single Field column across the grid, leaving room for a vertical
            ' scroll bar.
            _unusedStyles.Column("Field").Width = grdUnused.Width - SystemInformation.VerticalScrollBarWidth - 12
            grdUnused.UseColumnStyles(_unusedStyles)

            _unusedView = New System.Data.DataView(_userTable)
            _unusedView.Sort = "Field"
            _unusedView.AllowEdit = False
            _unusedView.AllowDelete = False
            _unusedView.AllowNew = False
            grdUnused.DataSource = _unusedView
        End If
    End Sub

    ''' <summary>
    ''' Builds the used-fields grid, where only Order is meant to be edited; the view is sorted by
    ''' Order, which GetHighestOrder, FindRow and btnRenumber_Click rely on.
    ''' </summary>
    Private Sub SetupUsedFields()

        If _userTable IsNot Nothing Then
            _usedStyles = New Gui.Grid.ColumnStyles("ViewSettings")
            _usedStyles.AddL("Field", AddressOf LookupFieldName)
            _usedStyles.Column("Field").HeaderText = Localisation.ResourceManager.GetCaption("UsedFields", ContextName)
            _usedStyles.Add("Order", Gui.Grid.ColumnType.Text)
            _usedStyles.Column("Order").HeaderText = Localisation.ResourceManager.GetCaption("FieldOrder", ContextName)
            ' Index 1 is the Order column, the second one added, so its edits go through
            ' FieldOrderValidator.
            _usedStyles(1) = New Gui.Grid.CellValidator(AddressOf Me.FieldOrderValidator)


            grdUsed.UseColumnStyles(_usedStyles)

            _usedView = New System.Data.DataView(_userTable)
            _usedView.Sort = "Order"
            _usedView.AllowEdit = True
            _usedView.AllowDelete = False
            _usedView.AllowNew = False
            grdUsed.DataSource = _usedView
            grdUsed.AutoSizeColumns()
        End If
    End Sub

    Protected Overrides Sub OnSetupForm()
        ' Loaded first because every Setup method and button handler checks _userTable before
        ' touching the field grids.
        _userTable = ViewManager.Instance(OverallContext.MemberState).UserSettings

        grdCategories.AllowSorting = False

        grdUsed.AllowSorting = False
        grdUnused.AllowSorting = False

        SetupCategories()
        SetupUsedFields()
        SetupUnusedFields()

        ' Selecting a category raises SelectionChanged, which filters both field grids; the
        ' arrival category is preferred, and the dispatch category is used when arrival is Null.
        If PsiContext.IsPresent Then
            If PsiContext.Current.CategoryArrival <> ReturnCategory.Null Then
                grdCategories.FindAndSelect(IDEP.Types.TypeConverter.ToString(PsiContext.Current.CategoryArrival), "ReturnCategory")
            Else
                grdCategories.FindAndSelect(IDEP.Types.TypeConverter.ToString(PsiContext.Current.CategoryDispatch), "ReturnCategory")
            End If
        Else
            ' With no current context, both views are filtered by a placeholder category name
            ' instead of staying unfiltered over every row.
            FillUnusedFields(Nothing)
        End If

        btnUp.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonUp))
        btnDown.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonDown))

        btnAdd.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonRight))
        btnRemove.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonLeft))
        btnAddAll.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllRight))
        btnRemoveAll.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllLeft))

        ' Without user settings the dialog can only be looked at: field grids, move buttons and OK
        ' are hidden or disabled.
        If _userTable Is Nothing Then
            grdUnused.Visible = False
            grdUsed.Visible = False
            OkButton.Enabled = False
            pnlButs.Visible = False
        Else
            ' Marks the loaded state as unchanged, so HasChanges reports only edits made in this
            ' dialog and RejectChanges on cancel returns to this point.
            _userTable.AcceptChanges()
        End If

        Gui.LayoutManager.Position(btnRenumber, GroupButtons, Gui.LayoutManager.AttachPosition.Left)
        btnRenumber.Top = OkButton.Top

        ViewX.Manager.CenterForm(Me)
    End Sub

    ''' <summary>
    ''' Filters both views on the same category with opposite Used values, so each row of that
    ''' category shows in exactly one grid; Nothing is replaced by a placeholder name.
    ''' </summary>
    Private Sub FillUnusedFields(ByVal category As String)

        If _usedView IsNot Nothing AndAlso _unusedView IsNot Nothing Then

            If category Is Nothing Then
                category = "niks"
            End If
            ' Mono's grids show the rows a new filter brings only when bound again (as ListGrid
            ' does for the first row of an empty list).
            grdUsed.SuspendUpdating()
            grdUnused.SuspendUpdating()
            _usedView.RowFilter = "Category = '" & category & "' AND Used = True"
            _usedView.Sort = "Order"
            grdUsed.ResumeUpdating()

            ' Repaints the used grid as soon as its updating resumes, before the unused grid is
            ' refiltered.
            grdUsed.Refresh()

            _unusedView.RowFilter = "Category = '" & category & "' AND Used = False"
            _unusedView.Sort = "Field"
            grdUnused.ResumeUpdating()
            grdUnused.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected used field one place up by swapping orders with the row holding order -
    ''' 1; when no row has that order it just decrements, e.g. orders 1 and 3 become 1 and 2. A
    ''' field at order 1 stays put.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUp.Click

        Dim sel As Gui.Grid.Selection = grdUsed.GetSelection(Gui.Grid.SelectionKind.SingleRow)
        If sel IsNot Nothing Then
            Dim row As System.Data.DataRow = sel.Row
            If row IsNot Nothing Then
                Dim order As Integer = CType(row("Order"), Integer)
                Dim fldName As String = row("Field").ToString()
                If order > 1 Then
                    Dim newOrder As Integer = CType(row("Order"), Integer) - 1
                    Dim row2 As System.Data.DataRow = FindRow(newOrder, True)
                    If row2 IsNot Nothing Then
                        row2("Order") = order
                    End If
                    row("Order") = newOrder
                End If
                ' The sort by Order moves the row to another index, so it is selected again by
                ' field name.
                SelectFieldName(fldName)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same as btnUp_Click in the other direction, stopping at MAX_ORDER instead of 1.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDown.Click

        Dim sel As Gui.Grid.Selection = grdUsed.GetSelection(Gui.Grid.SelectionKind.SingleRow)
        If sel IsNot Nothing Then
            Dim row As System.Data.DataRow = sel.Row
            If row IsNot Nothing Then
                Dim order As Integer = CType(row("Order"), Integer)
                Dim fldName As String = row("Field").ToString()
                If order < MAX_ORDER Then
                    Dim newOrder As Integer = CType(row("Order"), Integer) + 1
                    Dim row2 As System.Data.DataRow = FindRow(newOrder, False)
                    If row2 IsNot Nothing Then
                        row2("Order") = order
                    End If
                    row("Order") = newOrder
                End If
                SelectFieldName(fldName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear search of the used view for a row with the given order; going up scans from the end
    ''' and going down from the start, so with duplicate orders the last or first match respectively
    ''' is returned, and Nothing when none matches.
    ''' </summary>
    Private Function FindRow(ByVal newOrder As Integer, ByVal goingUp As Boolean) As System.Data.DataRow
        Dim fromIdx As Integer
        Dim toIdx As Integer
        Dim stp As Integer
        If goingUp Then
            fromIdx = _usedView.Count - 1 'zero based
            toIdx = 0
            stp = -1
        Else
            fromIdx = 0 'zero based
            toIdx = _usedView.Count - 1
            stp = 1
        End If
        For ix As Integer = fromIdx To toIdx Step stp
            Dim row As System.Data.DataRow = _usedView.Item(ix).Row
            Dim order As Integer = CType(row("Order"), Integer)
            If newOrder = order Then
                Return row
            End If
        Next
        Return Nothing
    End Function

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        AddToUsedFields(False)
    End Sub
    Private Sub btnAddAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
        AddToUsedFields(True)
    End Sub
    Private Sub btnRemoveAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
        AddToUnusedFields(True)
    End Sub
    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        AddToUnusedFields(False)
    End Sub

    ''' <summary>
    ''' Moves the selected unused fields, or every one when all is True, to the end of the used
    ''' list, numbering them on from the current highest order, e.g. highest 4 and two fields gives
    ''' 5 and 6.
    ''' </summary>
    Private Sub AddToUsedFields(ByVal all As Boolean)
        If _userTable IsNot Nothing AndAlso _unusedView IsNot Nothing AndAlso _usedView IsNot Nothing Then

            Dim order As Integer = GetHighestOrder()
            Dim updRows As New ArrayList
            Dim selIdx As Integer = -1
            Dim fldName As String = Nothing

            For unIdx As Integer = 0 To _unusedView.Count - 1
                If grdUnused.IsSelected(unIdx) OrElse all Then
                    selIdx = unIdx
                    Dim row As System.Data.DataRow = _unusedView.Item(unIdx).Row
                    fldName = row("Field").ToString()
                    Dim fldOrder As Integer = CType(row("Order"), Integer)
                    order += 1
                    fldOrder = order
                    Dim usedRow As ViewSettingsRow
                    usedRow = _userTable.FindByCategoryField(_category, fldName)
                    If usedRow Is Nothing Then
                        ' No row yet for this category and field: a new one is added already
                        ' marked used.
                        _userTable.AddViewSettingsRow(_category, fldName, fldOrder, False, CBool(row("Center")), True)
                    Else
                        usedRow.Order = fldOrder
                        ' Used is set only after the loop, because clearing a row from the
                        ' filtered unused view during the loop would shift the indices still being
                        ' read.
                        updRows.Add(row)
                    End If
                End If
            Next

            For Each row As ViewSettingsRow In updRows
                row.Used = True
            Next

            If Not all Then
                ' After a single move the same index now holds the next unused field, so selecting
                ' it lets the user keep adding; the bounds check covers the view having shrunk.
                If selIdx >= 0 AndAlso selIdx < _unusedView.Count Then
                    grdUnused.Select(selIdx)
                End If
            End If
            If Not all Then
                SelectFieldName(fldName)
            End If
            grdUsed.Refresh()
            grdUnused.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection on every used row and selects those whose Field equals fieldName;
    ''' Nothing leaves the selection as it is.
    ''' </summary>
    Private Sub SelectFieldName(ByVal fieldName As String)
        If fieldName IsNot Nothing Then
            For uIx As Integer = 0 To _usedView.Count - 1
                grdUsed.UnSelect(uIx)
                If fieldName.Equals(_usedView.Item(uIx).Row("Field")) Then
                    grdUsed.ForceSelect(uIx)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected used fields, or every one when all is True, back to the unused list;
    ''' mandatory rows are skipped and stay used, and the order of moved rows is kept.
    ''' </summary>
    Private Sub AddToUnusedFields(ByVal all As Boolean)
        If _userTable IsNot Nothing AndAlso _unusedView IsNot Nothing AndAlso _usedView IsNot Nothing Then
            Dim updRows As New ArrayList
            Dim selIdx As Integer = -1
            Dim fldName As String = Nothing

            For usIx As Integer = 0 To _usedView.Count - 1
                If grdUsed.IsSelected(usIx) OrElse all Then
                    Dim row As System.Data.DataRow = _usedView.Item(usIx).Row
                    If Not CBool(row("Mandatory")) Then
                        selIdx = usIx
                        fldName = row("Field").ToString()
                        Dim usedRow As ViewSettingsRow
                        usedRow = _userTable.FindByCategoryField(_category, fldName)
                        If usedRow Is Nothing Then
                            _userTable.AddViewSettingsRow(_category, fldName, CType(row("Order"), Integer), False, CBool(row("Center")), False)
                        Else
                            ' Used is set only after the loop, so the filtered used view does not
                            ' shrink while it is being indexed.
                            updRows.Add(row)
                        End If
                    End If
                End If
            Next

            For Each row As ViewSettingsRow In updRows
                row.Used = False
            Next

            ' Selects what is now at the last moved index in the used grid and the moved field
            ' itself in the unused grid.
            If Not all AndAlso selIdx >= 0 AndAlso selIdx < _usedView.Count Then
                grdUsed.ForceSelect(selIdx)
            End If
            If Not all AndAlso fldName IsNot Nothing Then
                grdUnused.FindAndSelect(fldName, "Field")
            End If
            grdUsed.Refresh()
            grdUnused.Refresh()


        End If
    End Sub

    ''' <summary>
    ''' The used view is sorted by Order, so the last row holds the highest order; an empty or
    ''' unbound view gives 0, making the first added field order 1.
    ''' </summary>
    Private Function GetHighestOrder() As Integer

        If grdUsed.DataView Is Nothing Then
            Return 0
        ElseIf grdUsed.DataView.Count = 0 Then
            Return 0
        Else
            Return CType(grdUsed.DataView.Item(grdUsed.DataView.Count - 1).Row("Order"), Integer)
        End If
    End Function

    ''' <summary>
    ''' Applies a newly chosen category to both field grids; a selection without a row is ignored.
    ''' </summary>
    Private Sub grdCategories_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdCategories.SelectionChanged
        Try

            Dim row As System.Data.DataRow = Gui.Grid.ListGrid.GetRow(sender)
            If row IsNot Nothing Then
                _category = Rows.Utility.GetString(row, 0)
                If _usedView IsNot Nothing Then
                    FillUnusedFields(_category)
                End If
            Else
                Return
            End If
        Catch ex As Exception
            ' Every error is reported, but only critical ones are rethrown; the rest are swallowed
            ' so the dialog stays open.
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
        End Try

    End Sub

    Private Function HasChanges() As Boolean
        If _userTable Is Nothing Then
            Return False
        Else

            ' Checks the whole DataSet of the settings table; since setup accepted its changes,
            ' this means edits since the dialog opened.
            Return _userTable.DataSet.HasChanges()
        End If

    End Function

    Protected Overrides Sub OnOkClick()
        ' Saves only when something changed, and records that through ListsAffected.
        If HasChanges() Then
            ViewManager.SaveView()
            _listsAffected = True
        End If
    End Sub

    Private Sub Preferences_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Only a cancel with pending edits asks first: declining keeps the form open, confirming
        ' discards every change back to the state accepted at setup.
        If DialogResult = System.Windows.Forms.DialogResult.Cancel AndAlso HasChanges() Then
            e.Cancel = Not Localisation.Message.Confirm("ConfirmCancel", Me.Text)
            If Not e.Cancel Then
                _userTable.RejectChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renumbers the used fields 1 to n in their current order, closing gaps and duplicates, e.g.
    ''' 2, 5, 9 becomes 1, 2, 3, and keeps the same field selected.
    ''' </summary>
    Private Sub btnRenumber_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRenumber.Click

        If _usedView IsNot Nothing Then

            Dim fldName As String = Nothing
            Dim selection As Gui.Grid.Selection = grdUsed.GetSelection(Gui.Grid.SelectionKind.SingleRow)
            If Not selection Is Nothing AndAlso Not selection.Row Is Nothing Then
                fldName = selection.Row.Item("Field").ToString()
            End If

            _usedView.Sort = "Order"
            grdUsed.Refresh()

            ' Rows are copied out first because writing Order into a view sorted by Order re-sorts
            ' it, which would change the index positions mid-loop; an empty view gives an empty
            ' array.
            Dim rows(_usedView.Count - 1) As System.Data.DataRow
            For i As Integer = 0 To _usedView.Count - 1
                rows(i) = _usedView.Item(i).Row
            Next
            For i As Integer = 0 To rows.Length - 1
                rows(i)("Order") = i + 1
            Next

            grdUsed.Refresh()

            SelectFieldName(fldName)

        End If
    End Sub
End Class
End Namespace
