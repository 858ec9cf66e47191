Namespace Gui.Grid

    ''' <summary>
    ''' Arguments of ListGrid.SelectionChanged. Info tells what caused the change, e.g. "ctrl-a"
    ''' when every row was selected from the keyboard; it is empty for ordinary moves.
    ''' </summary>
    Public Class SelectionEventArgs
        Inherits System.EventArgs

        Private ReadOnly _info As String

        Public Sub New(ByVal info As String)
            If info Is Nothing Then info = String.Empty
            _info = info
        End Sub

        Public ReadOnly Property Info() As String
            Get
                Return _info
            End Get
        End Property

    End Class

End Namespace
