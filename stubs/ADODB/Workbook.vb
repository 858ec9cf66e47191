' Stand-in for the ADODB interop assembly (ADO): the Excel side of a Jet connection
' ("Extended Properties=Excel 8.0"), which Jet can't give here. The connection works on an
' in-memory SQLite database (tables made through ADOX, rows through Recordsets) and, when it
' closes, writes each table as a sheet of the .xls workbook with NPOI: a first row of column
' names, then the rows (numbers, dates, Yes/No and text as such).
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports Mono.Data.Sqlite
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace ADODB

    Friend NotInheritable Class Workbook

        Private Sub New()
        End Sub

        Public Shared Function Open() As SqliteConnection
            Dim connection As New SqliteConnection("Data Source=:memory:;Version=3")
            connection.Open()
            Return connection
        End Function

        Public Shared Sub Save(ByVal sqlite As SqliteConnection, ByVal file As String)
            Dim book As New HSSFWorkbook()
            Dim dateStyle As ICellStyle = book.CreateCellStyle()
            dateStyle.DataFormat = book.CreateDataFormat().GetFormat("yyyy-mm-dd hh:mm:ss")
            Dim tables As New List(Of String)
            Using command As SqliteCommand = sqlite.CreateCommand()
                command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY rowid"
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        tables.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            For Each table As String In tables
                Dim sheet As ISheet = book.CreateSheet(table)
                Using command As SqliteCommand = sqlite.CreateCommand()
                    command.CommandText = "SELECT * FROM [" & table & "]"
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Dim header As IRow = sheet.CreateRow(0)
                        For i As Integer = 0 To reader.FieldCount - 1
                            header.CreateCell(i).SetCellValue(reader.GetName(i))
                        Next
                        Dim rowNumber As Integer = 1
                        While reader.Read()
                            Dim row As IRow = sheet.CreateRow(rowNumber)
                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim value As Object = reader.GetValue(i)
                                If value Is DBNull.Value Then Continue For
                                Dim cell As ICell = row.CreateCell(i)
                                If String.Equals(reader.GetDataTypeName(i), "YESNO", StringComparison.OrdinalIgnoreCase) Then
                                    cell.SetCellValue(Convert.ToInt64(value) <> 0)
                                ElseIf TypeOf value Is DateTime Then
                                    cell.SetCellValue(CDate(value))
                                    cell.CellStyle = dateStyle
                                ElseIf TypeOf value Is String Then
                                    cell.SetCellValue(CStr(value))
                                ElseIf TypeOf value Is Boolean Then
                                    cell.SetCellValue(CBool(value))
                                Else
                                    cell.SetCellValue(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
                                End If
                            Next
                            rowNumber += 1
                        End While
                    End Using
                End Using
            Next
            ' FileMode.Create replaces any existing workbook with one holding only this
            ' connection's tables, where Jet's Excel driver adds sheets to an existing file.
            Using stream As New FileStream(file, FileMode.Create, FileAccess.Write)
                book.Write(stream)
            End Using
            book.Close()
        End Sub

    End Class

End Namespace
