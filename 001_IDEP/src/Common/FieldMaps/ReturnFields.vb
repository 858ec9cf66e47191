' Field positions of a return header record, from ReturnNumber 0 to Info 27.
Namespace Common.FieldMaps
Public Enum ReturnFields As Integer
    ReturnNumber
    ReturnPeriod
    ReturnFlow
    ReturnType
    ReturnCategory
    ReferenceReturn
    DocumentId
    IsCorrect
    IsApproved
    IsArchived
    IsSent
    SendDate
    SendUser
    SendMedium
    ApprovedStatus
    IsFirstReturn
    IsLastReturn
    ValuesInEuro
    LastItemNumber
    LineCount
    AggregatedLineCount
    UnitsTotal
    NetMassTotal
    InvoiceTotal
    StatisticalTotal
    IsLocked
    SequenceNumber
    ''' <summary>
    ''' Info comes after IsLocked and SequenceNumber, at 27.
    ''' </summary>
    Info
End Enum
End Namespace
