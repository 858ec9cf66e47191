' Return types stored as the character codes of digits 0, 1, 3, 4 and 5; Unknown 0 matches none of
' them.
Namespace IDEP.Types

    Public Enum ReturnType As Integer
        Unknown
        Null = Asc("0")
        Normal = Asc("1")
        Delete = Asc("3")
        Change = Asc("4")
        Replace = Asc("5")
    End Enum

End Namespace
