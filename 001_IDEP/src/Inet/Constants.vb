' Shared constants for the Inet classes. FtpClient sizes its transfer buffers from BlockSize and
' uses ProgressStep to space out download progress callbacks.
Imports System
Imports Logging
Imports EH


Namespace Inet
    Public NotInheritable Class Constants
        ''' <summary>
        ''' The private constructor stops instances being made, so the constants are reached through
        ''' the class name.
        ''' </summary>
        Private Sub New()
        End Sub
        Public Const ReceiveTimeout As Integer = 15000
        Public Const BlockSize As Integer = 512
        Public Const ProtocolLogPrefix As String = "P"
        Public Const SmtpLogPrefix As String = "S"
        Public Const MapiLogPrefix As String = "M"
        Public Const ConnectorLogPrefix As String = "C"
        Public Const ProgressStep As Integer = 8
        Public Const CharSet As String = "iso-8859-1"
    End Class
End Namespace
