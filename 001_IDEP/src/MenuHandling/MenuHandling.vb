Namespace MenuHandling

    ''' <summary>
    ''' Inside this namespace, EventHandler resolves to this Boolean-returning delegate, not
    ''' System.EventHandler.
    ''' </summary>
    Public Delegate Function EventHandler(ByVal sender As Object) As Boolean
    'Function signature for menu contruction supporting functions

End Namespace
