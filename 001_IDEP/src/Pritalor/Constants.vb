' Re-exposes the shared line-break and tab constants from Common.Constants under Pritalor.
Option Explicit On 
Option Strict On

Namespace Pritalor
    Public NotInheritable Class Constants

        Public Const CrLf As String = Common.Constants.CrLf
        Public Const Tab As Char = Common.Constants.Tab

        Private Sub New()
        End Sub

    End Class
End Namespace
