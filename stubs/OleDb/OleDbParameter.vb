' Stand-in for System.Data.OleDb's OleDbParameter, OleDbParameterCollection and OleDbType (Jet OLE
' DB provider), over SQLite. An OleDbParameter also serves as an ADODB.Parameter (stubs/ADODB).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace System.Data.OleDb

    Public Enum OleDbType
        Empty = 0
        SmallInt = 2
        [Integer] = 3
        [Single] = 4
        [Double] = 5
        Currency = 6
        [Date] = 7
        BSTR = 8
        IDispatch = 9
        [Error] = 10
        [Boolean] = 11
        [Variant] = 12
        IUnknown = 13
        [Decimal] = 14
        TinyInt = 16
        UnsignedTinyInt = 17
        UnsignedSmallInt = 18
        UnsignedInt = 19
        BigInt = 20
        UnsignedBigInt = 21
        Filetime = 64
        Guid = 72
        Binary = 128
        [Char] = 129
        WChar = 130
        Numeric = 131
        DBDate = 133
        DBTime = 134
        DBTimeStamp = 135
        PropVariant = 138
        VarNumeric = 139
        VarChar = 200
        LongVarChar = 201
        VarWChar = 202
        LongVarWChar = 203
        VarBinary = 204
        LongVarBinary = 205
    End Enum

    Public NotInheritable Class OleDbParameter
        Inherits DbParameter
        Implements Global.ADODB.Parameter

        ''' <summary>
        ''' New parameters start as VarWChar and setting Value never changes the type, unlike
        ''' OleDbParameter, which infers OleDbType from the value when no type was set; ResetDbType
        ''' likewise goes back to VarWChar instead of the inferred type.
        ''' </summary>
        Private _type As OleDbType = OleDbType.VarWChar

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
            ParameterName = name
            _type = dataType
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer)
            Me.New(name, dataType)
            Me.Size = size
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer, ByVal srcColumn As String)
            Me.New(name, dataType, size)
            SourceColumn = srcColumn
        End Sub

        Public Property OleDbType() As OleDbType
            Get
                Return _type
            End Get
            Set(ByVal value As OleDbType)
                _type = value
            End Set
        End Property

        Public Overrides Property DbType() As DbType
            Get
                ' Types without a case here, such as BigInt, Single, Guid or Binary, report
                ' DbType.String, where the public class gives Int64, Single, Guid and Binary.
                Select Case _type
                    Case OleDbType.Boolean : Return DbType.Boolean
                    Case OleDbType.Integer : Return DbType.Int32
                    Case OleDbType.SmallInt : Return DbType.Int16
                    Case OleDbType.Double : Return DbType.Double
                    Case OleDbType.Currency : Return DbType.Currency
                    Case OleDbType.Decimal, OleDbType.Numeric : Return DbType.Decimal
                    Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTimeStamp : Return DbType.DateTime
                    Case Else : Return DbType.String
                End Select
            End Get
            Set(ByVal value As DbType)
                ' DbTypes without a case, such as Int64 or Guid, become VarWChar, and DbType.Date
                ' becomes Date; the public class maps these to BigInt, Guid and DBDate.
                Select Case value
                    Case DbType.Boolean : _type = OleDbType.Boolean
                    Case DbType.Int32 : _type = OleDbType.Integer
                    Case DbType.Int16 : _type = OleDbType.SmallInt
                    Case DbType.Double : _type = OleDbType.Double
                    Case DbType.Currency : _type = OleDbType.Currency
                    Case DbType.Decimal : _type = OleDbType.Decimal
                    Case DbType.DateTime, DbType.Date : _type = OleDbType.Date
                    Case Else : _type = OleDbType.VarWChar
                End Select
            End Set
        End Property

        Public Overrides Property Direction() As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable() As Boolean
        Public Overrides Property ParameterName() As String = ""
        Public Overrides Property Size() As Integer
        Public Overrides Property SourceColumn() As String = ""
        Public Overrides Property SourceColumnNullMapping() As Boolean
        Public Overrides Property SourceVersion() As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value() As Object Implements Global.ADODB.Parameter.Value

        Public Overrides Sub ResetDbType()
            _type = OleDbType.VarWChar
        End Sub

        ''' <summary>The value to bind: a Boolean parameter given a number binds as True/False.</summary>
        Friend ReadOnly Property JetValue() As Object
            Get
                If _type = OleDbType.Boolean AndAlso Value IsNot Nothing AndAlso Not TypeOf Value Is DBNull AndAlso Not TypeOf Value Is Boolean Then
                    Return Convert.ToBoolean(Value)
                End If
                Return Value
            End Get
        End Property

        ''' <summary>The OleDbType Jet gives for a column declared so in the schema file.</summary>
        Friend Shared Function TypeOfDeclared(ByVal declared As String) As OleDbType
            Dim name As String = Regex.Match(If(declared, ""), "^\s*(\w*)").Groups(1).Value.ToUpperInvariant()
            Select Case name
                Case "INT", "INTEGER", "LONG", "COUNTER" : Return OleDbType.Integer
                Case "SMALLINT", "SHORT" : Return OleDbType.SmallInt
                Case "YESNO", "BIT", "BOOLEAN", "LOGICAL" : Return OleDbType.Boolean
                Case "CURRENCY", "MONEY" : Return OleDbType.Currency
                Case "DECIMAL", "NUMERIC" : Return OleDbType.Numeric
                Case "DOUBLE", "FLOAT", "REAL" : Return OleDbType.Double
                Case "DATETIME", "DATE" : Return OleDbType.Date
                Case "LONGTEXT", "MEMO" : Return OleDbType.LongVarWChar
                Case Else : Return OleDbType.WChar
            End Select
        End Function

#Region "ADODB.Parameter"
        Private Property AdoName() As String Implements Global.ADODB.Parameter.Name
            Get
                Return ParameterName
            End Get
            Set(ByVal value As String)
                ParameterName = value
            End Set
        End Property

        Private Property AdoType() As Global.ADODB.DataTypeEnum Implements Global.ADODB.Parameter.Type
            Get
                Return CType(CInt(_type), Global.ADODB.DataTypeEnum)
            End Get
            Set(ByVal value As Global.ADODB.DataTypeEnum)
                _type = CType(CInt(value), OleDbType)
            End Set
        End Property

        ''' <summary>
        ''' The ADODB Direction always reads adParamInput and its setter discards the value, whereas
        ''' ADODB parameters can also be output or return-value parameters.
        ''' </summary>
        Private Property AdoDirection() As Global.ADODB.ParameterDirectionEnum Implements Global.ADODB.Parameter.Direction
            Get
                Return Global.ADODB.ParameterDirectionEnum.adParamInput
            End Get
            Set(ByVal value As Global.ADODB.ParameterDirectionEnum)
            End Set
        End Property

        Private Property AdoSize() As Integer Implements Global.ADODB.Parameter.Size
            Get
                Return Size
            End Get
            Set(ByVal value As Integer)
                Size = value
            End Set
        End Property
#End Region
    End Class

    Public NotInheritable Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of OleDbParameter)
        Private ReadOnly _syncRoot As New Object()

        Public Overloads Function Add(ByVal value As OleDbParameter) As OleDbParameter
            ' Add takes null or a parameter already in the list without complaint, unlike
            ' OleDbParameterCollection, which throws ArgumentNullException or ArgumentException.
            _items.Add(value)
            Return value
        End Function

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            _items.Add(CType(value, OleDbParameter))
            Return _items.Count - 1
        End Function

        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType))
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overloads Overrides Function Contains(ByVal value As Object) As Boolean
            Return _items.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Dim index As Integer = IndexOf(parameterName)
            If index < 0 Then Throw New IndexOutOfRangeException("No parameter named " & parameterName)
            Return _items(index)
        End Function

        Public Overloads Overrides Function IndexOf(ByVal value As Object) As Integer
            Return _items.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return _items.FindIndex(Function(p As OleDbParameter) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            _items.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            ' Removing a parameter that is not in the list does nothing here, while the public
            ' class throws ArgumentException.
            _items.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            _items(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            _items(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub

        Public Overrides ReadOnly Property SyncRoot() As Object
            Get
                Return _syncRoot
            End Get
        End Property

        Default Public Shadows Property Item(ByVal index As Integer) As OleDbParameter
            Get
                Return _items(index)
            End Get
            Set(ByVal value As OleDbParameter)
                _items(index) = value
            End Set
        End Property

        Default Public Shadows Property Item(ByVal parameterName As String) As OleDbParameter
            Get
                Return CType(GetParameter(parameterName), OleDbParameter)
            End Get
            Set(ByVal value As OleDbParameter)
                SetParameter(parameterName, value)
            End Set
        End Property
    End Class

End Namespace
