' Field positions of a CN8 min/max range record, from CN8Code 0 to SequenceNumber 8.
Namespace Common.FieldMaps
Public Enum MinMaxRangeFields As Integer
    CN8Code
    MinUnitValue
    MaxUnitValue
    MinNetMassValue
    MaxNetMassValue
    MinUnitNetMass
    MaxUnitNetMass
    IsLocked
    SequenceNumber
End Enum
End Namespace
