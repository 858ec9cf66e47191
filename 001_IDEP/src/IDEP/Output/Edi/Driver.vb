' Turns approved, unsent statistical returns into official output messages, either for the current
' declarant (PSI) or for every cached declarant. The constructor picks one generator and shares a
' single DataPort with it, so header, line and error state all pass through that object. Configure
' must run before Generate. Generate() opens the interchange and calls Generate(from, to) once per
' PSI; that method opens the PSI database, loads and locks the return headers, and calls
' GenerateMessage for each one. GenerateMessage loads the header, checks line counts, streams the
' lines to the generator between its prologue and epilogue, and logs the return. Dispose releases
' the command, the generator, the logger and the connection.
Imports ADODB
Imports System.Collections.Generic
Imports Jalvedor.Database
Imports IDEP.Context
Imports IDEP.Types
Imports Localisation
Imports System.Globalization
Imports Culture.EU
Imports EH

Namespace IDEP.Output.Edi
  Public Class Driver
    Implements IDisposable

    ''' <summary>
    ''' Inclusive range of return numbers for the single-PSI run. Generate(from, to) adds no range
    ''' filter when the two values sum to zero or less.
    ''' </summary>
    Private _fromNumber, _toNumber As Integer
    ''' <summary>
    ''' When true, Generate() loops over OverallContext.CcDeclarants instead of using only
    ''' PsiContext.CurrentId.
    ''' </summary>
    Private _allPsis As Boolean
    Private _bar As Gui.Controls.ProgressBarProvider
    Private _generator As IGenerator
    Private _logger As Logger
    ''' <summary>
    ''' _phase, _step and _steps build the progress text "psi phase step/steps" in Generate(from,
    ''' to).
    ''' </summary>
    Private _phase As String
    Private _step, _steps As Integer
    ''' <summary>
    ''' _viesMode is set only when kind is Vies and neither the PT nor the one-gate branch was
    ''' taken. It changes the header query, skips row locking and drives the ETS filtering.
    ''' </summary>
    Private _viesMode, _oneGateOutput As Boolean
    Private _data As DataPort
    ''' <summary>
    ''' Created on first use from the recipient in ExPT_DisallowSimplified, then reused for every
    ''' return in the run.
    ''' </summary>
    Private _collectingCenter As Party
    ''' <summary>
    ''' Prepared once. Its Connection is reassigned on each call because _connection is reopened for
    ''' each PSI.
    ''' </summary>
    Private _getRefNumberCommand As PritalorCommand
    ''' <summary>
    ''' Opened at the start of each Generate(from, to) pass and closed in its Finally block.
    ''' </summary>
    Private _connection As PritalorDataConnection

    Enum OutputKind
      None
      Xml
      Edifact
      Vies
    End Enum

    Sub New(kind As OutputKind, oneGateOutput As Boolean)

      _data = New DataPort
      _data.Timestamp = DateTime.Now
      _oneGateOutput = oneGateOutput

      ' Priority order: a PT member state always gets PTGenerator, then one-gate output, and only
      ' after that the requested kind.
      If (OverallContext.MemberState = MemberState.PT) Then
        _generator = New PTGenerator
      ElseIf _oneGateOutput Then
        _generator = New OneGateGenerator
      Else
        Select Case kind
          Case Driver.OutputKind.Edifact
            _generator = New EdifactGenerator
          Case Driver.OutputKind.Xml
            _generator = New XmlGenerator
          Case Driver.OutputKind.Vies
            _generator = New ViesTextGenerator
            _viesMode = True
        End Select
      End If

      ' The generator reads and writes this same DataPort instance, so everything the driver sets
      ' on _data is what the generator emits.
      _generator.DataPort = _data
      ' The logger is keyed to the same timestamp as the data.
      _logger = New Logger(_data.Timestamp)

      ' Frequently used parameterised command.
      _getRefNumberCommand = New PritalorCommand
      _getRefNumberCommand.CommandType = CommandType.Text
      _getRefNumberCommand.CommandText = "SELECT DocumentId FROM ReturnHeaders WHERE ReturnNumber=?"
      _getRefNumberCommand.AddParameter("ReturnNumber", GetType(Integer))

    End Sub

#Region "IDisposable implementation"

    ''' <summary>
    ''' Cleanup happens only when disposing is true. The progress bar is only reset because it is
    ''' supplied by the caller through Configure.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If (disposing) Then
        If (_getRefNumberCommand IsNot Nothing) Then
          _getRefNumberCommand.Dispose()
          _getRefNumberCommand = Nothing
        End If
        If (_generator IsNot Nothing) Then
          Me._generator.Dispose()
          Me._generator = Nothing
        End If
        If (_logger IsNot Nothing) Then
          Me._logger.Dispose()
          Me._logger = Nothing
        End If
        If (_bar IsNot Nothing) Then
          Me._bar.Reset()
        End If
        Me._data = Nothing
        Me._bar = Nothing
        Me._collectingCenter = Nothing
        ' The connection is also closed here, in addition to the end of each per-PSI pass.
        Utility.ClosePsiDatabase(_connection)
        _connection = Nothing
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

    '''<summary>Configures output details</summary>
    Sub Configure(allPsis As Boolean, fromReturn As Integer, toReturn As Integer, recipient As String, bar As Gui.Controls.ProgressBarProvider)
      Me._allPsis = allPsis
      _fromNumber = fromReturn
      _toNumber = toReturn
      Me._bar = bar
      ' Sets the bar to a 1 to 100 range with step 1. Later Increment calls advance it per PSI,
      ' per return and per 50 lines.
      If (bar IsNot Nothing) Then
        Me._bar.Configure(1, 100, 1, Nothing)
      End If
      Me._data.Recipient = recipient
      ' With TPD active, the sender is the TpdDeclarant setting; otherwise it is the current PSI.
      ' In all-PSI mode the sender stays fixed while _data.Psi changes.
      If (OverallContext.TpdActive) Then
        Me._data.Sender = OverallContext.LocalSetting("TpdDeclarant")
      Else
        Me._data.Sender = PsiContext.CurrentId
      End If
      ' The mail server address reaches only an EdifactGenerator, so MailServerAddress must be set
      ' before Configure is called.
      Dim generator As EdifactGenerator = TryCast(Me._generator, EdifactGenerator)
      If (generator IsNot Nothing) Then
        generator.MailServerAddress = _MailServerAddress
      End If
    End Sub

    '''<summary>Get the current window's reference number.</summary>
    Private Sub GetReferenceNumber()
      ' Prefix is PSI, then the return period without its first two characters, then the flow
      ' code. A period such as "202403" contributes "2403".
      Dim referenceNumber As String = _data.Psi & _data.HeaderContext.ReturnPeriod.Substring(2) & TypeConverter.ToString(_data.HeaderContext.ReturnFlow)
      Try
        ' Looks up the DocumentId that was stored for the referenced return. If it is missing or
        ' DBNull, the formatted return number is used in its place.
        Dim returnNumber As Integer = _data.HeaderContext.ReferenceReturn
        Me._getRefNumberCommand.Connection = Me._connection
        Me._getRefNumberCommand.Item("ReturnNumber") = returnNumber
        Dim result As Object = Me._getRefNumberCommand.ExecuteScalar
        If (result Is Nothing OrElse result Is Convert.DBNull) Then
          _data.ReferenceNumber = referenceNumber & Formatters.FormatReturnNumber(returnNumber)
        Else
          _data.ReferenceNumber = String.Concat(referenceNumber, result)
        End If
      Catch ex As Exception
        EH.Handler.Report(ex)
        If (EH.Handler.IsCritical(ex)) Then
          Throw New AppException(ex)
        End If
      End Try
    End Sub

    '''<summary>Generates document id and message number.</summary>
    Private Sub GenerateDocumentIdAndMessageNumber()
      Select Case OverallContext.MemberState
        Case Culture.EU.MemberState.FI
          ' FI builds the same values as the default branch: the formatted return number plus the
          ' PSI/period/flow prefix.
          _data.DocumentId = Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber)
          _data.MessageNumber = _data.Psi & _data.HeaderContext.ReturnPeriod.Substring(2) & TypeConverter.ToString(_data.HeaderContext.ReturnFlow) & _data.DocumentId
        Case Culture.EU.MemberState.FR
          ' France reserves xxxxnn for third party out put messages, so we add a leading 0 to our document id: 00xxnn
          _data.DocumentId = _data.HeaderContext.ReturnNumber.ToString("000000", CultureInfo.InvariantCulture)
          _data.MessageNumber = _data.DocumentId
        Case Culture.EU.MemberState.SE
          ' SE id is AgreementId, then the unpadded year minus 2000, then the 3-digit day of year,
          ' then the 2-digit counter. For example agreement "A", day 45 of 2024 and counter 7 give
          ' "A2404507".
          Dim incNumber As Integer = OverallContext.IncrementalNumber
          Dim year As Integer = DateTime.Now.Year - 2000
          Dim doy As String = String.Format(CultureInfo.InvariantCulture, "{0:000}", DateTime.Now.DayOfYear)
          _data.DocumentId = OverallContext.AgreementId & year & doy & String.Format(CultureInfo.InvariantCulture, "{0:00}", incNumber)
          _data.MessageNumber = _data.DocumentId
          ' Update the incremental number.
          incNumber = (incNumber + 1) Mod 100
          If incNumber = 0 Then incNumber = 1
          OverallContext.IncrementalNumber = incNumber

          ' A pre-assigned header DocumentId overrides the generated id only if it is non-empty
          ' and differs from the formatted return number. VB treats Nothing and "" as equal here.
          ' The counter has already advanced either way.
          Select Case _data.HeaderContext.DocumentId

            ' Pre-assigned document id is ok so don't override.
            Case Is <> Nothing
              If _data.HeaderContext.DocumentId <> Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber) Then

                _data.DocumentId = _data.HeaderContext.DocumentId
                _data.MessageNumber = _data.DocumentId

              End If
          End Select

        Case Else
          _data.DocumentId = Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber)
          _data.MessageNumber = _data.Psi & _data.HeaderContext.ReturnPeriod.Substring(2) & TypeConverter.ToString(_data.HeaderContext.ReturnFlow) & _data.DocumentId
      End Select
    End Sub

    '''<summary>Implements portugal's quick fix for document/landclearance detailed collecting centre not having simplified</summary>
    Private Function ExPT_DisallowSimplified() As Boolean
      ' Returns True only for PT, for a category whose cache Extra is "3", and for a collecting
      ' centre that does not allow simplified. GenerateMessage then returns False, which stops the
      ' PSI pass.
      If OverallContext.MemberState <> MemberState.PT Then Return False

      ' Check if a return category is valid.
      Dim retCat As Caching.CacheItem = _data.HeaderContext.YearInfo.CcReturnCategory.Item(Convert.ToChar(_data.HeaderContext.ReturnCategory).ToString)
      If retCat IsNot Nothing AndAlso retCat.Extra = "3" Then ' 3 is classification of detailed

        ' Built once from the recipient at first use and reused afterwards.
        If _collectingCenter Is Nothing Then
          _collectingCenter = New Party(PartyKind.CollectingCentre, _data.Recipient)
        End If

        ' Make sure that this location is not allowed to submit a simplified detailed declaration
        If _collectingCenter.SimplifiedAllowed = False Then
          ' The message names the recipient, the return number and the PSI, so the caller can
          ' report it through ErrorMessage.
          _data.ErrorMessage = Message.GetMessage("NoSimplifiedAllowed", _data.Recipient, Formatters.FormatReturnNumber(_data.HeaderContext.ReturnNumber), Formatters.FormatPsi(_data.Psi))
          Return True
        End If

      End If
      Return False

    End Function

    '''<summary>Have localdata available.</summary>
    Private Function GenerateMessage(row As DataRow) As Boolean
      Dim returnNumber As Integer
      Dim lineTable As String
      Dim q As String
      Dim rs As ADODB.Recordset
      Dim lineCount, adoLineCount As Integer
      Dim obj As Object
      Dim retries As Integer
      Dim dr As PritalorDataReader = Nothing
      Dim cmd As PritalorCommand = Nothing
      Dim eCat As Caching.CacheItem

      Try
        If (_bar IsNot Nothing) Then
          _bar.Increment()
        End If
        ' The DataPort is cleared for each return before the header row is loaded into it.
        _data.Reset()
        _data.HeaderContext.LoadDataRow(row)

        ' Quick fix for bad generation of returns (wrong category).
        If (_data.HeaderContext.PeriodMismatch) Then

          ' Check if a return category is valid.
          eCat = _data.HeaderContext.YearInfo.CcReturnCategory.Item(Convert.ToChar(_data.HeaderContext.ReturnCategory))

          ' If the category is missing from the year's cache, the first cached category whose key
          ' is neither "0" nor "F" replaces it.
          If (eCat Is Nothing) Then

            'The return id says it's detailed but it has to be generated as a null return.
            For Each eCat In _data.HeaderContext.YearInfo.CcReturnCategory
              If eCat.Key <> "0" AndAlso eCat.Key <> "F" Then
                _data.HeaderContext.ReturnCategory = TypeConverter.ToReturnCategory(eCat.Key)
                Exit For
              End If
            Next

          End If

        End If

        returnNumber = _data.HeaderContext.ReturnNumber

        ' For ETS we skip detailed since we handle details in the ETS output.
        If OverallContext.EtsEnabled Then
          ' With ETS enabled, VIES output skips Detailed, ETS and Null returns, and other output
          ' skips Fiscal returns. A skipped return returns True, so it counts as success without
          ' producing a message.
          If _viesMode Then

            ' Filter return type.
            If _data.HeaderContext.ReturnCategory = ReturnCategory.Detailed Then Return True
            If _data.HeaderContext.ReturnCategory = ReturnCategory.ETS Then Return True
            If _data.HeaderContext.ReturnCategory = ReturnCategory.Null Then Return True

          Else
            ' EtsFiscal is treated specially, we skip the return - till completed.
            If _data.HeaderContext.ReturnCategory = ReturnCategory.Fiscal Then Return True
          End If
        End If

        ' Subtracts from the header totals the sums over lines with a null or empty Cn8Code.
        ' INT(x+0.5) rounds each value half up, for example 10.4 to 10 and 10.6 to 11. If the
        ' reader returns no row, the totals stay as they were.
        If OverallContext.EtsEnabled AndAlso Not _viesMode AndAlso _data.HeaderContext.ReturnCategory = ReturnCategory.Combined Then
          'Combined returns where ETS has detailed: we reduce the aggregated line with the totals that 
          'have been detailed. There are lines that have the CN8 code and qty and from those the totals are calculated 
          'and then subtracted from the aggregated lines totals.
          q = String.Format(CultureInfo.InvariantCulture, "SELECT {0}, {1}, {2} FROM ReturnLines WHERE ReturnNumber={3} AND  ( IsNull(Cn8Code) or Cn8Code = '' )", _
                       "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue", _
                       "SUM(INT(StatisticalValue+0.5)) AS SumOfStatisticalValue", _
                       "SUM(INT(NetMass+0.5)) AS SumofNetMass", returnNumber)
          'These corrections come from the conversions of the doubles to int as per annex 1.
          'There we have truncated or rounded the values and now have to correct the totals for this in order to 
          'provide consistent totals on the agregated line without creating null lines.

          Dim cmd1 As New PritalorCommand With {
            .Connection = _connection,
            .CommandText = q
          }
          Dim rdr1 As PritalorDataReader = Nothing
          Try
            rdr1 = cmd1.ExecuteReader
            If rdr1.Read Then
              _data.HeaderContext.InvoiceTotal -= CDec(rdr1.GetDouble(0))
              _data.HeaderContext.StatisticalTotal -= CDec(rdr1.GetDouble(1))
              _data.HeaderContext.NetMassTotal -= CDec(rdr1.GetDouble(2))
            End If
          Finally
            If rdr1 IsNot Nothing Then
              rdr1.Close()
            End If
            cmd1.Dispose()
          End Try
        End If

        ' Checked before any ids are assigned. A failure returns False, so the caller unlocks the
        ' row and stops.
        If (ExPT_DisallowSimplified()) Then
          Return False
        End If

        ' Only Change, Delete and Replace need a reference to the earlier return.
        ' GetReferenceNumber must run before the ids are built.
        Select Case _data.HeaderContext.ReturnType

          ' cancel, Cancellation

          Case ReturnType.Change, ReturnType.Delete, ReturnType.Replace

            'no message has been sent yet
            GetReferenceNumber()

          Case Else

            ' All other return types
            ' Do nothing

        End Select

        GenerateDocumentIdAndMessageNumber()

        ' Counts every return that reaches the prologue. Generate() later advances the interchange
        ' number only if this is non-zero.
        _data.MessageCount += 1

        ' First, the header message.
        If (_generator.MessagePrologue() = False) Then
          Return False
        End If

        '=================================================================
        ' aggregation of lines
        ' Combined return category Germany : "use Aggregation" option 
        ' correctly taken into account (in case option is activated 
        ' lines without commodity code are not sent to Official output).

        If OverallContext.MemberState = MemberState.LU AndAlso _data.HeaderContext.ReturnCategory = ReturnCategory.ETS Then
          lineTable = "ReturnLines"
        Else
          If _data.HeaderContext.YearInfo.UseAggregation Then
            lineTable = "AggregatedLines"
          Else
            lineTable = "ReturnLines"
          End If
        End If

        '=================================================================

        q = String.Format(CultureInfo.InvariantCulture, "SELECT COUNT(*) FROM {0} WHERE ReturnNumber={1}", lineTable, returnNumber)

        ' The row count is read twice, once through an ADO recordset and once through the
        ' connection's Execute. An empty or missing recordset counts as 0.
        rs = _connection.AdoConnection.Execute(q)
        If rs Is Nothing OrElse rs.EOF Then
          lineCount = 0
        Else
          lineCount = CType(rs.Fields(0).Value, Integer)
        End If
        If rs IsNot Nothing Then
          rs.Close()
        End If
        obj = _connection.Execute(q)
        If obj Is Nothing OrElse obj Is Convert.DBNull Then
          adoLineCount = 0
        Else
          adoLineCount = Convert.ToInt32(obj, CultureInfo.InvariantCulture)
        End If
        ' Gives DB a chance to catch up with itself
        retries = 20 '~10 sec
        Do While adoLineCount <> lineCount AndAlso retries > 0
          Trace.WriteLine("Official Output Count Retry #" & retries & " " & adoLineCount & " vs. " & lineCount & " PSI:" & _data.Psi, " " & _data.HeaderContext.ReturnNumber)
          Threading.Thread.Sleep(500)
          obj = _connection.Execute(q)
          If obj Is Nothing OrElse obj Is Convert.DBNull Then
            adoLineCount = 0
          Else
            adoLineCount = Convert.ToInt32(obj, CultureInfo.InvariantCulture)
          End If
          retries -= 1
        Loop
        ' If the counts still differ after the retries, the return fails and a tagged note is
        ' appended to ErrorMessage.
        If adoLineCount <> lineCount Then
          _data.ErrorMessage &= "[Count (1) mismatch - " & _data.Psi & " " & _data.HeaderContext.ReturnNumber & "]"
          EH.Handler.Log(Nothing, _data.ErrorMessage, CStr(adoLineCount) & " vs. " & lineCount)
          Return False
        End If


        '=================================================================
        ' aggregation of lines
        ' Combined return category Germany : "use Aggregation" option 
        ' correctly taken into account (in case option is activated 
        ' lines without commodity code are not sent to Official output).
        If OverallContext.MemberState = MemberState.LU AndAlso _data.HeaderContext.ReturnCategory = ReturnCategory.ETS Then
          ' The second check compares the database count with the count stored in the header for
          ' the same table choice.
          lineCount = _data.HeaderContext.LineCount
        Else
          If _data.HeaderContext.YearInfo.UseAggregation Then
            lineCount = _data.HeaderContext.AggregatedLineCount
          Else
            lineCount = _data.HeaderContext.LineCount
          End If
        End If
        '=================================================================
        If _data.HeaderContext.ReturnType = ReturnType.Delete Then
          lineCount = 0
        End If


        If adoLineCount <> lineCount Then
          _data.ErrorMessage &= "[Count (2) mismatch - " & _data.Psi & " " & _data.HeaderContext.ReturnNumber & "]"
          EH.Handler.Log(Nothing, _data.ErrorMessage, CStr(adoLineCount) & " vs. " & lineCount)
          Return False
        End If

        cmd = New PritalorCommand
        cmd.Connection = _connection
        cmd.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0} WHERE ReturnNumber={1} ORDER BY LineNumber", lineTable, returnNumber)
        dr = cmd.ExecuteReader
        ' The generator receives the open reader, so each ProcessLine call works on the row the
        ' loop has just read.
        _generator.StartProcessingLines(dr)
        Dim ok As Boolean = True
        Do While dr.Read() And ok
          Dim filterCount As Boolean = False

          'linecode 300  The line is an indicator that more than 3 suppliers have been used when they should only be up to 3.
          'filter out return lines with LineCode 300 for ETS
          If OverallContext.EtsEnabled Then

            If _viesMode Then

              filterCount = String.IsNullOrEmpty(dr.GetString(6))

            Else
              Dim inValue As String = dr.GetString(19)
              Dim outValue As String = dr.GetString(36)
              filterCount = String.IsNullOrEmpty(inValue) AndAlso String.IsNullOrEmpty(outValue)

            End If

          End If

          ' Filtered lines are neither counted in _data.LineCount nor passed to the generator.
          If Not filterCount Then

            _data.LineCount += 1
            ' Advances the progress bar once per 50 emitted lines.
            If (_bar IsNot Nothing) AndAlso (_data.LineCount Mod 50 = 0) Then
              _bar.Increment()
            End If
            ok = _generator.ProcessLine()

          End If

        Loop
        ' EndProcessingLines runs even after a failed line, before the function returns False.
        _generator.EndProcessingLines()
        If ok = False Then
          Return False
        End If

        ' Finally, the epilogue.
        If (_generator.MessageEpilogue() = False) Then
          Return False
        End If

        ' Log the return.
        _logger.LogReturn(_data.Psi, returnNumber, Rows.Utility.GetString(row, 2), Rows.Utility.GetString(row, 3), Rows.Utility.GetString(row, 4), Rows.Utility.GetString(row, 1), _data.DocumentId, _data.MessageCount)
        Return True

      Catch ex As Exception
        ' Errors are reported with the return number. Only critical ones propagate; the rest mark
        ' the return as failed.
        EH.Handler.Report(ex, returnNumber)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex, returnNumber)
        End If

        Return False

      Finally
        ' The command and reader are released on every path, including the early Return statements
        ' above.
        If cmd IsNot Nothing Then
          cmd.Dispose()
          cmd = Nothing
        End If

        If dr IsNot Nothing Then
          dr.Close()
          dr.Dispose()
          dr = Nothing
        End If

      End Try

    End Function

    Private Overloads Function Generate(fromReturn As Integer, toReturn As Integer) As Boolean

      If (_bar IsNot Nothing) Then
        ' Progress text is, for example, "PSI I 2/5": the PSI, the phase, then step over steps.
        _bar.Increment(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}/{3}", _data.Psi, _phase, _step, _steps))
      End If

      ' Open psi database.
      _connection = Utility.OpenPsiDatabase(_data.Psi)
      If (_connection Is Nothing) Then
        Return False
      End If

      Dim succeeded As Boolean
      Dim returnCriteria As String = String.Empty

      ' Example: from 5 to 9 adds "ReturnNumber >=5 AND ReturnNumber<=9". Generate(0, 0) selects
      ' every pending return.
      If (fromReturn + toReturn > 0) Then
        returnCriteria = String.Format(CultureInfo.InvariantCulture, " AND ReturnNumber >={0} AND ReturnNumber<={1}", fromReturn, toReturn)
      End If

      ' VIES : we want the return to be Locked because it may be updated by Fiscal details transfert
      Dim q As String

      ' VIES output also requires the header to be locked already; both queries process returns in
      ' ascending return number.
      If _viesMode Then
        q = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE (IsApproved=-1 AND IsSent=0 {0} AND IsLocked=-1) ORDER BY ReturnNumber", returnCriteria)
      Else
        q = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE (IsApproved=-1 AND IsSent=0 {0} ) ORDER BY ReturnNumber", returnCriteria)
      End If

      Dim da As PritalorDataAdapter = Nothing
      Dim ds As DataSet = Nothing
      Try
        da = New PritalorDataAdapter(_connection, q, "ReturnHeaders")
        ds = New DataSet
        ds.Locale = CultureInfo.InvariantCulture
        da.FillSchema(ds, SchemaType.Mapped)
        da.Fill(ds)
        ' At this point succeeded means "no rows". It is negated, so the BE check fires only when
        ' returns are pending.
        succeeded = (ds.Tables(0).Rows.Count = 0)

        ' When the BE check fires, the pass reports success without producing output for this PSI.
        If (ExBE4_DontAllowOfficialOutputIllegalPsi(Not succeeded)) Then
          Return True
        End If

        ' Reset to True, so an empty set, or rows that could not be locked, still count as
        ' success.
        succeeded = True
        For Each row As DataRow In ds.Tables(0).Rows
          ' When VIES, no need to lock row since it's been locked already.
          If _viesMode OrElse da.LockRecord(True, row) Then
            If (GenerateMessage(row) = False) Then
              da.LockRecord(False, row)
              succeeded = False
              Exit For
            Else
              succeeded = True
            End If
          End If
        Next

      Catch ex As Exception
        EH.Handler.Report(ex, fromReturn, toReturn)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex, fromReturn, toReturn)
        End If

        Return False

      Finally

        If da IsNot Nothing Then
          da.Dispose()
          da = Nothing
        End If
        If ds IsNot Nothing Then
          ds.Dispose()
          ds = Nothing
        End If

        ' Runs on every exit, including the early Return True and Return False above.
        Utility.ClosePsiDatabase(_connection)
        _connection = Nothing

      End Try

      Return succeeded

    End Function

    Private Function ExBE4_DontAllowOfficialOutputIllegalPsi(returnsToOutPut As Boolean) As Boolean

      ' check for official output of illegal PSI (fix#4320)
      If returnsToOutPut AndAlso OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso _data.Psi.Length > 12 Then
        Message.ShowWarning("FixDeclarantId", Formatters.FormatPsi(_data.Psi))
        Return True
      End If

      Return False

    End Function

    Private Shared Sub UpdateCounters()

      ' Only the day-of-year and month numbers are compared with the last login. A new day resets
      ' the SE counter, a new month restarts the interchange number at 1, and the login time is
      ' then updated.
      Dim last As DateTime = OverallContext.LastLogin
      Dim now As DateTime = DateTime.Now

      If last.DayOfYear <> now.DayOfYear Then
        OverallContext.IncrementalNumber = 0
      End If
      If last.Month <> now.Month Then
        OverallContext.LastInterchangeNumber = 1
      End If
      OverallContext.LastLogin = now
    End Sub

    Private _fileList As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps each PSI to the generator's file name, and is filled only in one-gate mode. In all-PSI
    ''' mode it stays Nothing unless some PSI wrote output.
    ''' </summary>
    ReadOnly Property FileList() As Dictionary(Of String, String)
      Get
        Return _fileList
      End Get
    End Property

    '''<summary>Manages output.</summary>
    Overloads Function Generate() As Boolean

      Dim hasErrors As Boolean

      Try

        ' Cache refresh is paused for the whole run and resumed in Finally.
        Caching.CacheManager.SuspendPeriodicRefresh = True

        Me._phase = "I"
        If (Me._allPsis) Then
          ' One progress step per declarant in all-PSI mode.
          Me._steps = OverallContext.CcDeclarants.Count
        Else
          Me._steps = 1
        End If

        _step = 1

        'its the first return to be processed today
        If OverallContext.MemberState = MemberState.SE Or OverallContext.MemberState = MemberState.FI Then
          UpdateCounters()
        End If

        Dim n As Integer = OverallContext.LastInterchangeNumber
        ' InterchangeId is workstation, then yyMM of the timestamp, then a 2-digit number. For
        ' example "W1", March 2024 and n = 7 give "W1240307".
        Me._data.InterchangeId = String.Format(CultureInfo.InvariantCulture, "{0}{1:yyMM}{2:00}", OverallContext.Workstation, _data.Timestamp, n)

        ' If single interchange, add the header.
        If (Not Me._oneGateOutput) Then
          If (Me._generator.InterchangePrologue() = False) Then
            Return False
          End If
        End If

        Dim blah As Boolean

        If (_allPsis) Then

          For Each psi As Caching.CacheItem In OverallContext.CcDeclarants
            _data.Psi = psi.Key
            If (Me._oneGateOutput) Then

              ' If oneGateOutput, one interchange per psi.
              If (Me._generator.InterchangePrologue() = False) Then
                Return False
              End If

            End If
            ' The loop stops at the first PSI that fails, and the remaining declarants are not
            ' processed. Only PSIs that succeeded are added to Psis.
            If Generate(0, 0) Then
              _data.Psis.Add(_data.Psi)
            Else

              hasErrors = True
              Exit For

            End If
            Me._step += 1
            If (Me._oneGateOutput) Then

              If (Me._generator.InterchangeEpilogue() = False) Then
                Return False
              End If

              ' If OneGateDebugOutput, return has generated something
              If DirectCast(Me._generator, OneGateGenerator).SomethingWritten Then

                'Create a list of files so they can be attached right
                'away after saving to disk. 

                If _fileList Is Nothing Then

                  _fileList = New Dictionary(Of String, String)

                End If

                _fileList.Add(Me._data.Psi, Me._generator.FileName)

              End If

            End If
          Next psi

        Else

          If (Me._oneGateOutput) Then

            If (Me._generator.InterchangePrologue() = False) Then
              Return False
            End If

          End If

          ' Single mode uses the current PSI and the range from Configure. The file name is
          ' recorded whether or not anything was written.
          Me._data.Psi = PsiContext.CurrentId
          If Generate(Me._fromNumber, Me._toNumber) Then
            _data.Psis.Add(_data.Psi)
          Else
            hasErrors = True
          End If

          If (Me._oneGateOutput) Then

            If (Me._generator.InterchangeEpilogue() = False) Then
              Return False
            End If

            'debug output should return a file name correcly
            _fileList = New Dictionary(Of String, String)
            _fileList.Add(Me._data.Psi, Me._generator.FileName)

          End If

        End If

        'Interchange number is only updated in case of a successful generation.
        blah = _data.Psis.Count > 0 And Not hasErrors

        If (Me._bar IsNot Nothing) Then
          Me._bar.Show(99, String.Empty) ' 100%
        End If

        If (Not Me._oneGateOutput) Then
          If (Me._generator.InterchangeEpilogue() = False) Then
            Return False
          End If
        End If

        ' The interchange number advances only after a successful run that produced messages,
        ' wrapping 99 to 0.
        If blah AndAlso (_data.MessageCount <> 0) Then

          n = (n + 1) Mod 100
          OverallContext.LastInterchangeNumber = n

        End If

        Return blah

      Catch ex As Exception

        ' Errors are reported; only critical ones propagate, and any other error returns False.
        EH.Handler.Report(ex)

        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If

        Return False

      Finally
        Caching.CacheManager.SuspendPeriodicRefresh = False

      End Try

    End Function

    ReadOnly Property ErrorMessage() As String
      Get

        ' Accumulates the messages appended by the checks during the run, read from the shared
        ' DataPort.
        Return _data.ErrorMessage

      End Get
    End Property

    ReadOnly Property Logger() As Logger
      Get

        Return _logger

      End Get
    End Property

    ReadOnly Property MessageCount() As Integer
      Get

        Return _data.MessageCount

      End Get
    End Property

    ReadOnly Property FileName() As String
      Get

        ' Returns the generator's current file name, which in all-PSI one-gate mode is the file of
        ' the last PSI processed.
        Return _generator.FileName

      End Get
    End Property

    ReadOnly Property Data() As DataPort
      Get

        Return _data

      End Get
    End Property

    ''' <summary>
    ''' Read by Configure and passed to an EdifactGenerator, so it must be set beforehand.
    ''' </summary>
    Public Property MailServerAddress As String

  End Class
End Namespace
