Imports System.IO
Imports System.Globalization
Imports EH
Imports Culture
Imports Culture.EU
Imports Configuration
Imports Localisation
Imports IDEP.Settings
Imports IDEP.Context
Imports Inet

Namespace IDEP.Output
''' -----------------------------------------------------------------------------
''' Project	 : Output
''' Class	 : FtpOutput
''' <summary>
''' Represents a file that will be send to a ftp server.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class FtpOutput
    Implements IOutputTarget

    '---- Private Member Variables -------------------------------------

    ' Aborted
    Private _aborted As Boolean

    ' Remote file
    Private _remoteFileName As String

    ' Remote file name was taken from the local file name
    Private _remoteFileNameDerived As Boolean

    ' Logging
    Private _logging As Boolean

    ' Server
    Private _server As String

    ' Port
    Private _port As Integer

    ' Directory
    Private _directory As String

    ' Username
    Private _userName As String

    ' Password
    Private _password As String

    ' File to be sent.
    Private _fileToSend As String

    ' Logger instance.
    Private _logger As Logger

    ' Use Batch
    Private _useBatch As Boolean

    '---- Construction -------------------------------------------------
    Public Sub New(ByVal useBatch As Boolean)
        ' True runs the deployed batch script, False the built-in FTP client; both run only after
        ' the proxy connector has connected.
        _useBatch = useBatch
    End Sub

    '---- Public Methods -----------------------------------------------

#Region " IDisposable Members "

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Releases unmanaged and - optionally - managed resources
    ''' </summary>
    ''' <param name="disposing">
    '''   <c>true</c> to release both managed and unmanaged resources; 
    '''   <c>false</c> to release only unmanaged resources
    ''' </param>
    ''' -------------------------------------------------------------------------
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If disposing Then

            ' Cleanup
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If

        End If

    End Sub
    ' Dispose([disposing As Boolean])

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Dispose this type
    ''' </summary>
    ''' -------------------------------------------------------------------------
    Public Overloads Sub Dispose() _
    Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
    ' Dispose()

#End Region

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Output the given file
    ''' </summary>
    ''' <param name="fileName">Filename to output.</param>
    ''' -------------------------------------------------------------------------
    Public Function Output(ByVal fileName As String) As Boolean _
    Implements IOutputTarget.Output

        ' First check if the file exists
        If Not File.Exists(fileName) Then
            Return False
        End If

        ' Set remote filename if needed.
        If _remoteFileName Is Nothing OrElse _remoteFileName.Length = 0 OrElse _remoteFileNameDerived Then
            ' An empty remote name, or one taken from an earlier local file, is replaced and the
            ' result stays in the field: "C:\out\decl.xml" gives "decl.xml" for this call.
            _remoteFileName = Path.GetFileName(fileName)
            _remoteFileNameDerived = True
        End If

        ' Create logger if needed
        If _logging Then
            _logger = New Logger()
            _logger.LogFile = Path.Combine(Path.GetDirectoryName(Handler.Instance.LogFile), "inet.txt")
        End If

        ' Set file
        _fileToSend = fileName
        Dim conn As Connector = Nothing

        Try
            conn = New Connector(_logger, Preferences.ProxyConfiguration)
            If Not conn.Connect() Then
                Return False
            End If

            If _useBatch Then
                Return BatchFtp()
            Else
                Return SendFtp()
            End If

        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If
            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                Throw New AppException(ex)
            End If
            Return False
        Finally
            ' This Finally deletes the local file on every outcome after the existence check,
            ' including a failed connect.
            If conn IsNot Nothing Then
                conn.Disconnect()
                conn = Nothing
            End If
            ' Cleanup
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If
            ' Delete file to send
            FileSystem.Utility.DeleteFile(_fileToSend)
        End Try

    End Function
    ' Output()

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Send file over Ftp protocol.
    ''' </summary>
    ''' <returns><c>true</c> if file can be send successfully, otherwise 
    '''   <c>false</c>.</returns>
    ''' -------------------------------------------------------------------------
    Private Function SendFtp() As Boolean

        Dim ftpClient As Inet.FtpClient = Nothing
        Try

            ftpClient = New Inet.FtpClient(_server, _userName, _password, _port)
            ftpClient.Logger = _logger
            ftpClient.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)

            ' Log on
            Main.ProgressBar.Reset()
            Main.ProgressBar.Show(1, " => " & _server)

            ' Binary mode is set before the upload so the file's bytes are sent unchanged. The
            ' directory change must also succeed before any upload starts.
            If ftpClient.LogOn() Then
                ' Switch to BINARY transfer mode
                If ftpClient.SetBinaryMode(True) Then
                    ' Change to directory
                    If ftpClient.ChangeDirectory(_directory) Then
                        ' Send file
                        Return ftpClient.UploadFile(_fileToSend, _remoteFileName)
                    End If
                End If
            Else
                ' Only a failed logon shows a message; later failures just return False.
                Localisation.Message.ShowWarning("LoginFail", _userName, _server)
            End If

            Return False
        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If
            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                Throw New AppException(ex)
            End If
            Return False
        Finally
            If ftpClient IsNot Nothing Then
                ftpClient.Dispose()
                ftpClient = Nothing
            End If

            ' Reset progressbar
            Main.ProgressBar.Reset()
        End Try
    End Function
    ' SendFtp()

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Send file over Ftp protocol by means of a batch file.
    ''' </summary>
    ''' <returns><c>true</c> if file can be send successfully, otherwise
    '''   <c>false</c>.</returns>
    ''' -------------------------------------------------------------------------
    Private Function BatchFtp() As Boolean

        Try

            ' For AT only, the host key from inet.xml is stored in the SSH host key entries in the
            ' user's registry, so the entry is in place before the batch file runs.
            If OverallContext.MemberState = MemberState.AT Then
                Dim xml As New XmlSettings("Inet", Deployment.MemberStateFile("inet.xml"))
                Dim hostKey As String = xml.GetString("Ftp", "HostKey")
                ' HostKey holds a host and a value separated by "|"; if either part is empty,
                ' nothing is written.
                If hostKey IsNot Nothing Then
                    Dim host As String = Strings.Utility.BeforeFirst(hostKey, "|")
                    Dim juristicPerson As String = Strings.Utility.AfterFirst(hostKey, "|")
                    If (Not String.IsNullOrEmpty(host)) AndAlso (Not String.IsNullOrEmpty(juristicPerson)) Then
                        Dim existingJuristicPerson As Object = RegistryUtility.GetSetting("Software\SimonTatham\PuTTY\SshHostKeys", host, Nothing)
                        ' Writes happen only when the entry is missing or differs, so an unchanged
                        ' key causes no registry write. Both the dss@ and rsa2@ forms of the host
                        ' are stored with the same value.
                        If existingJuristicPerson Is Nothing OrElse Not existingJuristicPerson.Equals(juristicPerson) Then
                            RegistryUtility.SaveSetting("Software\SimonTatham\PuTTY\SshHostKeys", host.Replace("dss@", "rsa2@"), juristicPerson)
                            RegistryUtility.SaveSetting("Software\SimonTatham\PuTTY\SshHostKeys", host.Replace("rsa2@", "dss@"), juristicPerson)
                        End If
                    End If
                End If
            End If

            Dim batchFile As String = Deployment.Deploy("FTP.bat")
            ' The batch file must exist after deployment, or the user sees an error and nothing is
            ' sent.
            If Not File.Exists(batchFile) Then
                Localisation.Message.ShowError("FileDoesNotExist", batchFile)
                Return False
            End If

            ' The old log is deleted before the run, so a log from an earlier transfer cannot be
            ' read as success below.
            Dim logFile As String = Path.Combine(Path.GetDirectoryName(Handler.Instance.LogFile), "ftp_log.txt")
            ' Delete any existing log file.
            FileSystem.Utility.DeleteFile(logFile)

            ' The defaults are written into the fields, so UserName and Password return them
            ' afterwards.
            If _userName Is Nothing OrElse _userName.Length = 0 Then
                _userName = "anonymous"
            End If
            If _password Is Nothing OrElse _password.Length = 0 Then
                _password = "anonymous@idep"
            End If

            ' Parameters for batchfile
            Dim parameters As String = (String.Format(CultureInfo.InvariantCulture, "{0} {1} ""{2}"" ""{3}"" ""{4}"" ""{5}""", "Log\ftp_log.txt", _server, _fileToSend, _userName, _password, _directory))

            ' The arguments are log, server, then local file, user name, password and directory,
            ' each quoted so that a space in one of them does not shift the arguments that follow.
            Dim exitCode As Integer
            Dim success As Boolean = SystemSupport.Utility.CreateProcess(batchFile, parameters, exitCode)
            ' A failed start or a non-zero exit code only shows a warning; the result still comes
            ' from the log file.
            If Not success OrElse exitCode <> 0 Then
                Localisation.Message.ShowWarning("LoginFail", _userName, _server, batchFile, exitCode)
            End If

            ' Process the log file
            If File.Exists(logFile) Then

                Dim sr As StreamReader = Nothing
                Dim log As String
                Try
                    ' Encoding.Default is the system's ANSI code page.
                    sr = New StreamReader(logFile, System.Text.Encoding.Default)
                    log = sr.ReadToEnd()
                Finally
                    If sr IsNot Nothing Then
                        sr.Close()
                        sr = Nothing
                    End If
                End Try
                ' Success means the text FTP_SUCCESSFUL appears anywhere in the log; a missing log
                ' counts as failure.
                Return (log.IndexOf("FTP_SUCCESSFUL") >= 0)
            Else
                Return False
            End If

        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If

            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                Throw New AppException(ex)
            End If
            Return False
        End Try

    End Function

    '~~~~~~~~ Public Properties ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

    '---- Aborted -------------------------------------------------

    ''' <summary>
    ''' Gets whether outputting is aborted.
    ''' </summary>
    Public ReadOnly Property Aborted() As Boolean _
    Implements IOutputTarget.Aborted
        Get
            Return _aborted
        End Get
    End Property

    '---- File -------------------------------------------------

    ''' <summary>
    ''' Gets the remote file name.
    ''' </summary>
    Public ReadOnly Property FileName() As String _
    Implements IOutputTarget.FileName
        Get
            Return _remoteFileName
        End Get
    End Property

    '---- Info -------------------------------------------------

    ''' <summary>
    ''' Gets the information.
    ''' </summary>
    Public ReadOnly Property Info() As String _
    Implements IOutputTarget.Info
        Get
            Return _server
        End Get
    End Property

    '---- Remote FileName -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the remote filename.
    ''' </summary>
    Public Property RemoteFileName() As String
        Get
            Return _remoteFileName
        End Get
        Set(ByVal Value As String)
            _remoteFileName = Value
            _remoteFileNameDerived = False
        End Set
    End Property

    '---- Logging -------------------------------------------------

    ''' <summary>
    ''' Gets or sets whether logging is enabled.
    ''' </summary>
    Public Property Logging() As Boolean
        Get
            Return _logging
        End Get
        Set(ByVal Value As Boolean)
            _logging = Value
        End Set
    End Property

    '---- Server -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the server.
    ''' </summary>
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal Value As String)
            _server = Value
        End Set
    End Property


    '---- Port -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the port.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal Value As Integer)
            _port = Value
        End Set
    End Property


    '---- UserName -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the userName.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property


    '---- Password -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the password.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    '---- Directory -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the directory.
    ''' </summary>
    Public Property Directory() As String
        Get
            Return _directory
        End Get
        Set(ByVal Value As String)
            _directory = Value
        End Set
    End Property

End Class
' FtpOutput
End Namespace
