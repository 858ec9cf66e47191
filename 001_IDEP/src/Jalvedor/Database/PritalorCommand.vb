Imports System.Data.OleDb

Namespace Jalvedor.Database
''' <summary>
''' A command over an OleDbCommand. Connection takes a PritalorDataConnection or a plain
''' OleDbConnection and is unwrapped only when the command runs, so it may be assigned while still
''' closed or be swapped between runs. Parameters bind by position to the ? placeholders, in the
''' order they were added; their names only serve to find them again.
''' </summary>
Public Class PritalorCommand
    Implements IDisposable

#Region "Private fields"
    Private _command As New OleDbCommand()
    Private _connection As IDbConnection
#End Region

#Region "Public properties"
    Public Property Connection() As IDbConnection
        Get
            Return _connection
        End Get
        Set(ByVal value As IDbConnection)
            _connection = value
        End Set
    End Property

    Public Property CommandText() As String
        Get
            Return _command.CommandText
        End Get
        Set(ByVal value As String)
            _command.CommandText = value
        End Set
    End Property

    Public Property CommandType() As CommandType
        Get
            Return _command.CommandType
        End Get
        Set(ByVal value As CommandType)
            _command.CommandType = value
        End Set
    End Property

    ''' <summary>
    ''' The value of the parameter with this name.
    ''' </summary>
    Default Public Property Item(ByVal name As String) As Object
        Get
            Return _command.Parameters(name).Value
        End Get
        Set(ByVal value As Object)
            _command.Parameters(name).Value = value
        End Set
    End Property
#End Region

#Region "Public methods"
    Public Function AddParameter(ByVal name As String, ByVal type As Type) As OleDbParameter
        Return _command.Parameters.Add(New OleDbParameter(name, Utility.ToDbType(type)))
    End Function

    Public Function AddParameter(ByVal name As String, ByVal type As Type, ByVal size As Integer) As OleDbParameter
        Return _command.Parameters.Add(New OleDbParameter(name, Utility.ToDbType(type), size))
    End Function

    ''' <summary>
    ''' Adds a parameter holding value, typed after the value.
    ''' </summary>
    Public Function AddParameter(ByVal name As String, ByVal value As Object) As OleDbParameter
        Dim parameter As New OleDbParameter()
        parameter.ParameterName = name
        parameter.Value = value
        Return _command.Parameters.Add(parameter)
    End Function

    Public Sub RemoveParameter(ByVal name As String)
        _command.Parameters.RemoveAt(name)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Prepare().ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing when there is no row.
    ''' </summary>
    Public Function ExecuteScalar() As Object
        Return Prepare().ExecuteScalar()
    End Function

    Public Function ExecuteReader() As PritalorDataReader
        Return New PritalorDataReader(Prepare().ExecuteReader())
    End Function
#End Region

#Region "Destructor"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _command IsNot Nothing Then
            _command.Connection = Nothing
            _command.Dispose()
            _command = Nothing
        End If
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Points the inner command at the OLE DB connection behind Connection.
    ''' </summary>
    Private Function Prepare() As OleDbCommand
        Dim wrapper As PritalorDataConnection = TryCast(_connection, PritalorDataConnection)
        If wrapper IsNot Nothing Then
            _command.Connection = wrapper.Connection
        Else
            _command.Connection = CType(_connection, OleDbConnection)
        End If
        Return _command
    End Function
#End Region

End Class
End Namespace
