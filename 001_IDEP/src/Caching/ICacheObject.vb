' Contract for cache objects that return their pick values as strings.
Namespace Caching

    Public Interface ICacheObject
        Function GetPickValues() As String()
    End Interface

End Namespace
