' Prints records read from an XML file by an XmlProcessor, using one record name for header values
' and another for data rows. Prepare registers the header fields and the document's columns as
' table definitions. Each pass then opens the file in OnBeginPrint and closes it in OnEndPrint.
' Rows reach the base document through the GetData delegate GetXmlData, which reads one record per
' call. OnPrintPage cancels the job on a progress callback or an interrupted reader.
Imports EH.Handler
Imports EH
Imports Jalvedor.Xml
Imports System.Drawing.Printing
Imports System.Collections

Namespace Printing
  Public Class XmlPrintDocument : Inherits MyPrintDocument

#Region "Constructors"

    Public Sub New(contextName As String, headerRecordName As String, dataRecordName As String, headerFields As ArrayList, recordCount As Integer)
      MyBase.new(contextName)

      GetData = AddressOf GetXmlData
      _headerRecordName = headerRecordName
      _dataRecordName = dataRecordName
      _headerFields = headerFields
      _dataFields = New ArrayList()
      _processor = New XmlProcessor(2)
      _processor.NumberOfLines = recordCount
    End Sub

#End Region

#Region "Disposal"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing AndAlso _processor IsNot Nothing Then
          _processor.Close()
          _processor = Nothing
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

#End Region

#Region "Properties"

#Region "FileName"

    Public Property FileName As String
      Get
        Return _fileName
      End Get
      Set(value As String)
        _fileName = value
      End Set
    End Property

#End Region

#End Region

    ' Make sure all is prepared to do a print
    Private Function Prepare As Boolean
      ' The flag keeps the tables from being registered twice when the document is printed again
      ' after the preview, and a missing file leaves it False so the next pass retries. Columns
      ' must be added before the first successful call, since they are copied only then.
      If _prepared Then Return True
      ' Make sure the file exists
      If Not IO.File.Exists(_fileName) Then Return False
      ' Load the data field list
      ' Do a flexible copy in case Columns is ArrayList OF string
      For Each column As String In Columns
        _dataFields.Add(column)
      Next
      If _headerRecordName IsNot Nothing AndAlso _headerFields IsNot Nothing
        ' Add a technical header table definition (used only if exists)
        _processor.AddTable(_headerRecordName, _headerFields)
      End If
      If _dataRecordName IsNot Nothing AndAlso _dataFields.Count <> 0
        ' Add a data table definition
        _processor.AddTable(_dataRecordName, _dataFields)
      End If
      _prepared = True
      Return True
    End Function

#Region "Overrides"

    Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
      If Not Prepare() Then
        e.Cancel = True
      ElseIf Not _processor.Open(_fileName) Then
        e.Cancel = True
      End If
      MyBase.OnBeginPrint(e)
    End Sub

    Protected Overrides Sub OnEndPrint(ByVal e As PrintEventArgs)
      ' The next pass opens the file again through OnBeginPrint.
      _processor.Close
      MyBase.OnEndPrint(e)
    End Sub

    ' Read xml lines
    Private Function GetXmlData(document As MyPrintDocument, recordIndex As Integer) As Boolean
      ' The recordIndex is ignored because records come sequentially from the processor.
      If _processor.Interrupted Then Return False
      If _processor.ReadRecord Then
        Select Case _processor.RecordName
          Case _headerRecordName
            ' A header record replaces the previous header values, pairing each value with the
            ' field name at the same position in _headerFields.
            ResetHeader
            For i As Integer = 0 To _processor.RecordLength - 1
              AddHeader(_headerFields(i).ToString, _processor(i))
            Next
          Case _dataRecordName
            For i As Integer = 0 To _processor.RecordLength - 1
              AddData(_processor(i))
            Next
        End Select
        ' Records with any other name add nothing but still return True, so reading goes on.
        Return True
      Else
        ' Last line
        Return False
      End If
    End Function

    Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
      ' A True result from the progress callback cancels the job before the page is drawn.
      If ReportProgress(_processor.Percentage) Then
        e.Cancel = True
        e.HasMorePages = False
      Else
        MyBase.OnPrintPage(e)
        If _processor.Interrupted Then
          e.Cancel = True
          e.HasMorePages = False
        End If
      End If
    End Sub

#End Region

#Region "Private"

    Private _processor As XmlProcessor
    Private _headerFields As ArrayList
    Private _headerRecordName As String
    Private _dataFields As ArrayList
    Private _dataRecordName As String
    Private _fileName As String
    Private _prepared As Boolean

#End Region

  End Class
End Namespace
