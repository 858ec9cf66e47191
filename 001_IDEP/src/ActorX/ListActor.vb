' Base class for actors that show the rows of a table in a grid and open detail actors on them.
' The list form passes a selection delegate in through SelectionGetter. The indexer,
' ApplyOnSelection and DeleteFromList all read the grid's selected rows through that delegate, and
' the indexer returns Nothing until it is set. Add, Edit and Consult pass straight to the derived
' ShowDetails, and SpawnActor is the helper that hands a new or selected row to a detail actor.
' Column styles are built lazily by the derived CreateColumnStyles and kept until Dispose.
' Exceptions are reported to Handler and rethrown only when it judges them critical; otherwise the
' call returns False or Nothing.
Imports EH
Imports IDEP.Actors
Imports System.Globalization

Namespace ActorX

    Public MustInherit Class ListActor
        Inherits ActorBase

        ''' <summary>
        ''' Grid delegate that returns the current selection for a given kind, set through
        ''' SelectionGetter (ListForm does this) and cleared in Dispose.
        ''' </summary>
        Private _getGridSelection As Gui.Grid.SelectionGetter
        ''' <summary>
        ''' Cache for CreateColumnStyles; this actor owns it and disposes it.
        ''' </summary>
        Private _columnStyles As Gui.Grid.ColumnStyles

        Protected MustOverride Function CreateColumnStyles() As Gui.Grid.ColumnStyles

        ''' <summary>
        ''' Opens the detail view in the given mode; its result is what Add, Edit and Consult
        ''' return.
        ''' </summary>
        Protected MustOverride Function ShowDetails(ByVal showMode As Mode) As Boolean

        ''' <summary>
        ''' Per-row action for ApplyOnSelection; True means that row was handled.
        ''' </summary>
        Protected Delegate Function ListRowCallback(ByVal row As DataRow) As Boolean

        ''' <summary>
        ''' The edit flag is kept only as the initial Mode: Modify when editing is allowed, else
        ''' Consult. EditAllowed reads it back from Mode, so a later change of Mode also changes
        ''' EditAllowed.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal kind As String, ByVal editAllowed As Boolean)
            MyBase.New(name, kind)
            If editAllowed Then
                Mode = Mode.Modify
            Else
                Mode = Mode.Consult
            End If
        End Sub

        Public ReadOnly Property EditAllowed() As Boolean
            Get
                Return Mode = Mode.Modify
            End Get
        End Property

        Public Property SelectionGetter() As Gui.Grid.SelectionGetter
            Get
                Return _getGridSelection
            End Get
            Set(ByVal value As Gui.Grid.SelectionGetter)
                _getGridSelection = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer, so actor(kind) asks the grid for a selection; it returns Nothing rather
        ''' than failing while no getter is set.
        ''' </summary>
        Default Public ReadOnly Property GetSelection(ByVal kind As Gui.Grid.SelectionKind) As Gui.Grid.Selection
            Get
                If _getGridSelection Is Nothing Then Return Nothing
                Return _getGridSelection(kind)
            End Get
        End Property

        Public ReadOnly Property ColumnStyles() As Gui.Grid.ColumnStyles
            Get
                Try
                    ' Built on first read only; if CreateColumnStyles throws, the field stays
                    ' Nothing and the next read tries again.
                    If _columnStyles Is Nothing Then _columnStyles = CreateColumnStyles()
                    Return _columnStyles

                Catch e As Exception
                    Handler.Report(e)
                    If Handler.IsCritical(e) Then
                        Throw
                    Else
                        Return Nothing
                    End If
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Runs the callback on every selected row, even after one returns False, and returns True
        ''' when at least one call returned True. For example, three rows answering False, True,
        ''' False give True. A missing selection gives False, and a non-critical exception keeps
        ''' whatever result the earlier rows produced.
        ''' </summary>
        Protected Function ApplyOnSelection(ByVal callback As ListRowCallback) As Boolean
            If callback Is Nothing Then Return False
            Dim success As Boolean
            Try
                Dim selection As Gui.Grid.Selection = _getGridSelection(Gui.Grid.SelectionKind.MultipleRows)
                If selection Is Nothing Then Return False
                Dim rows As ArrayList = selection.MultipleRows
                For Each row As DataRow In rows
                    If callback(row) Then
                        success = True
                    End If
                Next row
            Catch e As Exception
                Handler.Report(e)
                If Handler.IsCritical(e) Then
                    Throw
                End If
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Builds a one-row prompt from the caption of PromptFieldName and that row's value, using
        ''' the raw field text or PromptValueFormatter's output. It returns the user's answer to the
        ''' confirmation message.
        ''' </summary>
        Protected Function ConfirmOperation(ByVal confirmation As String, ByVal row As DataRow) As Boolean

            If row Is Nothing Then Return False

            Dim line As String = Localisation.ResourceManager.GetCaption(PromptFieldName, Name)
            Dim value As String

            If PromptValueFormatter Is Nothing Then
                value = row(PromptFieldName).ToString()
            Else
                value = PromptValueFormatter(row)
            End If

            ' Invariant formatting keeps the layout identical in every culture; for example,
            ' captions "Selected" and "Code" with value "A1" give "Selected#Code: A1".
            Dim prompt As String = String.Format(CultureInfo.InvariantCulture, "{0}#{1}: {2}", Localisation.ResourceManager.GetCaption("SingleSelection", Name), line, value)
            Return Localisation.Message.Confirm(confirmation, prompt)

        End Function

        ''' <summary>
        ''' Missing or empty lists are refused without asking. Several rows get a generic prompt
        ''' with no values, and exactly one row goes to the single-row overload so its value is
        ''' shown.
        ''' </summary>
        Protected Function ConfirmOperation(ByVal confirmation As String, ByVal rowsCollection As ArrayList) As Boolean

            If rowsCollection Is Nothing Then Return False
            If rowsCollection.Count = 0 Then Return False

            Dim line As String = Localisation.ResourceManager.GetCaption(PromptFieldName, Name)
            If rowsCollection.Count > 1 Then
                Dim prompt As String = String.Format(CultureInfo.InvariantCulture, "{0}#{1}", Localisation.ResourceManager.GetCaption("MultipleSelection", Name), line)
                Return Localisation.Message.Confirm(confirmation, prompt)
            Else
                Return ConfirmOperation(confirmation, CType(rowsCollection(0), DataRow))
            End If

        End Function

        ''' <summary>
        ''' Asks once for the whole selection, then deletes row by row. It saves only if at least
        ''' one Delete returned True, so a refusal, or no row deleted, leaves the data set unsaved
        ''' and returns False.
        ''' </summary>
        Protected Overridable Function DeleteFromList(ByVal sender As Object) As Boolean
            Try
                Dim selection As Gui.Grid.Selection = _getGridSelection(Gui.Grid.SelectionKind.MultipleRows)
                If selection Is Nothing Then Return False
                Dim rows As ArrayList = selection.MultipleRows
                If Not ConfirmOperation("ConfirmDelete", rows) Then Return False
                Dim success As Boolean
                Busy(True)
                For Each row As DataRow In rows
                    If Delete(row) Then success = True
                Next row
                ' Cleared before Save so the save runs outside the busy state; the Finally clears
                ' it again on every exit path, exceptions included.
                Busy(False)
                If success Then
                    Return Save()
                Else
                    Return False
                End If
            Catch e As Exception
                Handler.Report(e)
                If Handler.IsCritical(e) Then Throw
                Return False
            Finally
                Busy(False)
            End Try
        End Function

        ''' <summary>
        ''' Sets the detail actor's mode, id and owning list, then gives it a fresh row for Add, or
        ''' else the selected row and its position. Outside Add mode with no selection, DataRow is
        ''' left as it was. The result is the spawned actor's Locked value, not merely whether setup
        ''' succeeded.
        ''' </summary>
        Protected Function SpawnActor(ByVal spawnedActor As ActorBase,
            ByVal showMode As Mode, ByVal spawnedId As String, ByVal selection As Gui.Grid.Selection) As Boolean
            If spawnedActor Is Nothing Then Return False
            Try
                Busy(True)
                spawnedActor.Mode = showMode
                spawnedActor.Id = spawnedId
                spawnedActor.ListActor = Me
                If showMode = Mode.Add Then
                    If TypeOf Me Is IDEP.Actors.LineListActor AndAlso Not ListView Is Nothing Then _
                        ListView.MoveLast()
                    spawnedActor.DataRow = NewRow()
                ElseIf Not selection Is Nothing Then
                    spawnedActor.DataRow = selection.Row
                    spawnedActor.RowPosition = selection.Position
                End If
                Return spawnedActor.Locked
            Catch e As Exception
                Handler.Report(e)
                If Handler.IsCritical(e) Then Throw
                Return False
            Finally
                Busy(False)
            End Try
        End Function

        Protected Overridable Function Add(ByVal sender As Object) As Boolean
            Return ShowDetails(Mode.Add)
        End Function

        Protected Overridable Function Edit(ByVal sender As Object) As Boolean
            Return ShowDetails(Mode.Modify)
        End Function

        Protected Overridable Function Consult(ByVal sender As Object) As Boolean
            Return ShowDetails(Mode.Consult)
        End Function

        Protected Function PrintList(ByVal sender As Object) As Boolean
            ' Uses the cached field directly; the ListForm actor constructor fills it by reading
            ' ColumnStyles.
            Dim printer As New Printing.DataGridPrinter(ListView.Grid.DataView, _columnStyles.TableStyle.GridColumnStyles, View)
            Return printer.Print(View.Text)
        End Function

        ''' <summary>
        ''' Reloads the data set from the adapter. A Boolean sender means keep a position: True
        ''' moves to the last row, and False reselects the previous row index. Any other sender just
        ''' raises a selection-changed notice. While ListView.Users is nonzero, it returns True
        ''' without reloading.
        ''' </summary>
        Public Overridable Function RefreshList(ByVal sender As Object) As Boolean
            Try
                If ListView.Users <> 0 Then Return True
                Dim reloadByMove As Boolean = TypeOf sender Is Boolean
                Dim moveLast As Boolean
                Dim position As Integer
                If reloadByMove Then
                    moveLast = CType(sender, Boolean)
                    If ListView Is Nothing Then
                        moveLast = True
                    Else
                        position = ListView.Grid.CurrentRowIndex
                    End If
                End If
                Busy(True)
                ' Tables are cleared only when nothing is pending, so unsaved changes are not
                ' thrown away before Fill.
                If Not DataSet.HasChanges() Then DataSet.Clear()
                Adapter.Fill(DataSet)
                If reloadByMove Then
                    If moveLast Then
                        ListView.MoveLast()
                    Else
                        ' Reselects by index, so if rows above it were added or removed, a
                        ' different row can end up selected.
                        ListView.Grid.ForceSelect(position)
                    End If
                Else
                    ListView.Grid.RaiseSelectionChanged("RefreshList")
                End If
                ListView.Grid.AutoSizeColumns()
                Return True
            Catch e As Exception
                Handler.Report(e)
                If Handler.IsCritical(e) Then
                    Throw
                Else
                    Return False
                End If
            Finally
                Busy(False)
            End Try
        End Function

        ''' <summary>
        ''' Hook for derived classes, called from OnViewAction with the newly selected row; the base
        ''' does nothing and returns False.
        ''' </summary>
        Protected Overridable Function SelectionChanged(ByVal row As DataRow) As Boolean
            Return False
        End Function

        Public Overrides Function Save() As Boolean
            ' The list form is read before saving, and its columns are resized afterwards so the
            ' grid fits the saved data.
            Dim currentListView As ViewX.ListForm = ListView
            Dim checkSave As Boolean = MyBase.Save()
            If Not currentListView Is Nothing Then currentListView.Grid.AutoSizeColumns()
            Return checkSave
        End Function

        ''' <summary>
        ''' Routes view events. The default action (a double-click in the list) opens Consult or
        ''' Edit according to Mode, and a selection change passes the grid's current row to
        ''' SelectionChanged.
        ''' </summary>
        Private Sub OnViewAction(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.ViewAction
            Try
                Select Case e.EventType
                    Case EventType.DefaultAction
                        If Mode = Mode.Consult Then
                            Consult(sender)
                        Else
                            Edit(sender)
                        End If
                    Case EventType.SelectionChanged
                        Dim row As DataRow = Gui.Grid.ListGrid.GetRow(sender)
                        SelectionChanged(row)
                End Select
            Catch ex As Exception
                Handler.Report(ex)
                If Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        ''' <summary>
        ''' Releases the column styles and drops the grid delegate so the actor no longer reaches
        ''' into the form; the base Dispose runs even if that fails.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing Then
                    If Not _columnStyles Is Nothing Then
                        _columnStyles.Dispose()
                        _columnStyles = Nothing
                    End If
                    _getGridSelection = Nothing
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

    End Class

End Namespace
