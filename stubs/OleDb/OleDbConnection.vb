' Stand-in for System.Data.OleDb's OleDbConnection (Jet OLE DB provider), over SQLite
' (Mono.Data.Sqlite). It takes the program's Jet connection strings and opens the file named by
' Data Source as an SQLite database; the password and the sharing mode are not used.
Imports System.Data.Common
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Inherits DbConnection

        Private _connectionString As String = ""
        Private _sqlite As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString() As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = If(value, "")
            End Set
        End Property

        Public Overrides ReadOnly Property Database() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return Jet.DataSource(_connectionString)
            End Get
        End Property

        ''' <summary>
        ''' ServerVersion is a fixed string here and is returned even while the connection is
        ''' closed, unlike OleDbConnection, which asks the provider for it and throws
        ''' InvalidOperationException when the connection is closed.
        ''' </summary>
        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                Return If(_sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Overrides Sub Open()
            If _sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Try
                _sqlite = Jet.OpenFile(Jet.DataSource(_connectionString))
            Catch ex As Exception
                Throw OleDbException.From(ex)
            End Try
            OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
        End Sub

        Public Overrides Sub Close()
            If _sqlite Is Nothing Then Return
            ActiveTransaction = Nothing
            _sqlite.Dispose()
            _sqlite = Nothing
            OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            Return CType(BeginDbTransaction(IsolationLevel.ReadCommitted), OleDbTransaction)
        End Function

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level is only stored on the OleDbTransaction and is never given to
            ' SQLite, unlike OleDbConnection, which passes it on to the provider.
            ActiveTransaction = New OleDbTransaction(Me, Sqlite.BeginTransaction(), isolationLevel)
            Return ActiveTransaction
        End Function

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        ''' <summary>
        ''' Tables (TABLE_NAME, TABLE_TYPE) or Columns (TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION,
        ''' IS_NULLABLE, CHARACTER_MAXIMUM_LENGTH, ...) of the file. Restrictions as in OLE DB:
        ''' {catalog, schema, table, table type or column}.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim tableRestriction As String = Restriction(restrictions, 2)
            Dim lastRestriction As String = Restriction(restrictions, 3)
            ' Only the Tables and Columns schema GUIDs are served, with fewer columns than the
            ' provider's rowsets; any other GUID throws NotSupportedException, while the public
            ' class serves every schema rowset the provider supports.
            Dim result As New DataTable(schema.ToString())
            For Each name As String In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME"}
                result.Columns.Add(name, GetType(String))
            Next
            Dim tables As New DataTable()
            Using command As SqliteCommand = Sqlite.CreateCommand()
                command.CommandText = "SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' ORDER BY name"
                Using reader As SqliteDataReader = command.ExecuteReader()
                    tables.Load(reader)
                End Using
            End Using
            If schema = OleDbSchemaGuid.Tables Then
                result.Columns.Add("TABLE_TYPE", GetType(String))
                result.Columns.Add("DESCRIPTION", GetType(String))
                For Each table As DataRow In tables.Rows
                    ' Table types here are only TABLE or VIEW, and SQLite's own sqlite-prefixed
                    ' tables are left out, so no system table is listed, unlike Jet, which also
                    ' reports its system tables.
                    Dim type As String = If(CStr(table("type")) = "view", "VIEW", "TABLE")
                    If Fits(tableRestriction, CStr(table("name"))) AndAlso Fits(lastRestriction, type) Then
                        result.Rows.Add(DBNull.Value, DBNull.Value, table("name"), type, DBNull.Value)
                    End If
                Next
            ElseIf schema = OleDbSchemaGuid.Columns Then
                result.Columns.Add("COLUMN_NAME", GetType(String))
                result.Columns.Add("ORDINAL_POSITION", GetType(Long))
                result.Columns.Add("COLUMN_HASDEFAULT", GetType(Boolean))
                result.Columns.Add("COLUMN_DEFAULT", GetType(String))
                result.Columns.Add("IS_NULLABLE", GetType(Boolean))
                result.Columns.Add("DATA_TYPE", GetType(Integer))
                result.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
                For Each table As DataRow In tables.Rows
                    If Not Fits(tableRestriction, CStr(table("name"))) Then Continue For
                    Using command As SqliteCommand = Sqlite.CreateCommand()
                        command.CommandText = "PRAGMA table_info(" & Jet.Quote(CStr(table("name"))) & ")"
                        Using reader As SqliteDataReader = command.ExecuteReader()
                            While reader.Read()
                                Dim column As String = CStr(reader("name"))
                                If Not Fits(lastRestriction, column) Then Continue While
                                Dim declared As String = Convert.ToString(reader("type"))
                                Dim size As Integer = Jet.DeclaredSize(declared)
                                result.Rows.Add(DBNull.Value, DBNull.Value, table("name"), column, _
                                    Convert.ToInt64(reader("cid")) + 1, Not (TypeOf reader("dflt_value") Is DBNull), _
                                    reader("dflt_value"), Convert.ToInt64(reader("notnull")) = 0, _
                                    CInt(OleDbParameter.TypeOfDeclared(declared)), If(size < 0, CObj(DBNull.Value), CObj(CLng(size))))
                            End While
                        End Using
                    End Using
                Next
            Else
                Throw New NotSupportedException("Schema " & schema.ToString() & " is not served by the SQLite stand-in.")
            End If
            Return result
        End Function

        Private Shared Function Restriction(ByVal restrictions As Object(), ByVal index As Integer) As String
            If restrictions Is Nothing OrElse restrictions.Length <= index OrElse restrictions(index) Is Nothing Then Return Nothing
            Return Convert.ToString(restrictions(index))
        End Function

        Private Shared Function Fits(ByVal restriction As String, ByVal value As String) As Boolean
            Return restriction Is Nothing OrElse String.Equals(restriction, value, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend ReadOnly Property Sqlite() As SqliteConnection
            Get
                If _sqlite Is Nothing Then Throw New InvalidOperationException("The connection's current state is closed.")
                Return _sqlite
            End Get
        End Property

        ''' <summary>The transaction begun and not yet ended, which every command on the connection joins.</summary>
        Friend Property ActiveTransaction() As OleDbTransaction

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public NotInheritable Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As OleDbConnection
        Private ReadOnly _isolationLevel As IsolationLevel
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal connection As OleDbConnection, ByVal inner As SqliteTransaction, ByVal isolationLevel As IsolationLevel)
            _connection = connection
            Me.Inner = inner
            _isolationLevel = isolationLevel
        End Sub

        Public Shadows ReadOnly Property Connection() As OleDbConnection
            Get
                Return _connection
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection() As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel() As IsolationLevel
            Get
                Return _isolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Try
                Inner.Commit()
            Catch ex As Exception
                Throw OleDbException.From(ex)
            End Try
            _connection.ActiveTransaction = Nothing
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
            _connection.ActiveTransaction = Nothing
        End Sub
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        ''' <summary>
        ''' Only two schema GUIDs exist in this stub; the public class has one field for each OLE DB
        ''' schema rowset.
        ''' </summary>
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")

        Private Sub New()
        End Sub
    End Class

End Namespace
