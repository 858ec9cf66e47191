' Prints text through a TextDocument, fed either by a file name or by an array of lines.
Imports EH.Handler
Imports EH
Imports Gui
Imports System.Windows.Forms

Namespace Printing

  Public Class TextPrinter : Inherits MyPrinter

#Region "Constructors"

    Public Sub New(contextName As String, parent As IWin32Window)
      MyBase.New(New TextDocument(contextName), parent)
    End Sub

#End Region

#Region "Public"

    Public Overloads Function Print(info As String, fileName As String) As Boolean
      If CanPrint = False Then Return False
      ' The name of a file that does not exist leaves no text source, so the document cancels the
      ' job when printing starts.
      DirectCast(Document, TextDocument).FileName = fileName
      Return Print(info)
    End Function

    Public Overloads Function Print(info As String, value As String()) As Boolean
      If CanPrint = False Then Return False
      DirectCast(Document, TextDocument).SetPrintText(value)
      Return Print(info)
    End Function

#End Region

  End Class

End Namespace
