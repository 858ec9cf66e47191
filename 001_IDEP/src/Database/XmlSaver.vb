' Writes records as one indented UTF-8 XML document. The constructor opens the root element, each
' StartRecord/EndRecord pair wraps one record element, and WriteValue adds one child element per
' field. OpenTable and AddTable only rename the record element used by later StartRecord calls, so
' everything goes into the same file. Close, or Dispose, ends the root element and closes the
' file.
Imports EH
Imports System.IO
Imports System.Xml

Namespace Database
    Public Class XmlSaver
        Implements ISaver
        Implements IDisposable

        Private _writer As XmlTextWriter
        Private _recordName As String
        Private _recordCount As Integer

        ''' <summary>
        ''' Default record and root element names, used when the caller passes Nothing.
        ''' </summary>
        Private Const RawData As String = "rawRata"
        Private Const RawDataRoot As String = "rawRataRoot"

        Public Sub New(ByVal fileName As String)
            Me.New(fileName, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal fileName As String, _
              ByVal rootNode As String, ByVal recordName As String, _
               ByVal namespaces As String())
            Try
                If rootNode Is Nothing Then rootNode = RawDataRoot
                If recordName Is Nothing Then recordName = RawData
                _recordName = recordName
                ' The output is fileName with an .xml extension, truncated if present; the
                ' document is declared standalone, and the root element stays open until Close
                ' ends it.
                Dim outstream As Stream = New FileStream( _
                     Path.ChangeExtension(fileName, ".xml"), _
                      FileMode.Create, FileAccess.Write, _
                     FileShare.Read)
                _writer = New XmlTextWriter(outstream, _
                      New System.Text.UTF8Encoding)
                _writer.Formatting = Formatting.Indented

                _writer.WriteStartDocument(True)
                _writer.WriteStartElement(rootNode)
                ' namespaces holds prefix/URI pairs in sequence: for the pair p and ns1 the root
                ' gets xmlns:p="ns1".
                If Not namespaces Is Nothing Then
                    Dim count As Integer = namespaces.Length - 1
                    Dim index As Integer
                    For index = 0 To count Step 2
                        _writer.WriteAttributeString( _
                          "xmlns", namespaces(index), _
                           Nothing, namespaces(index + 1))
                    Next
                End If

            Catch ex As Exception
                ' Errors are reported with the arguments, and construction is aborted with an
                ' EH.AppException only when Handler.IsCritical returns True.
                Handler.Report(ex, fileName, rootNode, recordName)
                If Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, fileName, rootNode, recordName)
                End If
            End Try
        End Sub

        Public Sub New(ByVal fileName As String, _
               ByVal rootNode As String, ByVal recordName As String)
            Me.New(fileName, rootNode, recordName, Nothing)
        End Sub

        ''' <summary>
        ''' Counts each written field element plus each StartRecord and EndRecord, so one record
        ''' with two non-empty fields adds 4.
        ''' </summary>
        Public ReadOnly Property RecordCount() As Integer
            Get
                Return _recordCount
            End Get
        End Property

        Public Sub WriteValue( _
              ByVal fieldName As String, ByVal value As Object) _
             Implements ISaver.WriteValue
            ' Nothing values, and non-numeric values whose text is empty, produce no element, so
            ' such a field is absent rather than empty; numeric zeros always appear as 0.
            If value Is Nothing Then Exit Sub
            Dim s As String
            If TypeOf value Is Decimal Then
                Dim d As Decimal = CType(value, Decimal)
                If d = 0 Then
                    s = "0"
                Else
                    s = d.ToString("#0.##", Culture.Settings.LocalCulture)
                End If
            ElseIf TypeOf value Is Double Then
                Dim d As Double = CType(value, Double)
                If d = 0 Then
                    s = "0"
                Else
                    s = d.ToString("#0.#####0", Culture.Settings.LocalCulture)
                End If
            Else
                s = value.ToString
                If s.Length = 0 Then Exit Sub
            End If

            _writer.WriteStartElement(fieldName)
            ' WriteString escapes markup characters such as < and &, so s needs no escaping
            ' beforehand.
            _writer.WriteString(s)
            _writer.WriteEndElement()
            _recordCount += 1
        End Sub

        ''' <summary>
        ''' Writes a CDATA section into whatever element is currently open; empty text writes
        ''' nothing, and RecordCount is never changed here.
        ''' </summary>
        Public Sub WriteData(ByVal value As String)
            If value <> String.Empty Then
                _writer.WriteCData(value)
            End If
        End Sub

        Public Sub StartRecord() Implements ISaver.StartRecord
            _writer.WriteStartElement(_recordName)
            _recordCount += 1
        End Sub

        Public Sub EndRecord() Implements ISaver.EndRecord
            _writer.WriteEndElement()
            _recordCount += 1
        End Sub

        Public Sub OpenTable( _
                ByVal tableName As String) Implements ISaver.OpenTable
            ' Only changes the record element name; no new file or element is started.
            _recordName = tableName
        End Sub

        Public Sub Close() Implements ISaver.Close
            ' The guard makes a repeated Close do nothing; the end element closes the root opened
            ' in the constructor.
            If Not _writer Is Nothing Then
                _writer.WriteEndElement()
                _writer.Close()
                _writer = Nothing
            End If

        End Sub

        Public Sub AddField( _
               ByVal tableName As String, ByVal fieldName As String, _
                ByVal size As Integer) Implements ISaver.AddField
        End Sub

        Public Sub AddTable( _
               ByVal tableName As String) Implements ISaver.AddTable
            _recordName = tableName
        End Sub

#Region "IDisposable Support"
        ''' <summary>
        ''' Dispose(True) routes to Close, so a Using block finishes the document.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose( _
              ByVal disposing As Boolean)
            If disposing Then
                Close()
            End If
        End Sub
        Public Overloads Sub Dispose() _
                 Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Namespace
