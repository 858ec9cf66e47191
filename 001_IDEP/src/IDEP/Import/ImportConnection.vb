Imports System.Data.OleDb
Imports System.IO

Namespace IDEP.Import

    ''' <summary>
    ''' Opens a source to import from: a database (Access; also the archive files), an Excel
    ''' workbook or a text file. Tables are database tables or Excel sheets, the sheets named as
    ''' OLE DB names them ("Sheet1$", "'My Sheet$'"). With hasHeader the first row of a sheet is
    ''' taken as a header and left out of the data; text files are always read from their first line.
    ''' </summary>
    Public Class ImportConnection
        Implements IDisposable

        Private ReadOnly _fileName As String
        Private ReadOnly _fileType As FileSystem.FileType
        Private ReadOnly _hasHeader As Boolean
        Private _opened As Boolean
        Private _connection As OleDbConnection
        Private _sheets As List(Of DataTable)

        ''' <summary>
        ''' A database file, such as an archive.
        ''' </summary>
        Public Sub New(ByVal fileName As String)
            Me.New(fileName, FileSystem.FileType.Access, False)
        End Sub

        Public Sub New(ByVal fileName As String, ByVal fileType As FileSystem.FileType, ByVal hasHeader As Boolean)
            _fileName = fileName
            _fileType = fileType
            _hasHeader = hasHeader
        End Sub

        ''' <summary>
        ''' The database connection, for Access sources; Nothing for the others.
        ''' </summary>
        Public ReadOnly Property Connection() As IDbConnection
            Get
                Return _connection
            End Get
        End Property

        ''' <summary>
        ''' The tables of a database or the sheets of a workbook. Opens the source when needed;
        ''' Nothing when it cannot be opened.
        ''' </summary>
        Public ReadOnly Property TableNames() As ArrayList
            Get
                If Not _opened AndAlso Not Open() Then Return Nothing
                Dim names As New ArrayList()
                Select Case _fileType
                    Case FileSystem.FileType.Access
                        Dim schema As DataTable = _connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                        For Each row As DataRow In schema.Rows
                            names.Add(row("TABLE_NAME").ToString())
                        Next
                    Case FileSystem.FileType.Excel
                        For Each sheet As DataTable In _sheets
                            names.Add(SheetName(sheet.TableName))
                        Next
                End Select
                Return names
            End Get
        End Property

        ''' <summary>
        ''' Opens the source. False, after logging, when it cannot be read or its type is not one
        ''' of Access, Excel and Text.
        ''' </summary>
        Public Function Open() As Boolean
            If _opened Then Return True
            Try
                Select Case _fileType
                    Case FileSystem.FileType.Access
                        _connection = New OleDbConnection(Global.Strings.Utility.ConstructConnectString(_fileName, True))
                        _connection.Open()
                    Case FileSystem.FileType.Excel
                        _sheets = ReadWorkbook(_fileName)
                    Case FileSystem.FileType.Text
                        If Not File.Exists(_fileName) Then
                            EH.Handler.Log(Nothing, "File does not exist", _fileName)
                            Return False
                        End If
                    Case Else
                        EH.Handler.Log(Nothing, "File type cannot be imported", _fileType, _fileName)
                        Return False
                End Select
                _opened = True
                Return True
            Catch ex As Exception
                EH.Handler.Log(ex, _fileName)
                If EH.Handler.IsCritical(ex) Then Throw
                Close()
                Return False
            End Try
        End Function

        Public Function GetImportDataTable(ByVal table As String, ByRef rows As Integer) As IDataReader
            Return GetImportDataTable(table, rows, 0)
        End Function

        ''' <summary>
        ''' A reader over the records of table (ignored for text files). rows receives the number
        ''' of records, and for a text file the number of characters, which TextReader's
        ''' CharactersReadIn counts towards. maxRows above 0 limits the records read. Nothing when
        ''' the table does not exist.
        ''' </summary>
        Public Function GetImportDataTable(ByVal table As String, ByRef rows As Integer, ByVal maxRows As Integer) As IDataReader
            rows = 0
            If Not _opened AndAlso Not Open() Then Return Nothing
            Select Case _fileType
                Case FileSystem.FileType.Access
                    If Not TableNames.Contains(table) Then Return Nothing
                    Using count As New OleDbCommand("SELECT COUNT(*) FROM [" & table & "]", _connection)
                        rows = Convert.ToInt32(count.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
                    End Using
                    Dim sql As String = "SELECT * FROM [" & table & "]"
                    If maxRows > 0 Then
                        rows = Math.Min(rows, maxRows)
                        sql = "SELECT TOP " & maxRows.ToString(Globalization.CultureInfo.InvariantCulture) & " * FROM [" & table & "]"
                    End If
                    Dim command As New OleDbCommand(sql, _connection)
                    Return command.ExecuteReader()
                Case FileSystem.FileType.Excel
                    Dim sheet As DataTable = FindSheet(table)
                    If sheet Is Nothing Then Return Nothing
                    Dim data As DataTable = sheet.Clone()
                    Dim first As Integer = If(_hasHeader, 1, 0)
                    For i As Integer = first To sheet.Rows.Count - 1
                        If maxRows > 0 AndAlso data.Rows.Count >= maxRows Then Exit For
                        data.ImportRow(sheet.Rows(i))
                    Next
                    rows = data.Rows.Count
                    Return data.CreateDataReader()
                Case FileSystem.FileType.Text
                    Using reader As New StreamReader(_fileName, System.Text.Encoding.Default, True)
                        rows = reader.ReadToEnd().Length
                    End Using
                    Return New Jalvedor.Database.TextReader(_fileName, maxRows)
            End Select
            Return Nothing
        End Function

        Public Sub Close()
            If _connection IsNot Nothing Then
                _connection.Close()
                _connection.Dispose()
                _connection = Nothing
            End If
            _sheets = Nothing
            _opened = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Every sheet of the workbook as a table of object columns, named after the sheet.
        ''' </summary>
        Private Shared Function ReadWorkbook(ByVal fileName As String) As List(Of DataTable)
            Dim sheets As New List(Of DataTable)
            Using stream As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
                    Do
                        Dim sheet As New DataTable(reader.Name)
                        sheet.Locale = Globalization.CultureInfo.InvariantCulture
                        Do While reader.Read()
                            Do While sheet.Columns.Count < reader.FieldCount
                                sheet.Columns.Add("F" & (sheet.Columns.Count + 1).ToString(Globalization.CultureInfo.InvariantCulture), GetType(Object))
                            Loop
                            Dim values(sheet.Columns.Count - 1) As Object
                            For i As Integer = 0 To reader.FieldCount - 1
                                values(i) = reader.GetValue(i)
                            Next
                            For i As Integer = 0 To values.Length - 1
                                If values(i) Is Nothing Then values(i) = DBNull.Value
                            Next
                            sheet.Rows.Add(values)
                        Loop
                        sheets.Add(sheet)
                    Loop While reader.NextResult()
                End Using
            End Using
            Return sheets
        End Function

        ''' <summary>
        ''' The OLE DB name of a sheet: "Sheet1" gives "Sheet1$", "My.Sheet" gives "'My#Sheet$'".
        ''' </summary>
        Private Shared Function SheetName(ByVal sheet As String) As String
            Dim name As String = sheet.Replace(".", "#") & "$"
            For Each c As Char In sheet
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
                    Return "'" & name.Replace("'", "''") & "'"
                End If
            Next
            Return name
        End Function

        ''' <summary>
        ''' The sheet named by table, given as OLE DB names it or as shown to the user ("Sheet1").
        ''' </summary>
        Private Function FindSheet(ByVal table As String) As DataTable
            If table Is Nothing Then Return Nothing
            Dim name As String = table
            If name.Length > 1 AndAlso name.StartsWith("'", StringComparison.Ordinal) AndAlso name.EndsWith("'", StringComparison.Ordinal) Then
                name = name.Substring(1, name.Length - 2).Replace("''", "'")
            End If
            If name.EndsWith("$", StringComparison.Ordinal) Then
                name = name.Substring(0, name.Length - 1).Replace("#", ".")
            End If
            For Each sheet As DataTable In _sheets
                If String.Equals(sheet.TableName, name, StringComparison.OrdinalIgnoreCase) Then Return sheet
            Next
            Return Nothing
        End Function

    End Class

End Namespace
