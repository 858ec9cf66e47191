' Holds fixed settings shared by the Inet classes: receive timeout, transfer block size, log
' prefixes, progress step and character set. The private constructor prevents instances.
Namespace Inet

	Public NotInheritable Class Constants

		Private Sub New()
		End Sub

		Public Const ReceiveTimeout As Integer = 15000 '15 seconds (Doubled for satellite connections)

		Public Const BlockSize As Integer = 512

		Public Const ProtocolLogPrefix As String = "P"
		Public Const SmtpLogPrefix As String = "S"
		Public Const MapiLogPrefix As String = "M"

		Public Const ConnectorLogPrefix As String = "C"

		Public Const ProgressStep As Integer = 8

		Public Const CharSet As String = "iso-8859-1"

	End Class

End Namespace
