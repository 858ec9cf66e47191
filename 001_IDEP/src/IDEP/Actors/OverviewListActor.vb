' Shows a list of return headers, filtered by mode, by status flags and by an optional from/to
' period range, and archives or deletes the selected rows. LoadDataSet builds a WHERE clause from
' these filters and creates the adapter on its first call. It then fills the data set once for the
' current declarant and, when AllPsis is set, once for every other cached declarant through a
' bracketed connection prefix. Changing a filter property, or an Evaluated event from the nested
' period record, reloads and refreshes the grid. Archive and DeleteHeaders group the selected rows
' into a hashtable of return numbers per declarant, take a named lock, run SQL per declarant and
' then remove the rows locally. LoadDataSet and the period properties read _periodRecord without a
' null check, so they rely on OnInitialise having created it.
Imports System.Data.OleDb

Imports IDEP.Context
Imports ActorX
Imports IDEP.Constants
Imports Gui.Grid
Imports MenuHandling
Imports ViewX
Imports Localisation
Imports IDEP.Interface
Imports IDEP.FieldSets
Imports Caching
Imports IDEP.Maintenance
Imports Validation
Imports IDEP.Main
Imports System.Collections
Imports Jalvedor.Database

Namespace IDEP.Actors

	Public Class OverviewListActor
		Inherits ListActor

		''' <summary>
		''' Archive and DeleteHeaders names are also used as menu keys and caption keys, through
		''' Enum.GetName in OnUpdate and the literal names added in OnInitialise.
		''' </summary>
		Public Enum OverviewMode
			Archive
			DeleteHeaders
			Returns
		End Enum
		''' <summary>
		''' Serves as the column-style table name, the adapter's table mapping and the first
		''' archived table; ArchiveForAll compares against it to choose UPDATE instead of DELETE.
		''' </summary>
		Private Const _TABLENAME As String = "ReturnHeaders"
		Private Const _ORDERFIELD As String = "ReturnNumber"
		Public Const IdBase As String = "Overviews"

		Private _psiContext As IDEP.Context.PsiContext
		Private _overviewMode As OverviewMode
		''' <summary>
		''' Filter flags read only by LoadDataSet; the status flags apply only in Returns mode and
		''' are combined with AND.
		''' </summary>
		Private _allPsis As Boolean
		Private _returnsApproved As Boolean
		Private _returnsSent As Boolean
		Private _returnsArchived As Boolean
		Private _returnsCorrect As Boolean
		Private _returnsError As Boolean

		''' <summary>
		''' Declared WithEvents so that PeriodChanged receives its Evaluated event.
		''' </summary>
		Private WithEvents _periodRecord As PeriodRecord


		' ************************************************************************************************************************************************************
		Public Sub New(ByVal mode As OverviewMode, ByVal editable As Boolean)
			MyBase.New(mode.ToString, "Psi", editable)
			_overviewMode = mode
			_psiContext = PsiContext.Current
			Me.PromptFieldName = _ORDERFIELD
			IconImage = ImageIndex.Overview
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			Try
				' The context reference is dropped whatever the value of disposing; the period
				' record is disposed once and then cleared so a second Dispose skips it.
				_psiContext = Nothing
				If _periodRecord IsNot Nothing Then
					_periodRecord.Dispose()
					_periodRecord = Nothing
				End If
			Finally
				MyBase.Dispose(disposing)
			End Try
		End Sub
		' ************************************************************************************************************************************************************
		Public ReadOnly Property CurrentViewMode() As OverviewMode
			Get
				Return _overviewMode
			End Get
		End Property

		Public Property AllPsis() As Boolean
			Get
				Return _allPsis
			End Get
			Set(ByVal value As Boolean)
				' Reloads even when the value is unchanged, and unlike the status setters it also
				' reselects every row afterwards.
				_allPsis = value
				LoadDataSet()
				Update()
				SelectAll()
			End Set
		End Property

		Public ReadOnly Property FromPeriod() As EnumField
			Get
				' Valid only after OnInitialise has created the period record.
				Return _periodRecord.FromPeriod
			End Get
		End Property

		Public ReadOnly Property ToPeriod() As EnumField
			Get
				Return _periodRecord.ToPeriod
			End Get
		End Property

		Public Property ReturnsApproved() As Boolean
			Get
				Return _returnsApproved
			End Get
			Set(ByVal value As Boolean)
				' Reloads on every assignment, even if the value is the same.
				_returnsApproved = value
				LoadDataSet()
				Update()
			End Set
		End Property
		Public Property ReturnsSent() As Boolean
			Get
				Return _returnsSent
			End Get
			Set(ByVal value As Boolean)
				_returnsSent = value
				LoadDataSet()
				Update()
			End Set
		End Property
		Public Property ReturnsArchived() As Boolean
			Get
				Return _returnsArchived
			End Get
			Set(ByVal value As Boolean)
				_returnsArchived = value
				LoadDataSet()
				Update()
			End Set
		End Property
		Public Property ReturnsCorrect() As Boolean
			Get
				Return _returnsCorrect
			End Get
			Set(ByVal value As Boolean)
				' Reloads only on an actual change. Setting it True clears the error flag
				' directly, not through its property, so only one reload runs; IsCorrect = -1
				' together with IsCorrect = 0 would match no rows.
				If value <> _returnsCorrect Then
					_returnsCorrect = value
					If value Then _returnsError = False
					LoadDataSet()
					Update()
				End If
			End Set
		End Property
		Public Property ReturnsError() As Boolean
			Get
				Return _returnsError
			End Get
			Set(ByVal value As Boolean)
				If value <> _returnsError Then
					_returnsError = value
					' Mirror of ReturnsCorrect: the two flags can't both be True.
					If value Then _returnsCorrect = False
					LoadDataSet()
					Update()
				End If
			End Set
		End Property

		Private Sub SelectAll()
			' Archive and DeleteHeaders views start with every row selected, so their action
			' applies to the whole filtered list by default; the Returns view leaves the selection
			' alone.
			If _overviewMode <> OverviewMode.Returns Then
				Try
					Me.ListView.Grid.Focus()
					With Me.ListView.Grid
						Dim i As Integer
						For i = 0 To .DataView.Count - 1
							.Select(i)
						Next i
					End With
				Catch ex As Exception
					' A failure while selecting is ignored unless the handler classes it as
					' critical.
					EH.Handler.Ignore(ex)
					If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
				End Try
			End If
		End Sub
		' ************************************************************************************************************************************************************
		Private Sub PeriodChanged(ByVal isValid As Boolean) Handles _periodRecord.Evaluated
			LoadDataSet()
			Update()
			SelectAll()
		End Sub
		Protected Overrides Function ConfigureDataSource() As String
			' LoadDataSet builds and runs its own query instead.
			Return Nothing
		End Function
		Protected Overrides Sub LoadDataSet()
			MyBase.LoadDataSet()
			Dim sql As String = Nothing
			Try
				Busy(True)
				Dim where As String = String.Empty
				' Flags are compared with -1 (true) and 0 (false). For example, Archive mode
				' yields " AND IsSent = -1 AND IsArchived = 0", that is, sent but not yet archived
				' headers.
				Select Case _overviewMode
					Case OverviewMode.Archive
						where &= " AND IsSent = -1"
						where &= " AND IsArchived = 0"
					Case OverviewMode.DeleteHeaders
						' Depending on the global setting, headers become deletable once sent or
						' only once archived.
						If OverallContext.DeleteWithoutArchive Then
							where = " AND IsSent = -1"
						Else
							where = " AND IsArchived = -1"
						End If
					Case OverviewMode.Returns
						If _returnsApproved Then where &= " AND IsApproved = -1"
						If _returnsSent Then where &= " AND IsSent = -1"
						If _returnsArchived Then where &= " AND IsArchived = -1"
						If _returnsCorrect Then where &= " AND IsCorrect = -1"
						If _returnsError Then where &= " AND IsCorrect = 0"
				End Select
				' Each bound is added only if the whole record and that field are valid and
				' non-empty. Keys are fixed-width yyyyMM strings, so text comparison follows date
				' order: from 202301 to 202303 gives "returnperiod >= '202301' AND returnperiod <=
				' '202303'".
				If _periodRecord.IsValid Then
					If _periodRecord.FromPeriod.IsValid And Not _periodRecord.FromPeriod.IsEmpty Then
						where &= " AND returnperiod >= '" & _periodRecord.FromPeriod.Value & "' "
					End If
					If _periodRecord.ToPeriod.IsValid And Not _periodRecord.ToPeriod.IsEmpty Then
						where &= " AND returnperiod <= '" & _periodRecord.ToPeriod.Value & "' "
					End If
				End If
				' Turns the leading " AND" into " WHERE"; for example " AND IsSent = -1" becomes "
				' WHERE IsSent = -1". With no filters, no WHERE is added and all headers are
				' listed.
				If where.StartsWith(" AND") Then where = " WHERE" & where.Substring(4)
				' {0} becomes a literal Declarant column holding the declarant id, so rows from
				' several databases stay distinguishable; {1} is the table prefix for another
				' declarant's database. Both are filled per call in FillForThisPsi.
				sql = "SELECT '{0}' AS Declarant, *  FROM {1}ReturnHeaders " & where & " ORDER BY ReturnNumber"
				' On the first call the adapter is built for the current declarant, and the schema
				' is loaded. The primary key is removed so that rows from different declarants
				' sharing key values are appended instead of merged.
				If Me.Adapter Is Nothing Then
					Me.Adapter = New PritalorDataAdapter(_psiContext.Connection, String.Format(Globalization.CultureInfo.InvariantCulture, sql, PsiContext.CurrentId, ""), _TABLENAME)
					Me.Adapter.FillSchema(DataSet, System.Data.SchemaType.Mapped)
					DataSet.Tables(0).PrimaryKey = Nothing
				Else
					' Later calls reuse the adapter and only empty the existing rows.
					DataSet.Clear()
				End If
				' The current declarant is read without a prefix; every other cached declarant is
				' read through its own connection.
				FillForThisPsi(sql, PsiContext.CurrentId, False)
				If _allPsis Then
					For Each d As CacheItem In OverallContext.CcDeclarants
						If d.Key <> PsiContext.CurrentId Then
							FillForThisPsi(sql, d.Key, True)
						End If
					Next d
				End If
			Catch ex As Exception
				' The SQL text is passed along for reporting; non-critical errors are swallowed
				' and the list keeps whatever rows were loaded.
				EH.Handler.Report(ex, sql)
				If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, sql)
			Finally
				Busy(False)
			End Try

		End Sub
		Private Sub FillForThisPsi(ByVal sql As String, ByVal psiId As String, ByVal getExternal As Boolean)
			Try
				Busy(True)
				Dim linkPsi As String = ""
				' The deployed connection string, with the password added, is wrapped in brackets
				' and followed by a dot, producing "[...].ReturnHeaders" in the query.
				If getExternal Then linkPsi = "[" & Strings.Utility.AddSqlPassword(Deployment.Deploy("Psi", psiId)) & "]."
				' The select text is replaced on each call and Fill appends to the rows already
				' loaded, so the declarants' rows accumulate in one table.
				Me.Adapter.SelectCommandText = String.Format(Globalization.CultureInfo.InvariantCulture, sql, psiId, linkPsi)
				Me.Adapter.Fill(DataSet)
			Catch ex As Exception
				' A failure for one declarant is reported and, unless critical, skipped, so the
				' remaining declarants still load.
				EH.Handler.Report(ex, sql, psiId, getExternal)
				If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, sql, psiId, getExternal)
			Finally
				Busy(False)
			End Try
		End Sub
		Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
			Dim c As Gui.Grid.ColumnStyles = New Gui.Grid.ColumnStyles(_TABLENAME)
			' Pipe-delimited list of column names to center, with a leading and a trailing pipe.
			c.CenterColumns = "|ReturnType|ReturnFlow|ReturnPeriod|SendDate|ReturnCategory|"
			With c
				.AddL("Declarant", AddressOf Formatters.FormatPsi)
				.AddL(_ORDERFIELD, AddressOf Formatters.FormatReturnNumber)
				.AddL("ReturnType", AddressOf OverallContext.LookupReturnType)
				.AddL("ReturnFlow", AddressOf OverallContext.LookupReturnFlow)
				' The category column appears only when both conditions hold.
				If OverallContext.EtsEnabled AndAlso OverallContext.MemberState = Culture.EU.MemberState.LU Then .AddL("ReturnCategory", AddressOf OverallContext.LookupReturnCategoryShort)
				.AddL("ReturnPeriod", AddressOf Formatters.FormatReturnPeriod)
				' The yes/no status columns appear only in the Returns view, matching its status
				' filters.
				If _overviewMode = OverviewMode.Returns Then
					.Add("IsCorrect", ColumnType.YesNo)
					.Add("IsApproved", ColumnType.YesNo)
					.Add("IsSent", ColumnType.YesNo)
					.Add("IsArchived", ColumnType.YesNo)
				End If
				.AddL("SendDate", AddressOf Formatters.FormatDateTime)
			End With
			' Coloring applies only in the Returns view and only when the user preference is on.
			If _overviewMode = OverviewMode.Returns AndAlso New Settings.Preferences().UseColoring Then
				CType(c, ColumnStyles).ColorCondition(4 + 4 + 0, False, Color.Red)
			End If
			Return c
		End Function


		' ************************************************************************************************************************************************************
		Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
			Select Case state
				Case UpdateState.Initialised
					' Returns uses the "ListDeclarations" caption; the other two modes look up
					' their caption by the mode's name.
					If _overviewMode = OverviewMode.Returns Then
						View.Text = ResourceManager.GetCaption("ListDeclarations", "Title")
					ElseIf _overviewMode = OverviewMode.Archive Then
						View.Text = ResourceManager.GetCaption([Enum].GetName(GetType(OverviewMode), _overviewMode), "Title")
					Else
						View.Text = ResourceManager.GetCaption([Enum].GetName(GetType(OverviewMode), _overviewMode), "Title")
					End If
				Case UpdateState.Loaded
					SelectAll()
				Case UpdateState.Updating, UpdateState.Activating
					' The row count drives both the counter shown in the view and whether the
					' action is enabled. An empty list disables the Archive or DeleteHeaders menu
					' item, keyed by the mode's name as added in OnInitialise.
					Dim cnt As Integer = Me.DataSet.Tables(0).Rows.Count
					Dim enabled As Boolean = cnt <> 0
					Select Case _overviewMode
						Case OverviewMode.Archive, OverviewMode.DeleteHeaders
							Me.Menu([Enum].GetName(GetType(OverviewMode), _overviewMode)) = enabled
							' Relies on the view being an OverviewList.
							Dim x As IDEP.Views.OverviewList = Me.View
							x.ActionEnabled = enabled
							x.Count = cnt
						Case Else
							Dim x As IDEP.Views.OverviewList = Me.View
							x.Count = cnt
					End Select
			End Select
		End Sub

		Protected Overrides Sub OnInitialise()
			' Created here, which hooks PeriodChanged through WithEvents.
			_periodRecord = New PeriodRecord
			With Me.Menu
				Select Case _overviewMode
					Case OverviewMode.Archive
						' Each action mode gets its own menu item; Print is added in every mode.
						.Add("Archive", New MenuHandling.EventHandler(AddressOf Archive), ImageIndex.ArchiveAction)
					Case OverviewMode.DeleteHeaders
						.Add("DeleteHeaders", AddressOf DeleteHeaders, ImageIndex.Delete, Shortcut.F7)
				End Select
				.Add("Print", AddressOf PrintList, ImageIndex.Print, Shortcut.F2)
			End With
		End Sub

		Public Overrides Function Save() As Boolean
			' Caches are refreshed after every save, whether it succeeded or not.
			Dim ok As Boolean = MyBase.Save
			PsiContext.RefreshCaches()
			Return ok
		End Function

		' ************************************************************************************************************************************************************
		' archive
		Public Function Archive(ByVal sender As Object) As Boolean
			' With currentPsi False the declarant is taken from each row's Declarant column, and
			' archived rows are removed from this list.
			Return Archive(Me, False)
		End Function

		''' <summary>
		''' Steps run in order: confirm, take the lock, choose a file name that is not in use, group
		''' the selection by declarant, copy the data into the archive, then update the list and the
		''' archive log. When actor is Nothing it returns before the Try, so no cursor or lock
		''' cleanup runs.
		''' </summary>
		Public Shared Function Archive(ByVal actor As ListActor, ByVal currentPsi As Boolean) As Boolean
			If actor Is Nothing Then Return False
			Try
				' Are you sure you want to archive the selected records?
				If Not Message.Confirm("PreArchiveReminder") Then Return False

				' Acquire lock
				If Not IDEP.Operations.Support.AcquireLock("Archive") Then Return False

				' Determine name for archive file.
				Dim fileArchive As String = Maintenance.Utility.GetFileArchive(True)
				' A Nothing name ends the operation.
				If fileArchive Is Nothing Then Return False


				' get new name if archive file exists
				For count As Integer = 1 To 10
					If Not IO.File.Exists(fileArchive) Then Exit For
					fileArchive = fileArchive.Replace(".mdb", "x.mdb")
				Next
				' If all ten names exist, the last one is overwritten only after the user confirms
				' and the delete succeeds.
				If IO.File.Exists(fileArchive) Then
					If Message.Confirm("ArchiveExists") Then
						Try
							If Not FileSystem.Utility.DeleteFile(fileArchive) Then Return False
						Catch ex As Exception
							EH.Handler.Log(ex)
							Message.ShowError("CantCreateFile", fileArchive)
							If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
							Return False
						End Try
					Else
						Return False
					End If
				End If

				' The actor's default property returns its current multi-row selection; Nothing
				' aborts.
				Dim rowSelection As Gui.Grid.Selection = actor(SelectionKind.MultipleRows)
				If rowSelection Is Nothing Then Return False

				Dim list As ArrayList = rowSelection.MultipleRows
				Dim declarantslist As Hashtable = GetDeclarantsList(list, currentPsi)
				' An empty grouping, for instance when every selected row is skipped in currentPsi
				' mode, only shows a message.
				If declarantslist Is Nothing OrElse declarantslist.Count = 0 Then
					Message.ShowInformation("NoInformation", ResourceManager.GetCaption("Archive", actor.Name))
					Return False
				End If

				actor.View.Cursor = Cursors.WaitCursor
				If ArchiveForAll(declarantslist, fileArchive) Then
					' When called for the current declarant only, the calling list is left
					' unchanged and only the log and message follow.
					If Not currentPsi Then
						For Each row As DataRow In list
							row.Delete()
						Next row
						actor.DataSet.AcceptChanges()
						Maintenance.Utility.RefreshHeaderAndArchiveList()
						actor.Update()
					End If
					Maintenance.Utility.UpdateArchiveLog(declarantslist, fileArchive, "A")
					Message.ShowInformation("PostArchiveReminder", fileArchive)
					Return True
				End If
				' ArchiveForAll failed; it has already shown or reported the cause.
				Return False
			Catch ex As Exception
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
			Finally
				' Cursor reset and lock release happen on every return path inside the Try,
				' including early ones.
				actor.View.Cursor = Cursors.Default
				FileSystem.LockManager.ReleaseLock("Archive")
			End Try
		End Function

		' ************************************************************************************************************************************************************
		Public Function DeleteHeaders(ByVal sender As Object) As Boolean
			' Are you sure you want to delete the selected headers?
			If Not Message.Confirm("StartOperation", ResourceManager.GetCaption("DeleteHeaders", Name)) Then Return False
			Dim sql As String = Nothing
			Try
				Busy(True)
				' The lock is requested only after the user confirms.
				If Not IDEP.Operations.Support.AcquireLock("DeleteHeaders") Then Return False

				Dim list As ArrayList = Me(SelectionKind.MultipleRows).MultipleRows
				Dim declarantslist As Hashtable = GetDeclarantsList(list, False)
				' One progress step per declarant.
				ProgressBar.Configure(0, declarantslist.Count, 1, Nothing)

				For Each entry As DictionaryEntry In declarantslist
					Dim psiId As String = entry.Key.ToString
					ProgressBar.Increment(psiId)
					Dim conString As String = Strings.Utility.AddSqlPassword(Deployment.Deploy("Psi", psiId))
					Dim where As String = Maintenance.Utility.GetWhereClause(CType(entry.Value, ArrayList))
					' The current declarant's table is addressed directly; any other declarant's
					' table is prefixed with its bracketed connection string, for example "DELETE
					' *  FROM [...].ReturnHeaders WHERE <clause>".
					If psiId = PsiContext.CurrentId Then
						sql = String.Format(Globalization.CultureInfo.InvariantCulture, "DELETE {1} FROM ReturnHeaders WHERE {0}", where, " * ")
					Else
						sql = String.Format(Globalization.CultureInfo.InvariantCulture, "DELETE {2} FROM [{0}].ReturnHeaders WHERE {1}", conString, where, " * ")
					End If
					PsiContext.Current.Connection.Execute(sql)
				Next

				' Tag the rows from the selection as deleted.
				For Each row As DataRow In list
					' AcceptChanges then removes the deleted rows from the table, so the grid
					' matches the database without a reload.
					row.Delete()
				Next row
				Me.DataSet.AcceptChanges()
				Maintenance.Utility.RefreshHeaderAndArchiveList()
				Return True
			Catch ex As Exception
				EH.Handler.Report(ex, sql)
				If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, sql)
				Return False
			Finally
				Busy(False)
				ProgressBar.Reset()
				FileSystem.LockManager.ReleaseLock("DeleteHeaders")
			End Try
		End Function
		' ************************************************************************************************************************************************************
		Private Shared Function GetDeclarantsList(ByVal selectedRows As ArrayList, ByVal currentPsi As Boolean) As Hashtable
			' Maps each declarant id to an ArrayList of Integer return numbers; rows (A,3), (A,5),
			' (B,2) give {A: [3, 5], B: [2]}. Without currentPsi the id comes from column 0 and
			' the number from column 1. With currentPsi every row belongs to the current
			' declarant, the number comes from column 0, and a row is skipped when its boolean at
			' index 10 is false or its boolean at index 9 is true. An empty selection returns an
			' empty table.
			Dim declarants As New Hashtable
			For Each row As DataRow In selectedRows
				Dim psiId As String
				Dim returnNumber As Integer
				Dim skipArchived As Boolean = False		' skip this row 
				If currentPsi Then
					' extract returnNumber from rowindex 0 = PSI, returnnumber = 1, for other partnersPsi
					psiId = PsiContext.CurrentId
					If Not Rows.Utility.GetBoolean(row, 10) OrElse Rows.Utility.GetBoolean(row, 9) Then
						skipArchived = True
					End If
					returnNumber = Rows.Utility.GetInteger(row, 0)
				Else
					' otherwise extract PSI = 0 returnNumber = 1
					psiId = row(0).ToString
					returnNumber = Rows.Utility.GetInteger(row, 1)
				End If
				If Not skipArchived Then
					If declarants(psiId) Is Nothing Then
						' no entry for this declarant 
						' create it.
						Dim returnNumbers As New ArrayList
						returnNumbers.Add(returnNumber)
						declarants.Add(psiId, returnNumbers)
					Else
						' entry for this declarant 
						' add returnnumber to its list
						CType(declarants(psiId), ArrayList).Add(returnNumber)
					End If
				End If
			Next
			Return declarants
		End Function

		''' <summary>
		''' Copies the empty database template to the archive path and clears its read-only flag
		''' before opening it, because the template copy may keep that attribute.
		''' </summary>
		Private Shared Function ArchiveForAll(ByVal declarantslist As Hashtable, ByVal fileArchive As String) As Boolean
			Dim archiveDb As PritalorDataConnection = Nothing
			Dim sql As String = Nothing
			Try
				Dim emptydb As String = Deployment.Deploy("EmptyDatabase")
				If Not FileSystem.Utility.CopyFile(emptydb, fileArchive) OrElse Not FileSystem.Utility.ClearAttribute(fileArchive, IO.FileAttributes.ReadOnly) Then
					Message.ShowError("CantCreateFile", fileArchive, "[" & emptydb & "]")
					Return False
				End If
				Dim connectionString As String = Strings.Utility.ConstructConnectString(fileArchive)
				archiveDb = New PritalorDataConnection()
				archiveDb.RawConnectionString = connectionString
				archiveDb.Open()

				' for each declarant
				' create the tables,
				' move headers matching archive criterium
				Dim selectInto As String = "SELECT * INTO [{0}_{1}]  FROM [{2}].{0} WHERE {3}"
				ProgressBar.Configure(0, declarantslist.Count, 1, Nothing)
				Dim s As String
				For Each entry As DictionaryEntry In declarantslist
					Dim psiId As String = entry.Key.ToString
					ProgressBar.Increment(psiId)
					Dim conString As String = Strings.Utility.AddSqlPassword(Deployment.Deploy("Psi", psiId))
					Dim where As String = Maintenance.Utility.GetWhereClause(CType(entry.Value, ArrayList))
					' For each table the copy into the archive runs before the live data is
					' changed, so a failing SELECT INTO stops before that table's rows are marked
					' or removed.
					Dim tables As String() = New String() {_TABLENAME, "ReturnLines", "AggregatedLines"}
					For Each table As String In tables
						' create the table
						sql = String.Format(Globalization.CultureInfo.InvariantCulture, selectInto, table, psiId, conString, where)
						archiveDb.Execute(sql)
						Dim table2 As String
						If psiId = PsiContext.CurrentId Then
							table2 = table
						Else
							table2 = String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}].{1}", conString, table)
						End If
						' Headers are kept and flagged IsArchived = -1, while the matching
						' ReturnLines and AggregatedLines rows are deleted.
						If table.Equals(_TABLENAME) Then s = "UPDATE {0} SET IsArchived = {2} WHERE {1}" Else s = "DELETE * FROM {0} WHERE {1}"
						sql = String.Format(Globalization.CultureInfo.InvariantCulture, s, table2, where, "-1")
						PsiContext.Current.Connection.Execute(sql)
					Next
				Next
				Return True
			Catch ex As Exception
				EH.Handler.Report(ex, sql)
				If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, sql)
				Return False
			Finally
				' The archive connection is closed and the progress bar reset whether or not
				' archiving succeeded.
				If archiveDb IsNot Nothing Then
					archiveDb.Dispose()
					archiveDb = Nothing
				End If
				ProgressBar.Reset()
			End Try
		End Function
		' ************************************************************************************************************************************************************

		Protected Overrides Function ShowDetails(ByVal showMode As Mode) As Boolean
			Return False
		End Function

		' ************************************************************************************************************************************************************
		' PeriodRecord
		Private Class PeriodRecord
			Inherits InfluenceGroup

			''' <summary>
			''' Both bounds share one pick list and one validator type, and each influences the
			''' other.
			''' </summary>
			Private _fromPeriod As EnumField
			Private _toPeriod As EnumField

			' ********************************************************************************************************************************************************
			Public ReadOnly Property FromPeriod() As EnumField
				Get
					Return _fromPeriod
				End Get
			End Property
			Public ReadOnly Property ToPeriod() As EnumField
				Get
					Return _toPeriod
				End Get
			End Property
			' ********************************************************************************************************************************************************
			Public Sub New()
				MyBase.New("Period")
				' Fields are not mandatory, so an empty bound means no limit in LoadDataSet.
				SetupFields(False)
				AssignInfluenceLists()
			End Sub

			Private Sub SetupFields(ByVal isMandatory As Boolean)
				Dim periods As New Caching.Cache("ReturnPeriod")
				Dim year As Integer
				' Lists every month from January 1996. Years before CurrentYear get 12 months;
				' CurrentYear stops at today's month. The last year is the smaller of MaxYear and
				' CurrentYear.
				For year = 1996 To Math.Min(OverallContext.MaxYear, Configuration.ApplicationSettings.CurrentYear)
					Dim lastmonth As Integer
					If year < Configuration.ApplicationSettings.CurrentYear Then lastmonth = 12 Else lastmonth = Date.Today.Month
					Dim month As Integer
					For month = 1 To lastmonth
						' Key is yyyyMM, shown as month name then year; for example year 2023,
						' month 3 gives key "202303" and text ResourceManager.MonthName(3)
						' followed by " 2023".
						Dim id As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0000}{1:00}", year, month)
						Dim txt As String = ResourceManager.MonthName(month)
						Dim period As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{1} {0}", year, txt)
						periods.Add(id, period)
					Next month
				Next year

				_fromPeriod = New EnumField("FromPeriod", New valPeriod, Me)
				_fromPeriod.Mandatory = isMandatory
				_fromPeriod.PickList = periods
				_fromPeriod.MaxLength = 20

				_toPeriod = New EnumField("ToPeriod", New valPeriod, Me)
				_toPeriod.Mandatory = isMandatory
				_toPeriod.PickList = periods
				_toPeriod.MaxLength = 20
			End Sub
			Private Class valPeriod
				Inherits EnumValidator
				''' <summary>
				''' After the base check, a valid, non-influenced bound is also checked against the
				''' other one. A from-value above a non-empty to-value, or a non-empty to-value
				''' below the from-value, is marked invalid; for example from 202305 with to 202302
				''' invalidates the from field.
				''' </summary>
				Public Overrides Sub Evaluate(ByVal field As EnumField)
					If field Is Nothing Then Return
					Dim record As PeriodRecord = CType(field.InfluenceGroup, PeriodRecord)
					MyBase.Evaluate(field)

					With field
						If .IsValid And Not .InfluencedByOther Then
							If field Is record._fromPeriod Then
								If Not record._toPeriod.IsEmpty Then
									If field.Value > record._toPeriod.Value Then
										.IsValid = False
									End If
								End If
							Else
								If Not field.IsEmpty AndAlso field.Value < record._fromPeriod.Value Then
									.IsValid = False
								End If
							End If
						End If
					End With
				End Sub
			End Class
			' ********************************************************************************************************************************************************
			Private Sub AssignInfluenceLists()
				' Each field is registered with the other, so the pair is evaluated together by
				' the cross-check.
				Validation.Utility.AssignInfluenceList(_fromPeriod, _toPeriod)
				Validation.Utility.AssignInfluenceList(_toPeriod, _fromPeriod)
			End Sub
			' ********************************************************************************************************************************************************
			Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
			End Function

			''' <summary>
			''' Like OnLoadDataRow, this has an empty body and returns the default False; the period
			''' record is not bound to any data row.
			''' </summary>
			Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
			End Function
		End Class
	End Class


End Namespace
