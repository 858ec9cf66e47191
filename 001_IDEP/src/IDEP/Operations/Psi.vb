' Runs housekeeping on the current Psi database. PerformChecks may recalculate and re-save
' qualifying return headers, then runs the threshold check. Once per Psi, until its Checked flag
' is set, it revalidates the partner, line model and goods code tables and records the checked
' state in the local Declarants table. Each table pass loads rows into a DataSet, evaluates them
' through a field-set record, writes back changed rows and collects invalid keys into one shared
' StringBuilder, which is shown as a single warning. FixLineCountIfNeeded reads each unsent
' header, counts its lines and passes the figures to CompareResultsAndFix, which corrects the
' stored count and renumbers lines without gaps.
#Region "Imports"

Imports IDEP.Context
Imports System.Text
Imports System.Globalization

#End Region

Namespace IDEP.Operations

	''' <summary>
	''' Class that contains a performance method at PSI level
	''' </summary>
	Public NotInheritable Class Psi


		''' <summary>
		''' Checks maxima and partners
		''' </summary>
		''' <param name="localConnection">Existing connection to local database</param>
		''' <param name="currentPsiConnection">Existing connection to current Psi database</param>
		Public Shared Function PerformChecks(ByVal localConnection As Jalvedor.Database.PritalorDataConnection, ByVal currentPsiConnection As Jalvedor.Database.PritalorDataConnection) As Boolean
			' In safe mode nothing is checked or written, and the caller gets False as if no check
			' had run.
			If (OverallContext.SafeMode) Then
				Return False
			End If
			If (PsiContext.IsPresent = False) Then
				Return False
			End If

			' The threshold pass needs both enforcement and a Psi connection; with a Nothing
			' connection it is skipped, while the table validation below falls back to the Psi
			' context's own connection.
			If (OverallContext.EnforceThresholdLimits) Then
				If (currentPsiConnection IsNot Nothing) Then
					Dim daPsi As Jalvedor.Database.PritalorDataAdapter = Nothing
					Dim dsPsi As DataSet = Nothing
					' The cutoff is the year before the latest year, padded to four digits.
					' ReturnPeriod is compared as text, so with latest year Y a period starting
					' with Y, or with Y-1 followed by a month, sorts after the cutoff and is
					' loaded.
					Dim limit As String = (OverallContext.LatestYearInfo.Year - 1).ToString("0000", CultureInfo.InvariantCulture)
					Dim command As String = String.Format( _
							CultureInfo.InvariantCulture, _
							"SELECT * FROM ReturnHeaders WHERE ReturnPeriod > '{0}' ORDER BY ReturnNumber ", _
							limit)
					Try
						daPsi = New Jalvedor.Database.PritalorDataAdapter(currentPsiConnection, command, "ReturnHeaders")
						dsPsi = New DataSet()
						dsPsi.Locale = CultureInfo.InvariantCulture
						daPsi.FillSchema(dsPsi, SchemaType.Mapped)
						daPsi.Fill(dsPsi)

						' Only for the FR member state: rows with column 24 zero or null, column 3
						' not "0", column 2 equal to "D" and column 8 true are loaded one at a
						' time into a single reused HeaderContext, recalculated from
						' "AggregatedLines" and saved.
						If (OverallContext.MemberState = Culture.EU.MemberState.FR) Then
							Dim currentPsi As PsiContext = PsiContext.Current
							Dim hc As New HeaderContext(currentPsi)
							Dim theZero As Decimal = Decimal.Zero
							For Each row As DataRow In dsPsi.Tables(0).Rows
								If (theZero.Equals(row(24)) OrElse row.IsNull(24)) Then
									If ("0".Equals(row(3)) = False) Then
										If ("D".Equals(row(2))) Then
											If (CBool(row(8)) = True) Then
												hc.LoadDataRow(row)
												Header.RecalculateHeader(hc, True, "AggregatedLines")
												hc.Save()
											End If
										End If
									End If
								End If
							Next
						End If

						' Runs for every member state, after the FR recalculation pass if there
						' was one.
						Header.CheckThcExceeded(dsPsi.Tables(0))

						' Only the FR branch writes the DataSet back; for other member states the
						' loaded rows only feed the threshold check.
						If (OverallContext.MemberState = Culture.EU.MemberState.FR) Then
							daPsi.Update(dsPsi)
						End If
					Catch ex As Exception
						' Any failure in the threshold pass is reported with the query text.
						' Critical ones are rethrown wrapped; others end the method with False,
						' and the table validation does not run.
						EH.Handler.Report(ex, command)
						If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
						Return False
					Finally
						If (dsPsi IsNot Nothing) Then dsPsi.Dispose()
						If (daPsi IsNot Nothing) Then daPsi.Dispose()
					End Try
				End If
			End If

			' Table validation runs once per Psi: after Checked is set the method returns False,
			' so True means validation has just run.
			If (PsiContext.Current.Checked) Then
				Return False
			Else
				Dim sbMessage As New StringBuilder()
				' Partner validation is optional, while line models and goods codes are always
				' validated; all of them append to one message.
				If (OverallContext.UsePsiPartners = True) Then
					ValidateTable(currentPsiConnection, "PsiPartners", sbMessage)
				End If
				ValidateTable(currentPsiConnection, "LineModels", sbMessage)
				ValidateTable(currentPsiConnection, "PsiGoodsCodes", sbMessage)
				If (sbMessage.Length <> 0) Then
					Localisation.Message.ShowWarning("InvalidValue", sbMessage.ToString())
				End If
				' The flag is set in memory before it is persisted, so even if the Declarants
				' update fails (that failure is only logged) this session does not validate again.
				PsiContext.Current.Checked = True
				UpdateChecked(localConnection)
				Return True
			End If
		End Function 'PerformChecks

		''' <summary>
		''' Persists the checked flag for the current declarant in the local database and moves its
		''' SequenceNumber past the declarant cache's LastUpdated.
		''' </summary>
		Private Shared Sub UpdateChecked(ByVal connLocal As Jalvedor.Database.PritalorDataConnection)
			' For example, LastUpdated 41 writes SequenceNumber 42.
			Dim sequenceNumber As Int64 = OverallContext.CcDeclarants.LastUpdated + 1
			' Single quotes in the id are doubled so it stays one SQL string literal; rows with
			' IsLocked set are not changed.
			Dim command As String = String.Format(
					CultureInfo.InvariantCulture,
					"UPDATE Declarants " &
					"SET Checked=-1, SequenceNumber={0} " &
					"WHERE Declarant='{1}' AND IsLocked=0",
					sequenceNumber,
					Replace(CStr(PsiContext.CurrentId), "'", "''")
					)
			Dim result As Boolean
			' A Nothing connection falls back to the application-wide connection.
			If (connLocal Is Nothing) Then
				result = OverallContext.Connection.ExecuteSimple(command)
			Else
				result = connLocal.ExecuteSimple(command)
			End If
			If (result = False) Then
				EH.Handler.Log(Nothing, "Could not update setting using command", command)
			End If
		End Sub 'UpdateChecked

		''' <summary>
		''' Builds a template arrival header whose period is MaxYear with "01" appended, then
		''' delegates to the full overload, so records are evaluated in that header's context.
		''' </summary>
		Private Shared Function ValidateTable(ByVal connPsi As Jalvedor.Database.PritalorDataConnection, ByVal tableName As String, ByVal sb As StringBuilder) As Boolean
			Dim hc As New HeaderContext(PsiContext.Current)
			hc.ReturnPeriod = OverallContext.MaxYear & "01"
			hc.ReturnFlow = Types.ReturnFlow.Arrival
			hc.ReturnCategory = PsiContext.Current.CategoryArrival
			hc.ValuesInEuro = OverallContext.IsEmuCountry
			' The Change type is used only when the latest year lists it among its return types;
			' otherwise Normal is used.
			If (OverallContext.LatestYearInfo.CcReturnType.Contains(Types.TypeConverter.ToString(Types.ReturnType.Change))) Then
				hc.ReturnType = Types.ReturnType.Change
			Else
				hc.ReturnType = Types.ReturnType.Normal
			End If
			Return ValidateTable(connPsi, hc, PsiContext.Current, tableName, sb)
		End Function 'ValidateTable

		''' <summary>
		''' Each row is loaded into a field-set record, evaluated, and written back when its values
		''' or validity changed. Invalid keys go into message. For partners, three placeholder VAT
		''' rows are added if absent. Returns False if any row failed evaluation or an exception
		''' occurred.
		''' </summary>
		Private Shared Function ValidateTable(ByVal connPsi As Jalvedor.Database.PritalorDataConnection, ByVal hc As HeaderContext, ByVal pc As PsiContext, ByVal tableName As String, ByVal message As StringBuilder) As Boolean
			Main.ProgressBar.Reset()

			Dim descriptor As String = Localisation.ResourceManager.GetCaption(tableName)
			Dim hasNoError As Boolean = True
			Dim keyField As Validation.AnyField = Nothing
			Dim amendmentField As String

			Dim hasReturnFlow As Boolean
			Dim errorCount As Integer
			Dim record As Validation.InfluenceGroup = Nothing
			Dim da As Jalvedor.Database.PritalorDataAdapter = Nothing
			Dim ds As DataSet = Nothing

			Try
				' The table name chooses the record type, the sort column and the key shown in
				' messages; only LineModels also evaluates its nested line record.
				Select Case (tableName)
					Case "LineModels"
						hasReturnFlow = True
						record = New FieldSets.LineModelRecord(hc, pc)
						amendmentField = "ReturnFlow"
						keyField = DirectCast(record, FieldSets.LineModelRecord).ModelName
					Case "PsiPartners"
						record = New FieldSets.PartnerRecord(pc)
						amendmentField = "PartnerVat"
						keyField = DirectCast(record, FieldSets.PartnerRecord).KeyField
					Case "PsiGoodsCodes"
						record = New FieldSets.GoodsCodeRecord(pc, True)
						amendmentField = "Cn8Code"
						keyField = DirectCast(record, FieldSets.GoodsCodeRecord).KeyField
					Case Else
						amendmentField = String.Empty
				End Select

				' Sorting by IsValid, then by the key column, decides which row of a repeated key
				' is met first.
				Dim command As String =
						String.Format(
						CultureInfo.InvariantCulture,
						"SELECT * FROM {0} ORDER BY IsValid DESC,{1}",
						tableName,
						amendmentField
					)
				If (connPsi Is Nothing) Then
					da = New Jalvedor.Database.PritalorDataAdapter(pc.Connection, command, tableName)
				Else
					da = New Jalvedor.Database.PritalorDataAdapter(connPsi, command, tableName)
				End If

				ds = New DataSet()
				ds.Locale = CultureInfo.InvariantCulture
				da.FillSchema(ds, SchemaType.Mapped)
				da.Fill(ds)
				Dim nRows As Integer = ds.Tables(0).Rows.Count

				Dim reusedFields As New ArrayList()
				Dim hasQv As Boolean
				Dim hasQn As Boolean
				Dim hasQt As Boolean
				Dim partnerRecord As FieldSets.PartnerRecord

				partnerRecord = TryCast(record, FieldSets.PartnerRecord)
				hasQv = False
				hasQn = False
				hasQt = False
				For i As Int32 = 0 To nRows - 1
					' Integer percentage of rows done: row 5 of 20 shows 25.
					Main.ProgressBar.Show((i * 100) \ nRows, descriptor)
					Dim row As DataRow = ds.Tables(0).Rows(i)
					record.LoadDataRow(row)

					If (partnerRecord IsNot Nothing) Then
						Dim vat As String = partnerRecord.KeyField.Value
						' Each flag latches once its placeholder key is seen and is not reset for
						' the rest of the table.
						If (hasQv = False) Then hasQv = (vat = "QV999999999999")
						If (hasQn = False) Then hasQn = (vat = "QN999999999999")
						If (hasQt = False) Then hasQt = (vat = "QT999999999999")
					End If

					' A row with False in column 0 is not evaluated; its key is remembered so any
					' later row with the same key is not saved.
					If (False.Equals(row(0))) Then
						reusedFields.Add(keyField.AnyValue)
					Else
						' For line models the nested line record is evaluated only when the model
						' itself passed, and both must pass.
						Dim hasValidChange As Boolean = record.EvaluateAll(True)
						If (hasReturnFlow) Then
							If (hasValidChange) Then hasValidChange = DirectCast(record, FieldSets.LineModelRecord).LineRecord.EvaluateAll(True)
						End If
						If (hasValidChange = False) Then
							hasNoError = False
							' Only the first ten invalid keys are listed, the eleventh adds "...",
							' and later ones are only counted: 15 errors give ten keys, one
							' ellipsis, then "caption: 15".
							If (errorCount < 10) Then
								message.AppendFormat("{0}{1}", keyField.AnyValue, Environment.NewLine)
							ElseIf (errorCount = 10) Then
								message.Append("...")
								message.Append(Environment.NewLine)
							End If
							errorCount += 1
						End If

						' Locked rows are never written. Other rows are saved when a field changed
						' or when the fresh validity differs from column 0, such as a row stored
						' as valid that now fails.
						If (CBool(row("IsLocked")) = False) Then
							If (record.HasChanges OrElse (hasValidChange.Equals(row(0)) = False)) Then
								If (reusedFields.Contains(keyField.AnyValue) = False) Then
									record.SaveDataRow(row)
								End If
							End If
						End If
					End If
				Next

				' Missing placeholder partners are created after the scan by reusing the last
				' loaded record: its key and name are overwritten, it is evaluated and it is saved
				' into a new row.
				If (partnerRecord IsNot Nothing) Then
					Dim rows As DataRowCollection = ds.Tables(0).Rows
					If (hasQv = False) Then
						Dim row As DataRow = ds.Tables(0).NewRow()
						partnerRecord.KeyField.Value = "QV999999999999"
						partnerRecord.PartnerName.Value = "onbekend/unbekannt/inconnu/unknown"
						partnerRecord.EvaluateAll(True)
						partnerRecord.SaveDataRow(row)
						rows.Add(row)
					End If

					If (hasQn = False) Then
						Dim row As DataRow = ds.Tables(0).NewRow()
						partnerRecord.KeyField.Value = "QN999999999999"
						partnerRecord.PartnerName.Value = "privee/private/privat partner"
						partnerRecord.EvaluateAll(True)
						partnerRecord.SaveDataRow(row)
						rows.Add(row)
					End If

					If (hasQt = False) Then
						Dim row As DataRow = ds.Tables(0).NewRow()
						partnerRecord.KeyField.Value = "QT999999999999"
						partnerRecord.PartnerName.Value = "niet/non/not/nicht registr."
						partnerRecord.EvaluateAll(True)
						partnerRecord.SaveDataRow(row)
						rows.Add(row)
					End If
				End If

				' A single Update pushes all changed and added rows, and the caches are refreshed
				' afterwards.
				da.Update(ds)
				PsiContext.RefreshCaches()

				If (errorCount <> 0) Then
					message.AppendFormat("{0}: {1}{2}", descriptor, errorCount, Environment.NewLine)
				End If

				Return hasNoError
			Catch ex As Exception
				EH.Handler.Report(ex, tableName)
				If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
				Return False
			Finally
				Main.ProgressBar.Reset()
				' The record is disposed with the data objects on every exit, and the progress bar
				' is reset even after a failure.
				If (record IsNot Nothing) Then record.Dispose() : record = Nothing
				If (ds IsNot Nothing) Then ds.Dispose() : ds = Nothing
				If (da IsNot Nothing) Then da.Dispose() : da = Nothing
			End Try

		End Function 'ValidateTable

		''' <summary>
		''' Corrects bug producing wrong line count
		''' </summary>
		Public Shared Sub FixLineCountIfNeeded()
			If (PsiContext.IsPresent = False) Then Return

			Dim sql As String = Nothing
			Dim cmd As Jalvedor.Database.PritalorCommand = Nothing
			Dim reader As Jalvedor.Database.PritalorDataReader = Nothing
			Try
				' Reading all record in psi ReturnHeaders for
				' unsent returns.
				sql = "SELECT ReturnNumber, LineCount FROM ReturnHeaders WHERE IsSent = 0"
				cmd = New Jalvedor.Database.PritalorCommand()
				cmd.Connection = PsiContext.Current.Connection
				cmd.CommandText = sql
				reader = cmd.ExecuteReader()
				' All pairs of return number and stored count are collected, and the reader is
				' closed, before any further statement runs on the same command.
				Dim row As Int32()
				Dim list As New ArrayList()

				' Prepares an array composed by an array of two 
				' integers; all unsent returns should have been checked
				' for consistency here.
				' Extracting data from the database must be done row by 
				' row, so firstly the information is recorded and than
				' processed (eventually),
				Do While (reader.Read() = True)
					row = New Int32() { _
							reader.GetInt32(0), _
							reader.GetInt32(1) _
							}
					list.Add(row)
				Loop

				' Closing resorce.
				reader.Close()
				reader = Nothing

				' for each previously read header...
				For Each i As Int32() In list
					Dim returnNumber As Int32 = i(0)
					Dim lineCount As Int32 = i(1)

					' Extract number of lines for the current return.
					sql = "SELECT COUNT(LineNumber) FROM ReturnLines WHERE ReturnNumber = " & returnNumber
					cmd.CommandText = sql
					Dim countValue As Int32 = 0

					' Number of counts as extracted in the database.
					Dim scalar As Object = cmd.ExecuteScalar()
					If (scalar IsNot DBNull.Value) Then
						countValue = CInt(scalar)
					End If

					' Finding the maximum line number used in the
					' current return
					sql = "SELECT MAX(LineNumber) FROM ReturnLines WHERE ReturnNumber = " & returnNumber.ToString(CultureInfo.InvariantCulture)
					cmd.CommandText = sql

					' If at least one line is present and maxLine is the
					' highest line number, than countValue = maxLine.
					Dim scalarMax As Object = cmd.ExecuteScalar()
					' With no lines MAX is DBNull and maxline stays 0, which matches a count of 0,
					' so an empty return only has its header count checked.
					Dim maxline As Int32 = 0
					If (scalarMax IsNot DBNull.Value) Then
						maxline = CInt(scalarMax)
					End If
					' Argument order matters: the actual count goes into the lineCount parameter
					' and the header's stored count into headerLineCount.
					CompareResultsAndFix(maxline, countValue, lineCount, returnNumber, cmd)
				Next
			Catch ex As Exception
				EH.Handler.Report(ex, sql)
				If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
			Finally
				' Closing resource if necessary.
				If (reader IsNot Nothing) Then
					reader.Close()
					reader = Nothing
				End If
				If (cmd IsNot Nothing) Then
					cmd.Dispose()
					cmd = Nothing
				End If
			End Try
		End Sub 'FixLineCountIfNeeded

		' Compares available results and fixes constraints if needed.
		Private Shared Sub CompareResultsAndFix(ByVal maxline As Int32, _
				ByVal lineCount As Int32, _
				ByVal headerLineCount As Int32, _
				ByVal headerNumber As Int32, _
				ByVal cmd As Jalvedor.Database.PritalorCommand)

			Dim sql As String = Nothing

			' First, check if the header's line count field is
			' different from the number of actual lines; if so,
			' fix it.
			If (lineCount <> headerLineCount) Then
				sql = "UPDATE ReturnHeaders SET LineCount = {0} WHERE ReturnNumber = {1}"
				cmd.CommandText = String.Format( _
						CultureInfo.InvariantCulture, _
						sql, _
						lineCount.ToString(CultureInfo.InvariantCulture), _
						headerNumber _
						)
				cmd.ExecuteNonQuery()
				EH.Handler.Log(Nothing, "Fixed count (1)", headerNumber, lineCount, headerLineCount)
			End If

			' With gap-free numbering the highest number equals the count, so any gap triggers the
			' renumbering.
			If (lineCount <> maxline) Then
				Dim doProceed As Boolean
				Try
					' The temporary table pairs each old line number with a COUNTER column that
					' numbers inserted rows in turn.
					sql = "CREATE TABLE hop ( LineNumber NUMBER , MyNumber COUNTER )"
					cmd.CommandText = sql
					' If table is successfully created ...
					doProceed = (cmd.ExecuteNonQuery() <> -99)
					If (doProceed) Then
						' ... proceeds to 
						' insert all line numbers in the new temporary 
						' table; new line number will be stored here and
						' serves like a pointer.
						sql = "INSERT INTO hop(LineNumber) SELECT LineNumber FROM ReturnLines WHERE ReturnNumber = {0} ORDER BY LineNumber"
						' Inserting in LineNumber order makes the counter follow the old order:
						' old 1, 2, 5 receive 1, 2, 3.
						cmd.CommandText = String.Format(CultureInfo.InvariantCulture, sql, headerNumber)
						cmd.ExecuteNonQuery()

						' and link numbers as new, gap-free line 
						' numbers 
						sql = "UPDATE  " & _
								"(SELECT ReturnLines.LineNumber, MyNumber " & _
								"FROM ReturnLines INNER JOIN hop" & _
								" ON hop.LineNumber = ReturnLines.LineNumber" & _
								" WHERE ReturnNumber = {0} " & _
								" ) " & _
								"SET ReturnLines.LineNumber = MyNumber "
						cmd.CommandText = String.Format(CultureInfo.InvariantCulture, sql, headerNumber)
						cmd.ExecuteNonQuery()
					Else
						' if table cannot be created, it is still there!
						' Deletes a temporary table if already present.
						sql = "DROP TABLE hop"
						cmd.CommandText = sql
						cmd.ExecuteNonQuery()
					End If
					EH.Handler.Log(Nothing, "Fixed count (2)", headerNumber, lineCount, maxline)
				Catch ex As Exception
					EH.Handler.Report(ex, sql)
					If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
				Finally
					' After a successful creation the temporary table is dropped whether or not
					' renumbering succeeded, so the next return can create it again.
					If (doProceed = True) Then
						sql = "DROP TABLE hop"
						cmd.CommandText = sql
						cmd.ExecuteNonQuery()
					End If
				End Try
			End If
		End Sub 'CompareResultsAndFix

		''' <summary>
		''' All members are Shared, and this private constructor keeps instances from being created
		''' outside the class.
		''' </summary>
		Private Sub New()
		End Sub 'New

	End Class 'Psi

End Namespace 'IDEP.Operations
