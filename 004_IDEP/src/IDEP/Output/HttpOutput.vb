' Uploads a prepared file to a URL through the Inet connector and deletes the local file
' afterwards. Output sets a remote name from the local file when none is set and creates an
' optional logger for this call. It then connects with the proxy settings and passes the same
' connector to PostHttp. PostHttp hands the credentials, e-mail and remote name to UploadFile,
' with the last flag False only for the SE member state. Non-critical failures are reported and
' become False, while critical ones are rethrown wrapped.
Option Strict On
Option Explicit On 
Option Infer Off

Imports Common
Imports SystemSupport
Imports Inet.Extensions
Imports Localisation

Namespace IDEP.Output
	
#Region "HttpOutput"
	
	''' <summary>
	''' Manage output through HTTP protocol
	''' </summary>
	Public Class HttpOutput
		Implements IOutputTarget, IDisposable
		
		Private _aborted As Boolean
		Private _remoteFileName As String
		
		Private _logging As Boolean
		
		Private _url As Uri
		Private _userName As String
		Private _password As String
		
		Private _email As String
		
		Private _fileToSend As String
		
		Private _logger As Inet.Logger
		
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
		''' Returns False without deleting anything when the file is missing; otherwise the file is
		''' deleted in Finally whatever the result.
		''' </summary>
		Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output
			If Not IO.File.Exists(fileName) Then
				Return False
			End If
			
			' A name set here is kept for later calls, so after the first send further files are
			' uploaded under that name unless RemoteFileName is changed.
			If _remoteFileName Is Nothing OrElse _remoteFileName.Length = 0 Then
				_remoteFileName = IO.Path.GetFileName(fileName)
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
					' The upload goes through this same connector, and Finally disconnects it
					' after PostHttp returns.
					Return PostHttp(conn)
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
		
		Private Function PostHttp(ByVal conn As Inet.Connector) As Boolean
			Dim result As Boolean
			
			Try
				conn.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)
				Main.ProgressBar.Reset()
				' Url must be set before Output; if it is Nothing, this line throws and the catch
				' below handles it like any other failure.
				Main.ProgressBar.Show(1, " => " & _url.ToString())
				' Only the SE member state passes False as the last UploadFile argument; every
				' other state passes True.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
					result = conn.UploadFile(_url, _fileToSend, _userName, _password, conn.ProgressCallback, _email, _remoteFileName, False)
				Else
					result = conn.UploadFile(_url, _fileToSend, _userName, _password, conn.ProgressCallback, _email, _remoteFileName, True)
				End If
				
			Catch ex As Exception
				If _logger IsNot Nothing Then
					_logger.LogException(ex)
				End If
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex)
				End If
				result = False
			Finally
				Main.ProgressBar.Reset()
			End Try
			Return result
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
				Return _remoteFileName
			End Get
		End Property
		
		Public ReadOnly Property Info() As String Implements IOutputTarget.Info
			Get
				' Lets callers read Info before a Url has been set.
				If _url Is Nothing Then
					Return Nothing
				Else
					Return _url.ToString()
				End If
			End Get
		End Property
		
		#End Region
		
		''' <remarks>
		''' Url is the location of the server-side script used to
		''' handle uploaded files. Therefore it may contain http query-string
		''' which may vary for each upload.
		''' </remarks>
		Public Property Url() As Uri
			Get
				Return _url
			End Get
			Set(ByVal Value As Uri)
				_url = Value
			End Set
		End Property
		
		''' <summary>
		''' Passed to UploadFile with each upload.
		''' </summary>
		Public Property Email() As String
			Get
				Return _email
			End Get
			Set(ByVal Value As String)
				_email = Value
			End Set
		End Property
		
		Public Property RemoteFileName() As String
			Get
				Return _remoteFileName
			End Get
			Set(ByVal value As String)
				_remoteFileName = value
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
