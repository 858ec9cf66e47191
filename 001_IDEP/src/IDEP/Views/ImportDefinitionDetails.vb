' Edits one import definition: its header settings are bound to entry controls, and two grids list
' the fields of the import. The used-fields grid is bound to the field set's UsedFieldsTable and
' holds each field's position in the file; the unused-fields grid is a local table of the
' prototype fields for the chosen import type that are not yet used. Buttons and drag and drop
' move names between the two grids, and the Up and Down buttons reorder the used fields. Preview
' opens the import file and keeps up to ROWS_TO_TRY sample rows in _tryDataTable; while those rows
' are shown, the used grid's column 3 has a MappingName, removed fields turn into "**n"
' placeholder rows instead of being deleted, and Map Fields can score every unused field against
' every file column and assign the best. The shared sample state (_tryDataTable,
' _currentSampleRow, _colsToMap, _dumNum, _insertedAt) is cleared in the Evaluated handler
' whenever the path name changes.
Imports Microsoft.VisualBasic
Imports System
Imports System.Globalization
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms

Namespace IDEP.Views
    ''' <summary>
    ''' Rows of UsedFieldsTable are read by index throughout: 0 is the field order (1-based file
    ''' column), 1 the field name, 2 the field length, 3 the definition's key field value and 4 a
    ''' copy of the order that every order change keeps in step with column 0.
    ''' </summary>
    Public Class ImportDefinitionDetails

        ''' <summary>
        ''' Declared WithEvents so that ImportTypeChanged and myFieldSet_Evaluated receive the
        ''' record's events; it is set only by the actor constructor.
        ''' </summary>
        Private WithEvents myFieldSet As FieldSets.ImportDefinitionRecord
        Private _usedFieldscols As Gui.Grid.ColumnStyles
        Private _unUsedFieldscols As Gui.Grid.ColumnStyles
        ''' <summary>
        ''' Rebuilt on every OnUpdateView with a single string column, FieldName;
        ''' FillUnusedFieldsGrid refills it, and rows are deleted from it when their field becomes
        ''' used.
        ''' </summary>
        Private _unUsedFieldsTable As DataTable

        ''' <summary>
        ''' Holds the preview's sample rows. It stays Nothing until a preview loads data, and it is
        ''' disposed and reset when the path name changes or loading fails.
        ''' </summary>
        Private _tryDataTable As DataTable
        ''' <summary>
        ''' The sample row whose cells appear in the FieldValue column. LookupFieldValue reads it by
        ''' field order, and MoveToPosition or the preview sets it.
        ''' </summary>
        Private _currentSampleRow As DataRow
        ''' <summary>
        ''' Caps the sample rows read from Access or Excel tables and from text readers.
        ''' HandleTryData also uses it to build ROWS_TO_TRY + 1 text columns, Col00 to Col100.
        ''' </summary>
        Private Const ROWS_TO_TRY As Integer = 100
        ''' <summary>
        ''' Sentinel written into the Map Fields score matrix to mark a file column or a candidate
        ''' field as already assigned, so that neither is chosen twice.
        ''' </summary>
        Private Const ALREADYASSIGNED As Integer = -66666
        ''' <summary>
        ''' Number of file columns seen in the sample. Text previews only ever raise it through
        ''' Math.Max, so it can keep a higher count from an earlier preview until a path change
        ''' resets it to 0.
        ''' </summary>
        Private _colsToMap As Integer

        ''' <summary>
        ''' Leaves myFieldSet Nothing, while the view methods below dereference it without checking,
        ''' so a usable view comes from the actor constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal actor As Actors.ImportDefinitionActor, ByVal listActor As ActorX.ListActor)
            MyBase.New(actor, listActor)
            InitializeComponent()
            ' ContextName, set here, later keys the browse prompt caption and the field-set error
            ' message.
            AssignContextName("ImportDefinition")
            If Not actor Is Nothing Then
                myFieldSet = actor.FieldSet
            End If
            ' Called even when the actor is Nothing; ConnectControls does nothing for a Nothing
            ' record.
            ConnectControls(myFieldSet)
        End Sub

        ''' <summary>
        ''' Grid lookup for the FieldName column. Placeholder rows ("**n") and empty cells show
        ''' blank; other names are looked up as resource captions and a leading "»" is stripped, so
        ''' a caption "»Name" shows as "Name".
        ''' </summary>
        Private Function LookupFieldName(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value OrElse value.ToString().StartsWith("**") Then Return String.Empty
            Dim name As String = Nothing
            ' For the two listed member states, with a valid import type, the caption section is
            ' the import type value, so the same field can be labelled per import type; otherwise
            ' the shared "FieldName" section is used.
            If (Context.OverallContext.MemberState = Culture.EU.MemberState.LU OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.DK) _
            AndAlso ((Not myFieldSet Is Nothing) AndAlso Not myFieldSet.ImportType Is Nothing) AndAlso myFieldSet.ImportType.IsValid Then
                name = Localisation.ResourceManager.GetCaption(value.ToString(), myFieldSet.ImportType.Value)
            Else
                name = Localisation.ResourceManager.GetCaption(value.ToString(), "FieldName")
            End If
            ' A name with no caption stays Nothing rather than falling back to the raw field name.
            If name Is Nothing Then Return Nothing
            If name.StartsWith("»") Then
                Return name.Substring(1)
            Else
                Return name
            End If
        End Function

        ''' <summary>
        ''' Grid lookup for the FieldValue column. It is passed the row's field order and returns
        ''' that file column's cell from the current sample row; with no sample loaded it returns an
        ''' empty string.
        ''' </summary>
        Private Function LookupFieldValue(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
            If _currentSampleRow Is Nothing Then Return String.Empty
            ' The field order is 1-based and ItemArray is 0-based, so order 3 reads ItemArray(2).
            Dim colNum As Integer = CInt(value) - 1
            If colNum < 0 Then
                ' An order of 0 or below has no matching column and is shown bracketed, so order 0
                ' appears as "[[0]]".
                Return "[[" & value.ToString() & "]]"
            ElseIf colNum >= _currentSampleRow.ItemArray.Length Then
                ' An order past the sample's last column shows blank instead of throwing.
                Return ""
            Else
                Return _currentSampleRow.ItemArray(colNum).ToString()
            End If
        End Function

        ''' <summary>
        ''' Rebuilds both grids from the current field set. The used-grid columns are, by index,
        ''' FieldOrder (0), FieldName (1), FieldLength (2) and FieldValue (3); the index-based code
        ''' elsewhere depends on this order.
        ''' </summary>
        Protected Overrides Sub OnUpdateView()

            grdUsedFields.AllowSorting = False
            _usedFieldscols = New Gui.Grid.ColumnStyles("ImportFields")

            With _usedFieldscols
                .Add("FieldOrder", Gui.Grid.ColumnType.Text)
                .AddL("FieldName", AddressOf LookupFieldName)
                .Add("FieldLength", Gui.Grid.ColumnType.Text)
                ' In Consult mode the cells get no validators, so edits in the order and length
                ' columns are not checked or flagged as changes here.
                If Actor.Mode <> ActorX.Mode.Consult Then
                    .Item(0) = AddressOf FieldOrderValidator
                    .Item(2) = AddressOf FieldLengthValidator
                End If

                .Column("FieldOrder").Alignment = HorizontalAlignment.Right
                .Column("FieldLength").Alignment = HorizontalAlignment.Right

                ' FieldValue starts hidden with zero width and no MappingName. btnPreview_Click
                ' maps it to "FieldValue" once sample rows exist, and elsewhere a non-empty
                ' MappingName on column 3 is the test for "sample loaded".
                .AddL("FieldValue", AddressOf LookupFieldValue)
                .Column("FieldValue").Alignment = HorizontalAlignment.Right
                .Column("FieldValue").Width = 0
                .Column("FieldValue").MappingName = Nothing

            End With
            grdUsedFields.UseColumnStyles(_usedFieldscols)

            Dim dv As DataView = myFieldSet.UsedFieldsTable.DefaultView
            dv.AllowEdit = True
            dv.AllowDelete = False
            dv.AllowNew = False
            ' Sorting by FieldOrder makes the view's row index follow file order; GetHighestOrder
            ' reads the last view row because of this.
            dv.Sort = "FieldOrder"
            grdUsedFields.DataSource = dv

            _unUsedFieldscols = New Gui.Grid.ColumnStyles("UnusedFields")
            ' With ETS enabled the unused grid uses this form's import-type-aware LookupFieldName;
            ' otherwise it uses the shared Formatters lookup.
            If Context.OverallContext.EtsEnabled Then
                _unUsedFieldscols.AddL("FieldName", AddressOf LookupFieldName)
            Else
                _unUsedFieldscols.AddL("FieldName", AddressOf Formatters.LookupFieldName)
            End If
            grdUnUsedFields.UseColumnStyles(_unUsedFieldscols)

            _unUsedFieldsTable = New DataTable("UnusedFields")
            _unUsedFieldsTable.Locale = CultureInfo.InvariantCulture
            _unUsedFieldsTable.Columns.Add(New DataColumn("FieldName", GetType(String)))
            Dim dv2 As DataView = _unUsedFieldsTable.DefaultView
            dv2.AllowEdit = True
            dv2.AllowDelete = False
            dv2.AllowNew = False
            grdUnUsedFields.DataSource = dv2

            ' A template definition is shown read-only: both views lose editing and every button
            ' that moves fields is disabled.
            If myFieldSet.IsTemplate Then
                dv2.AllowEdit = False
                dv.AllowEdit = False
                Me.btnAdd.Enabled = False
                Me.btnAddAll.Enabled = False
                Me.btnRemove.Enabled = False
                Me.btnRemoveAll.Enabled = False
                Me.btnUp.Enabled = False
                Me.btnDown.Enabled = False
            End If
            ' Evaluating fires myFieldSet_Evaluated, which sets the OK button, the message and the
            ' Preview button before the grids are filled.
            myFieldSet.EvaluateAll(True)
            If myFieldSet.ImportType.IsValid Then
                ' The stored import type text is parsed to the ImportType enum to pick the
                ' prototype field list.
                Me.FillUnusedFieldsGrid(CType(System.Enum.Parse(GetType(CacheObjects.ImportType), myFieldSet.ImportType.Value), CacheObjects.ImportType))
            End If
        End Sub

        ''' <summary>
        ''' Shows the fields group only for a valid import type and refills the unused list for it.
        ''' Before the first OnUpdateView the unused table does not exist yet, so the refill is
        ''' skipped.
        ''' </summary>
        Private Sub ImportTypeChanged(ByVal ImportType As Validation.EnumField) Handles myFieldSet.ImportTypeChanged
            If ImportType.IsValid Then
                grpFields.Visible = True
                If _unUsedFieldsTable Is Nothing = False Then
                    Me.FillUnusedFieldsGrid(CType(System.Enum.Parse(GetType(CacheObjects.ImportType), ImportType.Value), CacheObjects.ImportType))
                End If
            Else
                grpFields.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' Reconciles the used fields with the prototype for importType and rebuilds the unused
        ''' table from the prototype fields that are not in use. Draft imports also accept the extra
        ''' field "IsValid" even though it is not in the prototype.
        ''' </summary>
        Private Sub FillUnusedFieldsGrid(ByVal importType As CacheObjects.ImportType)
            Dim i As Integer
            _unUsedFieldsTable.Clear()
            Dim usedHash As New Hashtable
            Dim prototype As ArrayList = Context.OverallContext.ImportPrototype(importType)

            ' First throw away the used fields that do not occur in the prototype fieldset
            For i = grdUsedFields.DataView.Count - 1 To 0 Step -1
                Dim dr As DataRow = Me.grdUsedFields.DataView.Item(i).Row
                ' Column 1 of a used row holds the field name.
                Dim field As String = dr.Item(1).ToString            'The fieldname
                ' Used fields kept here go into usedHash, so the loop below leaves them out of the
                ' unused list; the others are deleted, and walking backwards keeps the view
                ' indexes valid while rows disappear.
                If prototype.Contains(field) _
                OrElse (importType = CacheObjects.ImportType.Draft AndAlso field = "IsValid") Then
                    usedHash.Add(field, String.Empty)
                Else
                    dr.Delete()
                End If
            Next

            ' Next add the unused fields that are still in the prototype
            For Each s As String In prototype
                ' Unused rows follow the prototype's own order, not the used grid's order.
                If Not usedHash.Contains(s) Then
                    _unUsedFieldsTable.Rows.Add(New String() {s})
                End If
            Next

            If importType = CacheObjects.ImportType.Draft AndAlso Not usedHash.Contains("IsValid") Then
                _unUsedFieldsTable.Rows.Add(New String() {"IsValid"})
            End If
        End Sub

        ''' <summary>
        ''' Cell validator for FieldOrder: it accepts values from 1 to 998 (zero or below and 999 or
        ''' above are rejected). An accepted value is copied into column 4 of the row and the record
        ''' is flagged as changed; for example, typing 5 sets column 4 to 5.
        ''' </summary>
        Private Function FieldOrderValidator(ByVal currentValue As Object, ByVal originalValue As Object, ByVal rowNum As Integer, ByVal colNum As Integer) As Boolean
            If currentValue Is Nothing Then Return False
            Dim number As Decimal = Jalvedor.Alternative.ToDecimal(currentValue.ToString())
            If number <= 0 Or number >= 999 Then Return False
            grdUsedFields.Item(rowNum).Item(4) = number
            myFieldSet.HasChanges = True
            Return True
        End Function

        ''' <summary>
        ''' Cell validator for FieldLength, using the same 1 to 998 range as the order; it only
        ''' flags the change and does not touch column 4.
        ''' </summary>
        Private Function FieldLengthValidator(ByVal currentValue As Object, ByVal originalValue As Object, ByVal rowNum As Integer, ByVal colNum As Integer) As Boolean
            If currentValue Is Nothing Then Return False
            Dim number As Decimal = Jalvedor.Alternative.ToDecimal(currentValue.ToString())
            If number <= 0 Or number >= 999 Then Return False
            myFieldSet.HasChanges = True
            Return True
        End Function

        ''' <summary>
        ''' Binds each record field to its entry control. The AssignShowFields calls set which cache
        ''' column a picker displays; ReturnFlow uses the control's alternate display fields.
        ''' </summary>
        Private Sub ConnectControls(ByVal record As FieldSets.ImportDefinitionRecord)
            If Not record Is Nothing Then
                With record
                    Validation.Utility.ConnectControl(.KeyField, fldImportName)
                    Validation.Utility.ConnectControl(.Description, fldDescription)
                    Validation.Utility.ConnectControl(.ImportType, fldImportType) : fldImportType.AssignShowFields(Caching.CacheColumn.Description)
                    Validation.Utility.ConnectControl(.PathName, fldPathName)
                    Validation.Utility.ConnectControl(.TableName, fldTableName) : fldTableName.AssignShowFields(New Caching.CacheColumn(0) {})
                    Validation.Utility.ConnectControl(.Delimiter, fldDelimiter)
                    Validation.Utility.ConnectControl(.FileType, fldFileType) : fldFileType.AssignShowFields(Caching.CacheColumn.Description)
                    Validation.Utility.ConnectControl(.TextType, fldTextType) : fldTextType.AssignShowFields(Caching.CacheColumn.Description)
                    Validation.Utility.ConnectControl(.RowsToSkip, fldRowsToSkip)
                    Validation.Utility.ConnectControl(.ContainsPsiGC, fldContainsPsiGC)
                    Validation.Utility.ConnectControl(.ReplaceDuplicates, fldReplaceDuplicates)
                    Validation.Utility.ConnectControl(.Declarant, fldDeclarant)
                    Validation.Utility.ConnectControl(.ReturnPeriod, fldReturnPeriod)
                    Validation.Utility.ConnectControl(.ReturnFlow, fldReturnFlow) : fldReturnFlow.AssignAlternateShowFields()
                    Validation.Utility.ConnectControl(.PeriodFormat, fldPeriodFormat)
                    Validation.Utility.ConnectControl(.ReturnFlowFormat, fldFlowFormat)
                End With
            End If
        End Sub

        Private Sub ImportDefinitionDetails_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            ' Lays out the main group, then places the fields group directly below it at the same
            ' left edge and width, and stretches the used grid to the group's width minus its
            ' margin.
            Gui.LayoutManager.AlignCaptions(Me.grpMain)
            Gui.LayoutManager.LayoutContainer(Me.grpMain)
            fldImportName.AutoSizeField()
            fldDescription.AutoSizeField()
            fldRowsToSkip.AutoSizeField()
            fldFlowFormat.AutoSizeField()
            fldPeriodFormat.AutoSizeField()
            fldPeriodFormat.Width -= 20
            fldContainsPsiGC.TextAlign = ContentAlignment.MiddleRight

            ' The period and flow format fields are given the same locations as the return period
            ' and flow fields, so each pair shares one spot on the form.
            fldPeriodFormat.Location = fldReturnPeriod.Location
            fldFlowFormat.Location = fldReturnFlow.Location
            Gui.LayoutManager.Position(fldReplaceDuplicates, pnlSkipRowsPsiGc, Gui.LayoutManager.AttachPosition.Below)
            Gui.LayoutManager.ShrinkToFit(Me.grpMain)
            grpFields.Top = grpMain.Top + grpMain.Height
            grpFields.Width = grpMain.Width
            grpFields.Left = grpMain.Left
            grpMain.Left = Me.DockPadding.Left
            grpFields.Left = Me.DockPadding.Left
            grpFields.Top = grpMain.Top + grpMain.Height
            grpFields.Width = grpMain.Width
            grdUsedFields.Width = grpFields.Width - grdUsedFields.Left - Gui.LayoutManager.VerticalMargin(grpFields)

            MyBase.ShrinkToFit(True)
            grpFields.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom

            ' In Consult mode the browse button and the panel of move buttons are hidden.
            ' Otherwise F2 in the path field opens the same file dialog as the browse button.
            If Actor.Mode = ActorX.Mode.Consult Then

                btnBrowse.Visible = False
                Me.pnlButs.Visible = False

            Else
                Utility.ConnectF2Handler(fldPathName, btnBrowse, New EntryControls.AnyEntry.F2EventHandler(AddressOf btnBrowse_Click))
            End If

            ' The four move buttons get arrow images, and so do the btnVal buttons, which step
            ' through the preview's sample rows.
            Me.btnUp.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonUp))
            Me.btnDown.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonDown))
            Me.btnAdd.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonRight))
            Me.btnRemove.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonLeft))
            btnAddAll.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllRight))
            btnRemoveAll.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllLeft))
            btnValRight.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonRight))
            btnValLeft.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonLeft))
            btnValAllRight.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllRight))
            btnValAllLeft.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllLeft))
            fldDelimiter.Top -= 1

            ' Order and length are fixed at 70 pixels each, and the name column takes the rest
            ' after the row header, the scrollbar and 6 pixels. For example, a 600-pixel grid with
            ' a 20-pixel header and a 17-pixel scrollbar gives scrollbarWidth 43 and a name column
            ' of 600 - 43 - 140 = 417.
            Dim scrollbarWidth As Integer = Me.grdUsedFields.RowHeaderWidth + SystemInformation.VerticalScrollBarWidth + 6
            With Me.grdUsedFields.TableStyles.Item(0)
                .GridColumnStyles.Item(0).Width = 70
                .GridColumnStyles.Item(2).Width = 70
                .GridColumnStyles.Item(1).Width = Me.grdUsedFields.Width - scrollbarWidth - 140
            End With

            Me.grdUnUsedFields.TableStyles.Item(0).GridColumnStyles.Item(0).Width = Me.grdUnUsedFields.Width - scrollbarWidth
            Me.Location = New Point(Me.Location.X, 10)
            btnPreview.Top = 2

        End Sub

        ''' <summary>
        ''' Runs after every evaluation of the record. It keeps OK, the message and Preview current,
        ''' and it discards all preview state once the path name has changed.
        ''' </summary>
        Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
            ' A Static local in an instance method keeps its value per form instance between
            ' calls. It starts as Nothing, which VB string comparison treats as equal to
            ' String.Empty.
            Static lastPathName As String
            ' OK needs a valid record and at least one used field.
            Me.OkButton.Enabled = isValid And grdUsedFields.DataView.Count > 0
            Me.Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)
            With Me.myFieldSet
                ' Preview is offered only if previews are not switched off, the path names an
                ' existing file, the file type is valid and not dBase, a text file has a valid
                ' delimiter, the import type is valid and not Draft, and the delimiter is not
                ' "Fixed".
                btnPreview.Visible = Not Context.OverallContext.NoImportFilePreview _
                AndAlso Not .PathName.IsEmpty _
                AndAlso IO.File.Exists(.PathName.Value) _
                AndAlso .FileType.IsValid _
                AndAlso .FileTypeValue <> FileSystem.FileType.dBase _
                AndAlso (.FileTypeValue <> FileSystem.FileType.Text OrElse .Delimiter.IsValid) _
                AndAlso (.ImportType.IsValid AndAlso .ImportTypeValue <> CacheObjects.ImportType.Draft) _
                AndAlso .Delimiter.Value <> "Fixed"

                'Reconfigure the used fields to the actual file.
                If lastPathName <> String.Empty Then
                    ' A changed path only clears state when a sample was loaded. The sample column
                    ' is unmapped, counters reset (so placeholder numbering starts again at **1)
                    ' and every placeholder row is deleted, since its position referred to the old
                    ' file's columns.
                    If lastPathName <> .PathName.Value AndAlso Not _tryDataTable Is Nothing Then
                        Me.grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName = Nothing
                        Me.btnMapFields.Visible = False
                        _currentSampleRow = Nothing
                        _tryDataTable.Dispose()
                        _tryDataTable = Nothing
                        _colsToMap = 0
                        _dumNum = 0
                        _insertedAt = -1
                        Me.btnMapFields.Visible = False

                        ' Walks backwards and skips rows already deleted, because deleting changes
                        ' the view's count and indexes.
                        For i As Integer = grdUsedFields.DataView.Count - 1 To 0 Step -1
                            Dim row As DataRow = grdUsedFields.DataView.Item(i).Row
                            If row.RowState <> DataRowState.Deleted Then
                                Dim fieldName As String = row.Item(1).ToString
                                If fieldName.StartsWith("**") Then
                                    row.Delete()
                                End If
                            End If
                        Next
                    End If
                End If

                ' The path is remembered after the check so that the next evaluation can detect a
                ' change.
                lastPathName = .PathName.Value
            End With
        End Sub

        ''' <summary>
        ''' Moves the selected used field one position earlier. If another row holds the previous
        ''' order, the two rows swap names and lengths and the selection follows the field;
        ''' otherwise only the row's order is lowered, closing a gap.
        ''' </summary>
        Private Sub btnUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUp.Click
            Try
                Dim sel As Gui.Grid.Selection = Me.grdUsedFields.GetSelection(Gui.Grid.SelectionKind.SingleRow)
                If sel Is Nothing Then Exit Sub

                Dim row As DataRow = sel.Row
                Dim order As Integer = CInt(row(0)) - 1
                ' order is the target position, so this exits when the selected row is already at
                ' order 1.
                If order <= 0 Then Exit Sub

                For i As Integer = 0 To grdUsedFields.DataView.Count - 1
                    Dim row2 As DataRow = grdUsedFields.Item(i)
                    If row2.RowState <> DataRowState.Deleted AndAlso CInt(row2(0)) = order Then
                        ' After the swap the view re-sorts, so view index i now holds the moved
                        ' field; the next lines select it and clear the old position at i + 1.
                        swapUsedRows(sel.Row, row2)
                        grdUsedFields.Select(i)
                        grdUsedFields.CurrentRowIndex = i
                        grdUsedFields.UnSelect(i + 1)
                        myFieldSet.HasChanges = True
                        Exit Sub
                    End If
                Next

                ' No row held the target order, so there is a gap. The row simply takes the lower
                ' order and column 4 is mirrored; for example, orders 1 and 3 with 3 selected
                ' becomes 1 and 2.
                row(0) = order
                row(4) = row(0)
                myFieldSet.HasChanges = True

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub


        ''' <summary>
        ''' Mirror of btnUp_Click that moves the selected field one position later. The 998 cap
        ''' matches the largest order that FieldOrderValidator accepts.
        ''' </summary>
        Private Sub btnDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDown.Click
            Dim sel As Gui.Grid.Selection = Me.grdUsedFields.GetSelection(Gui.Grid.SelectionKind.SingleRow)
            If sel Is Nothing Then Exit Sub
            Dim row As DataRow = sel.Row
            Dim order As Integer = CInt(row(0)) + 1
            If order > 998 Then Exit Sub
            For i As Integer = 0 To grdUsedFields.DataView.Count - 1
                Dim row2 As DataRow = grdUsedFields.DataView.Item(i).Row
                If row2.RowState <> DataRowState.Deleted AndAlso CInt(row2(0)) = order Then

                    swapUsedRows(sel.Row, row2)
                    grdUsedFields.Select(i)
                    grdUsedFields.CurrentRowIndex = i
                    ' After the swap the field sits at view index i, so the row above it, index i
                    ' - 1, is unselected.
                    grdUsedFields.UnSelect(i - 1)
                    myFieldSet.HasChanges = True
                    Exit Sub
                End If
            Next
            row(0) = order
            row(4) = row(0)
            myFieldSet.HasChanges = True
        End Sub

        Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
            AddToUsedFields(False)
        End Sub
        Private Sub btnAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
            AddToUsedFields(True)
        End Sub

        Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
            AddToUnUsedFields(True)
        End Sub

        Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
            AddToUnUsedFields(False)
        End Sub

        ''' <summary>
        ''' Moves the selected unused fields, or all of them, into the used grid. Each field fills a
        ''' placeholder when a sample is loaded and one exists; otherwise it is appended after the
        ''' highest order.
        ''' </summary>
        Private Sub AddToUsedFields(ByVal all As Boolean)
            Dim highestOrder As Integer = Me.GetHighestOrder

            ' AddToUsedFields will insert an unused field into the place of the selected placeholder,
            ' or else the first placeholder found in the used field part, replacing it. No placeholder means a new used field is added.
            Dim toDelete As New ArrayList
            For i As Integer = 0 To Me.grdUnUsedFields.DataView.Count - 1
                If Me.grdUnUsedFields.IsSelected(i) Or all Then
                    Dim unUsedFieldNameRow As DataRow = Me.grdUnUsedFields.DataView(i).Row
                    Dim unUsedFieldName As String = unUsedFieldNameRow.ItemArray(0).ToString
                    Dim prevInsertLoc As Integer = -1
                    ' A MappingName of Nothing compares equal to String.Empty in VB, so this block
                    ' only runs while the sample column is mapped. It looks for the selected
                    ' placeholder and falls back to the first placeholder it found.
                    If grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName <> String.Empty Then
                        For j As Integer = 0 To grdUsedFields.DataView.Count - 1
                            Dim usedFieldName As String = grdUsedFields.Item(j).Item(1).ToString
                            If usedFieldName.StartsWith("**") Then
                                If prevInsertLoc = -1 Then
                                    prevInsertLoc = j
                                End If
                                If grdUsedFields.IsSelected(j) Then
                                    prevInsertLoc = j
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' For example, with placeholders **1 at order 4 and **2 at order 7 and neither
                    ' selected, the field lands at order 4. With all set, each later field takes
                    ' the next remaining placeholder, because a filled row no longer starts with
                    ' "**".
                    If prevInsertLoc >= 0 Then
                        Dim usedField As DataRow = grdUsedFields.Item(prevInsertLoc)
                        usedField(1) = unUsedFieldName
                        usedField(2) = Me.GetTotalLength(unUsedFieldName)
                    Else
                        ' New rows take the next order after the current highest, carry the
                        ' definition's key in column 3 and mirror the order into column 4.
                        Dim usedField As DataRow = myFieldSet.UsedFieldsTable.NewRow
                        highestOrder += 1
                        usedField(0) = highestOrder
                        usedField(1) = unUsedFieldName
                        usedField(2) = Me.GetTotalLength(unUsedFieldName)
                        usedField(3) = myFieldSet.KeyField.Value
                        usedField(4) = highestOrder
                        myFieldSet.UsedFieldsTable.Rows.Add(usedField)
                    End If
                    toDelete.Add(unUsedFieldNameRow)
                    ' Marks the field as used for the field set's multi-PSI bookkeeping.
                    myFieldSet.SetMultiPsiFieldUsage(unUsedFieldName, True)
                End If
            Next

            myFieldSet.EvaluateAll()

            ' Delete them, but only after the foreach.
            Dim row As DataRow
            ' Unused rows are deleted only after the loop, because deleting them inside it would
            ' shift the view indexes that i walks through.
            For Each row In toDelete
                row.Delete()
            Next

            myFieldSet.HasChanges = True
        End Sub

        ''' <summary>
        ''' Returns the order of the last row in the view. This is the highest order only because
        ''' the view is sorted by FieldOrder, and it is 0 when there are no used fields; for orders
        ''' 1, 2 and 5 it returns 5.
        ''' </summary>
        Private Function GetHighestOrder() As Integer
            If grdUsedFields.DataView.Count = 0 Then
                Return 0
            Else
                Return CInt(grdUsedFields.DataView.Item(grdUsedFields.DataView.Count - 1).Row(0))
            End If
        End Function

        ''' <summary>
        ''' Default length of a field in the file, taken from the latest year info. Decimal places
        ''' add the digits plus one for the decimal point, so length 10 with 2 decimals gives 13.
        ''' </summary>
        Private Function GetTotalLength(ByVal fieldName As String) As Integer
            ' GoodsCode has no length entry of its own: it uses PsiGoodsCode when the definition
            ' contains PSI goods codes and CN8Code otherwise.
            If fieldName = "GoodsCode" Then
                If myFieldSet.ContainsPsiGC.Value Then
                    fieldName = "PsiGoodsCode"
                Else
                    fieldName = "CN8Code"
                End If
            End If
            Dim totalLength As Integer = Context.OverallContext.LatestYearInfo.FieldLength(fieldName)
            Dim decimals As Integer = Context.OverallContext.LatestYearInfo.DecimalDigits(fieldName)
            If decimals > 0 Then
                totalLength += decimals + 1 'include the point
            End If
            Return totalLength
        End Function


        ''' <summary>
        ''' Moves the selected used fields, or all of them, back to the unused list, skipping
        ''' placeholder rows. Without a sample the used rows are deleted; with a sample each is
        ''' renamed to a new placeholder so that its file column keeps a slot.
        ''' </summary>
        Private Sub AddToUnUsedFields(ByVal all As Boolean)
            Dim toDelete As New ArrayList

            For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                If Me.grdUsedFields.IsSelected(i) Or all Then
                    Dim usedFieldRowTest As DataRow = Me.grdUsedFields.DataView.Item(i).Row
                    Dim usedFieldNameTest As String = usedFieldRowTest.ItemArray(1).ToString
                    Dim fName As String = usedFieldNameTest
                    If Not fName.StartsWith("**") Then
                        Dim unusedField As DataRow = Me._unUsedFieldsTable.NewRow
                        unusedField(0) = fName

                        Me._unUsedFieldsTable.Rows.Add(unusedField)
                        ' A MappingName of Nothing counts as empty here, which means no sample is
                        ' loaded.
                        If grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName = String.Empty Then
                            toDelete.Add(usedFieldRowTest)
                        Else
                            Try
                                usedFieldRowTest(1) = GetDummyName()
                            Catch ex As Exception
                                If EH.Handler.IsCritical(ex) Then Throw
                            End Try
                        End If
                        myFieldSet.SetMultiPsiFieldUsage(fName, False)
                    End If
                End If
            Next

            ' Actually delete the used fields that are to go into unused
            Dim myRow As DataRow
            ' Deletion waits until the loop has finished, so the view indexes stay stable while
            ' they are being read.
            For Each myRow In toDelete
                myRow.Delete()
            Next
            toDelete.Clear()

            myFieldSet.EvaluateAll()
            myFieldSet.HasChanges = True
            grdUsedFields.Refresh()
        End Sub

        ''' <summary>
        ''' Opens a file dialog for the import path. The filter is chosen from the delimiter and the
        ''' key name, and the starting folder is the current path or the most recently used import
        ''' folder, which is updated after a pick.
        ''' </summary>
        Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim pathName As Validation.TextField = myFieldSet.PathName
            Dim prompt As String = Localisation.ResourceManager.GetCaption("SpecifyPath", ContextName)
            FileSystem.Prompt.ResetFilter()

            Dim filter As String = Nothing
            If myFieldSet.FileTypeValue = FileSystem.FileType.Text Then
                ' For text files the delimiter sets the default filter: an empty delimiter gives
                ' "sdf", a tab gives "txt" and anything else gives "csv".
                Select Case myFieldSet.Delimiter.Value
                    Case String.Empty
                        filter = "sdf"
                    Case vbTab
                        filter = "txt"
                    Case Else
                        filter = "csv"
                End Select
                ' A key name containing one of the four tags overrides that filter, and if it
                ' contains several, the one later in the array wins; for example, a key "MYCSV"
                ' gives "csv". For the BE member state the ITX and SDV tags are also added to the
                ' dialog as extra filters.
                Dim keyFieldValue As String = myFieldSet.OriginalKeyFieldValue
                If keyFieldValue = String.Empty Then keyFieldValue = myFieldSet.KeyField.Value
                Dim formats As String() = {"SDF", "CSV", "ITX", "SDV"}
                For Each f As String In formats
                    If keyFieldValue.IndexOf(f) >= 0 Then
                        filter = f.ToLower(CultureInfo.InvariantCulture)
                        If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                            Select Case f
                                Case "ITX", "SDV"
                                    FileSystem.Prompt.AddFilter(f)
                            End Select
                        End If
                    End If
                Next
            End If

            Dim path As String = pathName.Value

            Dim preferences As Settings.Preferences = Nothing
            If path = String.Empty Then
                preferences = New Settings.Preferences
                path = preferences.MruImportPath
                ' An MRU folder gets a trailing backslash so that the dialog opens inside it
                ' rather than treating it as a file name.
                If Not path Is Nothing Then path &= "\"
            End If
            Dim isDraft As Boolean = myFieldSet.ImportTypeValue = CacheObjects.ImportType.Draft
            Dim filename As String = FileSystem.Prompt.GetFile(path, prompt, myFieldSet.FileTypeValue, isDraft, filter)
            If Not filename Is Nothing Then
                pathName.Value = filename
                ' Only a chosen file that differs from the starting path updates the MRU folder,
                ' using the file's directory.
                If Not (filename = path) Then
                    If preferences Is Nothing Then preferences = New Settings.Preferences
                    preferences.MruImportPath = IO.Path.GetDirectoryName(filename)
                End If
            End If
            preferences = Nothing
            ' The prompt's filter is reset both before and after, so filters added for this dialog
            ' do not carry over to other prompts.
            FileSystem.Prompt.ResetFilter()
        End Sub

        ''' <summary>
        ''' The length column is shown only for fixed-format text. An empty MappingName unbinds it
        ''' in every other case.
        ''' </summary>
        Private Sub fldTextType_Updated() Handles fldTextType.Updated
            If fldTextType.Visible AndAlso fldTextType.Field.AnyValue.ToString = "Fixed" Then
                grdUsedFields.TableStyles.Item(0).GridColumnStyles.Item(2).MappingName = "FieldLength"
            Else
                grdUsedFields.TableStyles.Item(0).GridColumnStyles.Item(2).MappingName = ""
            End If
        End Sub

        ''' <summary>
        ''' Takes the first dropped item that exists as a file. Directories fail File.Exists and are
        ''' skipped.
        ''' </summary>
        Private Sub fldPathName_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pnlPathName.DragDrop
            Dim s() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For Each filename As String In s
                If IO.File.Exists(filename) Then
                    myFieldSet.PathName.Value = filename
                    Exit For
                End If
            Next
        End Sub

        Private Sub fldPathName_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pnlPathName.DragOver
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        End Sub

        Private Sub fldPathName_Updated() Handles fldPathName.Updated
            btnBrowse.Visible = fldPathName.Visible
        End Sub

        ''' <summary>
        ''' Pressing "!" on the Up button writes a two-line tab-separated sample file to the
        ''' desktop. The first line holds the used field names at their order positions, and the
        ''' second line has each name replaced by a sample value.
        ''' </summary>
        Private Sub btnUp_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnUp.KeyPress
            If e.KeyChar = "!"c Then
                Dim myWriter As IO.StreamWriter = Nothing
                Dim name As String = Nothing
                Try
                    name = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), String.Format(CultureInfo.InvariantCulture, "import_{0}.txt", Context.OverallContext.MemberState.ToString()))
                    If IO.File.Exists(name) Then IO.File.Delete(name)
                    Dim currOrder As Integer = 1
                    myWriter = New IO.StreamWriter(name, False, System.Text.Encoding.Default)
                    Dim UsedFieldsLine As String = String.Empty
                    For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                        Dim row As DataRow = Me.grdUsedFields.DataView(i).Row
                        ' Adds one tab per column step from the previous order, so orders 1 and 3
                        ' give "A" tab tab "B", leaving column 2 empty.
                        For col As Integer = currOrder To CInt(row(0)) - 1
                            UsedFieldsLine &= vbTab
                        Next
                        currOrder = CInt(row(0))
                        UsedFieldsLine &= row(1).ToString
                    Next
                    myWriter.WriteLine(UsedFieldsLine)

                    ' Replace works on substrings, so names that contain a shorter name are
                    ' replaced first: "DeclarantReference" before "Declarant", and the Foreign
                    ' variants before "InvoiceValue" and "StatisticalValue".
                    UsedFieldsLine = UsedFieldsLine.Replace("DeclarantReference", "Ref001")
                    UsedFieldsLine = UsedFieldsLine.Replace("Declarant", "LU12345678")
                    UsedFieldsLine = UsedFieldsLine.Replace("ReturnFlow", "D")
                    UsedFieldsLine = UsedFieldsLine.Replace("ReturnPeriod", "200510")
                    UsedFieldsLine = UsedFieldsLine.Replace("GoodsCode", "03033300")
                    UsedFieldsLine = UsedFieldsLine.Replace("Procedure", "21")
                    UsedFieldsLine = UsedFieldsLine.Replace("PartnerVat", "BE0000000097")
                    UsedFieldsLine = UsedFieldsLine.Replace("PartnerCountry", "BE")
                    UsedFieldsLine = UsedFieldsLine.Replace("OriginCountry", "US")
                    UsedFieldsLine = UsedFieldsLine.Replace("TransactionCodeA", "1")
                    UsedFieldsLine = UsedFieldsLine.Replace("TransactionCodeB", "2")
                    UsedFieldsLine = UsedFieldsLine.Replace("TransportMode", "1")
                    UsedFieldsLine = UsedFieldsLine.Replace("Port", "1")
                    UsedFieldsLine = UsedFieldsLine.Replace("Region", "11")
                    UsedFieldsLine = UsedFieldsLine.Replace("DeliveryTerms", "CFR")
                    UsedFieldsLine = UsedFieldsLine.Replace("DeliveryFreeText", "Free Text")
                    UsedFieldsLine = UsedFieldsLine.Replace("LocationId", "1")
                    UsedFieldsLine = UsedFieldsLine.Replace("LocationDescription", "X")
                    UsedFieldsLine = UsedFieldsLine.Replace("AdditionalCode", "1")
                    UsedFieldsLine = UsedFieldsLine.Replace("GoodsDescription", "Description of Goods")
                    UsedFieldsLine = UsedFieldsLine.Replace("SupplementaryUnits", "123")
                    UsedFieldsLine = UsedFieldsLine.Replace("NetMass", "100")
                    UsedFieldsLine = UsedFieldsLine.Replace("FormulaName", "MyFormula")
                    UsedFieldsLine = UsedFieldsLine.Replace("CurrencyCodeForeign", "USD")
                    UsedFieldsLine = UsedFieldsLine.Replace("InvoiceValueForeign", "100")
                    UsedFieldsLine = UsedFieldsLine.Replace("InvoiceValue", "200")
                    UsedFieldsLine = UsedFieldsLine.Replace("StatisticalValueForeign", "110")
                    UsedFieldsLine = UsedFieldsLine.Replace("StatisticalValue", "210")
                    UsedFieldsLine = UsedFieldsLine.Replace("NumberOfConsignments", "500")
                    myWriter.WriteLine(UsedFieldsLine)


                Catch ex As Exception
                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                Finally
                    If Not myWriter Is Nothing Then
                        myWriter.Close()
                        myWriter = Nothing
                    End If
                End Try

                MessageBox.Show("Sample Import file written to:" & name)
            End If
        End Sub

        ''' <summary>
        ''' Loads sample rows from the import file, shows the sample-value column and row navigator,
        ''' and pads the used fields with placeholders so that every file column has a row. The
        ''' Static busy flag stops the handler from running again while a preview is in progress.
        ''' </summary>
        Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreview.Click
            Static busy As Boolean
            If busy Then Exit Sub
            Try
                If myFieldSet.PathName.IsEmpty Then Exit Sub
                busy = True
                Me.btnPreview.Enabled = False

                Dim pathName As String = myFieldSet.PathName.Value
                Dim importConn As Import.ImportConnection = Nothing
                Dim totalRowsToImport As Integer

                Try
                    ' The last argument tells the connection that the file has header rows when
                    ' RowsToSkip is above 0.
                    importConn = New Import.ImportConnection(pathName, myFieldSet.FileTypeValue, myFieldSet.RowsToSkip.Value > 0)
                    If Not importConn.Open Then
                        Exit Sub
                    End If

                    Dim importReader As IDataReader = Nothing
                    Dim found As Boolean = True

                    If myFieldSet.FileTypeValue = FileSystem.FileType.Access OrElse _
                    myFieldSet.FileTypeValue = FileSystem.FileType.Excel Then
                        ' The stored table name is resolved through its pick list to the
                        ' description, which is the name the connection reads.
                        If Not myFieldSet.TableName.IsEmpty Then
                            Try
                                Dim tableName As String = myFieldSet.TableName.PickList.Item(myFieldSet.TableName.Value).Description
                                importReader = importConn.GetImportDataTable(tableName, totalRowsToImport, ROWS_TO_TRY)
                                ' found is True when the named table gave no reader. It also stays
                                ' True when no table name is set or the read failed, and in each
                                ' of those cases every table is scanned below.
                                found = importReader Is Nothing
                                If totalRowsToImport > 0 Then
                                    HandleTryData(importReader, totalRowsToImport)
                                End If
                            Catch ex As Exception
                                EH.Handler.Report(ex)
                                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                            Finally
                                If Not importReader Is Nothing Then
                                    importReader.Dispose()
                                    importReader = Nothing
                                End If
                            End Try
                        End If

                        If found Then
                            ' Uses the first table that returns rows, stores its cleaned name as
                            ' the definition's table name and loads its sample.
                            For Each tableName As String In importConn.TableNames
                                Try
                                    importReader = importConn.GetImportDataTable(tableName, totalRowsToImport, ROWS_TO_TRY)
                                    If Not (importReader Is Nothing OrElse totalRowsToImport = 0) Then
                                        If myFieldSet.FileTypeValue = FileSystem.FileType.Excel Then
                                            ' Excel sheet names are cleaned: surrounding quotes
                                            ' are removed, then a trailing "$" is removed and "#"
                                            ' becomes "." and doubled quotes become single ones.
                                            ' For example, "'My#Sheet$'" becomes "My.Sheet".
                                            If tableName.StartsWith("'", StringComparison.OrdinalIgnoreCase) AndAlso tableName.EndsWith("'", StringComparison.OrdinalIgnoreCase) Then
                                                tableName = tableName.Substring(1, tableName.Length - 2)
                                            End If
                                            If tableName.EndsWith("$", StringComparison.OrdinalIgnoreCase) Then
                                                tableName = tableName.Substring(0, tableName.Length - 1)
                                                tableName = tableName.Replace("#", ".").Replace("''", "'")
                                            End If
                                        End If
                                        myFieldSet.TableName.Value = tableName
                                        HandleTryData(importReader, totalRowsToImport)
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    EH.Handler.Report(ex)
                                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                                Finally
                                    If Not importReader Is Nothing Then
                                        importReader.Close()
                                        importReader = Nothing
                                    End If
                                End Try
                            Next
                        End If

                    Else
                        Try
                            ' Text files have no table name. The delimiter is set on the text
                            ' reader before HandleTryData reads any rows.
                            importReader = importConn.GetImportDataTable(Nothing, totalRowsToImport, 20)
                            Dim txtReader As Jalvedor.Database.TextReader = TryCast(importReader, Jalvedor.Database.TextReader)
                            If Not txtReader Is Nothing Then txtReader.Delimiter = myFieldSet.Delimiter.Value
                            HandleTryData(importReader, totalRowsToImport)
                        Catch ex As Exception
                            EH.Handler.Report(ex)
                            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                        Finally
                            If Not importReader Is Nothing Then
                                importReader.Close()
                                importReader = Nothing
                            End If
                        End Try
                    End If
                Catch ex As Exception
                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                Finally
                    If Not importConn Is Nothing Then
                        importConn.Close()
                        importConn.Dispose()
                    End If
                End Try

                ' When rows were loaded, the row navigator appears, the sample row is the one at
                ' index RowsToSkip (RowsToSkip 1 shows the second row), the FieldValue column is
                ' mapped and widened, and Map Fields is offered unless auto mapping is switched
                ' off.
                If (Not _tryDataTable Is Nothing) AndAlso (_tryDataTable.Rows.Count > 0) Then
                    Me.pnlTryRowSelect.Visible = True
                    Me.lblTryRowSelect.Visible = True
                    _currentSampleRow = _tryDataTable.Rows(CInt(myFieldSet.RowsToSkip.Value))
                    Me.grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName = "FieldValue"
                    Me.grdUsedFields.Column("FieldValue").Width = 75
                    Me.grdUsedFields.Column("FieldOrder").Width = 70
                    If Context.OverallContext.NoImportAutoMapping = False Then
                        Me.btnMapFields.Left = Me.btnPreview.Left + Me.btnPreview.Parent.Left
                        Me.btnMapFields.Top = Me.btnPreview.Parent.Top + Me.btnPreview.Height + 3
                        Me.btnMapFields.Visible = True
                    End If
                Else
                    Me.grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName = Nothing
                    Me.btnMapFields.Visible = False
                End If

                Dim UsedFieldRow As DataRow
                ' For each file column 1 to _colsToMap that has no used row of that order, a
                ' placeholder row of length 0 is added. For example, 5 columns with orders 1 and 3
                ' in use get placeholders at orders 2, 4 and 5.
                For i As Integer = 0 To _colsToMap - 1
                    Dim found As Boolean = False
                    For Each UsedFieldRow In Me.grdUsedFields.DataView.Table.Rows
                        If UsedFieldRow.RowState <> DataRowState.Deleted AndAlso CInt(UsedFieldRow(0)) = i + 1 Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        Dim usedField As DataRow = myFieldSet.UsedFieldsTable.NewRow
                        usedField(0) = i + 1
                        usedField(1) = GetDummyName()
                        usedField(2) = 0
                        usedField(3) = myFieldSet.KeyField.Value
                        usedField(4) = i + 1
                        myFieldSet.UsedFieldsTable.Rows.Add(usedField)
                    End If
                Next

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)

            Finally
                busy = False
                myFieldSet.HasChanges = True
                myFieldSet.EvaluateAll()
                Me.btnPreview.Enabled = True
            End Try

            '[Note 20080715] Revert old height if we were forced to enlarged
            Application.DoEvents()

            If IsScrollbarVisible(Me.grdUsedFields, GetType(VScrollBar)) Then
                Dim oldHeight As Integer = Me.Parent.Height - Me.Top - 10
                If Me.Height < oldHeight Then
                    Me.Height = oldHeight
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns the visibility of the first child control whose type is exactly barType.
        ''' Subclasses do not match, and it returns False when there is no such child.
        ''' </summary>
        Private Shared Function IsScrollbarVisible(ByVal parentControl As Control, ByVal barType As Type) As Boolean
            For Each child As Control In parentControl.Controls
                If child.GetType Is barType Then
                    Return child.Visible
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Auto-maps the file columns to fields. Every used field is first returned to the unused
        ''' list (becoming a placeholder, since a sample is loaded), then each candidate field is
        ''' scored against each column over the sample's data rows, and each column is greedily
        ''' given its best-scoring field.
        ''' </summary>
        Private Sub btnMapFields_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMapFields.Click
            If Not _tryDataTable Is Nothing AndAlso _tryDataTable.Rows.Count > 0 AndAlso _colsToMap <> 0 Then
                If Not Localisation.Message.Confirm("ConfirmMapFields") Then
                    Return
                End If

                AddToUnUsedFields(True)
                Dim cols As Integer = Me._unUsedFieldsTable.Rows.Count
                If cols = 0 OrElse _colsToMap = 0 Then Return

                Dim fields(,) As Integer = Nothing
                ' Score matrix: rows 0 to _colsToMap - 1 are file columns and columns 0 to cols -
                ' 1 are the candidates in _unUsedFieldsTable order. The extra row _colsToMap marks
                ' fields already assigned, and column 0 of a file-column row marks that column as
                ' assigned.
                ReDim fields(_colsToMap, cols - 1)

                ' 99999 means no row is scored until a start row is known, either from RowsToSkip
                ' or from the detection below.
                Dim firstOKRow As Integer = 99999

                If Not myFieldSet.RowsToSkip.IsEmpty Then
                    firstOKRow = CInt(myFieldSet.RowsToSkip.Value)
                    ' For Excel, RowsToSkip is reduced by one before use, so RowsToSkip 2 scores
                    ' sample rows from index 2 onward instead of 3.
                    If firstOKRow > 0 AndAlso myFieldSet.FileTypeValue = FileSystem.FileType.Excel Then
                        firstOKRow -= 1
                    End If
                End If

                Dim tryRow As Object()
                For row As Integer = 0 To _tryDataTable.Rows.Count - 1
                    tryRow = _tryDataTable.Rows(row).ItemArray
                    'The InvoiceValue, StatisticalValue, ServiceValue, NetMass and SupplementaryUnits columns are remembered
                    Dim colPointInvoiceNumber As Integer = -1
                    Dim colPointStatisticalValue As Integer = -1
                    Dim colPointServiceValue As Integer = -1
                    Dim colPointNetMass As Integer = -1
                    Dim colPointSupplementaryUnits As Integer = -1
                    ' While RowsToSkip is empty, the first row that has at least two non-empty
                    ' cells, and either a numeric cell or an import type other than Line, Ets or
                    ' MultiPsi, becomes the start row. RowsToSkip is set to its index, and
                    ' detection stops.
                    If (myFieldSet.RowsToSkip.IsEmpty) Then
                        Dim numDataCols As Integer = 0
                        Dim numNumberCols As Integer = 0
                        For j As Integer = 0 To _colsToMap - 1
                            Dim value As String = tryRow(j).ToString
                            Dim decValue As Decimal
                            If Decimal.TryParse(tryRow(j).ToString(), decValue) Then
                                numNumberCols += 1
                            End If


                            If value IsNot Nothing AndAlso value.Length > 0 Then
                                numDataCols += 1
                            End If

                        Next
                        If numDataCols >= 2 Then
                            If (numNumberCols <> 0 OrElse (myFieldSet.ImportTypeValue <> CacheObjects.ImportType.Line AndAlso myFieldSet.ImportTypeValue <> CacheObjects.ImportType.Ets AndAlso myFieldSet.ImportTypeValue <> CacheObjects.ImportType.MultiPsi)) Then
                                firstOKRow = row
                                myFieldSet.RowsToSkip.Value = row
                                myFieldSet.RowsToSkip.IsEmpty = False
                            End If
                        End If
                    End If

                    'This row should be considered
                    If row > firstOKRow Then
                        ' swapped keeps each column's absolute numeric value for the largest-value
                        ' bonus below. It has one slot more than there are columns, and that last
                        ' slot is never written, so it stays 0.
                        Dim swapped As Decimal() = New Decimal(_colsToMap) {}
                        For col As Integer = 0 To _colsToMap - 1
                            Dim value As String = tryRow(col).ToString.Trim
                            Dim intValue As Decimal = Math.Abs(Jalvedor.Alternative.ToCultureDecimal(value))
                            ' Eight-character values (the length tested for goods codes) and
                            ' magnitudes above 100,000,000 are zeroed so that they do not take
                            ' part in the largest-value ranking.
                            If value.Length = 8 OrElse intValue > 100000000 Then
                                swapped(col) = 0
                            Else
                                swapped(col) = intValue
                            End If

                            If fields(col, 0) <> ALREADYASSIGNED Then
                                For c As Integer = 0 To cols - 1
                                    Dim unUsedFieldName As String = Me._unUsedFieldsTable.Rows(c).Item(0).ToString
                                    Select Case unUsedFieldName
                                        Case "GoodsCode", "CN8Code"
                                            ' A CN8 hit scores +50 and stops. On a miss, which
                                            ' costs 50, the chapter-98 list is tried (+30 on a
                                            ' hit, -30 on a miss). If both miss, the three listed
                                            ' codes get 10 back.
                                            If Not CacheTest(Context.OverallContext.LatestYearInfo.CcCN8GoodsCodes, value, col, c, 8, fields, 50, 1) AndAlso
                                             Not CacheTest(Context.OverallContext.LatestYearInfo.CcChapter98Codes, value, col, c, 8, fields, 30, 1) AndAlso
                                            ("99500000".Equals(value) OrElse "99450000".Equals(value) OrElse "99600000".Equals(value)) Then
                                                fields(col, c) += 10 ' Because we cannot be sure
                                            End If
                                        Case "PartnerCountry"
                                            ' CacheTest with the default penalty: for example, a
                                            ' 2-character hit scores +11, a 2-character miss
                                            ' scores -220 and a 3-character value scores -440.
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcPartnerCountries, value, col, c, 2, fields, 11)
                                        Case "OriginCountry"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcCountryCodes, value, col, c, 2, fields, 10)
                                        Case "BopCountries"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcBopCountryCodes, value, col, c, 2, fields, 20)
                                        Case "TransportMode"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcModesOfTransport, value, col, c, 1, fields, 10)
                                        Case "TransactionCodeA"
                                            If CacheTest(Context.OverallContext.LatestYearInfo.CcTransactionCodeA, value, col, c, Context.OverallContext.FieldLength("TransactionCodeA"), fields, 10) Then
                                                ' When several columns hold valid codes, a value of
                                                ' "1" earns one extra point.
                                                If value = "1" Then fields(col, c) += 1 'prefers the first 1 in the column.
                                            End If
                                        Case "TransactionCodeB"
                                            'Special case!
                                            If value = String.Empty Then
                                                fields(col, c) -= 1
                                            ElseIf intValue = 1 Then
                                                fields(col, c) += 11
                                            ElseIf (intValue > 0 AndAlso intValue <= 9) OrElse value = "0" Then
                                                fields(col, c) += 9
                                            Else
                                                fields(col, c) -= 50
                                            End If
                                        Case "AdditionalCode"
                                            'Special case!
                                            If value <> String.Empty Then
                                                If (intValue > 0 AndAlso intValue <= 9) OrElse value = "0" Then
                                                    fields(col, c) += 9
                                                Else
                                                    fields(col, c) -= 30
                                                End If
                                            End If
                                        Case "Procedure"
                                            ' The D procedure list is tried only after a miss on
                                            ' the A list, so a value on neither list is penalized
                                            ' by both.
                                            If Not CacheTest(Context.OverallContext.LatestYearInfo.CcAStatisticalProcedures, value, col, c, Context.OverallContext.FieldLength("Procedure"), fields, 10) Then
                                                CacheTest(Context.OverallContext.LatestYearInfo.CcDStatisticalProcedures, value, col, c, Context.OverallContext.FieldLength("Procedure"), fields, 10)
                                            End If
                                        Case "NationalPort"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcNationalPorts, value, col, c, Context.OverallContext.FieldLength("Port"), fields, 20)
                                        Case "ServiceCode"
                                            ' A length of -1 lets values of any length be looked
                                            ' up in the code list.
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcServiceCodes, value, col, c, -1, fields, 30)
                                        Case "Region"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcNationalRegions, value, col, c, -1, fields, 10)
                                        Case "DeliveryTerms"
                                            CacheTest(Context.OverallContext.LatestYearInfo.CcTermsOfDelivery, value, col, c, -1, fields, 10)
                                        Case "CurrencyCodeForeign"
                                            CacheTest(Context.OverallContext.CcExchangeRates, value, col, c, 3, fields, 10)
                                        Case "FactorName"
                                            CacheTest(Context.PsiContext.Current.CcNetMassFactors, value, col, c, Context.OverallContext.FieldLength("FactorName"), fields, 20)
                                        Case "FormulaName"
                                            CacheTest(Context.PsiContext.Current.CcStatisticalFormulas, value, col, c, Context.OverallContext.FieldLength("FormulaName"), fields, 20)
                                        ' Each numeric field records its candidate index for the
                                        ' largest-value bonus after this loop, and earns 3 for a
                                        ' positive value or loses 1 otherwise.
                                        Case "InvoiceValue"
                                            colPointInvoiceNumber = c
                                            fields(col, c) += NumberTest(intValue)
                                        Case "StatisticalValue"
                                            colPointStatisticalValue = c
                                            fields(col, c) += NumberTest(intValue)
                                        Case "ServiceValue"
                                            colPointServiceValue = c
                                            fields(col, c) += NumberTest(intValue)
                                        Case "NetMass"
                                            colPointNetMass = c
                                            fields(col, c) += NumberTest(intValue)
                                        Case "SupplementaryUnits"
                                            colPointSupplementaryUnits = c
                                            fields(col, c) += NumberTest(intValue)
                                        Case "Declarant"
                                            ' A value that passes the PSI-id VAT check scores +30;
                                            ' any other value scores -10.
                                            If VatCheck.Check(value, Types.VatType.PsiId) Then
                                                fields(col, c) += 30
                                            Else
                                                fields(col, c) -= 10
                                            End If
                                        Case "ReturnPeriod"
                                            ' Four-character values are split 2 and 2.
                                            ' Six-character values starting with "20" use
                                            ' characters 5 and 6 with characters 3 and 4, and
                                            ' those with "20" in the middle use the outer pairs.
                                            ' PeriodTest tries both orders of each pair.
                                            If value.Length = 4 Then
                                                ' This assigns rather than adds, so for this field
                                                ' the score is set by the last row scored.
                                                fields(col, c) = PeriodTest(value.Substring(0, 2), value.Substring(2, 2))
                                            ElseIf value.Length = 6 Then
                                                If value.StartsWith("20") Then
                                                    fields(col, c) = PeriodTest(value.Substring(4, 2), value.Substring(2, 2))
                                                ElseIf value.Substring(2, 2) = "20" Then
                                                    fields(col, c) = PeriodTest(value.Substring(0, 2), value.Substring(4, 2))
                                                Else
                                                    fields(col, c) -= 10
                                                End If
                                            Else
                                                fields(col, c) -= 10
                                            End If

                                        Case "ReturnFlow"
                                            ' Values contained in the literal "AD012IE" score +5
                                            ' and all other values score -20.
                                            If "AD012IE".Contains(value) Then
                                                fields(col, c) += 5
                                            Else
                                                fields(col, c) -= 20
                                            End If

                                        Case "DeclarantReference"
                                            If value.Length > 2 Then
                                                fields(col, c) += 1
                                            ElseIf value.Length = 0 Then
                                                fields(col, c) -= 2
                                            End If

                                        Case "PartnerVat"
                                            If VatCheck.Check(value, Types.VatType.Partner) Then
                                                fields(col, c) += 30
                                            Else
                                                fields(col, c) -= 10
                                            End If

                                        Case "GoodsDescription"
                                            If value = String.Empty Then
                                                fields(col, c) -= 1
                                            ElseIf intValue > 0 Then
                                                fields(col, c) -= 2
                                            ElseIf value.Length > 15 Then
                                                fields(col, c) += 3
                                            End If

                                        ' These fields score nothing, and assignment needs a score
                                        ' above zero, so they are never auto-mapped; the same
                                        ' holds for any name that reaches Case Else.
                                        Case "InvoiceValueForeign", "StatisticalValueForeign"

                                        Case "CurrencyCode"
                                            If value = String.Empty Then
                                                fields(col, c) -= 1
                                            ElseIf value.Length = 3 Then
                                                fields(col, c) += 1
                                            End If

                                        Case "Description"
                                            If value = String.Empty Then
                                                fields(col, c) -= 1
                                            ElseIf intValue > 0 Then
                                                fields(col, c) -= 2
                                            ElseIf value.Length > 6 Then
                                                fields(col, c) += 3
                                            ElseIf value.Length > 2 Then
                                                fields(col, c) += 1
                                            End If

                                        Case "PartnerName", "PsiGoodsCode"
                                            If value = String.Empty Then
                                                fields(col, c) -= 1
                                            ElseIf intValue > 0 Then
                                                fields(col, c) -= 2
                                            ElseIf value.Length > 10 Then
                                                fields(col, c) += 3
                                            ElseIf value.Length > 2 Then
                                                fields(col, c) += 1
                                            End If
                                        Case "ExchangeRate"
                                            fields(col, c) += NumberTest(intValue)
                                        Case Else
                                            ' Does not exist: control last year's file!
                                    End Select
                                Next
                            End If
                        Next

                        ' Bonuses of 5, 4, 3, 2 and 1 go in the array's order, so InvoiceValue
                        ' claims the largest remaining value in the row, StatisticalValue the next
                        ' largest, and so on.
                        Dim tryRowMaxExceed As Integer = 5
                        Dim interestingColumns As Integer() = {colPointInvoiceNumber, colPointStatisticalValue, colPointServiceValue, colPointNetMass, colPointSupplementaryUnits}
                        For Each columnIndex As Integer In interestingColumns
                            If columnIndex < 0 Then Continue For
                            Dim highestValue As Decimal = 0
                            Dim highestIndex As Integer = -1
                            ' Includes the spare last slot of swapped, which is always 0 and so is
                            ' never picked.
                            For searchRow As Integer = 0 To _colsToMap
                                If swapped(searchRow) > 0 AndAlso swapped(searchRow) > highestValue Then
                                    highestIndex = searchRow
                                    highestValue = swapped(searchRow)
                                End If
                            Next
                            ' For example, with swapped values [0, 300, 1200, 50], InvoiceValue
                            ' gets +5 at column 2 and StatisticalValue +4 at column 1. Zeroing the
                            ' winner passes the next largest value to the next field.
                            If highestIndex >= 0 Then
                                fields(highestIndex, columnIndex) += tryRowMaxExceed
                                tryRowMaxExceed -= 1
                                swapped(highestIndex) = 0
                            End If
                        Next
                    End If
                Next


                Dim affectedRows As New ArrayList
                ' Greedy from left to right: each unassigned column takes the unassigned field
                ' with the highest score above zero, ties keep the earlier field, and a column
                ' with no positive score keeps its placeholder.
                For currentCol As Integer = 0 To _colsToMap - 1
                    Dim bestIdx As Integer = -1
                    Dim bestValue As Double = 0
                    If fields(currentCol, 0) <> ALREADYASSIGNED Then
                        For currentRow As Integer = 0 To cols - 1
                            If fields(_colsToMap, currentRow) <> ALREADYASSIGNED Then
                                If fields(currentCol, currentRow) > bestValue Then
                                    bestIdx = currentRow
                                    bestValue = fields(currentCol, currentRow)
                                End If
                            End If
                        Next
                        If bestIdx >= 0 Then
                            Dim row As DataRow = Me._unUsedFieldsTable.Rows(bestIdx)
                            Dim unUsedField As String = row.Item(0).ToString
                            fields(_colsToMap, bestIdx) = ALREADYASSIGNED
                            fields(currentCol, 0) = ALREADYASSIGNED
                            'Found a winner. Find a row and update
                            Dim usedRow As DataRow = Nothing
                            ' Finds the used row whose order is this column's 1-based position,
                            ' normally the placeholder added by the preview. usedRow is reset on
                            ' each miss so that it ends up Nothing if no row matches.
                            For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                                usedRow = Me.grdUsedFields.Item(i)
                                If CInt(usedRow(0)) = currentCol + 1 Then
                                    Exit For
                                Else
                                    usedRow = Nothing
                                End If
                            Next

                            If Not usedRow Is Nothing Then
                                usedRow.Item(1) = unUsedField
                                usedRow(2) = Me.GetTotalLength(unUsedField)
                                usedRow(3) = Me.myFieldSet.KeyField.Value
                                affectedRows.Add(row)
                                myFieldSet.SetMultiPsiFieldUsage(unUsedField, True)
                            End If
                        End If
                    End If
                Next

                ' Unused rows are deleted only after every column is decided, so the row indexes
                ' in the score matrix stay aligned with _unUsedFieldsTable.Rows.
                For Each row As DataRow In affectedRows
                    row.Delete()
                Next
            End If

        End Sub

        ''' <summary>
        ''' Copies the reader's rows into a new _tryDataTable and updates _colsToMap. On any failure
        ''' the partial table is disposed and set to Nothing, so the rest of the form sees no
        ''' sample.
        ''' </summary>
        Private Sub HandleTryData(ByVal importReader As IDataReader, ByVal totalToImport As Integer)
            Dim i As Integer

            Try
                _tryDataTable = New DataTable
                _tryDataTable.Locale = CultureInfo.InvariantCulture
                ' Text readers fill a fixed 101-slot array per row, so 101 object columns named
                ' Col00 to Col100 are created first. _colsToMap becomes the largest value count
                ' returned by any row.
                If TypeOf importReader Is Jalvedor.Database.TextReader Then
                    'make the columns beforehand so they can be filled correctly with data
                    For i = 0 To ROWS_TO_TRY
                        _tryDataTable.Columns.Add("Col" & i.ToString("00", CultureInfo.InvariantCulture), System.Type.GetType("System.Object"))
                    Next
                    For i = 0 To ROWS_TO_TRY - 1
                        If Not importReader.Read() Then Exit For
                        Dim theRow(100) As Object
                        _colsToMap = Math.Max(_colsToMap, importReader.GetValues(theRow))
                        _tryDataTable.Rows.Add(theRow)
                    Next
                Else
                    _tryDataTable.Load(importReader, LoadOption.OverwriteChanges)
                    ' For other readers the column count is taken from the first loaded row.
                    _colsToMap = _tryDataTable.Rows.Item(0).ItemArray.Length
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                If Not _tryDataTable Is Nothing Then
                    _tryDataTable.Dispose()
                    _tryDataTable = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Affinity for numeric fields: +3 for a positive value and -1 for zero.
        ''' </summary>
        Private Shared Function NumberTest(ByVal value As Decimal) As Int32
            If value > 0 Then Return 3
            Return -1
        End Function

        ''' <summary>
        ''' Scores +30 when either order of the two parts is a valid period and year, and -20
        ''' otherwise.
        ''' </summary>
        Private Shared Function PeriodTest(ByVal a As String, ByVal b As String) As Int32
            If FixedPeriodTest(a, b) Then Return 30
            If FixedPeriodTest(b, a) Then Return 30
            Return -20
        End Function

        ''' <summary>
        ''' m must fall in one of the ranges "01"-"12", "Q1"-"Q4", "K1"-"K4" or "-1"-"-4" by string
        ''' comparison. y must parse as an integer, and after adding 2000 it must be within one year
        ''' either side of the current year, so with current year N the accepted years are N - 1, N
        ''' and N + 1.
        ''' </summary>
        Private Shared Function FixedPeriodTest(ByVal m As String, ByVal y As String) As Boolean
            If (m >= "01" AndAlso m <= "12") OrElse (m >= "Q1" AndAlso m <= "Q4") OrElse (m >= "K1" AndAlso m <= "K4") OrElse (m >= "-1" AndAlso m <= "-4") Then
                Dim year As Integer
                If Not Integer.TryParse(y, year) Then
                    Return False
                End If

                year += 2000
                Return year - Date.Now.Year <= 1 AndAlso year - Date.Now.Year > -2
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same as the full overload, with a miss penalty multiplier of 20.
        ''' </summary>
        Private Shared Function CacheTest(ByVal cc As Caching.Cache, ByVal value As String, ByVal col As Integer, ByVal idx As Integer, ByVal goodLength As Integer, ByRef affin(,) As Integer, ByVal cacheHitBonus As Integer) As Boolean
            Return CacheTest(cc, value, col, idx, goodLength, affin, cacheHitBonus, 20)
        End Function

        ''' <summary>
        ''' Adjusts affin(col, idx) by looking value up in the cache argument and returns True only
        ''' on a hit. An empty value leaves the score unchanged and returns False; a Nothing cache
        ''' costs 1; a goodLength of -1 skips the length check. A miss costs cacheHitBonus ×
        ''' cacheMissPenalty, and a wrong length costs twice that; with bonus 10 and penalty 20 that
        ''' is -200 and -400.
        ''' </summary>
        Private Shared Function CacheTest(ByVal cc As Caching.Cache, ByVal value As String, ByVal col As Integer, ByVal idx As Integer, ByVal goodLength As Integer, ByRef affin(,) As Integer, ByVal cacheHitBonus As Integer, ByVal cacheMissPenalty As Integer) As Boolean
            If value = String.Empty Then Exit Function
            If cc Is Nothing Then
                affin(col, idx) -= 1
            ElseIf goodLength = -1 Then
                If cc.Contains(value) Then
                    affin(col, idx) += cacheHitBonus
                    Return True
                Else
                    affin(col, idx) -= cacheHitBonus * cacheMissPenalty
                End If
            ElseIf value.Length = goodLength Then
                If cc.Contains(value) Then
                    affin(col, idx) += cacheHitBonus
                    Return True
                Else
                    affin(col, idx) -= cacheHitBonus * cacheMissPenalty
                End If
            Else
                affin(col, idx) -= cacheHitBonus * (cacheMissPenalty * 2)
            End If
        End Function

        ''' <summary>
        ''' The four navigator buttons move to the first, previous, next or last sample row and show
        ''' the 1-based position. The very large target is clamped to the last row.
        ''' </summary>
        Private Sub btnValAllLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnValAllLeft.Click
            MoveToPosition(0)
            Me.txtValue.Text = (_rowPosition + 1).ToString("0", CultureInfo.InvariantCulture)
        End Sub

        Private Sub btnValLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnValLeft.Click
            MoveToPosition(_rowPosition - 1)
            Me.txtValue.Text = (_rowPosition + 1).ToString("0", CultureInfo.InvariantCulture)
        End Sub

        Private Sub btnValRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnValRight.Click
            MoveToPosition(_rowPosition + 1)
            Me.txtValue.Text = (_rowPosition + 1).ToString("0", CultureInfo.InvariantCulture)
        End Sub

        Private Sub btnValAllRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnValAllRight.Click
            MoveToPosition(9999999)
            Me.txtValue.Text = (_rowPosition + 1).ToString("0", CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' The text box is 1-based, and non-numeric or non-positive input is ignored. Setting the
        ''' text from the buttons runs this again with the same position, which changes nothing.
        ''' </summary>
        Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.TextChanged
            Dim i As Integer = 0
            If Integer.TryParse(Me.txtValue.Text, i) AndAlso i > 0 Then
                MoveToPosition(i - 1)
            End If
        End Sub

        Private _rowPosition As Integer = 0
        ''' <summary>
        ''' Clamps position into the sample's row range (150 with 100 rows gives 99) and refreshes
        ''' the grid so that LookupFieldValue draws the newly selected row.
        ''' </summary>
        Private Sub MoveToPosition(ByVal position As Integer)
            Try
                If _tryDataTable Is Nothing OrElse _tryDataTable.Rows.Count <= 0 Then
                    Exit Sub
                End If
                _rowPosition = Math.Min(_tryDataTable.Rows.Count - 1, position)
                _rowPosition = Math.Max(0, _rowPosition)

                _currentSampleRow = _tryDataTable.Rows(_rowPosition)

                grdUsedFields.Refresh()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try

        End Sub


        ''' <summary>
        ''' Handles Validated despite its name. After an edit in the order column, column 4 is kept
        ''' equal to the order.
        ''' </summary>
        Private Sub grdUsedFields_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdUsedFields.Validated
            Try
                If (Not Me.grdUsedFields.CurrentRow Is Nothing) Then
                    If Me.grdUsedFields.CurrentCell.ColumnNumber = 0 Then
                        Me.grdUsedFields.CurrentRow(4) = Me.grdUsedFields.CurrentRow(0)
                        Me.myFieldSet.HasChanges = True
                    End If
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Set by DragOver on the used grid and cleared at the start of each drag, so a drop on the
        ''' used grid is only processed if the drag passed over it.
        ''' </summary>
        Private _dragging As Boolean
        Private Sub grdUsedFields_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles grdUsedFields.DragOver
            _dragging = True
        End Sub

        ''' <summary>
        ''' Starts a drag from either grid with the row under the mouse as the data. Placeholder
        ''' rows in the used grid cannot be dragged.
        ''' </summary>
        Private Sub grdUnUsedFields_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdUnUsedFields.MouseDown, grdUsedFields.MouseDown
            Try
                Dim grid As Gui.Grid.ListGrid = DirectCast(sender, Gui.Grid.ListGrid)
                Dim info As DataGrid.HitTestInfo = grid.HitTest(e.X, e.Y)

                If info.Row >= 0 Then
                    Dim row As DataRow = grid.Item(info.Row)
                    If row Is Nothing Then Exit Sub

                    'not allowed to drag placeholder
                    If sender Is grdUsedFields AndAlso row.Item(1).ToString.StartsWith("**") Then Return

                    _dragging = False
                    grid.DoDragDrop(grid.Item(info.Row), DragDropEffects.Copy)

                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub

        Private Sub grdFields_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles grdUsedFields.DragEnter, grdUnUsedFields.DragEnter
            e.Effect = DragDropEffects.Copy
        End Sub

        Private _insertedAt As Integer = -1
        ''' <summary>
        ''' Handles drops on the used grid. Drop handlers tell the source apart by row width: a
        ''' 1-column row comes from the unused grid and a wider row is a used row being moved.
        ''' </summary>
        Private Sub grdUsedFields_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles grdUsedFields.DragDrop
            'This happens when a draggable cell is dropped on the used fields
            Try
                Dim insertList As Integer = -1
                If _dragging AndAlso e.Data.GetDataPresent(GetType(DataRow)) Then
                    Dim sourceRow As DataRow = CType(e.Data.GetData(GetType(DataRow)), DataRow)
                    Dim destPoint As Point = Me.grdUsedFields.PointToClient(New Point(e.X, e.Y))
                    Dim selectedRow As Integer = Me.grdUsedFields.HitTest(destPoint.X, destPoint.Y).Row
                    Dim freshOne As Boolean = sourceRow.ItemArray.Length = 1
                    Dim fieldname As String
                    If freshOne Then
                        fieldname = sourceRow.ItemArray(0).ToString
                    Else
                        fieldname = sourceRow.ItemArray(1).ToString
                    End If

                    If freshOne Then
                        ' An unused field goes onto the placeholder under the cursor, else onto
                        ' the first placeholder, else into a new row after the highest order.
                        If selectedRow < 0 OrElse Not grdUsedFields.Item(selectedRow).Item(1).ToString().StartsWith("**") Then
                            selectedRow = -1
                            For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                                If Me.grdUsedFields.Item(i).Item(1).ToString().StartsWith("**") Then
                                    selectedRow = i
                                    Exit For
                                End If
                            Next
                        End If

                        If selectedRow >= 0 Then
                            Dim destRow As DataRow = Me.grdUsedFields.Item(selectedRow)
                            destRow(1) = fieldname
                            destRow(2) = Me.GetTotalLength(fieldname)
                            insertList = CInt(destRow(0))
                        Else
                            Dim usedField As DataRow = myFieldSet.UsedFieldsTable.NewRow
                            Dim newOrder As Integer = Me.GetHighestOrder() + 1
                            usedField(0) = newOrder
                            usedField(1) = fieldname
                            usedField(2) = Me.GetTotalLength(fieldname)
                            usedField(3) = myFieldSet.KeyField.Value
                            usedField(4) = newOrder
                            myFieldSet.UsedFieldsTable.Rows.Add(usedField)
                            insertList = newOrder
                        End If


                        ' Delete the Row from the unusedFields
                        sourceRow.Delete()
                        myFieldSet.SetMultiPsiFieldUsage(fieldname, True)

                    ElseIf selectedRow < 0 Then
                        sourceRow(0) = Me.GetHighestOrder() + 1
                        sourceRow(4) = sourceRow(0)
                    Else
                        insertList = CInt(Me.grdUsedFields.Item(selectedRow).Item(0))
                        'Put it in the place
                        swapUsedRows(sourceRow, grdUsedFields.Item(selectedRow))
                    End If


                    ' After an unused-field drop, the row holding the new field is selected and
                    ' all other rows are unselected; insertList is reset, so no later reselection
                    ' happens.
                    If freshOne Then
                        insertList = -1
                        Me._insertedAt = -1
                        For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                            Dim rowI As DataRow = Me.grdUsedFields.Item(i)
                            If rowI Is Nothing = False AndAlso fieldname.Equals(rowI.Item(1)) Then
                                Me.grdUsedFields.Select(i)
                                Me.grdUsedFields.CurrentRowIndex = i
                            Else
                                Me.grdUsedFields.UnSelect(i)
                            End If
                        Next
                    End If
                End If
                ' Only a swap leaves _insertedAt at 0 or above; grdUsedFields_SelectionChanged
                ' consumes it.
                _insertedAt = insertList
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            Finally
                If Not myFieldSet Is Nothing Then
                    myFieldSet.HasChanges = True
                    myFieldSet.EvaluateAll()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' After a swap drop, forces the selection onto the row whose order equals _insertedAt,
        ''' then clears it so that this happens only once.
        ''' </summary>
        Private Sub grdUsedFields_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdUsedFields.SelectionChanged
            Try
                If _insertedAt >= 0 Then
                    For i As Integer = 0 To Me.grdUsedFields.DataView.Count - 1
                        If (Not Me.grdUsedFields.Item(i) Is Nothing) AndAlso (Not Me.grdUsedFields.Item(i).Item(0) Is Nothing) AndAlso CInt(Me.grdUsedFields.Item(i).Item(0)) = _insertedAt Then
                            Me.grdUsedFields.ForceSelect(i)
                            Me.grdUsedFields.CurrentRowIndex = i
                            Exit For
                        End If
                    Next
                    _insertedAt = -1
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Swaps the field names and lengths of two used rows; each position keeps its own order
        ''' and columns 3 and 4. Both rows are deleted and replaced by new ones, so the view
        ''' re-sorts and the passed row objects no longer belong to the grid; for example, order 2
        ''' NetMass/10 and order 3 Region/2 become order 2 Region/2 and order 3 NetMass/10.
        ''' </summary>
        Private Sub swapUsedRows(ByVal source As DataRow, ByVal dest As DataRow)
            'Only called if both rows exist
            If Not source Is dest Then
                'swap fieldname and length, keep the order
                Dim mySourceRow As DataRow = Me.myFieldSet.UsedFieldsTable.NewRow
                mySourceRow(0) = source.Item(0)
                mySourceRow(1) = dest.Item(1)
                mySourceRow(2) = dest.Item(2)
                mySourceRow(3) = source.Item(3)
                mySourceRow(4) = source(4)
                Dim myDestRow As DataRow = Me.myFieldSet.UsedFieldsTable.NewRow
                myDestRow(0) = dest.Item(0)
                myDestRow(1) = source.Item(1)
                myDestRow(2) = source.Item(2)
                myDestRow(3) = dest.Item(3)
                myDestRow(4) = dest(4)
                source.Delete()
                dest.Delete()
                Me.myFieldSet.UsedFieldsTable.Rows.Add(mySourceRow)
                Me.myFieldSet.UsedFieldsTable.Rows.Add(myDestRow)
            End If
        End Sub


        ''' <summary>
        ''' Handles drops on the unused grid; only used rows, which are wider than one column, are
        ''' accepted. The field is added back as unused and, as in AddToUnUsedFields, its used row
        ''' is deleted, or turned into a placeholder when a sample is loaded.
        ''' </summary>
        Private Sub grdUnUsedFields_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles grdUnUsedFields.DragDrop
            Try
                If e.Data.GetDataPresent(GetType(DataRow)) Then
                    Dim sourceRow As DataRow = CType(e.Data.GetData(GetType(DataRow)), DataRow)
                    If sourceRow.ItemArray.Length() = 1 Then Exit Sub
                    Dim fieldname As String = sourceRow.ItemArray(1).ToString
                    Dim newRow As DataRow = Me._unUsedFieldsTable.NewRow
                    newRow(0) = fieldname

                    Me._unUsedFieldsTable.Rows.Add(newRow)
                    myFieldSet.SetMultiPsiFieldUsage(fieldname, False)
                    If grdUsedFields.TableStyles(0).GridColumnStyles(3).MappingName = String.Empty Then
                        sourceRow.Delete()
                    Else
                        sourceRow(1) = GetDummyName()
                    End If
                    ' Moves the unused grid to the row that was just added.
                    Me.grdUnUsedFields.FindExact(fieldname)
                End If

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            Finally
                If Not myFieldSet Is Nothing Then
                    myFieldSet.HasChanges = True
                    myFieldSet.EvaluateAll()
                End If
            End Try
        End Sub

        Private _dumNum As Integer = 0
        ''' <summary>
        ''' Returns "**1", "**2" and so on. The "**" prefix is what every placeholder check in this
        ''' form tests, and the counter restarts when the path changes.
        ''' </summary>
        Private Function GetDummyName() As String
            _dumNum += 1
            Return "**" & _dumNum.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The drag-and-drop tip appears when the mouse is over a move button: its text changes
        ''' from the Control colour to ControlText and back when the mouse leaves.
        ''' </summary>
        Private Sub btn_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.MouseEnter, btnRemove.MouseEnter, btnAddAll.MouseEnter, btnRemoveAll.MouseEnter, btnUp.MouseEnter, btnDown.MouseEnter
            Me.lblDragDropTip.ForeColor = SystemColors.ControlText
        End Sub
        Private Sub btn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.MouseLeave, btnRemove.MouseLeave, btnAddAll.MouseLeave, btnRemoveAll.MouseLeave, btnUp.MouseLeave, btnDown.MouseLeave
            Me.lblDragDropTip.ForeColor = SystemColors.Control
        End Sub

        ''' <summary>
        ''' For an editable record the fields group leaves room for the tip label at the bottom;
        ''' otherwise the group fills the panel and the tip is placed just below its visible area.
        ''' </summary>
        Public Overloads Sub Show()
            MyBase.Show()
            If Not myFieldSet.IsTemplate AndAlso myFieldSet.Enabled Then
                Me.grpFields.Height = Me.PanelContents.Height - Me.grpFields.Top - Me.lblDragDropTip.Height
                Me.lblDragDropTip.Top = Me.PanelContents.Height - Me.lblDragDropTip.Height
            Else
                Me.grpFields.Height = Me.PanelContents.Height - Me.grpFields.Top
                Me.lblDragDropTip.Top = Me.PanelContents.Height
            End If
        End Sub

    End Class

End Namespace
