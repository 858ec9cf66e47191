Namespace Gui.Grid

    ''' <summary>
    ''' The list grid: a DataGrid over a DataView, drawn by the TextColumns of one ColumnStyles.
    ''' The current row is always selected; Ctrl and Shift clicks (and Ctrl+A) select more rows
    ''' unless SingleSelectionMode is on. Every change of the selection raises SelectionChanged
    ''' with a SelectionEventArgs.
    ''' </summary>
    Public Class ListGrid
        Inherits DataGrid

        Private Shared ReadOnly _listColours() As Color = {Color.Gainsboro, Color.LightGray, Color.Silver}

        Private _styles As ColumnStyles
        Private _singleSelectionMode As Boolean
        Private _sortField As String = String.Empty
        Private _anchor As Integer
        Private _selecting As Boolean
        Private _savedRow As DataRow
        Private _suspendCount As Integer
        Private _raising As Integer
        Private _suspendedSource As Object
        Private _suspendedRow As DataRow
        Private WithEvents _table As DataTable
        Private _firstRowPending As Boolean
        Private WithEvents _manager As CurrencyManager
        Private _heldRows As Integer
        Private Shared ReadOnly _monoSelectedRows As Reflection.FieldInfo = GetType(DataGrid).GetField("selected_rows", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Private Shared ReadOnly _monoRows As Reflection.FieldInfo = GetType(DataGrid).GetField("rows", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

        Public Event SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "Shared"

        Public Shared ReadOnly Property DefaultBackgroundColor() As Color
            Get
                Return Color.Gainsboro
            End Get
        End Property

        Public Shared ReadOnly Property DefaultAlternatingColor() As Color
            Get
                Return Color.LightGray
            End Get
        End Property

        Public Shared ReadOnly Property DefaultEmptyBackgroundColor() As Color
            Get
                Return Color.Silver
            End Get
        End Property

        Public Shared ReadOnly Property DefaultTextColor() As Color
            Get
                Return Color.Black
            End Get
        End Property

        ''' <summary>
        ''' The list colours: 0 rows, 1 alternating rows, 2 the empty area. Applied by
        ''' UseColumnStyles.
        ''' </summary>
        Public Shared Property ListColour(ByVal index As Integer) As Color
            Get
                Return _listColours(index)
            End Get
            Set(ByVal value As Color)
                _listColours(index) = value
            End Set
        End Property

        ''' <summary>
        ''' The row an event sender stands for: a DataRow itself, the row of a DataRowView, or the
        ''' current row of a ListGrid. Nothing otherwise.
        ''' </summary>
        Public Shared Function GetRow(ByVal sender As Object) As DataRow
            If TypeOf sender Is DataRow Then Return CType(sender, DataRow)
            If TypeOf sender Is DataRowView Then Return CType(sender, DataRowView).Row
            If TypeOf sender Is ListGrid Then Return CType(sender, ListGrid).CurrentRow
            Return Nothing
        End Function

#End Region

#Region "Data"

        ''' <summary>The view the grid shows (also while updating is suspended), or Nothing.</summary>
        Public ReadOnly Property DataView() As System.Data.DataView
            Get
                Dim source As Object = DataSource
                If source Is Nothing AndAlso _suspendCount > 0 Then source = _suspendedSource
                If TypeOf source Is System.Data.DataView Then Return CType(source, System.Data.DataView)
                If TypeOf source Is DataTable Then Return CType(source, DataTable).DefaultView
                If TypeOf source Is DataSet Then
                    Dim data As DataSet = CType(source, DataSet)
                    If Not String.IsNullOrEmpty(DataMember) AndAlso data.Tables.Contains(DataMember) Then Return data.Tables(DataMember).DefaultView
                    If data.Tables.Count > 0 Then Return data.Tables(0).DefaultView
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>The row at that position of the view, or Nothing outside it.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal rowIndex As Integer) As DataRow
            Get
                Dim view As System.Data.DataView = DataView
                If view Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= view.Count Then Return Nothing
                Return view(rowIndex).Row
            End Get
        End Property

        Public ReadOnly Property CurrentRow() As DataRow
            Get
                If Not HasSelection Then Return Nothing
                Return DataView(CurrentRowIndex).Row
            End Get
        End Property

        ''' <summary>
        ''' The sort of the view, e.g. "LineNumber DESC". Set before a view is bound, it is only
        ''' kept.
        ''' </summary>
        Public Property SortField() As String
            Get
                Dim view As System.Data.DataView = DataView
                If view Is Nothing Then Return _sortField
                Return view.Sort
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _sortField = value
                Dim view As System.Data.DataView = DataView
                If Not view Is Nothing Then view.Sort = value
            End Set
        End Property

        ''' <summary>
        ''' Detaches the data while it changes in bulk (possibly on another thread); ResumeUpdating
        ''' binds it again and returns to the row that was current. Calls nest.
        ''' </summary>
        Public Sub SuspendUpdating()
            _suspendCount += 1
            If _suspendCount > 1 Then Return
            _suspendedRow = CurrentRow
            _suspendedSource = DataSource
            If Not _suspendedSource Is Nothing Then DataSource = Nothing
        End Sub

        Public Sub ResumeUpdating()
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf ResumeUpdating))
                Return
            End If
            If _suspendCount = 0 Then Return
            _suspendCount -= 1
            If _suspendCount > 0 Then Return
            ' A source bound while suspended stays; otherwise the old one comes back.
            If DataSource Is Nothing AndAlso Not _suspendedSource Is Nothing Then DataSource = _suspendedSource
            Dim row As DataRow = _suspendedRow
            _suspendedSource = Nothing
            _suspendedRow = Nothing
            If Not SelectRow(row) Then RaiseSelectionChanged(String.Empty)
        End Sub

#End Region

#Region "Columns"

        ''' <summary>
        ''' Shows the grid through these styles: the grid's look and the list colours are copied to
        ''' the table style, which becomes the grid's only one.
        ''' </summary>
        Public Sub UseColumnStyles(ByVal styles As ColumnStyles)
            _styles = styles
            TableStyles.Clear()
            If styles Is Nothing Then Return

            BackColor = ListColour(0)
            AlternatingBackColor = ListColour(1)
            BackgroundColor = ListColour(2)

            Dim style As DataGridTableStyle = styles.TableStyle
            style.BackColor = BackColor
            style.AlternatingBackColor = AlternatingBackColor
            style.ForeColor = ForeColor
            style.GridLineColor = GridLineColor
            style.GridLineStyle = GridLineStyle
            style.HeaderBackColor = HeaderBackColor
            style.HeaderFont = HeaderFont
            style.HeaderForeColor = HeaderForeColor
            style.LinkColor = LinkColor
            style.PreferredRowHeight = PreferredRowHeight
            style.RowHeaderWidth = RowHeaderWidth
            style.RowHeadersVisible = RowHeadersVisible
            style.ColumnHeadersVisible = ColumnHeadersVisible
            style.SelectionBackColor = SelectionBackColor
            style.SelectionForeColor = SelectionForeColor
            MapStyle(True)
            TableStyles.Add(style)
            For Each column As DataGridColumnStyle In style.GridColumnStyles
                RemoveHandler column.MappingNameChanged, AddressOf OnColumnMappingNameChanged
                AddHandler column.MappingNameChanged, AddressOf OnColumnMappingNameChanged
            Next
        End Sub

        ' Mono's grid finds the field of each column only while it binds: a column mapped to
        ' another field (or to none) in a bound grid stayed shown, or hidden, as it was (Preview's
        ' sample values unseen, with no scroll bar for them). The style is attached again, which
        ' binds its columns anew.
        Private Sub OnColumnMappingNameChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim style As DataGridTableStyle = CType(sender, DataGridColumnStyle).DataGridTableStyle
            If DataSource Is Nothing OrElse Not TableStyles.Contains(style) Then Return
            TableStyles.Remove(style)
            TableStyles.Add(style)
        End Sub

        ''' <summary>The column of the grid's styles mapped to that field, or Nothing.</summary>
        Public Function Column(ByVal name As String) As DataGridColumnStyle
            If TableStyles.Count = 0 Then Return Nothing
            Return ColumnStyles.FindColumn(TableStyles(0), name)
        End Function

        ''' <summary>
        ''' Sizes every mapped column to its header and widest text; returns the total width of
        ''' the columns.
        ''' </summary>
        Public Function AutoSizeColumns() As Integer
            If TableStyles.Count = 0 Then Return 0
            Dim total As Integer
            Using bitmap As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bitmap)
                For Each style As DataGridColumnStyle In TableStyles(0).GridColumnStyles
                    Dim text As TextColumn = TryCast(style, TextColumn)
                    If Not text Is Nothing AndAlso Not String.IsNullOrEmpty(style.MappingName) Then
                        style.Width = text.MeasureWidth(g, AutoSizeRows)
                    End If
                    total += style.Width
                Next
            End Using
            Return total
        End Function

        Private Const AutoSizeRows As Integer = 1000

        Public ReadOnly Property RowHeight() As Integer
            Get
                Dim height As Integer = PreferredRowHeight
                If TableStyles.Count > 0 Then height = TableStyles(0).PreferredRowHeight
                If GridLineStyle = DataGridLineStyle.Solid Then height += 1
                Return height
            End Get
        End Property

        ' The table style follows the name of the bound table, so the styles apply to any view.
        Private Sub MapStyle(Optional ByVal keepOtherTable As Boolean = False)
            If _styles Is Nothing Then Return
            Dim view As System.Data.DataView = DataView
            If view Is Nothing OrElse view.Table Is Nothing Then Return
            Dim style As DataGridTableStyle = _styles.TableStyle
            If style.MappingName = view.Table.TableName Then Return
            ' Styles named after another table of the bound view's DataSet are set before the grid
            ' is switched to that table; Mono's grid picks its style only while binding.
            If keepOtherTable AndAlso view.Table.DataSet IsNot Nothing AndAlso view.Table.DataSet.Tables.Contains(style.MappingName) Then Return
            Dim attached As Boolean = TableStyles.Contains(style)
            If attached Then TableStyles.Remove(style)
            style.MappingName = view.Table.TableName
            If attached Then TableStyles.Add(style)
        End Sub

        Protected Overrides Sub OnDataSourceChanged(ByVal e As System.EventArgs)
            MapStyle()
            Dim view As System.Data.DataView = DataView
            _table = If(view Is Nothing, Nothing, view.Table)
            ' Mono's grid makes its rows when it binds to another list manager.
            Dim manager As CurrencyManager = If(DataSource Is Nothing OrElse BindingContext Is Nothing, Nothing, TryCast(BindingContext(DataSource, DataMember), CurrencyManager))
            If manager IsNot _manager Then _heldRows = If(manager Is Nothing, 0, manager.Count)
            _manager = manager
            ' It also keeps the numbers of the rows selected in the list it was bound to before:
            ' one past its new rows makes every ResetSelection fail (no move or click then works in
            ' a list bound again with fewer rows). Those numbers are dropped.
            If _monoSelectedRows IsNot Nothing Then
                Dim selected As Hashtable = CType(_monoSelectedRows.GetValue(Me), Hashtable)
                For Each row As Integer In New ArrayList(selected.Keys)
                    If row >= CType(_monoRows.GetValue(Me), Array).Length Then selected.Remove(row)
                Next
            End If
            MyBase.OnDataSourceChanged(e)
        End Sub

        ' Mono's grid renews the rows it holds only when its list manager reports a changed list,
        ' not at the reset that ends a load (Fill): until then it holds fewer rows than the view,
        ' and it can't be asked about the others.
        Private Sub OnListItemChanged(ByVal sender As Object, ByVal e As ItemChangedEventArgs) Handles _manager.ItemChanged
            If e.Index = -1 Then _heldRows = _manager.Count
        End Sub

        ' Mono's grid paints a row again when its values change only while its list manager edits
        ' it: values set in code (Map fields) stayed unseen until the row was painted for another
        ' reason.
        Private Sub OnListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles _manager.ListChanged
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged Then Invalidate()
        End Sub

        ' Mono's grid moves to the first row added to an empty list before it has made the row
        ' (its cell bounds then fail inside the CurrentCell setter, which stays blocked, so the
        ' current row never moves again). The grid lets go of the empty list while that row is
        ' added and binds it again after.
        Private Sub OnRowChanging(ByVal sender As Object, ByVal e As DataRowChangeEventArgs) Handles _table.RowChanging
            If e.Action <> DataRowAction.Add OrElse _suspendCount > 0 OrElse DataSource Is Nothing Then Return
            If DataView.Count > 0 Then Return
            _firstRowPending = True
            SuspendUpdating()
        End Sub

        Private Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs) Handles _table.RowChanged
            If Not _firstRowPending Then Return
            _firstRowPending = False
            ResumeUpdating()
        End Sub

        ' Mono's grid (without a row for new entries) stays on its last row when the list loses
        ' it; its next move (at the reset that ends a save) then fails inside the CurrentCell
        ' setter, which stays blocked: a click highlights a row but no longer makes it current.
        ' The grid moves up from the last row before a row goes.
        Private Sub OnRowDeleting(ByVal sender As Object, ByVal e As DataRowChangeEventArgs) Handles _table.RowDeleting
            If _suspendCount > 0 OrElse DataSource Is Nothing Then Return
            If CurrentRowIndex > 0 AndAlso CurrentRowIndex = DataView.Count - 1 Then CurrentRowIndex -= 1
        End Sub

#End Region

#Region "Selection"

        Public Property SingleSelectionMode() As Boolean
            Get
                Return _singleSelectionMode
            End Get
            Set(ByVal value As Boolean)
                _singleSelectionMode = value
            End Set
        End Property

        Public ReadOnly Property HasSelection() As Boolean
            Get
                Dim view As System.Data.DataView = DataView
                If view Is Nothing Then Return False
                Dim index As Integer = CurrentRowIndex
                Return index >= 0 AndAlso index < view.Count
            End Get
        End Property

        Public ReadOnly Property SelectionCount() As Integer
            Get
                If Not HasSelection Then Return 0
                Dim count As Integer
                For i As Integer = 0 To Math.Min(DataView.Count, _heldRows) - 1
                    If IsSelected(i) Then count += 1
                Next
                If count = 0 Then count = 1
                Return count
            End Get
        End Property

        Public ReadOnly Property HasMultipleSelection() As Boolean
            Get
                Return SelectionCount > 1
            End Get
        End Property

        ''' <summary>
        ''' The current row and position; for MultipleRows and Bounds also the selected rows and the
        ''' first and last selected positions (the current row alone when none is marked).
        ''' Nothing without a current row.
        ''' </summary>
        Public Function GetSelection(ByVal kind As SelectionKind) As Selection
            If Not HasSelection Then Return Nothing
            Dim position As Integer = CurrentRowIndex
            Dim result As New Selection(CurrentRow, position)
            If kind = SelectionKind.SingleRow Then Return result

            Dim view As System.Data.DataView = DataView
            Dim rows As New ArrayList()
            Dim lower As Integer = -1
            Dim upper As Integer = -1
            For i As Integer = 0 To Math.Min(view.Count, _heldRows) - 1
                If IsSelected(i) Then
                    rows.Add(view(i).Row)
                    If lower < 0 Then lower = i
                    upper = i
                End If
            Next
            If rows.Count > 0 Then
                result.MultipleRows = rows
                result.LowerBound = lower
                result.UpperBound = upper
            End If
            Return result
        End Function

        Public Sub RaiseSelectionChanged(ByVal info As String)
            If _suspendCount > 0 Then Return
            _raising += 1
            Try
                RaiseEvent SelectionChanged(Me, New SelectionEventArgs(info))
            Finally
                _raising -= 1
            End Try
        End Sub

        ''' <summary>
        ''' Makes that row the current and only selected one, and raises SelectionChanged; not from
        ''' a SelectionChanged handler of the grid, which made the change itself.
        ''' </summary>
        Public Sub ForceSelect(ByVal row As Integer)
            Dim view As System.Data.DataView = DataView
            If view Is Nothing OrElse row < 0 OrElse row >= view.Count Then Return
            _selecting = True
            Try
                CurrentRowIndex = row
                ResetSelection()
                [Select](row)
                _anchor = row
            Finally
                _selecting = False
            End Try
            If _raising = 0 Then RaiseSelectionChanged(String.Empty)
        End Sub

        ''' <summary>
        ''' Makes the row current and scrolls it to the middle of the grid; select also clears the
        ''' other selected rows.
        ''' </summary>
        Public Sub ScrollToRow(ByVal row As Integer, ByVal [select] As Boolean)
            Dim view As System.Data.DataView = DataView
            If view Is Nothing OrElse row < 0 OrElse row >= view.Count Then Return
            If [select] Then
                ForceSelect(row)
            Else
                CurrentRowIndex = row
            End If
            Dim bar As ScrollBar = VertScrollBar
            If bar Is Nothing OrElse Not bar.Visible Then Return
            Dim first As Integer = row - VisibleRowCount \ 2
            first = Math.Min(first, bar.Maximum - bar.LargeChange + 1)
            first = Math.Max(first, 0)
            bar.Value = first
            GridVScrolled(bar, New ScrollEventArgs(ScrollEventType.ThumbPosition, first))
        End Sub

        ''' <summary>Selects the first row whose shown text in the column starts with value.</summary>
        Public Sub FindAndSelect(ByVal value As String)
            FindAndSelect(value, False, Nothing)
        End Sub

        Public Sub FindAndSelect(ByVal value As String, ByVal column As String)
            FindAndSelect(value, False, column)
        End Sub

        ''' <summary>
        ''' Searches the shown text of the column (without one: the sort column, else the first)
        ''' and selects the first row equal to value, or when not exact the first row starting
        ''' with it. Case is ignored.
        ''' </summary>
        Public Sub FindAndSelect(ByVal value As String, ByVal exact As Boolean, ByVal column As String)
            Dim view As System.Data.DataView = DataView
            If view Is Nothing OrElse String.IsNullOrEmpty(value) OrElse TableStyles.Count = 0 Then Return
            If String.IsNullOrEmpty(column) Then column = SearchColumn()
            Dim style As DataGridColumnStyle = ColumnStyles.FindColumn(TableStyles(0), column)
            Dim text As TextColumn = TryCast(style, TextColumn)
            Dim found As Integer = -1
            For i As Integer = 0 To view.Count - 1
                Dim shown As String
                If Not text Is Nothing Then
                    shown = text.GetText(view(i))
                ElseIf Not column Is Nothing AndAlso view.Table.Columns.Contains(column) Then
                    shown = Convert.ToString(view(i)(column), Globalization.CultureInfo.CurrentCulture)
                Else
                    Return
                End If
                If String.Equals(shown, value, StringComparison.OrdinalIgnoreCase) Then
                    found = i
                    Exit For
                End If
                If Not exact AndAlso found < 0 AndAlso shown.StartsWith(value, StringComparison.OrdinalIgnoreCase) Then found = i
            Next
            If found >= 0 Then ForceSelect(found)
        End Sub

        Public Sub FindExact(ByVal value As String)
            FindAndSelect(value, True, Nothing)
        End Sub

        Public Sub SaveSelection()
            _savedRow = CurrentRow
        End Sub

        ''' <summary>Selects the saved row again wherever it now is in the view.</summary>
        Public Sub RestoreSelection()
            SelectRow(_savedRow)
        End Sub

        ' The first field of the sort, without brackets and direction; else the first column.
        Private Function SearchColumn() As String
            Dim sort As String = SortField
            If Not String.IsNullOrEmpty(sort) Then
                Dim field As String = sort.Split(","c)(0).Trim()
                Dim blank As Integer = field.LastIndexOf(" "c)
                If blank > 0 AndAlso (field.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) OrElse field.EndsWith(" ASC", StringComparison.OrdinalIgnoreCase)) Then
                    field = field.Substring(0, blank).Trim()
                End If
                Return field.Trim("["c, "]"c)
            End If
            If TableStyles.Count > 0 AndAlso TableStyles(0).GridColumnStyles.Count > 0 Then
                Return TableStyles(0).GridColumnStyles(0).MappingName
            End If
            Return Nothing
        End Function

        Private Function SelectRow(ByVal row As DataRow) As Boolean
            If row Is Nothing Then Return False
            Dim view As System.Data.DataView = DataView
            If view Is Nothing Then Return False
            For i As Integer = 0 To view.Count - 1
                If view(i).Row Is row Then
                    ForceSelect(i)
                    Return True
                End If
            Next
            Return False
        End Function

        Protected Overrides Sub OnCurrentCellChanged(ByVal e As System.EventArgs)
            MyBase.OnCurrentCellChanged(e)
            If _selecting OrElse Not HasSelection Then Return
            Dim row As Integer = CurrentRowIndex
            MarkRows(row, Control.ModifierKeys And Keys.Shift)
            RaiseSelectionChanged(String.Empty)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' Mono's click focuses a control only when it becomes the window's active control: the
            ' grid that already was, when its window has no keyboard (after a message box that opened
            ' while no control had it, e.g. as the list opened), stays without it and the shortcuts
            ' do nothing.
            If Not Focused Then Focus()
            Dim hit As HitTestInfo = HitTest(e.X, e.Y)
            Dim onRow As Boolean = e.Button = MouseButtons.Left AndAlso hit.Row >= 0 AndAlso _
                (hit.Type = HitTestType.Cell OrElse hit.Type = HitTestType.RowHeader)
            Dim modifiers As Keys = Control.ModifierKeys
            _selecting = onRow
            Try
                MyBase.OnMouseDown(e)
            Finally
                _selecting = False
            End Try
            If Not onRow Then Return
            Dim view As System.Data.DataView = DataView
            If view Is Nothing OrElse hit.Row >= view.Count Then Return
            _selecting = True
            Try
                If CurrentRowIndex <> hit.Row Then CurrentRowIndex = hit.Row
                MarkRows(hit.Row, modifiers)
            Finally
                _selecting = False
            End Try
            RaiseSelectionChanged(String.Empty)
        End Sub

        ' Plain: only this row. Shift: the rows from the anchor. Control: this row toggles.
        Private Sub MarkRows(ByVal row As Integer, ByVal modifiers As Keys)
            If _singleSelectionMode OrElse (modifiers And (Keys.Shift Or Keys.Control)) = Keys.None Then
                ResetSelection()
                [Select](row)
                _anchor = row
            ElseIf (modifiers And Keys.Shift) <> Keys.None Then
                ResetSelection()
                Dim count As Integer = DataView.Count
                For i As Integer = Math.Min(_anchor, row) To Math.Min(Math.Max(_anchor, row), count - 1)
                    [Select](i)
                Next
            Else
                If IsSelected(row) Then UnSelect(row) Else [Select](row)
                _anchor = row
            End If
        End Sub

        ' Mono's grid moves its current cell on Tab and the arrow keys even when it holds no row,
        ' and fails there: keys on an empty grid do nothing.
        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            If _heldRows = 0 Then Return False
            Return MyBase.ProcessDialogKey(keyData)
        End Function

        ''' <summary>Ctrl+A selects every row and raises SelectionChanged with info "ctrl-a".</summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As Keys) As Boolean
            If keyData = (Keys.Control Or Keys.A) AndAlso Not _singleSelectionMode AndAlso HasSelection Then
                For i As Integer = 0 To DataView.Count - 1
                    [Select](i)
                Next
                RaiseSelectionChanged("ctrl-a")
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

#End Region

    End Class

End Namespace
