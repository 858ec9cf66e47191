' Two positions for a key-field record: IsValid 0 and KeyFieldName 1.
Namespace Common.FieldMaps
Public Enum KeyFields As Integer
    IsValid
    KeyFieldName
End Enum
End Namespace
