' Stand-in for the ADODB interop assembly (ADO), over SQLite: Recordset, Fields and Field.
' A Recordset holds its rows in memory (a keyset over SQLite's rowid). On a table opened directly,
' or on "SELECT * FROM one table", AddNew/Update/Delete write through to the file at once.
' Index + Seek work on the columns of the named index; Bookmark is the row itself.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports JetOnSqlite

Namespace ADODB

    Public Interface _Recordset
        Property ActiveConnection As Object
        Property CursorType As CursorTypeEnum
        Property LockType As LockTypeEnum
        Property Source As Object
        ReadOnly Property Fields As Fields
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        ReadOnly Property EditMode As EditModeEnum
        Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
        Sub AddNew(Optional ByVal FieldList As Object = Nothing, Optional ByVal Values As Object = Nothing)
        Sub Update(Optional ByVal Fields As Object = Nothing, Optional ByVal Values As Object = Nothing)
        Sub CancelUpdate()
        Sub Close()
    End Interface

    Public Class Recordset
        Implements _Recordset

        Private Const RowIdColumn As String = "__rowid__"

        Private Class Row
            Public Values As Object()
            Public RowId As Long
            Public Deleted As Boolean
        End Class

        Private _connection As Connection
        Private _source As Object
        Private _table As String
        Private _names As String()
        Private _types As Type()
        Private _sizes As Integer()
        Private _rows As New List(Of Row)
        Private _position As Integer
        Private _open As Boolean
        Private _edit As EditModeEnum = EditModeEnum.adEditNone
        Private _pending As Object()
        Private _changed As Boolean()
        Private _positionBeforeAdd As Integer
        Private _index As String = ""
        Private _indexColumns As Integer()
        Private ReadOnly _fields As Fields

        Public Sub New()
            _fields = New Fields(Me)
        End Sub

#Region "Properties"
        Public Property ActiveConnection() As Object Implements _Recordset.ActiveConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As Object)
                ' Only a Connection object is accepted, and a connection string throws an
                ' InvalidCastException, unlike ADO, which opens a connection from a string.
                _connection = CType(value, Connection)
            End Set
        End Property

        ''' <summary>
        ''' CursorType and LockType are only stored: a forward-only or read-only recordset can still
        ''' move backwards and be changed here, unlike ADO, which refuses.
        ''' </summary>
        Public Property CursorType() As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly Implements _Recordset.CursorType
        Public Property LockType() As LockTypeEnum = LockTypeEnum.adLockReadOnly Implements _Recordset.LockType

        Public Property Source() As Object Implements _Recordset.Source
            Get
                Return _source
            End Get
            Set(ByVal value As Object)
                _source = value
            End Set
        End Property

        Public ReadOnly Property State() As Integer
            Get
                Return If(_open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields Implements _Recordset.Fields
            Get
                Return _fields
            End Get
        End Property

        Public ReadOnly Property BOF() As Boolean Implements _Recordset.BOF
            Get
                Return _position < 0 OrElse Not _rows.Exists(Function(r As Row) Not r.Deleted)
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean Implements _Recordset.EOF
            Get
                If _edit = EditModeEnum.adEditAdd Then Return False
                Return _position >= _rows.Count OrElse Not _rows.Exists(Function(r As Row) Not r.Deleted)
            End Get
        End Property

        Public ReadOnly Property EditMode() As EditModeEnum Implements _Recordset.EditMode
            Get
                Return _edit
            End Get
        End Property

        Public Property Bookmark() As Object
            Get
                Return CurrentRow()
            End Get
            Set(ByVal value As Object)
                _position = _rows.IndexOf(CType(value, Row))
                If _position < 0 Then Throw New ArgumentException("Not a bookmark of this recordset.")
            End Set
        End Property

        ''' <summary>Setting an index orders the rows by its columns, for Seek.</summary>
        Public Property Index() As String
            Get
                Return _index
            End Get
            Set(ByVal value As String)
                If _table Is Nothing Then Throw New InvalidOperationException("Index needs a table opened directly.")
                Dim columns As String() = Jet.IndexColumns(_connection.Sqlite, _table, value)
                Dim positions As New List(Of Integer)
                For Each column As String In columns
                    positions.Add(Ordinal(column))
                Next
                _index = value
                _indexColumns = positions.ToArray()
                Dim ordered As New List(Of Row)
                For Each r As Row In _rows
                    ordered.Insert(SortedPosition(ordered, r), r)
                Next
                _rows = ordered
                _position = NextLive(0, 1)
            End Set
        End Property
#End Region

#Region "Open and close"
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1) Implements _Recordset.Open
            If Not Connection.IsMissing(ActiveConnection) Then Me.ActiveConnection = ActiveConnection
            If Not Connection.IsMissing(Source) Then _source = Source
            If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
            If LockType <> LockTypeEnum.adLockUnspecified Then Me.LockType = LockType
            Dim text As String = CStr(_source).Trim()
            ' A bare name is a table, whatever the options say; anything else is SQL.
            If Regex.IsMatch(text, "^\[?\w+\]?$") Then
                _table = text.Trim("["c, "]"c)
                Load("SELECT rowid AS " & RowIdColumn & ", * FROM " & Jet.Quote(_table), Nothing)
            Else
                Load(text, Nothing)
            End If
        End Sub

        ''' <summary>Runs the statement; rows make the recordset open. Gives the number of rows changed.</summary>
        Friend Function Load(ByVal sql As String, ByVal values() As Object) As Integer
            If _source Is Nothing Then _source = sql
            Dim sqlite As SqliteConnection = _connection.Sqlite
            Try
                Using command As SqliteCommand = sqlite.CreateCommand()
                    If sql.IndexOf(RowIdColumn, StringComparison.Ordinal) < 0 Then
                        sql = Jet.Translate(sql, sqlite)
                        ' SELECT * FROM one table: keep the rowid, so the rows can be written back.
                        Dim oneTable As Match = Regex.Match(sql, "^\s*SELECT\s+\*\s+FROM\s+(\[[^\]]+\]|\w+)\s*(WHERE|ORDER|;|$)", RegexOptions.IgnoreCase)
                        If oneTable.Success AndAlso Not Regex.IsMatch(sql, "\b(JOIN|GROUP|UNION)\b", RegexOptions.IgnoreCase) Then
                            _table = oneTable.Groups(1).Value.Trim("["c, "]"c)
                            sql = "SELECT " & Jet.Quote(_table) & ".rowid AS " & RowIdColumn & ", " & sql.TrimStart().Substring(6)
                        End If
                    End If
                    command.CommandText = sql
                    If values IsNot Nothing Then
                        For Each value As Object In values
                            command.Parameters.Add(Jet.Parameter(value))
                        Next
                    End If
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            _open = False
                            Return reader.RecordsAffected
                        End If
                        Dim first As Integer = If(reader.GetName(0) = RowIdColumn, 1, 0)
                        Dim count As Integer = reader.FieldCount - first
                        ReDim _names(count - 1)
                        ReDim _types(count - 1)
                        ReDim _sizes(count - 1)
                        For i As Integer = 0 To count - 1
                            _names(i) = reader.GetName(i + first)
                            ' Jet's Long is Int32; counts and INTEGER columns come as Int64 from SQLite.
                            _types(i) = reader.GetFieldType(i + first)
                            If _types(i) Is GetType(Long) Then _types(i) = GetType(Integer)
                            _sizes(i) = Jet.DeclaredSize(reader.GetDataTypeName(i + first))
                        Next
                        _rows.Clear()
                        While reader.Read()
                            Dim r As New Row()
                            r.Values = New Object(count - 1) {}
                            For i As Integer = 0 To count - 1
                                r.Values(i) = Jet.Narrow(reader.GetValue(i + first))
                            Next
                            If first = 1 Then r.RowId = reader.GetInt64(0)
                            _rows.Add(r)
                        End While
                        If first = 0 Then _table = Nothing
                        _position = 0
                        _open = True
                        Return -1
                    End Using
                End Using
            Catch ex As SqliteException
                Throw AsComError(ex)
            End Try
        End Function

        ''' <summary>
        ''' A pending AddNew or edit is dropped without error, unlike ADO, which raises an error
        ''' when Close is called during an edit.
        ''' </summary>
        Public Sub Close() Implements _Recordset.Close
            _open = False
            _edit = EditModeEnum.adEditNone
            _rows.Clear()
            _table = Nothing
            _index = ""
            _indexColumns = Nothing
        End Sub
#End Region

#Region "Moving"
        Public Sub MoveFirst()
            Commit()
            _position = NextLive(0, 1)
        End Sub

        Public Sub MoveLast()
            Commit()
            _position = NextLive(_rows.Count - 1, -1)
        End Sub

        Public Sub MoveNext()
            Commit()
            ' At EOF the position stays where it is, unlike ADO, which raises an error when
            ' MoveNext is called with EOF already True.
            If _position < _rows.Count Then _position = NextLive(_position + 1, 1)
        End Sub

        Public Sub MovePrevious()
            Commit()
            ' At BOF the position stays where it is, unlike ADO, which raises an error when
            ' MovePrevious is called with BOF already True.
            If _position >= 0 Then _position = NextLive(_position - 1, -1)
        End Sub

        ''' <summary>The first row not deleted from start on in the direction step; -1 or Count past the ends.</summary>
        Private Function NextLive(ByVal start As Integer, ByVal [step] As Integer) As Integer
            Dim i As Integer = start
            While i >= 0 AndAlso i < _rows.Count
                If Not _rows(i).Deleted Then Return i
                i += [step]
            End While
            Return If([step] > 0, _rows.Count, -1)
        End Function

        ''' <summary>Finds keys in the current index; not found leaves the recordset at EOF.</summary>
        Public Sub Seek(ByVal KeyValues As Object, Optional ByVal SeekOption As SeekEnum = SeekEnum.adSeekFirstEQ)
            Commit()
            If _indexColumns Is Nothing Then Throw New InvalidOperationException("Seek needs an Index.")
            Dim keys As Object() = If(TypeOf KeyValues Is Object(), CType(KeyValues, Object()), New Object() {KeyValues})
            Dim found As Integer = -1
            For i As Integer = 0 To _rows.Count - 1
                If _rows(i).Deleted Then Continue For
                Dim c As Integer = CompareKey(_rows(i).Values, keys)
                Select Case SeekOption
                    Case SeekEnum.adSeekFirstEQ
                        If c = 0 Then found = i : Exit For
                    Case SeekEnum.adSeekLastEQ
                        If c = 0 Then found = i
                    Case SeekEnum.adSeekAfterEQ
                        If c >= 0 Then found = i : Exit For
                    Case SeekEnum.adSeekAfter
                        If c > 0 Then found = i : Exit For
                    Case SeekEnum.adSeekBeforeEQ
                        If c <= 0 Then found = i
                    Case SeekEnum.adSeekBefore
                        If c < 0 Then found = i
                End Select
            Next
            _position = If(found < 0, _rows.Count, found)
        End Sub
#End Region

#Region "Changing"
        Public Sub AddNew(Optional ByVal FieldList As Object = Nothing, Optional ByVal Values As Object = Nothing) Implements _Recordset.AddNew
            Commit()
            _positionBeforeAdd = _position
            _edit = EditModeEnum.adEditAdd
            _pending = New Object(_names.Length - 1) {}
            For i As Integer = 0 To _pending.Length - 1
                _pending(i) = DBNull.Value
            Next
            _changed = New Boolean(_names.Length - 1) {}
            SetValues(FieldList, Values)
        End Sub

        Public Sub Update(Optional ByVal Fields As Object = Nothing, Optional ByVal Values As Object = Nothing) Implements _Recordset.Update
            SetValues(Fields, Values)
            Commit()
        End Sub

        Public Sub CancelUpdate() Implements _Recordset.CancelUpdate
            If _edit = EditModeEnum.adEditAdd Then _position = _positionBeforeAdd
            _edit = EditModeEnum.adEditNone
        End Sub

        ''' <summary>
        ''' AffectRecords is ignored and only the current row is deleted, unlike ADO, where
        ''' adAffectGroup deletes the rows that match the current Filter.
        ''' </summary>
        Public Sub Delete(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectCurrent)
            Dim r As Row = CurrentRow()
            Write("DELETE FROM " & Jet.Quote(Table()) & " WHERE rowid = ?", New Object() {r.RowId})
            r.Deleted = True
            _edit = EditModeEnum.adEditNone
        End Sub

        Private Sub SetValues(ByVal list As Object, ByVal values As Object)
            If Connection.IsMissing(list) Then Return
            If TypeOf list Is Array Then
                Dim names As Array = CType(list, Array)
                Dim data As Array = CType(values, Array)
                For i As Integer = 0 To names.Length - 1
                    SetValue(Ordinal(names.GetValue(i)), data.GetValue(i))
                Next
            Else
                SetValue(Ordinal(list), values)
            End If
        End Sub

        Friend Function GetValue(ByVal ordinal As Integer) As Object
            If _edit <> EditModeEnum.adEditNone Then Return _pending(ordinal)
            Return CurrentRow().Values(ordinal)
        End Function

        Friend Sub SetValue(ByVal ordinal As Integer, ByVal value As Object)
            If _edit = EditModeEnum.adEditNone Then
                _pending = CType(CurrentRow().Values.Clone(), Object())
                _changed = New Boolean(_names.Length - 1) {}
                _edit = EditModeEnum.adEditInProgress
            End If
            _pending(ordinal) = If(value, DBNull.Value)
            _changed(ordinal) = True
        End Sub

        ''' <summary>Writes a pending AddNew or edit to the file and reads the row back.</summary>
        Private Sub Commit()
            If _edit = EditModeEnum.adEditNone Then Return
            Dim columns As New List(Of String)
            Dim values As New List(Of Object)
            For i As Integer = 0 To _names.Length - 1
                If _changed(i) Then
                    columns.Add(Jet.Quote(_names(i)))
                    values.Add(_pending(i))
                End If
            Next
            If _edit = EditModeEnum.adEditAdd Then
                Dim sql As String
                If columns.Count = 0 Then
                    sql = "INSERT INTO " & Jet.Quote(Table()) & " DEFAULT VALUES"
                Else
                    sql = "INSERT INTO " & Jet.Quote(Table()) & " (" & String.Join(", ", columns.ToArray()) & ") VALUES (" & _
                        String.Join(", ", Array.ConvertAll(columns.ToArray(), Function(c As String) "?")) & ")"
                End If
                Dim r As New Row()
                r.RowId = Write(sql, values.ToArray())
                r.Values = ReadRow(r.RowId)
                _position = If(_indexColumns Is Nothing, _rows.Count, SortedPosition(_rows, r))
                _rows.Insert(_position, r)
            Else
                Dim r As Row = CurrentRow()
                If columns.Count > 0 Then
                    values.Add(r.RowId)
                    Write("UPDATE " & Jet.Quote(Table()) & " SET " & String.Join(" = ?, ", columns.ToArray()) & " = ? WHERE rowid = ?", values.ToArray())
                    r.Values = ReadRow(r.RowId)
                End If
            End If
            _edit = EditModeEnum.adEditNone
        End Sub

        ''' <summary>Runs a change; gives the last inserted rowid.</summary>
        Private Function Write(ByVal sql As String, ByVal values() As Object) As Long
            Try
                Using command As SqliteCommand = _connection.Sqlite.CreateCommand()
                    command.CommandText = sql
                    For Each value As Object In values
                        command.Parameters.Add(Jet.Parameter(value))
                    Next
                    command.ExecuteNonQuery()
                    command.CommandText = "SELECT last_insert_rowid()"
                    command.Parameters.Clear()
                    Return CLng(command.ExecuteScalar())
                End Using
            Catch ex As SqliteException
                Throw AsComError(ex)
            End Try
        End Function

        Private Function ReadRow(ByVal rowId As Long) As Object()
            Dim values As Object() = New Object(_names.Length - 1) {}
            Using command As SqliteCommand = _connection.Sqlite.CreateCommand()
                command.CommandText = "SELECT * FROM " & Jet.Quote(Table()) & " WHERE rowid = ?"
                command.Parameters.Add(Jet.Parameter(rowId))
                Using reader As SqliteDataReader = command.ExecuteReader()
                    reader.Read()
                    For i As Integer = 0 To _names.Length - 1
                        values(i) = Jet.Narrow(reader.GetValue(reader.GetOrdinal(_names(i))))
                    Next
                End Using
            End Using
            Return values
        End Function
#End Region

#Region "Helpers"
        Private Function Table() As String
            If _table Is Nothing Then Throw New InvalidOperationException("The recordset can not be changed: it is not on one table.")
            Return _table
        End Function

        Private Function CurrentRow() As Row
            If _position < 0 OrElse _position >= _rows.Count Then
                Throw New COMException("Either BOF or EOF is True, or the current record has been deleted.", &H800A0BCD)
            End If
            Return _rows(_position)
        End Function

        Friend ReadOnly Property FieldCount() As Integer
            Get
                Return If(_names Is Nothing, 0, _names.Length)
            End Get
        End Property

        Friend Function FieldName(ByVal ordinal As Integer) As String
            Return _names(ordinal)
        End Function

        ''' <summary>A field by position (a number or an enum) or by name, names in any case.</summary>
        Friend Function Ordinal(ByVal index As Object) As Integer
            If TypeOf index Is String Then
                For i As Integer = 0 To _names.Length - 1
                    If String.Equals(_names(i), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return i
                Next
                Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(index), &H800A0CC1)
            End If
            Return Convert.ToInt32(index, CultureInfo.InvariantCulture)
        End Function

        Private Function SortedPosition(ByVal rows As List(Of Row), ByVal r As Row) As Integer
            Dim keys As Object() = New Object(_indexColumns.Length - 1) {}
            For i As Integer = 0 To keys.Length - 1
                keys(i) = r.Values(_indexColumns(i))
            Next
            For i As Integer = 0 To rows.Count - 1
                If CompareKey(rows(i).Values, keys) > 0 Then Return i
            Next
            Return rows.Count
        End Function

        Private Function CompareKey(ByVal values As Object(), ByVal keys As Object()) As Integer
            For i As Integer = 0 To Math.Min(keys.Length, _indexColumns.Length) - 1
                Dim c As Integer = CompareValue(values(_indexColumns(i)), keys(i))
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        Private Shared Function CompareValue(ByVal a As Object, ByVal b As Object) As Integer
            Dim aNull As Boolean = a Is Nothing OrElse TypeOf a Is DBNull
            Dim bNull As Boolean = b Is Nothing OrElse TypeOf b Is DBNull
            If aNull OrElse bNull Then Return If(aNull, 0, 1) - If(bNull, 0, 1)
            If TypeOf a Is String OrElse TypeOf b Is String Then
                Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
            End If
            If TypeOf a Is DateTime OrElse TypeOf b Is DateTime Then Return CDate(a).CompareTo(CDate(b))
            Return Convert.ToDecimal(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function AsComError(ByVal ex As SqliteException) As Exception
            Return New COMException(ex.Message, If(Jet.IsBusy(ex), Jet.RecordLocked, &H80004005))
        End Function

        ''' <summary>
        ''' Not in ADO: the rows from the current one on, as a reader with the column types, sizes and
        ''' key of the table, for OleDbDataAdapter.Fill(DataTable, Recordset). The recordset ends at EOF.
        ''' </summary>
        Public Function CreateDataReader() As IDataReader
            Dim table As New DataTable()
            For i As Integer = 0 To _names.Length - 1
                Dim column As DataColumn = table.Columns.Add(_names(i), If(_types(i), GetType(Object)))
                If _types(i) Is GetType(String) AndAlso _sizes(i) > 0 Then column.MaxLength = _sizes(i)
            Next
            If _table IsNot Nothing Then
                Dim key As New List(Of DataColumn)
                For Each name As String In Jet.KeyColumns(_connection.Sqlite, _table)
                    If table.Columns.Contains(name) Then key.Add(table.Columns(name))
                Next
                If key.Count > 0 Then table.PrimaryKey = key.ToArray()
            End If
            While _position >= 0 AndAlso _position < _rows.Count
                If Not _rows(_position).Deleted Then table.Rows.Add(_rows(_position).Values)
                _position += 1
            End While
            table.AcceptChanges()
            Return table.CreateDataReader()
        End Function
#End Region

    End Class

    Public Class Fields
        Private ReadOnly _recordset As Recordset

        Friend Sub New(ByVal recordset As Recordset)
            _recordset = recordset
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _recordset.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return New Field(_recordset, _recordset.Ordinal(Index))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly _recordset As Recordset
        Private ReadOnly _ordinal As Integer

        Friend Sub New(ByVal recordset As Recordset, ByVal ordinal As Integer)
            _recordset = recordset
            _ordinal = ordinal
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _recordset.FieldName(_ordinal)
            End Get
        End Property

        Public Property Value() As Object
            Get
                Return _recordset.GetValue(_ordinal)
            End Get
            Set(ByVal value As Object)
                _recordset.SetValue(_ordinal, value)
            End Set
        End Property
    End Class

End Namespace
