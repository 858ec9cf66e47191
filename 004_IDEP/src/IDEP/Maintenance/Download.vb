' Imports declarant data from another installation's member-state folder into this installation.
' Perform checks the chosen folder, closes every form and runs the full closedown, marks the
' folder with download.mem, calls Merge, then writes the log and restarts. Merge reads each
' declarant row from the source local.mdb and passes the reader to MergePsi. For a new declarant,
' MergePsi builds a database from the template and fills its Declarants row; for a known one, it
' appends the source returns under fresh numbers and copies missing reference rows. Perform sets
' _directory and _tngMode before Merge, and all three methods append to _info and _summary.
Imports System.IO
Imports System.Globalization
Imports IDEP.Screens
Imports IDEP.FileSystem
Imports Jalvedor
Imports Jalvedor.Functions
Imports Jalvedor.Database
Imports IDEP.Culture
Imports IDEP.Strings
Imports System.Text

Namespace IDEP.Maintenance
	Public NotInheritable Class Download
		Implements IDisposable

'------------------------------------------------------------------------------------------------------------------------

		Private _logFile As String = Path.ChangeExtension(Deployment.Deploy("DownloadLog"), ".txt")
		''' <summary>
		''' Detailed log text built up across Perform, Merge and both MergePsi overloads; Perform
		''' appends it to the log file after Merge has closed its Logger on the same file.
		''' </summary>
		Private _info As New StringBuilder
		''' <summary>
		''' One line per declarant (its formatted code, with "*" when it was added); Perform shows
		''' at most its first 120 characters when done.
		''' </summary>
		Private _summary As New StringBuilder
		''' <summary>
		''' True when the source folder holds edi.mdb; this decides the declarant query, the columns
		''' written back, the connection passed to UpgradePsi and whether StatisticalFormulas is
		''' copied.
		''' </summary>
		Private _tngMode As Boolean

		''' <summary>
		''' Ordinals must match the column order of Merge's SELECT: 0 to 12 are always selected, 13
		''' to 18 only outside _tngMode. MergePsi reads columns by these values and uses the member
		''' names as column names in its UPDATE.
		''' </summary>
		Private Enum FieldMap As Integer
			Declarant
			Organisation
			StreetAddress
			PostCode
			PostalDistrict
			ContactPerson
			ContactPhone
			ContactFax
			ContactEmail
			Recipient
			RecipientReference
			AgreementId
			AuthenticationCode

			CategoryArrival
			CategoryDispatch
			DefaultNationalRegion
			LastReturnNumber
			TotalArrival
			TotalDispatch
		End Enum

		''' <summary>
		''' Returns True only when the merge ran and the log was written; a failed declarant still
		''' returns True, with the failure shown in the log. Any early return still passes through
		''' the Finally block, which restarts the application and releases the maintenance lock.
		''' </summary>
		Public Function Perform() As Boolean

			Dim window As String = Localisation.ResourceManager.GetCaption("Download")
			Dim downloadFile As String = Nothing
			Dim stream As StreamWriter = Nothing

			Dim signalLockFailure As Boolean
			Dim lockDone As Boolean

			Try
				' Takes the maintenance lock; every later exit releases it in Finally.
				If Not Operations.Support.MaintenanceOperationPossible("Download") Then Return False

				' A cancelled folder prompt yields Nothing and ends here.
				_directory = Prompt.GetDirectory(Nothing, Localisation.ResourceManager.GetCaption("ChooseWinPackage"))
				If _directory Is Nothing Then Return False

				Dim state As String = Deployment.MemberState.ToString

				' Stays True only when the folder has no local.mdb, so the Finally block then
				' warns that no information was found.
				signalLockFailure = True

				' Appends the member-state subfolder unless the path already ends in it, ignoring
				' case: with state FR, "D:\Pkg" becomes "D:\Pkg\FR", while "D:\pkg\fr" is kept.
				If Not _directory.ToUpper(CultureInfo.InvariantCulture).EndsWith("\" + state) Then
					_directory += "\" + state
				End If

				If Not File.Exists(Path.Combine(_directory, "local.mdb")) Then Return False

				signalLockFailure = False

				' Refuses to download from this installation's own member-state folder, compared
				' without regard to case.
				If String.Compare(Deployment.MemberStateDirectory(), _directory, True, CultureInfo.InvariantCulture) = 0 Then
					Localisation.Message.ShowWarning("InvalidWinVersion", window, _directory)
					Return False
				End If

				' An .ldb file is a Jet lock file of an open database, and a .mem file is the
				' marker this method writes, so either one means the folder is in use.
				If (Directory.GetFiles(_directory, "*.mem").Length <> 0) OrElse (Directory.GetFiles(_directory, "*.ldb").Length <> 0) Then
					Localisation.Message.ShowWarning("NotExclusive", window, _directory)
					Return False
				End If

				' The log is deleted and then checked, so each download starts a fresh log; if the
				' delete did not take effect, the run stops.
				If Not FileSystem.Utility.CreateDirectoryForFile(_logFile) Then
					Localisation.Message.ShowWarning("CantCreateFile", _logFile)
					Return False
				End If

				FileSystem.Utility.DeleteFile(_logFile)

				If File.Exists(_logFile) Then
					Localisation.Message.ShowWarning("ErrorAction", _logFile)
					Return False
				End If

				' Saves the work area before closing down; Finally restores it once the closedown
				' has been tried.
				WorkArea.Save()

				If Not ViewX.Manager.CloseAllForms Then Return False

				' lockDone becomes True whether or not the closedown succeeds, so WorkArea.Restore
				' runs in both cases.
				Dim closedOk As Boolean = Context.OverallContext.FullClosedown
				If Not closedOk Then lockDone = True

				If Not closedOk Then Return False

				lockDone = True

				' Marker file that makes a concurrent download see a .mem file and refuse this
				' folder; Finally deletes it.
				downloadFile = Path.Combine(_directory, "download.mem")
				stream = New StreamWriter(downloadFile, False, Encoding.Default)
				stream.WriteLine("Downloading from " + Deployment.MemberStateDirectory())
				stream.Close()
				stream = Nothing

				' The timestamp uses the invariant culture, so the log's date layout does not
				' depend on user settings.
				_info.AppendFormat(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
				_info.Append(Environment.NewLine)

				_info.Append(window)
				_info.Append(Environment.NewLine)
				_info.AppendFormat(CultureInfo.InvariantCulture, " {0} {1}", Localisation.ResourceManager.GetCaption("Destination"), Deployment.MemberStateDirectory())
				_info.Append(Environment.NewLine)
				_info.AppendFormat(CultureInfo.InvariantCulture, " {0} {1}", Localisation.ResourceManager.GetCaption("Source"), _directory)
				_info.Append(Environment.NewLine)

				' Must be set before Merge, which reads _tngMode at every step.
				_tngMode = File.Exists(Path.Combine(_directory, "edi.mdb"))

				' Merge returns False if any declarant failed, but it keeps processing the rest.
				Dim ok As Boolean = Merge()

				_info.Append(window + ": ")

				If ok Then
					_info.Append(Localisation.Constants.Yes)
				Else
					_info.Append(Localisation.Constants.No)
				End If
				_info.Append(Environment.NewLine)

				' Opened in append mode, because Merge's Logger has already written to the same
				' file.
				stream = New StreamWriter(_logFile, True, Encoding.Default)
				stream.WriteLine(_info.ToString)
				stream.Close()
				stream = Nothing

				Dim summary As String
				' Caps the text given to the confirmation dialog at 120 characters.
				If _summary.Length > 120 Then
					summary = _summary.ToString.Substring(0, 120)
				Else
					summary = _summary.ToString
				End If

				' Opening the log is offered only if the user confirms.
				If Localisation.Message.Confirm("DownloadComplete", summary) Then ShowLog()

				Return True

			Catch e As Exception
				' Errors are reported; critical ones are wrapped and rethrown (Finally still
				' runs), others make the method return False.
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e)
				Return False

			Finally

				' Runs on every exit, including the early returns taken before FullClosedown was
				' called.
				Context.OverallContext.RestartAfterClosedown()

				If lockDone Then WorkArea.Restore()

				If stream IsNot Nothing Then
					stream.Close()
					stream = Nothing
				End If

				' Fires only when the chosen folder lacked local.mdb.
				If signalLockFailure Then Localisation.Message.ShowWarning("NoInformation", window, _directory)

				FileSystem.Utility.DeleteFile(downloadFile)

				Operations.Support.ReleaseLock()
			End Try
		End Function

		''' <summary>
		''' Rebuilds the same path as _logFile, so it can be called without an instance; returns
		''' False when no log exists yet.
		''' </summary>
		Public Shared Function ShowLog() As Boolean

			Dim fileName As String = Path.ChangeExtension(Deployment.Deploy("DownloadLog"), ".txt")

			Try
				If File.Exists(fileName) Then
					' Opens the log with the application associated with .txt files.
					System.Diagnostics.Process.Start(fileName)
					Return True
				End If
				Return False

			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e)
				Return False
			End Try
		End Function


		'------------------------------------------------------------------------------------------------------------------------
		' Logic
		'------------------------------------------------------------------------------------------------------------------------

		Private Const CopyReturnLines As String = "" +
			"INSERT INTO ReturnLines ( " +
				"ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, IsLocked, " +
				"DeclarantReference, [Procedure], " +
				"PartnerVat, PartnerCountry, OriginCountry, " +
				"TransactionCodeA, TransactionCodeB, TransportMode, Port, Region, " +
				"DeliveryTerms, DeliveryFreeText, " +
				"LocationId, LocationDescription, " +
				"PsiGoodsCode, CN8Code, AdditionalCode, GoodsDescription, " +
				"UnitQualifier, SupplementaryUnits, NetMass, Formula, " +
				"CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " +
				"StatisticalValueForeign, StatisticalValue, " +
				"NumberOfConsignments, " +
				"ChangeDate, ChangeUser ) " +
			"SELECT " +
			"{2} AS NewReturnNumber, " +
				"LineNumber, AggregatedLineNumber, IsValid, IsLocked, " +
				"DeclarantReference, [Procedure], " +
				"PartnerVat, PartnerCountry, OriginCountry, " +
				"TransactionCodeA, TransactionCodeB, TransportMode, Port, Region, " +
				"DeliveryTerms, DeliveryFreeText, " +
				"LocationId, LocationDescription, " +
				"PsiGoodsCode, CN8Code, AdditionalCode, GoodsDescription, " +
				"UnitQualifier, SupplementaryUnits, NetMass, Formula, " +
				"CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " +
				"StatisticalValueForeign, StatisticalValue, " +
				"NumberOfConsignments, " +
				"ChangeDate, ChangeUser " +
			"FROM [{0}].ReturnLines " +
			"WHERE ReturnNumber = {1}" +
		""

		''' <summary>
		''' Same placeholders as CopyReturnLines: {0} is the source database, {1} the source return
		''' number and {2} the new return number written to every copied row.
		''' </summary>
		Private Const CopyAggLines As String = "" +
			"INSERT INTO AggregatedLines ( " +
				"ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, IsLocked, " +
				"DeclarantReference, [Procedure], " +
				"PartnerVat, PartnerCountry, OriginCountry, " +
				"TransactionCodeA, TransactionCodeB, TransportMode, Port, Region, " +
				"DeliveryTerms, DeliveryFreeText, " +
				"LocationId, LocationDescription, " +
				"PsiGoodsCode, CN8Code, AdditionalCode, GoodsDescription, " +
				"UnitQualifier, SupplementaryUnits, NetMass, Formula, " +
				"CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " +
				"StatisticalValueForeign, StatisticalValue, " +
				"NumberOfConsignments, " +
				"ChangeDate, ChangeUser ) " +
			"SELECT " +
				"{2} AS NewReturnNumber, " +
				"LineNumber, AggregatedLineNumber, IsValid, IsLocked, " +
				"DeclarantReference, [Procedure], " +
				"PartnerVat, PartnerCountry, OriginCountry, " +
				"TransactionCodeA, TransactionCodeB, TransportMode, Port, Region, " +
				"DeliveryTerms, DeliveryFreeText, " +
				"LocationId, LocationDescription, " +
				"PsiGoodsCode, CN8Code, AdditionalCode, GoodsDescription, " +
				"UnitQualifier, SupplementaryUnits, NetMass, Formula, " +
				"CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " +
				"StatisticalValueForeign, StatisticalValue, " +
				"NumberOfConsignments, " +
				"ChangeDate, ChangeUser " +
			"FROM [{0}].AggregatedLines " +
			"WHERE ReturnNumber = {1}" +
		""

		''' <summary>
		''' Copies the header row; MergePsi runs it after both line copies, using the same three
		''' placeholders.
		''' </summary>
		Private Const CopyReturns As String = "" +
			"INSERT INTO ReturnHeaders ( " +
				"ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, " +
				"ReferenceReturn, DocumentID, IsLocked, IsCorrect, IsApproved, " +
				"IsArchived, IsSent, SendDate, SendUser, SendMedium, " +
				"ApprovedStatus, IsFirstReturn, IsLastReturn, ValuesInEuro, " +
				"LastItemNumber, LineCount, AggregatedLineCount, UnitsTotal, NetMassTotal, " +
				"InvoiceTotal, StatisticalTotal ) " +
			"SELECT " +
				"{2} AS NewReturnNumber, " +
				"ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, " +
				"ReferenceReturn, DocumentID, IsLocked, IsCorrect, IsApproved, " +
				"IsArchived, IsSent, SendDate, SendUser, SendMedium, " +
				"ApprovedStatus, IsFirstReturn, IsLastReturn, ValuesInEuro, " +
				"LastItemNumber, LineCount, AggregatedLineCount, UnitsTotal, NetMassTotal, " +
				"InvoiceTotal, StatisticalTotal " +
			"FROM [{0}].ReturnHeaders " +
			"WHERE ReturnNumber = {1}" +
		""

		''' <summary>
		''' {0} source database, {1} table, {2} key column. The LEFT JOIN with "Is Null" keeps only
		''' source rows whose key is not yet in the target, and IsValid = -1 (Jet's True) limits the
		''' copy to valid rows. OtherTable.* needs both tables to have the same column layout.
		''' </summary>
		Private Const CopyData As String = "" +
			"INSERT INTO {1} " +
			"SELECT DISTINCT OtherTable.* " +
			"FROM [{0}].{1} AS OtherTable LEFT JOIN {1} ON OtherTable.{2} = {1}.{2} " +
			"WHERE {1}.{2} Is Null AND OtherTable.IsValid = -1" +
		""

		''' <summary>
		''' Doubles single quotes for use in quoted SQL literals, so O'Neil becomes O''Neil; Nothing
		''' becomes an empty string.
		''' </summary>
		Private Shared Function SqlText(value As String) As String
			If value Is Nothing Then Return String.Empty
			Return value.Replace("'", "''")
		End Function

		''' <summary>
		''' Returns the new last return number for an existing declarant. It returns -1 when a file
		''' is missing, the declarant database cannot be opened or an error occurs.
		''' </summary>
		Private Function MergePsi(psi As String, source As String, target As String) As Integer
			' Both files must exist: source is the declarant database in the package, target is
			' the local one.
			If Not File.Exists(source) OrElse Not File.Exists(target) Then Return -1

			' Remembers the progress bar value so Finally can restore it for Merge's per-declarant
			' count.
			Dim max As Integer = Main.ProgressBar.Value

			_info.Append(Environment.NewLine)
			' The source is attached by path inside [..] in each statement, so every query runs on
			' the target connection.
			Dim sourceDb As String = Strings.Utility.AddSqlPassword(source)

			Dim connection As PritalorDataConnection = Nothing
			Dim ds As DataSet = Nothing
			Dim adapter As PritalorDataAdapter = Nothing

			Dim skippedMsg As String = " ~" + Localisation.ResourceManager.GetCaption("Skipped") + "~ "
			Dim archivedMsg As String = " ~" + Localisation.ResourceManager.GetCaption("IsArchived") + "~ "
			Dim sentMsg As String = " ~" + Localisation.ResourceManager.GetCaption("IsSent") + "~ "
			Dim addMsg As String = " ~" + Localisation.ResourceManager.GetCaption("Add") + "~ "
			Dim correctMsg As String = Localisation.ResourceManager.GetCaption("IsCorrect")
			Dim approvedMsg As String = Localisation.ResourceManager.GetCaption("IsApproved")

			Dim skipped As Integer
			Dim added As Integer
			Dim lastReturnNumber As Integer

			Try
				Main.ProgressBar.Show(0, psi)
				Main.ProgressBar.Increment(True)

				' Starts numbering from the stored LastReturnNumber, or 0 when no value is stored.
				Dim obj As Object = _dbLocal.Execute("SELECT LastReturnNumber FROM Declarants WHERE Declarant='" + SqlText(psi) + "'")
				If obj Is Nothing OrElse obj Is DBNull.Value Then
					lastReturnNumber = 0
				Else
					lastReturnNumber = obj
				End If

				connection = New PritalorDataConnection("Psi", psi)
				connection.Open()

				If connection.State <> ConnectionState.Open Then
					Localisation.Message.ShowWarning("NoPermission", psi)
					Return -1
				End If

				' The target's highest return number wins if it is larger. Example: stored 40, MAX
				' 42, so copied returns get 43, 44 and so on.
				obj = connection.Execute("SELECT MAX(ReturnNumber) FROM ReturnHeaders")
				If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
					Dim retnNumber As Integer = obj
					If retnNumber > lastReturnNumber Then
						lastReturnNumber = retnNumber
					End If
				End If

				' Ordered by period, so new numbers rise in period order.
				Dim selectCmd As String = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, IsArchived, IsSent, ReturnPeriod, ReturnFlow, IsCorrect, IsApproved FROM [{0}].ReturnHeaders ORDER BY ReturnPeriod", sourceDb)

				adapter = New PritalorDataAdapter(connection, selectCmd, "ReturnHeaders")
				ds = New DataSet
				ds.Locale = CultureInfo.InvariantCulture
				adapter.Fill(ds)

				For Each r As DataRow In ds.Tables(0).Rows
					Main.ProgressBar.Increment(True)

					Dim originalRetn As Integer = Rows.Utility.GetInteger(r, 0)
					_info.Append(Formatters.FormatReturnNumber(originalRetn))

					Dim isArchived As Boolean = Rows.Utility.GetBoolean(r, 1)
					Dim isSent As Boolean = Rows.Utility.GetBoolean(r, 2)

					' Archived returns are never copied.
					If isArchived Then
						skipped += 1

						_info.Append(skippedMsg)
						_info.Append(archivedMsg)

					ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.FR AndAlso isSent Then
						' In the French member state, returns already sent are skipped as well;
						' elsewhere they are copied and marked as sent in the log.
						skipped += 1

						_info.Append(skippedMsg)
						_info.Append(sentMsg)

					Else
						' Each copied return takes the next free number; the source number is kept
						' only in the log.
						lastReturnNumber += 1

						added += 1

						_info.Append(" -> ")
						_info.Append(Formatters.FormatReturnNumber(lastReturnNumber))
						_info.Append(" ")
						_info.Append(Formatters.FormatReturnPeriod(Rows.Utility.GetString(r, 3)))
						_info.Append(" ")
						_info.Append(Formatters.FormatReturnFlow(Rows.Utility.GetString(r, 4)))

						If Rows.Utility.GetBoolean(r, 5) Then
							_info.Append(" ")
							_info.Append(correctMsg)
						End If

						If Rows.Utility.GetBoolean(r, 6) Then
							_info.Append(" ")
							_info.Append(approvedMsg)
						End If

						If isSent Then
							_info.Append(" ")
							_info.Append(sentMsg)
						End If

						' Copies detail lines, then aggregated lines, then the header, all under
						' the new number.
						selectCmd = String.Format(CultureInfo.InvariantCulture, CopyReturnLines, sourceDb, originalRetn, lastReturnNumber)
						connection.ExecuteSimple(selectCmd)

						selectCmd = String.Format(CultureInfo.InvariantCulture, CopyAggLines, sourceDb, originalRetn, lastReturnNumber)
						connection.ExecuteSimple(selectCmd)

						selectCmd = String.Format(CultureInfo.InvariantCulture, CopyReturns, sourceDb, originalRetn, lastReturnNumber)
						connection.ExecuteSimple(selectCmd)
					End If

					_info.Append(Environment.NewLine)
				Next

				_info.Append(Environment.NewLine)
				_info.Append(skippedMsg & skipped)
				_info.Append(Environment.NewLine)

				_info.Append(addMsg & added)
				_info.Append(Environment.NewLine)

				Main.ProgressBar.Increment(True)
				' MinMaxRanges is copied without the IsValid filter.
				selectCmd = String.Format(CultureInfo.InvariantCulture, CopyData, sourceDb, "MinMaxRanges", "CN8Code").Replace("AND OtherTable.IsValid = -1", String.Empty)
				connection.ExecuteSimple(selectCmd)

				Main.ProgressBar.Increment(True)
				' Each reference table adds only entries whose key (FactorName, PsiGoodsCode,
				' ModelName, FormulaName) is not yet present.
				selectCmd = String.Format(CultureInfo.InvariantCulture, CopyData, sourceDb, "NetMassFactors", "FactorName")
				connection.ExecuteSimple(selectCmd)

				Main.ProgressBar.Increment(True)
				selectCmd = String.Format(CultureInfo.InvariantCulture, CopyData, sourceDb, "PsiGoodsCodes", "PsiGoodsCode")
				connection.ExecuteSimple(selectCmd)

				Main.ProgressBar.Increment(True)
				' Partners are grouped by IsValid and VAT number, so each VAT number inserts one
				' row, using the first PartnerName found; IsLocked is set to 0.
				selectCmd = String.Format(CultureInfo.InvariantCulture, "" +
				"INSERT INTO PsiPartners (IsValid, PartnerVat, PartnerName, IsLocked) " +
				"SELECT OtherTable.IsValid, OtherTable.PartnerVat, OtherTable.DummyName, 0 As IsLocked " +
				"FROM (  " +
				"SELECT DISTINCT IsValid,PartnerVat,FIRST(PartnerName) AS DummyName, 0 " +
				"  FROM [{0}].PsiPartners  " +
				" AS OtherTable  " +
				" WHERE OtherTable.IsValid = -1  " +
				" GROUP BY OtherTable.IsValid, OtherTable.PartnerVat " +
				") AS OtherTable" +
				" LEFT JOIN PsiPartners ON OtherTable.PartnerVat = PsiPartners.PartnerVat " +
				"WHERE PsiPartners.PartnerVat Is Null" +
			"", sourceDb)
				connection.ExecuteSimple(selectCmd)


				Main.ProgressBar.Increment(True)
				selectCmd = String.Format(CultureInfo.InvariantCulture, CopyData, sourceDb, "LineModels", "ModelName")
				connection.ExecuteSimple(selectCmd)

				Main.ProgressBar.Increment(True)
				' StatisticalFormulas is copied only outside _tngMode.
				If Not _tngMode Then
					selectCmd = String.Format(CultureInfo.InvariantCulture, CopyData, sourceDb, "StatisticalFormulas", "FormulaName")
					connection.ExecuteSimple(selectCmd)
				End If

				' With nothing copied, this is still the larger of the stored and existing maximum
				' numbers.
				Return lastReturnNumber

			Catch e As Exception
				EH.Handler.Report(e, source, target)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e)
				Return -1

			Finally
				If connection IsNot Nothing Then
					connection.Dispose()
					connection = Nothing
				End If

				If ds IsNot Nothing Then
					ds.Dispose()
					ds = Nothing
				End If

				If adapter IsNot Nothing Then
					adapter.Dispose()
					adapter = Nothing
				End If
				' Puts the progress bar back to Merge's count after it was reset for this
				' declarant.
				Main.ProgressBar.Show(max)
			End Try
		End Function

		''' <summary>
		''' Handles the declarant on the reader's current row; Merge must not advance the reader
		''' until this returns. Any failure is logged and returns False without stopping Merge.
		''' </summary>
		Private Function MergePsi(reader As PritalorDataReader) As Boolean
			Dim psi As String = Nothing

			Try
				psi = reader.GetString(0)
				' A declarant already in the current context is merged; any other is added from
				' the template.
				Dim isAdd As Boolean = Not Context.OverallContext.CcDeclarants.Contains(psi)

				' Despite the name, this is the local database file checked with File.Exists and
				' copied over.
				Dim targetDirectory As String = Deployment.Deploy("Psi", psi)

				Dim psiDir As String = Path.Combine(_directory, "psi")
				' Source database path: <source>\psi\<declarant>.mdb.
				Dim sourceDirectory As String = Path.ChangeExtension(Path.Combine(psiDir, psi), ".mdb")
				Dim templateFile As String = Deployment.Deploy("Psi")

				If Not File.Exists(sourceDirectory) Then

					_info.Append(Localisation.ResourceManager.GetMessage("FileDoesNotExist") + " " + sourceDirectory)
					_info.Append(Environment.NewLine)

					Return False
				End If

				_info.AppendFormat(CultureInfo.InvariantCulture, "{0} {1}", Localisation.ResourceManager.GetCaption("Psi"), Formatters.FormatPsi(psi))
				_summary.Append(Formatters.FormatPsi(psi))

				Dim sql As String
				Dim ok As Boolean
				Dim fields As String

				If isAdd Then
					_info.Append(" ")
					_info.Append(Localisation.ResourceManager.GetCaption("Add") + " ")
					' The "*" marks added declarants in the summary shown at the end.
					_summary.Append("*")

					' Keeps one backup: any older .bak is deleted before the existing file is
					' renamed.
					If File.Exists(targetDirectory) Then
						Dim backup As String = targetDirectory + ".bak"
						FileSystem.Utility.DeleteFile(backup)
						FileSystem.Utility.Rename(targetDirectory, backup)
					End If

					' In each of these failure branches ok keeps its default False, so the
					' ErrorAction warning below is shown too.
					If Not FileSystem.Utility.CreateDirectoryForFile(targetDirectory) Then
						Localisation.Message.ShowWarning("CantCreateDirectory", targetDirectory)
						_info.Append(Localisation.ResourceManager.GetMessage("CantCreateDirectory") + " " + targetDirectory)

					ElseIf File.Exists(targetDirectory) Then
						Localisation.Message.ShowWarning("ValueAlreadyExists", targetDirectory)
						_info.Append(Localisation.ResourceManager.GetMessage("ValueAlreadyExists") + " " + targetDirectory)

					ElseIf Not FileSystem.Utility.CopyFile(templateFile, targetDirectory) Then
						Localisation.Message.ShowWarning("CantCreateFile", targetDirectory)
						_info.Append(Localisation.ResourceManager.GetMessage("CantCreateFile") + " " + targetDirectory)

					Else
						' Inserts a placeholder row (organisation "temp_name") so the UPDATE below
						' has a row to change; it runs before the upgrade.
						sql = String.Format(CultureInfo.InvariantCulture, "INSERT INTO Declarants (Declarant, Organisation, Checked, IsLocked) VALUES ('{0}', '{1}', {2}, {3})", SqlText(psi), "temp_name", 0, 0)
						_dbLocal.ExecuteSimple(sql)

						' In _tngMode the upgrade also gets the open local connection.
						If _tngMode Then
							ok = UpgradePsi.UpgradePsiDatabase(sourceDirectory, targetDirectory, psi, _dbLocal.Connection)
						Else
							ok = UpgradePsi.UpgradePsiDatabase(sourceDirectory, targetDirectory, psi, Nothing)
						End If

						If ok Then
							fields = String.Empty

							If Not _tngMode Then

								fields = String.Empty

								' Filled only outside _tngMode, where Merge selected columns 13 to
								' 18. These match the FieldMap ordinals.
								fields += "  CategoryArrival='" + SqlText(reader.GetString(13)) + "'"
								fields += ", CategoryDispatch='" + SqlText(reader.GetString(14)) + "'"
								fields += ", DefaultNationalRegion='" + SqlText(reader.GetString(15)) + "'"
								fields += ", LastReturnNumber=" + CStr(reader.GetDecimal(16))
								' Rounding to 0 places keeps a decimal separator out of the SQL;
								' Decimal.Round rounds halves to even, so 12.5 gives 12 and 13.5
								' gives 14.
								fields += ", TotalArrival=" + CStr(Decimal.Round(reader.GetDecimal(17), 0))
								fields += ", TotalDispatch=" + CStr(Decimal.Round(reader.GetDecimal(18), 0))
							End If

							' Runs from Organisation (1) to AuthenticationCode (12); Declarant (0)
							' is the WHERE key. A comma goes in only when text came before.
							For fld As FieldMap = 1 To 12
								If fields.Length > 0 Then
									fields += ", "
								End If

								fields += fld.ToString + "='" + SqlText(reader.GetString(fld)) + "' "
							Next

							sql = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET {1} WHERE Declarant='{0}'", SqlText(psi), fields)

							' Every ";" in the statement, values included, becomes "." before it
							' runs.
							sql = sql.Replace(";", ".")

							ok = _dbLocal.ExecuteSimple(sql)

						End If
					End If
				Else
					' An existing declarant keeps its details; only LastReturnNumber is updated,
					' with the value the other overload returns (-1 means failure).
					Dim lastReturnNumber As Integer = MergePsi(psi, sourceDirectory, targetDirectory)
					If lastReturnNumber < 0 Then
						ok = False
					Else
						fields = "LastReturnNumber=" + CStr(lastReturnNumber)

						sql = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET {1} WHERE Declarant='{0}'", SqlText(psi), fields)
						ok = _dbLocal.ExecuteSimple(sql)
					End If
				End If

				_summary.Append(Environment.NewLine)
				_info.Append(Environment.NewLine)

				' Failures raise a warning for each declarant and add to the log.
				If Not ok Then
					Localisation.Message.ShowWarning("ErrorAction", psi)
					_info.Append(Localisation.ResourceManager.GetMessage("ErrorAction"))
					_info.Append(Environment.NewLine)
				End If

				Return ok

			Catch e As Exception
				EH.Handler.Report(e, psi)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e, psi)
				Return False
			End Try
		End Function

		''' <summary>
		''' Returns False when either local.mdb cannot be opened or when any declarant fails;
		''' otherwise True. Finally disposes the readers and connections, detaches the logger from
		''' UpgradePsi and resets the progress bar.
		''' </summary>
		Private Function Merge() As Boolean
			Dim connection As PritalorDataConnection = Nothing
			Dim command As PritalorCommand = Nothing
			Dim reader As PritalorDataReader = Nothing
			Dim ok As Boolean = True

			Dim logger As Logger = Nothing

			Try
				' _logFile already ends in .txt, so the Logger writes to the same file Perform
				' later appends to.
				logger = New Logger(Path.ChangeExtension(_logFile, ".txt"))
				UpgradePsi.Logger = logger
				logger.Text = Localisation.ResourceManager.GetCaption("Download")

				' _dbLocal is this installation's local database; MergePsi needs it to be open.
				_dbLocal = New PritalorDataConnection("Local")
				_dbLocal.Open()

				If _dbLocal.State <> ConnectionState.Open Then
					Localisation.Message.ShowWarning("NoPermission", "Local.mdb")
					Return False
				End If

				' The source local.mdb is opened by path from the package folder.
				connection = New PritalorDataConnection
				connection.RawConnectionString = Strings.Utility.ConstructConnectString(Path.Combine(_directory, "local.mdb"), True)
				connection.Open()

				If connection.State <> ConnectionState.Open Then
					Localisation.Message.ShowWarning("NoPermission", Path.Combine(_directory, "local.mdb"))
					Return False
				End If

				command = New PritalorCommand
				command.Connection = connection

				Dim sqlCmd As String
				Dim fields As String = "Declarant, Organisation, StreetAddress, PostCode, PostalDistrict, ContactPerson, ContactPhone, ContactFax, ContactEmail, Recipient, RecipientReference, AgreementId, AuthenticationCode"

				' In _tngMode only declarants with TPDdetails=0 are read, and only the 13 base
				' columns.
				If _tngMode Then
					sqlCmd = "SELECT {0} FROM Declarants WHERE TPDdetails=0"
				Else
					sqlCmd = "SELECT {0} FROM Declarants"
					fields += ", CategoryArrival, CategoryDispatch, DefaultNationalRegion, LastReturnNumber, TotalArrival, TotalDispatch"
				End If

				command.CommandText = String.Format(CultureInfo.InvariantCulture, sqlCmd, fields)

				Dim max As Integer
				' The count covers all source declarants, even those the _tngMode filter leaves
				' out, so the bar may not reach its maximum.
				Dim obj As Object = connection.Execute("SELECT COUNT(*) FROM Declarants")
				If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then max = obj

				Main.ProgressBar.Configure(0, max, 1, logger.Text)

				reader = command.ExecuteReader()

				' The reader stays on each row while MergePsi reads it by FieldMap ordinal.
				Do While reader.Read
					Dim psi As String = reader.GetString(0)
					Main.ProgressBar.Increment(psi)

					logger.WriteLine(psi)

					' One failure sets ok but does not stop the loop.
					If Not MergePsi(reader) Then ok = False
				Loop
				reader.Close()

				logger.WriteHeader("~OperationComplete")
				logger.CloseLog()

				Return ok

			Catch e As Exception
				EH.Handler.Report(e, _directory)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e, _directory)
				Return False

			Finally
				If reader IsNot Nothing Then
					reader.Dispose()
					reader = Nothing
				End If

				If command IsNot Nothing Then
					command.Dispose()
					command = Nothing
				End If

				If _dbLocal IsNot Nothing Then
					_dbLocal.Dispose()
					_dbLocal = Nothing
				End If

				If connection IsNot Nothing Then
					connection.Dispose()
					connection = Nothing
				End If

				' Clears the shared logger set at the start so UpgradePsi stops writing to this
				' log.
				UpgradePsi.Logger = Nothing

				If logger IsNot Nothing Then
					logger.Dispose()
					logger = Nothing
				End If

				Main.ProgressBar.Reset()
			End Try
		End Function

		''' <summary>
		''' The source member-state folder, set by Perform and read by Merge and MergePsi.
		''' </summary>
		Dim _directory As String
		''' <summary>
		''' Open only during Merge, which disposes it and sets it to Nothing in its Finally block.
		''' </summary>
		Dim _dbLocal As PritalorDataConnection

		''' <summary>
		''' Releases _dbLocal if it is still set, for example when Merge did not finish.
		''' </summary>
		Private Sub Dispose(disposing As Boolean)
			If disposing Then
				If _dbLocal IsNot Nothing Then
					_dbLocal.Dispose()
					_dbLocal = Nothing
				End If
			End If
		End Sub

		''' <summary>
		''' Suppresses finalization after disposing, in line with the IDisposable pattern.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

	End Class
End Namespace
