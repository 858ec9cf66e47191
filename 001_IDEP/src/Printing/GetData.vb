Imports System.Drawing.Printing

Namespace Printing

    Public Delegate Function GetData(ByVal document As MyPrintDocument, ByVal recordIndex As Integer) As Boolean
    'Aiding function that will be invoked to load a next page

End Namespace
