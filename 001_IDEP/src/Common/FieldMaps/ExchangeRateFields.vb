' Field positions of an exchange-rate record, from IsValid 0 to SequenceNumber 8.
Namespace Common.FieldMaps
Public Enum ExchangeRateFields As Integer
    IsValid
    CurrencyCode
    ExchangeRate
    EmuCurrency
    Description
    IsValidNonEmu
    Timestamp
    IsLocked
    SequenceNumber
End Enum
End Namespace
