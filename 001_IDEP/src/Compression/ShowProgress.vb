Namespace Compression

    ''' <summary>
    ''' Same signature as Inet.Progress and Printing.ShowProgress, but a distinct type. A delegate
    ''' of one cannot be passed as another.
    ''' </summary>
    Public Delegate Function ShowProgress(ByVal percentage As Integer, ByVal info As String) As Boolean
    'The signature of a delegate that will be passed to the functions in the Compression compression class
    'and invoked to display the progress (as a percentage) made with compressing or archiving.

End Namespace
