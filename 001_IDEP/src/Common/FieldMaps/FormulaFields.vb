' Field positions of a formula record, from IsValid 0 to SequenceNumber 5.
Namespace Common.FieldMaps
Public Enum FormulaFields As Integer
    IsValid
    FormulaName
    Formula
    Description
    IsLocked
    SequenceNumber
End Enum
End Namespace
