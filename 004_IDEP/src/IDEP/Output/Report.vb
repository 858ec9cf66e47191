' Builds a printed summary of trade returns for one declarant. It reads return headers for a
' period range or for a single return, sums each return's lines under a grouping column chosen by
' the report type, and passes the rows to a list printer. ReportApp stores the parameters and runs
' DoReport either inline or on a foreground thread that ends by invoking the callback. DoReport
' resets the per-run state and calls ConfigureReport to choose the grouping, the summed columns
' and the printed columns. It then feeds each header to ReportReturn, which fills the shared
' ReportDataSet and the running totals. Finally it appends a totals row, and PrintReport declares
' the headers and fields that GetData fills row by row in the same column order.
Imports EH
Imports IDEP.Context
Imports Culture
Imports Culture.EU
Imports IDEP.Directories
Imports Localisation
Imports IDEP.Main
Imports Printing
Imports IDEP.Schemas
Imports IDEP.Types
Imports Jalvedor.Database
Imports System.Collections
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports IDEP.Views
Imports Rows

Namespace IDEP.Output

  ''' <summary>
  ''' Holds one run's state in fields shared by every method; DoReport clears that state at the
  ''' start, so the same instance can build another report.
  ''' </summary>
  Public Class Report
    Implements IDisposable

    Private Const CONTEXT_NAME As String = "Report"
    ''' <summary>
    ''' Marker stored in the ReturnPeriod column of the totals row; GetData recognises it, draws a
    ''' separator line and then blanks that cell.
    ''' </summary>
    Private Const SEPARATOR As String = "$SEP$"

    Private _dialog As IDEP.Views.Report
    Private _headerContext As HeaderContext
    ''' <summary>
    ''' Return numbers read from column 5 of delete and replace headers; any later header carrying
    ''' one of these numbers is skipped. DoReport clears the list for each run.
    ''' </summary>
    Private _deletedOrReplaced As New ArrayList
    Private _reportData As ReportDataSet
    Private _reportType As ReportType
    Private _info As String
    Private _returnFlow As ReturnFlow
    Private _value As String
    Private _landscape As Boolean
    Private _fromPeriod As String
    Private _toPeriod As String
    Private _returnNumber As String
    Private _showUnitQualifier As Boolean

    ''' <summary>
    ''' Four summed columns selected after the grouping column. Constant placeholders keep them at
    ''' ordinals 1 to 4, which ReportReturn reads as net mass, units, invoice value and statistical
    ''' value.
    ''' </summary>
    Private _sumFields As String
    ''' <summary>
    ''' Column that return lines are grouped by and printed first; Nothing means one ungrouped sum
    ''' per return and no leading value in GetData.
    ''' </summary>
    Private _orderField As String
    ''' <summary>
    ''' Width of the leading printed column; DoReport widens it to fit the totals caption.
    ''' </summary>
    Private _column0Width As Integer

    ''' <summary>
    ''' _needTotals adds each line's sums to the four running totals below; _needPrice computes
    ''' Price1 as invoice value divided by net mass and Price2 as invoice value divided by
    ''' supplementary units.
    ''' </summary>
    Private _needTotals As Boolean
    Private _needPrice As Boolean
    Private _netMassTotal As Decimal
    Private _unitsTotal As Decimal
    Private _invoiceValueTotal As Decimal
    Private _statisticalValueTotal As Decimal

    ''' <summary>
    ''' Printed columns in order. A Nothing entry is skipped by both PrintReport and GetData, which
    ''' is how the unit qualifier column is hidden.
    ''' </summary>
    Private _showFields() As String
    Private _formattedValue As String
    Private _aborted As Boolean
    Private _printAborted As Boolean
    Private _success As Boolean
    Private _callback As OutputFinishedCallback

    ''' <summary>
    ''' Caption shown by the progress bar while the printer pulls rows through GetData.
    ''' </summary>
    Private _printing As String = ResourceManager.GetCaption("Printing", CONTEXT_NAME)

    ''' <summary>Default constructor.</summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>Dispose object.</summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      ' Only the report dataset is disposed; the dialog and header context are just dropped.
      If disposing Then
        If _reportData IsNot Nothing Then
          _reportData.Dispose()
          _reportData = Nothing
        End If
        _dialog = Nothing
        _headerContext = Nothing
      End If
    End Sub ' Dispose

    ''' <summary>Dispose object.</summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub ' Dispose

    ''' <summary>Get print aborted flag.</summary>
    Public ReadOnly Property PrintAborted As Boolean
      Get
        Return _printAborted
      End Get
    End Property

    ''' <summary>Get abort flag.</summary>
    Public ReadOnly Property Aborted As Boolean
      Get
        Return _aborted
      End Get
    End Property

    ''' <summary>Get the success of the operation.</summary>
    Public ReadOnly Property Success As Boolean
      Get
        Return _success
      End Get
    End Property

    ''' <summary>Get or set the callback.</summary>
    Public Property Callback As OutputFinishedCallback
      Get
        Return _callback
      End Get
      Set(value As OutputFinishedCallback)
        _callback = value
      End Set
    End Property

    ''' <summary>Return unit qualifier for given Cn8Code.</summary>
    Private Shared Function UnitQualifier(code As String) As String
      ' Looks up the code in the latest year's CN8 cache and passes that item's description to
      ' LookupQualifier. A Nothing code, a missing item, a missing description or the description
      ' "ZZZ" all give Nothing.
      If code Is Nothing Then Return Nothing

      Dim cn8InfoItem As Caching.CacheItem = OverallContext.LatestYearInfo.CcCN8GoodsCodes.Item(code)
      If cn8InfoItem Is Nothing Then Return Nothing

      Dim cn8 As String = cn8InfoItem.Description
      If cn8 Is Nothing Then Return Nothing

      If cn8 = "ZZZ" Then Return Nothing
      Return OverallContext.LookupQualifier(cn8)
    End Function ' UnitQualifier

    ''' <summary>Configure the report according to the report type.</summary>
    Private Sub ConfigureReport()
      ' Defaults are four summed columns and all value, mass, unit and price columns; the cases
      ' below narrow them for report types that only sum values.
      Dim useStatisticalFormulas As Boolean = OverallContext.UseStatisticalFormulas
      _needTotals = True
      _needPrice = True

      If useStatisticalFormulas Then
        ' Each line value is rounded half up with INT(x+0.5) before summing. For example, two
        ' lines of 1.5 give 2 + 2 = 4 rather than 3.
        _sumFields = String.Join(", ", {
          "SUM(INT(NetMass+0.5)) AS SumofNetMass",
          "SUM(INT(SupplementaryUnits+0.5)) AS SumOfSupplementaryUnits",
          "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
          "SUM(INT(StatisticalValue+0.5)) AS SumOfStatisticalValue"
          })
        _showFields = {"InvoiceValue", "StatisticalValue", "NetMass", "SupplementaryUnits", "UnitQualifier", "Price1", "Price2"}
      Else
        ' Same sums, but the fourth column is a constant zero, so statistical values and their
        ' total stay 0 and that column is not printed.
        _sumFields = String.Join(", ", {
          "SUM(INT(NetMass+0.5)) AS SumofNetMass",
          "SUM(INT(SupplementaryUnits+0.5)) AS SumOfSupplementaryUnits",
          "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
          "0 As Dummy4"
          })
        _showFields = {"InvoiceValue", "NetMass", "SupplementaryUnits", "UnitQualifier", "Price1", "Price2"}
      End If

      Select Case _reportType
        Case ReportType.Cn8Code
          ' Divided per Partner Country
          _orderField = "PartnerCountry"
          ' The extra header text is the unit qualifier of the chosen code, or Nothing when no
          ' code was given, because UnitQualifier returns Nothing for Nothing.
          _formattedValue = UnitQualifier(_value)
          _column0Width = 2
        Case ReportType.PsiGoodsCode
          ' Divided per Partner Country
          _orderField = "PartnerCountry"

          If _value IsNot Nothing Then
            Dim cn8 As String = PsiContext.Current.CcPsiGoodsCodes.Item(_value).Description
            ' The PSI goods code's description is used as a CN8 code; Trim drops the trailing
            ' space when no qualifier is found.
            _formattedValue = (cn8 & " " & UnitQualifier(cn8)).Trim()
          End If

          _column0Width = 2
        Case ReportType.PartnerCountry
          ' Divided per CN8 code
          _orderField = "CN8Code"

          If _value IsNot Nothing Then
            _formattedValue = OverallContext.LatestYearInfo.CcPartnerCountries.Item(_value).Description
          End If

          _column0Width = 8
        Case ReportType.OriginCountry
          ' Divided per CN8 code
          _orderField = "CN8Code"

          If _value IsNot Nothing Then
            _formattedValue = OverallContext.LatestYearInfo.CcCountryCodes.Item(_value).Description
          End If

          _column0Width = 8
        Case ReportType.Procedure
          ' Divided per PartnerVAT
          _orderField = "PartnerVAT"

          ' Mass and units become constant zeros and prices are switched off, so only values are
          ' summed and printed.
          If useStatisticalFormulas Then
            _sumFields = String.Join(", ", {
              "0 As Dummy1",
              "0 As Dummy2",
              "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
              "SUM(INT(StatisticalValue+0.5)) AS SumOfStatisticalValue"
              })
            _showFields = {"InvoiceValue", "StatisticalValue"}
          Else
            _sumFields = String.Join(", ", {
              "0 As Dummy1",
              "0 As Dummy2",
              "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
              "0 As Dummy4"
              })
            _showFields = {"InvoiceValue"}
          End If

          _needPrice = False
          _needTotals = True

          If _value IsNot Nothing Then
            If _returnFlow = ReturnFlow.Arrival Then
              _formattedValue = OverallContext.LatestYearInfo.CcAStatisticalProcedures.Item(_value).Description
            Else
              _formattedValue = OverallContext.LatestYearInfo.CcDStatisticalProcedures.Item(_value).Description
            End If
          End If

          ' The width comes from the PartnerVAT field length, taken before the grouping may be
          ' cleared below.
          _column0Width = OverallContext.FieldLength(_orderField)

          ' NOTE: In Dispatch preference the 'threshold for PartnerVAT' Is verified and set to NOTHING if not reached.
          If _returnFlow = ReturnFlow.Arrival OrElse Not OverallContext.ApplicableInThresholds("PartnerVAT") Then _
            _orderField = Nothing
        Case ReportType.PartnerVat
          ' Divided per CN8 code
          _orderField = "CN8Code"

          If _value IsNot Nothing Then
            _formattedValue = PsiContext.Current.CcPsiPartners.Item(_value).Description
          End If

          _column0Width = 8
        Case ReportType.TransactionsByPartner
          ' Divided per PartnerReference
          _orderField = "DeclarantReference"

          If useStatisticalFormulas Then
            _sumFields = String.Join(", ", {
              "0 As Dummy1",
              "0 As Dummy2",
              "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
              "SUM(INT(StatisticalValue+0.5)) AS SumOfStatisticalValue"
              })
            _showFields = {"ReturnNumber", "ReturnPeriod", "InvoiceValue", "StatisticalValue"}
          Else
            _sumFields = String.Join(", ", {
              "0 As Dummy1",
              "0 As Dummy2",
              "SUM(INT(InvoiceValue+0.5)) AS SumOfInvoiceValue",
              "0 As Dummy4"
              })
            _showFields = {"ReturnNumber", "ReturnPeriod", "InvoiceValue"}
          End If

          _needPrice = False

          If _value IsNot Nothing Then
            _formattedValue = PsiContext.Current.CcPsiPartners.Item(_value).Description
          End If

          ' The width follows the DeclarantReference field length.
          _column0Width = OverallContext.FieldLength(_orderField)
        ' No _sumFields are set here: for this type ReportReturn adds up header totals per period
        ' and never queries return lines.
        Case ReportType.TotalsByPsi
          ' Divided per ReturnPeriod
          _orderField = "ReturnPeriod"

          If useStatisticalFormulas Then
            _showFields = {"InvoiceValue", "StatisticalValue"}
          Else
            _showFields = {"InvoiceValue"}
          End If

          _column0Width = 6
          _needPrice = False

          If _value IsNot Nothing Then
            _formattedValue = OverallContext.CcDeclarants.Item(_value).Description
          End If

        ' _orderField stays Nothing as DoReport left it, so each return yields one ungrouped sum
        ' row keyed by an empty value.
        Case ReportType.SpecialTotal
          ' Displayed per Returnnumber
          If useStatisticalFormulas Then
            _showFields = {"ReturnNumber", "ReturnPeriod", "InvoiceValue", "StatisticalValue"}
          Else
            _showFields = {"ReturnNumber", "ReturnPeriod", "InvoiceValue"}
          End If

          _needPrice = False
          _column0Width = 8
      End Select

      ' Hides the qualifier by blanking its slot rather than removing it, so the array length and
      ' the order of the other columns stay the same.
      If Not _showUnitQualifier Then
        Dim index As Integer = Array.IndexOf(_showFields, "UnitQualifier")
        If index >= 0 Then _showFields(index) = Nothing
      End If
    End Sub ' ConfigureReport

    ''' <summary>Report a return.</summary>
    Private Function ReportReturn(returnRow As DataRow) As Boolean
      ' Loads the header into the shared context; every header field read below comes from this
      ' row.
      _headerContext.LoadDataRow(returnRow)
      ' Headers arrive in descending return number order, so a delete or replace header is
      ' recorded before any lower-numbered header matching its column 5 value, and that header is
      ' then skipped. A replace header is still reported itself; a delete header is not.
      If _headerContext.ReturnType = ReturnType.Delete OrElse _headerContext.ReturnType = ReturnType.Replace Then _
        _deletedOrReplaced.Add(Rows.Utility.GetInteger(returnRow, 5))
      If _headerContext.ReturnType = ReturnType.Delete Then Return False
      If _deletedOrReplaced.Contains(_headerContext.ReturnNumber) Then Return False

      ' Rows here are keyed by (period, 0), so all returns of one period merge into a single row
      ' that holds the header invoice and statistical totals, while mass, units and prices stay 0.
      If _reportType = ReportType.TotalsByPsi Then
        Dim reportRow As ReportDataSet.ReportRow = _reportData.Report.FindByValueReturnNumber(_headerContext.ReturnPeriod, 0)
        Dim invoiceValue As Decimal = _headerContext.InvoiceTotal
        Dim statisticalValue As Decimal = _headerContext.StatisticalTotal

        If reportRow Is Nothing Then
          _reportData.Report.AddReportRow(_headerContext.ReturnPeriod, 0, _headerContext.ReturnPeriod, invoiceValue, statisticalValue, 0D, 0D, 0D, 0D, Nothing)
        Else
          reportRow.InvoiceValue += _headerContext.InvoiceTotal
          reportRow.StatisticalValue += _headerContext.StatisticalTotal
        End If

        If _needTotals Then
          _invoiceValueTotal += invoiceValue
          _statisticalValueTotal += statisticalValue
        End If

        Return True
      End If

      ' Restricts lines to the chosen value. The column name is the report type's name, except
      ' that TransactionsByPartner filters on PartnerVat. Quotes are doubled, so O'B becomes
      ' 'O''B'.
      Dim whereClause As String
      If _value Is Nothing Then
        whereClause = String.Empty
      Else
        Dim fieldName As String
        If _reportType = ReportType.TransactionsByPartner Then
          fieldName = "PartnerVat"
        Else
          fieldName = _reportType.ToString()
        End If
        whereClause = String.Format(CultureInfo.InvariantCulture, " AND {0}='{1}' ", fieldName, _value.Replace("'", "''"))
      End If

      ' Sign applied to the sums of the current pass: 1 on the first pass and -1 on the second.
      Dim multiplier As Integer = 1
      Dim lineCount As Integer
      Dim iterationCount As Integer
      Dim adapter As PritalorDataAdapter = Nothing
      Dim dataSet As DataSet = Nothing
      Try
        dataSet = New DataSet()
        dataSet.Locale = CultureInfo.InvariantCulture
        adapter = New PritalorDataAdapter(PsiContext.Current.Connection, Nothing, Nothing)

        ' When the year subtracts transaction 21, the loop runs twice. Pass 0 takes lines whose
        ' transaction is neither 2/1 nor 21; pass 1 takes only those lines, with multiplier -1.
        ' For example, lines of 100 (code 11) and 30 (code 21) give 100 - 30 = 70.
        If _headerContext.YearInfo.SubtractTransaction21 Then iterationCount = 1
        For iteration As Integer = 0 To iterationCount

          ' If a progress bar is used the main loop of read and write to file is cancelable
          If ProgressBar.Interrupted Then Exit For

          Dim select21 As String = String.Empty
          If iterationCount >= 1 Then
            If iteration = 0 Then
              select21 = " AND (TransactionCodeA<>'2' OR TransactionCodeB<>'1' OR IsNull(TransactionCodeA) OR IsNull(TransactionCodeB) )"
              select21 &= " AND (TransactionCodeA<>'21' OR IsNull(TransactionCodeA) )"
            Else
              select21 = " AND ((TransactionCodeA='2' AND TransactionCodeB='1') OR TransactionCodeA='21')"
            End If
          End If
          ' SpecialTotal replaces any transaction filter with one that drops procedure 19 for
          ' arrivals or 29 for dispatches.
          If _reportType = ReportType.SpecialTotal Then
            If _returnFlow = ReturnFlow.Arrival Then
              select21 = " AND (Procedure <> '19')"
            Else
              select21 = " AND (Procedure <> '29')"
            End If
          End If

          ' For this member state, invoice values of procedure 25 are negated in the sums.
          ' Repeating the replacement on later passes and returns changes nothing, because the new
          ' text no longer contains "(InvoiceValue".
          If OverallContext.MemberState = MemberState.FR Then
            _sumFields = _sumFields.Replace("(InvoiceValue", "(IIF(Procedure = '25', -InvoiceValue,InvoiceValue)")
          End If
          ' Without a grouping column, a constant Dummy0 fills column 0, so the four sums sit at
          ' ordinals 1 to 4 in both query forms.
          If _orderField Is Nothing Then
            adapter.SelectCommandText = String.Format(CultureInfo.InvariantCulture,
              "SELECT 0 AS Dummy0, {0} FROM ReturnLines WHERE ReturnNumber={1} {2} {3}", _sumFields, _headerContext.ReturnNumber, whereClause, select21)
          Else
            adapter.SelectCommandText = String.Format(CultureInfo.InvariantCulture,
              "SELECT {0}, {1} FROM ReturnLines WHERE ReturnNumber={2} {3} {4} GROUP BY {0} ORDER BY {0}", _orderField, _sumFields, _headerContext.ReturnNumber, whereClause, select21)
          End If
          ' The table mapping and schema are set up once per adapter; the second pass reuses them
          ' after dataSet.Clear.
          If iteration = 0 Then
            adapter.TableMappings.Add(New DataTableMapping("Table", "ReturnLines"))
            adapter.FillSchema(dataSet, SchemaType.Mapped)
          End If

          adapter.Fill(dataSet)

          Dim value As String = String.Empty
          For Each dataRow As DataRow In dataSet.Tables(0).Rows
            ' If a progress bar is used the main loop of read and write to file is cancelable
            If ProgressBar.Interrupted Then Exit For
            ' Without a grouping column, value stays empty, so the rows of one return share the
            ' key (empty, return number).
            If _orderField IsNot Nothing Then value = dataRow(_orderField).ToString()
            Dim netMass As Decimal = Rows.Utility.GetDecimal(dataRow, 1)
            Dim supplementaryUnits As Decimal = Rows.Utility.GetDecimal(dataRow, 2)
            Dim invoiceValue As Decimal = Rows.Utility.GetDecimal(dataRow, 3)
            Dim statisticalValue As Decimal = Rows.Utility.GetDecimal(dataRow, 4)

            Dim cn8 As String = Nothing
            ' CN8 grouping stores the code's description from the return year's cache in the row;
            ' a code not found in the cache leaves it Nothing.
            If _orderField = "CN8Code" Then
              Dim cn8InfoItem As Caching.CacheItem = _headerContext.YearInfo.CcCN8GoodsCodes.Item(value)
              If cn8InfoItem IsNot Nothing Then
                cn8 = cn8InfoItem.Description
              End If
            End If

            Dim price1 As Decimal
            Dim price2 As Decimal
            ' Prices stay 0 when the divisor is 0. For example, invoice 500 and net mass 200 give
            ' Price1 = 2.5.
            If _needPrice Then
              If netMass <> 0D Then price1 = invoiceValue / netMass
              If supplementaryUnits <> 0D Then price2 = invoiceValue / supplementaryUnits
            End If

            ' Rows are keyed by (value, return number). The same value in different returns prints
            ' on separate lines, while the second pass of the same return merges into the row from
            ' the first pass.
            Dim reportRow As ReportDataSet.ReportRow = _reportData.Report.FindByValueReturnNumber(value, _headerContext.ReturnNumber)

            ' Ungrouped Procedure reports add no rows; their lines only feed the totals.
            If _orderField IsNot Nothing OrElse _reportType <> ReportType.Procedure Then
              If reportRow Is Nothing Then
                reportRow = _reportData.Report.AddReportRow(value, _headerContext.ReturnNumber, _headerContext.ReturnPeriod, multiplier * invoiceValue,
                                                            multiplier * statisticalValue, multiplier * netMass,
                                                            multiplier * supplementaryUnits, price1, price2, cn8)
              Else
                reportRow.InvoiceValue += multiplier * invoiceValue
                reportRow.StatisticalValue += multiplier * statisticalValue
                reportRow.NetMass += multiplier * netMass
                reportRow.SupplementaryUnits += multiplier * supplementaryUnits
                ' Prices of a merged row are recomputed from the accumulated sums, not averaged.
                ' For example, 500/200 followed by -100/100 leaves 400/100 = 4.
                If _needPrice Then
                  If reportRow.NetMass <> 0D Then reportRow.Price1 = reportRow.InvoiceValue / reportRow.NetMass
                  If reportRow.SupplementaryUnits <> 0D Then reportRow.Price2 = reportRow.InvoiceValue / reportRow.SupplementaryUnits
                End If
              End If
            End If

            ' Totals use the same signed sums, so subtracted lines also lower the totals row.
            If _needTotals Then
              _invoiceValueTotal += multiplier * invoiceValue
              _statisticalValueTotal += multiplier * statisticalValue
              _netMassTotal += multiplier * netMass
              _unitsTotal += multiplier * supplementaryUnits
            End If

            ' Counts result rows across both passes; the return counts as reported only when this
            ' ends non-zero.
            lineCount += 1
          Next
          ' Clearing keeps the schema, so the second pass fills an empty table.
          dataSet.Clear()

          If _headerContext.YearInfo.SubtractTransaction21 Then
            multiplier = -1
          End If
        Next

        Return lineCount <> 0
      Catch ex As Exception
        Handler.Report(ex)
        If Handler.IsCritical(ex) Then Throw New AppException(ex)
        Return False
      Finally
        If adapter IsNot Nothing Then
          adapter.Dispose()
          adapter = Nothing
        End If
        If dataSet IsNot Nothing Then
          dataSet.Dispose()
          dataSet = Nothing
        End If
      End Try
    End Function ' ReportReturn

    ''' <summary>Build a report.</summary>
    Public Function ReportApp(kind As ReportType, info As String, flow As ReturnFlow, fromPeriod As String, toPeriod As String, returnNumber As String,
                           value As String, landscape As Boolean, showUnitQualifier As Boolean, dialog As IDEP.Views.Report) As Boolean

      ' All parameters go into fields, and DoReport reads them from there, which lets it run on
      ' another thread.
      _reportType = kind
      _info = info
      _returnFlow = flow
      _fromPeriod = fromPeriod
      _toPeriod = toPeriod
      _returnNumber = returnNumber
      _value = value
      _showUnitQualifier = showUnitQualifier
      _landscape = landscape
      _aborted = False
      _printAborted = False
      _success = False
      _dialog = dialog

      Try
        ' Without a callback, the report is built synchronously and its result returned. With one,
        ' a foreground thread runs DoReport and this returns True at once; the outcome is then
        ' read from Success, Aborted and PrintAborted once the callback fires.
        If _callback Is Nothing Then
          Return DoReport()
        Else
          ' Name is used to trace the thread in e.g. debugging;
          ' not a background thread: it continues after the app is closed
          Dim thread As New Thread(
          Sub()
            DoReport()
          End Sub) With {
            .Name = CONTEXT_NAME,
            .IsBackground = False
          }
          thread.TrySetApartmentState(ApartmentState.STA) ' To inherit the ApartmentState of the main thread (STA)
          thread.Start()

          Return True
        End If
      Catch ex As Exception
        Handler.Report(ex)
        If Handler.IsCritical(ex) Then Throw New AppException(ex)
        Return False
      End Try
    End Function ' ReportApp

    Private Delegate Function Outputter() As Boolean

    ''' <summary>Build and print the report.</summary>
    ''' <returns>True if the report is performed, otherwise false.</returns>
    Private Function DoReport() As Boolean
      ' An empty value means no filter, and SpecialTotal never filters, so both become Nothing
      ' before ConfigureReport and ReportReturn test it.
      If _value IsNot Nothing AndAlso _value.Length = 0 Then _value = Nothing
      If _reportType = ReportType.SpecialTotal Then _value = Nothing
      Dim connection As PritalorDataConnection = Nothing
      Dim adapter As PritalorDataAdapter = Nothing
      Dim dataSet As DataSet = Nothing
      Try
        ' The dataset and header context are reused across runs; everything else left by a
        ' previous run is reset here, so ConfigureReport starts from known defaults.
        If _reportData Is Nothing Then
          _reportData = New ReportDataSet()
        Else
          _reportData.Clear()
        End If
        If _headerContext Is Nothing Then
          _headerContext = New HeaderContext()
        End If
        _deletedOrReplaced.Clear()
        _formattedValue = Nothing
        _sumFields = Nothing
        _showFields = Nothing
        _orderField = Nothing
        _column0Width = 0
        _needTotals = False
        _needPrice = False
        _netMassTotal = 0D
        _unitsTotal = 0D
        _invoiceValueTotal = 0D
        _statisticalValueTotal = 0D

        Dim psiId As String
        ' TotalsByPsi opens the database of the declarant passed in value; every other type opens
        ' the current PSI's database.
        If _reportType = ReportType.TotalsByPsi Then
          psiId = _value ' The 'value' transports the declarant
        Else
          psiId = PsiContext.CurrentId
        End If
        ConfigureReport()

        ' Returns False without printing when the database cannot be opened; the Finally block
        ' still resets the progress bar and invokes the callback.
        connection = Utility.OpenPsiDatabase(psiId)
        If connection Is Nothing Then Return False
        Dim sql As String
        ' An empty or Nothing return number (VB's string = treats them as equal) selects every
        ' header of the flow between the two periods inclusive. Otherwise only the given return is
        ' selected, and its text must convert with CInt.
        If _returnNumber = String.Empty Then
          sql = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE ReturnFlow='{0}' AND ReturnPeriod>='{1}' AND ReturnPeriod<='{2}' ORDER BY ReturnNumber DESC", TypeConverter.ToString(_returnFlow), Replace(_fromPeriod, "'", "''"), Replace(_toPeriod, "'", "''"))
        Else
          sql = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE ReturnNumber={0}  ORDER BY ReturnNumber DESC", CInt(_returnNumber))
        End If
        adapter = New PritalorDataAdapter(connection, sql, "ReturnHeaders")
        dataSet = New DataSet()
        dataSet.Locale = CultureInfo.InvariantCulture
        adapter.FillSchema(dataSet, SchemaType.Mapped)
        adapter.Fill(dataSet)

        ' The progress bar counts headers while reading; PrintReport reconfigures it for the
        ' printed rows.
        ProgressBar.Configure(0, dataSet.Tables(0).Rows.Count, 1, _info)
        ' main loop is the read and if a progress bar is used it can be interrupted
        ProgressBar.MayInterrupt = True

        Dim returnCount As Integer
        For Each dataRow As DataRow In dataSet.Tables(0).Rows
          ProgressBar.Increment()
          ' If a progress bar is used the main loop of read and write to file is cancelable
          If ProgressBar.Interrupted Then Exit For
          If ReportReturn(dataRow) Then returnCount += 1
        Next

        ' Prices for the totals row are derived from the grand totals in the same way as row
        ' prices.
        Dim price1 As Decimal
        Dim price2 As Decimal
        If _needPrice Then
          If _netMassTotal <> 0D Then price1 = _invoiceValueTotal / _netMassTotal
          If _unitsTotal <> 0D Then price2 = _invoiceValueTotal / _unitsTotal
        End If
        ' The totals row uses return number 99999 and the SEPARATOR marker as its period;
        ' PrintReport sorts it last and GetData draws the separator before it.
        If _needTotals Or _needPrice Then
          Dim totalCaption As String = ResourceManager.GetCaption("Totals", CONTEXT_NAME)
          _column0Width = Math.Max(_column0Width, totalCaption.Length)
          _reportData.Report.AddReportRow(totalCaption, 99999, SEPARATOR, _invoiceValueTotal, _statisticalValueTotal, _netMassTotal, _unitsTotal, price1, price2, Nothing)
        End If

        ' Success needs at least one header for which ReportReturn returned True; a failed print
        ' clears it and sets PrintAborted.
        _success = returnCount <> 0
        If _success Then
          If Not PrintReport(_info) Then
            _success = False
            _printAborted = True
          End If
        End If

        Return _success
      Catch ex As Exception
        Handler.Report(ex)
        If Handler.IsCritical(ex) Then Throw New AppException(ex)
        Return False
      Finally
        If adapter IsNot Nothing Then
          adapter.Dispose()
          adapter = Nothing
        End If
        If dataSet IsNot Nothing Then
          dataSet.Dispose()
          dataSet = Nothing
        End If
        Utility.ClosePsiDatabase(connection)
        connection = Nothing

        ' If a progress bar is used the main loop of read and write to file is cancelable
        If ProgressBar.Interrupted Then _aborted = True
        ProgressBar.Reset()

        ' The callback fires on every exit path after cleanup, so the flags it may read are
        ' already final.
        If _callback IsNot Nothing Then _callback.Invoke()
      End Try
    End Function ' DoReport

    ''' <summary>Get and format data for one report line.</summary>
    ''' <param name="document">The document (PrinterSettings).</param>
    ''' <param name="recordIndex">The index of the data row.</param>
    ''' <returns>True if a line was produced, otherwise false.</returns>
    Private Function GetData(document As MyPrintDocument, recordIndex As Integer) As Boolean
      ' Returns False once the index passes the last row of the sorted view, or when printing is
      ' interrupted, which also sets Aborted.
      Dim rowCount As Integer = _reportData.Report.DefaultView.Count
      If recordIndex >= rowCount Then Return False

      ' If a progress bar is used the main loop of read and write to file is cancelable
      If ProgressBar.ShowInterrupted(recordIndex, _printing) Then
        _aborted = True
        Return False
      End If

      Dim dataRowView As DataRowView = _reportData.Report.DefaultView.Item(recordIndex)

      Dim isCountTotal As Boolean
      ' The totals row is recognised by the SEPARATOR marker in its period column; the marker is
      ' replaced so the period cell prints blank.
      If SEPARATOR.Equals(dataRowView(2)) Then
        isCountTotal = True
        document.Separator()
        dataRowView(2) = String.Empty
      End If

      ' Values are emitted in the order PrintReport declares its fields: the grouping value first
      ' when there is one, then each non-Nothing entry of _showFields.
      If _orderField IsNot Nothing Then document.AddData(dataRowView(0))
      For Each value As String In _showFields
        Select Case value
          Case Nothing
          Case "Price1", "Price2"
            ' Prices print with two decimals in the local culture, so 2.5 becomes 2.50 or 2,50.
            Dim price As String = String.Format(Culture.Settings.LocalCulture, "{0:0.00}", dataRowView(value))
            document.AddData(price)
          Case "ReturnNumber"
            ' In the totals row, SpecialTotal, which has no grouping column, shows the totals
            ' caption from the Value column in the return number column; other types leave that
            ' cell blank.
            If isCountTotal Then
              If _reportType = ReportType.SpecialTotal Then
                document.AddData(dataRowView(0))
              Else
                document.AddData(String.Empty)
              End If
            Else
              document.AddData(Formatters.FormatReturnNumber(dataRowView(value)))
            End If
          Case "NetMass", "SupplementaryUnits", "InvoiceValue", "StatisticalValue"
            document.AddData(CDec(dataRowView(value)))
          Case "UnitQualifier"
            ' The column's stored value is turned into qualifier text here, at print time.
            document.AddData(OverallContext.LookupQualifier(dataRowView(value)))
          Case Else
            document.AddData(dataRowView(value))
        End Select
      Next

      Return True
    End Function ' GetData

    ''' <summary>Print the report.</summary>
    ''' <returns>True if printed, false otherwise.</returns>
    Private Function PrintReport(title As String) As Boolean
      Dim psiId As String = PsiContext.CurrentId

      ' GetData reads rows through DefaultView by index, so the sort must be set before printing.
      ' The totals row, marked by return number 99999, is kept last whatever its caption.
      If Not _reportData.Report.Columns.Contains("TotalsLast") Then _
        _reportData.Report.Columns.Add("TotalsLast", GetType(Integer), "IIF(ReturnNumber = 99999, 1, 0)")
      _reportData.Report.DefaultView.Sort = "TotalsLast, Value, ReturnNumber"
      ProgressBar.Configure(0, _reportData.Report.DefaultView.Count, 1, Nothing)

      ' GetData becomes the row source; every header and field below must be added before Print is
      ' called.
      Dim printer As New ListPrinter(CONTEXT_NAME, _dialog)
      printer.GetData = AddressOf GetData
      printer.Landscape = _landscape
      ' When the progress bar reports an interruption at this point, an aborted notice heads the
      ' output.
      If ProgressBar.Interrupted Then
        Dim message As String = ResourceManager.GetMessage("OperationAborted")
        printer.AddHeaderWithNewLine("", message)
      End If
      If OverallContext.MemberState <> MemberState.PT Then ' Returns declaration in Portugal need no psi
        printer.AddHeaderWithNewLine("lPSI", Formatters.FormatPsi(psiId) & " (" & OverallContext.CcDeclarants.Item(psiId).Description & ")")
      End If

      ' A single-return report shows the from period as that return's period.
      If _returnNumber = String.Empty Then
        printer.AddHeaderWithNewLine("FromPeriod", Formatters.FormatReturnPeriodLong(_fromPeriod))
        printer.AddHeaderWithNewLine("ToPeriod", Formatters.FormatReturnPeriodLong(_toPeriod))
      Else
        printer.AddHeaderWithNewLine("ReturnPeriod", Formatters.FormatReturnPeriodLong(_fromPeriod))
        printer.AddHeaderWithNewLine("ReturnNumber", Formatters.FormatReturnNumber(_returnNumber))
      End If
      printer.AddHeaderWithNewLine("ReturnFlow", Formatters.FormatReturnFlow(_returnFlow))
      If Not OverallContext.IsEmuCountry Then
        printer.AddHeaderWithNewLine("CurrencyIndicator", OverallContext.LocalCurrencyCode)
      End If
      ' For origin country reports, only the first two characters of the value appear in the
      ' header.
      If _reportType = ReportType.OriginCountry AndAlso _value IsNot Nothing Then _value = _value.Substring(0, 2)
      ' The header shows the bare value, or the value followed by " - " and the description found
      ' by ConfigureReport.
      If _formattedValue Is Nothing Then
        printer.AddHeader(_reportType.ToString(), _value)
      Else
        printer.AddHeader(_reportType.ToString(), _value & " - " & _formattedValue)
      End If

      ' Configure the data declaration
      printer.AddDataField(_orderField, _column0Width + 1, False)
      For Each value As String In _showFields
        Select Case value
          Case Nothing
          Case "Price1", "Price2"
            printer.AddDataField(value, OverallContext.FieldWidth(value), True)
          Case "ReturnNumber"
            printer.AddDataField(value, 8, False)
          Case "ReturnPeriod"
            printer.AddDataField(value, 6, False)
          Case "NetMass", "SupplementaryUnits", "InvoiceValue", "StatisticalValue"
            printer.AddDataField(value, OverallContext.FieldWidth(value), True)
          Case "UnitQualifier"
            Dim maxLen As Integer
            ' The qualifier column is as wide as the longest qualifier description in the cache.
            For Each qualifier As Caching.CacheItem In OverallContext.CcUnitQualifiers
              If qualifier.Description.Length > maxLen Then maxLen = qualifier.Description.Length
            Next
            printer.AddDataField(value, maxLen)
          Case Else
            printer.AddDataField(value, OverallContext.FieldWidth(value), False)
        End Select
      Next

      ' The printer's result is returned; False makes DoReport clear Success and set PrintAborted.
      Return printer.Print(title)
    End Function ' PrintReport

  End Class ' Report

End Namespace ' IDEP.Output
