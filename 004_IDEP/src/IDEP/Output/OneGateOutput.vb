' Moves a set of prepared temporary files into a local output folder under a timestamped, numbered
' set name, then optionally uploads them through an Inet.Connector. Output checks that the folder
' is writable and picks a free set name. It then moves each file listed in FileList into place and
' rewrites that entry's value to the new path. Only when Url is set does it connect and hand over
' to PostHttp. PostHttp checks an optional client certificate and logs the outcome, then runs one
' of two upload calls chosen by an application setting. The connector's error, response code and
' verbose web text are copied into fields afterwards for callers to read.
Imports EH
Imports FileSystem.Utility
Imports System.Globalization
Imports System.Net
Imports System.IO
Imports IDEP.Settings
Imports IDEP.Context
Imports Configuration
Imports Inet
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication

'''<summary>
'''Output implementing the Interface IOutputTarget
'''</summary>
Namespace IDEP.Output

Public Class OneGateOutput
    Implements IOutputTarget

    Private _aborted As Boolean
    ''' <summary>
    ''' Set by Output to the single copied path or to a wildcard pattern covering every copied file;
    ''' FileName and RemoteFileName share it.
    ''' </summary>
    Private _remoteFileName As String
    ''' <summary>
    ''' Read by Output: a logger is created only when this is True and Url is set.
    ''' </summary>
    Private _logging As Boolean
    ''' <summary>
    ''' Nothing means Output stops after the local copy. PostHttp overwrites it with the endpoint it
    ''' actually used.
    ''' </summary>
    Private _url As Uri
    ''' <summary>
    ''' Lives for one Output call only and is disposed in its Finally. While it is Nothing, PostHttp
    ''' writes its certificate messages to Trace instead.
    ''' </summary>
    Private _logger As Inet.Logger

    Private _userName As String
    Private _password As String
    Private _CertLocation As String
    Private _CertPassword As String

    ''' <summary>
    ''' Keys are inserted into the target file names. Values are temporary source paths before
    ''' Output and final copied paths after each successful copy.
    ''' </summary>
    Private _FileList As Dictionary(Of String, String)
    Private _WebExceptionVerbose As String
    Private _ResponseCode As HttpStatusCode
    ''' <summary>
    ''' Holds "CantCreateDirectory", "CantCreateFile" or the connector's LastError text. The
    ''' connector value replaces it whenever a connector was created, even after a successful
    ''' upload.
    ''' </summary>
    Private _lastError As String

    ''' <summary>
    ''' Releases only the logger; the public Dispose calls this with True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _logger IsNot Nothing Then
            _logger.Dispose()
            _logger = Nothing
        End If
    End Sub 'Dispose

    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal userName As String)
            _userName = userName
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal password As String)
            _password = password
        End Set
    End Property

    Public Property CertLocation() As String
        Get
            Return _CertLocation
        End Get
        Set(ByVal certLocation As String)
            _CertLocation = certLocation
        End Set
    End Property

    Public Property CertPassword() As String
        Get
            Return _CertPassword
        End Get
        Set(ByVal certPassword As String)
            _CertPassword = certPassword
        End Set
    End Property

    Public Sub Dispose() Implements IOutputTarget.Dispose

        Dispose(True)
        ' get rid of unmanaged stuff in this method or this called method
        GC.SuppressFinalize(Me)

    End Sub 'Dispose

    Public Property FileList() As Dictionary(Of String, String)
        Get
            Return _FileList
        End Get
        Set(ByVal aList As Dictionary(Of String, String))
            _FileList = aList
        End Set
    End Property

    Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output
        Dim t, cRemoteFileName, outputDir As String

        ' The target folder comes from the "TelecomOutputPath" local setting, made absolute before
        ' use.
        outputDir = EnsureAbsolutePath(OverallContext.LocalSetting("TelecomOutputPath"))

        If Not CreateDirectory(outputDir) Then
            _lastError = "CantCreateDirectory"
            Return False
        End If

        ' Try to create a test file to see if we have write permission
        t = Path.Combine(outputDir, Path.GetFileNameWithoutExtension(fileName))
        ' A probe file named after the input file's base name shows whether the folder is
        ' writable; it is deleted straight away.
        If Not TouchFile(t, ".tch") Then
            _lastError = "CantCreateFile"
            Return False
        End If
        DeleteFile(Path.ChangeExtension(t, ".tch"))

        ' Constant part of filename 
        Dim baseFileName As String = String.Format(CultureInfo.InvariantCulture, "OneGate_{0:yyMMdd_HHmm}", DateTime.Now)
        Dim num As Integer = 0
        Dim fileSpec As String
        Dim e() As String
        Dim pFileName = ""

        ' Each pass appends a single digit to the base name, giving a set name like
        ' OneGate_yyMMdd_HHmm0. A name counts as taken if any .xml file starting with it already
        ' exists. If all ten names are taken the method returns False before anything is copied.
        Do
            cRemoteFileName = baseFileName & num.ToString(CultureInfo.InvariantCulture)
            pFileName = Path.Combine(outputDir, cRemoteFileName)
            e = System.IO.Directory.GetFiles(outputDir, String.Concat(cRemoteFileName, "*.xml"))
            num += 1
            If num > 9 AndAlso (e IsNot Nothing) AndAlso (e.Length <> 0) Then Return False
        Loop While ((e IsNot Nothing) AndAlso (e.Length <> 0))

        ' Example: with free set name OneGate_yyMMdd_HHmm0 and key "A", the target becomes
        ' OneGate_yyMMdd_HHmm0_A.xml in the output folder.
        fileSpec = String.Concat(pFileName, "_{0}.xml")
        Dim res As String = String.Empty

        'Make a copy of the current list and remove files in a separate loop
        '/////////////////////////////////////////////////////////////////////
        ' We can't do that in while enumerating, as it will throw an exception!
        Dim filesToCopy As String() = New String(_FileList.Count - 1) {}
        _FileList.Keys.CopyTo(filesToCopy, 0)
        For Each f As String In filesToCopy

            Dim temporaryFile As String = _FileList(f)
            ' A missing source aborts with False. Entries already processed keep their moved files
            ' and their updated paths.
            If Not IO.File.Exists(temporaryFile) Then
                Return False
            End If

            res = String.Format(CultureInfo.InvariantCulture, fileSpec, f)

            ' The temporary file is deleted only after a successful copy, so a failed copy leaves
            ' the source in place.
            Dim result As Boolean = CopyFile(temporaryFile, res)
            If Not result Then
                Return False
            End If
            DeleteFile(temporaryFile)
            _FileList.Item(f) = res

        Next
        filesToCopy = Nothing

        ' One entry gives its exact path. Two or more give a pattern such as ..._HHmm0_*.xml. An
        ' empty list leaves the field unchanged.
        If _FileList.Count = 1 Then
            _remoteFileName = res
        ElseIf _FileList.Count > 1 Then
            _remoteFileName = String.Format(CultureInfo.InvariantCulture, fileSpec, "*")
        End If

        ' The log file inet.txt is placed beside the Handler's log file.
        If _logging AndAlso _url IsNot Nothing Then
            _logger = New Inet.Logger
            _logger.LogFile = Path.Combine(Path.GetDirectoryName(Handler.Instance.LogFile), "inet.txt")
        End If

        If _url Is Nothing Then Return True

        Dim connector As Inet.Connector = Nothing
        Try
            ' The logger passed in may be Nothing when logging is off.
            connector = New Inet.Connector(_logger, IDEP.Settings.Preferences.ProxyConfiguration)
            If Not connector.Connect() Then Return False
            Return PostHttp(connector)

        Catch exc As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(exc)
            End If
            Handler.Report(exc)
            If Handler.IsCritical(exc) Then
                Throw New AppException(exc)
            Else
                Return False
            End If
        Finally
            ' Diagnostics are captured before Disconnect, whether the upload succeeded or failed.
            If connector IsNot Nothing Then
                _lastError = connector.LastError.ToString()
                _WebExceptionVerbose = connector.WebExceptionVerbose
                _ResponseCode = connector.ResponseCode
                connector.Disconnect()
                connector = Nothing
            End If
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If
        End Try
    End Function

    Public ReadOnly Property WebExceptionVerbose As String
        Get
            Return _WebExceptionVerbose
        End Get
    End Property

    Public ReadOnly Property ResponseCode As HttpStatusCode
        Get
            Return _ResponseCode
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' Requires a connected connector and a non-null _url, since the progress caption reads _url
    ''' before either upload branch runs.
    ''' </summary>
    Private Function PostHttp(conn As Inet.Connector) As Boolean
        Try

            Dim success = False

            ' Routes connector progress to the main progress bar; the Finally resets the bar on
            ' every exit.
            conn.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)
            Main.ProgressBar.Reset()
            Main.ProgressBar.Show(1, " => " + _url.ToString())

            Dim cert As X509Certificate2 = Nothing
            Dim chain As X509Chain = Nothing

            ' The certificate check runs only when both location and password are non-empty.
            If (Not String.IsNullOrEmpty(_CertLocation)) AndAlso (Not String.IsNullOrEmpty(_CertPassword)) Then
                Try
                    ' The imported private key is removed from the machine key store when the
                    ' certificate is disposed. MachineKeySet needs rights to that store.
                    cert = New X509Certificate2(_CertLocation, _CertPassword, X509KeyStorageFlags.MachineKeySet)
                    ' A certificate outside its validity window, compared against local time, is
                    ' only logged; no chain is built for it.
                    If DateTime.Now > cert.NotAfter OrElse DateTime.Now < cert.NotBefore Then
                        If _logger Is Nothing Then
                            Trace.WriteLine("Certificate is expired or not yet valid.")
                        Else
                            _logger.Log("CERTIFICATE", "Certificate is expired or not yet valid.")
                        End If
                    Else
                        ' The chain checks revocation online for every element and waits at most
                        ' one minute to fetch revocation data.
                        chain = New X509Chain()

                        'include revocation check
                        chain.ChainPolicy.RevocationMode = X509RevocationMode.Online

                        chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain

                        'try to download it for 1 minute
                        chain.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 1, 0)

                        'disable flags
                        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag

                        ' On failure, every chain status entry is logged after the summary
                        ' message.
                        Dim chainIsValid As Boolean = chain.Build(cert)

                        If Not chainIsValid Then
                            If _logger Is Nothing Then
                                Trace.WriteLine("Certificate chain validation failed.")
                            Else
                                _logger.Log("CERTIFICATE", "Certificate chain validation failed.")
                            End If
                            For Each status As X509ChainStatus In chain.ChainStatus
                                If _logger Is Nothing Then
                                    Trace.WriteLine(String.Format("Status: {0}", status.StatusInformation))
                                Else
                                    _logger.Log("CERTIFICATE", String.Format("Status: {0}", status.StatusInformation))
                                End If
                            Next
                        End If

                    End If
                Catch ex As Exception
                    ' Load or validation errors are logged and swallowed, so the upload still
                    ' proceeds.
                    If _logger Is Nothing Then
                        Trace.WriteLine(String.Format("An error occurred during certificate validation: {0}", ex.Message))
                    Else
                        _logger.Log("CERTIFICATE", String.Format("An error occurred during certificate validation: {0}", ex.Message))
                        _logger.LogException(ex)
                    End If
                Finally
                    ' The certificate and chain are disposed on every path and are not handed to
                    ' either upload call.
                    If cert IsNot Nothing Then cert.Dispose()
                    If chain IsNot Nothing Then chain.Dispose()
                End Try
            End If

            ' "ScreenScrape" in AdditionalSettings selects the session upload against
            ' OverallContext.Url. Otherwise the fixed A2A endpoint with user name and password is
            ' used. Either way, Url and Info afterwards report the endpoint actually used.
            If ApplicationSettings.AdditionalSettings IsNot Nothing AndAlso ApplicationSettings.AdditionalSettings.Contains("ScreenScrape") Then
                _url = OverallContext.Url
                success = conn.UploadSessionOneGate(_url, _FileList, _userName, _password, conn.ProgressCallback)
            Else
                _url = New Uri("https://onegate-a2a.nbb.be/crs-esb-weak/invoke/uploadFile-v1-0")
                success = conn.UploadSessionOneGateA2A_password(_url, _FileList, _userName, _password, conn.ProgressCallback)
            End If
            Return success

        Catch exc As Exception When Not Handler.IsCritical(exc)
            If _logger IsNot Nothing Then
                _logger.LogException(exc)
            End If
            Handler.Report(exc)
            If Handler.IsCritical(exc) Then
                Throw New AppException(exc)
            Else
                Return False
            End If
        Finally
            Main.ProgressBar.Reset()
        End Try
    End Function

    Public ReadOnly Property Aborted() As Boolean Implements IOutputTarget.Aborted
        Get
            Return _aborted
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Output has copied at least one file, then a path or a wildcard pattern.
    ''' </summary>
    Public ReadOnly Property FileName() As String Implements IOutputTarget.FileName
        Get
            Return _remoteFileName
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no upload target. After an upload attempt it shows the
    ''' endpoint PostHttp chose.
    ''' </summary>
    Public ReadOnly Property Info() As String Implements IOutputTarget.Info
        Get
            If _url Is Nothing Then Return Nothing
            Return _url.ToString
        End Get
    End Property

    Public Property Url() As Uri
        Get
            Return _url
        End Get
        Set(ByVal value As Uri)
            _url = value
        End Set
    End Property

    ''' <summary>
    ''' Shares its field with FileName, and the next Output call that copies files overwrites it.
    ''' </summary>
    Public Property RemoteFileName() As String
        Get
            Return _remoteFileName
        End Get
        Set(ByVal value As String)
            _remoteFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Output, which decides at that point whether to create the logger.
    ''' </summary>
    Public Property Logging() As Boolean
        Get
            Return _logging
        End Get
        Set(ByVal value As Boolean)
            _logging = value
        End Set
    End Property

End Class
End Namespace
