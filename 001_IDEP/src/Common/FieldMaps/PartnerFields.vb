' Field positions of a partner record, from IsValid 0 to SequenceNumber 4.
Namespace Common.FieldMaps
Public Enum PartnerFields As Integer
    IsValid
    PartnerVat
    PartnerName
    IsLocked
    SequenceNumber
End Enum
End Namespace
