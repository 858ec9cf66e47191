' Field positions of a line model record, from IsValid 0 to ServiceCode 33; shared names differ
' from LineFields, e.g. PartnerVat 5 here against 6 there.
Namespace Common.FieldMaps
Public Enum LineModelFields As Integer
    IsValid
    ReturnFlow
    ModelName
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
    ''' <summary>
    ''' There is no UnitQualifier here, so SupplementaryUnits is 21 rather than LineFields' 23.
    ''' </summary>
    SupplementaryUnits
    NetMass
    FormulaName
    CurrencyCodeForeign
    InvoiceValueForeign
    InvoiceValue
    StatisticalValueForeign
    StatisticalValue
    NumberOfConsignments
    Description
    IsLocked
    SequenceNumber
    ServiceCode
End Enum
End Namespace
