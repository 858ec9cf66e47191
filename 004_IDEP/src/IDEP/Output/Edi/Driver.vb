' Produces official declaration output for approved, unsent returns by reading header and line
' rows from each declarant's (PSI's) database and passing them to one generator. The generator is
' chosen at construction: PT member state or one-gate output override the requested kind. The
' expected call order is: construct, optionally set MailServerAddress, call Configure, call the
' public Generate, then Dispose. The public Generate wraps interchanges around the private
' Generate overload, which opens the PSI database, selects header rows and calls GenerateMessage
' for each row. GenerateMessage loads the header, filters and numbers the return, checks line
' counts and streams the lines through the generator. Everything about the current interchange and
' return is held in the shared DataPort, which the generator also reads.
Imports System.Globalization
Imports Jalvedor.Database
Imports IDEP.Context

Namespace IDEP.Output.Edi
	Public Class Driver
		Implements IDisposable

		''' <summary>
		''' With None, or any value outside the three Cases, the constructor's Select assigns no
		''' generator; only the PT and one-gate paths ignore the kind.
		''' </summary>
		Public Enum OutputKind
			None
			Xml
			Edifact
			Vies
		End Enum

		''' <summary>
		''' Return-number range used by the private Generate when a single PSI is processed; leaving
		''' both at zero disables the range filter.
		''' </summary>
		Private _fromNumber As Integer
		Private _toNumber As Integer
		''' <summary>
		''' When True, the public Generate iterates every cached declarant and ignores the
		''' return-number range.
		''' </summary>
		Private _allPsis As Boolean
		Private _bar As Gui.Controls.ProgressBarProvider
		Private _generator As IGenerator
		Private _logger As Logger
		''' <summary>
		''' Phase label and step counter, shown on the progress bar as "PSI phase step/steps", with
		''' one step per PSI.
		''' </summary>
		Private _phase As String
		Private _step, _steps As Integer
		''' <summary>
		''' Set only when the Vies kind selects the VIES text generator; it changes header
		''' selection, ETS filtering, row locking and line skipping.
		''' </summary>
		Private _viesMode As Boolean
		Private _oneGateOutput As Boolean
		''' <summary>
		''' Shared with the generator, so the header, identifiers and counters set here are what the
		''' generator writes out.
		''' </summary>
		Private _data As DataPort
		''' <summary>
		''' Loaded lazily on the first PT simplified return and then reused for every later return,
		''' since the recipient is fixed by Configure.
		''' </summary>
		Private _collectingCenter As Party
		''' <summary>
		''' Prepared once here; GetReferenceNumber attaches the current connection and parameter
		''' value on each call.
		''' </summary>
		Private _getRefNumberCommand As PritalorCommand
		''' <summary>
		''' Opened per PSI by the private Generate and closed in its Finally, so it is only valid
		''' while that PSI's returns are being processed.
		''' </summary>
		Private _connection As PritalorDataConnection

		''' <summary>
		''' The timestamp is fixed once here and reused by the logger and the interchange
		''' identifier, so every message of one run shares it.
		''' </summary>
		Public Sub New(ByVal kind As OutputKind, ByVal oneGateOutput As Boolean)
			_data = New DataPort
			_data.Timestamp = DateTime.Now
			_oneGateOutput = oneGateOutput

			' 1GATE hardcoded KLUDGE!!!
			If OverallContext.MemberState = Culture.EU.MemberState.PT Then
				' The PT member state is tested first, so it takes precedence over both one-gate
				' output and the requested kind.
				_generator = New PTGenerator
			ElseIf _oneGateOutput Then
				_generator = New OneGateGenerator
			Else

				' Instantiate the proper generator
				Select Case kind
					Case OutputKind.Edifact
						_generator = New EdifactGenerator
					Case OutputKind.Xml
						_generator = New XmlGenerator
					Case OutputKind.Vies
						_generator = New ViesTextGenerator
						_viesMode = True
				End Select

			End If

			' The generator must be assigned before this line, because it is handed the same
			' DataPort instance the driver fills.
			_generator.DataPort = _data
			_logger = New Logger(_data.Timestamp)

			' A positional "?" parameter, bound by name in GetReferenceNumber.
			_getRefNumberCommand = New PritalorCommand
			_getRefNumberCommand.CommandType = CommandType.Text
			_getRefNumberCommand.CommandText = "SELECT DocumentId FROM ReturnHeaders WHERE ReturnNumber=?"
			_getRefNumberCommand.AddParameter("ReturnNumber", GetType(Integer))
		End Sub

		'Implémentation de Dispose selon le modèle créé par Visual Basic.
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' Only managed members are released; the progress bar is reset rather than disposed
			' because it is supplied by the caller.
			If disposing Then
				If Not _getRefNumberCommand Is Nothing Then
					_getRefNumberCommand.Dispose()
					_getRefNumberCommand = Nothing
				End If
				If Not _generator Is Nothing Then
					_generator.Dispose()
					_generator = Nothing
				End If
				If Not _logger Is Nothing Then
					_logger.Dispose()
					_logger = Nothing
				End If
				If Not _bar Is Nothing Then
					_bar.Reset()
				End If
				_data = Nothing
				_bar = Nothing
				_collectingCenter = Nothing
				Utility.ClosePsiDatabase(_connection)
				_connection = Nothing
			End If
		End Sub

		' Cette code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Dispose.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Ne modifiez pas ce code. Insérez votre code de nettoyage dans la routine Dispose(ByVal disposing As Boolean).
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Public Sub Configure(ByVal allPsis As Boolean, ByVal fromReturn As Integer, ByVal toReturn As Integer, _
			ByVal recipient As String, ByVal bar As Gui.Controls.ProgressBarProvider)

			_allPsis = allPsis
			_fromNumber = fromReturn
			_toNumber = toReturn
			_bar = bar

			If Not bar Is Nothing Then
				' Progress runs from 1 to 100 in steps of 1; GenerateMessage increments it once
				' per return and once per 50 lines.
				_bar.Configure(1, 100, 1, Nothing)
			End If

			_data.Recipient = recipient
			' With TPD active the sender is a configured declarant setting; otherwise it is the
			' current PSI, even when all PSIs are processed.
			If OverallContext.TpdActive Then
				_data.Sender = OverallContext.LocalSetting("TpdDeclarant")
			Else
				_data.Sender = PsiContext.CurrentId
			End If

			' The mail server address is copied only at this point, so MailServerAddress must be
			' set before Configure for it to reach an EDIFACT generator.
			Dim eg As EdifactGenerator = TryCast(_generator, EdifactGenerator)
			If eg IsNot Nothing Then
				eg.MailServerAddress = _MailServerAddress
			End If

		End Sub

		''' <summary>
		''' Builds ReferenceNumber for credit notes, store and delete returns from the PSI, period
		''' and flow, followed by the DocumentId of the referenced return.
		''' </summary>
		Private Sub GetReferenceNumber()
			' Substring(2) drops the first two characters of the period; for example "201403"
			' becomes "1403".
			Dim prefix As String = _data.Psi & _
				_data.HeaderContext.ReturnPeriod.Substring(2) & _
				Types.TypeConverter.ToString(_data.HeaderContext.ReturnFlow)

			Try
				Dim returnNumber As Integer = _data.HeaderContext.ReferenceReturn
				_getRefNumberCommand.Connection = _connection
				_getRefNumberCommand("ReturnNumber") = returnNumber
				Dim obj As Object = _getRefNumberCommand.ExecuteScalar

				' When the referenced return has no stored DocumentId, or is not found, the
				' formatted referenced return number is used instead.
				If obj Is Nothing OrElse obj Is Convert.DBNull Then
					_data.ReferenceNumber = prefix & Formatters.FormatReturnNumber(returnNumber)
				Else
					_data.ReferenceNumber = String.Concat(prefix, obj)
				End If
			Catch e As Exception
				' Non-critical errors are reported and swallowed, so generation of the message
				' continues.
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e)
			End Try
		End Sub

		''' <summary>
		''' Sets DocumentId and MessageNumber according to member state; FI and the default branch
		''' use the same PSI + period + flow + DocumentId scheme.
		''' </summary>
		Private Sub GenerateDocumentIdAndMessageNumber()
			Select Case OverallContext.MemberState
				Case Culture.EU.MemberState.FI
					_data.DocumentId = Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber)
					_data.MessageNumber = _data.Psi & _
						_data.HeaderContext.ReturnPeriod.Substring(2) & _
						Types.TypeConverter.ToString(_data.HeaderContext.ReturnFlow) & _
						_data.DocumentId

				Case Culture.EU.MemberState.FR
					' Zero-padded to six digits: return 42 gives "000042", which is used for both
					' fields.
					_data.DocumentId = _data.HeaderContext.ReturnNumber.ToString("000000", CultureInfo.InvariantCulture)
					_data.MessageNumber = _data.DocumentId

				Case Culture.EU.MemberState.SE
					' The SE identifier uses a daily counter that UpdateCounters resets to 0 on a
					' new day, so the first message of a day carries "00".
					Dim i As Integer = OverallContext.IncrementalNumber

					'=معرّف الرسالة
					Dim yyDDD, refnum As String
					Dim year As Integer = DateTime.Now.Year - 2000
					yyDDD = String.Format(CultureInfo.InvariantCulture, "{0:000}", DateTime.Now.DayOfYear)
					' Agreement id, then years since 2000 without padding, then the three-digit
					' day of the year, then the two-digit counter; for example, year offset 5, day
					' 45 and counter 3 give the agreement id followed by "504503".
					_data.DocumentId = OverallContext.AgreementId & year & yyDDD & String.Format(CultureInfo.InvariantCulture, "{0:00}", i)
					_data.MessageNumber = _data.DocumentId

					'=تغيير التسلسل
					i = (i + 1) Mod 100
					If i = 0 Then i = 1
					OverallContext.IncrementalNumber = i
					'?هل يوجد رقم مرجعي?
					'=الرقم المرجعي
					refnum = _data.HeaderContext.DocumentId
					' A header DocumentId that differs from the formatted return number overrides
					' both fields, but the counter has already advanced.
					If Not refnum Is Nothing AndAlso refnum.Length > 0 AndAlso refnum <> Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber) Then
						_data.DocumentId = refnum
						_data.MessageNumber = refnum
					End If

				Case Else
					_data.DocumentId = Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber)
					_data.MessageNumber = _data.Psi & _
						_data.HeaderContext.ReturnPeriod.Substring(2) & _
						Types.TypeConverter.ToString(_data.HeaderContext.ReturnFlow) & _
						_data.DocumentId
			End Select
		End Sub

		''' <summary>
		''' Returns True, after setting ErrorMessage, when a PT return of the simplified category
		''' (Extra "3") goes to a collecting centre that does not allow simplified returns.
		''' </summary>
		Private Function ExPT_DisallowSimplified() As Boolean
			If OverallContext.MemberState = Culture.EU.MemberState.PT Then
				' The cache key is the character whose code equals the ReturnCategory enum value.
				Dim cat As Caching.CacheItem = _data.HeaderContext.YearInfo.CcReturnCategory.Item(Convert.ToChar(CInt(_data.HeaderContext.ReturnCategory)).ToString)
				If cat IsNot Nothing Then
					' Simplified
					If cat.Extra = "3" Then
						If _collectingCenter Is Nothing Then
							_collectingCenter = New Party(PartyKind.CollectingCentre, _data.Recipient)
						End If
						If Not _collectingCenter.SimplifiedAllowed Then
							_data.ErrorMessage = Localisation.Message.GetMessage("NoSimplifiedAllowed", _data.Recipient, Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber), Formatters.FormatPsi(_data.Psi))
							Return True
						End If
					End If
				End If
			End If
			' Nothing converts to False for a Boolean, so every other case allows the return.
			Return Nothing
		End Function

		''' <summary>
		''' True means the message was written or the return was deliberately skipped; False makes
		''' the private Generate unlock the row and stop processing this PSI.
		''' </summary>
		Private Function GenerateMessage(ByVal row As DataRow) As Boolean
			Dim returnNumber As Integer
			Dim reader As PritalorDataReader = Nothing
			Dim command As PritalorCommand = Nothing

			Try
				If Not _bar Is Nothing Then
					_bar.Increment()
				End If

				' Reset clears the previous return's state from the shared DataPort before the new
				' header row is loaded.
				_data.Reset()
				_data.HeaderContext.LoadDataRow(row)

				' When the period is mismatched and the return's category is not known for that
				' year, the first category whose key is not "0" or "F" replaces it.
				If _data.HeaderContext.PeriodMismatch Then
					Dim ccCat As Caching.CacheItem = _data.HeaderContext.YearInfo.CcReturnCategory.Item(Convert.ToChar(CInt(_data.HeaderContext.ReturnCategory)))
					If ccCat Is Nothing Then
						For Each ccCat In _data.HeaderContext.YearInfo.CcReturnCategory
							If ccCat.Key <> "0" AndAlso ccCat.Key <> "F" Then
								_data.HeaderContext.ReturnCategory = (Types.TypeConverter.ToReturnCategory(ccCat.Key))
								Exit For
							End If
						Next
					End If


				End If

				returnNumber = _data.HeaderContext.ReturnNumber

				' With ETS enabled, returns are split: VIES output skips Detailed, ETS and Null
				' returns, and other output skips Fiscal returns; both skips count as success.
				If OverallContext.EtsEnabled Then
					If _viesMode Then
						If _data.HeaderContext.ReturnCategory = Types.ReturnCategory.Detailed OrElse _
							_data.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS OrElse _
							_data.HeaderContext.ReturnCategory = Types.ReturnCategory.Null Then
							' Exclude the _lines which will go to Fiscal
							Return True
						End If
					Else
						If _data.HeaderContext.ReturnCategory = Types.ReturnCategory.Fiscal Then Return True
					End If
				End If

				' Remove lines flagged as "to be processed by Fiscal (ETS)"
				If OverallContext.EtsEnabled AndAlso Not _viesMode AndAlso _data.HeaderContext.ReturnCategory = Types.ReturnCategory.Combined Then
					' Each line is rounded half up before summing: values of 10.4 and 2.6 subtract
					' 10 + 3 = 13.
					Dim query As String = String.Format(CultureInfo.InvariantCulture,
													"SELECT {0}, {1}, {2} FROM ReturnLines WHERE ReturnNumber={3} AND  ( IsNull(Cn8Code) or Cn8Code = '' )",
													"SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
													"SUM(INT(StatisticalValue+0.5)) AS SumOfStatisticalValue",
													"SUM(INT(NetMass+0.5)) AS SumofNetMass",
													returnNumber)
					Dim command2 As New PritalorCommand With {.Connection = _connection, .CommandText = query}
					Dim reader2 As PritalorDataReader = Nothing
					Try
						reader2 = command2.ExecuteReader

						If reader2.Read Then
							_data.HeaderContext.InvoiceTotal -= Convert.ToDecimal(reader2.GetDouble(0))
							_data.HeaderContext.StatisticalTotal -= Convert.ToDecimal(reader2.GetDouble(1))
							_data.HeaderContext.NetMassTotal -= Convert.ToDecimal(reader2.GetDouble(2))
						End If
					Finally
						If reader2 IsNot Nothing Then reader2.Close()
						command2.Dispose()
					End Try
				End If

				' A disallowed simplified return yields False, stopping output for this PSI with
				' ErrorMessage already set.
				If ExPT_DisallowSimplified() Then
					Return Nothing
				End If

				'=رقم مرجع للفاتورة
				If _data.HeaderContext.ReturnType = Types.ReturnType.CreditNote OrElse _
					_data.HeaderContext.ReturnType = Types.ReturnType.Store OrElse _
					_data.HeaderContext.ReturnType = Types.ReturnType.Delete Then
					GetReferenceNumber()
				End If

				GenerateDocumentIdAndMessageNumber()

				' The message is counted before the prologue runs, so the count includes a message
				' whose prologue or later checks fail.
				_data.MessageCount += 1

				If Not _generator.MessagePrologue() Then
					Return Nothing
				End If

				Dim tableName As String

				' LU ETS returns always read the raw lines; otherwise, the year's aggregation
				' setting chooses between aggregated and raw lines.
				If OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso
					_data.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
					tableName = "ReturnLines"
				ElseIf _data.HeaderContext.YearInfo.UseAggregation Then
					tableName = "AggregatedLines"
				Else
					tableName = "ReturnLines"
				End If

				Dim sql As String = String.Format(CultureInfo.InvariantCulture,
				 "SELECT COUNT(*) FROM {0} WHERE ReturnNumber={1}", tableName, returnNumber)
				' The same COUNT query is run through the ADO recordset and through the
				' connection, and the two results must agree before output starts.
				Dim rst As ADODB.Recordset = _connection.AdoConnection.Execute(sql)
				Dim officialCount, countCount As Integer
				If rst Is Nothing OrElse rst.EOF Then
					officialCount = 0
				Else
					officialCount = CInt(rst.Fields(0).Value)
				End If
				If rst IsNot Nothing Then rst.Close()

				Dim o As Object = _connection.Execute(sql)
				If o Is Nothing OrElse o Is Convert.DBNull Then
					countCount = 0
				Else
					countCount = Convert.ToInt32(o, CultureInfo.InvariantCulture)
				End If

				' Up to 20 retries 500 ms apart, about 10 seconds in all, re-read only the
				' connection count until it matches the recordset count.
				Dim retryCount As Integer = 20
				Do While countCount <> officialCount AndAlso retryCount > 0
					System.Diagnostics.Trace.WriteLine("Official Output Count Retry #" & retryCount & " " & CStr(countCount) & " vs. " & CStr(officialCount) & " PSI:" & _data.Psi, " " & CStr(_data.HeaderContext.ReturnNumber))
					System.Threading.Thread.Sleep(500)
					o = _connection.Execute(sql)
					If o Is Nothing OrElse o Is Convert.DBNull Then
						countCount = 0
					Else
						countCount = Convert.ToInt32(o, CultureInfo.InvariantCulture)
					End If
					retryCount -= 1
				Loop

				If countCount <> officialCount Then
					_data.ErrorMessage &= "[Count (1) mismatch - " & _data.Psi & " " & _data.HeaderContext.ReturnNumber & "]"
					EH.Handler.Log(Nothing, _data.ErrorMessage, CStr(countCount) & " vs. " & CStr(officialCount))
					Return Nothing
				End If

				' Second check: the database count must equal the line count recorded in the
				' header, using the same table choice as above.
				If OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso
				   _data.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
					officialCount = _data.HeaderContext.LineCount
				ElseIf _data.HeaderContext.YearInfo.UseAggregation Then
					officialCount = _data.HeaderContext.AggregatedLineCount
				Else
					officialCount = _data.HeaderContext.LineCount
				End If
				' A delete return must have no lines.
				If _data.HeaderContext.ReturnType = Types.ReturnType.Delete Then officialCount = 0

				If countCount <> officialCount Then
					_data.ErrorMessage &= "[Count (2) mismatch - " & _data.Psi & " " & _data.HeaderContext.ReturnNumber & "]"
					EH.Handler.Log(Nothing, _data.ErrorMessage, CStr(countCount) & " vs. " & CStr(officialCount))
					Return Nothing
				End If

				command = New PritalorCommand
				command.Connection = _connection
				' Lines are read in LineNumber order, and the open reader is handed to the
				' generator, which reads the current row on each ProcessLine call.
				command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0} WHERE ReturnNumber={1} ORDER BY LineNumber", tableName, returnNumber)
				reader = command.ExecuteReader
				_generator.StartProcessingLines(reader)

				Dim loopOk As Boolean = True

				Do While reader.Read And loopOk
					Dim skip As Boolean = False
					' With ETS enabled, VIES output skips lines with an empty value in column 6,
					' and other output skips lines where columns 19 and 36 are both empty; skipped
					' lines are not counted.
					If OverallContext.EtsEnabled Then
						If _viesMode Then
							skip = String.IsNullOrEmpty(reader.GetString(6))
						Else
							Dim y As String = reader.GetString(19)
							Dim ps As String = reader.GetString(36)
							skip = String.IsNullOrEmpty(y) AndAlso String.IsNullOrEmpty(ps)
						End If
					End If

					If Not skip Then
						_data.LineCount += 1
						If Not _bar Is Nothing AndAlso _data.LineCount Mod 50 = 0 Then
							_bar.Increment()
						End If
						loopOk = _generator.ProcessLine()
					End If
				Loop

				' Called even when ProcessLine failed, so the generator can close its line section
				' before the failure is returned.
				_generator.EndProcessingLines()

				If Not loopOk Then
					Return Nothing
				End If

				If Not _generator.MessageEpilogue() Then
					Return Nothing
				End If

				' Only a fully written message is logged, together with header columns 2, 3, 4 and
				' 1 and the message sequence number.
				_logger.LogReturn(_data.Psi, returnNumber, rows.Utility.GetString(row, 2), rows.Utility.GetString(row, 3), rows.Utility.GetString(row, 4), rows.Utility.GetString(row, 1), _data.DocumentId, _data.MessageCount)
				Return True

			Catch e As Exception
				' Non-critical errors become a False result; critical ones are rethrown wrapped
				' with the return number.
				EH.Handler.Report(e, returnNumber)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e, returnNumber)
				Return Nothing
			Finally
				If Not command Is Nothing Then
					command.Dispose()
					command = Nothing
				End If
				If Not reader Is Nothing Then
					reader.Close()
					reader.Dispose()
					reader = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Processes one PSI and returns True when every selected return succeeded, or when there
		''' was nothing to do; False on the first failure.
		''' </summary>
		Private Function Generate(ByVal fromReturn As Integer, ByVal toReturn As Integer) As Boolean
			If Not _bar Is Nothing Then
				_bar.Increment(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}/{3}", _data.Psi, _phase, _step, _steps))
			End If

			' A PSI whose database cannot be opened counts as a failure.
			_connection = Utility.OpenPsiDatabase(_data.Psi)
			If _connection Is Nothing Then Return Nothing

			Dim noRows As Boolean
			Dim criteria As String = String.Empty


			' For example, 5 and 9 add " AND ReturnNumber >=5 AND ReturnNumber<=9"; 0 and 0 select
			' every approved unsent return.
			If fromReturn + toReturn > 0 Then
				criteria = String.Format(CultureInfo.InvariantCulture, " AND ReturnNumber >={0} AND ReturnNumber<={1}", fromReturn, toReturn)
			End If

			Dim sql As String
			' VIES output additionally requires the header to be locked already, and it does not
			' lock rows itself below.
			If _viesMode Then
				sql = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE (IsApproved=-1 AND IsSent=0 {0} AND IsLocked=-1) ORDER BY ReturnNumber", criteria)
			Else
				sql = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE (IsApproved=-1 AND IsSent=0 {0} ) ORDER BY ReturnNumber", criteria)
			End If

			Dim adapter As PritalorDataAdapter = Nothing
			Dim ds As DataSet = Nothing

			Try
				adapter = New PritalorDataAdapter(_connection, sql, "ReturnHeaders")
				ds = New DataSet
				' Invariant culture keeps data-set comparisons independent of the user's locale.
				ds.Locale = CultureInfo.InvariantCulture
				adapter.FillSchema(ds, SchemaType.Mapped)
				adapter.Fill(ds)
				noRows = ds.Tables(0).Rows.Count = 0

				' A blocked BE PSI returns True, so the caller treats it as processed even though
				' nothing was written.
				If ExBE4_DontAllowOfficialOutputIllegalPsi(Not noRows) Then
					Return True
				End If

				noRows = True
				For Each row As DataRow In ds.Tables(0).Rows
					' Outside VIES mode, a row that cannot be locked is skipped silently and does
					' not affect the result.
					If _viesMode OrElse adapter.LockRecord(True, row) Then
						If Not GenerateMessage(row) Then
							adapter.LockRecord(False, row)
							noRows = False
							Exit For
						Else
							noRows = True
						End If
					End If
				Next

			Catch e As Exception
				EH.Handler.Report(e, fromReturn, toReturn)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e, fromReturn, toReturn)
				Return Nothing
			Finally
				If Not adapter Is Nothing Then
					adapter.Dispose()
					adapter = Nothing
				End If
				If Not ds Is Nothing Then
					ds.Dispose()
					ds = Nothing
				End If
				' The connection is closed after every PSI, whatever the outcome, and the field is
				' cleared for the next PSI.
				Utility.ClosePsiDatabase(_connection)
				_connection = Nothing
			End Try

			' Despite its name, noRows here holds the success flag: True unless a message failed.
			Return noRows
		End Function


		'/* Pré condition : si retour à sortir, alors PSI est +12 caractères (nouvel ID fiscal)
		'/* Post condition : Message: corriger l'ID fiscal
		'function = alors interdit la production de retours
		Private Function ExBE4_DontAllowOfficialOutputIllegalPsi(ByVal returnsToOutPut As Boolean) As Boolean
			' Triggers only when there are returns to output, for BE, with a PSI longer than 12
			' characters; it shows a warning rather than setting ErrorMessage.
			If returnsToOutPut AndAlso OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso _data.Psi.Length > 12 Then
				Localisation.Message.ShowWarning("FixDeclarantId", Formatters.FormatPsi(_data.Psi))
				Return True
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Run for SE and FI only: a new day resets the SE message counter to 0, and a new month
		''' restarts interchange numbering at 1.
		''' </summary>
		Private Shared Sub UpdateCounters()
			Dim lastLogin As DateTime = OverallContext.LastLogin
			Dim today As DateTime = DateTime.Now
			If lastLogin.DayOfYear <> today.DayOfYear Then OverallContext.IncrementalNumber = 0
			If lastLogin.Month <> today.Month Then OverallContext.LastInterchangeNumber = 1

			OverallContext.LastLogin = today
		End Sub

		''' <summary>
		''' Filled only for one-gate output; it maps each PSI to its generated file name and is
		''' Nothing otherwise.
		''' </summary>
		Public ReadOnly Property FileList As Dictionary(Of String, String)
			Get
				Return _fileList
			End Get
		End Property
		Private _fileList As Dictionary(Of String, String)

		Public Function Generate() As Boolean
			Try
				' Cache refresh is suspended for the whole run so that declarant and category
				' lookups stay stable; the Finally block restores it.
				Caching.CacheManager.SuspendPeriodicRefresh = True
				_phase = "I"

				If _allPsis Then
					_steps = OverallContext.CcDeclarants.Count
				Else
					_steps = 1
				End If
				_step = 1

				If OverallContext.MemberState = Culture.EU.MemberState.SE Or OverallContext.MemberState = Culture.EU.MemberState.FI Then UpdateCounters()

				Dim intch As Integer = OverallContext.LastInterchangeNumber
				' Workstation, then the timestamp as yyMM, then the two-digit interchange number;
				' number 7 gives "07".
				_data.InterchangeId = String.Format(CultureInfo.InvariantCulture, "{0}{1:yyMM}{2:00}", OverallContext.Workstation, _data.Timestamp, intch)

				' Without one-gate output there is one interchange around all PSIs; with it, each
				' PSI gets its own prologue and epilogue.
				If Not _oneGateOutput AndAlso Not _generator.InterchangePrologue() Then Return Nothing

				Dim errOcc As Boolean

				If _allPsis Then
					For Each item As Caching.CacheItem In OverallContext.CcDeclarants
						_data.Psi = item.Key

						If _oneGateOutput AndAlso Not _generator.InterchangePrologue() Then Return Nothing

						' All-PSIs mode ignores the configured return range, and the first failing
						' PSI stops the loop.
						If Generate(0, 0) Then
							_data.Psis.Add(_data.Psi)
						Else
							errOcc = True
							Exit For
						End If

						_step += 1

						' A one-gate file is recorded only if the generator reports that something
						' was written for this PSI.
						If _oneGateOutput Then
							If Not _generator.InterchangeEpilogue() Then Return Nothing

							If DirectCast(_generator, OneGateGenerator).SomethingWritten Then
								If _fileList Is Nothing Then _fileList = New Dictionary(Of String, String)
								_fileList.Add(_data.Psi, _generator.FileName)
							End If
						End If
					Next
				Else
					If _oneGateOutput AndAlso Not _generator.InterchangePrologue() Then Return Nothing

					_data.Psi = PsiContext.CurrentId
					If Generate(_fromNumber, _toNumber) Then
						_data.Psis.Add(_data.Psi)
					Else
						errOcc = True
					End If

					' Single-PSI one-gate output records its file even when nothing was written or
					' the PSI failed.
					If _oneGateOutput Then
						If Not _generator.InterchangeEpilogue() Then Return Nothing
						_fileList = New Dictionary(Of String, String)
						_fileList.Add(_data.Psi, _generator.FileName)
					End If

				End If

				' Success needs at least one PSI processed without error.
				Dim success As Boolean = _data.Psis.Count > 0 And Not errOcc

				If Not _bar Is Nothing Then
					_bar.Show(99, String.Empty)
				End If

				If Not _oneGateOutput AndAlso Not _generator.InterchangeEpilogue() Then Return Nothing

				' The interchange number advances only after a successful run that wrote messages,
				' wrapping from 99 to 0.
				If success AndAlso _data.MessageCount <> 0 Then
					intch = (intch + 1) Mod 100
					OverallContext.LastInterchangeNumber = intch
				End If



				Return success

			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then Throw New EH.AppException(e)
				' Nothing converts to False, so non-critical errors simply report failure to the
				' caller.
				Return Nothing
			Finally
				Caching.CacheManager.SuspendPeriodicRefresh = False
			End Try
		End Function

		''' <summary>
		''' Holds the accumulated error text from the last return processed, including count
		''' mismatch and PT simplified messages.
		''' </summary>
		Public ReadOnly Property ErrorMessage() As String
			Get
				Return _data.ErrorMessage
			End Get
		End Property

#Region "Get and Set properties"
		Public ReadOnly Property Logger() As Logger
			Get
				Return _logger
			End Get
		End Property

		Public ReadOnly Property MessageCount() As Integer
			Get
				Return _data.MessageCount
			End Get
		End Property

		''' <summary>
		''' Delegates to the generator, so it reflects the last file the generator produced.
		''' </summary>
		Public ReadOnly Property FileName() As String
			Get
				Return _generator.FileName
			End Get
		End Property

		Public ReadOnly Property Data() As DataPort
			Get
				Return _data
			End Get
		End Property

		Private _MailServerAddress As String
		''' <summary>
		''' Must be set before Configure, which copies it to an EDIFACT generator; later changes are
		''' not passed on.
		''' </summary>
		Public Property MailServerAddress As String
			Get
				Return _MailServerAddress
			End Get
			Set(ByVal Value As String)
				_MailServerAddress = Value
			End Set
		End Property
#End Region

	End Class
End Namespace
