' Field positions of an import definition record, from ImportName 0 to SequenceNumber 19.
Namespace Common.FieldMaps
Public Enum ImportDefinitionFields As Integer
    ''' <summary>
    ''' There is no IsValid field here, so ImportName takes position 0.
    ''' </summary>
    ImportName
    IsTemplate
    ImportRates
    PathName
    AnsiCharSet
    Description
    Delimiter
    RowsToSkip
    ContainsPsiGC
    FileType
    ImportType
    TableName
    ReplaceCorrectDuplicates
    Declarant
    ReturnPeriod
    ReturnPeriodFormat
    ReturnFlow
    ReturnFlowFormat
    IsLocked
    SequenceNumber
End Enum
End Namespace
