Namespace IDEP.Operations

    ''' <summary>
    ''' Approve is 0, so an unset Action reads as Approve.
    ''' </summary>
    Public Enum Action As Integer
        Approve
        ApproveAll
        Disapprove
        Unlock
        RecalculateHeader
        RecalculateHeaderPerLine
        RevalidateLines
        'Defines the set of operations allowed on lines
    End Enum

End Namespace
