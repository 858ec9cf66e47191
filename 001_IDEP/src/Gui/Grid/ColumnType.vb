Namespace Gui.Grid

    Public Enum ColumnType As Integer
        'Defines the types of columns a grid can have

        Text        'Normal text column

        ''' <summary>
        ''' YesNo is 1. Text, at 0, is the default for an unset ColumnType.
        ''' </summary>
        YesNo       'Column containing Yes/No values only, represented by checkboxes in the header
        'Row can be selected in the grid with the spacebar to change the
        'values in this column from null & 'y' to null & 'n' alternately

    End Enum

End Namespace
