' Routing address choices: None 0, Psi 1, Cna 2.
Namespace IDEP.Types

    Public Enum RoutingAddressUse As Integer
        None
        Psi
        Cna
    End Enum

End Namespace
