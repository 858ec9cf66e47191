' Builds a draft listing of the return headers in a numbered range, along with their detail or
' aggregated lines. The listing is either saved to a file in the chosen format or written to a
' temporary XML file and then printed. The parameterless Perform shows a dialog that receives this
' instance, while the parameterised Perform stores the chosen options in fields and runs DoDraft,
' on a separate STA thread when a callback is set. DoDraft creates the saver, defines the table
' layouts, queries the headers and calls DraftReturn for each one. DraftReturn, and
' WriteHeaderInfo through it, share _saver and _headerContext and write through them, so both are
' valid only while DoDraft is running.
Imports System.Collections.Specialized
Imports Caching
Imports Jalvedor.Database

Namespace IDEP.Output
Public Class Draft
	Implements IOutput

#Region "Members \ properties"

	''' <summary>
	''' Created in the constructor, passed as the owner to XmlPrinter, and released in Dispose.
	''' </summary>
	Private _dialog As Views.DraftOutput
	''' <summary>
	''' Created on first use in DoDraft and reloaded from each header row in DraftReturn, which
	''' WriteHeaderInfo then reads.
	''' </summary>
	Private _headerContext As IDEP.Context.HeaderContext
	''' <summary>
	''' When set, only approved returns are drafted and their lines are read from AggregatedLines.
	''' It takes precedence over _erroneousOnly when WriteHeaderInfo picks the caption.
	''' </summary>
	Private _aggregation As Boolean
	''' <summary>
	''' When set, returns marked correct are skipped and only lines with IsValid=0 are read.
	''' </summary>
	Private _erroneousOnly As Boolean
	''' <summary>
	''' Inclusive bounds of the ReturnNumber range passed to the header query.
	''' </summary>
	Private _fromReturn As Integer
	Private _toReturn As Integer
	Private _workstation As String
	Private _info As String
	''' <summary>
	''' False means the output goes to a temporary XML file that is then printed, and IsValid is
	''' written as localized Yes/No text.
	''' </summary>
	Private _disk As Boolean
	Private _landscape As Boolean
	Private _showUnitQualifier As Boolean
	''' <summary>
	''' Computed once in the constructor as the longest known unit qualifier description.
	''' </summary>
	Private _maxQualifierLength As Integer
	Private _filename As String
	''' <summary>
	''' Starts as the format's file type, is forced to Xml when not writing to disk, and dBase is
	''' mapped to Excel.
	''' </summary>
	Private _fileType As FileSystem.FileType
	Private _draftFormat As CacheObjects.ImportDefinitionCacheObject
	''' <summary>
	''' Field order for the chosen import format, sorted by its Description column; it drives the
	''' line layout, the line values and the printed columns.
	''' </summary>
	Private _lineFieldOrder As Caching.Cache
	''' <summary>
	''' Header columns in output order. Each entry holds a column name, a zero-padded position used
	''' as the sort key, and a width that DoDraft reads back from Extra.
	''' </summary>
	Private _returnFieldOrder As Caching.Cache
	''' <summary>
	''' Field names whose membership is passed as the last argument to the printer's AddDataField.
	''' </summary>
	Private _numericFields As StringCollection
	''' <summary>
	''' True when ETS is enabled and the line format contains ServiceCode. In that mode the value
	''' fields are also written and printed under Ets* names.
	''' </summary>
	Private _bopMode As Boolean
	''' <summary>
	''' Writer for the current run. DoDraft creates and closes it; DraftReturn and WriteHeaderInfo
	''' only write to it.
	''' </summary>
	Private _saver As Database.ISaver
	''' <summary>
	''' These three flags are reset at the start of each parameterised Perform and are set by
	''' DoDraft.
	''' </summary>
	Private _aborted As Boolean
	Private _printAborted As Boolean
	Private _success As Boolean
	''' <summary>
	''' When set, Perform runs the draft on its own thread and DoDraft invokes this from its Finally
	''' block once the work ends.
	''' </summary>
	Private _callback As OutputFinishedCallback

	''' <summary>
	''' Caption context used for resource lookups and for the default printer layout.
	''' </summary>
	Private Const CONTEXT_NAME As String = "DraftOutput"
	Private Const HEADER_LIST As String = "HeaderList"
	Private Const LINE_LIST As String = "LineList"
	Private Const HEADER_INFO As String = "HeaderInfo"

#End Region

#Region "IDisposable implementation"

	''' <summary>
	''' Standard dispose pattern: managed members are released only when disposing is True.
	''' </summary>
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If _dialog IsNot Nothing Then
				_dialog.Dispose()
				_dialog = Nothing
			End If
			_headerContext = Nothing
		End If
	End Sub

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

#Region "IOutput implementation"

	Public ReadOnly Property Aborted() As Boolean
		Get
			Return _aborted
		End Get
	End Property

	Public ReadOnly Property PrintAborted() As Boolean
		Get
			Return _printAborted
		End Get
	End Property

	Public ReadOnly Property Success() As Boolean
		Get
			Return _success
		End Get
	End Property

	Public Property Callback() As OutputFinishedCallback
		Get
			Return _callback
		End Get
		Set(ByVal value As OutputFinishedCallback)
			_callback = value
		End Set
	End Property

#End Region

#Region "Constructor"

	''' <summary>
	''' The from/to numbers only seed the dialog. The header field list and the numeric-field set
	''' are fixed here and reused by every run.
	''' </summary>
	Public Sub New(ByVal fromNumber As Integer, ByVal toNumber As Integer)
		_dialog = New Views.DraftOutput(fromNumber, toNumber, Me)
		_returnFieldOrder = New Caching.Cache("ReturnFieldOrder")
		_returnFieldOrder.Add("ReturnNumber", "001", "6")
		_returnFieldOrder.Add("ReturnType", "002", "1")
		_returnFieldOrder.Add("ReturnFlow", "003", "1")
		_returnFieldOrder.Add("ReturnPeriod", "004", "6")
		_returnFieldOrder.Add("ReferenceReturn", "005", "6")
		_returnFieldOrder.Add("LineCount", "007", "6")
		_returnFieldOrder.Add("NetMassTotal", "008", "14")
		_returnFieldOrder.Add("UnitsTotal", "009", "14")
		_returnFieldOrder.Add("InvoiceTotal", "010", "14")
		_returnFieldOrder.Add("StatisticalTotal", "011", "14")
		_returnFieldOrder.Add("LastItemNumber", "012", "6")
		_returnFieldOrder.Add("IsCorrect", "013", "1")
		_returnFieldOrder.Add("IsApproved", "014", "1")
		_returnFieldOrder.Add("IsSent", "015", "1")
		_returnFieldOrder.Add("SendDate", "016", "8")
		_returnFieldOrder.Add("SendUser", "017", "8")
		_returnFieldOrder.Add("SendMedium", "019", "1")
		_returnFieldOrder.Add("ReturnCategory", "021", "1")
		_returnFieldOrder.Add("IsFirstReturn", "022", "1")
		_returnFieldOrder.Add("IsLastReturn", "023", "1")
		_returnFieldOrder.Add("DocumentID", "024", "35")
		_returnFieldOrder.Add("ValuesInEuro", "025", "1")
		' Sorting by the zero-padded position string keeps the "001".."025" entries in numeric
		' order.
		_returnFieldOrder.SortingColumn = Caching.CacheColumn.Description
		_numericFields = New StringCollection()
		_numericFields.Add("AggregatedLineCount")
		_numericFields.Add("AggregatedLineNumber")
		_numericFields.Add("InvoiceTotal")
		_numericFields.Add("InvoiceValue")
		_numericFields.Add("InvoiceValueForeign")
		_numericFields.Add("LineCount")
		_numericFields.Add("LineNumber")
		_numericFields.Add("NetMass")
		_numericFields.Add("NetMassTotal")
		_numericFields.Add("NumberOfConsignments")
		_numericFields.Add("ReturnNumber")
		_numericFields.Add("StatisticalTotal")
		_numericFields.Add("StatisticalValue")
		_numericFields.Add("StatisticalValueForeign")
		_numericFields.Add("SupplementaryUnits")
		_numericFields.Add("UnitsTotal")
		' Reads the unit qualifier cache once, so qualifiers added later are not reflected in this
		' instance.
		_maxQualifierLength = MaxQualifierLength()
	End Sub

#End Region

#Region "Perform"

	''' <summary>
	''' Shows the dialog only when a PSI is present and returns True when it closes with OK. Without
	''' a PSI, an information message is shown and False is returned.
	''' </summary>
	Public Overloads Function Perform() As Boolean Implements IOutput.Perform
		If Context.PsiContext.IsPresent Then
			Localisation.Message.ShowWarning("DraftWarning")
			Perform = _dialog.ShowDialog(Main.MainWindow) = DialogResult.OK
		Else
			Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("OfficialOutput"))
			Perform = False
		End If
	End Function

#End Region

#Region "Private methods"

	''' <summary>
	''' Decides, per printed column, the flag passed to XmlPrinter.AddDataField.
	''' </summary>
	Private Function IsNumericField(ByVal fieldname As String) As Boolean
		Return _numericFields.Contains(fieldname)
	End Function

	''' <summary>
	''' A missing value counts as No; anything else is converted with CBool and formatted by the
	''' Boolean overload.
	''' </summary>
	Private Shared Function FormatBoolean(ByVal value As Object) As String
		If value Is Nothing Then
			Return Localisation.Constants.No
		Else
			Return FormatBoolean(CBool(value))
		End If
	End Function

	Private Shared Function FormatBoolean(ByVal value As Boolean) As String
		If value Then
			Return Localisation.Constants.Yes
		Else
			Return Localisation.Constants.No
		End If
	End Function

	''' <summary>
	''' Writes one HeaderInfo record for the return currently loaded in _headerContext. DraftReturn
	''' calls it only for Xml output, and the printer takes its header block from this table.
	''' </summary>
	Private Sub WriteHeaderInfo()
		' The mode caption follows the same precedence as the queries: aggregation first, then
		' erroneous-only, otherwise detailed lines.
		Dim ReturnType As String = String.Empty
		If _aggregation Then
			ReturnType = Localisation.ResourceManager.GetCaption("AggregatedLines", CONTEXT_NAME)
		ElseIf _erroneousOnly Then
			ReturnType = Localisation.ResourceManager.GetCaption("ErroneousOnly", CONTEXT_NAME)
		Else
			ReturnType = Localisation.ResourceManager.GetCaption("DetailedLines", CONTEXT_NAME)
		End If
		_saver.OpenTable(HEADER_INFO)
		_saver.StartRecord()
		' The PSI, TPD and DraftFormat values end with a newline so each one appears on its own
		' line.
		_saver.WriteValue("PSI", Formatters.FormatPsi(Context.PsiContext.CurrentId) & " (" & Context.PsiContext.Current.Name & ")" & Environment.NewLine)
		If Context.OverallContext.TpdActive Then
			_saver.WriteValue("TPD", Formatters.FormatPsi(Context.OverallContext.LocalSetting("TpdDeclarant")) & " (" & Context.OverallContext.LocalSetting("TpdOrganisation") & ")" & Environment.NewLine)
		End If
		' For example, a range of 1 to 20 in aggregated mode gives "<import name>  <description>
		' 1 - 20  <AggregatedLines caption>".
		_saver.WriteValue("DraftFormat", Formatters.LookupImportName(_draftFormat.ImportName) & "  " & _draftFormat.Description & "  " & _fromReturn & " - " & _toReturn & "  " & ReturnType & Environment.NewLine)
		' ReturnCategory is written only when its caption is not flagged as not applicable.
		If Not Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetCaption("ReturnCategory", CONTEXT_NAME)) Then
			_saver.WriteValue("ReturnCategory", Formatters.FormatReturnCategory(_headerContext.ReturnCategory))
		End If
		_saver.WriteValue("IsApproved", FormatBoolean(_headerContext.IsApproved))
		_saver.WriteValue("ReturnNumber", Formatters.FormatReturnNumber(_headerContext.ReturnNumber))
		_saver.WriteValue("IsCorrect", FormatBoolean(_headerContext.IsCorrect))
		_saver.WriteValue("ReturnPeriod", Formatters.FormatReturnPeriod(_headerContext.ReturnPeriod))
		_saver.WriteValue("ReturnFlow", Formatters.FormatReturnFlow(_headerContext.ReturnFlow))
		_saver.WriteValue("ReturnType", Formatters.FormatReturnType(_headerContext.ReturnType))
		' Aggregated mode reports the aggregated line count; the other two modes both report
		' LineCount.
		If _aggregation Then
			_saver.WriteValue("AggregatedLineCount", _headerContext.AggregatedLineCount)
		ElseIf _erroneousOnly Then
			_saver.WriteValue("LineCount", _headerContext.LineCount)
		Else
			_saver.WriteValue("LineCount", _headerContext.LineCount)
		End If
		_saver.WriteValue("NetMassTotal", _headerContext.NetMassTotal)
		_saver.WriteValue("UnitsTotal", _headerContext.UnitsTotal)
		' A total is written only when the return's threshold category makes the matching line
		' field applicable. In BOP mode it goes under the Ets name, matching the printer's header
		' field list.
		If _headerContext.ThresholdCategory.FieldRequirement("InvoiceValue").Applicable Then
			If _bopMode Then
				_saver.WriteValue("EtsIncomeValue", _headerContext.InvoiceTotal)
			Else
				_saver.WriteValue("TotalInvoiceValue", _headerContext.InvoiceTotal)
			End If
		End If
		If _headerContext.ThresholdCategory.FieldRequirement("StatisticalValue").Applicable Then
			If _bopMode Then
				_saver.WriteValue("EtsExpenditureValue", _headerContext.StatisticalTotal)
			Else
				_saver.WriteValue("TotalStatisticalValue", _headerContext.StatisticalTotal)
			End If
		End If
		_saver.EndRecord()
	End Sub

	''' <summary>
	''' Writes one return and its lines. It returns False when the header is filtered out or an
	''' error is handled. It returns True once the lines are processed, even if the progress bar
	''' stopped the line loop early.
	''' </summary>
	Private Function DraftReturn(ByVal returnRow As DataRow) As Boolean
		_headerContext.LoadDataRow(returnRow)
		' These checks run after loading the context so that _headerContext already holds this
		' return's flags.
		If _aggregation = True AndAlso _headerContext.IsApproved = False Then
			Return False
		End If
		If _erroneousOnly = True AndAlso _headerContext.IsCorrect = True Then
			Return False
		End If
		Dim objRead As PritalorDataReader = Nothing
		Dim objCmd As PritalorCommand = Nothing
		Try
			If _fileType = FileSystem.FileType.Xml Then
				WriteHeaderInfo()
			End If
			_saver.OpenTable(HEADER_LIST)
			_saver.StartRecord()
			_saver.WriteValue("PSI", Context.PsiContext.CurrentId)
			_saver.WriteValue("Workstation", _workstation)
			' Header values are copied by column name in the sorted field order, so every key in
			' _returnFieldOrder must exist as a column in ReturnHeaders.
			For Each item As CacheItem In _returnFieldOrder.View
				_saver.WriteValue(item.Key, returnRow(item.Key))
			Next
			_saver.EndRecord()
			objCmd = New PritalorCommand()
			objCmd.Connection = Context.PsiContext.Current.Connection
			Dim strAddition As String = String.Empty
			' The leading "AND" lets the filter be appended directly after the ReturnNumber
			' condition, or left empty.
			If _erroneousOnly Then
				strAddition = "AND IsValid=0"
			End If
			If _aggregation Then
				objCmd.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT * FROM AggregatedLines WHERE ReturnNumber={0} {1} ORDER BY LineNumber", _headerContext.ReturnNumber, strAddition)
			Else
				objCmd.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT * FROM ReturnLines WHERE ReturnNumber={0} {1} ORDER BY LineNumber", _headerContext.ReturnNumber, strAddition)
			End If
			objRead = objCmd.ExecuteReader()
			_saver.OpenTable(LINE_LIST)
			Dim Counter As Integer
			While objRead.Read()
				If Main.ProgressBar.Interrupted Then
					Exit While
				End If
				' Progress is refreshed every 50 lines. The LineCount check avoids dividing by
				' zero, and "/" gives a Double: after 50 of 200 lines it shows "<info> <return
				' number> 25%".
				If Counter Mod 50 = 0 AndAlso _headerContext.LineCount > 0 Then
					Main.ProgressBar.Show(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{2} {0} {1:00}%", Formatters.FormatReturnNumber(_headerContext.ReturnNumber), Counter / _headerContext.LineCount * 100, _info))
				End If
				_saver.StartRecord()
				_saver.WriteValue("PSI", Context.PsiContext.CurrentId)
				_saver.WriteValue("Workstation", _workstation)
				_saver.WriteValue("ReturnNumber", _headerContext.ReturnNumber)
				' Each line record gets PSI, Workstation and ReturnNumber, then the format fields
				' in order, which matches the LINE_LIST layout built in DoDraft.
				For Each item As CacheItem In _lineFieldOrder.View
					Dim cacheObject As CacheObjects.ImportFieldsCacheObject = CType(item.Obj, CacheObjects.ImportFieldsCacheObject)
					' FormulaName has no column of its own and is filled from Formula.
					If cacheObject.FieldName.Equals("FormulaName") Then
						_saver.WriteValue(cacheObject.FieldName, objRead("Formula"))
					Else
						If cacheObject.FieldName.Equals("IsValid") Then
							' Disk output keeps the raw stored value, while printed output gets
							' localized Yes/No text.
							If _disk = True Then
								_saver.WriteValue(cacheObject.FieldName, objRead(cacheObject.FieldName))
							Else
								_saver.WriteValue(cacheObject.FieldName, FormatBoolean(objRead(cacheObject.FieldName)))
							End If
						Else
							' An empty description is replaced by the CN8 description for the
							' return's year, but only for an 8-character code; otherwise Nothing
							' is written.
							If cacheObject.FieldName.Equals("GoodsDescription") AndAlso String.IsNullOrEmpty(objRead("GoodsDescription").ToString()) Then
								Dim cnCode As String = objRead("CN8Code").ToString()
								If cnCode IsNot Nothing AndAlso cnCode.Length = 8 Then
									_saver.WriteValue(cacheObject.FieldName, CN8.Browser.Description(cnCode, _headerContext.Year, True))
								Else
									_saver.WriteValue(cacheObject.FieldName, Nothing)
								End If
							Else
								_saver.WriteValue(cacheObject.FieldName, objRead(cacheObject.FieldName))
							End If
						End If
						' first extra field: unit qualifier
						If _showUnitQualifier AndAlso cacheObject.FieldName = "SupplementaryUnits" Then
							Dim goodsItem As CacheItem = _headerContext.YearInfo.CcCN8GoodsCodes(objRead("CN8Code"))
							If goodsItem Is Nothing Then
								_saver.WriteValue("UnitQualifier", String.Empty)
							Else
								_saver.WriteValue("UnitQualifier", Context.OverallContext.LookupQualifier(goodsItem.Description))
							End If
						End If
					End If
					' In BOP mode the value fields are written a second time under their Ets
					' names, which the printer columns reference.
					If _bopMode Then
						Select Case cacheObject.FieldName
							Case "InvoiceValue"
								_saver.WriteValue("EtsIncomeValue", objRead(cacheObject.FieldName))
							Case "InvoiceValueForeign"
								_saver.WriteValue("EtsIncomeValueForeign", objRead(cacheObject.FieldName))
							Case "StatisticalValue"
								_saver.WriteValue("EtsExpenditureValue", objRead(cacheObject.FieldName))
							Case "StatisticalValueForeign"
								_saver.WriteValue("EtsExpenditureValueForeign", objRead(cacheObject.FieldName))
						End Select
					End If
				Next
				_saver.EndRecord()
				Counter += 1
			End While
			DraftReturn = True
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
			DraftReturn = False
		Finally
			If objCmd IsNot Nothing Then
				objCmd.Dispose()
				objCmd = Nothing
			End If
			If objRead IsNot Nothing Then
				objRead.Close()
				objRead.Dispose()
				objRead = Nothing
			End If
		End Try
	End Function

#End Region

#Region "Interface"

	''' <summary>
	''' Stores all options in fields for DoDraft and clears the result flags. With a callback it
	''' returns True as soon as the thread starts, and the outcome is later read from Success,
	''' Aborted and PrintAborted. Without one it returns DoDraft's result directly.
	''' </summary>
	Public Overloads Function Perform(ByVal info As String, ByVal draftFormat As CacheObjects.ImportDefinitionCacheObject, ByVal aggregation As Boolean, ByVal fromReturn As Integer, ByVal toReturn As Integer, ByVal erroneousOnly As Boolean, ByVal disk As Boolean, ByVal landscape As Boolean, ByVal showUnitQualifier As Boolean, ByVal fileName As String) As Boolean
		_info = info
		_draftFormat = draftFormat
		_aggregation = aggregation
		_fromReturn = fromReturn
		_toReturn = toReturn
		_erroneousOnly = erroneousOnly
		_disk = disk
		_landscape = landscape
		_showUnitQualifier = showUnitQualifier
		_filename = fileName
		_printAborted = False
		_aborted = False
		_success = False
		Try
			If _callback IsNot Nothing Then
				' A foreground thread keeps the process alive until the draft ends.
				' TrySetApartmentState asks for STA before Start, since the printer is given the
				' dialog as owner.
				Dim OutputThread As New Threading.Thread(New Threading.ThreadStart(Sub() DoDraft())) With {.Name = "Draft", .IsBackground = False}
				OutputThread.TrySetApartmentState(Threading.ApartmentState.STA)
				OutputThread.Start()
				Perform = True
			Else
				Perform = DoDraft()
			End If
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
			Perform = False
		End Try
	End Function

	''' <summary>
	''' Runs one complete draft. It prepares the layouts, selects the headers, writes each return
	''' through DraftReturn, and then prints when not writing to disk. Its Finally block always
	''' clears the shared state and fires the callback.
	''' </summary>
	Private Function DoDraft() As Boolean
		If _headerContext Is Nothing Then
			_headerContext = New IDEP.Context.HeaderContext()
		End If
		_fileType = _draftFormat.FileType
		_workstation = Context.OverallContext.Workstation()
		_lineFieldOrder = Import.Manager.GetFieldOrderCache(_draftFormat.ImportName)
		_lineFieldOrder.SortingColumn = Caching.CacheColumn.Description
		_bopMode = Context.OverallContext.EtsEnabled AndAlso _lineFieldOrder IsNot Nothing AndAlso _lineFieldOrder.Contains("ServiceCode")
		' Uses the longest known qualifier unless the format's own UnitQualifier width is positive
		' and smaller. For example, a maximum of 5 with a format width of 3 gives 3, while a width
		' of 0 keeps 5.
		Dim qualifierLength As Integer = _maxQualifierLength
		For Each item As CacheItem In _lineFieldOrder.View
			Dim c As CacheObjects.ImportFieldsCacheObject = CType(item.Obj, CacheObjects.ImportFieldsCacheObject)
			If String.Equals(c.FieldName, "UnitQualifier") Then
				If c.FieldLength > 0 AndAlso c.FieldLength < _maxQualifierLength Then
					qualifierLength = c.FieldLength
				End If
				Exit For
			End If
		Next
		' The print path always goes through a temporary XML file, whatever the format's file
		' type.
		If Not _disk Then
			_filename = FileSystem.Utility.GetTempFileName("xml")
			_fileType = FileSystem.FileType.Xml
		End If
		If _fileType = FileSystem.FileType.dBase Then
			_fileType = FileSystem.FileType.Excel
		End If
		Dim objAdapter As PritalorDataAdapter = Nothing
		Dim objDataSet As DataSet = Nothing
		Try
			' Text output uses the format's delimiter, or a comma when it has none.
			Select Case _fileType
				Case FileSystem.FileType.Excel, FileSystem.FileType.Access
					_saver = New Database.DatabaseSaver(_filename, _fileType)
				Case FileSystem.FileType.Text, FileSystem.FileType.Html
					If _fileType = FileSystem.FileType.Text Then
						_saver = New Database.TextSaver(_filename)
						If _draftFormat.Delimiter Is Nothing Then
							CType(_saver, Database.TextSaver).Delimiter = ","
						Else
							CType(_saver, Database.TextSaver).Delimiter = _draftFormat.Delimiter
						End If
					Else
						_saver = New Database.HtmlSaver(_filename)
					End If
				Case FileSystem.FileType.Xml
					_saver = New Database.XmlSaver(_filename, "dp", Nothing)
			End Select
			' The LINE_LIST layout is PSI (as wide as the VAT format), a 2-character workstation
			' and an 8-character return number, followed by the format fields. A UnitQualifier
			' field is not taken from the format; it is inserted after SupplementaryUnits only
			' when requested.
			With _saver
				.AddTable(LINE_LIST)
				.AddField(LINE_LIST, "PSI", Context.OverallContext.PsiVatFormat.Length)
				.AddField(LINE_LIST, "Workstation", 2)
				.AddField(LINE_LIST, "ReturnNumber", 8)
				For Each item As CacheItem In _lineFieldOrder.View
					Dim cacheObject As CacheObjects.ImportFieldsCacheObject = CType(item.Obj, CacheObjects.ImportFieldsCacheObject)
					If cacheObject.FieldName.Equals("UnitQualifier") = False Then
						_saver.AddField(LINE_LIST, cacheObject.FieldName, cacheObject.FieldLength)
					End If
					If _showUnitQualifier = True AndAlso cacheObject.FieldName = "SupplementaryUnits" Then
						_saver.AddField(LINE_LIST, "UnitQualifier", -qualifierLength)
					End If
				Next
				' Header widths come from the Extra value of each entry and are parsed with the
				' invariant culture.
				.AddTable(HEADER_LIST)
				.AddField(HEADER_LIST, "PSI", Context.OverallContext.PsiVatFormat.Length)
				.AddField(HEADER_LIST, "Workstation", 2)
				For Each item As CacheItem In _returnFieldOrder.View
					Dim length As Integer = Convert.ToInt32(item.Extra, System.Globalization.CultureInfo.InvariantCulture)
					.AddField(HEADER_LIST, item.Key, length)
				Next
			End With
			' Text files start with an index record holding the run parameters, including the
			' current time.
			If _fileType = FileSystem.FileType.Text Then
				_saver.StartRecord()
				_saver.OpenTable("index")
				_saver.WriteValue(Nothing, _info)
				_saver.WriteValue(Nothing, Date.Now)
				_saver.WriteValue(Nothing, _aggregation)
				_saver.WriteValue(Nothing, _erroneousOnly)
				_saver.WriteValue(Nothing, _fromReturn)
				_saver.WriteValue(Nothing, _toReturn)
				_saver.WriteValue(Nothing, Formatters.FormatPsi(Context.PsiContext.CurrentId))
				_saver.WriteValue(Nothing, Formatters.LookupImportName(_draftFormat.ImportName))
				_saver.WriteValue(Nothing, _draftFormat.Description)
				_saver.WriteValue(Nothing, _draftFormat.Delimiter)
				_saver.EndRecord()
			End If
			' When the format skips leading rows, a row of localized captions is written for both
			' tables in the same field order as the data.
			If _draftFormat.RowsToSkip > 0 AndAlso _fileType = FileSystem.FileType.Text Then
				_saver.OpenTable(LINE_LIST)
				_saver.StartRecord()
				_saver.WriteValue("PSI", Localisation.ResourceManager.GetCaption("Psi", CONTEXT_NAME))
				_saver.WriteValue("Workstation", Localisation.ResourceManager.GetCaption("Workstation", CONTEXT_NAME))
				_saver.WriteValue("ReturnNumber", Localisation.ResourceManager.GetCaption("ReturnNumber", CONTEXT_NAME))
				For Each item As CacheItem In _lineFieldOrder.View
					_saver.WriteValue(item.Key, Localisation.ResourceManager.GetCaption(item.Key, CONTEXT_NAME))
					If _showUnitQualifier = True AndAlso item.Key = "SupplementaryUnits" Then
						_saver.WriteValue("UnitQualifier", Localisation.ResourceManager.GetCaption("UnitQualifier", CONTEXT_NAME))
					End If
				Next
				_saver.EndRecord()
				_saver.OpenTable(HEADER_LIST)
				_saver.StartRecord()
				_saver.WriteValue("PSI", Localisation.ResourceManager.GetCaption("Psi", CONTEXT_NAME))
				_saver.WriteValue("Workstation", Localisation.ResourceManager.GetCaption("Workstation", CONTEXT_NAME))
				For Each item As CacheItem In _returnFieldOrder.View
					_saver.WriteValue(item.Key, Localisation.ResourceManager.GetCaption(item.Key, CONTEXT_NAME))
				Next
				_saver.EndRecord()
			End If
			' Periodic cache refreshes are suspended for the whole run and restored in Finally.
			Caching.CacheManager.SuspendPeriodicRefresh = True
			Dim strAddition As String = String.Empty
			' When both options are set, the erroneous-only filter replaces the approval filter,
			' because the second assignment wins.
			If _aggregation = True Then
				strAddition = "AND IsApproved=-1"
			End If
			If _erroneousOnly = True Then
				strAddition = "AND IsCorrect=0"
			End If
			Dim strSQL As String
			' For Luxembourg with ETS, BOP mode selects only category 'E' headers and normal mode
			' excludes them. Note the {3} placeholder comes before {2} in the SQL text.
			If Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso Context.OverallContext.EtsEnabled Then
				Dim ets As String
				If _bopMode Then
					ets = "="
				Else
					ets = "<>"
				End If
				strSQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE ReturnNumber>={0} AND ReturnNumber<={1} AND IsArchived=0 AND ReturnCategory {3} 'E' {2} ORDER BY ReturnNumber", _fromReturn, _toReturn, strAddition, ets)
			Else
				strSQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE ReturnNumber>={0} AND ReturnNumber<={1} AND IsArchived=0 {2} ORDER BY ReturnNumber", _fromReturn, _toReturn, strAddition)
			End If
			objAdapter = New PritalorDataAdapter(Context.PsiContext.Current.Connection, strSQL, "ReturnHeaders")
			objDataSet = New DataSet()
			objDataSet.Locale = System.Globalization.CultureInfo.InvariantCulture
			objAdapter.FillSchema(objDataSet, SchemaType.Mapped)
			objAdapter.Fill(objDataSet)
			' The progress bar counts selected headers, and each header is counted before it is
			' drafted.
			Main.ProgressBar.Configure(0, objDataSet.Tables(0).Rows.Count, 1, _info)
			Dim rowsAffected As Integer = 0
			Dim numberOfRecords As Integer
			For Each row As DataRow In objDataSet.Tables(0).Rows
				Main.ProgressBar.Increment()
				If Main.ProgressBar.Interrupted Then
					Exit For
				End If
				If DraftReturn(row) Then
					rowsAffected += 1
				End If
			Next
			' The run succeeds when at least one return was written, even if some were skipped or
			' failed.
			_success = rowsAffected <> 0
			' The record count must be read before Close, because the saver is released right
			' after.
			If TypeOf _saver Is Database.XmlSaver Then
				numberOfRecords = CType(_saver, Database.XmlSaver).RecordCount
			End If
			If _saver IsNot Nothing Then
				_saver.Close()
				_saver = Nothing
			End If
			' Printing runs only for a successful temporary-XML draft. This list of header info
			' names goes to XmlPrinter, and the flow and weight/invoice totals are swapped for the
			' Ets totals in BOP mode.
			If Not _disk AndAlso _success Then
				Dim numericFields As New ArrayList()
				numericFields.Add("PSI")
				numericFields.Add("TPD")
				numericFields.Add("DraftFormat")
				numericFields.Add("ReturnCategory")
				numericFields.Add("IsApproved")
				numericFields.Add("ReturnNumber")
				numericFields.Add("IsCorrect")
				numericFields.Add("ReturnPeriod")
				If Not _bopMode Then
					numericFields.Add("ReturnFlow")
				End If
				numericFields.Add("ReturnType")
				numericFields.Add("AggregatedLines")
				numericFields.Add("AggregatedLineCount")
				numericFields.Add("ErroneousOnly")
				numericFields.Add("DetailedLines")
				numericFields.Add("LineCount")
				If Not _bopMode Then
					numericFields.Add("NetMassTotal")
					numericFields.Add("UnitsTotal")
					numericFields.Add("TotalInvoiceValue")
					numericFields.Add("TotalStatisticalValue")
				Else
					numericFields.Add("EtsIncomeValue")
					numericFields.Add("EtsExpenditureValue")
				End If
				' A line format containing ServiceCode selects the "ETS" layout context; otherwise
				' the draft's own caption context is used.
				Dim printer As New Printing.XmlPrinter(If(_lineFieldOrder.Contains("ServiceCode"), "ETS", CONTEXT_NAME), HEADER_INFO, LINE_LIST, numericFields, numberOfRecords, _dialog)
				Main.ProgressBar.Reset()
				printer.ShowProgress = AddressOf Main.ProgressBar.ShowInterrupted
				printer.Landscape = _landscape
				' Printed columns follow the line layout. In BOP mode the value fields appear
				' under their Ets names, but the numeric flag is still looked up by the original
				' key.
				For Each item As CacheItem In _lineFieldOrder.View
					Dim cacheObject As CacheObjects.ImportFieldsCacheObject = CType(item.Obj, CacheObjects.ImportFieldsCacheObject)
					If "UnitQualifier".Equals(cacheObject.FieldName) = False Then
						If _bopMode Then
							Select Case cacheObject.FieldName
								Case "InvoiceValue"
									printer.AddDataField("EtsIncomeValue", CInt(cacheObject.FieldLength), IsNumericField(item.Key))
								Case "InvoiceValueForeign"
									printer.AddDataField("EtsIncomeValueForeign", CInt(cacheObject.FieldLength), IsNumericField(item.Key))
								Case "StatisticalValue"
									printer.AddDataField("EtsExpenditureValue", CInt(cacheObject.FieldLength), IsNumericField(item.Key))
								Case "StatisticalValueForeign"
									printer.AddDataField("EtsExpenditureValueForeign", CInt(cacheObject.FieldLength), IsNumericField(item.Key))
								Case Else
									printer.AddDataField(item.Key, CInt(cacheObject.FieldLength), IsNumericField(item.Key))
							End Select
						Else
							printer.AddDataField(item.Key, CInt(cacheObject.FieldLength), IsNumericField(item.Key))
						End If
					End If
					If _showUnitQualifier = True AndAlso item.Key = "SupplementaryUnits" Then
						printer.AddDataField("UnitQualifier", qualifierLength, False)
					End If
				Next
				' A failed or cancelled print clears Success and sets PrintAborted.
				If Not printer.Print(_info, _filename) Then
					_success = False
					_printAborted = True
				End If
			End If
			Return _success
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
			Return False
		Finally
			If _saver IsNot Nothing Then
				_saver.Close()
				_saver = Nothing
			End If
			If objAdapter IsNot Nothing Then
				objAdapter.Dispose()
				objAdapter = Nothing
			End If
			If objDataSet IsNot Nothing Then
				objDataSet.Dispose()
				objDataSet = Nothing
			End If
			Caching.CacheManager.SuspendPeriodicRefresh = False
			If Main.ProgressBar.Interrupted Then
				_aborted = True
			End If
			Main.ProgressBar.Reset()
			' Perform runs DoDraft synchronously only when no callback is set, so this call
			' happens on the draft thread.
			If _callback IsNot Nothing Then
				_callback.Invoke()
			End If
		End Try
	End Function

	Private Delegate Function Outputter() As Boolean

	''' <summary>
	''' Returns the length of the longest unit qualifier description, or 0 when the cache is empty.
	''' </summary>
	Private Shared Function MaxQualifierLength() As Integer
		Dim max As Integer
		For Each item As CacheItem In Context.OverallContext.CcUnitQualifiers
			Dim qualifier As String = item.Description
			If qualifier.Length > max Then
				max = qualifier.Length
			End If
		Next
		Return max
	End Function

#End Region

End Class
End Namespace
