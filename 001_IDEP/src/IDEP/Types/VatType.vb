' VAT number kinds from PsiId 0 to AnyVat 3, so an unset value reads as PsiId.
Namespace IDEP.Types

    Public Enum VatType As Integer
        PsiId
        Partner
        TpdId
        AnyVat
    End Enum

End Namespace
