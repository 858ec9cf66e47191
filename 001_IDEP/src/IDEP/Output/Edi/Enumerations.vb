' Field numbers for VIES output and the kinds of party in an EDI message.
Namespace IDEP.Output.Edi

    Public Enum ViesFieldMap As Integer
        Dummy
        ''' <summary>
        ''' These values equal the LineFields positions with the same names, e.g. InvoiceValue 28,
        ''' while Dummy holds 0.
        ''' </summary>
        LineNumber = 1
        PartnerVat = 6
        DeclarantReference = 4
        InvoiceValue = 28
        StatisticalValue = 30
    End Enum

    Public Enum PartyKind
        None
        Psi 'Collection Centre also...

        'this part only:
        Tpd
        CollectingCentre
        'end...
    End Enum
End Namespace
