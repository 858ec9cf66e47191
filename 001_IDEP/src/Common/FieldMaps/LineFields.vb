' Field positions of a declaration line record, from ReturnNumber 0 to ServiceCode 36, with four
' negative members outside that range.
Namespace Common.FieldMaps

    Public Enum LineFields As Integer
        ''' <summary>
        ''' Negative values stay clear of the field positions 0 to 36, so these four never equal a
        ''' column index.
        ''' </summary>
        Declarant = -1
        ReturnFlow = -2
        ReturnPeriod = -3
        GoodsCode = -10
        ''' <summary>
        ''' The explicit 0 restarts the numbering; without it ReturnNumber would follow GoodsCode as
        ''' -9.
        ''' </summary>
        ReturnNumber = 0
        LineNumber
        AggregatedLineNumber
        IsValid
        DeclarantReference
        Procedure
        PartnerVat
        PartnerCountry
        OriginCountry
        TransactionCodeA
        TransactionCodeB
        TransportMode
        Port
        Region
        DeliveryTerms
        DeliveryFreeText
        LocationId
        LocationDescription
        PsiGoodsCode
        CN8Code
        AdditionalCode
        GoodsDescription
        UnitQualifier
        SupplementaryUnits
        NetMass
        FormulaName
        CurrencyCodeForeign
        InvoiceValueForeign
        InvoiceValue
        StatisticalValueForeign
        StatisticalValue
        NumberOfConsignments
        ChangeDate
        ChangeUser
        IsLocked
        SequenceNumber
        ''' <summary>
        ''' ServiceCode follows SequenceNumber as 36, so a field added before it renumbers it.
        ''' </summary>
        ServiceCode
    End Enum

End Namespace
