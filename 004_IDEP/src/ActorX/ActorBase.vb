' Provides the shared base for actors that pair one managed form with one record or data set,
' covering loading, record locking, validation, saving and closing. A data set is built lazily
' from the command a subclass returns in ConfigureDataSource, through an adapter bound to the
' connection. An actor without its own data set or adapter falls back to its ListActor for new
' rows and locks, and Save pushes the subject's row through that list actor. Assigning DataRow
' locks the row first and only then loads it into Subject, and MayClose releases the lock.
' InternalInitialise and Dispose keep the list form's user count balanced, so Mode must stay the
' same between them.
Imports System.Data
Imports System.Windows.Forms
Imports Jalvedor.Database
Imports ViewX
Imports MenuHandling

Namespace ActorX

    Public MustInherit Class ActorBase
        Implements IDisposable

        Private _mode As Mode          ' The current mode of operation
        Private _name As String        ' The model name of the actor
        Private _id As String          ' The current id of the actor
        ''' <summary>
        ''' Outcome of the last lock attempt made by LoadDataRow, cleared once Save finds nothing to
        ''' write and releases the lock; Locked exposes it only in Modify mode.
        ''' </summary>
        Private _locked As Boolean    ' Private status
        Private _view As ManagedForm       ' The View managed by the actor.
        Private _iconIndex As ImageIndex ' The image index of the icon for thos form.
        ''' <summary>
        ''' Assigned at most once through ListActor; supplies the data set, lock, prompt field and
        ''' list form when this actor has none of its own.
        ''' </summary>
        Private _listActor As ListActor
        Private _subject As Database.IDataRecord
        Private _connection As PritalorDataConnection
        Private _adapter As PritalorDataAdapter
        Private _dataSet As DataSet
        Private _dataRow As DataRow
        ''' <summary>
        ''' True only when DataRow was both locked and loaded into Subject; see LoadDataRow.
        ''' </summary>
        Private _dataLoaded As Boolean
        Private _rowPosition As Integer
        Private _formatter As Formatter
        Private _allowSaveInvalid As Boolean
        ''' <summary>
        ''' Cache for PromptFieldName; Nothing means not yet derived.
        ''' </summary>
        Private _promptField As String
        Private _kind As String
        Private _sticky As Boolean

        ''' <summary>
        ''' Shared by every actor: InternalUpdate adds each view on Loaded and removes it on Closed,
        ''' and does nothing while no work area is set.
        ''' </summary>
        Private Shared _workarea As IWorkArea

        ''' <summary>
        ''' The kind is meant to be Local or Psi; the other constructors leave it Nothing, and only
        ''' the constructor taking sticky sets _sticky.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal kind As String)
            MyBase.New()
            _name = name
            _kind = kind
        End Sub

        Protected Sub New(ByVal name As String)
            MyBase.New()
            _name = name
        End Sub

        ''' <summary>
        ''' Turns a whole row into the text shown after the prompt caption in the already-in-use
        ''' warning, in place of the prompt field's own value.
        ''' </summary>
        Protected Delegate Function Formatter(ByVal value As DataRow) As String

        Protected Sub New(ByVal name As String, ByVal sticky As Boolean)
            MyBase.New()
            _name = name
            _sticky = sticky
        End Sub

        ''' <summary>
        ''' Raised only from TriggerEvent, carrying the EventType in ActorX.EventArgs.
        ''' </summary>
        Public Event ViewAction As EventHandler(Of EventArgs)

        ''' <summary>
        ''' Runs before the user count is incremented, so Mode and ListActor set by a subclass here
        ''' are the values InternalInitialise checks.
        ''' </summary>
        Protected MustOverride Sub OnInitialise()

        ''' <summary>
        ''' Consult-mode and list screens do not count as users of the list. Dispose must decrement
        ''' under the same condition, so Mode must not change in between.
        ''' </summary>
        Public Sub InternalInitialise()
            OnInitialise()
            If (Mode <> Mode.Consult) AndAlso (Not TypeOf Me Is ListActor) Then
                ListView?.IncrementUsers()
            End If
        End Sub

        ''' <summary>
        ''' Lets the subclass react first through OnUpdate, then acts on the state: Initialising and
        ''' Updating refresh the view, while Loaded and Closed register or unregister it with the
        ''' shared work area. The wait cursor is restored in Finally even when OnUpdate throws, and
        ''' the exception is rethrown only when IsCritical reports it critical.
        ''' </summary>
        Public Sub InternalUpdate(ByVal state As UpdateState)
            Try
                Busy(True)
                OnUpdate(state)
                Select Case state
                    Case UpdateState.Initialising
                        _view.InternalUpdateView()
                    Case UpdateState.Updating
                        _view.InternalUpdateView()
                    Case UpdateState.Loaded
                        _workarea?.Add(_view)
                    Case UpdateState.Closed
                        _workarea?.Remove(_view)
                End Select
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                Busy(False)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing while no view is attached, so data calls can run before a form exists.
        ''' </summary>
        Protected Sub Busy(ByVal working As Boolean)
            If _view Is Nothing Then Exit Sub
            If working Then
                _view.Cursor = Cursors.WaitCursor
            Else
                _view.Cursor = Cursors.Default
            End If
        End Sub

        ''' <summary>
        ''' Same work as InternalUpdate with Updating, but without the wait cursor and tolerating a
        ''' missing view; Save calls it after the adapter writes.
        ''' </summary>
        Public Sub Update()
            Try
                OnUpdate(UpdateState.Updating)
                _view?.InternalUpdateView()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        Protected Overridable Sub OnUpdate(ByVal state As UpdateState)
        End Sub

        Public Shared Property Workspace() As IWorkArea
            Get
                Return _workarea
            End Get
            Set(ByVal value As IWorkArea)
                _workarea = value
            End Set
        End Property

        ''' <summary>
        ''' Called by LoadDataRow after the lock succeeds and before the row goes into Subject; if
        ''' Subject is still Nothing afterwards, DataLoaded becomes False.
        ''' </summary>
        Protected Overridable Sub OnLoadDataRow()
        End Sub

        ''' <summary>
        ''' Supplies the select command for LoadDataSet; returning Nothing leaves an empty DataSet
        ''' with no tables, and no adapter is created.
        ''' </summary>
        Protected Overridable Function ConfigureDataSource() As String
            Return Nothing
        End Function

        Protected Property Subject() As Database.IDataRecord
            Get
                Return _subject
            End Get
            Set(ByVal value As Database.IDataRecord)
                _subject = value
            End Set
        End Property

        Protected Property AllowSaveInvalid As Boolean
            Get
                Return _allowSaveInvalid
            End Get
            Set(value As Boolean)
                _allowSaveInvalid = value
            End Set
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property DataLoaded() As Boolean
            Get
                Return _dataLoaded
            End Get
        End Property

        ''' <summary>
        ''' The kinds of database an actor works on, passed as kind to New.
        ''' </summary>
        Public Const Local As String = "Local"
        Public Const Psi As String = "Psi"

        Public ReadOnly Property Kind() As String
            Get
                Return _kind
            End Get
        End Property

        Public Property Id() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
                _id = value
            End Set
        End Property

        ''' <summary>
        ''' Derived once and cached: an explicit value wins, otherwise the last primary key column
        ''' of the first table, or its first column when there is no key, or, with no data set, the
        ''' list actor's prompt field. Example: a key of (Year, Number) gives pos = 1 and so Number.
        ''' It reads _dataSet directly, so it never triggers loading; with neither a data set nor a
        ''' list actor it returns Nothing and tries again next time.
        ''' </summary>
        Protected Property PromptFieldName() As String
            Get
                If _promptField IsNot Nothing Then Return _promptField
                If _dataSet Is Nothing Then
                    If _listActor IsNot Nothing Then _promptField = _listActor.PromptFieldName
                Else
                    Dim pos As Integer = _dataSet.Tables(0).PrimaryKey.Length - 1
                    If pos < 0 Then
                        _promptField = _dataSet.Tables(0).Columns(0).ColumnName
                    Else
                        _promptField = _dataSet.Tables(0).PrimaryKey(pos).ColumnName
                    End If
                End If
                Return _promptField
            End Get
            Set(value As String)
                _promptField = value
            End Set
        End Property

        Protected Property PromptValueFormatter As Formatter
            Get
                Return _formatter
            End Get
            Set(value As Formatter)
                _formatter = value
            End Set
        End Property

        Public Property Mode() As Mode
            Get
                Return _mode
            End Get
            Set(ByVal value As Mode)
                _mode = value
            End Set
        End Property

        ''' <summary>
        ''' Outside Modify mode it always reports True; SetLock returns at once in that case, so
        ''' callers such as MayClose may still call it.
        ''' </summary>
        Public ReadOnly Property Locked() As Boolean
            Get
                If _mode = Mode.Modify Then Return _locked
                Return True
            End Get
        End Property

        Public Property IconImage() As ImageIndex
            Get
                Return _iconIndex
            End Get
            Set(ByVal value As ImageIndex)
                _iconIndex = value
            End Set
        End Property

        Protected ReadOnly Property Menu() As MenuBuilder
            Get
                If _view Is Nothing Then Return Nothing
                Return _view.MenuBuilder
            End Get
        End Property

        Public Property View() As ManagedForm
            Get
                Return _view
            End Get
            Set(ByVal value As ManagedForm)
                _view = value
            End Set
        End Property

        ''' <summary>
        ''' The list form whose user count InternalInitialise and Dispose adjust: a ListActor's own
        ''' view, otherwise the view of its ListActor.
        ''' </summary>
        Protected ReadOnly Property ListView() As ListForm
            Get
                If TypeOf Me Is ListActor Then Return CType(_view, ListForm)
                If _listActor Is Nothing Then Return Nothing
                Return CType(_listActor.View, ListForm)
            End Get
        End Property

        Public Property Adapter() As PritalorDataAdapter
            Get
                Return _adapter
            End Get
            Set(ByVal value As PritalorDataAdapter)
                ' Write-once: a later assignment is ignored while an adapter is held, and Dispose
                ' disposes the one held.
                If _adapter Is Nothing Then _adapter = value
            End Set
        End Property

        Protected Property Connection As PritalorDataConnection
            Get
                Return _connection
            End Get
            Set(value As PritalorDataConnection)
                _connection = value
            End Set
        End Property

        Public Property ListActor() As ListActor
            Get
                Return _listActor
            End Get
            Set(ByVal Value As ListActor)
                ' Write-once, like Adapter: the first list actor assigned stays until Dispose
                ' clears it.
                If _listActor Is Nothing Then _listActor = Value
            End Set
        End Property

        ''' <summary>
        ''' Checks _dataSet rather than DataSet, so nothing is loaded here; an actor without its own
        ''' set gets the row from its list actor, and with neither it returns Nothing.
        ''' </summary>
        Public Function NewRow() As DataRow
            If _dataSet Is Nothing Then
                If _listActor Is Nothing Then Return Nothing
                Return _listActor.NewRow()
            End If
            Return Rows.Utility.NewRow(_dataSet)
        End Function

        ''' <summary>
        ''' Setting it locks the row and loads it into Subject, storing the outcome in DataLoaded;
        ''' assigning Nothing makes DataLoaded False.
        ''' </summary>
        Public Property DataRow() As DataRow
            Get
                Return _dataRow
            End Get
            Set(ByVal value As DataRow)
                _dataRow = value
                _dataLoaded = LoadDataRow()
            End Set
        End Property

        Public Property RowPosition() As Integer
            Get
                Return _rowPosition
            End Get
            Set(ByVal value As Integer)
                _rowPosition = value
            End Set
        End Property

        ''' <summary>
        ''' Runs at most once: the DataSet is created before the command is requested, so later
        ''' calls return even if the first had no command or failed to fill. The invariant locale
        ''' makes comparisons and sorting in the set independent of the user's culture. FillSchema
        ''' runs before Fill so the table has its schema, including any primary key, before rows
        ''' arrive; Rows.Find in FindDataRecord and UpdateDataRecord needs that key.
        ''' </summary>
        Protected Overridable Sub LoadDataSet()
            If _dataSet IsNot Nothing Then Return
            Try
                Busy(True)
                _dataSet = New DataSet()
                _dataSet.Locale = Globalization.CultureInfo.InvariantCulture
                Dim command As String = ConfigureDataSource()
                If command Is Nothing Then Exit Sub
                If _adapter Is Nothing Then _adapter = New PritalorDataAdapter(_connection, command, _name)
                _adapter.FillSchema(_dataSet, SchemaType.Mapped)
                _adapter.Fill(_dataSet)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                Busy(False)
            End Try
        End Sub

        Public Property DataSet() As DataSet
            Get
                ' Reading loads lazily on first access.
                If _dataSet Is Nothing Then LoadDataSet()
                Return _dataSet
            End Get
            Set(ByVal value As DataSet)
                _dataSet = value
            End Set
        End Property

        Public Sub TriggerEvent(ByVal sender As Object, ByVal eventType As EventType)
            RaiseEvent ViewAction(sender, New EventArgs(eventType))
        End Sub

        Public ReadOnly Property Sticky() As Boolean
            Get
                Return _sticky
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' _view is cleared even on the finalizer path; everything else, including the decrement
        ''' that mirrors InternalInitialise, happens only when disposing is True. The decrement must
        ''' run before _listActor is cleared, because ListView reaches the list form through it. The
        ''' adapter and data set are disposed here; the connection and list actor are only dropped.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            _view = Nothing
            If Not disposing Then Return
            If (Mode <> Mode.Consult) AndAlso (Not TypeOf Me Is ListActor) Then
                ListView?.DecrementUsers()
            End If
            _formatter = Nothing
            _view = Nothing
            _listActor = Nothing
            _subject = Nothing
            _formatter = Nothing
            _dataRow = Nothing
            _listActor = Nothing
            _connection = Nothing
            If _adapter IsNot Nothing Then
                _adapter.Dispose()
                _adapter = Nothing
            End If
            If _dataSet IsNot Nothing Then
                _dataSet.Dispose()
                _dataSet = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Mirrors the lock in the row's optional IsLocked column; tables without it read as
        ''' unlocked. The setter accepts changes at once when the set had none pending beforehand,
        ''' so toggling the flag alone never leaves the set dirty for the adapter to write; if other
        ''' edits were pending, the flag stays pending with them.
        ''' </summary>
        Private Property RowIsLocked(ByVal row As DataRow) As Boolean
            Get
                If row Is Nothing Then Return False
                If Not row.Table.Columns.Contains("IsLocked") Then Return False
                Return CType(row("IsLocked"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Dim tableHasChanges As Boolean
                If _dataSet IsNot Nothing Then tableHasChanges = _dataSet.HasChanges
                If row IsNot Nothing AndAlso row.Table.Columns.Contains("IsLocked") Then
                    row("IsLocked") = value
                End If
                If tableHasChanges Then Return
                If _dataSet Is Nothing Then Return
                If _dataSet.HasChanges Then _dataSet.AcceptChanges()
            End Set
        End Property

        ''' <summary>
        ''' Returns True outside Modify mode and for rows Rows.Utility.IsInvalidRow rejects. With an
        ''' adapter the database lock is taken or released and, on success, mirrored in IsLocked;
        ''' without one the list actor decides, and with neither it succeeds. A non-critical
        ''' exception makes it return False.
        ''' </summary>
        Protected Function SetLock(ByVal lockStatus As Boolean, ByVal row As DataRow) As Boolean
            If _mode <> Mode.Modify Then Return True
            If Rows.Utility.IsInvalidRow(row) Then Return True
            Try
                Busy(True)
                If _adapter IsNot Nothing Then
                    SetLock = _adapter.LockRecord(lockStatus, row)
                    If SetLock Then RowIsLocked(row) = lockStatus
                ElseIf _listActor IsNot Nothing Then
                    Return _listActor.SetLock(lockStatus, row)
                Else
                    Return True
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                Busy(False)
            End Try
        End Function

        ''' <summary>
        ''' The row is marked deleted only after a lock is obtained (an Added row leaves the table
        ''' at once); the database delete happens when the adapter later writes the set in Save.
        ''' </summary>
        Protected Overridable Function Delete(ByVal row As DataRow) As Boolean
            If row Is Nothing Then Return False
            If _mode = Mode.Consult Then Return False
            Try
                If SetLock(True, row) Then
                    row.Delete()
                    Return True
                End If
                Return False
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Like SetLock, but on failure warns that the record is in use, naming it by the prompt
        ''' field's caption followed by either the formatter's text or the field's value, e.g.
        ''' caption Number and value 42 give "Number 42". A ListActor that has a list actor of its
        ''' own uses that actor's prompt field and formatter.
        ''' </summary>
        Protected Function SetLockVerbose(ByVal lockStatus As Boolean, ByVal row As DataRow) As Boolean
            If row Is Nothing Then Return False
            Dim isOk As Boolean
            Dim fieldName As String
            Dim formatter As Formatter
            Dim text As String
            Try
                isOk = SetLock(lockStatus, row)
                If isOk Then Return isOk
                If TypeOf Me Is ListActor AndAlso _listActor IsNot Nothing Then
                    fieldName = _listActor.PromptFieldName
                    formatter = _listActor.PromptValueFormatter
                Else
                    fieldName = PromptFieldName
                    formatter = _formatter
                End If
                If formatter Is Nothing Then
                    text = Localisation.ResourceManager.GetCaption(fieldName, Name) & " " & row(fieldName).ToString
                Else
                    text = Localisation.ResourceManager.GetCaption(fieldName, Name) & " " & formatter(row)
                End If
                Localisation.Message.ShowWarning("AlreadyInUse", text)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
            Return isOk
        End Function

        ''' <summary>
        ''' The lock comes first. A record that cannot be locked is never loaded into the subject,
        ''' and Consult mode loads it as consult-only.
        ''' </summary>
        Private Function LoadDataRow() As Boolean
            ' Returns False for Nothing, for a refused lock, and when OnLoadDataRow leaves Subject
            ' unset; otherwise it returns the subject's own LoadDataRow result. _locked keeps the
            ' lock outcome even when loading then fails, so Locked still reports the lock to
            ' MayClose.
            If _dataRow Is Nothing Then Return False
            Try
                _locked = SetLockVerbose(True, _dataRow)
                If Not _locked Then Return False
                OnLoadDataRow()
                If _subject IsNot Nothing Then
                    If _mode = Mode.Consult Then _subject.ConsultOnly = True
                    Return _subject.LoadDataRow(_dataRow)
                Else
                    Return False
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Finds the row by primary key values given in key-column order and copies it into
        ''' dataRecord without taking a lock; returns Nothing when no row matches.
        ''' </summary>
        Public Function FindDataRecord(ByVal dataRecord As Database.IDataRecord, ByVal ParamArray keyValues() As Object) As DataRow
            If dataRecord Is Nothing Then Return Nothing
            Try
                If _dataSet Is Nothing Then LoadDataSet()
                Dim row As DataRow = _dataSet.Tables(0).Rows.Find(keyValues)
                If row IsNot Nothing Then dataRecord.LoadDataRow(row)
                Return row
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Writes the record into the row found by key and saves at once, but refuses a row whose
        ''' IsLocked flag is set, warning with the prompt field; it takes no lock itself.
        ''' </summary>
        Public Function UpdateDataRecord(ByVal dataRecord As Database.IDataRecord, ByVal ParamArray keyValues() As Object) As Boolean
            If dataRecord Is Nothing Then Return False
            Try
                If _dataSet Is Nothing Then LoadDataSet()
                Dim row As DataRow = _dataSet.Tables(0).Rows.Find(keyValues)
                If row Is Nothing Then Return False
                If RowIsLocked(row) Then
                    Localisation.Message.ShowWarning("AlreadyInUse", Localisation.ResourceManager.GetCaption(PromptFieldName, Name) & " " & row(PromptFieldName).ToString)
                    Return False
                End If
                If Not dataRecord.SaveDataRow(row) Then Return False
                Return Save()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The new row is filled by the record before it is added, so a failed SaveDataRow leaves
        ''' the table untouched.
        ''' </summary>
        Public Function AddDataRecord(ByVal dataRecord As Database.IDataRecord) As Boolean
            If dataRecord Is Nothing Then Return False
            Try
                If _dataSet Is Nothing Then LoadDataSet()
                Dim row As DataRow = NewRow()
                If Not dataRecord.SaveDataRow(row) Then Return False
                _dataSet.Tables(0).Rows.Add(row)
                Return Save()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Works in two stages: this actor's own set is written through its adapter, then, for an
        ''' actor with both Subject and DataRow, the subject is validated, copied into the row and
        ''' saved through the list actor.
        ''' </summary>
        Public Overridable Function Save() As Boolean
            Try
                Busy(True)
                If _adapter IsNot Nothing AndAlso _dataSet IsNot Nothing Then
                    Try
                        _adapter.Update(_dataSet)
                    Catch ex As EH.AppException
                        EH.Handler.Log(ex)
                        If ex.InnerException Is Nothing Then
                            Localisation.Message.ShowError("ErrorAction", View.Text, ex.Message)
                        Else
                            Localisation.Message.ShowError("ValueAlreadyExists", View.Text)
                        End If
                        Return False
                    End Try
                    Update()
                End If
                Dim isOk As Boolean = True
                Dim fieldInError As String
                If _subject IsNot Nothing And _dataRow IsNot Nothing Then
                    If Not _subject.HasChanges Then
                        ' Nothing to write when the subject is unchanged and the row has no
                        ' IsValid column or its stored value equals the subject's current
                        ' validity; only the lock is released. If the release fails, True is still
                        ' returned but _locked stays set.
                        If _dataRow.Table Is Nothing OrElse _dataRow.Table.Columns.IndexOf("IsValid") < 0 OrElse _subject.IsValid.Equals(_dataRow("IsValid")) Then
                            If Not SetLock(False, _dataRow) Then Return isOk
                            _locked = False
                            Return isOk
                        End If
                    End If
                    ' AllowSaveInvalid lets a subclass store incomplete records; otherwise the
                    ' first field in error is named and nothing is saved.
                    If Not _allowSaveInvalid Then
                        If Not _subject.IsValid Then
                            fieldInError = _subject.FieldInError
                            Localisation.Message.ShowWarning("InvalidForm", View.Text, Localisation.ResourceManager.GetCaption(fieldInError, Name))
                            Return False
                        End If
                    End If
                    If _subject.SaveDataRow(_dataRow) Then
                        If _locked Then RowIsLocked(_dataRow) = False
                        ' In Add mode the row joins the list's table only here, after validation
                        ' and SaveDataRow have succeeded.
                        If _mode = Mode.Add Then _listActor.DataSet.Tables(0).Rows.Add(_dataRow)
                        isOk = _listActor.Save()
                        If isOk Then
                            _subject.HasChanges = False
                        ElseIf _mode = Mode.Add Then
                            Dim dr As DataRow = _listActor.DataSet.Tables(0).NewRow()
                            dr.ItemArray = _dataRow.ItemArray
                            _listActor.DataSet.Tables(0).Rows.Remove(_dataRow)
                            _dataRow = dr
                            _subject.Validate()
                        End If
                    Else
                        Return False
                    End If
                End If
                Return isOk
            Catch ex As ConstraintException
                EH.Handler.Log(ex)
                Localisation.Message.ShowError("ValueAlreadyExists", View.Text)
                Return False
            Catch ex As RowNotInTableException
                EH.Handler.Log(ex)
                Localisation.Message.ShowError("ErrorAction", View.Text)
                Return False
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return False
            Finally
                Busy(False)
            End Try
        End Function

        ''' <summary>
        ''' Consult mode never holds a lock. Unsaved changes need confirmation, and a non-critical
        ''' error never blocks closing.
        ''' </summary>
        Public Function MayClose() As Boolean
            ' A ListActor only asks the list actor above it to release _dataRow. A detail actor
            ' with unsaved changes asks the user and releases the lock only on agreement;
            ' otherwise Locked decides whether a release is attempted.
            Try
                If _mode = Mode.Consult Then Return True
                If TypeOf Me Is ListActor Then
                    _listActor?.SetLock(False, _dataRow)
                    Return True
                End If
                If _subject Is Nothing Then Return True
                If _subject.HasChanges Then
                    If Localisation.Message.Confirm("ConfirmCancel", View.Text) Then
                        SetLock(False, _dataRow)
                        Return True
                    Else
                        Return False
                    End If
                End If
                If Locked Then SetLock(False, _dataRow)
                Return True
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
                Return True
            End Try
        End Function

        Public Overridable Function Print(ByVal sender As Object) As Boolean
            Dim printer As New Printing.SnapshotPrinter(View)
            Return printer.Print(View)
        End Function

        ''' <summary>
        ''' Puts table name, mode name and key in that order, e.g. Modify on table Orders with key
        ''' "17" gives "Orders Modify 17"; a Nothing key leaves a trailing space.
        ''' </summary>
        Public Shared Function ComputeId(ByVal showMode As Mode, ByVal tableName As String, ByVal key As String) As String
            If key Is Nothing Then key = String.Empty
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{1} {0} {2}", System.Enum.GetName(GetType(Mode), showMode), tableName, key)
        End Function

        ''' <summary>
        ''' The invariant culture makes the key text the same under every locale.
        ''' </summary>
        Public Shared Function ComputeId(ByVal showMode As Mode, ByVal tableName As String, ByVal key As Integer) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{1} {0} {2}", System.Enum.GetName(GetType(Mode), showMode), tableName, key.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Two keys are joined by a hyphen, e.g. Add on Orders with 3 and 5 gives "Orders Add 3-5".
        ''' </summary>
        Public Shared Function ComputeId(ByVal showMode As Mode, ByVal tableName As String, ByVal key1 As Integer, ByVal key2 As Integer) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{1} {0} {2}-{3}", System.Enum.GetName(GetType(Mode), showMode), tableName, key1.ToString(Globalization.CultureInfo.InvariantCulture), key2.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

    End Class

End Namespace
