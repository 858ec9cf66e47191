' Prints a capture of a form through a SnapshotDocument, titled with the form's caption.
Imports EH.Handler
Imports EH

Imports Gui

Imports System.Windows.Forms

Namespace Printing

  Public Class SnapshotPrinter : Inherits MyPrinter

#Region "Constructors"

    Public Sub New(parent As IWin32Window)
      MyBase.New(New SnapshotDocument, parent)
    End Sub

#End Region

#Region "Public"

    Public Overloads Function Print(theForm As Form) As Boolean
      If CanPrint = False Then Return False
      If theForm Is Nothing Then Return False
      If Document.Broken Then Return False
      ' The capture is taken before the preview dialog opens, so the dialog never appears in the
      ' snapshot.
      DirectCast(Document, SnapshotDocument).Dump = SnapshotDocument.DumpControl(theForm)
      Return Print(theForm.Text)
    End Function

#End Region

  End Class

End Namespace
