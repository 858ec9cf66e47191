' Holds a named net-mass factor with its description, unit qualifier and Single-precision factor,
' read from one reader row. As an ICacheObject, it returns three pick values, with the factor
' formatted for the local culture.
Imports Jalvedor.Database
Imports Caching

Namespace IDEP.CacheObjects

    Public Class NetMassFactorCacheObject
        Implements ICacheObject

        Private _factorName As String = ""
        Public ReadOnly Property FactorName() As String
            Get
                Return Me._factorName
            End Get
        End Property

        Private _description As String = ""
        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

        Private _unitQualifier As String
        Public ReadOnly Property UnitQualifier() As String
            Get
                Return Me._unitQualifier
            End Get
        End Property

        Private _factor As Single
        Public ReadOnly Property Factor() As Single
            Get
                Return Me._factor
            End Get
        End Property


        '''<summary>
        '''Generate a new NetMassFactorCacheObject
        '''</summary>
        Public Shared Function CreateNetMassFactorCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New NetMassFactorCacheObject(reader)
        End Function

        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._factorName = .GetString(0)
                Me._description = .GetString(1)
                Me._unitQualifier = .GetString(2)
                ' Column 3 is read with GetFloat into a Single, so the factor keeps about seven
                ' significant digits.
                Me._factor = .GetFloat(3)
            End With
        End Sub

        Public Function GetPickValues() As String() Implements ICacheObject.GetPickValues
            ' The format groups thousands and keeps up to eight decimals, dropping trailing zeros.
            ' In an English culture, 1234.5 becomes "1,234.5" and 2 becomes "2". The separators
            ' come from Culture.Settings.LocalCulture.
            Return New String() {FactorName, Factor.ToString("#,##0.########", Culture.Settings.LocalCulture), Description}
        End Function

    End Class
End Namespace
