' Report kinds: Unknown 0, then seven machine-oriented types numbered 1 to 7, then two more at 8
' and 9.
Namespace IDEP.Output

    Public Enum ReportType As Integer

        Unknown

        'MAchine orientated
        PartnerCountry
        OriginCountry
        PartnerVat
        Cn8Code
        PsiGoodsCode
        Procedure
        TotalsByPsi

        'Regital
        TransactionsByPartner
        SpecialTotal

    End Enum
End Namespace
