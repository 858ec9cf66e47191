' Provides a printer with a plain MyPrintDocument for the given context, leaving columns, headers
' and data to callers.
Imports EH.Handler
Imports EH

Imports System.Windows.Forms

Namespace Printing

  Public Class ListPrinter : Inherits MyPrinter

#Region "Constructors"

    Public Sub New(contextName As String, parent As IWin32Window)
      MyBase.New(New MyPrintDocument(contextName), parent)
    End Sub
#End Region

  End Class

End Namespace
