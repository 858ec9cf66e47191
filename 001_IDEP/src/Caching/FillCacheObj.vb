' Signature of a callback that turns a data reader into an object.
Namespace Caching

    Public Delegate Function FillCacheObj(ByVal reader As Jalvedor.Database.PritalorDataReader) As Object

End Namespace
