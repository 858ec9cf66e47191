Namespace Gui.Grid

    ''' <summary>
    ''' SingleRow is 0, so an unset kind reads as SingleRow.
    ''' </summary>
    Public Enum SelectionKind As Integer
        'An enumeration defining the kinds of selection used in Grid processing

        SingleRow           'User has selected a single row only
        MultipleRows        'User has selected a range of consecutive rows
        Bounds              'User has selected a range of rows and columns

    End Enum

End Namespace
