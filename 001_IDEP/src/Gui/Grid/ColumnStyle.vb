Namespace Gui.Grid

    ''' <summary>
    ''' Only named by Imports aliases (ColumnStyle = Gui.Grid.ColumnStyle); the columns themselves
    ''' are TextColumn and the set of them is ColumnStyles.
    ''' </summary>
    Public NotInheritable Class ColumnStyle

        Private Sub New()
        End Sub

    End Class

End Namespace
