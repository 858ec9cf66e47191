' Builds an ordered list of display items (ViewItem) for a grid view, one per accepted field name,
' for a given year and threshold category. The constructor resolves the year context, falling back
' to the latest year when the requested one is missing. It reads each numeric field's digit count
' and the currency-code preference once. Each Add call filters the field by the category, picks a
' format, alignment, lookup and sample content, then appends the item. GetEnumerator hands the
' items back in the order they were added.
Imports IDEP.Context
Imports IDEP.Settings
Namespace IDEP.Extensions.View
  ''' <summary>
  ''' Models a view by creating an ordered list of 
  ''' </summary>
  ''' <remarks>The defined order should be identical to the order in the table.</remarks>
  Public Class OrderedView
    ''' <summary>
    ''' Holds ViewItem entries in the order Add accepted them. That order is the column order the
    ''' class remarks say must match the table.
    ''' </summary>
    Dim _order As New ArrayList
    Dim _year As Integer
    ''' <summary>
    ''' Digit counts for the numeric fields, taken from the resolved year context; Add passes them
    ''' to CurrencyFormat as the decimal places.
    ''' </summary>
    Dim _ivDigits, _svDigits, _ivfDigits, _svfDigits, _nmDigits, _suDigits As Integer
    Dim _useCurrencyCode As Boolean
    ''' <summary>
    ''' Decides which fields Add accepts; when it is Nothing, Add accepts none.
    ''' </summary>
    Dim _tc As ThresholdCategory
    Public Sub New(ByVal year As Integer, ByVal category As ThresholdCategory)
      Me._year = year
      Dim yearContext As MsYearContext = OverallContext.YearContext(year)
      _tc = category
      ' An unknown year falls back to the latest year and overwrites _year, so ComputeMaxValue
      ' later looks up field lengths in the same year the digits came from.
      If yearContext Is Nothing Then
        yearContext = OverallContext.LatestYearInfo
        Me._year = yearContext.Year
      End If
      _ivDigits = CType(yearContext("InvoiceValue"), Integer)
      _svDigits = CType(yearContext("StatisticalValue"), Integer)
      _ivfDigits = CType(yearContext("InvoiceValueForeign"), Integer)
      _svfDigits = CType(yearContext("StatisticalValueForeign"), Integer)

      _nmDigits = CType(yearContext("NetMass"), Integer)
      _suDigits = CType(yearContext("SupplementaryUnits"), Integer)

      ' Read once here; only the InvoiceValue and StatisticalValue formats use it.
      Dim preferences As New Preferences
      _useCurrencyCode = preferences.UseCurrencyCode
    End Sub

    ''' <summary>
    ''' Passes center as False, but Add still overrides it for several fields.
    ''' </summary>
    Public Sub Add(ByVal fieldName As String)
      Add(fieldName, False)
    End Sub


    ''' <summary>
    ''' Builds the widest number the field can hold, used to size the column. With a field length of
    ''' 5 the text "99999.33333" is parsed invariantly and then formatted in the local culture, so a
    ''' two-decimal format shows about 99999.33.
    ''' </summary>
    Private Function ComputeMaxValue(ByVal fieldName As String, ByVal format As String) As String
      Return Convert.ToDecimal(New String("9"c, OverallContext.YearContext(_year).FieldLength(fieldName)) & ".33333", Globalization.CultureInfo.InvariantCulture).ToString(format, Culture.Settings.LocalCulture)
    End Function

    Public Sub Add(ByVal fieldName As String, ByVal center As Boolean)

      ' Fields not applicable to the category are dropped silently, so they get no column.
      If _tc Is Nothing OrElse Not _tc.Applicable(fieldName) Then Return

      ' Port stays only if at least one of Airport, Seaport or InlandPort applies to the category.
      If fieldName = "Port" AndAlso Not _tc.Applicable("Airport") AndAlso Not _tc.Applicable("Seaport") AndAlso Not _tc.Applicable("InlandPort") Then Return
      'Check if a field is applicable for the selected tc

      Dim ValueFormat As String = Nothing
      Dim lookupFunction As Gui.Grid.LookupFunction = Nothing
      Dim contentExample As String = Nothing


      ' Field names not listed below are still added, with Nothing for format, lookup and example.
      Select Case fieldName
        ' These get no format, lookup or sample text.
        Case "UnitQualifier", "Formula"

        Case "DeclarantReference"
          contentExample = "LUFR-01016666WW"
        Case "Region" : contentExample = "99"
        Case "DeliveryTerms"
          contentExample = "XXX"
        Case "LocationId", "TransactionCodeA", "TransactionCodeB", "AdditionalCode", "TransportMode" : contentExample = "9"
        Case "Port", "Procedure"
          contentExample = ComputeMaxValue(fieldName, Culture.Settings.CurrencyFormat(0, False))
        Case "DeliveryFreeText", "LocationDescription" : contentExample = "Niet al te lang"
        Case "GoodsDescription" : contentExample = "Tamelijk lang maar niet te..."
        Case "PsiGoodsCode" : contentExample = "Een gemiddeld lange kode"
        Case "PartnerVat" : contentExample = "ATU99999999999"
        Case "ReturnNumber"
          ' The same formatter serves as the lookup and builds the sample, so the sample has the
          ' width of the shown value.
          lookupFunction = AddressOf Formatters.FormatReturnNumber
          center = True
          contentExample = Formatters.FormatReturnNumber(999999)

        Case "LineNumber", "AggregatedLineNumber" : contentExample = "999999" : ValueFormat = "#0"

        Case "PartnerCountry" : contentExample = "WW"
        Case "OriginCountry"
          contentExample = "WW"
          lookupFunction = AddressOf Formatters.FormatOriginCountry
        Case "ChangeUser"
          contentExample = "IDEPIDEP"
        Case "ChangeDate"
          ValueFormat = "dd/MM/yyyy HH:mm"
          center = True
          contentExample = DateTime.Now.ToString(ValueFormat, Culture.Settings.LocalCulture)
        ' Numeric fields force center to False, whatever the caller passed.
        Case "NetMass"
          ValueFormat = Culture.Settings.CurrencyFormat(_nmDigits, False)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)
        Case "InvoiceValue"
          ' Only InvoiceValue and StatisticalValue honour the currency-code preference; the
          ' foreign-value fields pass False.
          ValueFormat = Culture.Settings.CurrencyFormat(_ivDigits, _useCurrencyCode)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)

        Case "StatisticalValue"
          ValueFormat = Culture.Settings.CurrencyFormat(_svDigits, _useCurrencyCode)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)
        Case "InvoiceValueForeign"
          ValueFormat = Culture.Settings.CurrencyFormat(_ivfDigits, False)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)

        Case "StatisticalValueForeign"
          ValueFormat = Culture.Settings.CurrencyFormat(_svfDigits, False)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)
        Case "SupplementaryUnits"
          ValueFormat = Culture.Settings.CurrencyFormat(_suDigits, False)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)

        Case "NumberOfConsignments"
          ValueFormat = Culture.Settings.CurrencyFormat(0, False)
          center = False
          contentExample = ComputeMaxValue(fieldName, ValueFormat)
          center = False

        Case "CurrencyCodeForeign"
          contentExample = "WWW"
        Case "CN8Code"
          contentExample = "99999999"
      End Select
      ' Appends with no duplicate check, so adding a field twice gives two items.
      _order.Add(New ViewItem(fieldName, ValueFormat, center, lookupFunction, contentExample))
    End Sub

    ''' <summary>
    ''' Wraps the list's own enumerator, so items come back in insertion order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
      Return New ViewOrderEnumerator(_order.GetEnumerator)
    End Function

    Private Class ViewOrderEnumerator
      Implements IEnumerator
      Private _enumerator As IEnumerator
      Public Sub New(ByVal enumerator As IEnumerator)
        _enumerator = enumerator
      End Sub

      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        _enumerator.Reset()
      End Sub
      Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
          ' Casts each stored item to ViewItem; Add only ever stores ViewItem objects.
          Return CType(_enumerator.Current, ViewItem)
        End Get
      End Property


      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Return _enumerator.MoveNext
      End Function
    End Class
  End Class
End Namespace
