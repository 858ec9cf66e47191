Imports System.Windows.Forms

Namespace Printing

  ''' <summary>
  ''' Prints a file written by Database.XmlSaver: records named headerRecordName fill the page
  ''' header (their values by position in headerFields), records named dataRecordName give one
  ''' row each, in the columns added with AddDataField.
  ''' </summary>
  Public Class XmlPrinter : Inherits MyPrinter

#Region "Constructors"

    Public Sub New(contextName As String, headerRecordName As String, dataRecordName As String, headerFields As ArrayList, recordCount As Integer, parent As IWin32Window)
      MyBase.New(New XmlPrintDocument(contextName, headerRecordName, dataRecordName, headerFields, recordCount), parent)
    End Sub

#End Region

#Region "Public"

    Public Overloads Function Print(info As String, fileName As String) As Boolean
      If CanPrint = False Then Return False
      DirectCast(Document, XmlPrintDocument).FileName = fileName
      Return Print(info)
    End Function

#End Region

  End Class

End Namespace
