Namespace Printing

    ''' <summary>
    ''' Distinct from Compression.ShowProgress despite the same name and signature.
    ''' </summary>
    Public Delegate Function ShowProgress(ByVal percentage As Integer, ByVal info As String) As Boolean
    'The signature of a delegate that will be passed to the functions in the
    'PrintingAPI to be invoked for displaying progress during execution

End Namespace
