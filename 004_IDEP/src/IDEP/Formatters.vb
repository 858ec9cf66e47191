' Shared helpers that turn raw database, cache and enum values into display strings: dates, return
' numbers, periods, flows, categories, types, PSI codes and localised captions. Initialise should
' run first. It loads the line-number format and the ETS flow captions; until then the flow fields
' keep their single-letter defaults and _lineNumberFormat is Nothing. DisplayCode decides whether
' cache-backed lookups show "code-description" or the description alone. PsiFormat supplies the
' mask that FormatPsi applies. Most Object overloads return an empty string for Nothing or DBNull,
' while cache lookups return Nothing when a code is not found.
Imports System.Globalization
Imports IDEP.Context
Imports IDEP.Types
Imports Jalvedor.Alternative

Namespace IDEP
Public NotInheritable Class Formatters

  ''' <summary>
  ''' A private constructor stops instances being created; every member is Shared.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' FormatLineNumber uses this as its format string, so it depends on Initialise having set it.
  ''' </summary>
  Private Shared _lineNumberFormat As String
  Private Shared _displayCode As Boolean
  ''' <summary>
  ''' FormatPsi reads this mask through ApplyPsiFormat, which calls ToCharArray on it, so it must be
  ''' set before any PSI is formatted.
  ''' </summary>
  Private Shared _psiFormat As String

#Region "Initialise"

  Public Shared Sub Initialise()
    Dim lfString As String = Localisation.ResourceManager.GetCaption("LineNumberFormat", "Formats")
    ' Without a translation, line numbers fall back to "{0}" and print as plain integers.
    If Localisation.ResourceManager.NoTranslation(lfString) Then
      _lineNumberFormat = "{0}"
    Else
      _lineNumberFormat = lfString
    End If
    ' These assignments overwrite the single-letter defaults declared further down. _both is built
    ' last because it needs the other two captions.
    _expenditure = Localisation.ResourceManager.GetCaption("Expenditure", "ETS")
    _income = Localisation.ResourceManager.GetCaption("Income", "ETS")
    _both = _income & " & " & _expenditure

  End Sub

  Public Shared Property PsiFormat As String
    Get
      Return _psiFormat
    End Get
    Set(value As String)
      _psiFormat = value
    End Set
  End Property

  Public Shared Property DisplayCode As Boolean
    Get
      Return _displayCode
    End Get
    Set(value As Boolean)
      _displayCode = value
    End Set
  End Property

#End Region

#Region "Date, Datetime and Number Formats"

  ''' <summary>
  ''' The three patterns are identical; each joins a cache item's Extra code and Description with a
  ''' hyphen.
  ''' </summary>
  Const FLOW_FORMAT As String = "{0}-{1}"
  Const TYPE_FORMAT As String = "{0}-{1}"
  Const CATEGORY_FORMAT As String = "{0}-{1}"

  ''' <summary>
  ''' PeriodFormat turns (2023, 7) into "202307", and QuarterFormat turns (2023, 2) into "2023-2".
  ''' </summary>
  Public Const PeriodFormat As String = "{0:0000}{1:00}"
  Public Const QuarterFormat As String = "{0:0000}-{1:0}"
  ''' <summary>
  ''' Both formats use group separators and drop trailing zeros, keeping up to eight decimals for
  ''' factors and six for exchange rates.
  ''' </summary>
  Public Const FactorFormat As String = "#,##0.########"
  Public Const ExchangeRateFormat As String = "#,##0.######"
  ''' <summary>
  ''' Argument {1} comes first, so number 42 from workstation W prints as "W000042". Numbers over
  ''' six digits are not cut, only left unpadded.
  ''' </summary>
  Public Const ReturnNumberFormat As String = "{1}{0:000000}"

#End Region

#Region "Formats"

  Public Shared Function FormatDate(value As Object) As String
    ' The day-first pattern is fixed; LocalCulture only supplies the characters that the "/" and
    ' ":" placeholders become.
    Return FormatDateTime(value, "{0:dd/MM/yyyy}")
  End Function

  Public Shared Function FormatDateTime(value As Object) As String
    Return FormatDateTime(value, "{0:dd/MM/yyyy HH:mm}")
  End Function

  Private Shared Function FormatDateTime(value As Object, pattern As String) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim dateValue As DateTime
    Try
      dateValue = CType(value, DateTime)
      ' Any date in year 1899, and DateTime.MinValue, counts as blank and yields vbNullString
      ' (Nothing), not an empty string.
      If dateValue.Year() = 1899 OrElse dateValue = DateTime.MinValue Then
        Return vbNullString
      End If
    Catch invalidCast As InvalidCastException
      Return vbNullString
    End Try
    Return String.Format(Culture.Settings.LocalCulture, pattern, dateValue)
  End Function

  Public Shared Function FormatReturnNumber(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    ' The value goes to the Int32 overload, which prefixes the workstation.
    Return FormatReturnNumber(Convert.ToInt32(value, CultureInfo.InvariantCulture))
  End Function

  ''' <summary>
  ''' LookupGoodsCodeDescription treats a nine-character code that begins with this marker as the
  ''' marker followed by an eight-character CN8 code.
  ''' </summary>
  Public Const MagicCn8Marker As Char = "‡"c

  Public Shared Function FormatOriginCountry(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim str As String = value.ToString()
    ' Only the first two characters are kept, so "FRX" becomes "FR"; shorter strings pass through
    ' unchanged.
    If (str.Length > 2) Then
      Return str.Substring(0, 2)
    Else
      Return str
    End If
  End Function

  Public Shared Function LookupFieldName(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim cptStr As String = Localisation.ResourceManager.GetCaption(value.ToString(), "FieldName")
    ' A Nothing caption passes through, and a caption that starts with "»" loses that character.
    If cptStr Is Nothing Then Return Nothing
    If cptStr.StartsWith("»") Then Return cptStr.Substring(1)
    Return cptStr
  End Function

  Public Shared Function LookupCurrency(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim cptStr As String = Localisation.ResourceManager.GetCaption(value.ToString(), "Currency")
    ' When no translation exists, the raw currency code is shown.
    If (Localisation.ResourceManager.NoTranslation(cptStr)) Then Return value.ToString()
    Return cptStr
  End Function


  Public Shared Function LookupCurrencyTimestamp(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    ' The value must be a CacheItem. When it has no attached object, only its Description goes
    ' through the plain currency lookup.
    Dim cacheItem As Caching.CacheItem = CType(value, Caching.CacheItem)
    If cacheItem.Obj Is Nothing Then Return LookupCurrency(cacheItem.Description)
    Dim exchangeRateCacheObject As CacheObjects.ExchangeRateCacheObject = CType(cacheItem.Obj, CacheObjects.ExchangeRateCacheObject)
    Dim currencyString As String = Localisation.ResourceManager.GetCaption(exchangeRateCacheObject.Description, "Currency")
    If Localisation.ResourceManager.NoTranslation(currencyString) Then
      currencyString = exchangeRateCacheObject.Description
    End If
    Dim timestamp As DateTime = IntegerToDateTime(exchangeRateCacheObject.Timestamp)
    ' The date is appended only when the converted timestamp is above DateTime.MinValue, giving
    ' "caption - dd/MM/yyyy".
    If timestamp > DateTime.MinValue Then
      currencyString = currencyString & " - " & FormatDate(timestamp)
    End If
    Return currencyString
  End Function

#End Region

#Region "Controls and references"

#End Region

#Region "Statistical Returns Formats"

  Public Shared Function FormatReturnNumber(number As Int32) As String
    Return String.Format(CultureInfo.InvariantCulture, ReturnNumberFormat, number, OverallContext.Workstation)
  End Function

  Public Shared Function FormatLineNumber(number As Int32) As String
    Return String.Format(CultureInfo.InvariantCulture, _lineNumberFormat, number)
  End Function

  Public Shared Function FormatReturnFlow(value As Types.ReturnFlow) As String
    ' The enum is turned into its character code, and that character is looked up as a string key.
    Return FormatReturnFlow(Convert.ToChar(value))
  End Function

  Public Shared Function FormatReturnFlow(value As String) As String
    ' This lookup always reads the latest year's cache.
    Dim cacheItem As Caching.CacheItem = Context.OverallContext.LatestYearInfo.CcReturnFlow.Item(value)
    If cacheItem Is Nothing Then
      Return Nothing
    End If
    If Formatters.DisplayCode Then
      Return String.Format(CultureInfo.InvariantCulture, FLOW_FORMAT, cacheItem.Extra, cacheItem.Description)
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared Function FormatEtsFlow(value As Object) As String
    If value Is Nothing Then Return String.Empty
    Dim flow As String = value.ToString()
    ' A and T map to the expenditure caption, D and S to income, and B to both. Any other code,
    ' including the empty text of DBNull, is echoed back.
    Select Case flow
      Case "A", "T"
        Return _expenditure
      Case "D", "S"
        Return _income
      Case "B"
        Return _both
      Case Else
        Return value.ToString()
    End Select
  End Function

  ''' <summary>
  ''' These defaults only apply until Initialise replaces them with localised captions.
  ''' </summary>
  Private Shared _income As String = "D"
  Private Shared _expenditure As String = "A"
  Private Shared _both As String = "A & D"

  Public Shared Function FormatReturnCategory(value As Types.ReturnCategory) As String
    Return FormatReturnCategory(Convert.ToChar(value))
  End Function

  Public Shared Function FormatReturnCategory(value As String, year As Int32) As String
    Dim yearContext = OverallContext.YearContext(year)
    ' A year with no context falls back to the latest-year lookup.
    If yearContext Is Nothing Then
      Return FormatReturnCategory(value)
    End If
    Dim cacheItem As Caching.CacheItem = yearContext.CcReturnCategory.Item(value)
    If cacheItem Is Nothing Then
      Return Nothing
    End If
    If DisplayCode Then
      Return String.Format(CultureInfo.InvariantCulture, CATEGORY_FORMAT, cacheItem.Extra, cacheItem.Description)
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared Function FormatReturnCategory(value As String) As String
    Dim cacheItem As Caching.CacheItem = OverallContext.LatestYearInfo.CcReturnCategory.Item(value)
    If cacheItem Is Nothing Then
      Return Nothing
    End If
    If DisplayCode Then
      Return String.Format(CultureInfo.InvariantCulture, CATEGORY_FORMAT, cacheItem.Extra, cacheItem.Description)
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared Function FormatReturnType(value As Types.ReturnType) As String
    Return FormatReturnType(Convert.ToChar(value))
  End Function

  Public Shared Function FormatReturnType(value As String) As String
    Dim cacheItem As Caching.CacheItem = OverallContext.LatestYearInfo.CcReturnType.Item(value)
    If cacheItem Is Nothing Then
      Return Nothing
    End If
    If DisplayCode Then
      Return String.Format(CultureInfo.InvariantCulture, TYPE_FORMAT, cacheItem.Extra, cacheItem.Description)
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared Function FormatReturnPeriod(value As String) As String
    If String.IsNullOrEmpty(value) Then Return value
    ' Only hyphenated periods are reformatted, and only when ETS is enabled. Negating
    ' MonthOfPeriod gives the number used as the Quarter caption key, the same number
    ' FormatReturnPeriod(year, month) negates when it builds "yyyy-q".
    If OverallContext.EtsEnabled AndAlso value.IndexOf("-", StringComparison.Ordinal) >= 0 Then
      Dim iPeriod As Int32 = -Types.TypeConverter.MonthOfPeriod(value)
      Dim mntString As String = Localisation.ResourceManager.GetCaption(iPeriod.ToString("0", CultureInfo.InvariantCulture), "Quarter")
      ' A caption containing a placeholder is used as a format, with {0} as the year and {1} as
      ' the quarter. Otherwise the year is appended, so caption "Q2" with "2023-2" gives "Q2
      ' 2023".
      If mntString.IndexOf("{", StringComparison.Ordinal) >= 0 Then
        Return String.Format(CultureInfo.InvariantCulture, mntString, Types.TypeConverter.YearOfPeriod(value), iPeriod)
      Else
        Return String.Format(CultureInfo.InvariantCulture, "{0} {1}", mntString, Types.TypeConverter.YearOfPeriod(value))
      End If
    End If
    Return value
  End Function

  Public Shared Function FormatReturnPeriod(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Return value.ToString()
  End Function

  Public Shared Function FormatReturnPeriodLong(value As String) As String
    If value Is Nothing OrElse value.Length = 0 Then Return String.Empty
    ' Only six-character values are expanded. "202307" becomes the month name for 7 followed by
    ' "2023", and a quarter such as "2023-2" is also six characters long.
    If value.Length <> 6 Then Return value
    ' A negative month marks a quarter, which goes to the ETS quarter formatting instead.
    If Types.TypeConverter.MonthOfPeriod(value) < 0 Then
      Return FormatReturnPeriod(value)
    End If
    Dim mntString As String = Localisation.ResourceManager.MonthName(Int32.Parse(value.Substring(4, 2), CultureInfo.InvariantCulture))
    Dim yrString As String = value.Substring(0, 4)
    Return String.Format(CultureInfo.InvariantCulture, "{0} {1}", mntString, yrString)
  End Function

  Public Shared Function FormatReturnPeriod(year As Int32, month As Int32) As String
    ' A negative month is built into a hyphenated string so the ETS quarter path can handle it.
    ' For example, (2023, -2) gives "2023-2".
    If month < 0 Then
      Return FormatReturnPeriod(String.Format(CultureInfo.InvariantCulture, QuarterFormat, year, -month))
    End If
    Return String.Format(CultureInfo.InvariantCulture, PeriodFormat, year, month)
  End Function

#Region "Psi"

  ''' <summary>
  ''' Each "." in the mask stays as is and each "~" becomes "-". Every other mask character takes
  ''' the next value character, or a space once the value runs out. With mask "XX.XXX~X", "123456"
  ''' gives "12.345-6", "1234567" gives "12.345-67" and "12" gives "12.   -".
  ''' </summary>
  Private Shared Function ApplyPsiFormat(ByVal value As String) As String
    Dim fmt() As Char = _psiFormat.ToCharArray()
    Dim pos As Int32
    For index As Int32 = 0 To fmt.Length - 1
      Select Case fmt(index)
        Case "."c
          ' Ignore;
        Case "~"c
          fmt(index) = "-"c
        Case Else
          If pos < value.Length() Then
            fmt(index) = value.Chars(pos)
          Else
            fmt(index) = " "c
          End If
          pos += 1
      End Select
    Next
    ' Trailing spaces left by a short value are trimmed before the extra characters are appended.
    Dim fmtStr As String = (New String(fmt)).TrimEnd
    ' When the value is shorter than the mask, pos is past its end and nothing is appended, which
    ' also keeps Substring in range.
    If pos <= value.Length() Then
      fmtStr += value.Substring(pos)
    End If
    ' For Luxembourg, a non-empty PSI gets the "LU" prefix.
    If Not value = String.Empty AndAlso OverallContext.MemberState = Culture.EU.MemberState.LU Then
      Return "LU" & fmtStr
    Else
      Return fmtStr
    End If
  End Function


  Public Shared Function FormatPsi(value As Object) As String
    If value Is Nothing Then Return Nothing
    If value Is DBNull.Value Then Return Nothing
    If value Is String.Empty Then Return Nothing
    Return ApplyPsiFormat(value.ToString())
  End Function

#End Region

  Public Shared Function LookupImportName(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim cptStr As String = Localisation.ResourceManager.GetCaption(value.ToString(), "ImportName")
    ' Without a translation, the import key itself is shown; LookupImportDescription follows the
    ' same rule.
    If Localisation.ResourceManager.NoTranslation(cptStr) Then
      Return value.ToString()
    Else
      Return cptStr
    End If
  End Function

  Public Shared Function LookupImportDescription(value As Object) As String
    If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
    Dim cptStr As String = Localisation.ResourceManager.GetCaption(value.ToString(), "ImportDescription")
    If Localisation.ResourceManager.NoTranslation(cptStr) Then
      Return value.ToString()
    Else
      Return cptStr
    End If
  End Function

  Public Shared Function LookupMnemonic(mnemonic As Object) As String
    If mnemonic Is Nothing OrElse mnemonic Is DBNull.Value Then Return String.Empty
    ' The caption comes back without a NoTranslation check, unlike the other lookups.
    Return Localisation.ResourceManager.GetCaption(mnemonic.ToString())
  End Function

  Public Shared Function LookupGoodsCodeDescription(value As Object) As String
    If value Is Nothing Then Return Nothing
    Dim strCode As String = value.ToString()
    ' A marked code asks the CN8 browser for the description of its eight digits in the latest
    ' year. Any other value is returned as its string.
    If strCode.Length = 9 AndAlso strCode.Chars(0) = MagicCn8Marker Then
      Return CN8.Browser.Description(strCode.Substring(1, 8), OverallContext.LatestYearInfo.Year, True)
    Else
      Return strCode
    End If
  End Function

#End Region

End Class
End Namespace
