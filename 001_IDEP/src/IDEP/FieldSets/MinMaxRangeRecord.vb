' Holds one min/max range record for a CN8 goods code: six numeric bounds plus a read-only goods
' description. Rows load and save through fixed column positions 0 to 6. The description has no
' column; its validator derives it from the code. Loading remembers the record's own code. When
' the code is validated, it is checked against a cache of existing ranges, and
' UnitQualifierChanged is raised with the code's unit qualifier from the pick list, or Nothing
' when the code is invalid or not listed.
Imports Validation
Imports System.Windows.Forms
Imports System.Data
Imports IDEP


Namespace IDEP.FieldSets

	Public Class MinMaxRangeRecord : Inherits Validation.InfluenceGroup

		''' <summary>
		''' Raised by the CN8 code validator on every evaluation: the unit qualifier when the code
		''' is valid and found in the pick list, otherwise Nothing.
		''' </summary>
		Public Event UnitQualifierChanged(ByVal qualifier As String)

		Private _cN8Code As EnumField
		Private _minUnitValue As NumberField
		Private _maxUnitValue As NumberField
		Private _minNetMassValue As NumberField
		Private _maxNetMassValue As NumberField
		Private _minUnitNetMass As NumberField
		Private _maxUnitNetMass As NumberField
		Private _goodsDescription As TextField
		''' <summary>
		''' Taken from the context's existing min/max ranges; the code validator rejects a new code
		''' already present here.
		''' </summary>
		Private _keyFieldCache As Caching.Cache
		''' <summary>
		''' Code held when the row was loaded, so an edited record may keep its own key without
		''' failing the duplicate check.
		''' </summary>
		Private _originalKeyFieldValue As String

		Public Sub New(ByVal psiContext As Context.PsiContext)
			MyBase.New("MinMaxRange")
			SetupFields(psiContext)
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' True only when the code is valid but the description is still Nothing; an invalid code
		''' always gives False.
		''' </summary>
		Public ReadOnly Property ChapterNotLoaded() As Boolean
			Get
				If Not _cN8Code.IsValid Then Return False
				Return _goodsDescription.Value Is Nothing
			End Get
		End Property

		Public ReadOnly Property CN8Code() As EnumField
			Get
				Return _cN8Code
			End Get
		End Property

		Public ReadOnly Property MinUnitValue() As NumberField
			Get
				Return _minUnitValue
			End Get
		End Property

		Public ReadOnly Property MaxUnitValue() As NumberField
			Get
				Return _maxUnitValue
			End Get
		End Property

		Public ReadOnly Property MinNetMassValue() As NumberField
			Get
				Return _minNetMassValue
			End Get
		End Property

		Public ReadOnly Property MaxNetMassValue() As NumberField
			Get
				Return _maxNetMassValue
			End Get
		End Property

		Public ReadOnly Property MinUnitNetMass() As NumberField
			Get
				Return _minUnitNetMass
			End Get
		End Property

		Public ReadOnly Property MaxUnitNetMass() As NumberField
			Get
				Return _maxUnitNetMass
			End Get
		End Property

		Public ReadOnly Property GoodsDescription() As TextField
			Get
				Return _goodsDescription
			End Get
		End Property

		''' <summary>
		''' Columns 0 to 6 hold the code and the six bounds in declaration order; the description is
		''' not read from the row.
		''' </summary>
		Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean
			LoadField(_cN8Code, row, 0)
			LoadField(_minUnitValue, row, 1)
			LoadField(_maxUnitValue, row, 2)
			LoadField(_minNetMassValue, row, 3)
			LoadField(_maxNetMassValue, row, 4)
			LoadField(_minUnitNetMass, row, 5)
			LoadField(_maxUnitNetMass, row, 6)
			' Captured after loading so valCn8Code can tell the record's own code from a
			' duplicate. Example: a record loaded with "12345678" may re-enter that code although
			' the cache holds it, while another cached code is marked invalid.
			_originalKeyFieldValue = _cN8Code.Value
			Return True
		End Function

		''' <summary>
		''' Column positions must match OnLoadDataRow.
		''' </summary>
		Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean
			SaveField(_cN8Code, row, 0)
			SaveField(_minUnitValue, row, 1)
			SaveField(_maxUnitValue, row, 2)
			SaveField(_minNetMassValue, row, 3)
			SaveField(_maxNetMassValue, row, 4)
			SaveField(_minUnitNetMass, row, 5)
			SaveField(_maxUnitNetMass, row, 6)
			Return True
		End Function

		Private Sub SetupFields(ByVal pc As IDEP.Context.PsiContext)
			_cN8Code = New EnumField("CN8Code", New valCn8Code(), Me)
			With _cN8Code
				' valCn8Code reads each code's unit qualifier from this same pick list.
				.PickList = Context.OverallContext.LatestYearInfo.CcCN8GoodsCodes
				.NumbersOnly = True
				.Mandatory = True
			End With

			_keyFieldCache = pc.CcMinMaxRanges

			' All six bounds share one maximum length and one decimal count, both looked up for
			' "MinMax" in the latest year's data.
			Dim maxLength As Integer = Context.OverallContext.LatestYearInfo.FieldLength("MinMax")
			Dim decimalDigits As Integer = Context.OverallContext.LatestYearInfo("MinMax")
			_minUnitValue = New NumberField("MinUnitValue", Me)
			With _minUnitValue
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_maxUnitValue = New NumberField("MaxUnitValue", Me)
			With _maxUnitValue
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_minNetMassValue = New NumberField("MinNetMassValue", Me)
			With _minNetMassValue
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_maxNetMassValue = New NumberField("MaxNetMassValue", Me)
			With _maxNetMassValue
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_minUnitNetMass = New NumberField("MinUnitNetMass", Me)
			With _minUnitNetMass
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_maxUnitNetMass = New NumberField("MaxUnitNetMass", Me)
			With _maxUnitNetMass
				.MaxLength = maxLength
				.DecimalDigits = decimalDigits
			End With

			_goodsDescription = New TextField("GoodsDescription", New valGoodsDescription(), Me)
			With _goodsDescription
				.MaxLength = Context.OverallContext.FieldLength("GoodsDescription")
				' Disabled because the value is filled from the code, not typed.
				.Enabled = False
			End With

			AssignInfluenceLists()
		End Sub

		Private Sub AssignInfluenceLists()
			' Registers the description as influenced by the CN8 code field.
			Validation.Utility.AssignInfluenceList(_cN8Code, _
				_goodsDescription _
			)
		End Sub

		Private Sub RaiseUnitQualifierChanged(ByVal qualifier As String)
			RaiseEvent UnitQualifierChanged(qualifier)
		End Sub


#Region " Validators "
		Private Class valCn8Code : Inherits Validation.EnumValidator
			Public Sub New()
			End Sub

			Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
				' Chapter 98 codes go through the utility; only when it returns False does the
				' standard enum evaluation run.
				If Not Utility.HandleChapter98Code(field, Context.OverallContext.LatestYearInfo.CcChapter98Codes) Then MyBase.Evaluate(field)
				With field
					If .IsValid Then
						Dim group As MinMaxRangeRecord = CType(.InfluenceGroup, MinMaxRangeRecord)
						' A code equal to the loaded one skips the duplicate check.
						If .Value <> group._originalKeyFieldValue AndAlso group._keyFieldCache.Contains(.Value) Then
							.IsValid = False
						End If
						' This lookup still runs after the duplicate check fails, so a duplicate
						' code still raises its unit qualifier.
						Dim cn8CodeItem As Caching.CacheItem = group.CN8Code.PickList(.Value)
						If cn8CodeItem Is Nothing Then
							group.RaiseUnitQualifierChanged(Nothing)
						Else
							Dim unitQualifier As String = CType(cn8CodeItem.Obj, IDEP.CacheObjects.Cn8CodeCacheObject).UnitQualifier
							group.RaiseUnitQualifierChanged(unitQualifier)
						End If
					Else
						CType(field.InfluenceGroup, MinMaxRangeRecord).RaiseUnitQualifierChanged(Nothing)
					End If
				End With
			End Sub
		End Class

		Private Class valGoodsDescription : Inherits Validation.TextValidator

			Public Sub New()
			End Sub

			Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
				MyBase.Evaluate(field)
				' HasChanges is saved here and restored at the end, so filling the derived
				' description does not by itself mark the record as changed.
				Dim hadChanges As Boolean = field.InfluenceGroup.HasChanges
				With field
					Dim group As MinMaxRangeRecord = CType(.InfluenceGroup, MinMaxRangeRecord)
					' Cleared first, so a code that is not eight characters long leaves the
					' description empty rather than stale.
					.Value = String.Empty
					If group._cN8Code.Value.Length = 8 Then .Value = CN8.Browser.Description(group._cN8Code.Value, Context.OverallContext.LatestYearInfo.Year, group.ImportInProgress)
				End With
				field.InfluenceGroup.HasChanges = hadChanges
			End Sub
		End Class
#End Region

	End Class

End Namespace
