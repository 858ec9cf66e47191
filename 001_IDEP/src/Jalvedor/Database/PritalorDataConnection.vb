Imports System.Data.OleDb

Namespace Jalvedor.Database
''' <summary>
''' Wraps an OleDbConnection to one of the program's databases. New("Local") and New("Psi", id)
''' find the file through Deployer; New() leaves the connection string to be set. The connection
''' string given is kept as it was given, because the inner connection may drop the password from
''' its own copy once opened. AdoConnection hands out an ADO connection to the same file.
''' </summary>
Public Class PritalorDataConnection
    Implements IDbConnection, IDisposable

#Region "Private fields"
    Private _connection As OleDbConnection
    Private _connectionString As String
    Private _adoConnection As ADODB.Connection
#End Region

#Region "Shared fields"
    ''' <summary>
    ''' Resolves the kind ("Local", "Psi") and declarant id to a file path. Set once at start.
    ''' </summary>
    Public Shared Deployer As FileSystem.IDeployment
#End Region

#Region "Constructor"
    Public Sub New()
        _connection = New OleDbConnection()
    End Sub

    Public Sub New(ByVal kind As String)
        Me.New()
        ConnectionString = Global.Strings.Utility.ConstructConnectString(Deployer.Deploy(kind))
    End Sub

    Public Sub New(ByVal kind As String, ByVal id As String)
        Me.New()
        ConnectionString = Global.Strings.Utility.ConstructConnectString(Deployer.Deploy(kind, id))
    End Sub
#End Region

#Region "Public properties"
    ''' <summary>
    ''' The inner OLE DB connection. Setting it wraps a connection owned by someone else; set it to
    ''' Nothing again before Dispose to leave that connection alone.
    ''' </summary>
    Public Property Connection() As OleDbConnection
        Get
            Return _connection
        End Get
        Set(ByVal value As OleDbConnection)
            CloseAdo()
            _connection = value
            If value Is Nothing Then
                _connectionString = Nothing
            Else
                _connectionString = value.ConnectionString
            End If
        End Set
    End Property

    Public Property ConnectionString() As String Implements IDbConnection.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
            _connection.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Same as ConnectionString; the string is taken as it is.
    ''' </summary>
    Public WriteOnly Property RawConnectionString() As String
        Set(ByVal value As String)
            ConnectionString = value
        End Set
    End Property

    Public ReadOnly Property State() As ConnectionState Implements IDbConnection.State
        Get
            If _connection Is Nothing Then Return ConnectionState.Closed
            Return _connection.State
        End Get
    End Property

    ''' <summary>
    ''' An open ADO connection to the same database, made on first use and closed with this one.
    ''' </summary>
    Public ReadOnly Property AdoConnection() As ADODB.Connection
        Get
            If _adoConnection Is Nothing Then
                _adoConnection = New ADODB.Connection()
                _adoConnection.ConnectionString = _connectionString
            End If
            If _adoConnection.State = ADODB.ObjectStateEnum.adStateClosed Then
                _adoConnection.Open()
            End If
            Return _adoConnection
        End Get
    End Property

    Public ReadOnly Property ConnectionTimeout() As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return CType(_connection, IDbConnection).ConnectionTimeout
        End Get
    End Property

    Public ReadOnly Property Database() As String Implements IDbConnection.Database
        Get
            Return CType(_connection, IDbConnection).Database
        End Get
    End Property
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Opens the connection when it is closed. A failure is logged and leaves State Closed; callers
    ''' check State afterwards.
    ''' </summary>
    Public Sub Open() Implements IDbConnection.Open
        Try
            If _connection.State = ConnectionState.Closed Then
                _connection.Open()
            End If
        Catch ex As Exception
            EH.Handler.Log(ex, _connection.DataSource)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        CloseAdo()
        If _connection IsNot Nothing Then
            _connection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs sql and returns the first column of the first row, or Nothing when there is no row
    ''' (as for INSERT, UPDATE and DELETE). Errors are thrown to the caller.
    ''' </summary>
    Public Function Execute(ByVal sql As String) As Object
        Using command As New OleDbCommand(sql, _connection)
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows. An error is logged and gives False.
    ''' </summary>
    Public Function ExecuteSimple(ByVal sql As String) As Boolean
        Try
            Using command As New OleDbCommand(sql, _connection)
                command.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            EH.Handler.Log(ex, sql)
            If EH.Handler.IsCritical(ex) Then Throw
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears every record lock (the IsLocked flag) in the table.
    ''' </summary>
    Public Function PurgeLocks(ByVal table As String) As Boolean
        Return ExecuteSimple("UPDATE [" & table & "] SET IsLocked = 0 WHERE IsLocked <> 0")
    End Function

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return CType(_connection, IDbConnection).BeginTransaction()
    End Function

    Public Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return CType(_connection, IDbConnection).BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
        CType(_connection, IDbConnection).ChangeDatabase(databaseName)
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return CType(_connection, IDbConnection).CreateCommand()
    End Function
#End Region

#Region "Destructor"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            CloseAdo()
            If _connection IsNot Nothing Then
                _connection.Dispose()
                _connection = Nothing
            End If
        End If
    End Sub
#End Region

#Region "Private methods"
    Private Sub CloseAdo()
        If _adoConnection IsNot Nothing Then
            If _adoConnection.State <> ADODB.ObjectStateEnum.adStateClosed Then
                _adoConnection.Close()
            End If
            _adoConnection = Nothing
        End If
    End Sub
#End Region

End Class
End Namespace
