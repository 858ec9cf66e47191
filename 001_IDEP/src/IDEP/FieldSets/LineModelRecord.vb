' Edits a line model made of a return flow, a model name and a description, and owns a nested
' LineRecord built for a HeaderContext. ActivateFlow is the central step. It writes the flow to
' the header context and derives the return category. It then rebuilds the LineRecord, reloads it
' from the last loaded row and raises FieldSetChanged. Validating the model name triggers
' ActivateFlow once the name is accepted, and the name is checked for uniqueness in the loaded
' row's table under a key of flag, flow and name. Loading and saving map name, flow and
' description to columns 2, 1 and 30, then pass the row on to the LineRecord when one exists.
Imports System.Globalization
Imports IDEP.Context.PsiContext
Imports IDEP.Types
Imports Validation
Imports IDEP.Context

Namespace IDEP.FieldSets


Public Class LineModelRecord : Inherits InfluenceGroup

	#Region " Declarations "
	
	Private _headerContext							As HeaderContext
	Private _psiContext								As PsiContext
	Private	_modelName								As TextField
	Private	_modelFlow								As EnumField
	Private	_modelDescription						As TextField
	Private _row 									As DataRow
	Private	_originalModelName						As String
	Private _lineRecord								As LineRecord
	
	Public Event FieldSetChanged As EventHandler
	
	#End Region

	#Region " Constructors "
	
	''' <summary>
	''' No header context is passed here, so CreateFields builds a default one before ActivateFlow
	''' reads it. _lineRecord is still Nothing, so ActivateFlow always takes its rebuild path.
	''' </summary>
	Public Sub New(ByVal psiContext As PsiContext, ByVal flow As ReturnFlow)
		
		MyBase.New("LineModelRecord")
		_psiContext = psiContext
		CreateFields()
		' Registers the model name in the flow field's influence list, tying name validation to
		' the flow.
		Validation.Utility.AssignInfluenceList(_modelFlow, New AnyField() {_modelName})
		ActivateFlow(flow)
	End Sub
	
	Public Sub New(ByVal headerContext As HeaderContext, ByVal psiContext As PsiContext)
		
		MyBase.New("LineModelRecord")
		_psiContext = psiContext
		_headerContext = headerContext
		CreateFields()
		Validation.Utility.AssignInfluenceList(_modelFlow, New AnyField() {_modelName})
		ActivateFlow(_headerContext.ReturnFlow)
	End Sub
	
	''' <summary>
	''' With no header context this uses PsiContext.Current, and CreateFields builds a default
	''' header. The flow field is prefilled only from a supplied header. The LineRecord is built
	''' directly rather than through ActivateFlow, so no category is derived and FieldSetChanged is
	''' not raised.
	''' </summary>
	Public Sub New(ByVal hc As HeaderContext, ByVal safeMode As Boolean)
		MyBase.New("LineModelRecord")
		If hc Is Nothing Then
			_psiContext = PsiContext.Current
		Else
			_psiContext = hc.PsiContext
			_headerContext = hc
		End If
		
		CreateFields()
		If _headerContext IsNot Nothing Then _modelFlow.Value = TypeConverter.ToString(_headerContext.ReturnFlow)
		Validation.Utility.AssignInfluenceList(_modelFlow, New AnyField() {_modelName})
		_lineRecord = New LineRecord(_headerContext, _psiContext, True)
		_lineRecord.ConsultOnly = ConsultOnly
		
		_lineRecord.EvaluateAll()
	End Sub
	
	#End Region

	#Region " Destructors "
	
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' The Finally block makes sure base disposal runs even if disposing the LineRecord throws.
		Try
			If disposing Then
				If _lineRecord IsNot Nothing Then
					_lineRecord.Dispose()
					_lineRecord = Nothing
				End If
				_headerContext = Nothing
				_psiContext = Nothing
				_row = Nothing
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub
	
	#End Region

	#Region " Event Handlers "
	
	Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
		
		If row Is Nothing Then Return False
		' The row is kept so ActivateFlow can reload a rebuilt LineRecord and valModelName can
		' search its table for duplicates.
		_row = row
		' model aka returnName ...
		LoadField(_modelName, row, 2)
		' valModelName uses this value to accept an unchanged name without a table lookup.
		_originalModelName = _modelName.Value
		LoadField(_modelFlow, row, 1)
		LoadField(_modelDescription, row, 30)
		If _lineRecord Is Nothing Then Return True
		Return _lineRecord.LoadDataRow(row)
	End Function
	
	Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
		
		If row Is Nothing Then Return False
		SaveField(_modelName, row, 2)
		SaveField(_modelFlow, row, 1)
		SaveField(_modelDescription, row, 30)
		If _lineRecord Is Nothing Then Return True
		Return _lineRecord.SaveDataRow(row)
	End Function
	
	#End Region

	#Region " Properties "
	
	Public ReadOnly Property LineRecord() As LineRecord
		Get
			Return _lineRecord
		End Get
	End Property
	
	Public ReadOnly Property ModelName() As TextField
		Get
			Return _modelName
		End Get
	End Property
	
	Public ReadOnly Property ModelFlow() As EnumField
		Get
			Return _modelFlow
		End Get
	End Property
	
	Public ReadOnly Property ModelDescription() As TextField
		Get
			Return _modelDescription
		End Get
	End Property
	
	#End Region

	#Region " Privates "
	
	Private Sub ActivateFlow(ByVal flow As ReturnFlow)
		' Fast path: when the flow is unchanged and a record exists, nothing is rebuilt. In
		' consult-only mode the record is only switched to consult-only and re-evaluated with
		' True.
		If _headerContext.ReturnFlow = flow AndAlso _lineRecord IsNot Nothing Then
			If Me.ConsultOnly Then
				_lineRecord.ConsultOnly = True
				_lineRecord.EvaluateAll(True)
			End If
			Exit Sub
		Else
			_headerContext.ReturnFlow = flow
		End If
		' Category rule: Arrival takes CategoryArrival. Dispatch becomes Combined when both ETS
		' and VIES are enabled, else CategoryDispatch. Any other flow gives Unknown.
		If _headerContext.ReturnFlow = ReturnFlow.Arrival Then
			_headerContext.ReturnCategory = _psiContext.CategoryArrival
		ElseIf _headerContext.ReturnFlow = ReturnFlow.Dispatch Then
			If OverallContext.EtsEnabled AndAlso _psiContext.ViesEnabled Then
				_headerContext.ReturnCategory = ReturnCategory.Combined
			Else
				_headerContext.ReturnCategory = _psiContext.CategoryDispatch
			End If
		Else
			_headerContext.ReturnCategory = ReturnCategory.Unknown
		End If
		
		' The old record is disposed before it is replaced. The new one is reloaded from _row so
		' loaded data survives a flow change. The event fires before EvaluateAll, so listeners can
		' rebind before evaluation runs.
		If _lineRecord IsNot Nothing Then _lineRecord.Dispose()
		_lineRecord = New LineRecord(_headerContext, _psiContext, True)
		_lineRecord.ConsultOnly = Me.ConsultOnly
		If _row IsNot Nothing Then _lineRecord.LoadDataRow(_row)
		RaiseEvent FieldSetChanged(Me, EventArgs.Empty)
		_lineRecord.EvaluateAll()
	End Sub
	
	#Region " Setup Fields "
	
	Private Sub CreateFields()
		_modelFlow = New EnumField("ReturnFlow", New valReturnFlow, Me)
		_modelFlow.PickList = OverallContext.LatestYearInfo.CcReturnFlow
		_modelFlow.Mandatory = True
		
		_modelName = New TextField("ModelName", New valModelName, Me)
		_modelName.MaxLength = 20
		_modelName.Mandatory = True
		
		_modelDescription = New TextField("Description", Me)
		_modelDescription.MaxLength = 50
		
		' A default header values amounts in euro for EMU countries and sets the period to MaxYear
		' followed by "01". It uses the Change return type only when the latest year's return-type
		' list offers it.
		If _headerContext Is Nothing Then
			_headerContext = New HeaderContext(_psiContext)
			_headerContext.ValuesInEuro = OverallContext.IsEmuCountry
			_headerContext.ReturnPeriod = OverallContext.MaxYear & "01"
			
			If OverallContext.LatestYearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Change)) Then
				_headerContext.ReturnType = ReturnType.Change
			Else
				_headerContext.ReturnType = ReturnType.Normal
			End If
		End If
	End Sub
	
	#End Region
	
	#End Region

	#Region " Privates "
	
	#Region " Validators "
	
	Private Class valReturnFlow : Inherits EnumValidator
		Public Overrides Sub Evaluate(ByVal field As EnumField)
			With field
				' Outside consult-only mode, an empty flow is forced when one category is Null:
				' "D" if the arrival category is Null, "A" if the dispatch category is Null, and
				' the field is then disabled. Base evaluation runs afterwards so the filled value
				' is checked too.
				If Not CType(.InfluenceGroup, LineModelRecord).ConsultOnly AndAlso .Value = String.Empty Then
					If PsiContext.Current.CategoryArrival = ReturnCategory.Null Then
						.Value = "D"
						.Enabled = False
					ElseIf PsiContext.Current.CategoryDispatch = ReturnCategory.Null Then
						.Value = "A"
						.Enabled = False
					End If
				End If
			End With
			MyBase.Evaluate(field)
		End Sub
	End Class
	
	Private Class valModelName : Inherits TextValidator
		Public Overrides Sub Evaluate(ByVal field As TextField)
			With field
				Dim model As LineModelRecord = CType(.InfluenceGroup, LineModelRecord)
				If .Value = String.Empty Then
					' mandatory is handled by text field definition
					.IsEmpty = True
					.IsValid = False
					
				Else
					.IsEmpty = False
					' The name is checked against existing models only once the flow is valid;
					' with an invalid flow any non-empty name is accepted.
					If model.ModelFlow.IsValid Then 
						' With no loaded row there is no table to search, so the name is accepted
						' and the flow activated.
						If model._row Is Nothing Then 
							model.ActivateFlow(TypeConverter.ToFlow(model.ModelFlow.Value))
							.IsValid = True
						ElseIf String.Compare(.Value, model._originalModelName, True, CultureInfo.InvariantCulture) = 0 Then 
							.IsValid = True
							model.ActivateFlow(TypeConverter.ToFlow(model.ModelFlow.Value))
						ElseIf model._row.Table.Rows.Find(New Object() {True, model.ModelFlow.Value, .Value}) Is Nothing And _
							model._row.Table.Rows.Find(New Object() {False, model.ModelFlow.Value, .Value}) Is Nothing Then 
							' Reached when the table's key lookup finds no row for this flow and
							' name with either True or False in the first key column.
							.IsValid = True
							model.ActivateFlow(TypeConverter.ToFlow(model.ModelFlow.Value))
						Else 
							' The name is already used under this flow, so it is rejected and no
							' flow activation happens.
							.IsValid = False
						End If
					Else
						.IsValid = True
					End If
				End If
			End With
		End Sub
	End Class
	#End Region
	
	#End Region

End Class

End Namespace
