' Field positions of a net-mass factor record, from IsValid 0 to SequenceNumber 6.
Namespace Common.FieldMaps
Public Enum NetMassFactorFields As Integer
    IsValid
    FactorName
    UnitQualifier
    Factor
    Description
    IsLocked
    SequenceNumber
End Enum
End Namespace
