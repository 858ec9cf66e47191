' Exports one cached code table of the latest year (country codes, partner countries, service,
' transaction or CN8 goods codes) to a file the user picks, as Excel, Access, HTML, semicolon text
' or XML, and separately turns an XML import log into a semicolon-delimited error log. The public
' ExportMetadata prompts for the path, settles the file type and handles overwriting, then calls
' the private overload. That overload first builds the rows, field names, sizes and root name for
' the table, and only then creates the saver that matches the type and writes the records.
' ConvertImportLog reads the log dataset and builds each output line through AddInfo.
Imports IDEP.CacheObjects

Namespace IDEP.ErpSupport
Public NotInheritable Class Exporter

	''' <summary>
	''' Used only by AddInfo; the text saver in ExportMetadata gets its own ";" string.
	''' </summary>
	Const DELIMITER As Char = ";"c

	''' <summary>
	''' Private so no instance can be created; every member is Shared.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Returns True only when the private overload succeeds; cancelling, a protected directory,
	''' refusing to overwrite or a failed delete all return False before anything is written.
	''' </summary>
	Public Shared Function ExportMetadata(ByVal tableName As String) As Boolean

		Dim title As String = Localisation.ResourceManager.GetCaption("Export", "IDEP") _
		  + " " + Localisation.ResourceManager.GetCaption(tableName, "IDEP")
		Dim filename As String = _
		  FileSystem.Prompt.GetFile(tableName + ".xml", title, FileSystem.FileType.Any, True)
		' Read straight after the prompt so it holds the file type chosen in the dialog.
		Dim exportType As FileSystem.FileType = FileSystem.Prompt.SelectedType

		' The type falls back in steps: the dialog choice, then the extension of the chosen name,
		' then plain text.
		If exportType = FileSystem.FileType.Any Then
			exportType = FileSystem.Utility.FileTypeOfFile(filename)
		End If
		If exportType = FileSystem.FileType.Any Then
			exportType = FileSystem.FileType.Text
		End If

		' The extension is rewritten to match the resolved type, so the name agrees with the
		' format that is written.
		filename = FileSystem.Utility.ChangeExtension(filename, exportType)

		If IDEP.Operations.Warnings.WarnProtectedDirectory(filename) Then
			Return False
		End If

		If filename Is Nothing Then
			Return False
		End If

		' An existing file is kept unless the user confirms; it is deleted here so the export
		' starts without a file.
		If System.IO.File.Exists(filename) Then
			If Not Localisation.Message.Confirm("FileExistsOverwrite", title, filename) Then
				Return False
			End If
			If Not FileSystem.Utility.DeleteFile(filename) Then
				Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("Delete", filename))
				Return False
			End If
		End If

		If ExportMetadata(tableName, filename, exportType) Then
			Localisation.Message.ShowInformation("OperationComplete", title, filename)
			Return True
		End If

		Return False

	End Function

	''' <summary>
	''' Builds every row in memory before any saver is created, so an unknown table name returns
	''' False without creating a file.
	''' </summary>
	Private Shared Function ExportMetadata(ByVal tableName As String, _
	  ByVal filename As String, _
	  ByVal exportType As FileSystem.FileType) As Boolean

		' Deleted again so that a call with an existing file never writes into old content; a
		' failed delete aborts.
		If System.IO.File.Exists(filename) Then
			If Not FileSystem.Utility.DeleteFile(filename) Then
				Return False
			End If
		End If

		Dim data As Context.MsYearContext = Context.OverallContext.LatestYearInfo
		Dim recordSet As New ArrayList()

		Dim fieldNames() As String
		Dim fieldSizes() As Integer
		' Every handled table overwrites this, and the Case Else branch returns before any saver
		' uses it.
		Dim rootName As String = "dummy"
		' Text output uses Y/N flags, a leading "2" on each record and a "10" trailer; the other
		' formats use true/false.
		Dim textFormat As Boolean = (exportType = FileSystem.FileType.Text)

		Select Case tableName
			Case "CountryCodes"
				Dim isa As String

				If textFormat Then
					' A country is flagged when its key is "DK" or appears among the partner
					' countries; Substring(0, 2) needs keys of at least two characters.
					For Each item As Caching.CacheItem In data.CcCountryCodes
						If "DK".Equals(item.Key) OrElse data.CcPartnerCountries.Contains(item.Key) Then
							isa = "Y"
						Else
							isa = "N"
						End If
						recordSet.Add(New String() _
						  {item.Key.Substring(0, 2), item.Description, isa})
					Next
					fieldNames = New String() {"code", "eu", "name"}
					fieldSizes = New Integer() {3, 5, 150}
				Else
					For Each item As Caching.CacheItem In data.CcCountryCodes
						If "DK".Equals(item.Key) OrElse data.CcPartnerCountries.Contains(item.Key) Then
							isa = "true"
						Else
							isa = "false"
						End If
						recordSet.Add(New String() _
						  {item.Key.Substring(0, 2), isa, item.Description})
					Next
					fieldNames = New String() {"code", "eu", "name"}
					fieldSizes = New Integer() {3, 5, 150}
				End If

				rootName = "countryCode"
			Case "PartnerCountries"
				If textFormat Then
					' Every partner country gets the flag unconditionally.
					For Each item As Caching.CacheItem In data.CcPartnerCountries
						recordSet.Add(New String() _
						  {item.Key, item.Description, "Y"})
					Next
					fieldNames = New String() {"code", "eu", "name"}
					fieldSizes = New Integer() {3, 4, 150}
				Else
					For Each item As Caching.CacheItem In data.CcPartnerCountries
						recordSet.Add(New String() _
						  {item.Key, "true", item.Description})
					Next
					fieldNames = New String() {"code", "eu", "name"}
					fieldSizes = New Integer() {3, 4, 150}
				End If

				rootName = "countryCode"
			Case "ServiceCodes"
				Dim isa As String
				Dim isFlow As String

				If textFormat Then

					fieldNames = New String() _
					  {"code", "description", "negativeAllowed", "income", "expense"}
					For Each item As Caching.CacheItem In data.CcServiceCodes
						' negativeAllowed is set only for the key "?".
						If "?".Equals(item.Key) Then
							isa = "Y"
						Else
							isa = "N"
						End If

						Dim isIncome As String = "?"
						Dim isExpense As String = "?"

						' Extra selects the flow columns: "I" gives Y/N, "E" gives N/Y, "B" gives
						' Y/Y, and any other value leaves "?" in both.
						Select Case item.Extra
							Case "I"
								isIncome = "Y"
								isExpense = "N"
							Case "E"
								isIncome = "N"
								isExpense = "Y"
							Case "B"
								isIncome = "Y"
								isExpense = "Y"
						End Select

						recordSet.Add(New String() _
						  {item.Key, item.Description, isa, isIncome, isExpense})
					Next
					fieldSizes = New Integer() {9, 1, 250, 5}
				Else
					fieldNames = New String() _
					  {"code", "flow", "description", "negativeAllowed"}
					' XML writes one record per flow, so a "B" code yields two records with the
					' same key ("i" and "e"); any other Extra value drops the code.
					For Each item As Caching.CacheItem In data.CcServiceCodes
						If "?".Equals(item.Key) Then
							isa = "true"
						Else
							isa = "false"
						End If

						isFlow = item.Extra
						Select Case isFlow
							Case "I"
								recordSet.Add(New String() _
								  {item.Key, "i", item.Description, isa})
							Case "E"
								recordSet.Add(New String() _
								  {item.Key, "e", item.Description, isa})
							Case "B"
								recordSet.Add(New String() _
								  {item.Key, "i", item.Description, isa})
								recordSet.Add(New String() _
								  {item.Key, "e", item.Description, isa})
							Case Else
								Continue For
						End Select
					Next
					fieldSizes = New Integer() {9, 1, 250, 5}
				End If

				rootName = "serviceCode"
			Case "TransactionCodes"
				Dim code As String

				If textFormat Then
					fieldNames = New String() {"code", "description"}
					For Each item As Caching.CacheItem In data.CcTransactionCodeA
						' Left-padded to width 8; for example "11" becomes six spaces followed by
						' "11".
						code = item.Key.PadLeft(8)
						recordSet.Add(New String() {code, item.Description})
					Next
				Else
					fieldNames = New String() {"codeA", "codeB", "description"}
					For Each item As Caching.CacheItem In data.CcTransactionCodeA
						code = item.Key
						' A two-character key is split into codeA and codeB, for example "11"
						' gives "1" and "1"; other lengths keep only the first character and leave
						' codeB empty, so an empty key would throw.
						If code.Length = 2 Then
							recordSet.Add(New String() {code.Substring(0, 1), code.Substring(1, 1), item.Description})
						Else
							recordSet.Add(New String() {code.Substring(0, 1), String.Empty, item.Description})
						End If
					Next
				End If
				' Both branches share these sizes.
				fieldSizes = New Integer() {1, 1, 120}

				rootName = "transactionCode"
			Case "CN8Codes"
				Dim massN As String, suN As String, descr As String, auUnit As String
				Dim cn8Object As Cn8CodeCacheObject

				If textFormat Then
					fieldNames = New String() _
					  {"code", "description", "massRequired", "Kg", "unitsRequired", "unitQualifier"}
					For Each item As Caching.CacheItem In data.CcCN8GoodsCodes
						cn8Object = DirectCast(item.Obj, Cn8CodeCacheObject)

						' The description is fetched through CN8.Browser for the data year, and an
						' empty result is written as "-".
						descr = CN8.Browser.Description(item.Key, data.Year, True, True)
						If String.IsNullOrEmpty(descr) = True Then
							descr = "-"
						End If

						If cn8Object.CodeRequiresNetMass Then
							massN = "Y"
						Else
							massN = "N"
						End If

						If cn8Object.CodeRequiresNetMass Then
							auUnit = "Kg"
						Else
							auUnit = String.Empty
						End If

						' Units are required unless the qualifier is "ZZZ"; the qualifier itself
						' is still written as the last field.
						If "ZZZ".Equals(cn8Object.UnitQualifier) Then
							suN = "N"
						Else
							suN = "Y"
						End If

						recordSet.Add(New String() _
						  {item.Key, descr, _
						  massN, auUnit, _
						  suN, cn8Object.UnitQualifier})
					Next
					fieldSizes = New Integer() {8, -1, 5, 5, 5}
				Else
					fieldNames = New String() _
					  {"code", "description", "massRequired", "unitsRequired", "unitQualifier"}
					For Each item As Caching.CacheItem In data.CcCN8GoodsCodes
						cn8Object = CType(item.Obj, Cn8CodeCacheObject)

						descr = CN8.Browser.Description(item.Key, data.Year, True, True)
						If String.IsNullOrEmpty(descr) = True Then
							descr = "-"
						End If

						If cn8Object.CodeRequiresNetMass Then
							massN = "true"
						Else
							massN = "false"
						End If

						If "ZZZ".Equals(cn8Object.UnitQualifier) Then
							suN = "false"
						Else
							suN = "true"
						End If

						recordSet.Add(New String() _
						  {item.Key, descr, _
						  massN, suN, cn8Object.UnitQualifier})
					Next
					fieldSizes = New Integer() {8, -1, 5, 5, 5}
				End If

				rootName = "goodsCode"
			Case Else
				Return False
		End Select

		' Declared outside Try so Finally can close it on every path.
		Dim saver As Database.ISaver = Nothing
		Try
		Select Case exportType
			' The table and its sized fields are declared before opening; fieldSizes is read at
			' each fieldNames index.
			Case FileSystem.FileType.Excel, FileSystem.FileType.Access
				saver = New Database.DatabaseSaver(filename, exportType)
				With CType(saver, Database.DatabaseSaver)
					.AddTable(tableName, True)
					For idx As Integer = 0 To fieldNames.Length - 1
						.AddField(tableName, fieldNames(idx), fieldSizes(idx))
					Next
					.OpenTable(tableName)
				End With

				Exit Select
			' HTML starts with a header row whose values are the field names.
			Case FileSystem.FileType.Html
				saver = New Database.HtmlSaver(filename)

				saver.StartRecord()
				For idx As Integer = 0 To fieldNames.Length - 1
					saver.WriteValue(fieldNames(idx), fieldNames(idx))
				Next
				saver.EndRecord()

				Exit Select
			Case FileSystem.FileType.Text
				saver = New Database.TextSaver(filename)
				DirectCast(saver, Database.TextSaver).Delimiter = ";"
			' dataType (rootName plus "s", for example "goodsCodes") and recordCount are written
			' before the "codes" element opens, and field names get the "c:" prefix that matches
			' the "c" entry in the namespace array.
			Case FileSystem.FileType.Xml
				saver = New Database.XmlSaver(filename, _
				  "dataExchangeFile", rootName, _
				  New String() {Nothing, "http://www.jalvedor.net/xml/schemas/idepweb/2009/DEF.xsd", _
					"c", "http://www.jalvedor.net/xml/schemas/idepweb/2009/Core.xsd"})

				saver.WriteValue("dataType", rootName + "s")
				saver.WriteValue("recordCount", recordSet.Count)
				saver.OpenTable("codes")

				saver.StartRecord()
				saver.OpenTable(rootName)
				For idx As Integer = 0 To fieldNames.Length - 1
					fieldNames(idx) = "c:" + fieldNames(idx)
				Next
		End Select

		' Any type not handled above leaves saver Nothing, and the export reports failure.
		If saver Is Nothing Then
			Return False
		End If

		' This is the last index, so each record array must hold at least fieldNames.Length
		' values.
		Dim fieldCount As Integer = fieldNames.Length - 1

			Dim recordsPerBatch As Integer = 100
			Dim batchCounter As Integer

			' Without a progress bar the batch size is Integer.MaxValue, so the counter never
			' reaches it and Increment is never called on Nothing.
			If Main.ProgressBar Is Nothing Then
				recordsPerBatch = Integer.MaxValue
			Else
				Main.ProgressBar.Configure(1, recordSet.Count, recordsPerBatch, String.Empty)
			End If

			For Each record As String() In recordSet
				batchCounter += 1

				saver.StartRecord()
				If textFormat Then
					' Each text record begins with an unnamed "2" value.
					saver.WriteValue(Nothing, "2")
				End If
				For idx As Integer = 0 To fieldCount
					saver.WriteValue(fieldNames(idx), record(idx))
				Next
				saver.EndRecord()

				' The bar advances once per full batch of 100; 250 records give two increments,
				' and the last 50 are not counted.
				If batchCounter = recordsPerBatch Then
					batchCounter = 0
					Main.ProgressBar.Increment()
				End If
			Next

			' The text trailer turns escaping off and writes "10" and the count padded to 9
			' characters (250 becomes six spaces then "250"); CN8Codes adds three semicolons, and
			' the other tables add a Nothing value.
			If textFormat Then
				Dim recordsFound As String = recordSet.Count.ToString(System.Globalization.CultureInfo.InvariantCulture).PadLeft(9)
				DirectCast(saver, Database.TextSaver).Escaping = False
				saver.StartRecord()
				saver.WriteValue(Nothing, "10")
				saver.WriteValue(Nothing, recordsFound)
				If tableName = "CN8Codes" Then
					saver.WriteValue(Nothing, New String(";"c, 3))
				Else
					saver.WriteValue(Nothing, Nothing)
				End If
				saver.EndRecord()
			End If

		Catch ex As Exception
			' Critical errors are rethrown wrapped; others are reported and the method returns
			' False, and Finally still runs.
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
			Return False
		Finally
			' Closes the saver, resets the progress bar and clears the rows on every exit path,
			' including early returns.
			If Not saver Is Nothing Then
				saver.Close()
				saver = Nothing
			End If
			If Not Main.ProgressBar Is Nothing Then
				Main.ProgressBar.Reset()
			End If
			If Not recordSet Is Nothing Then
				recordSet.Clear()
				recordSet = Nothing
			End If
		End Try

		Return True

	End Function

	''' <summary>
	''' Appends the value's text and, unless WithSeparator is False, a trailing DELIMITER; a Nothing
	''' value throws InvalidDataException, which ConvertImportLog's Catch turns into False.
	''' </summary>
	Private Shared Sub AddInfo(ByVal sb As System.Text.StringBuilder _
	  , ByVal value As Object _
	  , Optional ByVal WithSeparator As Boolean = True)
		If value Is Nothing Then
			Throw New System.IO.InvalidDataException("Value is missing")
		End If
		If sb Is Nothing OrElse value Is Nothing Then
			Return
		End If
		If WithSeparator Then
			sb.Append(value.ToString)
			sb.Append(DELIMITER)
		Else
			sb.Append(value.ToString)
		End If
	End Sub

	''' <summary>
	''' Returns False when ETS is disabled, the source log is missing, the target directory can't be
	''' made, an old target can't be removed, the import type is MultiPsi or Line, or an error
	''' occurs.
	''' </summary>
	Public Shared Function ConvertImportLog() As Boolean
		If Not Context.OverallContext.EtsEnabled Then
			Return False
		End If

		Dim source As String = Deployment.Deploy("ImportLog")
		Dim target As String = Deployment.MemberStateFile("errors", "importLog.txt")

		If Not System.IO.File.Exists(source) Then
			Return False
		End If

		If Not FileSystem.Utility.CreateDirectoryForFile(target) Then
			Localisation.Message.ShowWarning("CantCreateFile", target)
			Return False
		End If

		' The result of DeleteFile is ignored; the existence check that follows decides.
		FileSystem.Utility.DeleteFile(target)
		If System.IO.File.Exists(target) Then
			Return False
		End If

		Dim importLog As Import.Schemas.ImportLog = Nothing
		Dim wr As System.IO.StreamWriter = Nothing

		Dim PsiId As String, CvrId As String, DeclarantId As String
		Dim interimType As String = Nothing, inForm As String = Nothing, toDate As String = Nothing

		Dim summaryCount As Integer, detailCount As Integer

		Try
			importLog = New Import.Schemas.ImportLog

			importLog.ReadXml(source)

			' PeriodType and DeclarationType give the defaults for inForm and interimType, and
			' summary rows may later override them.
			For Each row As Import.Schemas.ImportLog.InformationRow In importLog.Information
				If "ImportType".Equals(row.InfoName) Then
					Select Case row.Description
						Case "MultiPsi", "Line"
							Return False
					End Select
				End If
				If "PeriodType".Equals(row.InfoName) Then
					inForm = row.Description
				End If
				If "DeclarationType".Equals(row.InfoName) Then
					interimType = row.Description
				End If
			Next

			' ASCII with append set to False, so any existing target content is replaced.
			wr = New System.IO.StreamWriter(target, False, System.Text.Encoding.ASCII)
			Dim sb As New System.Text.StringBuilder
			' When TPD is active the declarant comes from the TpdDeclarant setting, otherwise from
			' the current id; a missing value becomes "anonPsi".
			If Context.OverallContext.TpdActive Then
				DeclarantId = Context.OverallContext.LocalSetting("TpdDeclarant")
			Else
				DeclarantId = Context.PsiContext.CurrentId
			End If
			If DeclarantId Is Nothing Then
				DeclarantId = "anonPsi"
			End If
			PsiId = Context.PsiContext.CurrentId
			If PsiId Is Nothing Then
				PsiId = "anonPsi"
			End If
			' Defaults to PsiId and is replaced by the declarant of each summary row that has a
			' period and a flow.
			CvrId = PsiId

			For Each xrow As Import.Schemas.ImportLog.SummaryLogRow In importLog.SummaryLog
				' Such a row writes a "0" header line: a 6-character period gives "M", otherwise
				' "Q", and flow "A" gives import, otherwise export.
				If Not xrow.ReturnPeriod.Length = 0 AndAlso Not xrow.ReturnFlow.Length = 0 Then
					CvrId = xrow.Declarant
					If xrow.ReturnPeriod.Length = 6 Then
						inForm = "M"
					Else
						inForm = "Q"
					End If
					If xrow.ReturnFlow = "A" Then
						interimType = "IntrastatImport"
					Else
						interimType = "IntrastatExport"
					End If
					Dim theYear As Integer = Types.TypeConverter.YearOfPeriod(xrow.ReturnPeriod)
					Dim theMonth As Integer = Types.TypeConverter.MonthOfPeriod(xrow.ReturnPeriod)

					' Month codes map to a quarter's last month (-1 gives 3, -2 gives 6, -3 gives
					' 9, 0 and -4 give 12); 1 to 12 stay as they are and anything else becomes 1.
					Select Case theMonth
						Case 0
							theMonth = 12
						Case -1
							theMonth = 3
						Case -2
							theMonth = 6
						Case -3
							theMonth = 9
						Case -4
							theMonth = 12
						Case 1 To 12
						Case Else
							theMonth = 1
					End Select

					Dim theDate As New System.DateTime(theYear, theMonth, 1)
					' The day is the month's length, so month 3 gives "yyyy-03-31".
					toDate = String.Format(System.Globalization.CultureInfo.InvariantCulture _
					  , "{0:0000}-{1:00}-{2:00}" _
					  , theDate.Year, theDate.Month, System.DateTime.DaysInMonth(theDate.Year, theDate.Month))

					AddInfo(sb, "0")
					AddInfo(sb, DeclarantId)
					AddInfo(sb, PsiId)
					AddInfo(sb, CvrId)
					AddInfo(sb, interimType)
					AddInfo(sb, inForm)
					' The last field has no separator, so the header line doesn't end with ";".
					AddInfo(sb, toDate, False)
					wr.WriteLine(sb.ToString)
					sb.Length = 0
				End If
				' The summary line ends with ";" followed by the delimiter; summaryCount counts
				' only these lines, not the "0" headers.
				If xrow.ErrorCount <> 0 Then
					AddInfo(sb, "2")
					AddInfo(sb, String.Format(System.Globalization.CultureInfo.InvariantCulture _
					  , "CVR: {0}, Fejl: {1}, Stroem: {2}, Inbetr: {3}, Periode: {4}" _
					  , xrow.Declarant, xrow.ErrorCount, xrow.ReturnFlow, xrow.ReturnNumber, xrow.ReturnPeriod))
					AddInfo(sb, ";")
					summaryCount += 1
					wr.WriteLine(sb.ToString)
					sb.Length = 0
				End If
			Next
			' Each detail row becomes one "3" line, and the empty last field leaves a trailing
			' ";".
			For Each xrow As Import.Schemas.ImportLog.DetailsLogRow In importLog.DetailsLog
				AddInfo(sb, "3")
				AddInfo(sb, xrow.Reference)
				AddInfo(sb, String.Format(System.Globalization.CultureInfo.InvariantCulture _
				  , "Inbetr: {0}, Varepost: {1}, Linie: {2}, Mark: {3} Fejl: {4}" _
				  , xrow.ReturnNumber, xrow.LineNumber, xrow.ImportLineNumber, Localisation.ResourceManager.GetCaption(xrow.ErrorField, "FieldName"), xrow.ErrorValue))
				AddInfo(sb, String.Empty)
				wr.WriteLine(sb.ToString)
				sb.Length = 0
				detailCount += 1
			Next
			' The "10" trailer records how many summary and detail lines were written.
			AddInfo(sb, "10")
			AddInfo(sb, summaryCount)
			AddInfo(sb, detailCount)
			AddInfo(sb, String.Empty)
			wr.WriteLine(sb.ToString)
			sb.Length = 0

			' Closed explicitly before returning True; on error the Finally block disposes the
			' writer and the dataset.
			wr.Close()
			wr = Nothing

			Return True
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
			Return False
		Finally
			If Not importLog Is Nothing Then
				importLog.Dispose()
				importLog = Nothing
			End If
			If Not wr Is Nothing Then
				wr.Dispose()
				wr = Nothing
			End If
		End Try

	End Function

End Class
End Namespace
