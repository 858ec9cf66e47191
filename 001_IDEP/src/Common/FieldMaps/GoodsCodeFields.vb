' Field positions of a goods-code record, from IsValid 0 to SequenceNumber 8.
Namespace Common.FieldMaps
Public Enum GoodsCodeFields As Integer
    IsValid
    PsiGoodsCode
    CN8Code
    AdditionalCode
    FactorName
    GoodsDescription
    NeedsValidation
    IsLocked
    SequenceNumber
End Enum
End Namespace
