' Writes tabular records as delimited text. The constructor creates an index file, and each table
' added later gets its own file, whose name and path are listed in that index. Writers live in
' _writer, parallel to the names in _tables, with slot 0 kept for the index; _tableIndex picks the
' writer that record calls go to. Callers add or open a table, then repeat StartRecord, one
' WriteValue per field, and EndRecord, and finish with Close, which closes every open file.
Imports System.IO

Namespace Database
    Public Class TextSaver
        Implements ISaver

        Private Const MAX_TABLES As Integer = 2
        ''' <summary>
        ''' The upper bound MAX_TABLES gives three slots: 0 for the index file and two for tables
        ''' registered by AddTable. A slot's writer stays Nothing until that table is first opened.
        ''' </summary>
        Private _writer(MAX_TABLES) As System.IO.StreamWriter
        Private _tables(MAX_TABLES) As String
        Private _tableIndex As Integer
        Private _delimiter As String = vbTab
        ''' <summary>
        ''' Set by StartRecord and cleared by each WriteValue, so the delimiter goes between fields
        ''' but never before the first one.
        ''' </summary>
        Private _firstColumn As Boolean
        Private _escaping As Boolean = True
        Private _filename As String

        Public Sub New(ByVal fileName As String)
            Try
                ' The index file is the given path with a .txt extension, truncated if it already
                ' exists; FileShare.Read lets other readers open it while it is being written.
                Dim outFileStream As FileStream = New FileStream( _
                              Path.ChangeExtension(fileName, ".txt"), _
                               FileMode.Create, FileAccess.Write, _
                              FileShare.Read)
                _writer(0) = New StreamWriter(outFileStream, _
                               System.Text.Encoding.Default)
                _tables(0) = "index"
                _filename = fileName
            Catch ex As Exception
                ' Any failure is reported with the file name and rethrown wrapped in
                ' EH.AppException, so construction never completes without the index writer.
                EH.Handler.Report(ex, fileName)
                Throw New EH.AppException(ex, fileName)
            End Try
        End Sub

        Public Property Escaping() As Boolean
            Get
                Return _escaping
            End Get
            Set(ByVal Value As Boolean)
                _escaping = Value
            End Set
        End Property

        Private Function TableFileName(ByVal tableName As String) As String
            ' Builds a file beside the index file: for fileName out\data.csv and table orders the
            ' result is out\data_orders.txt.
            Dim result As String = Path.GetFileNameWithoutExtension(_filename) & _
                      "_" + tableName
            result = Path.ChangeExtension(result, ".txt")
            result = Path.Combine(Path.GetDirectoryName(_filename), result)
            Return result
        End Function

        Public Sub OpenTable(ByVal tableName As String) Implements ISaver.OpenTable
            ' Reset first so that an unregistered name sends later writes to slot 0, the index
            ' file.
            _tableIndex = 0
            Dim index As Integer = Array.IndexOf(Of String)(_tables, tableName)
            If index > -1 Then
                ' The file is created on first open and its writer is reused afterwards, so
                ' reopening a table keeps writing to the same file until Close clears the slot.
                If _writer(index) Is Nothing Then
                    Dim outFileStream As FileStream = New FileStream( _
                          TableFileName(tableName), _
                           FileMode.Create, FileAccess.Write, _
                          FileShare.Read)
                    _writer(index) = New StreamWriter(outFileStream, _
                           System.Text.Encoding.Default)
                End If
                _tableIndex = index
            End If
        End Sub
        Public Sub Close() Implements ISaver.Close
            Dim count As Integer = _writer.Length - 1
            Dim index As Integer
            For index = 0 To count
                If Not _writer(index) Is Nothing Then
                    _writer(index).Close()
                    _writer(index) = Nothing
                End If
            Next

        End Sub

        Public Sub EndRecord() Implements ISaver.EndRecord
            _writer(_tableIndex).WriteLine()
        End Sub

        Public Sub StartRecord() Implements ISaver.StartRecord
            _firstColumn = True
        End Sub

        Public Sub WriteValue( _
               ByVal fieldName As String, ByVal value As Object) _
               Implements ISaver.WriteValue

            If Not _firstColumn Then
                _writer(_tableIndex).Write(_delimiter)
            End If

            If TypeOf value Is Decimal Then
                Dim d As Decimal = CType(value, Decimal)
                If d = 0 Then
                    _writer(_tableIndex).Write("0")
                Else
                    ' Zero is special-cased so it prints as 0; other values keep at most two
                    ' fractional digits in the local culture, so 3.456 becomes 3.46.
                    Dim s As String = d.ToString( _
                             "#0.##", Culture.Settings.LocalCulture)

                    ' Numbers are quoted only when the formatted text contains the delimiter, as
                    ' 1,5 would under a comma delimiter.
                    If _escaping AndAlso s.IndexOf(_delimiter) >= 0 Then
                        s = """" & s & """"
                    End If

                    _writer(_tableIndex).Write(s)
                End If
            ElseIf TypeOf value Is Double Then
                Dim d As Double = CType(value, Double)
                If d = 0 Then
                    _writer(_tableIndex).Write("0")
                Else
                    Dim s As String = d.ToString( _
                            "#0.#####0", Culture.Settings.LocalCulture)

                    If _escaping AndAlso s.IndexOf(_delimiter) >= 0 Then
                        s = """" & s & """"
                    End If

                    _writer(_tableIndex).Write(s)
                End If

            ElseIf TypeOf value Is String Then
                Dim s As String = value.ToString

                If _escaping AndAlso (s.IndexOf(_delimiter) >= 0 OrElse s.IndexOf(""""c) >= 0 _
                        OrElse s.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) >= 0) Then
                    ' CSV-style quoting doubles inner quotes, so He said "hi" is written as "He
                    ' said ""hi""" .
                    s = """" & s.Replace("""", """""") & """"
                End If
                _writer(_tableIndex).Write(s)
            Else
                _writer(_tableIndex).Write(value)
            End If

            _firstColumn = False

        End Sub

        Public Property Delimiter() As String
            Get
                Return _delimiter
            End Get
            Set(ByVal Value As String)
                _delimiter = Value
            End Set
        End Property

        ''' <summary>
        ''' Does nothing; columns follow only the order of the WriteValue calls.
        ''' </summary>
        Public Sub AddField( _
               ByVal tableName As String, ByVal fieldName As String, _
                ByVal size As Integer) _
                Implements ISaver.AddField
        End Sub

        Public Sub AddTable(ByVal tableName As String) _
               Implements ISaver.AddTable
            Dim index As Integer = _
                   Array.IndexOf(Of String)(_tables, tableName)
            ' A new name takes the first empty slot. When every slot is used the name is not
            ' stored, and OpenTable then falls back to slot 0.
            If index = -1 Then
                Dim count As Integer = _tables.Length - 1
                For index = 0 To count
                    If _tables(index) = Nothing Then
                        _tables(index) = tableName
                        Exit For
                    End If
                Next
            End If
            ' The table becomes current, and the index file gets a line of the form name: path,
            ' written again each time the same table is added.
            OpenTable(tableName)
            _writer(0).Write(tableName)
            _writer(0).Write(": ")
            _writer(0).WriteLine(TableFileName(tableName))
        End Sub
    End Class
End Namespace
