' Builds the form for copying a range of lines from a return that may belong to another declarant.
' PsiId picks the declarant from CcDeclarants. valReturnNumber then connects to that declarant's
' data and refills the return-number cache with its non-archived returns that have lines and are
' not of the Delete type. valFromTo in turn defaults the line range to 1 through the chosen
' return's LineCount and keeps From no greater than To. The influence lists run this chain in
' order: declarant, then return, then lines. The declarant passed to the constructor becomes the
' default when the row loads.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization

Imports IDEP.CacheObjects
Imports IDEP.Types

Imports Microsoft.VisualBasic.FileSystem

Imports Jalvedor.Database

Imports Caching
Imports Configuration
Imports EH
Imports Localisation
Imports Validation

Namespace IDEP.FieldSets.Gui

Public Class LineCopyRecord
Inherits InfluenceGroup

Protected Overloads Overrides Sub Dispose( ByVal disposing as Boolean )
	MyBase.Dispose( disposing )
End Sub

#Region "Setup Fields"

Private Sub SetupFields()
	' Each declarant is keyed by its identifier, with FormatPsi of that key as the pick-list
	' description.
	Dim pickList As Cache = New Caching.Cache("DeclarantsToCopy")
	Dim cItem As CacheItem
	For Each cItem In Context.OverallContext.CcDeclarants
		pickList.Add( cItem.Key, cItem.Description, Formatters.FormatPsi( cItem.Key ) )
	Next cItem

	_psiId = New EnumField("PsiId", Me)
	_psiId.Mandatory = True
	_psiId.PickList = pickList

	' Setup a pick list for the return numbers
	_returnNumbersCache = New Caching.Cache("CopyReturnNumbers")

	'first return number
	_returnNumber = New EnumField("ReturnNumber", New valReturnNumber, Me)
	_returnNumber.Mandatory = True
	_returnNumber.PickList = _returnNumbersCache
	_returnNumber.MaxLength = 6

	_fromLine = New NumberField("FromLine", New valFromTo, Me)
	_fromLine.Mandatory = True
	_fromLine.MaxLength = 6

	_toLine = New NumberField("ToLine", New valFromTo, Me)
	_toLine.Mandatory = True
	_toLine.MaxLength = 6
End Sub

' <summary>Setup influence lists</summary>
Private Sub AssignInfluenceLists()
	' A declarant change re-evaluates the return and both line fields. A return change resets both
	' line fields. The two line fields re-check each other.
	AssignInfluenceList( _psiId, _returnNumber, _fromLine, _toLine )
	AssignInfluenceList( _returnNumber, _fromLine, _toLine )
	AssignInfluenceList( _toLine, _fromLine )
	AssignInfluenceList( _fromLine, _toLine )
End Sub

#End Region

#Region "Validators"

' <summary>Check line numbers are within chronological range</summary>
Private Class valFromTo
	Inherits NumberValidator
	
	Public Overrides Sub Evaluate( ByVal field as NumberField )
		If field Is Nothing Then Return

		Dim record As LineCopyRecord = CType( field.InfluenceGroup, LineCopyRecord )
		If record._returnNumber.IsValid Then
			field.Visible = True

			' On a return change, From resets to 1 and To to the return's LineCount. For example,
			' a return with 25 lines gives 1 to 25. If the return is not in the cache, To keeps
			' its old value.
			If field.IsInfluencedBy( record.ReturnNumber ) Then
				If field.Name = "FromLine" Then
					field.Value = 1
				Else
					Dim cachedItem As CacheItem = record._returnNumbersCache.Item(record._returnNumber.Value)
					If Not cachedItem Is Nothing Then
						Dim returnObject As ReturnsCacheObject = CType(cachedItem.Obj, ReturnsCacheObject)
						record._lineCount = returnObject.LineCount
						field.Value = record._lineCount
					End If
				End If
			End If

			MyBase.Evaluate( field )

			If field.Name = "FromLine" Then
				' The range is checked only against a positive opposite end, so a zero or empty
				' bound on the other side is not compared.
				If record._toLine.Value > 0 AndAlso field.Value > record._toLine.Value Then field.IsValid = False
			Else
				If record._fromLine.Value > 0 AndAlso field.Value < record._fromLine.Value Then field.IsValid = False
			End If

		Else
			' Hidden
			field.Visible = False
			Return
		End If
	End Sub
End Class

' <summary>Check return number is within returns table</summary>
Private Class valReturnNumber
	Inherits EnumValidator
	
	Public Overrides Sub Evaluate( ByVal field as EnumField )
		If field Is Nothing Then Return

		' Ensure field is valid
		Dim record As LineCopyRecord = CType( field.InfluenceGroup, LineCopyRecord )
		If record._psiId.IsValid Then
			field.Visible = True
			' The cache is rebuilt only when the evaluation is not coming from this field itself.
			' This clears the selected return so that a number from the previous declarant cannot
			' remain.
			If Not field.IsInfluencedBy( field ) Then
				record._returnNumber.Value = String.Empty

				Dim dataConnection As PritalorDataConnection = Nothing
				Dim pritalorCmd as PritalorCommand = new PritalorCommand()
				Try
					Dim formattedSpecifier as String = String.Format(CultureInfo.InvariantCulture, "'{0}'+FORMAT(ReturnNumber, '000000') AS FormattedNumber", Replace(CStr(Context.OverallContext.Workstation), "'", "''"))
	     			Dim sql As String = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, {0}, ReturnType, ReturnFlow, ReturnPeriod, IsCorrect, IsApproved, IsSent, SendDate, LineCount FROM ReturnHeaders WHERE IsArchived=0 AND LineCount>0 AND ReturnType<>'{1}' ORDER BY ReturnNumber", formattedSpecifier, TypeConverter.ToString(ReturnType.Delete))

					' The current declarant reuses the open context connection, which is not
					' disposed here. Any other declarant gets its own PritalorDataConnection,
					' which the Finally block disposes.
					If record._psiId.Value = Context.PsiContext.CurrentId Then
						pritalorCmd.Connection = Context.PsiContext.Current.Connection
					Else
						dataConnection = new PritalorDataConnection("Psi", record._psiId.Value)
						dataConnection.Open()
						pritalorCmd.Connection = dataConnection
					End If

					' A connection that fails to open counts as having no permission. PsiId is
					' marked invalid and the cache is not refilled, so it keeps its earlier
					' contents.
					If pritalorCmd.Connection.State <> ConnectionState.Open Then
          				Message.ShowWarning( "NoPermission", record.PsiId.Value )
						record.PsiId.IsValid = False
          			Else
						record.PsiId.IsValid = True
						CacheManager.FillCache(record._returnNumbersCache, sql, pritalorCmd, False, AddressOf ReturnsCacheObject.CopyReturnFactory)
					End If

					record._returnNumbersCache.SortingColumn = CacheColumn.Description
				Catch e As Exception
					Handler.Report( e )
					' Errors are reported, and only critical ones are rethrown as AppException.
					' Otherwise evaluation carries on to the base validator.
					If Handler.IsCritical( e ) Then Throw New AppException( e )
				Finally
					If Not pritalorCmd Is Nothing Then
						pritalorCmd.Dispose()
						pritalorCmd = Nothing
					End If
					If Not dataConnection Is Nothing Then
						dataConnection.Dispose()
						dataConnection = Nothing
					End If
				End Try			
			End If
		Else
			' Hidden
			field.Visible = False
		End if

		record = Nothing
		MyBase.Evaluate( field )
	End Sub
End Class

#End Region

	Dim _psiId As EnumField
	Dim _returnNumber As EnumField
	Dim _fromLine As NumberField
	Dim _toLine As NumberField

	Dim _returnNumbersCache As Cache
	''' <summary>
	''' Holds the LineCount of the last return whose lines were defaulted into ToLine.
	''' </summary>
	Dim _lineCount As Integer
	' store the currently selected psiId so it can be set as default in LoadData()
	Dim _currentPsi As String

#Region "Accessors"
	Public ReadOnly Property PsiId() As EnumField
		Get
			Return _psiId
		End Get
	End Property

	Public ReadOnly Property ReturnNumber() As EnumField
		Get
			Return _returnNumber
		End Get
	End Property

	Public ReadOnly Property FromLine() As NumberField
		Get
			Return _fromLine
		End Get
	End Property

	Public ReadOnly Property ToLine() As NumberField
		Get
			Return _toLine
		End Get
	End Property

#End Region

#Region "Overrides"

	Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean		

		' return false to cancel line creation
		_psiId.Value = _currentPsi

		Return True
	End Function

	Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
		
		' Nothing is persisted; the chosen values are read from the fields.
		Return True
	End Function
#End Region

	' <summary>Initialise the object</summary>
	' <remarks><param>psiId</param> represents the current psiId.
	' This is set as the default value for _psiId field in LoadDataRow() method</remarks>
	Public Sub New(psiId As String)
		MyBase.New( "LineCopy" )

		SetupFields()
		AssignInfluenceLists()

		' Stored for OnLoadDataRow, because field values set before the row loads would not serve
		' as the default.
		_currentPsi = psiId
	End Sub

End Class
End Namespace
