Imports System.Collections.Specialized
Imports System.IO
Imports System.Xml

Namespace Jalvedor.Xml

    ''' <summary>
    ''' Streaming reader of the program's compact XML files. Each table is registered by its
    ''' element name with the field names it holds; every element of a registered name, at any
    ''' depth, is a record. Its fields are its attributes and the text of its child elements (as
    ''' DataSet.WriteXml writes them), matched to the field names ignoring case. A field the record
    ''' lacks is Nothing. Read hands every record to the table's StoreProcedure; Open and
    ''' ReadRecord go through the records one by one. Files written through CryptoIO (not starting
    ''' with XML text) are read through CryptoIO.
    ''' </summary>
    Public Class XmlProcessor
        Implements IDisposable

        Private Class TableDefinition
            Public Store As StoreProcedure
            Public Fields As New List(Of String)
        End Class

        Private ReadOnly _tables As Dictionary(Of String, TableDefinition)
        Private ReadOnly _document As New XmlDocument
        Private _stream As FileStream
        Private _crypto As Encryption.CryptoIO
        Private _reader As XmlReader
        Private _recordName As String
        Private _values() As String = New String() {}
        Private _recordCount As Integer
        Private _numberOfLines As Integer
        Private _interrupted As Boolean

        ''' <summary>
        ''' Raised after each record, with its table name.
        ''' </summary>
        Public Event Progress(ByVal sender As Object, ByVal e As Jalvedor.Xml.EventArgs)

        ''' <param name="numberOfTables">The expected number of tables (a capacity, not a limit).</param>
        Public Sub New(ByVal numberOfTables As Integer)
            _tables = New Dictionary(Of String, TableDefinition)(Math.Max(numberOfTables, 1))
        End Sub

#Region " Properties "

        ''' <summary>
        ''' The expected number of records, for Percentage. When 0 the position in the file is used.
        ''' </summary>
        Public Property NumberOfLines() As Integer
            Get
                Return _numberOfLines
            End Get
            Set(ByVal value As Integer)
                _numberOfLines = value
            End Set
        End Property

        Public ReadOnly Property Percentage() As Integer
            Get
                If _numberOfLines > 0 Then Return Math.Min(100, CInt(_recordCount * 100L \ _numberOfLines))
                If _stream Is Nothing OrElse Not _stream.CanSeek OrElse _stream.Length = 0 Then Return 0
                Return CInt(_stream.Position * 100L \ _stream.Length)
            End Get
        End Property

        ''' <summary>
        ''' True once reading stopped on an error in the file; setting it (from a Progress handler)
        ''' stops Read.
        ''' </summary>
        Public Property Interrupted() As Boolean
            Get
                Return _interrupted
            End Get
            Set(ByVal value As Boolean)
                _interrupted = value
            End Set
        End Property

        ''' <summary>
        ''' The table name of the record ReadRecord read last.
        ''' </summary>
        Public ReadOnly Property RecordName() As String
            Get
                Return _recordName
            End Get
        End Property

        ''' <summary>
        ''' The number of fields of the current record (those of its table).
        ''' </summary>
        Public ReadOnly Property RecordLength() As Integer
            Get
                Return _values.Length
            End Get
        End Property

        ''' <summary>
        ''' The value of field i of the current record, in the order the table lists them; an
        ''' empty string for a missing field.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal i As Integer) As String
            Get
                If _values(i) Is Nothing Then Return String.Empty
                Return _values(i)
            End Get
        End Property

#End Region

#Region " Tables "

        Public Sub AddTable(ByVal tableName As String, ByVal store As StoreProcedure, ByVal ParamArray fields() As String)
            Dim table As New TableDefinition
            table.Store = store
            table.Fields.AddRange(fields)
            _tables(tableName) = table
        End Sub

        ''' <summary>
        ''' A table read record-wise only (no StoreProcedure).
        ''' </summary>
        Public Sub AddTable(ByVal tableName As String, ByVal fields As IList)
            Dim table As New TableDefinition
            For Each field As Object In fields
                table.Fields.Add(field.ToString())
            Next
            _tables(tableName) = table
        End Sub

#End Region

#Region " Reading "

        ''' <summary>
        ''' Reads the whole file, handing every record to its table's StoreProcedure. False when the
        ''' file is missing or not readable XML, or reading was interrupted. An exception thrown by a
        ''' StoreProcedure passes to the caller.
        ''' </summary>
        Public Function Read(ByVal fileName As String) As Boolean
            If Not Open(fileName) Then Return False
            Try
                While ReadRecord()
                    Dim table As TableDefinition = _tables(_recordName)
                    If table.Store IsNot Nothing Then
                        Dim strings As New StringDictionary
                        For i As Integer = 0 To _values.Length - 1
                            If _values(i) IsNot Nothing Then strings(table.Fields(i)) = _values(i)
                        Next
                        table.Store.Invoke(_recordName, strings)
                    End If
                End While
                Return Not _interrupted
            Finally
                Close()
            End Try
        End Function

        ''' <summary>
        ''' Opens the file for ReadRecord. False when it is missing or cannot be opened.
        ''' </summary>
        Public Function Open(ByVal fileName As String) As Boolean
            Close()
            _interrupted = False
            _recordCount = 0
            _recordName = Nothing
            _values = New String() {}
            If fileName Is Nothing OrElse Not File.Exists(fileName) Then Return False
            Try
                _stream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim input As Stream = _stream
                Dim first As Integer = _stream.ReadByte()
                _stream.Seek(0, SeekOrigin.Begin)
                ' XML text starts with "<", white space or a byte order mark; anything else was
                ' written through CryptoIO.
                If first <> -1 AndAlso Array.IndexOf(New Integer() {&H3C, &H9, &HA, &HD, &H20, &HEF, &HFE, &HFF}, first) < 0 Then
                    _crypto = New Encryption.CryptoIO
                    input = _crypto.Reader(_stream)
                End If
                Dim settings As New XmlReaderSettings
                settings.IgnoreComments = True
                settings.IgnoreWhitespace = True
                settings.IgnoreProcessingInstructions = True
                settings.DtdProcessing = DtdProcessing.Ignore
                _reader = XmlReader.Create(input, settings)
                Return True
            Catch ex As Exception
                EH.Handler.Log(ex, fileName)
                If EH.Handler.IsCritical(ex) Then Throw
                Close()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Moves to the next record of a registered table. False at the end of the file, or when
        ''' the file turns out not to be well-formed (Interrupted is then True).
        ''' </summary>
        Public Function ReadRecord() As Boolean
            If _reader Is Nothing OrElse _interrupted Then Return False
            Try
                Do
                    If _reader.NodeType = XmlNodeType.Element AndAlso _tables.ContainsKey(_reader.LocalName) Then
                        _recordName = _reader.LocalName
                        ' ReadNode takes the whole record and leaves the reader on the node after it.
                        StoreFields(_tables(_recordName), _document.ReadNode(_reader))
                        _recordCount += 1
                        RaiseEvent Progress(Me, New Jalvedor.Xml.EventArgs(_recordName))
                        Return True
                    End If
                    If Not _reader.Read() Then Return False
                Loop
            Catch ex As XmlException
                EH.Handler.Log(ex, _recordName)
                _interrupted = True
                Return False
            End Try
        End Function

        Private Sub StoreFields(ByVal table As TableDefinition, ByVal record As XmlNode)
            _values = New String(table.Fields.Count - 1) {}
            For Each attribute As XmlAttribute In record.Attributes
                SetField(table, attribute.LocalName, attribute.Value)
            Next
            For Each child As XmlNode In record.ChildNodes
                If child.NodeType = XmlNodeType.Element Then SetField(table, child.LocalName, child.InnerText)
            Next
        End Sub

        Private Sub SetField(ByVal table As TableDefinition, ByVal name As String, ByVal value As String)
            Dim index As Integer = table.Fields.FindIndex(Function(f) String.Equals(f, name, StringComparison.OrdinalIgnoreCase))
            If index >= 0 Then _values(index) = value
        End Sub

        Public Sub Close()
            If _reader IsNot Nothing Then
                _reader.Close()
                _reader = Nothing
            End If
            If _stream IsNot Nothing Then
                _stream.Close()
                _stream = Nothing
            End If
            If _crypto IsNot Nothing Then
                _crypto.Dispose()
                _crypto = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

#End Region

    End Class

End Namespace
