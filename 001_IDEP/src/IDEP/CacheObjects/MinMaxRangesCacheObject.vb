' Reads a CN8 code and its six min/max bounds from reader columns 0 to 6 and exposes them
' read-only. The bounds are the same six figures that MinMaxRange holds, but here they sit in
' fields of this class, next to the code they belong to.
Imports Jalvedor.Database
Imports IDEP.Types

Namespace IDEP.CacheObjects

    Public Class MinMaxRangesCacheObject

        Private _cn8Code As String

        Private _minUnitValue As Decimal

        Private _maxUnitValue As Decimal

        Private _minNetMassValue As Decimal

        Private _maxNetMassValue As Decimal

        Private _minUnitNetMass As Decimal

        Private _maxUnitNetMass As Decimal

        Public ReadOnly Property Cn8Code() As String
            Get
                Return Me._cn8Code
            End Get
        End Property

        Public ReadOnly Property MinUnitValue() As Decimal
            Get
                Return Me._minUnitValue
            End Get
        End Property

        Public ReadOnly Property MaxUnitValue() As Decimal
            Get
                Return Me._maxUnitValue
            End Get
        End Property

        Public ReadOnly Property MinNetMassValue() As Decimal
            Get
                Return Me._minNetMassValue
            End Get
        End Property

        Public ReadOnly Property MaxNetMassValue() As Decimal
            Get
                Return Me._maxNetMassValue
            End Get
        End Property

        Public ReadOnly Property MinUnitNetMass() As Decimal
            Get
                Return Me._minUnitNetMass
            End Get
        End Property

        Public ReadOnly Property MaxUnitNetMass() As Decimal
            Get
                Return Me._maxUnitNetMass
            End Get
        End Property

        ''' <summary>
        ''' Factory that returns the new instance typed as Object so callers can build one per
        ''' reader row.
        ''' </summary>
        Public Shared Function CreateMinMaxRangesCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New MinMaxRangesCacheObject(reader)
        End Function

        ''' <summary>
        ''' Columns 1 to 6 must come in min/max pairs (unit value, net-mass value, unit net mass)
        ''' and be readable by GetDecimal. A reordered query swaps bounds without any error.
        ''' </summary>
        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._cn8Code = .GetString(0)
                Me._minUnitValue = .GetDecimal(1)
                Me._maxUnitValue = .GetDecimal(2)
                Me._minNetMassValue = .GetDecimal(3)
                Me._maxNetMassValue = .GetDecimal(4)
                Me._minUnitNetMass = .GetDecimal(5)
                Me._maxUnitNetMass = .GetDecimal(6)
            End With
        End Sub


    End Class
End Namespace
