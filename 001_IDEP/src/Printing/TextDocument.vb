' Prints plain text line by line, taken either from a file or from a string array given to
' SetPrintText. OnBeginPrint opens the source for each print pass. OnPrintPage pulls lines through
' GetLine until PrintLine signals a page break. OnEndPrint closes the file, so the next pass, such
' as printing after previewing, starts again at the top.
Imports EH.Handler
Imports EH

Imports System.IO
Imports System.Drawing.Printing

Namespace Printing
  Public Class TextDocument : Inherits MyPrintDocument

#Region "Constructors"

    Public Sub New(contextName As String)
      MyBase.New(contextName)
    End Sub

#End Region

#Region "Disposal"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then
          If _reader IsNot Nothing
            _reader.Close
            _reader = Nothing
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

#End Region

#Region "Properties"

#Region "File name"

    Public Property FileName() As String
      Get
        Return _fileName
      End Get
      Set(value As String)
        _fileName = value
        ' File mode is decided when the name is set: the name of a file that does not exist at
        ' that moment selects the string array, even if the file appears later.
        _fileMode = _fileName IsNot Nothing AndAlso File.Exists(_fileName)
      End Set
    End Property

    ' Private
    Private _fileName As String

#End Region

#Region "Text Values"

#End Region

#End Region

#Region "Methods"

    Public Sub SetPrintText(value As String())
      _values = value
    End Sub

#End Region

#Region "Overrides"

    Protected Overloads Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
      Try
        If _fileMode Then
          ' The file is opened read-only while other processes may still write to it, and it is
          ' decoded with the default encoding.
          Dim stream As New FileStream(_fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
          _reader = New StreamReader(stream, Text.Encoding.Default)
        Else
          _index = 0
          If _values Is Nothing OrElse _values.Length = 0 Then
            ' An empty or missing array cancels the job before any page is printed.
            e.Cancel = True
          End If
        End If
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
        e.Cancel = True
      End Try
      MyBase.OnBeginPrint(e)
    End Sub

    Protected Overloads Overrides Sub OnEndPrint(ByVal e As PrintEventArgs)
      Try

      Finally
        If _reader IsNot Nothing
          _reader.Close
          _reader = Nothing
        End If
      End Try
      MyBase.OnEndPrint(e)
    End Sub

    Private Function GetLine() As String
      Dim line As String = Nothing
      ' Returns Nothing at the end of either source, which ends the page loop.
      If _fileMode
        line = _reader.ReadLine()
      Else
        If _index < _values.Length Then
          line = _values(_index)
          _index += 1
        End If
      End If
      Return line
    End Function

    Protected Overrides Sub OnPrintPage(e As System.Drawing.Printing.PrintPageEventArgs)
      MyBase.OnPrintPage(e)
      ' The line that triggered the previous page break is printed first on the new page; on the
      ' first page it is Nothing.
      PrintLine(_lineAtPageBreak)
      _lineAtPageBreak = Nothing
      Dim line As String = GetLine()
      While line IsNot Nothing
        ' A True result is treated as a page break: the line is kept for the next page and
        ' printing continues there.
        If PrintLine(line)
          _lineAtPageBreak = line
          e.HasMorePages = True
          Return
        End If
        line = GetLine()
      End While
      e.HasMorePages = False
    End Sub

#End Region

#Region "Private"

    Private _values As String()
    Private _fileMode As Boolean
    Private _index As Integer
    Private _lineAtPageBreak As String
    Private _reader As StreamReader

#End Region

  End Class
End Namespace
