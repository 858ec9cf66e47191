Imports System.IO
Imports System.Text

Namespace Jalvedor.Database
''' <summary>
''' Reads a text file one line per record. With a Delimiter each line is split into string fields
''' (a field may be put between double quotes, where "" stands for one quote); with an empty
''' Delimiter the whole line is the only field, for fixed-position files. Set Delimiter before the
''' first Read. CharactersReadIn counts every character consumed so far, line ends included.
''' </summary>
Public Class TextReader
    Implements IDataReader

#Region "Private fields"
    Private _reader As StreamReader
    ''' <summary>
    ''' An empty value makes Read skip Split and keep the whole line as one field. Split never sees
    ''' a zero-length delimiter, which would match at every position and never move the index
    ''' forward.
    ''' </summary>
    Private _delimiter As String = String.Empty
    ''' <summary>
    ''' Counts UTF-16 characters as StreamReader decodes them, not bytes in the file.
    ''' </summary>
    Private _charactersReadIn As Integer
    ''' <summary>
    ''' Zero or less means no limit; _rowsRead counts the records Read has returned.
    ''' </summary>
    Private _maxRows As Integer
    Private _rowsRead As Integer
    ''' <summary>
    ''' Starts empty so FieldCount is 0 and GetValues clears every slot before the first Read.
    ''' </summary>
    Private _fields As String() = New String() {}
#End Region

#Region "Constructor"
    ''' <summary>
    ''' maxRows above 0 stops Read after that many records.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal maxRows As Integer)
        ' With detection on, a byte order mark in the file overrides the system code page of
        ' Encoding.Default.
        _reader = New StreamReader(fileName, Encoding.Default, True)
        _maxRows = maxRows
    End Sub
#End Region

#Region "Public properties"
    Public Property Delimiter() As String
        Get
            Return _delimiter
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as empty, so Read can take _delimiter.Length without a null check,
            ' and Nothing selects whole-line mode.
            If value Is Nothing Then value = String.Empty
            _delimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Example: for "ab" CR LF "cd", this is 4 after the first Read and 6 after the second.
    ''' </summary>
    Public ReadOnly Property CharactersReadIn() As Integer
        Get
            Return _charactersReadIn
        End Get
    End Property

    ''' <summary>
    ''' The number of fields of the current record; 0 before the first Read.
    ''' </summary>
    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
        Get
            Return _fields.Length
        End Get
    End Property

    Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
        Get
            Return _reader Is Nothing
        End Get
    End Property

    Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
        Get
            ' -1 tells callers that reading changed no rows.
            Return -1
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
        Get
            Return GetValue(i)
        End Get
    End Property

    ''' <summary>
    ''' Goes through GetOrdinal, so "f2" finds field 1 of the current line.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Moves to the next line. False at the end of the file or after maxRows records.
    ''' </summary>
    Public Function Read() As Boolean Implements IDataReader.Read
        If _reader Is Nothing Then Return False
        ' With maxRows 3, the fourth call returns False before reading, so no further characters
        ' are counted.
        If _maxRows > 0 AndAlso _rowsRead >= _maxRows Then Return False
        Dim line As String = ReadLine()
        ' An empty line gives an empty string, not Nothing, so it still counts as a record with
        ' one empty field.
        If line Is Nothing Then Return False
        _rowsRead += 1
        If _delimiter.Length = 0 Then
            _fields = New String() {line}
        Else
            _fields = Split(line)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies as many fields as fit into values and returns how many were copied. The slots
    ''' after them are cleared: lines differ in length, and the import reuses one array.
    ''' </summary>
    Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
        ' Example: values of length 5 and 3 fields copies 3, clears slots 3 and 4, and returns 3.
        ' A shorter array silently drops the extra fields.
        Dim count As Integer = Math.Min(values.Length, _fields.Length)
        For i As Integer = 0 To count - 1
            values(i) = _fields(i)
        Next
        For i As Integer = count To values.Length - 1
            values(i) = Nothing
        Next
        Return count
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
        Return _fields(i)
    End Function

    Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
        Return _fields(i)
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
        ' ReadLine and Split only produce non-null strings, so this is False for every index in
        ' range.
        Return _fields(i) Is Nothing
    End Function

    ''' <summary>
    ''' Fields are named F1, F2, ... after their position.
    ''' </summary>
    Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
        ' Does not check i against FieldCount; any position gets a name.
        Return "F" & (i + 1).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
        ' Only names up to the current line's field count resolve: "F4" on a three-field line
        ' throws.
        For i As Integer = 0 To _fields.Length - 1
            If String.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Throw New IndexOutOfRangeException(name)
    End Function

    Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
        Return GetType(String)
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
        Return GetType(String).Name
    End Function

    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
        ' Uses the invariant culture, so only "True" or "False" text converts. The numeric and
        ' date getters below use CurrentCulture, so separators follow the machine's settings.
        Return Convert.ToBoolean(_fields(i), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
        Return Convert.ToByte(_fields(i), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
        Throw New NotSupportedException("TextReader.GetBytes")
    End Function

    Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
        ' An empty field has no first character and throws.
        Return _fields(i)(0)
    End Function

    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
        ' Example: field "hello", offset 2, length 10 gives Min(10, 3) = 3 and copies "llo". An
        ' offset past the end gives a negative count, which CopyTo rejects.
        Dim count As Integer = Math.Min(length, _fields(i).Length - CInt(fieldoffset))
        _fields(i).CopyTo(CInt(fieldoffset), buffer, bufferoffset, count)
        Return count
    End Function

    Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
        Throw New NotSupportedException("TextReader.GetData")
    End Function

    Public Function GetDateTime(ByVal i As Integer) As DateTime Implements IDataRecord.GetDateTime
        Return Convert.ToDateTime(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
        Return Convert.ToDecimal(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
        Return Convert.ToDouble(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
        Return Convert.ToSingle(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
        ' Accepts only the string forms the Guid constructor parses; other text throws.
        Return New Guid(_fields(i))
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
        Return Convert.ToInt16(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
        Return Convert.ToInt32(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
        Return Convert.ToInt64(_fields(i), Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
        Return Nothing
    End Function

    Public Function NextResult() As Boolean Implements IDataReader.NextResult
        Return False
    End Function

    Public Sub Close() Implements IDataReader.Close
        If _reader IsNot Nothing Then
            ' Once _reader is Nothing, IsClosed is True and Read returns False, so calling Close
            ' twice is harmless.
            _reader.Dispose()
            _reader = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Reads up to a line end (CR, LF or CR LF) and counts the characters taken, line end included.
    ''' Nothing at the end of the file.
    ''' </summary>
    Private Function ReadLine() As String
        Dim line As New StringBuilder()
        ' Reads character by character because line ends must be counted into CharactersReadIn and
        ' may be CR, LF or CR LF.
        Dim c As Integer = _reader.Read()
        ' Returning Nothing only when the first read hits the end means a file ending in a line
        ' end yields no extra empty record.
        If c = -1 Then Return Nothing
        Do While c <> -1
            _charactersReadIn += 1
            If c = 10 Then Exit Do
            If c = 13 Then
                ' A CR followed by LF is one line end worth two characters: "a" CR LF gives "a"
                ' and adds 3 to the count.
                If _reader.Peek() = 10 Then
                    _reader.Read()
                    _charactersReadIn += 1
                End If
                Exit Do
            End If
            ' Each UTF-16 unit is appended as read, so surrogate pairs pass through as their two
            ' halves.
            line.Append(ChrW(c))
            c = _reader.Read()
        Loop
        Return line.ToString()
    End Function

    ''' <summary>
    ''' Splits a line at each Delimiter outside double quotes. Quotes around a field are removed.
    ''' </summary>
    Private Function Split(ByVal line As String) As String()
        Dim fields As New List(Of String)
        Dim field As New StringBuilder()
        Dim quoted As Boolean = False
        Dim i As Integer = 0
        Do While i < line.Length
            Dim c As Char = line(i)
            If quoted Then
                If c = """"c Then
                    ' Inside quotes, two quotes stand for one: the field "a""b" becomes a"b.
                    If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        field.Append(""""c)
                        i += 1
                    Else
                        ' After the closing quote, characters up to the next delimiter are
                        ' appended as plain text: "ab"c becomes abc.
                        quoted = False
                    End If
                Else
                    field.Append(c)
                End If
                i += 1
            ElseIf c = """"c AndAlso field.Length = 0 Then
                quoted = True
                i += 1
            ElseIf String.CompareOrdinal(line, i, _delimiter, 0, _delimiter.Length) = 0 Then
                fields.Add(field.ToString())
                field.Length = 0
                i += _delimiter.Length
            Else
                field.Append(c)
                i += 1
            End If
        Loop
        ' The last field is always added, so "a,b," gives three fields with the last one empty.
        fields.Add(field.ToString())
        Return fields.ToArray()
    End Function
#End Region

End Class
End Namespace
