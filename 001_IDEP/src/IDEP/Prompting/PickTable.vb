' Pick tables numbered by declaration order, from None 0 to BopCountryCodes 31; the blank-line
' groups do not affect the numbering.
Namespace IDEP.Prompting

    Public Enum PickTable As Integer
        ''' <summary>
        ''' None is 0, so an unset value selects no pick table.
        ''' </summary>
        None

        NetMassFactors
        StatisticalFormulas
        PsiGoodsCodes
        PsiPartners
        LineModelsArrival
        LineModelsDispatch
        ExchangeRates
        Psis

        UnitQualifiers
        PartnerCountries
        CountryCodes

        StatisticalProceduresArrival
        StatisticalProceduresDispatch

        TransactionA
        TransactionAB

        AdditionalGoodsCodes

        CollectionCentres
        NationalRegions
        Deadlines
        ReferenceReturns

        ImportDefinitions

        ModesOfTransport
        NationalPorts
        RelatedLocations
        TermsOfDelivery

        CopyReturnNumbers
        OutputReturnNumbers
        DraftReturnNumbers

        WorldCurrencies
        ServiceCodes
        ''' <summary>
        ''' BopCountryCodes is last, at 31, and entries appended after it leave the earlier numbers
        ''' unchanged.
        ''' </summary>
        BopCountryCodes
    End Enum

End Namespace
