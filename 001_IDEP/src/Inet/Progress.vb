Namespace Inet

    ''' <summary>
    ''' Distinct type from Compression.ShowProgress and Printing.ShowProgress despite the same
    ''' signature.
    ''' </summary>
    Public Delegate Function Progress(ByVal percentage As Integer, ByVal info As String) As Boolean
    'The signature of a delegate that will be passed to the functions in the
    'INet class to be invoked for displaying progress during execution

End Namespace
