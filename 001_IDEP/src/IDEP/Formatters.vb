' Static helpers that turn raw values (database fields that may be Nothing or DBNull, enum codes,
' period strings, identifiers) into display text. Codes and numbers are formatted with the
' invariant culture, and dates with the local culture. Initialise must run before
' FormatLineNumber, because until then the line-number pattern is Nothing and String.Format
' throws; it also replaces the default ETS flow captions with localised ones. PsiFormat must be
' set before FormatPsi. Flow, category and type lookups read the cache of the latest year unless a
' year is passed, and DisplayCode chooses between "code-description" and the description alone.
Imports IDEP.Types

Namespace IDEP
    Public NotInheritable Class Formatters
        ''' <summary>
        ''' Set only by Initialise; Nothing until then.
        ''' </summary>
        Private Shared _lineNumberFormat As String
        ''' <summary>
        ''' Shared switch read by every flow, category and type formatter below, so changing it
        ''' affects all callers at once.
        ''' </summary>
        Private Shared _displayCode As Boolean
        ''' <summary>
        ''' In FLOW_FORMAT, TYPE_FORMAT and CATEGORY_FORMAT, {0} is the cache item's Extra and {1}
        ''' its Description, for example Extra "1" and Description "Arrival" give "1-Arrival".
        ''' </summary>
        Private Const FLOW_FORMAT As String = "{0}-{1}"
        Private Const TYPE_FORMAT As String = "{0}-{1}"
        Private Const CATEGORY_FORMAT As String = "{0}-{1}"
        ''' <summary>
        ''' Year padded to four digits and month to two: year 2023 and month 7 give "202307".
        ''' </summary>
        Public Const PeriodFormat As String = "{0:0000}{1:00}"
        ''' <summary>
        ''' Year and quarter number joined by a hyphen: 2023 and 2 give "2023-2".
        ''' FormatReturnPeriod(String) relies on this hyphen to recognise a quarter.
        ''' </summary>
        Public Const QuarterFormat As String = "{0:0000}-{1:0}"
        Public Const FactorFormat As String = "#,##0.########"
        Public Const ExchangeRateFormat As String = "#,##0.######"
        ''' <summary>
        ''' Argument order is reversed, so the workstation value comes first and the number is
        ''' zero-padded to six digits: 42 with workstation "W" gives "W000042".
        ''' </summary>
        Public Const ReturnNumberFormat As String = "{1}{0:000000}"
        Private Shared _psiFormat As String
        ''' <summary>
        ''' A goods code of nine characters that starts with this character is treated by
        ''' LookupGoodsCodeDescription as an eight-digit CN8 code.
        ''' </summary>
        Public Const MagicCn8Marker As Char = "‡"c
        Public Shared Property PsiFormat() As String
            Get
                Return _psiFormat
            End Get
            Set(ByVal Value As String)
                _psiFormat = Value
            End Set
        End Property
        Public Shared Property DisplayCode() As Boolean
            Get
                Return _displayCode
            End Get
            Set(ByVal Value As Boolean)
                _displayCode = Value
            End Set
        End Property

        Public Shared Sub Initialise()
            ' When the resource has no translation, the bare "{0}" pattern is used, so line
            ' numbers print without decoration.
            Dim loc As String = Localisation.ResourceManager.GetCaption("LineNumberFormat", "Formats")
            If Localisation.ResourceManager.NoTranslation(loc) Then
                _lineNumberFormat = "{0}"
            Else
                _lineNumberFormat = loc
            End If

            _expenditure = Localisation.ResourceManager.GetCaption("Expenditure", "ETS")
            _income = Localisation.ResourceManager.GetCaption("Income", "ETS")
            ' The combined caption is built from the localised captions, income first, so it has
            ' to follow their assignment.
            _both = _income & " & " & _expenditure
        End Sub

        Public Shared Function FormatDate(ByVal value As Object) As String
            Return FormatDateTime(value, "{0:dd/MM/yyyy}")
        End Function
        Public Shared Function FormatDateTime(ByVal value As Object) As String
            Return FormatDateTime(value, "{0:dd/MM/yyyy HH:mm}")
        End Function
        ''' <summary>
        ''' Nothing and DBNull give an empty string, but a value that cannot be cast, or a date
        ''' meaning "no date", gives Nothing, so callers can see either result.
        ''' </summary>
        Private Shared Function FormatDateTime(ByVal value As Object, ByVal pattern As String) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim dt As DateTime
            Try
                dt = CDate(value)
                ' Any date in 1899, which includes the OLE zero date 30/12/1899, and
                ' DateTime.MinValue (what Nothing compares as) count as no date.
                If dt.Year = 1899 OrElse dt = Nothing Then
                    Return Nothing
                End If
            Catch ex As InvalidCastException
                Return Nothing
            End Try

            ' The converted date is formatted, with the local culture supplying the separators.
            Return String.Format(Culture.Settings.LocalCulture, pattern, dt)
        End Function

        Public Shared Function FormatReturnNumber(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            ' Only a null or DBNull value is screened; a non-numeric string makes Convert.ToInt32
            ' throw, and nothing here catches it.
            Return FormatReturnNumber(Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture))
        End Function
        Public Shared Function FormatOriginCountry(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim country As String = value.ToString()
            ' Longer values are cut to their first two characters, so "FRA" becomes "FR".
            If country.Length > 2 Then
                Return country.Substring(0, 2)
            End If

            Return country
        End Function

        Public Shared Function LookupFieldName(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim ret As String = Localisation.ResourceManager.GetCaption(value.ToString(), "FieldName")
            If ret Is Nothing Then
                Return Nothing
            End If

            ' A leading "»" on the caption is removed, and the rest is returned.
            If ret.StartsWith("»") = True Then
                Return ret.Substring(1)
            End If

            Return ret
        End Function

        Public Shared Function LookupCurrency(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim ret As String = Localisation.ResourceManager.GetCaption(value.ToString(), "Currency")
            ' An untranslated currency code is shown as the raw code.
            If Localisation.ResourceManager.NoTranslation(ret) Then
                Return value.ToString()
            End If
            Return ret
        End Function

        Public Shared Function LookupCurrencyTimestamp(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            ' The value must be a CacheItem, or CType throws InvalidCastException. An item without
            ' an attached rate falls back to a plain currency lookup of its Description.
            Dim currency As Caching.CacheItem = CType(value, Caching.CacheItem)
            If currency.Obj Is Nothing Then
                Return LookupCurrency(currency.Description)
            End If

            Dim rate As CacheObjects.ExchangeRateCacheObject = CType(currency.Obj, CacheObjects.ExchangeRateCacheObject)

            Dim ret As String = Localisation.ResourceManager.GetCaption(rate.Description, "Currency")
            If Localisation.ResourceManager.NoTranslation(ret) Then
                ret = rate.Description
            End If

            Dim dt As DateTime = Jalvedor.Alternative.IntegerToDateTime(rate.Timestamp)
            ' Comparing with Nothing means "later than DateTime.MinValue", so the " - dd/MM/yyyy"
            ' suffix is added only when the converted timestamp holds a real date.
            If dt > Nothing Then
                ret = ret & " - " & FormatDate(dt)
            End If

            Return ret
        End Function

        Public Shared Function FormatReturnNumber(ByVal number As Integer) As String
            Return String.Format( _
                Globalization.CultureInfo.InvariantCulture, _
                ReturnNumberFormat, _
                number, _
                Context.OverallContext.Workstation)
        End Function
        ''' <summary>
        ''' Uses the pattern loaded by Initialise.
        ''' </summary>
        Public Shared Function FormatLineNumber(ByVal number As Integer) As String
            Return String.Format( _
                Globalization.CultureInfo.InvariantCulture, _
                _lineNumberFormat, _
                number)
        End Function

        Public Shared Function FormatReturnFlow(ByVal value As ReturnFlow) As String
            ' The enum's integer value is taken as a character code, so a member valued 65 is
            ' looked up as "A". The other enum overloads below use the same conversion.
            Return FormatReturnFlow(CStr(Convert.ToChar(CInt(value))))
        End Function
        Public Shared Function FormatReturnFlow(ByVal value As String) As String
            ' An unknown code gives Nothing rather than an empty string.
            Dim cacheItem As Caching.CacheItem = Context.OverallContext.LatestYearInfo.CcReturnFlow(value)
            If cacheItem Is Nothing Then
                Return Nothing
            ElseIf _displayCode Then
                Return String.Format( _
                    Globalization.CultureInfo.InvariantCulture, _
                    FLOW_FORMAT, _
                    cacheItem.Extra, _
                    cacheItem.Description _
                )
            Else
                Return cacheItem.Description
            End If
        End Function
        Private Shared _expenditure As String = "A"
        Private Shared _income As String = "D"
        Private Shared _both As String = "A & D"
        ''' <summary>
        ''' DBNull is not screened here. Its ToString is empty, so it falls to Case Else and returns
        ''' an empty string.
        ''' </summary>
        Public Shared Function FormatEtsFlow(ByVal value As Object) As String
            If value Is Nothing Then
                Return String.Empty
            End If

            Select Case value.ToString()
                ' Both "A" and "T" map to the expenditure caption, and both "D" and "S" map to the
                ' income caption. Any unlisted code is shown unchanged.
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

        Public Shared Function FormatReturnCategory(ByVal value As ReturnCategory) As String
            Return FormatReturnCategory(CStr(Convert.ToChar(CInt(value))))
        End Function
        Public Shared Function FormatReturnCategory(ByVal value As String, ByVal year As Int32) As String
            ' When there is no context for the requested year, the lookup falls back to the latest
            ' year instead of failing.
            Dim yc As Context.MsYearContext = Context.OverallContext.YearContext(year)
            If yc Is Nothing Then
                Return FormatReturnCategory(value)
            End If

            Dim cacheItem As Caching.CacheItem = yc.CcReturnCategory(value)
            If cacheItem Is Nothing Then
                Return Nothing
            ElseIf _displayCode Then
                Return String.Format( _
                    Globalization.CultureInfo.InvariantCulture, _
                    CATEGORY_FORMAT, _
                    cacheItem.Extra, _
                    cacheItem.Description _
                )
            Else
                Return cacheItem.Description
            End If
        End Function
        Public Shared Function FormatReturnCategory(ByVal value As String) As String
            Dim cacheItem As Caching.CacheItem = Context.OverallContext.LatestYearInfo.CcReturnCategory(value)
            If cacheItem Is Nothing Then
                Return Nothing
            ElseIf _displayCode Then
                Return String.Format( _
                    Globalization.CultureInfo.InvariantCulture, _
                    CATEGORY_FORMAT, _
                    cacheItem.Extra, _
                    cacheItem.Description _
                )
            Else
                Return cacheItem.Description
            End If
        End Function

        Public Shared Function FormatReturnType(ByVal value As ReturnType) As String
            Return FormatReturnType(CStr(Convert.ToChar(CInt(value))))
        End Function
        Public Shared Function FormatReturnType(ByVal value As String) As String
            Dim cacheItem As Caching.CacheItem = Context.OverallContext.LatestYearInfo.CcReturnType(value)
            If cacheItem Is Nothing Then
                Return Nothing
            ElseIf _displayCode Then
                Return String.Format( _
                    Globalization.CultureInfo.InvariantCulture, _
                    TYPE_FORMAT, _
                    cacheItem.Extra, _
                    cacheItem.Description _
                )
            Else
                Return cacheItem.Description
            End If
        End Function

        Public Shared Function FormatReturnPeriod(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            ' Only quarter periods in the "yyyy-q" form from QuarterFormat are localised, and only
            ' when ETS is enabled. Monthly "yyyymm" values pass through untouched.
            If Context.OverallContext.EtsEnabled = True AndAlso value.IndexOf("-", StringComparison.Ordinal) >= 0 Then
                'ETS Q1
                Dim q As Int32 = -TypeConverter.MonthOfPeriod(value)
                Dim s As String = Localisation.ResourceManager.GetCaption(q.ToString("0", System.Globalization.CultureInfo.InvariantCulture), "Quarter")
                ' A caption containing "{" is used as the pattern itself, with {0} the year and
                ' {1} the quarter; otherwise the result is "caption year".
                If s.IndexOf("{", StringComparison.Ordinal) >= 0 Then
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, s, TypeConverter.YearOfPeriod(value), q)
                Else
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", s, TypeConverter.YearOfPeriod(value))
                End If
            End If

            Return value
        End Function
        ''' <summary>
        ''' Passing a String argument selects the String overload; this one only guards against null
        ''' and DBNull and does no localisation.
        ''' </summary>
        Public Shared Function FormatReturnPeriod(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Return value.ToString()
        End Function
        Public Shared Function FormatReturnPeriodLong(ByVal value As String) As String
            If value Is Nothing OrElse value.Length = 0 Then
                Return String.Empty
            ElseIf value.Length <> 6 Then
                Return value
            Else
                Dim month As Int32 = TypeConverter.MonthOfPeriod(value)
                ' A negative month marks a quarter period, which is handed to the quarter
                ' formatting above.
                If month < 0 Then
                    Return FormatReturnPeriod(value)
                End If
                ' "202307" gives the localised name of month 7 followed by " 2023".
                Dim m As String = Localisation.ResourceManager.MonthName(Integer.Parse(value.Substring(4, 2), Globalization.CultureInfo.InvariantCulture))
                Dim y As String = value.Substring(0, 4)
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", m, y)
            End If
        End Function
        Public Shared Function FormatReturnPeriod(ByVal year As Int32, ByVal month As Int32) As String
            ' A negative month stands for a quarter: year 2023 and month -2 build "2023-2", which
            ' is then localised only if ETS is enabled.
            If month < 0 Then
                Return FormatReturnPeriod(String.Format(Globalization.CultureInfo.InvariantCulture, QuarterFormat, year, -month))
            End If
            Return String.Format( _
                Globalization.CultureInfo.InvariantCulture, _
                PeriodFormat, _
                year, _
                month _
            )
        End Function

        ''' <summary>
        ''' Walks the PSI pattern: "." is kept, "~" becomes "-", and each other character is
        ''' replaced by the next character of the value, or by a space once the value runs out. With
        ''' pattern "XX.XXX~X" and value "ABCDEFGH", the pattern gives "AB.CDE-F" and the unused
        ''' "GH" is appended, giving "AB.CDE-FGH".
        ''' </summary>
        Private Shared Function ApplyPsiFormat(ByVal value As String) As String
            Dim array As Char() = _psiFormat.ToCharArray()
            Dim index As Int32
            For i As Int32 = 0 To array.Length - 1
                Select Case array(i)
                    Case "."c
                        Continue For
                    Case "~"c
                        array(i) = "-"c
                        Continue For
                    Case Else
                        If index < value.Length Then
                            array(i) = value.Chars(index)
                        Else
                            array(i) = " "c
                        End If
                        index += 1
                End Select
            Next
            ' Trailing spaces from pattern slots the value did not fill are dropped here, so a
            ' short value gives no trailing blanks.
            Dim ret As String = (New String(array)).TrimEnd()
            ' Guards Substring: when the value is shorter than the slots consumed, index exceeds
            ' its length and nothing is appended.
            If index <= value.Length Then
                ret = ret & value.Substring(index)
            End If

            ' For the LU member state, every non-empty result gets an "LU" prefix.
            If value <> String.Empty AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                ret = "LU" & ret
            End If

            Return ret
        End Function

        Public Shared Function FormatPsi(ByVal value As Object) As String
            If value Is Nothing Then
                Return Nothing
            ElseIf value Is DBNull.Value Then
                Return Nothing
            ElseIf value Is String.Empty Then
                Return Nothing
            Else
                Return ApplyPsiFormat(value.ToString())
            End If
        End Function

        Public Shared Function LookupImportName(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim ret As String = Localisation.ResourceManager.GetCaption(value.ToString(), "ImportName")
            If Localisation.ResourceManager.NoTranslation(ret) Then
                Return value.ToString()
            End If

            Return ret
        End Function

        Public Shared Function LookupImportDescription(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return String.Empty
            End If

            Dim ret As String = Localisation.ResourceManager.GetCaption(value.ToString(), "ImportDescription")
            If Localisation.ResourceManager.NoTranslation(ret) Then
                Return value.ToString()
            End If

            Return ret
        End Function

        Public Shared Function LookupMnemonic(ByVal mnemonic As Object) As String
            If mnemonic Is Nothing OrElse mnemonic Is DBNull.Value Then
                Return String.Empty
            End If

            ' Uses the single-argument GetCaption overload, and its result is returned without a
            ' NoTranslation fallback.
            Return Localisation.ResourceManager.GetCaption(mnemonic.ToString)
        End Function

        Public Shared Function LookupGoodsCodeDescription(ByVal value As Object) As String
            If value Is Nothing Then
                Return Nothing
            End If

            Dim goodsCode As String = value.ToString()
            ' Only nine-character codes that start with the marker are described, using the eight
            ' characters after it and the latest year. Any other code, including DBNull (whose
            ' text is empty), is returned unchanged.
            If goodsCode.Length = 9 AndAlso goodsCode.Chars(0) = MagicCn8Marker Then
                Return CN8.Browser.Description(goodsCode.Substring(1, 8), Context.OverallContext.LatestYearInfo.Year, True)
            Else
                Return goodsCode
            End If
        End Function

        ''' <summary>
        ''' The private constructor stops instances being created, so all members are used through
        ''' the class.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class
End Namespace
