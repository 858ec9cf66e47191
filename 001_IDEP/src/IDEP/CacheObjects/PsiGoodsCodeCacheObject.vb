' Maps a PSI goods code to its CN8 code, additional code, factor name and description, all read as
' strings from reader columns 0 to 4. As an ICacheObject, it returns only the goods code, CN8 code
' and description as pick values.
Imports Jalvedor.Database
Imports Caching


Namespace IDEP.CacheObjects

    Public Class PsiGoodsCodeCacheObject
        Implements ICacheObject

        Private _psiGoodsCode As String = ""
        Public ReadOnly Property PsiGoodsCode() As String
            Get
                Return Me._psiGoodsCode
            End Get
        End Property

        Private _cN8Code As String = ""
        Public ReadOnly Property CN8Code() As String
            Get
                Return Me._cN8Code
            End Get
        End Property

        Private _additionalCode As String
        Public ReadOnly Property AdditionalCode() As String
            Get
                Return Me._additionalCode
            End Get
        End Property

        Private _factorName As String
        Public ReadOnly Property FactorName() As String
            Get
                Return Me._factorName
            End Get
        End Property

        Private _goodsDescription As String
        Public ReadOnly Property GoodsDescription() As String
            Get
                Return Me._goodsDescription
            End Get
        End Property

        '''<summary>
        '''Generate a new PsiGoodsCodeCacheObject
        '''</summary>
        Public Shared Function CreatePsiGoodsCodeCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New PsiGoodsCodeCacheObject(reader)
        End Function

        ''' <summary>
        ''' Ordinals 0 to 4 must follow the query's column order. Every column is read with
        ''' GetString.
        ''' </summary>
        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._psiGoodsCode = .GetString(0)
                Me._cN8Code = .GetString(1)
                Me._additionalCode = .GetString(2)
                Me._factorName = .GetString(3)
                Me._goodsDescription = .GetString(4)
            End With
        End Sub

        ''' <summary>
        ''' AdditionalCode and FactorName are left out, so the pick list has three entries: goods
        ''' code, CN8 code, description.
        ''' </summary>
        Public Function GetPickValues() As String() Implements ICacheObject.GetPickValues
            Return New String() {PsiGoodsCode, CN8Code, GoodsDescription}
        End Function

    End Class
End Namespace
