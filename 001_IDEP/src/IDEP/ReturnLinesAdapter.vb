' Pages the lines of a return out of a Jet database through ADO. It loads one slice of line
' numbers at a time into a DataSet and writes edits, inserts and deletions back. The constructor
' splits the given SELECT into a count query, a range-bounded query and a TOP query with a slot
' for an extra filter. Fill recounts rows, derives the chunk count and the page, then runs one of
' those queries. GotoLine maps a line number to a page and row index that the next Fill loads.
' Update writes changes and renumbers the remaining lines so they stay contiguous, then recounts
' chunks.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports ADODB
Imports System.Globalization
Imports System.Windows.Forms
Imports Jalvedor
Imports Jalvedor.Database
Imports EH
Imports EH.BLL
Imports System.Collections

Namespace IDEP
    Public Class ReturnLinesAdapter
        Inherits PritalorDataAdapter

#Region "Class Members"

        Private _chunkSize As Integer
        Private _rangeField As String
        ''' <summary>
        ''' Stays at least 1; set by ComputeChunks from the row count returned by the count query.
        ''' </summary>
        Private _chunks As Integer = 1
        ''' <summary>
        ''' Starts above any possible page so the first Fill clamps it to the last chunk, which
        ''' holds the highest line numbers.
        ''' </summary>
        Private _currentChunkPage As Integer = Int32.MaxValue
        Private _countCommand As ADODB.Command
        ''' <summary>
        ''' Format string with four slots: range field, lower bound (exclusive), range field, upper
        ''' bound (inclusive).
        ''' </summary>
        Private _chuckedSelectCommand As String
        ''' <summary>
        ''' Format string with one slot, filled with _filter (already prefixed by "AND "), limited
        ''' to TOP chunkSize rows.
        ''' </summary>
        Private _errorLinesSelectCommand As String
        Private _selectCommand As String
        Private _connection As ADODB.Connection
        ''' <summary>
        ''' Either Nothing or "AND &lt;condition&gt;"; in VB a Nothing string compares equal to
        ''' String.Empty, so the unset state counts as no filter everywhere.
        ''' </summary>
        Private _filter As String
        Private _tableName As String
        ''' <summary>
        ''' Holds DataRow references matched by reference in Update; the rows must still be present
        ''' in the table's Rows collection to be seen.
        ''' </summary>
        Private _deletedRows As ArrayList
        ''' <summary>
        ''' Column ordinals taken from the DataTable in Update and reused on the recordset's Fields,
        ''' so both must list columns in the same order.
        ''' </summary>
        Private _lineNumberField As Integer
        Private _returnNumberField As Integer
        ''' <summary>
        ''' Raised by ComputeChunks only when the count changes, and unconditionally by Filter.
        ''' </summary>
        Public Event ChunksChanged()
        Private _deleteAll As Boolean


#End Region

#Region "Properties"
        ''' <summary>
        ''' A filtered view is always loaded as a single TOP query, so it reports one page
        ''' regardless of the real count.
        ''' </summary>
        Public ReadOnly Property Chunks() As Integer
            Get
                If _filter = String.Empty Then
                    Return _chunks
                Else
                    Return 1
                End If
            End Get
        End Property

        ''' <summary>
        ''' Passing Nothing clears the filter and returns to chunked paging; the refill happens
        ''' immediately.
        ''' </summary>
        Public Sub Filter(ByVal dataSet As DataSet, ByVal value As String)
            If value Is Nothing Then
                _filter = Nothing
            Else
                _filter = "AND " & value
            End If
            Fill(dataSet)
            RaiseEvent ChunksChanged()
        End Sub

        ''' <summary>
        ''' Chunk que se está desplegando, de 1 en adelante
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CurrentChunkPage() As Integer
            Get
                Return _currentChunkPage
            End Get
            Set(ByVal value As Integer)
                ' Clamps to 1.._chunks; when _chunks is 1, any value becomes 1.
                If value < 1 Then
                    _currentChunkPage = 1
                ElseIf value > _chunks Then
                    _currentChunkPage = _chunks
                Else
                    _currentChunkPage = value
                End If
            End Set
        End Property
        Public Property ChunkSize() As Integer
            Get
                Return _chunkSize
            End Get
            Set(ByVal Value As Integer)
                _chunkSize = Value
            End Set
        End Property
        Public Property DeletedRows() As ArrayList
            Get
                Return _deletedRows
            End Get
            Set(ByVal value As ArrayList)
                _deletedRows = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' If any argument is Nothing, no field is set and the adapter is left unusable.
        ''' selectCommand must contain "WHERE" followed later by " ORDER", because both the count
        ''' query and the chunk queries are cut and spliced around those two words.
        ''' </summary>
        Public Sub New(ByVal connection As PritalorDataConnection, ByVal selectCommand As String, ByVal tableName As String, ByVal chunkSize As Integer)
            If Not connection Is Nothing AndAlso Not selectCommand Is Nothing AndAlso Not tableName Is Nothing Then
                _tableName = tableName
                _selectCommand = selectCommand
                _connection = connection.AdoConnection
                ' The Jet lock limit is raised only when this constructor opens the connection
                ' itself, since Update may lock many rows while renumbering.
                If _connection.State = ADODB.ObjectStateEnum.adStateClosed Then
                    _connection.Open()
                    _connection.Properties("Jet OLEDB:Max Locks Per File").Value = 100000
                End If
                If tableName.Equals("ReturnLines") Then
                    _rangeField = "LineNumber"
                Else
                    _rangeField = "AggregatedLineNumber"
                End If
                _chunkSize = chunkSize
                Dim i As Integer = selectCommand.IndexOf("WHERE")
                Dim j As Integer = selectCommand.IndexOf(" ORDER")
                ' i + 6 skips "WHERE " so the filter is the text between it and " ORDER". For
                ' example "SELECT * FROM ReturnLines WHERE ReturnNumber = 5 ORDER BY LineNumber"
                ' yields "ReturnNumber = 5".
                Dim filter As String = selectCommand.Substring(i + 6, j - (i + 6))
                _countCommand = New ADODB.Command
                _countCommand.ActiveConnection = connection.AdoConnection
                _countCommand.CommandText = String.Format(CultureInfo.InvariantCulture, _
                 "SELECT COUNT(*) FROM {0} WHERE {1}", tableName, filter)

                ' Replace affects every "ORDER" occurrence, so the range condition lands before
                ' the ORDER BY and joins the existing WHERE with AND.
                _chuckedSelectCommand = _selectCommand.Replace("ORDER", " AND ({0} > {1} AND {2} <= {3}) ORDER")
                _errorLinesSelectCommand = _selectCommand.Replace("ORDER", "{0} ORDER")
                _errorLinesSelectCommand = _errorLinesSelectCommand.Replace("SELECT", "SELECT TOP " & chunkSize)
            End If

        End Sub

        ''' <summary>
        ''' Returns the first column of the first row, or Nothing for an empty result or a
        ''' non-critical error. Critical errors are rethrown wrapped; the recordset is always
        ''' closed.
        ''' </summary>
        Private Shared Function ExecuteScalar(ByVal cmd As ADODB.Command) As Object
            If cmd Is Nothing Then
                Return Nothing
            End If
            Dim reader As ADODB.Recordset = Nothing
            Try
                reader = New ADODB.Recordset
                reader = cmd.Execute
                If reader.EOF Then
                    Return Nothing
                Else
                    Return reader.Fields(0).Value
                End If
            Catch ex As Exception
                Handler.Report(ex)
                If Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return Nothing
            Finally
                If Not reader Is Nothing AndAlso reader.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    reader.Close()
                    reader = Nothing
                End If
            End Try
        End Function

        Public Overrides Function [FillSchema](ByVal dataSet As System.Data.DataSet, ByVal schemaType As System.Data.SchemaType) As System.Data.DataTable()
            Return Nothing
        End Function

        Public Overrides Function [Fill](ByVal dataSet As DataSet) As Integer
            Return Fill(dataSet, True)
        End Function

        ''' <summary>
        ''' Query priority is filter, then chunked range, then the full select. Returns rows added,
        ''' 0 for a Nothing dataSet and -1 after a reported non-critical error.
        ''' </summary>
        Public Overloads Function Fill(ByVal dataSet As DataSet, ByVal chunked As Boolean) As Integer
            If dataSet Is Nothing Then
                Return 0
            Else
                Dim reader As ADODB.Recordset = Nothing
                Try
                    reader = New ADODB.Recordset

                    reader.ActiveConnection = _connection
                    reader.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                    reader.LockType = ADODB.LockTypeEnum.adLockReadOnly

                    Me.Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' Calculo de filas y chunks
                    Dim rows As Long
                    ' The count is refreshed on every fill, so pages follow inserts and deletions
                    ' made by others since the last call.
                    rows = CalculateLinesAndChunks()
                    Dim sql As String
                    If _filter <> String.Empty Then
                        sql = String.Format(CultureInfo.InvariantCulture, _errorLinesSelectCommand, _filter)
                    ElseIf chunked Then
                        If _currentChunkPage > _chunks Then
                            _currentChunkPage = _chunks
                        End If
                        Dim smallestLine As Long = rows - _chunkSize * (_chunks - _currentChunkPage + 1)
                        Dim biggestLine As Long = rows - _chunkSize * (_chunks - _currentChunkPage)
                        sql = String.Format(CultureInfo.InvariantCulture, _chuckedSelectCommand, _rangeField, smallestLine, _rangeField, biggestLine)
                    Else
                        ' No hay chunks.
                        sql = _selectCommand
                    End If
                    Dim table As DataTable
                    ' On first use the table is created under the adapter's table name; later
                    ' fills reuse and clear table 0 so bound controls keep their table.
                    If dataSet.Tables.Count = 0 Then
                        table = New DataTable(_tableName)
                        table.Locale = CultureInfo.InvariantCulture
                        table.PrimaryKey = New DataColumn() {table.Columns("ReturnNumber"), table.Columns("LineNumber")}
                        dataSet.Tables.Add(table)

                    Else
                        table = dataSet.Tables(0)
                        table.Clear()
                    End If
                    reader.Open(sql, , , , ADODB.CommandTypeEnum.adCmdText)

                    ' The OleDbDataAdapter overload that reads an ADO Recordset copies its rows
                    ' into the table; AddWithKey set above lets it add columns and key
                    ' information.
                    Return CType(Me.Adapter, OleDbDataAdapter).Fill(table, reader)
                Catch ex As Exception
                    Handler.Report(ex)
                    If Handler.IsCritical(ex) Then
                        Throw New AppException(ex)
                    End If
                    Return -1
                Finally
                    If Not reader Is Nothing AndAlso reader.State <> ADODB.ObjectStateEnum.adStateClosed Then
                        reader.Close()
                        reader = Nothing
                    End If
                End Try

            End If
        End Function

        ''' <summary>
        ''' Assumes line numbers run 1..N without gaps, as Update keeps them. Only CurrentChunkPage
        ''' is set, so the caller must Fill afterwards and then select the returned row index.
        ''' </summary>
        Public Function GotoLine(ByVal lineNumber As Integer) As Integer
            Dim totalLines As Long
            totalLines = CalculateLinesAndChunks()
            If lineNumber > totalLines Then ' Verificamos que la línea que se busca no sobrepase las líneas totales del retorno
                Return -1 ' Retorna -1 indicando que la línea buscada no existe
            End If
            Dim linesInLastChunk As Integer = totalLines Mod _chunkSize
            ' Buscamos la línea en el último Chunk
            ' Si la línea se encuentra en el último chunk se lo selecciona y se coloca la fila en el sitio requerido
            If lineNumber <= linesInLastChunk Then
                CurrentChunkPage = 1
                Return lineNumber - 1
            End If
            ' Calculamos la página de chunk
            ' La fila a seleccionar
            Dim rowIndex As Integer = (lineNumber - linesInLastChunk - 1) Mod _chunkSize
            If linesInLastChunk = 0 Then
                CurrentChunkPage = (lineNumber - 1) \ _chunkSize + 1
            Else
                CurrentChunkPage = (lineNumber - linesInLastChunk - 1) \ _chunkSize + 2
            End If
            Return rowIndex
        End Function

        Public Property DeleteAll() As Boolean
            Get
                Return _deleteAll
            End Get
            Set(ByVal value As Boolean)
                _deleteAll = value
            End Set
        End Property


        ''' <summary>
        ''' Returns inserted plus updated plus deleted rows, 0 for a Nothing dataSet, and -1 after a
        ''' reported non-critical error. The return number comes from the first row, so every row is
        ''' taken to belong to that return. An empty table makes Rows(0) fail and ends in the Catch.
        ''' </summary>
        Public Overrides Function [Update](ByVal dataSet As DataSet) As Integer
            If dataSet Is Nothing Then
                Return 0
            Else
                Dim table As DataTable
                Dim reader As ADODB.Recordset = Nothing
                Try
                    table = dataSet.Tables(0)
                    reader = New ADODB.Recordset

                    reader.ActiveConnection = _connection
                    reader.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
                    reader.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    ' Table-direct open is needed for Seek, which looks records up by
                    ' (ReturnNumber, LineNumber) on the index named "LineNumber".
                    reader.Open(_tableName, , , , ADODB.CommandTypeEnum.adCmdTableDirect)
                    reader.Index = "LineNumber"

                    ' AddNew and Update take field positions 0..n-1 paired with the row's
                    ' ItemArray, so DataTable columns must match the database table's field order.
                    Dim fields(table.Columns.Count - 1) As Object
                    Dim i As Integer
                    For i = 0 To table.Columns.Count - 1
                        fields(i) = i
                    Next

                    _lineNumberField = table.Columns.IndexOf("LineNumber")
                    _returnNumberField = table.Columns.IndexOf("ReturnNumber")
                    ' Actualizando filas
                    Dim firstModifiedLine As Integer = 0
                    Dim deletedAffectedRows As Integer = 0
                    Dim updatedRows As Integer = 0
                    Dim bookmark As Object = Nothing

                    Dim modifiedLine As Integer
                    Dim returnNumber As Integer

                    If table.Rows(0).HasVersion(DataRowVersion.Original) Then
                        returnNumber = table.Rows(0)(_returnNumberField, DataRowVersion.Original)
                    Else
                        returnNumber = table.Rows(0)(_returnNumberField)
                    End If

                    ' Caso en que se deben borrar todas las lineas
                    Dim lastLineNumber As Integer
                    If _deleteAll Then
                        firstModifiedLine = 1
                        modifiedLine = 1
                        bookmark = Nothing
                        lastLineNumber = Int32.MaxValue
                    Else
                        ' Este codigo borra las líneas y establece cual debería ser el 
                        ' "LineNumber" de las filas siguientes para que el reader pueda hacer seek
                        ' sin romper el indice ascendente
                        For Each row As DataRow In table.Rows
                            Select Case row.RowState
                                Case DataRowState.Added
                                    reader.AddNew(fields, row.ItemArray)
                                    reader.Update()
                                    updatedRows += 1
                                Case DataRowState.Modified
                                    ' Modified rows are located by their original line number,
                                    ' since the current value may already have been edited.
                                    reader.Seek(New Object() {returnNumber, row(_lineNumberField, DataRowVersion.Original)})
                                    reader.Update(fields, row.ItemArray)
                                    updatedRows += 1
                            End Select

                            If Not _deletedRows Is Nothing AndAlso _deletedRows.Contains(row) Then
                                Dim deletedLine As Integer = row(_lineNumberField, DataRowVersion.Original)
                                reader.Seek(New Object() {returnNumber, deletedLine})
                                If Not reader.EOF Then
                                    reader.Delete(ADODB.AffectEnum.adAffectCurrent)
                                    deletedAffectedRows += 1
                                End If
                                If firstModifiedLine = 0 Then
                                    firstModifiedLine = deletedLine
                                    modifiedLine = deletedLine
                                    ' After the first deletion, the cursor steps back to remember
                                    ' the preceding record. Renumbering then starts right after
                                    ' it; at BOF the bookmark stays Nothing and renumbering starts
                                    ' from the first record.
                                    reader.MovePrevious()
                                    If Not reader.BOF Then
                                        bookmark = reader.Bookmark
                                    End If
                                End If

                            End If
                        Next

                        If table.Rows.Count > 0 Then
                            ' The last row's line number marks the top of the loaded chunk;
                            ' renumbering inside the chunk stops there.
                            lastLineNumber = table.Rows(table.Rows.Count - 1)(_lineNumberField)
                        End If
                        table.AcceptChanges()
                        modifiedLine = firstModifiedLine
                    End If

                    ' Este código actualiza los numeros de línea y asegura que las líneas insertadas 
                    ' tampoco rompan el indice
                    If firstModifiedLine > 0 Then
                        If _deleteAll Then
                            reader.Seek(New Object() {returnNumber, 0}, ADODB.SeekEnum.adSeekAfter)
                        ElseIf bookmark Is Nothing Then
                            reader.MoveFirst()
                        Else
                            reader.Bookmark = bookmark
                            reader.MoveNext()
                        End If
                        ' Lowering values while walking upward keeps the ascending index intact.
                        ' Example: chunk 101..200 with 120 and 150 deleted gives 121..149 becoming
                        ' 120..148 and 151..200 becoming 149..198. With a filter active there is
                        ' no upper bound, so every later line of the return is renumbered here.
                        While Not reader.EOF AndAlso (CType(reader.Fields(_returnNumberField).Value, Integer) = returnNumber AndAlso (CType(reader.Fields(_lineNumberField).Value, Integer) <= lastLineNumber Or _filter <> String.Empty))
                            reader.Fields(_lineNumberField).Value = modifiedLine
                            reader.Update()
                            modifiedLine = modifiedLine + 1
                            reader.MoveNext()
                        End While
                    End If
                    reader.Close()
                    reader = Nothing
                    If deletedAffectedRows > 0 Then
                        Dim reorganizeSql As String
                        ' Lines beyond the chunk are shifted down by the number of deletions in
                        ' one statement, so 201 becomes 199 in the example above. This is skipped
                        ' under a filter, because the loop already renumbered them.
                        If _chunks > 1 AndAlso _filter = String.Empty Then
                            reorganizeSql = String.Format(CultureInfo.InvariantCulture, "UPDATE ReturnLines SET LineNumber = LineNumber - {0} WHERE ReturnNumber = {1} AND LineNumber > {2}", deletedAffectedRows, returnNumber, lastLineNumber)
                            _connection.Execute(reorganizeSql)
                        End If
                        ' Recalculos de líneas y chunks
                        CalculateLinesAndChunks()
                    ElseIf _deleteAll Then
                        CalculateLinesAndChunks()
                    End If
                    Return updatedRows + deletedAffectedRows


                Catch ex As Exception
                    Handler.Report(ex)
                    If Handler.IsCritical(ex) Then
                        Throw New AppException(ex)
                    End If
                    Return -1
                Finally
                    table = Nothing
                    If Not reader Is Nothing AndAlso reader.State <> ADODB.ObjectStateEnum.adStateClosed Then
                        reader.Close()
                        reader = Nothing
                    End If
                End Try
            End If

        End Function

        ''' <summary>
        ''' Computes ceil(totalLines / chunkSize) with a minimum of 1; chunkSize must be positive.
        ''' For example 250 gives 3, 300 gives 3, 301 gives 4, and 0 gives floor(-1 / size) + 1 = 0,
        ''' raised to 1.
        ''' </summary>
        Public Sub ComputeChunks(ByVal totalLines As Integer)
            Dim oldChunks As Integer = _chunks
            _chunks = Math.Max(1, CInt(Math.Floor((totalLines - 1) / _chunkSize) + 1))
            If _chunks <> oldChunks Then
                RaiseEvent ChunksChanged()
            End If
        End Sub
        Private Function CalculateLinesAndChunks() As Integer
            ' A failed or empty count turns Nothing into 0 through CInt, leaving one chunk.
            Dim rows As Integer = CInt(ExecuteScalar(_countCommand))
            ComputeChunks(rows)
            Return rows
        End Function

        ''' <summary>
        ''' Sets IsLocked through a parameterized UPDATE. The first argument of Execute receives the
        ''' affected-record count, so True means exactly one line matched ReturnNumber and
        ''' LineNumber.
        ''' </summary>
        Public Overrides Function LockRecord(ByVal lockStatus As Boolean, ByVal row As System.Data.DataRow) As Boolean
            If row Is Nothing Then
                Return False
            End If
            Dim selectSql As String = "SELECT IsLocked FROM ReturnLines WHERE ReturnNumber = {0} and LineNumber = {1}"
            selectSql = String.Format(CultureInfo.InvariantCulture, selectSql, row("ReturnNumber"), row("LineNumber"))

            Dim updateSQL As String = "UPDATE ReturnLines SET IsLocked = ? WHERE ReturnNumber = ? and LineNumber = ? "
            Try
                Dim reader As Object = Nothing
                Dim command As New ADODB.Command
                command.ActiveConnection = _connection
                command.CommandText = updateSQL
                command.Execute(reader, New Object() {lockStatus, row("ReturnNumber"), row("LineNumber")})
                Return CInt(reader) = 1
            Catch exp As Exception
                Handler.Report(exp)
                If Handler.IsCritical(exp) Then
                    Throw New AppException(exp)
                End If
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only the count command reference is dropped; the connection passed in is left as it is.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            If Not _countCommand Is Nothing Then
                _countCommand = Nothing
            End If
        End Sub


    End Class

End Namespace
