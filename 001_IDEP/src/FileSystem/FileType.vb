' File kinds, from Unknown 0 and Any 1 up to Backup 11.
Namespace FileSystem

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
    End Enum

End Namespace
