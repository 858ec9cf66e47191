' Stand-in for System.Data.OleDb's OleDbException, OleDbErrorCollection and OleDbError (Jet OLE DB
' provider), over SQLite. SQLite's busy/locked errors carry Jet's "record is locked" native error
' (-534250774), so the program's retry loops work as they did with Jet.
Imports System.Collections
Imports System.Data.Common
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace System.Data.OleDb

    <Serializable()> _
    Public NotInheritable Class OleDbException
        Inherits DbException

        Private ReadOnly _errors As OleDbErrorCollection

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer, ByVal inner As Exception)
            MyBase.New(message, inner)
            ' Each exception gets this fixed HRESULT whatever the SQLite error was, where the
            ' public class takes it from the provider's error.
            HResult = &H80004005
            ' Errors always holds exactly one OleDbError, unlike the public class, which lists
            ' every error record the provider returned.
            _errors = New OleDbErrorCollection(New OleDbError(message, nativeError))
        End Sub

        Public ReadOnly Property Errors() As OleDbErrorCollection
            Get
                Return _errors
            End Get
        End Property

        ''' <summary>An OleDbException for an SQLite (or file) error.</summary>
        Friend Shared Function From(ByVal ex As Exception) As OleDbException
            If TypeOf ex Is OleDbException Then Return CType(ex, OleDbException)
            Dim nativeError As Integer = -1
            If Jet.IsBusy(ex) Then
                nativeError = Jet.RecordLocked
            ElseIf TypeOf ex Is SqliteException Then
                nativeError = CInt(CType(ex, SqliteException).ErrorCode)
            End If
            Return New OleDbException(ex.Message, nativeError, ex)
        End Function
    End Class

    Public NotInheritable Class OleDbErrorCollection
        Implements ICollection

        Private ReadOnly _items As OleDbError()

        Friend Sub New(ByVal ParamArray items As OleDbError())
            _items = items
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As OleDbError
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                Return _items.Length
            End Get
        End Property

        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
            _items.CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property
    End Class

    <Serializable()> _
    Public NotInheritable Class OleDbError
        Private ReadOnly _message As String
        Private ReadOnly _nativeError As Integer

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
            _message = message
            _nativeError = nativeError
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property

        Public ReadOnly Property NativeError() As Integer
            Get
                Return _nativeError
            End Get
        End Property

        Public ReadOnly Property Source() As String
            Get
                Return "Microsoft JET Database Engine"
            End Get
        End Property

        Public ReadOnly Property SQLState() As String
            Get
                ' SQLState is always empty here, while the public class gives the provider's
                ' five-character SQL state.
                Return ""
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _message
        End Function
    End Class

End Namespace
