' Field positions of one import field entry, from ImportName 0 to SequenceNumber 4.
Namespace Common.FieldMaps
Public Enum ImportFieldFields As Integer
    ImportName
    FieldName
    FieldOrder
    FieldLength
    SequenceNumber
End Enum
End Namespace
