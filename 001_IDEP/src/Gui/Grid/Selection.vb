Namespace Gui.Grid

    ''' <summary>
    ''' A grid selection: the current row and its position in the view, the selected rows in view
    ''' order, and the first and last selected row positions.
    ''' </summary>
    Public Class Selection

        Private ReadOnly _row As DataRow
        Private _position As Integer
        Private _multipleRows As ArrayList
        Private _lowerBound As Integer
        Private _upperBound As Integer

        ''' <summary>
        ''' A selection of one row: it is also the only row of MultipleRows and both bounds.
        ''' </summary>
        Public Sub New(ByVal row As DataRow, ByVal position As Integer)
            _row = row
            _position = position
            _multipleRows = New ArrayList()
            If Not row Is Nothing Then _multipleRows.Add(row)
            _lowerBound = position
            _upperBound = position
        End Sub

        Public ReadOnly Property Row() As DataRow
            Get
                Return _row
            End Get
        End Property

        Public Property Position() As Integer
            Get
                Return _position
            End Get
            Set(ByVal value As Integer)
                _position = value
            End Set
        End Property

        Public Property MultipleRows() As ArrayList
            Get
                Return _multipleRows
            End Get
            Set(ByVal value As ArrayList)
                _multipleRows = value
            End Set
        End Property

        Public Property LowerBound() As Integer
            Get
                Return _lowerBound
            End Get
            Set(ByVal value As Integer)
                _lowerBound = value
            End Set
        End Property

        Public Property UpperBound() As Integer
            Get
                Return _upperBound
            End Get
            Set(ByVal value As Integer)
                _upperBound = value
            End Set
        End Property

    End Class

End Namespace
