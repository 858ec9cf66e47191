Namespace Gui.Grid

    ''' <summary>
    ''' The kind argument asks for a specific shape of selection.
    ''' </summary>
    Public Delegate Function SelectionGetter(ByVal kind As SelectionKind) As Selection
    'Function signature defining the function that must be provided to allow
    'for querying the current selection of a grid

End Namespace
