' Holds one cached entry as three strings (key, description, extra) in a fixed array, plus an
' optional object payload. The array lets Cache read any column through the default property with
' a CacheColumn value as the index, which is how its sorting and prefix search pick a column.
Namespace Caching

    <Serializable(), _
    System.Diagnostics.DebuggerDisplay("{Key}, {Description}, {Extra}")> _
    Public Class CacheItem

#Region " Values "

        ''' <summary>
        ''' Three slots, indexes 0 to 2; Key, Description and Extra map to them in that order.
        ''' </summary>
        Private ReadOnly _values(2) As String

        Public ReadOnly Property Key() As String
            Get
                Return _values(0)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _values(1)
            End Get
        End Property

        Public ReadOnly Property Extra() As String
            Get
                Return _values(2)
            End Get
        End Property

        Default Public Property Values(ByVal index As CacheColumn) As String
            Get
                ' The enum's numeric value is used directly as the array index, so it must be
                ' between 0 and 2 or an IndexOutOfRangeException follows.
                Return _values(index)
            End Get
            Set(ByVal value As String)
                ' Writing slot 0 changes Key, but a Cache already holding this item keeps it under
                ' its original lookup key.
                _values(index) = value
            End Set
        End Property

#End Region

        Private _obj As Object
        Public Property Obj() As Object
            Get
                Return _obj
            End Get
            Set(ByVal value As Object)
                _obj = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal key As String)
            _values(0) = key
        End Sub

        Public Sub New(ByVal key As String, ByVal description As String)
            _values(0) = key : _values(1) = description
        End Sub

        Public Sub New(ByVal key As String, ByVal description As String, ByVal extra As String)
            _values(0) = key : _values(1) = description : _values(2) = extra
        End Sub

        Public Sub New(ByVal key As String, ByVal description As String, ByVal extra As Object)
            ' This overload leaves Extra as Nothing and puts the third argument in Obj.
            _values(0) = key : _values(1) = description : _obj = extra
        End Sub

        Public Sub New(ByVal key As String, ByVal description As String, ByVal extra As String, ByVal payload As Object)
            _values(0) = key : _values(1) = description : _values(2) = extra : _obj = payload
        End Sub

        Public Overrides Function ToString() As String
            Return Key
        End Function

    End Class

End Namespace
