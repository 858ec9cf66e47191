' Holds six decimal bounds as an immutable set: unit value, net-mass value, and unit per net mass,
' each with a minimum and a maximum. The values are set once in the constructor and only read
' through properties. Nothing checks that a minimum is not above its maximum.
Namespace IDEP.CacheObjects

    ''' <summary>
    ''' The minimum and maximum figures for valid ranges
    ''' for certain units of measurements at a
    ''' Cn8Code
    ''' </summary>
    Public Class MinMaxRange

#Region " Constructor "
        ''' <summary>
        ''' Arguments come in min/max pairs (unit value, then net-mass value, then unit net mass),
        ''' while the properties are grouped by region. All six share the type Decimal, so passing
        ''' them out of order compiles but silently swaps bounds.
        ''' </summary>
        Public Sub New(ByVal minUnitValue As Decimal, ByVal maxUnitValue As Decimal, ByVal minNetMassValue As Decimal, _
                       ByVal maxNetMassValue As Decimal, ByVal minUnitNetMass As Decimal, ByVal maxUnitNetMass As Decimal)
            Me._minUnitValue = minUnitValue
            Me._maxUnitValue = maxUnitValue
            Me._minNetMassValue = minNetMassValue
            Me._maxNetMassValue = maxNetMassValue
            Me._minUnitNetMass = minUnitNetMass
            Me._maxUnitNetMass = maxUnitNetMass
        End Sub
#End Region

#Region " Minimum Range figures "
        Private _minUnitValue As Decimal
        Public ReadOnly Property MinUnitValue() As Decimal
            Get
                Return Me._minUnitValue
            End Get
        End Property

        Private _minNetMassValue As Decimal
        Public ReadOnly Property MinNetMassValue() As Decimal
            Get
                Return Me._minNetMassValue
            End Get
        End Property

        Private _minUnitNetMass As Decimal
        Public ReadOnly Property MinUnitNetMass() As Decimal
            Get
                Return Me._minUnitNetMass
            End Get
        End Property
#End Region

#Region " Maximum Range figures "
        Private _maxUnitValue As Decimal
        Public ReadOnly Property MaxUnitValue() As Decimal
            Get
                Return Me._maxUnitValue
            End Get
        End Property

        Private _maxNetMassValue As Decimal
        Public ReadOnly Property MaxNetMassValue() As Decimal
            Get
                Return Me._maxNetMassValue
            End Get
        End Property

        Private _maxUnitNetMass As Decimal
        Public ReadOnly Property MaxUnitNetMass() As Decimal
            Get
                Return Me._maxUnitNetMass
            End Get
        End Property

#End Region

    End Class


End Namespace
