Imports System.Reflection

Namespace Jalvedor.Database

    ''' <summary>
    ''' Base of the hand-written typed DataTables (the shape the DataSet designer generates): the
    ''' table is built from name/type pairs, its rows are of type TRow, and it gives a typed
    ''' indexer, Count and For Each over its rows.
    ''' </summary>
    Public MustInherit Class TypedTable(Of TRow As DataRow)
        Inherits DataTable
        Implements IEnumerable(Of TRow)

        ''' <param name="columns">Pairs of column name and column type.</param>
        Protected Sub New(ByVal tableName As String, ByVal ParamArray columns() As Object)
            MyBase.New(tableName)
            For i As Integer = 0 To columns.Length - 2 Step 2
                Me.Columns.Add(CStr(columns(i)), CType(columns(i + 1), Type))
            Next
        End Sub

        ''' <summary>
        ''' Makes the named columns the primary key (the FindBy... methods search it).
        ''' </summary>
        Protected Sub SetKey(ByVal ParamArray names() As String)
            Dim key(names.Length - 1) As DataColumn
            For i As Integer = 0 To names.Length - 1
                key(i) = Me.Columns(names(i))
            Next
            Me.PrimaryKey = key
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As TRow
            Get
                Return CType(Me.Rows(index), TRow)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Protected Function NewTypedRow() As TRow
            Return CType(Me.NewRow(), TRow)
        End Function

        ''' <summary>
        ''' Adds a row with the values in column order (Nothing for a null).
        ''' </summary>
        Protected Function AddTypedRow(ByVal ParamArray values() As Object) As TRow
            Dim row As TRow = NewTypedRow()
            For i As Integer = 0 To values.Length - 1
                row(i) = If(values(i), DBNull.Value)
            Next
            Me.Rows.Add(row)
            Return row
        End Function

        Protected Function FindTyped(ByVal ParamArray keys() As Object) As TRow
            Return CType(Me.Rows.Find(keys), TRow)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {builder}, Nothing), DataRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return CType(Activator.CreateInstance(Me.GetType(), True), DataTable)
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator(Of TRow) Implements IEnumerable(Of TRow).GetEnumerator
            For Each row As TRow In Me.Rows
                Yield row
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' Base of the hand-written typed rows. A null string reads as an empty string, a null of
    ''' another type as its default value; Nothing is stored as a null.
    ''' </summary>
    Public MustInherit Class TypedRow
        Inherits DataRow

        Protected Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Protected Function GetValue(Of T)(ByVal column As String) As T
            Dim value As Object = Me(column)
            If value Is DBNull.Value Then
                If GetType(T) Is GetType(String) Then Return CType(CObj(String.Empty), T)
                Return Nothing
            End If
            Return CType(value, T)
        End Function

        Protected Sub SetValue(ByVal column As String, ByVal value As Object)
            Me(column) = If(value, DBNull.Value)
        End Sub

    End Class

End Namespace
