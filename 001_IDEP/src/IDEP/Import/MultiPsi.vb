' Import error codes, where None 0 means no error, and a progress callback signature that returns
' a Boolean.
Namespace IDEP.Import
    Public Enum ImportError As Integer
        None
        FieldTooLarge
        NotBoolean
        NotDouble
        RejectedByValidator
        RangeError
    End Enum

    Public Delegate Function Progress(ByVal percentage As Integer, ByVal info As String) As Boolean
End Namespace
