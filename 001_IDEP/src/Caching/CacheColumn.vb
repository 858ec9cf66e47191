' Numbers a cache entry's columns: Key 0, Description 1, Extra 2.
Namespace Caching

    Public Enum CacheColumn As Integer
        Key
        Description
        Extra
    End Enum

End Namespace
