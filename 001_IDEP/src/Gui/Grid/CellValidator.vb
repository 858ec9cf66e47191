Namespace Gui.Grid

    ''' <summary>
    ''' Receives both the current and the original value, so a validator can compare them.
    ''' </summary>
    Public Delegate Function CellValidator(ByVal currentValue As Object, ByVal originalValue As Object, ByVal rowNumber As Integer, ByVal columnNumber As Integer) As Boolean
    'Function signature defining the function that must be provided for validation of individual cells

End Namespace
