Namespace FileSystem

    ''' <summary>
    ''' Receives the file name together with its FileSystemInfo.
    ''' </summary>
    Public Delegate Function Filter(ByVal fileName As String, ByVal info As System.IO.FileSystemInfo) As Boolean
    'Defines the signature for a file filter for some of the functions in the FileHandler class

End Namespace
