' Holds one field of an import layout: its name, its order and its length, all read from a reader
' row. DestinationColumn is the only writable member. The constructor never sets it, so it stays 0
' until a caller assigns it.
Imports Jalvedor.Database
Imports System.Data
Imports ADODB
Imports IDEP.Objects
Imports IDEP.Context
Imports Database
Imports IDEP
Imports FileSystem
Imports EH
Imports System.Globalization

Namespace IDEP.CacheObjects
    Public Class ImportFieldsCacheObject
        Private _fieldName As String = ""
        Public ReadOnly Property FieldName() As String
            Get
                Return Me._fieldName
            End Get
        End Property

        Private _fieldOrder As Short
        Public ReadOnly Property FieldOrder() As Short
            Get
                Return Me._fieldOrder
            End Get
        End Property

        Private _fieldLength As Short
        Public ReadOnly Property FieldLength() As Short
            Get
                Return Me._fieldLength
            End Get
        End Property

        ''' <summary>
        ''' Defaults to 0 and is set only by callers after construction.
        ''' </summary>
        Private _destinationColumn As Integer
        Public Property DestinationColumn() As Integer
            Get
                Return Me._destinationColumn
            End Get
            Set(ByVal value As Integer)
                Me._destinationColumn = value
            End Set
        End Property

        '''<summary>
        '''Generate a new ImportFieldsCacheObject
        '''</summary>
        Public Shared Function CreateImportFieldsCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New ImportFieldsCacheObject(reader)
        End Function

        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._fieldName = .GetString(0)
                ' The order column is read as text and parsed with the invariant culture. "3"
                ' gives 3, while non-numeric text throws FormatException and values outside Int16
                ' range throw OverflowException.
                Me._fieldOrder = Convert.ToInt16(.GetString(1), CultureInfo.InvariantCulture)
                Me._fieldLength = .GetInt16(2)
            End With
        End Sub

    End Class
End Namespace
