' Wraps an OleDbParameter behind IDbDataParameter: every property reads from or writes to the
' single inner parameter created in the constructor, so this class holds no values of its own.
Namespace Jalvedor.Database
Public Class PritalorDataParameter
    Implements IDbDataParameter

#Region "Private fields"
    ''' <summary>
    ''' Created once in the constructor and never replaced, so it is set for the whole life of the
    ''' object.
    ''' </summary>
    Private _dataParameter As IDbDataParameter
#End Region

#Region "Constructor"
    Public Sub New()
        _dataParameter = New OleDb.OleDbParameter()
    End Sub
#End Region

#Region "Public properties"
    ''' <summary>
    ''' On an OleDbParameter, DbType and OleDbType are linked, so setting DbType here also changes
    ''' the provider type the command sends.
    ''' </summary>
    Public Property DbType() As System.Data.DbType Implements System.Data.IDataParameter.DbType
        Get
            Return _dataParameter.DbType
        End Get
        Set(ByVal value As System.Data.DbType)
            _dataParameter.DbType = value
        End Set
    End Property

    Public Property Direction() As System.Data.ParameterDirection Implements System.Data.IDataParameter.Direction
        Get
            Return _dataParameter.Direction
        End Get
        Set(ByVal value As System.Data.ParameterDirection)
            _dataParameter.Direction = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the inner parameter's flag; no setter exists here, as the interface declares it
    ''' read-only.
    ''' </summary>
    Public ReadOnly Property IsNullable() As Boolean Implements System.Data.IDataParameter.IsNullable
        Get
            Return _dataParameter.IsNullable
        End Get
    End Property

    Public Property ParameterName() As String Implements System.Data.IDataParameter.ParameterName
        Get
            Return _dataParameter.ParameterName
        End Get
        Set(ByVal value As String)
            _dataParameter.ParameterName = value
        End Set
    End Property

    Public Property SourceColumn() As String Implements System.Data.IDataParameter.SourceColumn
        Get
            Return _dataParameter.SourceColumn
        End Get
        Set(ByVal value As String)
            _dataParameter.SourceColumn = value
        End Set
    End Property

    Public Property SourceVersion() As System.Data.DataRowVersion Implements System.Data.IDataParameter.SourceVersion
        Get
            Return _dataParameter.SourceVersion
        End Get
        Set(ByVal value As System.Data.DataRowVersion)
        End Set
    End Property

    Public Property Value() As Object Implements System.Data.IDataParameter.Value
        Get
            Return _dataParameter.Value
        End Get
        Set(ByVal value_ As Object)
            _dataParameter.Value = value_
        End Set
    End Property

    ''' <summary>
    ''' Precision and Scale pass straight to the inner parameter, which applies them to decimal and
    ''' numeric values.
    ''' </summary>
    Public Property Precision() As Byte Implements System.Data.IDbDataParameter.Precision
        Get
            Return _dataParameter.Precision
        End Get
        Set(ByVal value As Byte)
            _dataParameter.Precision = value
        End Set
    End Property

    Public Property Scale() As Byte Implements System.Data.IDbDataParameter.Scale
        Get
            Return _dataParameter.Scale
        End Get
        Set(ByVal value As Byte)
            _dataParameter.Scale = value
        End Set
    End Property

    ''' <summary>
    ''' A size of 0 lets OleDbParameter infer the size from the value; any other number passes
    ''' through unchanged.
    ''' </summary>
    Public Property Size() As Integer Implements System.Data.IDbDataParameter.Size
        Get
            Return _dataParameter.Size
        End Get
        Set(ByVal value As Integer)
            _dataParameter.Size = value
        End Set
    End Property
#End Region

#Region "Public methods"
#End Region

#Region "Protected/internal properties"
#End Region

#Region "Protected/internal methods"
#End Region

#Region "Private properties"
#End Region

#Region "Private methods"
#End Region

End Class
End Namespace
