' Shows a modal pick list over one of many lookup caches and returns the key the user chose. Each
' PickValue overload names either a PickTable or a cache, and all of them pass through PickList.
' PickList adjusts the initial value, asks ConfigureList for a configured view, shows it and
' returns its Value on OK. ConfigureList maps the table to a caption, column headers, optional
' columns and a cache, and builds formatted caches for formulas, exchange rates and deadlines. A
' cancel, an error, an unsupported table or an empty cache ends in Nothing.
Imports System
Imports System.Data.OleDb

Imports Jalvedor

Imports Context = IDEP.Context
Imports Formatters = IDEP.Formatters
Imports Msg = Localisation.Message
Imports Res = Localisation.ResourceManager
Imports Prompt = IDEP.Prompting

Imports Cache = Caching.Cache
Imports CacheColumn = Caching.CacheColumn
Imports CacheItem = Caching.CacheItem

Namespace IDEP.Prompting
Public NotInheritable Class ListPicker

#Region " Shared methods "

  '----------------------------------------------------------------------------------------------------
  '   Shared methods
  '----------------------------------------------------------------------------------------------------

  Public Shared Function PickValue(ByVal cache As Cache) As String
    ' A cache given without a table gets its table from the cache's name in ConfigureList.
    Return PickList(PickTable.None, Nothing, cache, Nothing)
  End Function

  Public Shared Function PickValue(ByVal cache As Cache, ByVal initialValue As String, _
    ByVal fieldName As String) As String
    Return PickList(PickTable.None, initialValue, cache, fieldName)
  End Function

  Public Shared Function PickValue(ByVal table As PickTable) As String
    Return PickList(table, Nothing, Nothing, Nothing)
  End Function

  Public Shared Function PickValue(ByVal table As PickTable, ByVal initialValue As String) As String
    Return PickList(table, initialValue, Nothing, Nothing)
  End Function

  Private Shared Function PickList(ByVal table As PickTable, ByVal initialValue As String, _
    ByVal suppliedCache As Cache, ByVal fieldName As String) As String

    Try

      Dim key As String = Nothing

      Dim list As Prompt.Views.PickListView = ConfigureList(table, suppliedCache, fieldName)
      ' For these three caches, an initial code that the cache holds is replaced by its
      ' description before it is put in the list. Every other initial value is used unchanged.
      If initialValue IsNot Nothing AndAlso suppliedCache IsNot Nothing AndAlso _
        "|BopCountryCodes|OriginCountryCodes|WorldCurrencies|".Contains("|" & suppliedCache.Name & "|") AndAlso _
        suppliedCache.Contains(initialValue) Then
        initialValue = suppliedCache.Item(initialValue).Description
      End If
      ' ConfigureList returns Nothing for an unknown cache name, an unsupported table or a cache
      ' with no data, and no dialog is shown then.
      If list Is Nothing Then Return Nothing
      list.Value = initialValue

      ' Only OK takes the list's value; a cancel leaves key as Nothing.
      If list.ShowDialog(Main.MainWindow) = DialogResult.OK Then
        key = list.Value
      End If

      list.Dispose()
      list = Nothing

      Return key

    Catch ex As Exception
      ' The error report carries the table and initial value. A non-critical error gives Nothing;
      ' a critical one is rethrown as AppException.
      EH.Handler.Report(ex, table, initialValue)
      If EH.Handler.IsCritical(ex) Then
        Throw New EH.AppException(ex, table, initialValue)
      End If
      Return Nothing
    End Try

  End Function

  Private Shared Function ConfigureList(ByVal table As PickTable, ByVal suppliedCache As Cache, _
    ByVal fieldName As String) As Prompt.Views.PickListView

    Dim viewCaption As String
    Dim headers As String() ' Column titles.
    Dim cache As Cache = Nothing
    ' Stays Nothing for tables that do not set it, and that Nothing is then passed to UseColumns.
    Dim columns As CacheColumn()
    ' Only the Deadlines case sets this value, and it is handed to the list as Info.
    Dim dead_line As String = Nothing
    Dim list As Prompt.Views.PickListView

    ' ===== Deal with a supplied cache. ===========================================================================

    If table = PickTable.None AndAlso suppliedCache IsNot Nothing Then
      Try
        table = CType(System.Enum.Parse(GetType(PickTable), suppliedCache.Name), PickTable)
      Catch ex As ArgumentException
        Return Nothing
      Catch ex As Exception
        EH.Handler.Report(ex, suppliedCache.Name)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex, suppliedCache.Name)
        End If
        Return Nothing
      End Try
    End If

    Select Case CType(table, PickTable)

      ' ===== Define what cache is used and how it must be configured. =====================================

      Case PickTable.NetMassFactors
        viewCaption = "Factor"
        headers = {"FactorName", "Factor", "Description"}
        cache = Context.PsiContext.Current.CcNetMassFactors

      Case PickTable.StatisticalFormulas
        viewCaption = "FormulaName"
        headers = {"FormulaName", "Formula", "Description"}
        ' A new cache replaces the context's formula cache. It keeps each key and description and
        ' stores the formula text formatted by FormatFormula as Extra. Because this cache is held
        ' in suppliedCache, it is the one displayed.
        columns = {CacheColumn.Key, CacheColumn.Extra, CacheColumn.Description}
        ' -- Cache with formatted formulas. -----------------------------------------------
        suppliedCache = New Cache("FormattedFormulas")
        For Each item As CacheItem In Context.PsiContext.Current.CcStatisticalFormulas
          Dim formula As String = FieldSets.FormulaRecord.FormatFormula(item.Extra)
          suppliedCache.Add(item.Key, item.Description, formula)
        Next

      Case PickTable.PsiGoodsCodes
        viewCaption = "PsiGoodsCode"
        cache = Context.PsiContext.Current.CcPsiGoodsCodes
        headers = {"PsiGoodsCode", "CN8Code", "GoodsDescription"}

      Case PickTable.PsiPartners
        cache = Context.PsiContext.Current.CcPsiPartners
        headers = {"PartnerVAT", "PartnerName"}
        viewCaption = "PartnerVAT"

      Case PickTable.LineModelsArrival
        viewCaption = "ModelName"
        headers = {"ModelName", "DeclarantReference", "CN8Code", "PartnerCountry", "Description"}
        cache = Context.PsiContext.Current.CcLineModelsArrival

      Case PickTable.LineModelsDispatch
        viewCaption = "ModelName"
        headers = {"ModelName", "DeclarantReference", "CN8Code", "PartnerCountry", "Description"}
        cache = Context.PsiContext.Current.CcLineModelsDispatch

      Case PickTable.WorldCurrencies
        viewCaption = "WorldCurrencies"
        cache = Context.LanguageContext.CcWorldCurrencies
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        ' The first column gets no header, and the columns are shown in the order Key,
        ' Description, Extra.
        headers = {Nothing, "Description", "CurrencyCode"}

      Case PickTable.ExchangeRates
        viewCaption = "CurrencyCode"
        headers = {"CurrencyCode", "UserDescription", "ExchangeRate"}
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}

        ' -- Cache with formatted exchange rates. -----------------------------------------------

        cache = Context.OverallContext.CcExchangeRates
        ' Each rate is kept in Extra as text in the local culture; it is read as a Double and
        ' rewritten with six decimals using the currency format. When the member state is SE, the
        ' description comes from LookupCurrencyTimestamp on the item; otherwise it comes from
        ' LookupCurrency on the stored description. The formatted cache then overrides the context
        ' cache through suppliedCache.
        suppliedCache = New Cache("FormattedExchangeRates")
        Dim six As String = "{0:" & Culture.Settings.CurrencyFormat(6, False) & "}"
        For Each item As CacheItem In cache
          Dim factor As Double = Convert.ToDouble(item.Extra, Culture.Settings.LocalCulture)
          Dim sixDecimals As String = String.Format(Culture.Settings.LocalCulture, six, factor)
          If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
            suppliedCache.Add(item.Key, Formatters.LookupCurrencyTimestamp(item), sixDecimals)
          Else
            suppliedCache.Add(item.Key, Formatters.LookupCurrency(item.Description), sixDecimals)
          End If
        Next

      Case PickTable.Psis
        viewCaption = "Declarant"
        headers = {"Declarant", "Organisation"}
        cache = Context.OverallContext.CcDeclarants

      Case PickTable.UnitQualifiers
        viewCaption = "UnitQualifier"
        headers = {Nothing, "Description", "SupplementaryUnit"}
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        cache = Context.OverallContext.CcUnitQualifiers

      Case PickTable.PartnerCountries
        viewCaption = "PartnerCountry"
        cache = Context.OverallContext.LatestYearInfo.CcPartnerCountries
        headers = {"CountryCode", "Description"}

      Case PickTable.CountryCodes
        viewCaption = "OriginCountry"
        cache = Context.OverallContext.LatestYearInfo.CcCountryCodes
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        headers = {Nothing, "Description", "CountryCode"}

      Case PickTable.BopCountryCodes
        viewCaption = "BopCountryCodes"
        cache = Context.OverallContext.LatestYearInfo.CcBopCountryCodes
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        headers = {Nothing, "Description", "CountryCode"}

      Case PickTable.StatisticalProceduresArrival
        viewCaption = "StatisticalProceduresA"
        cache = Context.OverallContext.LatestYearInfo.CcAStatisticalProcedures
        headers = {"Procedure", "Description"}

      Case PickTable.StatisticalProceduresDispatch
        viewCaption = "StatisticalProceduresD"
        headers = {"Procedure", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcDStatisticalProcedures

      Case PickTable.TransactionA
        viewCaption = "TransactionCodeA"
        headers = {"TransactionCodeA", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcTransactionCodeA

      Case PickTable.TransactionAB
        viewCaption = "TransactionCodeB"
        headers = {"TransactionCodeB", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcTransactionCodeAB

      Case PickTable.AdditionalGoodsCodes
        viewCaption = "AdditionalCode"
        headers = {"AdditionalCode", "GoodsDescription"}
        cache = Context.OverallContext.LatestYearInfo.CcAdditionalGoodsCodes

      Case PickTable.CollectionCentres
        viewCaption = "Recipient"
        headers = {"Recipient", "Organisation", "StreetAddress", "PostCode", "PostalDistrict", "ContactPerson", "ContactPhone", "ContactFax", "ContactEmail", "OtherEmail", "RoutingAddress"}
        cache = Context.OverallContext.CcCollectionCentres

      Case PickTable.NationalRegions
        viewCaption = "Region"
        headers = {"Region", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcNationalRegions

      Case PickTable.Deadlines
        viewCaption = "ViewDeadLines"
        ' -- Cache with formatted data. ---------------------------------------------------
        cache = New Cache("FormattedDeadLines")
        For Each item As CacheItem In Context.OverallContext.LatestYearInfo.CcDeadlines
          Dim month As Integer = Convert.ToInt32(item.Key, System.Globalization.CultureInfo.InvariantCulture)
          Dim formattedMonth As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                       "{1} {0:0000}", Context.OverallContext.LatestYearInfo.Year, _
                                                       Res.MonthName(month))
          Dim formattedDate As String = String.Format(Culture.Settings.LocalCulture, "{0:dd/MM/yyyy}", _
                                                      System.Xml.XmlConvert.ToDateTime(item.Description, System.Xml.XmlDateTimeSerializationMode.Unspecified))
          cache.Add(month.ToString("00", System.Globalization.CultureInfo.InvariantCulture), formattedMonth, formattedDate)
        Next
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        headers = {"ReturnPeriod", "Date", "DeadLine"}
        ' The caption text is looked up and passed to the list as its Info.
        dead_line = Res.GetCaption(viewCaption, viewCaption)

      Case PickTable.ReferenceReturns
        ' These return-number tables set no cache of their own, so they only show data when the
        ' caller supplies one; otherwise the empty check below shows NoInformation.
        viewCaption = "ReferenceReturn"
        headers = {"", "ReturnNumber", "ReturnType", "ReturnFlow", "ReturnPeriod"}

      Case PickTable.CopyReturnNumbers, PickTable.DraftReturnNumbers
        viewCaption = "ReturnNumber"
        headers = {"", "ReturnNumber", "ReturnType", "ReturnFlow", "ReturnPeriod", "IsCorrect", "IsApproved", "IsSent", "SendDate", "LineCount"}

      Case PickTable.OutputReturnNumbers
        ' For output return numbers, the caller's field name becomes the caption.
        viewCaption = fieldName
        headers = {"", "ReturnNumber", "ReturnType", "ReturnFlow", "ReturnPeriod"}

      Case PickTable.ImportDefinitions
        viewCaption = "ImportDefinitions"
        cache = Context.OverallContext.CcImportDefinitions
        headers = {Nothing, "ImportName", "Description"}
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}

      Case PickTable.ModesOfTransport
        viewCaption = "TransportMode"
        headers = {"TransportMode", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcModesOfTransport

      Case PickTable.NationalPorts
        viewCaption = "Port"
        headers = {"Port", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcNationalPorts

      Case PickTable.RelatedLocations
        viewCaption = "LocationId"
        headers = {"LocationID", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcRelatedLocations

      Case PickTable.TermsOfDelivery
        viewCaption = "DeliveryTerms"
        headers = {"DeliveryTerms", "Description"}
        cache = Context.OverallContext.LatestYearInfo.CcTermsOfDelivery

      Case PickTable.ServiceCodes
        viewCaption = "ServiceCodes"
        headers = {"ServiceCode", "Description", "EtsFlow"}
        columns = {CacheColumn.Key, CacheColumn.Description, CacheColumn.Extra}
        cache = Context.OverallContext.LatestYearInfo.CcServiceCodes


      Case Else
        ' An unsupported table shows a message naming the cache if one was supplied, or else the
        ' table.
        Msg.ShowInformation("Not supported", "Pick: " & If(suppliedCache Is Nothing, table.ToString(), suppliedCache.Name))
        Return Nothing

    End Select

    ' ===== Use a special supplied cache. ========================================================================

    If suppliedCache IsNot Nothing Then
      ' A supplied cache, whether passed in by the caller or built above, replaces the cache
      ' chosen from the context.
      cache = suppliedCache
    End If

    ' ===== Check information. ===================================================================================

    If cache Is Nothing OrElse cache.Count = 0 Then
      ' A missing or empty cache shows NoInformation under the caption's title, and no list is
      ' created.
      Msg.ShowInformation("NoInformation", Res.GetCaption(viewCaption, "Title"))
      Return Nothing
    End If

    ' ===== Show list. ===========================================================================================

    If table = PickTable.CollectionCentres Then
      ' Collection centres use the Recipient view, whose flag is True only when no cache was
      ' supplied.
      If suppliedCache Is Nothing Then
        list = New Prompt.Views.Recipient(True)
      Else
        list = New Prompt.Views.Recipient(False)
      End If
    Else
      ' The second argument is True only for the deadlines list.
      list = New Prompt.Views.PickListView(viewCaption, table = PickTable.Deadlines)
    End If

    list.Cache = cache
    list.UseHeaders(headers)
    list.UseColumns(columns)
    list.Info = dead_line

    Return list

  End Function

  ''' <summary>
  ''' The constructor is private because the class has only shared members.
  ''' </summary>
  Private Sub New()
  End Sub

#End Region

End Class
End Namespace
