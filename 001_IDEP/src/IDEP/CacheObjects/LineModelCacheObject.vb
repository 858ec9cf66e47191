' Represents one saved line model as five strings read from reader columns 0 to 4 and exposed
' read-only. As an ICacheObject, it returns the same five values as its pick values, in the same
' order as the columns.
Imports Jalvedor.Database
Imports Caching


Namespace IDEP.CacheObjects

    Public Class LineModelCacheObject
        Implements ICacheObject

#Region " Constructors / factory methods "
        Public Shared Function CreateLineModelCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New LineModelCacheObject(reader)
        End Function


        ''' <summary>
        ''' Ordinals 0 to 4 must match the query's column order: model name, declarant reference,
        ''' CN8 code, partner country, description.
        ''' </summary>
        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._modelName = .GetString(0)
                Me._declarantReference = .GetString(1)
                Me._cN8Code = .GetString(2)
                Me._partnerCountry = .GetString(3)
                Me._description = .GetString(4)
            End With
        End Sub
#End Region

#Region " Properties "
        Private _modelName As String
        Public ReadOnly Property ModelName() As String
            Get
                Return Me._modelName
            End Get
        End Property

        Private _declarantReference As String
        Public ReadOnly Property DeclarantReference() As String
            Get
                Return Me._declarantReference
            End Get
        End Property

        Private _cN8Code As String
        Public ReadOnly Property CN8Code() As String
            Get
                Return Me._cN8Code
            End Get
        End Property

        Private _partnerCountry As String
        Public ReadOnly Property PartnerCountry() As String
            Get
                Return Me._partnerCountry
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

#End Region

#Region " Interface ICacheObject "
        ''' <summary>
        ''' Reads the fields directly and returns them in column order, so index 2 is always the CN8
        ''' code.
        ''' </summary>
        Public Function GetPickValues() As String() Implements ICacheObject.GetPickValues
            Return New String() {Me._modelName, Me._declarantReference, Me._cN8Code, Me._partnerCountry, Me._description}
        End Function
#End Region

    End Class
End Namespace
