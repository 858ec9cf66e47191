Imports IDEP.Types
Imports System.Collections


Namespace IDEP.CacheObjects
    ''' <summary>
    ''' Represents information about a Cn8 code - unit of measurement,
    ''' does it need a net mass figure, what codes can it be redirected
    ''' to and what are the allowed min/max ranges.
    ''' </summary>
    Public Class Cn8CodeCacheObject

#Region " Constructor "
        ''' <summary>
        ''' Kept private so every instance goes through the full constructor.
        ''' </summary>
        Private Sub New()

        End Sub
        ''' <summary>
        ''' The six range figures are passed straight to MinMaxRange in the same min/max order.
        ''' Swapping two arguments would silently swap the limits.
        ''' </summary>
        Public Sub New(ByVal unitQualifier As String, ByVal codeRequiresNetMass As Boolean, ByVal minUnitValue As Decimal, ByVal maxUnitValue As Decimal, ByVal minNetMassValue As Decimal, _
                       ByVal maxNetMassValue As Decimal, ByVal minUnitNetMass As Decimal, ByVal maxUnitNetMass As Decimal, ByVal codeIsChanged As Boolean, ByVal codeIsNew As Boolean)
            Me._unitQualifier = unitQualifier
            Me._codeRequiresNetMass = codeRequiresNetMass
            Me._mmr = New MinMaxRange(minUnitValue, maxUnitValue, minNetMassValue, maxNetMassValue, minUnitNetMass, maxUnitNetMass)
            Me._codeIsChanged = codeIsChanged
            Me._codeIsNew = codeIsNew
        End Sub
#End Region

#Region " Properties "

#Region " Constant Values "
        Private _unitQualifier As String = ""
        ''' <summary>
        ''' The unit of measurement for this Cn8 Code
        ''' </summary>
        Public ReadOnly Property UnitQualifier() As String
            Get
                Return Me._unitQualifier
            End Get
        End Property

        ''' <summary>
        ''' The True default is always replaced by the constructor argument.
        ''' </summary>
        Private _codeRequiresNetMass As Boolean = True
        ''' <summary>
        ''' Does this code need a valid net mass figure when used ?
        ''' </summary>
        Public ReadOnly Property CodeRequiresNetMass() As Boolean
            Get
                Return Me._codeRequiresNetMass
            End Get
        End Property

        Private _mmr As MinMaxRange
        ''' <summary>
        ''' The valid ranges had when using this Cn8 Code
        ''' </summary>
        Public ReadOnly Property MinMaxRange() As MinMaxRange
            Get
                Return Me._mmr
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Not set by the constructor; it stays Nothing until a caller assigns a list.
        ''' </summary>
        Private _transposition As ArrayList
        Public Property Transposition() As ArrayList
            Get
                Return Me._transposition
            End Get
            Set(ByVal value As ArrayList)
                Me._transposition = value
            End Set
        End Property

        Private _codeIsChanged As Boolean
        ''' <summary>
        ''' This specifies whether this CN8Code contains a new value for this session
        ''' </summary>
        Public ReadOnly Property CodeIsChanged() As Boolean
            Get
                Return _codeIsChanged
            End Get
        End Property

        Private _codeIsNew As Boolean
        ''' <summary>
        ''' This tells us whether or not a Cn8Code is new for this session
        ''' </summary>
        Public ReadOnly Property CodeIsNew() As Boolean
            Get
                Return _codeIsNew
            End Get
        End Property

#End Region

    End Class

End Namespace
