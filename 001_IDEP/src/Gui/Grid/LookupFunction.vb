Namespace Gui.Grid

    ''' <summary>
    ''' Distinct from EntryControls.LookupFunction despite the identical signature.
    ''' </summary>
    Public Delegate Function LookupFunction(ByVal value As Object) As String
    'Function definition for a delegate that will be passed to a grid column
    'definition for allowing a cell to display a dimension.

End Namespace
