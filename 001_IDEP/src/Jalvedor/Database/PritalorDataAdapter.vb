' Wraps an OleDbDataAdapter behind IDbDataAdapter and adds three behaviours around its Fill,
' FillSchema and Update: retries when the first OleDbError carries the native code in
' _currentlyLocked, row locking through an IsLocked column, and renumbering of a SequenceNumber
' column before changes are written. FillSchema builds the locking command from the first table's
' primary key, so it must run before LockRecord touches the database. Update first builds any
' missing insert, update and delete commands and the MAX(SequenceNumber) query from the data set's
' first table. It then stamps sequence numbers on changed rows, writes the changes and accepts
' them. Dispose releases the commands built here along with the inner adapter.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb

Namespace Jalvedor.Database
Public Class PritalorDataAdapter
    Implements IDbDataAdapter, IDisposable

    ''' <summary>
    ''' Size of the gap that UpdateSequenceNumbers opens for modified and deleted rows: it adds
    ''' TotalRefreshThreshold + 1, that is 101, to the highest stored number, so such a jump always
    ''' exceeds this value, while each added row raises the number by only 1.
    ''' </summary>
    Public Const TotalRefreshThreshold As Long = 100
    ''' <summary>
    ''' Inner adapter that does the actual work; both constructors create it as an OleDbDataAdapter,
    ''' and Dispose casts it back to that type.
    ''' </summary>
    Private _dataAdapter As IDbDataAdapter
    ''' <summary>
    ''' Query for MAX(SequenceNumber), created on the first Update whose first table has a
    ''' SequenceNumber column and reused afterwards; while it is Nothing, UpdateSequenceNumbers does
    ''' nothing.
    ''' </summary>
    Private _getHighestSquenceNumberCommand As IDbCommand
    ''' <summary>
    ''' UPDATE command for IsLocked, built by FillSchema; while it is Nothing, LockRecord reports
    ''' success without touching the database.
    ''' </summary>
    Private _lockingCommand As IDbCommand
    ''' <summary>
    ''' Name passed to the constructor; it renames the default source table and names the table
    ''' AddLockingCommands updates, while the commands built in AddCommandsIfNeeded use the data
    ''' set's first table name instead.
    ''' </summary>
    Private _tableName As String

    ' Constants

    ' Do not change.
    Const _currentlyLocked As Integer = -534250774

#Region "Constructor"
    ' <summary>
    ' Default constructor. If used, properties of the adapter must be set each on its own.
    ' </summary>
    Public Sub New()
        ' No select command or table mapping is set here, so SelectCommandText, AddParameter and
        ' Update need a SelectCommand assigned first through the IDbDataAdapter interface.
        _dataAdapter = New OleDbDataAdapter()
    End Sub

    ' <summary>
    ' A convenient constructor that accepts all parameters needed to construct an adapter
    ' </summary>
    ' <param name="selectConnection">The select connection.</param>
    ' <param name="selectCommand">The select command.</param>
    ' <param name="tableName">Name of the table.</param>
    Public Sub New(ByVal selectConnection As PritalorDataConnection, ByVal selectCommand As String, ByVal tableName As String)
        ' With no connection, construction stops here and no inner adapter is created.
        If selectConnection Is Nothing Then
            Exit Sub
        End If

        _dataAdapter = New OleDbDataAdapter()

        Dim command As IDbCommand = New OleDbCommand()
        ' The select command shares the connection of the given PritalorDataConnection; the
        ' commands built later in AddLockingCommands and AddCommandsIfNeeded take that same
        ' connection from SelectCommand.
        command.Connection = selectConnection.Connection
        command.CommandText = selectCommand
        _dataAdapter.SelectCommand = command
        _tableName = tableName
        ' Fill names its first result table Table by default; this mapping renames it, so
        ' tableName Orders yields dataSet.Tables("Orders"). An empty or missing name keeps the
        ' default.
        If Not tableName Is Nothing AndAlso tableName.Length <> 0 Then
            _dataAdapter.TableMappings.Add(New DataTableMapping("Table", tableName))
        End If
    End Sub
#End Region

#Region "Destructor"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Disposes and clears the two commands this class builds and then the inner adapter; each
    ''' field is set to Nothing, so a second call finds nothing left to release.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not (_getHighestSquenceNumberCommand Is Nothing) Then
            _getHighestSquenceNumberCommand.Dispose()
            _getHighestSquenceNumberCommand = Nothing
        End If
        If Not (_lockingCommand Is Nothing) Then
            _lockingCommand.Dispose()
            _lockingCommand = Nothing
        End If
        If Not (_dataAdapter Is Nothing) Then
            CType(_dataAdapter, OleDbDataAdapter).Dispose()
            _dataAdapter = Nothing
        End If
    End Sub
#End Region

#Region "Public properties"
#End Region

#Region "Public methods"
    ' Change locking flag in database
    Public Overridable Function LockRecord(ByVal lockStatus As Boolean, ByVal row As DataRow) As Boolean
        ' Sets IsLocked only if the record still holds the opposite value: with lockStatus True
        ' the command runs SET IsLocked = True WHERE the keys match AND IsLocked = False. If
        ' another caller already locked the record, nothing matches, ExecuteNonQuery returns 0 and
        ' the result is False; exactly one affected record means success.
        Dim result As Boolean
        Dim index As Integer
        Dim par As OleDbParameter
        Dim name As String

        Try
            ' No required. Adapter prepares a command not processing IsLocked
            If _lockingCommand Is Nothing Then
                result = True
            Else
                ' A row judged invalid by Rows.Utility.IsInvalidRow fails without any database
                ' call.
                If Rows.Utility.IsInvalidRow(row) Then
                    result = False
                Else
                    index = 0
                    ' Parameters come in the order AddLockingCommands added them: New_Lock first,
                    ' one PK-prefixed parameter per key column, Current_Lock last. Values are
                    ' filled by position, so that order must not change.
                    For Each par In _lockingCommand.Parameters
                        Select Case index
                            Case 0      ' The first parameter is fixed to mean the new status
                                par.Value = lockStatus
                            Case (_lockingCommand.Parameters.Count - 1) ' The last parameter is fixed to loks status that is now obsolete
                                par.Value = Not lockStatus
                            Case Else   ' All other parameters are generated based from row content
                                ' Warning:
                                ' Every parameter whose name does not start with two
                                ' characters that are ignored is considered a member of a row.
                                name = par.ParameterName.Substring(2)
                                ' Dropping the two-character prefix turns PKId into Id, whose
                                ' current value in the row fills the key condition.
                                par.Value = row(name)
                        End Select

                        index += 1
                    Next

                    result = (_lockingCommand.ExecuteNonQuery() = 1)
                End If
            End If
        Catch ex As Exception
            ' Failures go to EH.Handler.Report together with the requested status; the exception
            ' escapes only when EH.Handler.IsCritical returns True, otherwise the lock counts as
            ' failed.
            EH.Handler.Report(ex, lockStatus)
            If EH.Handler.IsCritical(ex) Then Throw
            result = False
        End Try

        Return result
    End Function

    Public Overridable Function Fill(ByVal dataSet As DataSet) As Integer Implements IDbDataAdapter.Fill
        ' Up to four attempts, 200 ms apart, while the lock error persists.
        For retry As Integer = 0 To 3
            Try
                ' Success returns the inner adapter's row count at once, ending the loop.
                Return _dataAdapter.Fill(dataSet)
            Catch ex As OleDbException
                ' Only the first error's native code is checked. On the fourth attempt (retry = 3)
                ' the condition is False, so the original OleDbException is rethrown as it is,
                ' whereas FillSchema and Update wrap it in EH.AppException; other exception types
                ' pass straight through.
                If ex.Errors.Count > 0 AndAlso ex.Errors(0).NativeError = _currentlyLocked AndAlso retry < 3 Then
                    ' Wait a little to avoid busy waiting.
                    Threading.Thread.Sleep(200)
                Else
                    Throw
                End If
            End Try
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Same retry rule as Fill; after the schema loads, AddLockingCommands builds the IsLocked
    ''' command from the first table, which is why FillSchema has to run before LockRecord can lock
    ''' anything.
    ''' </summary>
    Public Overridable Function FillSchema(ByVal dataSet As DataSet, ByVal schemaType As SchemaType) As DataTable() Implements IDbDataAdapter.FillSchema
        For retry As Integer = 0 To 3
            Try
                Dim result As DataTable() = _dataAdapter.FillSchema(dataSet, schemaType)
                ' Runs inside the Try, so an exception from building the locking command is also
                ' wrapped in EH.AppException.
                AddLockingCommands(dataSet)
                Return result
            Catch ex As OleDbException
                If ex.Errors.Count > 0 AndAlso ex.Errors(0).NativeError = _currentlyLocked AndAlso retry < 3 Then
                    ' Wait a little to avoid busy waiting.
                    Threading.Thread.Sleep(200)
                Else
                    ' Any OleDbException that is not retried, including the last locked one,
                    ' leaves as EH.AppException, and every other exception type is wrapped the
                    ' same way below.
                    Throw New EH.AppException(ex)
                End If
            Catch ex As Exception
                Throw New EH.AppException(ex)
            End Try
        Next

        Return Nothing
    End Function

    Public Function GetFillParameters() As IDataParameter() Implements IDbDataAdapter.GetFillParameters
        Return _dataAdapter.GetFillParameters()
    End Function

    ''' <summary>
    ''' Reads and writes go straight to the inner adapter; this class keeps no settings of its own.
    ''' </summary>
    Public Property MissingMappingAction() As MissingMappingAction Implements IDataAdapter.MissingMappingAction
        Get
            Return _dataAdapter.MissingMappingAction()
        End Get
        Set(ByVal value As MissingMappingAction)
            _dataAdapter.MissingMappingAction = value
        End Set
    End Property

    Public Property MissingSchemaAction() As MissingSchemaAction Implements IDataAdapter.MissingSchemaAction
        Get
            Return _dataAdapter.MissingSchemaAction()
        End Get
        Set(ByVal value As MissingSchemaAction)
            _dataAdapter.MissingSchemaAction = value
        End Set
    End Property

    Public ReadOnly Property TableMappings() As ITableMappingCollection Implements IDataAdapter.TableMappings
        Get
            Return _dataAdapter.TableMappings()
        End Get
    End Property
#End Region

#Region "Protected/internal properties"
    ''' <summary>
    ''' Gives subclasses direct access to the inner adapter.
    ''' </summary>
    Protected ReadOnly Property Adapter() As IDbDataAdapter
        Get
            Return _dataAdapter
        End Get
    End Property
#End Region

#Region "Protected/internal methods"

#End Region

#Region "Private properties"
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Builds the parameterized UPDATE that LockRecord runs, only when the first table has an
    ''' IsLocked column. Example: lock table Orders with primary key Id gives UPDATE Orders SET
    ''' IsLocked = ? WHERE ([Id] = ?)  AND (IsLocked = ? ) with parameters New_Lock, PKId and
    ''' Current_Lock.
    ''' </summary>
    Private Sub AddLockingCommands(ByVal dataSet As DataSet)
        Dim table As DataTable = dataSet.Tables(0)
        Dim dataParameter As OleDbParameter
        Dim column As DataColumn
        Dim whereClause As String = "WHERE "
        Dim first As Boolean
        Dim lockTableName As String = _tableName

        ' The constructor's table name takes precedence; without it the loaded table's own name is
        ' used.
        If lockTableName Is Nothing OrElse lockTableName.Length = 0 Then lockTableName = table.TableName

        ' Without an IsLocked column no locking command is built here.
        If table.Columns("IsLocked") Is Nothing Then
            Exit Sub
        End If

        _lockingCommand = New OleDbCommand()
        With _lockingCommand
            .Connection = _dataAdapter.SelectCommand.Connection
            .CommandType = CommandType.Text
            .CommandText = "UPDATE " & lockTableName & " SET IsLocked = ? "
            .Parameters.Add(New OleDbParameter("New_Lock", OleDbType.Boolean))

            first = True
            For Each column In table.PrimaryKey
                If first Then
                    first = False
                Else
                    whereClause &= " AND "
                End If
                whereClause &= "(" & AddBrackets(column.ColumnName) & " = ?) "
                ' The PK prefix is exactly the two characters LockRecord strips to find the column
                ' in the row; the type comes from Utility.ToDbType of the column's .NET type.
                dataParameter = New OleDbParameter("PK" & column.ColumnName, Utility.ToDbType(column.DataType))
                .Parameters.Add(dataParameter)
            Next

            .CommandText &= whereClause & " AND (IsLocked = ? )"
            .Parameters.Add(New OleDbParameter("Current_Lock", OleDbType.Boolean))
        End With
    End Sub

    ''' <summary>
    ''' Prepares commands and sequence numbers, then writes under the same lock retry rule as Fill.
    ''' Failures during preparation are reported and, unless critical, ignored, so the write still
    ''' runs with whatever commands exist.
    ''' </summary>
    Public Overridable Function Update(ByVal dataSet As DataSet) As Integer Implements IDbDataAdapter.Update
        Try
            AddCommandsIfNeeded(dataSet)
            ' Needs _getHighestSquenceNumberCommand, which the previous line may have just
            ' created, so these two calls can't swap.
            UpdateSequenceNumbers(dataSet.Tables(0))
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try

        For retry As Integer = 0 To 3
            Try
                Dim result As Integer = _dataAdapter.Update(dataSet)
                ' Accepting the changes sets every row to Unchanged, so the next Update stamps
                ' sequence numbers only on rows changed after this one.
                dataSet.AcceptChanges()
                Return result
            Catch ex As OleDbException
                If ex.Errors.Count > 0 AndAlso ex.Errors(0).NativeError = _currentlyLocked AndAlso retry < 3 Then
                    ' Wait a little to avoid busy waiting.
                    Threading.Thread.Sleep(200)
                Else
                    ' Each error's native code is logged together with the exception's ErrorCode
                    ' before the exception is wrapped.
                    For Each dbError As OleDbError In ex.Errors
                        EH.Handler.Log(Nothing, ex.ErrorCode, dbError.NativeError)
                    Next
                    Throw New EH.AppException(ex)
                End If
            Catch ex As Exception
                Throw New EH.AppException(ex)
            End Try
        Next

    End Function

    ''' <summary>
    ''' Setting any of the Delete, Insert and Update commands before the first Update stops
    ''' AddCommandsIfNeeded from generating that one.
    ''' </summary>
    Property DeleteCommand() As IDbCommand Implements IDbDataAdapter.DeleteCommand
        Get
            Return _dataAdapter.DeleteCommand
        End Get
        Set(ByVal value As IDbCommand)
            _dataAdapter.DeleteCommand = value
        End Set
    End Property

    Property InsertCommand() As IDbCommand Implements IDbDataAdapter.InsertCommand
        Get
            Return _dataAdapter.InsertCommand
        End Get
        Set(ByVal value As IDbCommand)
            _dataAdapter.InsertCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Private, so it is reachable only through the IDbDataAdapter interface; SelectCommandText and
    ''' AddParameter use the inner adapter's select command directly.
    ''' </summary>
    Private Property SelectCommand() As IDbCommand Implements IDbDataAdapter.SelectCommand
        Get
            Return _dataAdapter.SelectCommand
        End Get
        Set(ByVal value As IDbCommand)
            _dataAdapter.SelectCommand = value
        End Set
    End Property

    Property UpdateCommand() As IDbCommand Implements IDbDataAdapter.UpdateCommand
        Get
            Return _dataAdapter.UpdateCommand
        End Get
        Set(ByVal value As IDbCommand)
            _dataAdapter.UpdateCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Requires a select command to exist on the inner adapter.
    ''' </summary>
    Public Property SelectCommandText() As String
        Get
            Return _dataAdapter.SelectCommand.CommandText
        End Get
        Set(ByVal value As String)
            _dataAdapter.SelectCommand.CommandText = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a parameter to the select command, then sets its value by looking it up by name. OLE DB
    ''' binds ? markers by position, so parameters must be added in the order they appear in the
    ''' query text.
    ''' </summary>
    Sub AddParameter(ByVal name As String, ByVal type As Type, ByVal value As Object)
        _dataAdapter.SelectCommand.Parameters.Add(New OleDbParameter(name, Utility.ToDbType(type)))
        CType(_dataAdapter.SelectCommand.Parameters(name), OleDbParameter).Value = value
    End Sub

    ''' <summary>
    ''' Generates from the data set's first table only the commands still missing. For table T with
    ''' columns Id and Name and primary key Id it yields INSERT INTO  T( [Id], [Name]) VALUES (?,
    ''' ?), UPDATE T SET [Id] = ?, [Name] = ? WHERE ([Id] = ?) and DELETE FROM T WHERE ([Id] = ?).
    ''' </summary>
    Private Sub AddCommandsIfNeeded(ByVal ds As DataSet)
        Dim table As DataTable = ds.Tables(0)

        ' Do not require something you do not need
        If _getHighestSquenceNumberCommand Is Nothing AndAlso Not table.Columns("SequenceNumber") Is Nothing Then
            _getHighestSquenceNumberCommand = New OleDbCommand()
            With _getHighestSquenceNumberCommand
                .Connection = _dataAdapter.SelectCommand.Connection
                .CommandType = CommandType.Text
                .CommandText = "SELECT MAX(SequenceNumber) FROM " & ds.Tables(0).TableName
            End With
        End If

        ' When all three commands exist nothing more is generated; this exit comes after the
        ' sequence query, so that query is still created.
        If (Not (_dataAdapter.UpdateCommand Is Nothing) And Not (_dataAdapter.DeleteCommand Is Nothing) And Not (_dataAdapter.InsertCommand Is Nothing)) Then
            Return
        End If

        Dim sqlDelete As String = [String].Empty
        Dim sqlInsert_1 As String = [String].Empty
        Dim sqlInsert_2 As String = [String].Empty
        Dim sqlUpdate As String = [String].Empty

        Dim deleteCommand As IDbCommand = Nothing
        Dim insertCommand As IDbCommand = Nothing
        Dim updateCommand As IDbCommand = Nothing


        If _dataAdapter.DeleteCommand Is Nothing Then
            _dataAdapter.DeleteCommand = New OleDbCommand()
            deleteCommand = _dataAdapter.DeleteCommand
            deleteCommand.Connection = _dataAdapter.SelectCommand.Connection
            deleteCommand.CommandType = CommandType.Text

            sqlDelete = "DELETE FROM " & ds.Tables(0).TableName
        End If

        If _dataAdapter.InsertCommand Is Nothing Then
            _dataAdapter.InsertCommand = New OleDbCommand()
            insertCommand = _dataAdapter.InsertCommand
            insertCommand.Connection = _dataAdapter.SelectCommand.Connection
            insertCommand.CommandType = CommandType.Text

            sqlInsert_1 = "INSERT INTO  " & ds.Tables(0).TableName & "( "
            sqlInsert_2 = ") VALUES ("
        End If

        If _dataAdapter.UpdateCommand Is Nothing Then
            _dataAdapter.UpdateCommand = New OleDbCommand()
            updateCommand = _dataAdapter.UpdateCommand
            updateCommand.Connection = _dataAdapter.SelectCommand.Connection
            updateCommand.CommandType = CommandType.Text

            sqlUpdate = "UPDATE " & ds.Tables(0).TableName & " SET "
        End If

        Dim dc As DataColumn
        Dim firstTime As Boolean = True
        ' Column parameters are added in the same order as the ? markers in the SQL, which OLE DB
        ' binds by position; for the update they come before the key parameters, matching SET
        ' before WHERE.
        For Each dc In ds.Tables(0).Columns
            If firstTime Then
                firstTime = False
            Else
                sqlInsert_1 &= ", "
                sqlInsert_2 &= ", "
                sqlUpdate &= ", "
            End If
            sqlInsert_1 &= AddBrackets(dc.ColumnName)
            sqlInsert_2 &= "?"
            sqlUpdate &= AddBrackets(dc.ColumnName) & " = ?"

            Dim length As Integer = dc.MaxLength
            ' A MaxLength of -1 means the column has no length limit, and 256 is used as the
            ' parameter size instead.
            If length = -1 Then length = 256
            If Not (insertCommand Is Nothing) Then
                Dim param As New OleDbParameter(dc.ColumnName, _
                             Utility.ToDbType(dc.DataType), _
                             length, _
                             dc.ColumnName)
                insertCommand.Parameters.Add(param)
            End If

            If Not (updateCommand Is Nothing) Then
                Dim param As New OleDbParameter(dc.ColumnName, _
                             Utility.ToDbType(dc.DataType), _
                             length, _
                             dc.ColumnName)
                updateCommand.Parameters.Add(param)
            End If
        Next

        sqlInsert_1 &= sqlInsert_2
        sqlInsert_1 &= ")"

        Dim sqlWhere As String = " WHERE "

        firstTime = True

        For Each dc In ds.Tables(0).PrimaryKey
            If firstTime Then
                firstTime = False
            Else
                sqlWhere &= " AND "
            End If
            sqlWhere &= "(" & AddBrackets(dc.ColumnName) & " = ?) "

            Dim length As Integer = dc.MaxLength
            If length = -1 Then length = 256

            If Not (deleteCommand Is Nothing) Then
                Dim param As New OleDbParameter("PK" & dc.ColumnName, _
                             Utility.ToDbType(dc.DataType), _
                             length, _
                             dc.ColumnName)
                ' Key parameters read the row's Original version, so an update or delete finds the
                ' stored record even when the key was edited in memory.
                param.SourceVersion = DataRowVersion.Original
                deleteCommand.Parameters.Add(param)
            End If

            If Not (updateCommand Is Nothing) Then
                Dim param As New OleDbParameter("PK" & dc.ColumnName, _
                             Utility.ToDbType(dc.DataType), _
                             length, _
                             dc.ColumnName)
                param.SourceVersion = DataRowVersion.Original
                updateCommand.Parameters.Add(param)
            End If
        Next

        sqlDelete &= sqlWhere
        sqlUpdate &= sqlWhere

        If Not (deleteCommand Is Nothing) Then
            deleteCommand.CommandText = sqlDelete
        End If
        If Not (insertCommand Is Nothing) Then
            insertCommand.CommandText = sqlInsert_1
        End If
        If Not (updateCommand Is Nothing) Then
            updateCommand.CommandText = sqlUpdate
        End If
    End Sub

    ''' <summary>
    ''' Square brackets let column names with spaces or reserved words appear in generated SQL;
    ''' table names are not bracketed.
    ''' </summary>
    Private Shared Function AddBrackets(ByVal name As String) As String
        Return "[" & name & "]"
    End Function

    ''' <summary>
    ''' Stamps SequenceNumber on changed rows, counting up from the largest stored value and
    ''' visiting rows in table order. Example with stored MAX 50: two added rows get 51 and 52,
    ''' while a modified row jumps to 151, every later modified row shares 151, and an added row
    ''' after it gets 152.
    ''' </summary>
    Private Sub UpdateSequenceNumbers(ByVal dataTable As DataTable)
        If _getHighestSquenceNumberCommand Is Nothing Then
            Return
        End If

        Dim highestSequenceNumber As Long
        Dim openedTemporarilly As Boolean = False
        Try
            ' The connection is opened only if it is closed, and Finally closes it only if it was
            ' opened here, so a caller's open connection stays open.
            If _getHighestSquenceNumberCommand.Connection.State = ConnectionState.Closed Then
                openedTemporarilly = True
                _getHighestSquenceNumberCommand.Connection.Open()
            End If

            Dim obj As Object = Nothing
            Try
                ' A non-critical failure is reported and leaves obj as Nothing, which counts as 0
                ' below.
                obj = _getHighestSquenceNumberCommand.ExecuteScalar()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try

            ' MAX over an empty table gives DBNull, so numbering starts at 1 for the first added
            ' row.
            If obj Is Nothing OrElse obj Is Convert.DBNull Then
                highestSequenceNumber = 0
            Else
                highestSequenceNumber = CLng(obj)
            End If
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        Finally
            If openedTemporarilly Then
                _getHighestSquenceNumberCommand.Connection.Close()
            End If
        End Try

        Dim deleteDetected As Boolean = False
        Dim modyfyDetected As Boolean = False
        For Each dataRow As DataRow In dataTable.Rows
            Select Case dataRow.RowState
                ' Only the first deleted row raises the number, and it does not raise it at all if
                ' a modified row came earlier, since the first modify also sets deleteDetected.
                Case DataRowState.Deleted
                    If Not deleteDetected Then
                        highestSequenceNumber += TotalRefreshThreshold + 1
                    End If
                    deleteDetected = True
                Case DataRowState.Modified
                    If Not modyfyDetected Then
                        highestSequenceNumber += TotalRefreshThreshold + 1
                        modyfyDetected = True
                        deleteDetected = True
                    End If
                    dataRow("SequenceNumber") = highestSequenceNumber
                Case DataRowState.Added
                    highestSequenceNumber += 1
                    dataRow("SequenceNumber") = highestSequenceNumber
            End Select
        Next

        ' When rows were deleted but none were modified, the first Unchanged row gets the raised
        ' number; with MAX 50 and one deleted row it gets 152. Setting the value marks that row
        ' Modified, so the following write stores it. A table with no Unchanged row gets nothing
        ' here.
        If Not modyfyDetected And deleteDetected Then
            For Each dataRow As DataRow In dataTable.Rows
                Select Case dataRow.RowState
                    Case DataRowState.Unchanged
                        highestSequenceNumber += 1
                        dataRow("SequenceNumber") = highestSequenceNumber
                        Exit For
                End Select
            Next
        End If
    End Sub
#End Region
End Class
End Namespace
