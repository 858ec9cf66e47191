Namespace FileSystem

    ''' <summary>
    ''' Unknown is 0, so an unset FileType reads as Unknown. Any is 1.
    ''' </summary>
    Public Enum FileType As Integer
        Unknown
        Any
        Excel
        Access
        dBase
        Text
        Html
        Xml
        Zip
        Image
        ExcelFull
        Backup
        ''' <summary>
        ''' No type told: the same value as Any, which Utility.FileTypeOfFile gives for an
        ''' extension it does not know.
        ''' </summary>
        None = Any
    End Enum

End Namespace
