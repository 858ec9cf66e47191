Namespace IDEP.Types

    ''' <summary>
    ''' Each value is the character code of its digit or letter, e.g. Detailed = 50 for "2", so
    ''' ChrW(value) gives the character back. Unknown 0 matches none of them. Standard, Reduced and
    ''' Undefined, after ProdCom, are other names callers use for Detailed, Simplified and Unknown.
    ''' </summary>
    Public Enum ReturnCategory As Integer
        Unknown
        Null = Asc("0")
        Simplified = Asc("1")
        Detailed = Asc("2")
        VeryDetailed = Asc("3")
        Fiscal = Asc("F")
        ETS = Asc("E")
        Combined = Asc("C")
        ProdCom = Asc("P")
        Standard = Detailed
        Reduced = Simplified
        Undefined = Unknown
        '7 1 2007 added complementary control for PRODCOM ETS Combined
    End Enum

End Namespace
