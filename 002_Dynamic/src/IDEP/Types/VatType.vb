' Declares four named choices; lacking explicit values, they number 0 through 3.
Namespace IDEP.Types

    Public Enum VatType
        PsiId
        Partner
        TpdId
        AnyVat
    End Enum


End Namespace
