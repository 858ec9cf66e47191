Imports IDEP.Context
Imports Validation

Namespace IDEP.FieldSets

    ''' <summary>
    ''' Net-mass conversion factor record keyed by factor name.
    ''' </summary>
    Public Class FactorRecord
        Inherits KeyFieldSet

#Region "Public properties"
        Public ReadOnly Property UnitQualifier As EnumField
            Get
                Return _unitQualifier
            End Get
        End Property

        Public ReadOnly Property Factor As NumberField
            Get
                Return _factor
            End Get
        End Property

        Public ReadOnly Property Description As TextField
            Get
                Return _description
            End Get
        End Property
#End Region

#Region "Public methods"
        Public Sub New(ByVal psiContext As Context.PsiContext)
            ' The base receives the context's CcNetMassFactors source, the name "NetMassFactors"
            ' and the key column "FactorName"; SetupFields runs only after the base constructor
            ' returns, so the three fields are unset until then.
            MyBase.New(psiContext, psiContext.CcNetMassFactors, "NetMassFactors", "FactorName")
            SetupFields()
        End Sub

        ''' <summary>
        ''' Only passes disposal to the base; the three fields are not disposed in this class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub
#End Region

#Region "Class variables"
        ''' <summary>
        ''' Assigned once in SetupFields and exposed only through the read-only properties above.
        ''' </summary>
        Private _unitQualifier As EnumField
        Private _factor As NumberField
        Private _description As TextField
#End Region

#Region "Protected methods"
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
            ' The base row loading runs first and its result is ignored, so this override always
            ' reports success.
            MyBase.OnLoadDataRow(row)
            ' These column indexes must match OnSaveDataRow: 2 is the unit qualifier, 3 the factor
            ' and 4 the description.
            InfluenceGroup.LoadField(_unitQualifier, row, 2)
            InfluenceGroup.LoadField(_factor, row, 3)
            InfluenceGroup.LoadField(_description, row, 4)
            Return True
        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
            ' Mirrors OnLoadDataRow: the base saves first, its result is ignored, and True is
            ' always returned.
            MyBase.OnSaveDataRow(row)
            SaveField(_unitQualifier, row, 2)
            SaveField(_factor, row, 3)
            SaveField(_description, row, 4)
            Return True
        End Function
#End Region

#Region "Private methods"
        ''' <summary>
        ''' The unit qualifier is limited to the CcUnitQualifiers pick list. The factor's digits and
        ''' length come from the latest year info.
        ''' </summary>
        Private Sub SetupFields()
            _unitQualifier = New EnumField("UnitQualifier", Me)
            _unitQualifier.PickList = OverallContext.CcUnitQualifiers
            _unitQualifier.Mandatory = True

            _factor = New NumberField("Factor", Me)
            _factor.Mandatory = True
            ' Both the decimal digits and the maximum length are read from LatestYearInfo once, at
            ' construction, so later changes to the year info do not reach an existing record.
            _factor.DecimalDigits = OverallContext.LatestYearInfo("Factor")
            _factor.MaxLength = OverallContext.LatestYearInfo.FieldLength("Factor")
            ' The description is built by the shared helper and, unlike the other two fields, is
            ' not marked mandatory here.
            _description = Validation.Utility.SetupTextField("Description", Me)
        End Sub
#End Region
    End Class

End Namespace
