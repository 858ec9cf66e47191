' Uploads a prepared file to an FTP server and deletes the local file afterwards. Output sets a
' remote name from the local file when none was given, then opens a proxy-aware connection. It
' then either drives the Inet FTP client in SendFtp or runs a deployed batch script in BatchFtp,
' as fixed by the constructor. For one member state, BatchFtp first writes a server host key to
' the registry and fills in anonymous credentials when none are set. It then judges success by a
' marker in the script's log file. Non-critical failures are reported and become False, while
' critical ones are rethrown wrapped.
Option Strict On
Option Explicit On 
Option Infer Off

Imports Common
Imports SystemSupport
Imports Inet.Extensions
Imports Localisation

Namespace IDEP.Output

#Region "FtpOutput"

	''' <summary>
	''' Manage output through Ftp protocol
	''' </summary>
	Public Class FtpOutput
		Implements IOutputTarget, IDisposable

		Private _aborted As Boolean
		Private _remoteFileName As String
		' The remote name was taken from the local file name
		Private _remoteFileNameDerived As Boolean

		Private _logging As Boolean

		Private _server As String
		Private _port As Integer
		Private _directory As String
		Private _userName As String
		Private _password As String

		Private _fileToSend As String

		Private _logger As Inet.Logger

		''' <summary>
		''' Fixed at construction: True sends through the batch script instead of the Inet FTP
		''' client.
		''' </summary>
		Private _useBatch As Boolean

		
		' @issue 117
		' 2022-08-25
		Public Sub New(ByVal useBatch As Boolean)
			MyBase.New()
			_useBatch = useBatch
		End Sub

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
		''' Once the existence check passes, the local file is deleted in Finally whatever the
		''' result.
		''' </summary>
		Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output
			If Not IO.File.Exists(fileName) Then
				Return False
			End If

			' Defaults to the local name, e.g. C:\out\decl.xml gives decl.xml. A default taken
			' from an earlier local file is replaced.
			If _remoteFileName Is Nothing OrElse _remoteFileName.Length = 0 OrElse _remoteFileNameDerived Then
				_remoteFileName = IO.Path.GetFileName(fileName)
				_remoteFileNameDerived = True
			End If

			If _logging Then
				_logger = New Inet.Logger()
				_logger.LogFile = IO.Path.Combine(IO.Path.GetDirectoryName(EH.Handler.Instance.LogFile), "inet.txt")
			End If

			_fileToSend = fileName

			Dim conn As Inet.Connector = Nothing
			Try
				conn = New Inet.Connector(_logger, IDEP.Settings.Preferences.ProxyConfiguration)
				If conn.Connect Then
					' Both routes need the connector to connect first, although BatchFtp does not
					' use it.
					If _useBatch Then
						Return BatchFtp()
					Else
						Return SendFtp()
					End If
				Else
					Return False
				End If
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
				If conn IsNot Nothing Then
					conn.Disconnect()
					conn = Nothing
				End If

				If _logger IsNot Nothing Then
					_logger.Dispose()
					_logger = Nothing
				End If

				FileSystem.Utility.DeleteFile(_fileToSend)
			End Try
		End Function

		Private Function SendFtp() As Boolean

			Dim result As Boolean

			Dim ftp As Inet.FtpClient = Nothing

			Try
				' Port is passed only on this route; the batch script receives no port.
				ftp = New Inet.FtpClient(_server, _userName, _password, _port)
				ftp.Logger = _logger
				ftp.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)

				Main.ProgressBar.Reset()
				Main.ProgressBar.Show(1, " => " & _server)

				' Binary mode and the directory change must both succeed before the upload; only a
				' failed logon shows a warning, and other failures just return False.
				If ftp.LogOn Then
					If ftp.SetBinaryMode(True) AndAlso ftp.ChangeDirectory(_directory) Then
						result = ftp.UploadFile(_fileToSend, _remoteFileName)
					End If
				Else
					Message.ShowWarning("LoginFail", _userName, _server)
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
				If ftp IsNot Nothing Then
					ftp.Dispose()
					ftp = Nothing
				End If
				Main.ProgressBar.Reset()
			End Try

		End Function

		' @issue 117
		' 2023-03-16
		Private Function BatchFtp() As Boolean

			
			Try

				' Host key setup happens only for the AT member state.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then

				' @issue 339
				' 2017-01-23

					' http://wiki.filezilla-project.org/Using_public_key_authentication
					Dim inetSettings As New Configuration.XmlSettings("Inet", Deployment.MemberStateFile("inet.xml"))

					' Expected as name|fingerprint: the text before the first | names the registry
					' value and the text after it is the data stored.
					Dim hostKey As String = inetSettings.GetString("Ftp", "HostKey")

					If hostKey IsNot Nothing Then

						Dim serverName As String = Strings.Utility.BeforeFirst(hostKey, "|")
						Dim finger As String = Strings.Utility.AfterFirst(hostKey, "|")

						If Not String.IsNullOrEmpty(serverName) AndAlso Not String.IsNullOrEmpty(finger) Then

							Dim exist As Object = Configuration.RegistryUtility.GetSetting("Software\SimonTatham\PuTTY\SshHostKeys", serverName, Nothing)

							' Written when absent or different, under both the dss@ and rsa2@
							' forms of the name, e.g. rsa2@22:host also writes dss@22:host; only
							' the name as given is compared.
							If exist Is Nothing OrElse Not exist.Equals(finger) Then
								Configuration.RegistryUtility.SaveSetting("Software\SimonTatham\PuTTY\SshHostKeys", serverName.Replace("dss@", "rsa2@"), finger)
								Configuration.RegistryUtility.SaveSetting("Software\SimonTatham\PuTTY\SshHostKeys", serverName.Replace("rsa2@", "dss@"), finger)
							End If

						End If
					End If

				End If


				' Deploy returns the script's path; a missing script is reported to the user and
				' ends the send with False.
				Dim batchPath As String = Deployment.Deploy("FTP.bat")

				If Not IO.File.Exists(batchPath) Then
					Message.ShowError("FileDoesNotExist", batchPath)
					Return False
				End If

				
				' The old log is deleted first, so a success marker left by an earlier run cannot
				' count for this one.
				Dim logPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(EH.Handler.Instance.LogFile), "ftp_log.txt")
				
				' Write to file from batch
				FileSystem.Utility.DeleteFile(logPath)

				' Empty or missing credentials fall back to anonymous values, which are also kept
				' in the fields for later calls.
				If _userName Is Nothing OrElse _userName.Length = 0 Then
					_userName = "anonymous"
				End If
				
				If _password Is Nothing OrElse _password.Length = 0 Then
					_password = "anonymous@idep"
				End If

				' run batch file
				Dim batchArgs As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} ""{2}"" ""{3}"" ""{4}"" ""{5}""","Log\ftp_log.txt" , _server, _fileToSend, _userName, _password, _directory)

				Dim exitCode As Integer
				
				' The arguments are a relative log path, server, file, user, password and
				' directory, the last four quoted, e.g. Log\ftp_log.txt srv "C:\out\a.xml"
				' "anonymous" "anonymous@idep" "dir".
				Dim success As Boolean = SystemSupport.Utility.CreateProcess(batchPath, batchArgs, exitCode)

				' A failed start or a non-zero exit code only shows a warning; success is still
				' decided from the log below.
				If Not success OrElse exitCode <> 0 Then
					Message.ShowWarning("LoginFail", _userName, _server, batchPath, exitCode)
				End If

				If IO.File.Exists(logPath) Then
					Dim sr As IO.StreamReader = Nothing
					Dim log As String
					Try
						' Read with the system's default encoding.
						sr = New IO.StreamReader(logPath, System.Text.Encoding.Default)
						log = sr.ReadToEnd
					Finally
						If sr IsNot Nothing Then
							sr.Close()
							sr = Nothing
						End If
					End Try

					' Success means the script wrote FTP_SUCCESSFUL anywhere in the log; a missing
					' log counts as failure.
					Return log.IndexOf("FTP_SUCCESSFUL") >= 0
				Else
					Return False
				End If

			Catch ex As Exception
				If _logger IsNot Nothing Then
					_logger.LogException(ex)
				End If
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex)
				End If
				Return False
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
				' Either set by the caller or taken from the last local file sent.
				Return _remoteFileName
			End Get
		End Property

		Public ReadOnly Property Info() As String Implements IOutputTarget.Info
			Get
				Return _server
			End Get
		End Property

		#End Region

		Public Property RemoteFileName() As String
			Get
				Return _remoteFileName
			End Get
			Set(ByVal value As String)
				' Clears the derived flag; an empty name is still replaced by the local file name
				' in Output.
				_remoteFileName = value
				_remoteFileNameDerived = False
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

		Public Property Directory() As String
			Get
				Return _directory
			End Get
			Set(ByVal Value As String)
				_directory = Value
			End Set
		End Property

	End Class

#End Region

End Namespace
