' Builds the settings form for producing draft output of returns: a From/To range picked from a
' cache of non-archived return headers, disk or paper output, a draft import format, a target path
' and page orientation. SetupFields creates the fields and pick lists, then AssignInfluenceLists
' ties dependent fields to the fields that drive them. The nested validators react to those links:
' valDraftFormat stores the chosen import definition in _currentFormat, and valPathName then reads
' it to fill and check the path. OnLoadDataRow and OnSaveDataRow restore and persist the choices
' through UserSettings under shared keys, and SaveData hands back the chosen format with the final
' path.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text

Imports IDEP.CacheObjects
Imports IDEP.Types

Imports FileSystem
Imports FileSystem.Utility

Imports Jalvedor.Alternative
Imports Jalvedor.Database

Imports Caching
Imports Configuration
Imports Validation

Namespace IDEP.FieldSets.Gui

' <summary>This class defines the fields for a record in a Draft Output grid</summary>
Public Class DraftOutputRecord
Inherits InfluenceGroup

Protected Overloads Overrides Sub Dispose( ByVal disposing as Boolean )
	Try
		' Clear runs inside Try so the base Dispose still runs if clearing the cache throws.
		_returnNumbersCache.Clear()
	Finally
		MyBase.Dispose( disposing )
	End Try
End Sub

#Region "Setup Fields"

' <summary>Give the default value and set up pick list for _from and _to_ fields</summary>
Private Sub SetupFields()
	' Setup a pick list for the from/to fields
	_returnNumbersCache = New Caching.Cache("DraftReturnNumbers")

	' Builds a display column holding the workstation followed by the return number padded to six
	' digits, so 42 shows as the workstation prefix then "000042". Single quotes in the
	' workstation are doubled so it stays one SQL string literal.
	Dim formattedSpecifier as String = String.Format(CultureInfo.InvariantCulture, "'{0}'+FORMAT(ReturnNumber, '000000') AS FormattedNumber", Replace(CStr(Context.OverallContext.Workstation), "'", "''"))
	Dim sql As String = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, {0}, ReturnType, ReturnFlow, ReturnPeriod, IsCorrect, IsApproved, IsSent, SendDate, LineCount FROM ReturnHeaders WHERE IsArchived=0 ORDER BY ReturnNumber", formattedSpecifier)

	Dim pritalorCmd as new PritalorCommand()
	pritalorCmd.Connection = Context.PsiContext.Current.Connection

	' Both range fields share this one cache as their pick list, so it is filled once with every
	' non-archived return in ascending number order.
	CacheManager.FillCache( _returnNumbersCache, sql, pritalorCmd, false, AddressOf CacheObjects.ReturnsCacheObject.DraftReturnFactory )
	_returnNumbersCache.SortingColumn = CacheColumn.Description

	'first return number
	_fromReturn = New EnumField("From", New valFromTo, Me)
	_fromReturn.Mandatory = True
	' Six characters matches the six-digit padding used for the formatted return number.
	_fromReturn.MaxLength = 6
	_fromReturn.PickList = _returnNumbersCache

	'last return number
	_toReturn = New EnumField("To", New valFromTo, Me)
	_toReturn.Mandatory = True
	_toReturn.MaxLength = 6
	_toReturn.PickList = _returnNumbersCache

	' Disk
	_disk = New BooleanField("Disk", Me)
	_disk.Value = False

	' Paper
	_paper = New BooleanField("Paper", Me)
	_paper.Value = True

	' Erroneous Only
	_erroneousOnly = New BooleanField("ErroneousOnly", Me)

	' Aggregate
	Dim year As Integer
	' The Aggregate field is created only if some year between MinYear and MaxYear uses
	' aggregation. Otherwise _aggregate stays Nothing, which is why load, save and any caller of
	' Aggregate must check it for Nothing.
	For year = Context.OverallContext.MinYear To Context.OverallContext.MaxYear
		If Context.OverallContext.YearContext(year).UseAggregation Then
			_aggregate = New BooleanField("Aggregate", Me)
			Exit For
		End If
	Next year

	' DraftFormat
	_draftFormat = New EnumField("DraftFormat", New valDraftFormat, Me)
	_draftFormat.Mandatory = True

	Dim pickList As Cache = New Caching.Cache("ImportDefinitions")

	Dim cachedItem As CacheItem
	Dim importDef As ImportDefinitionCacheObject
	' Only draft-type import definitions go into the format pick list. Each one is keyed by
	' ImportName, with a description built from its file type and delimiter.
	For Each cachedItem In Context.OverallContext.CcImportDefinitions
		importDef = CType(cachedItem.Obj, ImportDefinitionCacheObject)

		'display only draft import definitions
		If importDef.ImportType = ImportType.Draft Then

			Dim description As String = importDef.FileType.ToString()
			' For text files the delimiter picks the suffix: none gives SDF, a tab gives TAB, and
			' anything else gives CSV. For example, a tab-delimited text definition described as
			' "Monthly" shows as "Text (TAB)  -  Monthly".
			If importDef.FileType = FileType.Text Then
				Select Case importDef.Delimiter
				  Case String.Empty
					description &= " (SDF)"
				  Case vbTab
					description &= " (TAB)"
				  Case Else
					description &= " (CSV)"
				End Select
			End If
			If importDef.Description.Length <> 0 Then
				description &= "  -  " & importDef.Description
			End If

			pickList.Add(importDef.ImportName, Formatters.LookupImportName(importDef.ImportName), description)
		End If
	Next cachedItem
	_draftFormat.PickList = pickList

	'if there is only one draft format it is already selected and the field is disabled 
	If pickList.Count = 1 Then
		' With a single format the value is fixed and the field disabled. OnLoadDataRow then skips
		' restoring a saved format, because it only does so while the field is enabled.
		_draftFormat.Value = pickList.GetByIndex(0).Key
		_draftFormat.Enabled = False
	End If


	' Path Name
	_pathName = new TextField( "PathName", new valPathName, Me )
	_pathName.MaxLength = Context.OverallContext.FieldLength( "PathName" )
	_pathName.Mandatory = True

	' Landscape
	_landscape = New BooleanField("Landscape", Me)
	_landscape.Validator = New valOrientation

	' Portrait
	_portrait = New BooleanField("Portrait", Me)
	_portrait.Validator = New valOrientation

	' Unit qualifier
	_showUnitQualifier = New BooleanField("ShowUnitQualifier", Me)
End Sub

' <summary>Setup influence lists</summary>
Private Sub AssignInfluenceLists()
	' Toggling Disk or Paper re-evaluates the path and orientation fields, so their validators can
	' show or hide them. Each end of the range re-checks the other. A format change makes
	' valPathName reload the path from that format.
	AssignInfluenceList( _disk, _pathName, _landscape, _portrait )
	AssignInfluenceList( _paper, _pathName, _landscape, _portrait )
	AssignInfluenceList( _toReturn, _fromReturn )
	AssignInfluenceList( _fromReturn, _toReturn )
	AssignInfluenceList( _draftFormat, _pathName)
End Sub

#End Region

#Region "Validators"

' <summary>Check file path exists</summary>
Private Class valPathName
	Inherits TextValidator
	
	Public Overrides Sub Evaluate( ByVal field as TextField )
		If field Is Nothing Then Return
		Dim record As DraftOutputRecord = CType( field.InfluenceGroup, DraftOutputRecord )
		' The path is hidden and left unchecked unless disk output is chosen and valDraftFormat
		' has resolved a current format.
		If Not record._disk.Value OrElse record._currentFormat Is Nothing Then
			' Hidden
			field.Visible = False
			Return
		End If
		field.Visible = True

		' When the evaluation comes from a DraftFormat change, any typed path is replaced by the
		' new format's stored PathName.
		If field.IsInfluencedBy( record.DraftFormat ) Then field.Value = record.CurrentFormat.PathName

		' Check for empty file name
		field.IsEmpty = field.Value = String.Empty
		If field.IsEmpty Then
			field.IsValid = False
			Return
		End If

		' The extension is changed to match the format's file type only when the path already has
		' one. A path without an extension is checked as it is.
		If Not record.CurrentFormat Is Nothing AndAlso IO.Path.HasExtension( field.Value ) Then
			' Append the correct file extension
			field.Value = ChangeExtension( field.value, record.CurrentFormat.FileType )
		End If

		' Check file path base
		Try
			' GetDirectoryName throws ArgumentException for malformed paths, which is treated as
			' invalid. A bare file name yields an empty directory, which Directory.Exists reports
			' as missing, so it is also invalid.
			Dim pathName As String = IO.Path.GetDirectoryName( field.value )
			field.IsValid = IO.Directory.Exists( pathName )
		Catch ex As ArgumentException
			field.IsValid = False
		End Try
	End Sub
End Class

Private Class valOrientation
	Inherits EnumValidator

	Public Overrides Sub Evaluate( ByVal field as EnumField )
		If field Is Nothing Then Return

		MyBase.Evaluate( field )
		Dim record As DraftOutputRecord = CType( field.InfluenceGroup, DraftOutputRecord )
		' Orientation choices are shown only while paper output is selected.
		field.Visible = record._paper.Value
	End Sub
End Class

Private Class valDraftFormat
	Inherits EnumValidator

	Public Overrides Sub Evaluate( ByVal field as EnumField )
		If field Is Nothing Then Return

		MyBase.Evaluate( field )
		Dim record As DraftOutputRecord = CType( field.InfluenceGroup, DraftOutputRecord )
		' Only a valid format is looked up in CcImportDefinitions. Any other case clears
		' _currentFormat, which hides the path field and leaves SaveData nothing to clone.
		If field.IsValid Then
			' Ensure cache item exists
			Dim cachedItem As CacheItem = Context.OverallContext.CcImportDefinitions.Item( field.Value )
			If cachedItem Is Nothing Then
				record._currentFormat = Nothing
			Else
				record._currentFormat = CType( cachedItem.Obj, ImportDefinitionCacheObject )
			End If
		Else
			record._currentFormat = Nothing
		End If
	End Sub
End Class

' <summary>Check return numbers are within chronological range</summary>
Private Class valFromTo
	Inherits EnumValidator

	Public Overrides Sub Evaluate( ByVal field as EnumField )
		If field Is Nothing Then Return

		MyBase.Evaluate( field )
		Dim record As DraftOutputRecord = CType( field.InfluenceGroup, DraftOutputRecord )
		If field.IsValid Then
			If field.Name = "From" Then
				' The ends are compared as decimals, and only when the other end has a value. For
				' example, From 120 with To 100 marks From invalid; with To empty, From is not
				' range-checked.
				If record._toReturn.Value.Length <> 0 AndAlso ToDecimal(field.value) > ToDecimal(record._toReturn.Value) Then field.IsValid = False
			Else
				If record._fromReturn.Value.Length <> 0 AndAlso ToDecimal(field.value) < ToDecimal(record._fromReturn.Value) Then field.IsValid = False
			End If
		End If
	End Sub
End Class

#End Region

	Dim _fromReturn As EnumField
	Dim _toReturn As EnumField
	Dim _disk As BooleanField
	Dim _paper As BooleanField
	Dim _erroneousOnly As BooleanField
	Dim _aggregate As BooleanField
	Dim _draftFormat As EnumField
	Dim _pathName As TextField
	Dim _showUnitQualifier As BooleanField
    Dim _landscape As BooleanField
    Dim _portrait As BooleanField

	Dim _currentFormat As ImportDefinitionCacheObject

	Dim _returnNumbersCache As Cache

	''' <summary>
	''' Field values persist under the "DraftOutput" settings name. OnLoadDataRow and OnSaveDataRow
	''' must use matching key strings, including "Orientiation", or saved values are not found.
	''' </summary>
	Dim _settings As UserSettings = new UserSettings("DraftOutput", True, False)

#Region "Accessors"
	Public ReadOnly Property FromReturn() As EnumField 
		Get
			Return _fromReturn
		End Get
	End Property

	Public ReadOnly Property ToReturn() As EnumField 
		Get
			Return _toReturn
		End Get
	End Property

	Public ReadOnly Property Disk() As BooleanField 
		Get
			Return _disk
		End Get
	End Property

	Public ReadOnly Property Paper() As BooleanField 
		Get
			Return _paper
		End Get
	End Property

	Public ReadOnly Property Portrait() As BooleanField
		Get
			Return _portrait
		End Get
	End Property

	Public ReadOnly Property Landscape() As BooleanField
		Get
			Return _landscape
		End Get
	End Property

	Public ReadOnly Property ErroneousOnly() As BooleanField 
		Get
			Return _erroneousOnly
		End Get
	End Property

	Public ReadOnly Property Aggregate() As BooleanField 
		Get
			Return _aggregate
		End Get
	End Property

	Public ReadOnly Property DraftFormat() As EnumField 
		Get
			Return _draftFormat
		End Get
	End Property

	Public ReadOnly Property PathName() As TextField 
		Get
			Return _pathName
		End Get
	End Property

	Public ReadOnly Property CurrentFormat() As ImportDefinitionCacheObject
		Get
			Return _currentFormat
		End Get
	End Property

    Public ReadOnly Property ShowUnitQualifier() As BooleanField
        Get
            Return _showUnitQualifier
        End Get
    End Property
#End Region

#Region "Overrides"

	Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean

		' Just use the data on initialisaation
		If _draftFormat.Enabled Then
			' A saved format is applied only if it is still in the pick list, so a removed import
			' definition falls back to no selection.
			Dim format As String = _settings.GetString("Format", String.Empty)
			If _draftFormat.PickList.Contains(format) Then _draftFormat.Value = format
		End If
		_disk.Value = _settings.GetBoolean("Disk", _disk.Value)
		_paper.Value = _settings.GetBoolean("Paper", _paper.Value)
		If Not _aggregate Is Nothing Then
			_aggregate.Value = _settings.GetBoolean("Aggregate")
		End If
		_erroneousOnly.Value = _settings.GetBoolean("ErroneousOnly")
		_pathName.Value = _settings.GetString("PathName")
		_showUnitQualifier.Value = _settings.GetBoolean(_showUnitQualifier.Name, True)
		' Orientation is stored as one string. Anything other than "Landscape", including a
		' missing value, gives portrait.
		Dim orientation As String = _settings.GetString("Orientiation", "Portrait")
		If "Landscape".Equals(orientation) Then
			_landscape.Value = True
			_portrait.Value = False
		Else
			_landscape.Value = False
			_portrait.Value = True
		End If

		' For member state SE, landscape is forced after the saved orientation is applied, so the
		' saved choice is overridden on every load.
		If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
			_landscape.Value = True
			_portrait.Value = False
		End If

		Return True
	End Function

	Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean

		_settings.Save("Format", _draftFormat.Value)
		_settings.Save("Disk", _disk.Value)
		_settings.Save("Paper", _paper.Value)
		If Not _aggregate Is Nothing Then
			_settings.Save("Aggregate", _aggregate.Value)
		End If
		_settings.Save("ErroneousOnly", _erroneousOnly.Value)
		_settings.Save("PathName", _pathName.Value)
		_settings.Save(_showUnitQualifier.Name, _showUnitQualifier.Value)
		If _landscape.Value Then
			_settings.Save("Orientiation", "Landscape")
		Else
			_settings.Save("Orientiation", "Portrait")
		End If

		Return True
	End Function
#End Region

	' <gist>
	' Set filename extension according to import definition's file type.
	' </gist>
	Public Function SaveData() As ImportDefinitionCacheObject
		' _currentFormat must be set by a valid draft format before this is called. The path is
		' written to the object returned by Clone(), not to _currentFormat itself.
		Dim importDef As ImportDefinitionCacheObject = CType( _currentFormat.Clone(), ImportDefinitionCacheObject )

		importDef.PathName = ChangeExtension( _pathName.Value, _currentFormat.FileType )
		Return importDef
	End Function

	' <summary>Initialise the object</summary>
	' <remarks><param>rangeFrom</param> and <param>rangeTo</param> are 0 when only a single return is selected</remarks>
	Public Sub New(rangeFrom As Integer, rangeTo As Integer)
		MyBase.New( "OfficialOutput" )

		SetupFields()
		AssignInfluenceLists()

		' A zero sum means a single return was chosen, so the range stays empty. For example, (0,
		' 0) leaves From and To blank, while (5, 9) fills them with "5" and "9".
		If (rangeFrom + rangeTo) > 0 Then
			_fromReturn.Value = rangeFrom.ToString(CultureInfo.InvariantCulture)
			_toReturn.Value = rangeTo.ToString(CultureInfo.InvariantCulture)
		End If
	End Sub

End Class

End Namespace
