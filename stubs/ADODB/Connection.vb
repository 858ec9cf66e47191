' Stand-in for the ADODB interop assembly (ADO), over SQLite: Connection, Command, Parameter and
' the Properties bag. A Connection opens the .mdb file (SQLite inside) of a Jet connection string,
' or, for an Excel one, a workbook written when it closes (Workbook.vb).
Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace ADODB

    Public Interface _Connection
        Property ConnectionString As String
        Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
        Sub Close()
    End Interface

    Public Class Connection
        Implements _Connection

        Private _connectionString As String = ""
        Private _sqlite As SqliteConnection
        Private _workbook As String
        Private ReadOnly _properties As New Properties()

        Public Property ConnectionString() As String Implements _Connection.ConnectionString
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        Public ReadOnly Property State() As Integer
            Get
                Return If(_sqlite Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>Provider properties; kept, but they change nothing on SQLite.</summary>
        Public ReadOnly Property Properties() As Properties
            Get
                Return _properties
            End Get
        End Property

        ''' <summary>
        ''' UserID, Password and Options are ignored here, unlike ADO, which passes them to the
        ''' provider.
        ''' </summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1) Implements _Connection.Open
            If Not String.IsNullOrEmpty(ConnectionString) Then _connectionString = ConnectionString
            If _connectionString.IndexOf("Excel", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' An Excel workbook: written by Close (see Workbook).
                _workbook = Jet.DataSource(_connectionString)
                _sqlite = Workbook.Open()
                Return
            End If
            _sqlite = Jet.OpenFile(Jet.DataSource(_connectionString))
        End Sub

        Public Sub Close() Implements _Connection.Close
            If _sqlite IsNot Nothing Then
                If _workbook IsNot Nothing Then Workbook.Save(_sqlite, _workbook)
                _sqlite.Dispose()
                _sqlite = Nothing
            End If
        End Sub

        ''' <summary>Runs Jet SQL. A query gives an open Recordset, any other statement a closed one.</summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Return Run(CommandText, Nothing, RecordsAffected)
        End Function

        Friend ReadOnly Property Sqlite() As SqliteConnection
            Get
                If _sqlite Is Nothing Then Throw New InvalidOperationException("The connection is closed.")
                Return _sqlite
            End Get
        End Property

        Friend Function Run(ByVal sql As String, ByVal values() As Object, ByRef recordsAffected As Object) As Recordset
            Dim result As New Recordset()
            result.ActiveConnection = Me
            recordsAffected = result.Load(sql, values)
            Return result
        End Function

        Friend Shared Function IsMissing(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is Missing
        End Function
    End Class

    Public Class Command
        Private ReadOnly _parameters As New Parameters()

        Public Property ActiveConnection() As Object
        Public Property CommandText() As String = ""
        Public Property CommandType() As CommandTypeEnum = CommandTypeEnum.adCmdText

        Public ReadOnly Property Parameters() As Parameters
            Get
                Return _parameters
            End Get
        End Property

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            ' Type, Direction and Size are only stored: Execute passes values by position, so an
            ' output parameter never receives a value here, unlike ADO.
            Return New ParameterClass() With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        ''' <summary>
        ''' The ? take the values of Parameters (an array) when given, else those of the appended
        ''' parameters, by position.
        ''' </summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim values As New List(Of Object)
            If TypeOf Parameters Is Array Then
                For Each value As Object In CType(Parameters, Array)
                    values.Add(value)
                Next
            Else
                For i As Integer = 0 To _parameters.Count - 1
                    values.Add(_parameters(i).Value)
                Next
            End If
            ' CommandType and Options are ignored and CommandText always runs as SQL text, unlike
            ' ADO, where adCmdStoredProc or adCmdTable change how the text is read.
            Return CType(ActiveConnection, Connection).Run(CommandText, values.ToArray(), RecordsAffected)
        End Function
    End Class

    Public Interface Parameter
        Property Name As String
        Property Value As Object
        Property Type As DataTypeEnum
        Property Direction As ParameterDirectionEnum
        Property Size As Integer
    End Interface

    Public Class ParameterClass
        Implements Parameter
        Public Property Name() As String Implements Parameter.Name
        Public Property Value() As Object Implements Parameter.Value
        Public Property Type() As DataTypeEnum Implements Parameter.Type
        Public Property Direction() As ParameterDirectionEnum Implements Parameter.Direction
        Public Property Size() As Integer Implements Parameter.Size
    End Class

    Public Class Parameters
        Private ReadOnly _items As New List(Of Parameter)

        Public Sub Append(ByVal [Object] As Object)
            _items.Add(CType([Object], Parameter))
        End Sub

        Public Sub Delete(ByVal Index As Object)
            _items.Remove(Item(Index))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then
                    ' An unknown name gives Nothing in this stub, unlike ADO, which raises an
                    ' error.
                    Return _items.Find(Function(p As Parameter) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                End If
                Return _items(Convert.ToInt32(Index))
            End Get
        End Property
    End Class

    Public Class [Property]
        Public Property Name() As String
        Public Property Value() As Object
    End Class

    ''' <summary>A bag of named values; a name not yet seen is added.</summary>
    Public Class Properties
        Private ReadOnly _items As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
            Get
                Dim name As String = CStr(Index)
                ' An unknown name is added here, unlike ADO, where a property the provider lacks
                ' raises an error.
                If Not _items.ContainsKey(name) Then _items(name) = New [Property]() With {.Name = name}
                Return _items(name)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property
    End Class

End Namespace
