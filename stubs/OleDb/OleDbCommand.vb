' Stand-in for System.Data.OleDb's OleDbCommand and OleDbDataAdapter (Jet OLE DB provider), over
' SQLite (Mono.Data.Sqlite). A command rewrites its Jet SQL for SQLite when it runs (see
' stubs/Jet/JetSqlite.vb) and binds its parameters to the ? by position, True as -1.
Imports System.Data.Common
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace System.Data.OleDb

    ''' <summary>
    ''' Runs the program's Jet SQL through SQLite. Each execute builds a fresh SQLite command on the
    ''' connection's inner SQLite connection, with the SQL translated and the parameters bound in
    ''' order, and turns a SqliteException into an OleDbException. The adapter's FillSchema then
    ''' reshapes the filled keys and Yes/No columns to match Jet.
    ''' </summary>
    Public NotInheritable Class OleDbCommand
        Inherits DbCommand

        Private _connection As OleDbConnection
        Private _transaction As OleDbTransaction
        Private ReadOnly _parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            _connection = connection
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection, ByVal transaction As OleDbTransaction)
            CommandText = cmdText
            _connection = connection
            _transaction = transaction
        End Sub

        Public Overrides Property CommandText() As String = ""
        ''' <summary>
        ''' The value is stored but never passed to the SQLite command, so no timeout applies,
        ''' unlike OleDbCommand.
        ''' </summary>
        Public Overrides Property CommandTimeout() As Integer = 30
        ''' <summary>
        ''' Build never reads this value, so every command runs as text, unlike OleDbCommand, which
        ''' also handles StoredProcedure and TableDirect.
        ''' </summary>
        Public Overrides Property CommandType() As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible() As Boolean
        Public Overrides Property UpdatedRowSource() As UpdateRowSource = UpdateRowSource.None

        Public Shadows Property Connection() As OleDbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection() As DbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As DbConnection)
                _connection = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows Property Transaction() As OleDbTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As OleDbTransaction)
                _transaction = value
            End Set
        End Property

        Protected Overrides Property DbTransaction() As DbTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As DbTransaction)
                _transaction = CType(value, OleDbTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Shadows Function CreateParameter() As OleDbParameter
            Return New OleDbParameter()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return CreateParameter()
        End Function

        ''' <summary>
        ''' Does nothing in this stub, whereas OleDbCommand.Cancel tries to stop a running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike OleDbCommand.Prepare, which prepares the statement
        ''' with the provider.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Try
                Using command As SqliteCommand = Build()
                    Return command.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw OleDbException.From(ex)
            End Try
        End Function

        ''' <summary>The first column of the first row (Nothing without rows); counts as Int32, as Jet gives them.</summary>
        Public Overrides Function ExecuteScalar() As Object
            Try
                Using command As SqliteCommand = Build()
                    Return Jet.Narrow(command.ExecuteScalar())
                End Using
            Catch ex As SqliteException
                Throw OleDbException.From(ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Try
                Return Build().ExecuteReader(behavior)
            Catch ex As SqliteException
                Throw OleDbException.From(ex)
            End Try
        End Function

        ''' <summary>The SQLite command for this one: the SQL rewritten, the parameters in order.</summary>
        Private Function Build() As SqliteCommand
            If _connection Is Nothing OrElse _connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command needs an open and available Connection.")
            End If
            Dim command As SqliteCommand = _connection.Sqlite.CreateCommand()
            command.CommandText = Jet.Translate(CommandText, _connection.Sqlite)
            ' The transaction is taken from the connection, and this command's own Transaction
            ' property is ignored. OleDbCommand instead throws when a connection with a pending
            ' transaction is used without a matching Transaction.
            If _connection.ActiveTransaction IsNot Nothing Then command.Transaction = _connection.ActiveTransaction.Inner
            For Each parameter As OleDbParameter In _parameters
                command.Parameters.Add(Jet.Parameter(parameter.JetValue))
            Next
            Return command
        End Function
    End Class

    Public NotInheritable Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            SelectCommand = New OleDbCommand(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        Public Shadows Property SelectCommand() As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property InsertCommand() As OleDbCommand
            Get
                Return CType(MyBase.InsertCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.InsertCommand = value
            End Set
        End Property

        Public Shadows Property UpdateCommand() As OleDbCommand
            Get
                Return CType(MyBase.UpdateCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.UpdateCommand = value
            End Set
        End Property

        Public Shadows Property DeleteCommand() As OleDbCommand
            Get
                Return CType(MyBase.DeleteCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.DeleteCommand = value
            End Set
        End Property

        ''' <summary>
        ''' As Jet gives it: a Yes/No column outside the primary key takes a null (stored as No, see
        ''' ON CONFLICT REPLACE DEFAULT 0 in the schema), so its DataColumn allows DBNull.
        ''' </summary>
        Protected Overrides Function FillSchema(ByVal dataSet As DataSet, ByVal schemaType As SchemaType, ByVal command As IDbCommand, ByVal srcTable As String, ByVal behavior As CommandBehavior) As DataTable()
            Dim tables As DataTable() = MyBase.FillSchema(dataSet, schemaType, command, srcTable, behavior)
            If tables IsNot Nothing Then
                For Each table As DataTable In tables
                    YesNoNullable(table)
                    AliasesOutOfKey(table, command)
                Next
            End If
            Return tables
        End Function

        Protected Overrides Function FillSchema(ByVal dataTable As DataTable, ByVal schemaType As SchemaType, ByVal command As IDbCommand, ByVal behavior As CommandBehavior) As DataTable
            Dim table As DataTable = MyBase.FillSchema(dataTable, schemaType, command, behavior)
            YesNoNullable(table)
            AliasesOutOfKey(table, command)
            Return table
        End Function

        Private Shared Sub YesNoNullable(ByVal table As DataTable)
            If table Is Nothing Then Return
            For Each column As DataColumn In table.Columns
                If column.DataType Is GetType(Boolean) AndAlso Array.IndexOf(table.PrimaryKey, column) < 0 Then column.AllowDBNull = True
            Next
        End Sub

        ''' <summary>
        ''' As Jet gives it: a second name for a key column of the result (FieldOrder AS FieldValue
        ''' beside FieldOrder) is not part of the primary key.
        ''' </summary>
        Private Shared Sub AliasesOutOfKey(ByVal table As DataTable, ByVal command As IDbCommand)
            If table Is Nothing OrElse table.PrimaryKey.Length < 2 Then Return
            Dim opened As Boolean = command.Connection.State = ConnectionState.Closed
            If opened Then command.Connection.Open()
            Try
                Using reader As IDataReader = command.ExecuteReader(CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo)
                    For Each row As DataRow In reader.GetSchemaTable().Rows
                        Dim name As String = row("ColumnName").ToString()
                        Dim base As String = row("BaseColumnName").ToString()
                        If Not String.Equals(name, base, StringComparison.OrdinalIgnoreCase) AndAlso table.Columns.Contains(base) AndAlso table.Columns.Contains(name) Then
                            table.PrimaryKey = table.PrimaryKey.Where(Function(c) c IsNot table.Columns(name)).ToArray()
                        End If
                    Next
                End Using
            Finally
                If opened Then command.Connection.Close()
            End Try
        End Sub

        ''' <summary>Adds the rows of an ADO Recordset (from its current row on) to dataTable.</summary>
        Public Overloads Function Fill(ByVal dataTable As DataTable, ByVal ADODBRecordSet As Object) As Integer
            Using reader As IDataReader = CType(ADODBRecordSet, Global.ADODB.Recordset).CreateDataReader()
                Return Fill(New DataTable() {dataTable}, reader, 0, 0)
            End Using
        End Function
    End Class

End Namespace
