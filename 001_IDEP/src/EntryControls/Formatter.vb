Namespace EntryControls

    ''' <summary>
    ''' Receives the raw value as Object, so the formatter must handle whatever type the editor
    ''' holds.
    ''' </summary>
    Public Delegate Function Formatter(ByVal value As Object) As String
    'Function definition for a delegate that will be passed to an editor for
    'receiving a formatted string from a (non-string) value

End Namespace
