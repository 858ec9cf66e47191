' Shared helpers for reading and building DataRows. The Get* accessors read a field by ordinal or
' by column name. They turn a Nothing row or a DBNull value into a default: 0, False, the default
' Date, or an empty string. Other values are converted with the invariant culture. The other
' helpers create new rows with filled-in values, pull out primary key values, test whether a row
' is deleted or detached, and estimate storage size: the table SizeOf adds up the row SizeOf of
' every row.
Imports System.Data
Imports System.Text
Imports ADOX
Namespace Rows
'''<summary>Provides various Utility functions for interacting with rows</summary>
Public NotInheritable Class Utility

    Private Sub New() 'Do not allow instantiation
    End Sub

#Region "Main Module"
    'Provide a facility for normalising rows - Accept DbNull, handle nulls, cater
    'for any inexactitudes in column typing
    Public Shared Function GetInteger(ByVal row As DataRow, ByVal position As Integer) As Integer
        ' A missing row and a DBNull value both give 0, so callers cannot tell them apart from a
        ' stored zero. Convert.ToInt32 also accepts other numeric types and numeric strings such
        ' as "42". A Decimal 2.5 rounds to even, giving 2, while 3.5 gives 4.
        If row Is Nothing Then Return 0
        Dim v As Object = row(position)
        If v Is Convert.DBNull Then Return 0
        Return Convert.ToInt32(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetInteger(ByVal row As DataRow, ByVal field As String) As Integer
        ' A Nothing field name returns 0 instead of reaching the row indexer.
        If row Is Nothing OrElse field Is Nothing Then Return 0
        Dim v As Object = row(field)
        If v Is Convert.DBNull Then Return 0
        Return Convert.ToInt32(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetBoolean(ByVal row As DataRow, ByVal position As Integer) As Boolean
        If row Is Nothing Then Return False
        Dim v As Object = row(position)
        If v Is Convert.DBNull Then Return False
        ' Non-zero numbers become True, and the strings "True"/"False" are parsed regardless of
        ' case.
        Return Convert.ToBoolean(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetBoolean(ByVal row As DataRow, ByVal field As String) As Boolean
        If row Is Nothing OrElse field Is Nothing Then Return False
        Dim v As Object = row(field)
        If v Is Convert.DBNull Then Return False
        Return Convert.ToBoolean(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetDecimal(ByVal row As DataRow, ByVal position As Integer) As Decimal
        If row Is Nothing Then Return 0
        Dim v As Object = row(position)
        If v Is Convert.DBNull Then Return 0
        Return Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetDecimal(ByVal row As DataRow, ByVal field As String) As Decimal
        If row Is Nothing OrElse field Is Nothing Then Return 0
        Dim v As Object = row(field)
        If v Is Convert.DBNull Then Return 0
        Return Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetDateTime(ByVal row As DataRow, ByVal position As Integer) As Date
        ' Returning Nothing from a Date function yields Date.MinValue (1 January 0001), for both a
        ' missing row and a DBNull value.
        If row Is Nothing Then Return Nothing
        Dim v As Object = row(position)
        If v Is Convert.DBNull Then Return Nothing
        Return Convert.ToDateTime(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Shared Function GetDateTime(ByVal row As DataRow, ByVal field As String) As Date
        If row Is Nothing OrElse field Is Nothing Then Return Nothing
        Dim v As Object = row(field)
        If v Is Convert.DBNull Then Return Nothing
        Return Convert.ToDateTime(v, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetString(ByVal row As DataRow, ByVal position As Integer) As String
        If row Is Nothing Then Return String.Empty
        ' There is no DBNull test here, because DBNull.ToString already gives an empty string.
        Return row(position).ToString
    End Function
    Public Shared Function GetString(ByVal row As DataRow, ByVal field As String) As String
        If row Is Nothing OrElse field Is Nothing Then Return String.Empty
        Return row(field).ToString
    End Function
    'Allow the retrieval of a 'normalised' list of fields for a list of positions in 
    'a data row.
    Public Shared Function GetFields(ByVal row As DataRow, ByVal ParamArray positions() As Integer) As String
        ' Each value is followed by a space, and DBNull is shown as "?". For example, positions 0
        ' and 2 holding 5 and DBNull give "5 ? " with a trailing space; an empty position list
        ' gives "".
        If row Is Nothing Then Return String.Empty
        If positions Is Nothing Then Return String.Empty
        Dim sb As New StringBuilder
        For Each p As Integer In positions
            Dim v As Object = row(p)
            If v Is Convert.DBNull Then
                sb.Append("?"c)
            Else
                sb.Append(v.ToString)
            End If
            sb.Append(" "c)
        Next
        Return sb.ToString
    End Function

    'Provide a convenient way of creating a new row from a dataset
    Public Shared Function NewRow(ByVal dataSet As DataSet) As DataRow
        If dataSet Is Nothing Then Return Nothing
        ' Only the first table of the dataset is used, so the dataset must contain at least one
        ' table.
        Dim row As DataRow = dataSet.Tables(0).NewRow
        For Each col As DataColumn In row.Table.Columns
            ' A column's DefaultValue is DBNull when no default is set. Boolean columns without a
            ' default are set to False, so they never start out as DBNull.
            If col.DefaultValue IsNot Convert.DBNull Then
                row(col.Ordinal) = col.DefaultValue
            ElseIf col.DataType.Equals(GetType(Boolean)) Then
                row(col.Ordinal) = False
            End If
        Next
        Return row
    End Function
    'Provide a convenient way of creating a new row from a datatable
    Public Shared Function NewRow(ByVal dataTable As DataTable) As DataRow
        If dataTable Is Nothing Then Return Nothing
        Dim row As DataRow = dataTable.NewRow
        For Each col As DataColumn In row.Table.Columns
            ' Unlike the dataset overload, this one sets only non-nullable Boolean columns (to
            ' False) and leaves all other columns as DataTable.NewRow creates them.
            If Not col.AllowDBNull Then
                If col.DataType.Equals(GetType(Boolean)) Then
                    row(col.Ordinal) = False
                End If
            End If
        Next
        Return row
    End Function

    '  Pull out a set of values that constitute a key  
    Public Shared Function GetKeyValues _
        (ByVal table As DataTable, ByVal targetRow As DataRow) As Object()
        If table Is Nothing OrElse targetRow Is Nothing Then Return Nothing
        ' The array has one slot per primary key column, in PrimaryKey order. A table without a
        ' key gives an empty array, and a slot may hold DBNull.
        Dim values(table.PrimaryKey.Length - 1) As Object
        For i As Integer = 0 To table.PrimaryKey.Length - 1
            values(i) = targetRow(table.PrimaryKey(i).ColumnName)
        Next
        Return values
    End Function
    ' Pull out the key values for the key columns of the first table in a dataset 
    ' Normally used just to get the ID
    Public Shared Function GetKeyValues _
        (ByVal dataSet As DataSet, ByVal targetRow As DataRow) As Object()
        If dataSet Is Nothing Then Return Nothing
        ' Uses the key columns of the dataset's first table.
        Return GetKeyValues(dataSet.Tables(0), targetRow)
    End Function
    ' Provide a function for testing the validity of a row
    Public Shared Function IsInvalidRow(ByVal row As DataRow) As Boolean
        If row Is Nothing Then Return True
        ' Deleted rows no longer expose current values, and detached rows belong to no table, so
        ' both count as invalid, as does a Nothing row.
        Return (row.RowState = DataRowState.Deleted _
                OrElse row.RowState = DataRowState.Detached)
    End Function
    ' Allow a table to calculate its 
    ' approximate disk image size
    Public Shared Function SizeOf(ByVal self As DataTable) As Integer
        If self Is Nothing OrElse self.Rows.Count = 0 Then Return 0
        Dim size As Integer
        For i As Integer = 0 To self.Rows.Count - 1
            size += Utility.SizeOf(self.Rows(i))
        Next
        Return size
    End Function
    ' Allow a datarow to calculate its approximate disk image size
    Public Shared Function SizeOf(ByVal self As DataRow) As Integer
        If self Is Nothing Then Return 0
        Dim s As Integer
        ' Approximate byte counts: Boolean 1, Integer 4, Long 8, Decimal 16, Date 8, and a String
        ' its character count. Other types, and DBNull or Nothing, add 0. For example, {True, 7,
        ' "abc", DBNull} gives 1+4+3+0 = 8.
        For i As Integer = 0 To self.ItemArray.Length - 1
            If self(i) IsNot Convert.DBNull AndAlso self(i) IsNot Nothing Then
                If TypeOf self(i) Is Boolean Then
                    s += 1
                ElseIf TypeOf self(i) Is Integer Then
                    s += 4
                ElseIf TypeOf self(i) Is Long Then
                    s += 8
                ElseIf TypeOf self(i) Is String Then
                    s += self(i).ToString.Length
                ElseIf TypeOf self(i) Is Decimal Then
                    s += 16
                ElseIf TypeOf self(i) Is Date Then
                    s += 8
                End If
            End If
        Next
        Return s
    End Function

#End Region
End Class
End Namespace
