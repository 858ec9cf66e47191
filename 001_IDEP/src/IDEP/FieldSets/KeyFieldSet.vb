' Holds one mandatory key field of up to 20 characters, loads and saves it through a DataRow, and
' checks it against a cache of keys already in use. OnLoadDataRow records the value as first
' loaded. KeyFieldValidator uses that value to accept an unchanged key without a cache lookup. The
' validator reads and writes the owning set's IsDuplicate and DuplicateToReplace flags, so callers
' read the duplicate outcome from the set after evaluation. Rows come in two layouts: with a
' leading IsValid column the key sits in column 1, otherwise in column 0.
Imports System.Globalization
Imports IDEP.Types
Imports IDEP.Context.PsiContext
Imports IDEP.Context
Imports Caching
Imports Validation

Namespace IDEP.FieldSets

Public Class KeyFieldSet : Inherits InfluenceGroup

	#Region " Declarations "
	
	Private _keyField										As TextField
	Private	_psiContext										As PsiContext
	Private _keyFieldCache									As Cache
	Private _originalKeyFieldValue							As String
	Private _replaceCorrectDuplicates						As Boolean
	Private _duplicateToReplace								As Boolean
	Private _isDuplicate									As Boolean
	
	#End Region

	#Region " Properties "
	
	Public ReadOnly Property KeyField() As TextField
		Get
			Return _keyField
		End Get
	End Property
	
	Public ReadOnly Property OriginalKeyFieldValue() As String
		Get
			Return _originalKeyFieldValue
		End Get
	End Property
	
	Public ReadOnly Property PsiContext() As PsiContext
		Get
			Return _psiContext
		End Get
	End Property
	
	Public ReadOnly Property KeyFieldCache() As Cache
		Get
			Return _keyFieldCache
		End Get
	End Property
	
	Public Property IsDuplicate() As Boolean
		Get
			Return _isDuplicate
		End Get
		Set(ByVal Value As Boolean)
			_isDuplicate = Value
		End Set
	End Property
	
	Public Property DuplicateToReplace() As Boolean
		Get
			Return _duplicateToReplace
		End Get
		Set(ByVal Value As Boolean)
			_duplicateToReplace = Value
		End Set
	End Property
	
	Public Property ReplaceCorrectDuplicates() As Boolean
		Get
			Return _replaceCorrectDuplicates
		End Get
		Set(ByVal Value As Boolean)
			_replaceCorrectDuplicates = Value
		End Set
	End Property
	
	#End Region

	#Region " Constructors "
	
	Public Sub New(ByVal psiContext As PsiContext, ByVal keyFieldCache As Cache, ByVal recordName As String, ByVal keyFieldName As String)
		
		MyBase.New(recordName)
		
		_keyFieldCache = keyFieldCache
		_psiContext = psiContext
		
		SetupFields(keyFieldName)
	End Sub
	
	#End Region

	#Region " Destructors "
	
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		
		MyBase.Dispose(disposing)
		
		_keyFieldCache = Nothing
		_psiContext = Nothing
	End Sub
	
	#End Region

	#Region " Event Handlers "
	
	Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
		
		' A first column named after KeyFields.IsValid means the row holds a validity flag in
		' column 0 and the key in column 1.
		If row.Table.Columns(0).ColumnName = [Enum].GetName(GetType(Common.FieldMaps.KeyFields), Common.FieldMaps.KeyFields.IsValid) Then
			
			LoadField(_keyField, row, 1)
			' A null or false flag leaves the original value empty, so a key loaded as invalid is
			' not treated as unchanged and is checked against the cache like a new one.
			If row(0) Is Nothing OrElse row(0) Is System.Convert.DBNull Then
				_originalKeyFieldValue = String.Empty
			ElseIf CBool(row(0)) Then
				_originalKeyFieldValue = _keyField.Value
			Else
				_originalKeyFieldValue = String.Empty
			End If
			
		Else
			
			LoadField(_keyField, row, 0)
			_originalKeyFieldValue = _keyField.Value
			
		End If
		
		Return True
	End Function
	
	Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
		
		Dim itemArray As Object() = row.ItemArray
		
		' Writes back in the same layout used when loading, and with the flag layout stores the
		' set's current IsValid beside the key.
		If row.Table.Columns(0).ColumnName = [Enum].GetName(GetType(Common.FieldMaps.KeyFields), Common.FieldMaps.KeyFields.IsValid) Then
			itemArray.SetValue(IsValid, 0)
			itemArray.SetValue(_keyField.Value, 1)
		Else
			itemArray.SetValue(_keyField.Value, 0)
		End If
		
		' ItemArray hands out a copy, so assigning the edited array back is what puts the values
		' into the row.
		row.ItemArray = itemArray
		Return True
	End Function
	
	#End Region

	#Region " Privates "
	
	Private Sub SetupFields(ByVal keyFieldName As String)
		
		' The field is created with Me as its owner because the validator casts the field's
		' InfluenceGroup to KeyFieldSet.
		_keyField = New TextField(keyFieldName, New KeyFieldValidator, Me)
		_keyField.Mandatory = True
		_keyField.MaxLength = 20
	End Sub
	
	#End Region

End Class

#Region " Validator "

Public Class KeyFieldValidator : Inherits TextValidator
	
	Public Overrides Sub Evaluate(ByVal [field] As TextField)
		
		MyBase.Evaluate([field])
		ValidateKeyField([field])
	End Sub
	
	''' <summary>
	''' Runs after the base text checks and only goes further when they passed. IsDuplicate is reset
	''' on every call, but DuplicateToReplace is only ever set here, never cleared. The comparison
	''' ignores case under the invariant culture, so "abc" matches an original "ABC" and skips the
	''' cache lookup.
	''' </summary>
	Public Shared Sub ValidateKeyField(ByVal [field] As TextField)
		
		With [field]
			Dim ownerSet As KeyFieldSet = CType(.InfluenceGroup, KeyFieldSet)
			' for initialisation
			ownerSet.IsDuplicate = False
			
			If .IsValid Then
				If String.Compare([field].Value, ownerSet.OriginalKeyFieldValue, True, CultureInfo.InvariantCulture) = 0 Then
					' same as previous key field
					
				ElseIf ownerSet.KeyFieldCache.Contains(.Value) Then
					' duplicate
					ownerSet.IsDuplicate = True
					
					' With ReplaceCorrectDuplicates on, a cached key stays valid and is flagged
					' for replacement; otherwise it fails validation.
					If ownerSet.ReplaceCorrectDuplicates Then
						' replace duplicates that are either deleted or added with corresponding add or delete
						.IsValid = True
						ownerSet.DuplicateToReplace = True
					Else
						.IsValid = False
					End If
				End If
			End If
		End With
	End Sub
	
End Class

#End Region

End Namespace
