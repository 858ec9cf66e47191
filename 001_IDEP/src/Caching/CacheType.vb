' Two cache kinds, Dynamic 0 and Static 1; Static needs brackets because it is a keyword.
Namespace Caching

    Public Enum CacheType As Integer
        Dynamic
        [Static]
    End Enum

End Namespace
