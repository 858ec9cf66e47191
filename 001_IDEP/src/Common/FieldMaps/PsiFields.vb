' Field positions of a PSI record, from Declarant 0 through SequenceNumber 14 and on to EtsEnabled
' 24.
Namespace Common.FieldMaps
Public Enum PsiFields As Integer
    Declarant
    Organisation
    StreetAddress
    Postcode
    PostalDistrict
    ContactPerson
    ContactPhone
    ContactFax
    ContactEmail
    Recipient
    RecipientReference
    AgreementId
    AuthenticationCode
    IsLocked
    SequenceNumber
    ''' <summary>
    ''' These fields come after IsLocked and SequenceNumber, so they run from 15 to 24.
    ''' </summary>
    CategoryArrival
    CategoryDispatch
    Checked
    DefaultNationalRegion
    LastReturnNumber
    QuarterlyDeclarations
    TotalArrival
    TotalDispatch
    ViesEnabled
    EtsEnabled
End Enum
End Namespace
