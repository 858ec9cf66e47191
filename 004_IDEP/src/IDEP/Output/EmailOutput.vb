' Sends a prepared file as an e-mail attachment and deletes the local file afterwards, whether or
' not the send worked. Output checks that the file exists and creates a logger for this call if
' Logging is on. It then either opens a proxy-aware connection and hands over to SendSmtpMail, or
' goes straight to SendMapiMail, as chosen in the constructor. SendSmtpMail reads provider flags
' from user settings to pick between the System.Net.Mail path, which needs SetTLS to succeed, and
' the Inet SMTP client. Server, credentials and message text are set through properties before
' Output is called. Non-critical failures are reported and turned into False, while critical ones
' are rethrown.
Option Strict On
Option Explicit On 
Option Infer Off

Imports Common
Imports FileSystem
Imports Localisation

Namespace IDEP.Output
	
' @issue 438
' 2018-03-05
#Region "EmailOutput"
	
	''' <summary>
	''' Manage output through SMTP or Outlook
	''' </summary>
	Public Class EmailOutput
		Implements IOutputTarget, IDisposable
		
		Private _aborted As Boolean
		
		''' <summary>
		''' Fixed at construction: True sends through a network connection and SMTP, False through
		''' the MAPI client.
		''' </summary>
		Private _smtp As Boolean
		
		Private _toEmail As String
		Private _fromEmail As String
		Private _displayName As String
		Private _organisation As String
		''' <summary>
		''' Name given to the attachment by the Inet and MAPI clients, and also reported as
		''' FileName; the System.Net.Mail path attaches the file under its own name.
		''' </summary>
		Private _attachment As String
		''' <summary>
		''' When True, Output creates a fresh logger for each call, writing inet.txt beside the
		''' application log.
		''' </summary>
		Private _logging As Boolean
		
		Private _server As String
		Private _port As Integer
		Private _subject As String
		Private _body As String
		Private _userName As String
		Private _password As String
		
		''' <summary>
		''' Local path of the file being sent; set by Output and deleted in its Finally block.
		''' </summary>
		Private _fileToSend As String
		
		''' <summary>
		''' Nothing unless Logging is on and Output is running, so every use is guarded by a null
		''' check.
		''' </summary>
		Private _logger As Inet.Logger
		
		Public Sub New(ByVal smtp As Boolean)
			MyBase.New()
			_smtp = smtp
		End Sub
		
		
		''' <summary>
		''' Releases a logger left behind by an interrupted Output; Output normally disposes its
		''' logger itself.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
			If disposing AndAlso _logger IsNot Nothing Then
				_logger.Dispose()
				_logger = Nothing
			End If
		End Sub
		
		Public Overloads Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
		
		''' <summary>
		''' Returns False and deletes nothing when the file is missing; once the file exists, it is
		''' deleted in every outcome, so callers must pass a file they can lose.
		''' </summary>
		Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output
			
			If Not IO.File.Exists(fileName) Then
				Return False
			End If
			
			If _logging Then
				_logger = New Inet.Logger()
				' The directory comes from the error handler's log file, e.g. C:\app\Log\err.txt
				' gives C:\app\Log\inet.txt.
				_logger.LogFile = IO.Path.Combine(IO.Path.GetDirectoryName(EH.Handler.Instance.LogFile), "inet.txt")
			End If
			
			_fileToSend = fileName
			
			Dim conn As Inet.Connector = Nothing
			
			Try
				If _smtp Then
					' Only the SMTP route opens a Connector with the proxy settings; the MAPI
					' route uses no connector.
					conn = New Inet.Connector(_logger, IDEP.Settings.Preferences.ProxyConfiguration)
					If conn.Connect Then
						Return SendSmtpMail()
					Else
						Return False
					End If
				Else ' Outlook
					Return SendMapiMail()
				End If
			Catch ex As Exception
				If _logger IsNot Nothing Then
					_logger.LogException(ex)
				End If
				EH.Handler.Report(ex)
				
				' Critical exceptions are wrapped and rethrown; the Finally block still
				' disconnects, disposes the logger and deletes the file.
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex)
				End If
				Return False
			Finally
				If conn IsNot Nothing Then
					conn.Disconnect()
					conn = Nothing
				End If
				
				If _logger IsNot Nothing Then
					_logger.Dispose()
					_logger = Nothing
				End If
				
				' Runs after every branch that got past the existence check, including failed
				' sends and thrown exceptions.
				FileSystem.Utility.DeleteFile(_fileToSend)
			End Try
			
		End Function
		
		' @issue 520
		' 2018-07-24
		Private Function SetTLS() As Boolean
			
			' Tries to force TLS 1.2 for the process; if that throws a non-critical exception, the
			' registry check below picks an information message for the user and the method
			' returns False, so no mail is sent.
			Dim supportsTls As Boolean
			
			Try
				' This setting applies to every ServicePointManager connection in the process, not
				' only this send.
				System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
				supportsTls = True
			Catch ex As Exception
				If _logger IsNot Nothing Then
					_logger.LogException(ex)
				End If
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
			
			If supportsTls Then
				Return True
			End If
			
			' Reads SystemDefaultTlsVersions under the .NET 2.0 framework key; only the exact
			' string "1" counts as set, so Nothing or any other value leads to a message.
			Dim value As String = Configuration.RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Microsoft\.NETFramework\v2.0.50727", "SystemDefaultTlsVersions")
			
			If Not "1".Equals( value ) Then
				' If the v4 framework key exists, the TlsUseNet4 message is shown; otherwise
				' TlsRegFixRequired is shown.
				If Configuration.RegistryUtility.KeyExistsInLocalMachine("SOFTWARE\Microsoft\.NETFramework\v4.0.30319") Then
					If _logger IsNot Nothing Then
						_logger.Log("TLS", "TlsUseNet4")
					End If
					EH.Handler.Log(Nothing, New String() {"TLS:" & "TlsUseNet4"})
					Message.ShowInformation("TlsUseNet4")
				Else
					If _logger IsNot Nothing Then
						_logger.Log("TLS", "TlsRegFixRequired")
					End If
					EH.Handler.Log(Nothing, New String() {"TLS:" & "TlsRegFixRequired"})
					Message.ShowInformation("TlsRegFixRequired")
				End If
			End If
			
			' Reached whenever TLS 1.2 could not be set, including when the registry value is "1".
			Return False
			
		End Function
		
		''' <summary>
		''' Sends through System.Net.Mail with SSL on, using UserName as the sender address;
		''' FromEmail, DisplayName and Organisation are not used on this path.
		''' </summary>
		Private Function Sent_OF_OL_GM() As Boolean
			
			' @issue 520
			' 2018-07-23
			If Not SetTLS() Then
				' Returning before the progress bar is shown leaves the UI untouched when TLS
				' could not be set.
				Return False
			End If
			
			Main.ProgressBar.Reset()
			Main.ProgressBar.Show(1, " => " & _toEmail)
			
			Dim smtpClient As Net.Mail.SmtpClient = Nothing
			Dim message As Net.Mail.MailMessage = Nothing
			
			Try
				smtpClient = New Net.Mail.SmtpClient()
				smtpClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
				
				smtpClient.Host = _server
				smtpClient.Port = _port
				
				Dim basicAuthentication As New System.Net.NetworkCredential(_userName, _password)
				
				smtpClient.UseDefaultCredentials = True
				smtpClient.Credentials = basicAuthentication
				smtpClient.EnableSsl = True
				
				message = New Net.Mail.MailMessage(_userName, _toEmail)
				
				If Not String.IsNullOrEmpty(_fileToSend) Then
					Dim att As New Net.Mail.Attachment(_fileToSend)
					message.Attachments.Add(att)
				End If
				
				message.Subject = _subject
				message.Body = _body
				
				smtpClient.Send(message)
				
				Return True
				
			Catch ex As Exception
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return False
			Finally
				' Both objects are disposed in Finally; disposing the message also disposes its
				' attachments, which releases the file so Output can delete it.
				If smtpClient IsNot Nothing Then
					smtpClient.Dispose()
				End If
				If message IsNot Nothing Then
					message.Dispose()
				End If
				Main.ProgressBar.Reset()
			End Try
			
		End Function
		
		''' <summary>
		''' Name of the route last chosen by SendSmtpMail; Nothing until an SMTP send has been
		''' attempted.
		''' </summary>
		Private _mailMethod As String
		
		Public ReadOnly Property MailMethod() As String
			Get
				Return _mailMethod
			End Get
		End Property
		
		''' <summary>
		''' Sends e-mail with the specified data through Office 365, Outlook or Gmail when one of them
		''' is configured, otherwise through straight smtp.
		''' </summary>
		Private Function SendSmtpMail() As Boolean
			
			' @issue 520
			' 2018-07-20
			Dim sentOK As Boolean
			
			Dim smtp As Inet.SmtpClient = Nothing
			
			' Provider flags come from the EdiSettings user settings, and each defaults to False
			' when absent.
			Dim [set] As New Configuration.UserSettings("EdiSettings", True, False)
			
			Dim OFFICE365 As Boolean = [set].GetBoolean("OFFICE365", False)
			Dim OUTLOOK As Boolean = [set].GetBoolean("OUTLOOK", False)
			Dim GMAIL As Boolean = [set].GetBoolean("GMAIL", False)
			
			' When several flags are True, the first in the order OFFICE365, OUTLOOK, GMAIL sets
			' the method name; all three take the same Sent_OF_OL_GM path.
			If OFFICE365 OrElse OUTLOOK OrElse GMAIL Then
				If OFFICE365 Then
					_mailMethod = "OFFICE375"
				ElseIf OUTLOOK Then
					_mailMethod = "OUTLOOK"
				ElseIf GMAIL Then
					_mailMethod = "GMAIL"
				End If
				If _logger IsNot Nothing Then
					_logger.Log("MAIL METHOD", _mailMethod)
				End If
				' The chosen method is written to the application log even when Logging is off.
				EH.Handler.Log(Nothing, New String() {"MAIL METHOD" & " = " & _mailMethod})
				
				Return Sent_OF_OL_GM()
				
			Else
				
				_mailMethod = "SMTP"
				If _logger IsNot Nothing Then
					_logger.Log("MAIL METHOD", _mailMethod)
				End If
				EH.Handler.Log(Nothing, New String() {"MAIL METHOD" & " = " & _mailMethod})
				
				Try
					smtp = New Inet.SmtpClient(_server, _port)
					smtp.Logger = _logger
					' Progress reported by the Inet client drives the main progress bar.
					smtp.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)
					
					Main.ProgressBar.Reset()
					Main.ProgressBar.Show(1, " => " & _toEmail)
					
					' Each step runs only if the one before it succeeded; a failed logon warns the
					' user with the user name and server, while a failure in a later step just
					' leaves sentOK False.
					If smtp.LogOn(_userName, _password) Then
						If smtp.StartMessage(_toEmail, _fromEmail, _displayName, _organisation, _subject, _body) _
							AndAlso smtp.AddAttachment(_fileToSend, _attachment) Then
							sentOK = smtp.EndMessage
						End If
					Else
						Message.ShowWarning("LoginFail", _userName, _server)
					End If
					
					Return sentOK
					
				Catch ex As Exception
					If _logger IsNot Nothing Then
						_logger.LogException(ex)
					End If
					EH.Handler.Report(ex)
					If EH.Handler.IsCritical(ex) Then
						Throw New EH.AppException(ex)
					End If
					Return False
				Finally
					If smtp IsNot Nothing Then
						smtp.Dispose()
						smtp = Nothing
					End If
					Main.ProgressBar.Reset()
				End Try
				
			End If
			
		End Function
		
		''' <summary>
		''' Sends e-mail with the specified data via an already configured e-mail client
		''' </summary>
		Private Function SendMapiMail() As Boolean
			
			' Uses the mail client already configured on the machine, so Server, Port, FromEmail,
			' DisplayName and Organisation play no part; result stays False unless every step from
			' logon to EndMessage succeeds.
			Dim result As Boolean
			
			Dim mapi As Inet.MapiClient = Nothing
			
			Try
				mapi = New Inet.MapiClient()
				mapi.Logger = _logger
				
				If mapi.LogOn(_userName, _password) AndAlso mapi.StartMessage(_toEmail, _subject, _body) _
					AndAlso mapi.AddAttachment(_fileToSend, _attachment) Then
					result = mapi.EndMessage
				End If
				Return result
			Catch ex As Exception
				If _logger IsNot Nothing Then
					_logger.LogException(ex)
				End If
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex)
				End If
				Return False
			Finally
				If mapi IsNot Nothing Then
					mapi.Dispose()
					mapi = Nothing
				End If
			End Try
			
		End Function
		
		#Region "IOutputTarget implementation"
		
		Public ReadOnly Property Aborted() As Boolean Implements IOutputTarget.Aborted
			Get
				Return _aborted
			End Get
		End Property
		
		''' <summary>
		''' Name of file being sent.
		''' </summary>
		Public ReadOnly Property FileName() As String Implements IOutputTarget.FileName
			Get
				' Reports the attachment name rather than the local path being sent.
				Return _attachment
			End Get
		End Property
		
		Public ReadOnly Property Info() As String Implements IOutputTarget.Info
			Get
				Return _toEmail
			End Get
		End Property
		
		#End Region
		
		Public Property ToEmail() As String
			Get
				Return _toEmail
			End Get
			Set(ByVal value As String)
				If value Is Nothing Then
					_toEmail = value
				ElseIf (value.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith("mailto:")) Then
					_toEmail = value.Substring(7)
				Else
					_toEmail = value
				End If
			End Set
		End Property
		
		Public Property FromEmail() As String
			Get
				Return _fromEmail
			End Get
			Set(ByVal value As String)
				_fromEmail = value
			End Set
		End Property
		
		Public Property DisplayName() As String
			Get
				Return _displayName
			End Get
			Set(ByVal value As String)
				_displayName = value
			End Set
		End Property
		
		Public Property Organisation() As String
			Get
				Return _organisation
			End Get
			Set(ByVal value As String)
				_organisation = value
			End Set
		End Property
		
		Public Property Attachment() As String
			Get
				Return _attachment
			End Get
			Set(ByVal value As String)
				_attachment = value
			End Set
		End Property
		
		Public Property Logging() As Boolean
			Get
				Return _logging
			End Get
			Set(ByVal Value As Boolean)
				_logging = Value
			End Set
		End Property
		
		Public Property Server() As String
			Get
				Return _server
			End Get
			Set(ByVal Value As String)
				_server = Value
			End Set
		End Property
		
		Public Property Port() As Integer
			Get
				Return _port
			End Get
			Set(ByVal Value As Integer)
				_port = Value
			End Set
		End Property
		
		Public Property Subject() As String
			Get
				Return _subject
			End Get
			Set(ByVal Value As String)
				_subject = Value
			End Set
		End Property
		
		''' <summary>
		''' Text of the message body.
		''' </summary>
		Public Property Body() As String
			Get
				Return _body
			End Get
			Set(ByVal Value As String)
				_body = Value
			End Set
		End Property
		
		Public Property UserName() As String
			Get
				Return _userName
			End Get
			Set(ByVal Value As String)
				_userName = Value
			End Set
		End Property
		
		Public Property Password() As String
			Get
				Return _password
			End Get
			Set(ByVal Value As String)
				_password = Value
			End Set
		End Property
		
	End Class
#End Region
	
End Namespace
