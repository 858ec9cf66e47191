' Flow values are the character codes of A and D, and Unknown is 0.
Namespace IDEP.Types

    Public Enum ReturnFlow As Integer
        Unknown
        Arrival = Asc("A")
        Dispatch = Asc("D")
    End Enum

End Namespace
