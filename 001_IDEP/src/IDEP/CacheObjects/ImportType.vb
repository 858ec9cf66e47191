Namespace IDEP.CacheObjects
''' <summary>
''' Undefined is 0, so an unset value reads as Undefined. Later members are positional, up to
''' ProdCom at 10.
''' </summary>
Public Enum ImportType As Integer
    Undefined
    Line
    TradePartner
    PsiGoodsCode
    ExchangeRate
    Draft
    MultiPsi
    'Added 26/04/2007 for new Multi Psi screen
    Combined
    'Added 29/06/2007 new definitions for Combined Import and Idep Operations screen
    Vies
    Ets
    ProdCom
End Enum
End Namespace
