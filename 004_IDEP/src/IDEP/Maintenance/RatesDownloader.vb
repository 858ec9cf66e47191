Option Explicit On
Option Strict On

Imports SystemSupport.Utility
Imports FileSystem.Utility
Imports IDEP.Settings
Imports IDEP.Schemas
Imports EH
Imports Inet
Imports Localisation

Namespace IDEP.Maintenance

    ''' <summary>
    ''' Downloads Rates.xml from a base URL into the temp folder and replaces the deployed Rates
    ''' file only when the download is newer by the ChangeDate of its first Properties row. A
    ''' connection opened here is remembered so that Dispose closes only that one.
    ''' </summary>
    Public Class RatesDownloader
        Implements IDisposable

        Public Enum DownloadRatesResult
            DownloadOk
            ''' <summary>
            ''' NothingToDo covers two cases: no connection was open and none was forced, or the
            ''' downloaded rates are not newer than the deployed ones.
            ''' </summary>
            NothingToDo
            FailedConnection
            OtherError
        End Enum

        Private _logger As Logger
        Private _connector As Connector
        Private _url As Uri
        ''' <summary>
        ''' True only when GetRates opened the connection itself. Dispose reads it to decide whether
        ''' to disconnect, so an existing session is left alone.
        ''' </summary>
        Private _connectionForced As Boolean

        ''' <summary>
        ''' A Nothing url leaves _url, _logger and _connector unset. GetRates then returns
        ''' OtherError before it touches _connector, and Dispose skips the Nothing fields.
        ''' </summary>
        Public Sub New(url As Uri)

            If url Is Nothing Then
                Return
            End If

            If Not url.ToString.EndsWith("/") Then
                _url = New Uri(url.ToString & "/")
            Else
                _url = url
            End If

            _logger = New Logger(Deployment.Deploy("Inet.txt"))
            _connector = New Connector(_logger, Preferences.ProxyConfiguration)

            _connector.ProgressCallback = AddressOf Main.ProgressBar.ShowInterrupted
            ' Quick mode starts on. GetRates turns it off only for a forced download.
            _connector.QuickMode = True

        End Sub

        Public Function GetRates(forceConnection As Boolean) As DownloadRatesResult
            If _url Is Nothing Then
                Return DownloadRatesResult.OtherError
            End If

            ' Without forceConnection this only uses a connection that is already open and never
            ' dials one.
            If Not _connector.Connected Then
                If Not forceConnection Then
                    Return DownloadRatesResult.NothingToDo
                End If
                If Not _connector.Connect() Then
                    Message.ShowWarning("CouldNotConnect")
                    Return DownloadRatesResult.FailedConnection
                End If
                _connectionForced = True
            End If

            If forceConnection Then
                _connector.QuickMode = False
            End If

            ' Deleting first means any file found at this path afterwards comes from this
            ' download.
            Dim file = IO.Path.Combine(IO.Path.GetTempPath, "rates.xml")
            DeleteFile(file)

            ' On failure, a warning is shown only in forced mode, so checks made in the background
            ' stay silent.
            If Not _connector.DownloadFile(New Uri(_url, "Rates.xml"), file, False) Then
                If forceConnection Then
                    Message.ShowWarning("CantDownloadUpgrade", "rates.xml", _url.ToString)
                End If
                Return DownloadRatesResult.OtherError
            End If

            Dim currentFileName = Deployment.Deploy("Rates")

            ' Without a deployed Rates file, the download is always installed. If either file has
            ' no Properties row, the dates are not compared and the new file is copied. Example:
            ' equal ChangeDates in both first rows give NothingToDo, and the temp file is left in
            ' place.
            If IO.File.Exists(currentFileName) Then
                Dim currentRates As New Rates()
                currentRates.ReadXml(currentFileName)
                Dim newRates As New Rates()
                newRates.ReadXml(file)
                If currentRates.Properties.Rows.Count > 0 AndAlso newRates.Properties.Rows.Count > 0 AndAlso newRates.Properties(0).ChangeDate <= currentRates.Properties(0).ChangeDate Then
                    Return DownloadRatesResult.NothingToDo
                End If
            End If

            CopyFile(file, currentFileName)
            DeleteFile(file)

            Return DownloadRatesResult.DownloadOk

        End Function

        ''' <summary>
        ''' The caller must disconnect in Sharing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Cleanup runs only on the explicit Dispose path. A call with disposing False does
            ' nothing.
            If Not disposing Then
                Return
            End If

            Main.ProgressBar.Reset()

            If _connector IsNot Nothing Then
                ' Disconnects only when this instance connected. If disconnecting fails, the user
                ' is asked to disconnect and the flag stays True.
                If _connectionForced Then
                    If Not _connector.Disconnect() Then
                        Message.ShowInformation("PleaseDisconnect")
                    Else
                        _connectionForced = False
                    End If
                End If
                ' The callback is cleared before the connector is disposed, so the connector no
                ' longer refers to the progress bar method.
                _connector.ProgressCallback = Nothing
                _connector.Dispose()
                _connector = Nothing
            End If
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Wraps construction, GetRates and Dispose in one call. Non-critical exceptions are
        ''' reported and turned into OtherError, and critical ones are rethrown inside AppException.
        ''' The Finally block disposes the instance on every path, which also drops a connection
        ''' that GetRates opened.
        ''' </summary>
        Public Shared Function DownloadRates(forceConnection As Boolean, url As Uri) As DownloadRatesResult

            Dim manager As RatesDownloader = Nothing

            Try

                manager = New RatesDownloader(url)
                Return manager.GetRates(forceConnection)

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return DownloadRatesResult.OtherError
            Finally
                If manager IsNot Nothing Then
                    manager.Dispose()
                    manager = Nothing
                End If
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Checks a server for a newer release and installs it. Prepare connects, fetches idep.ini from
    ''' _url or from the SafetyUrl fallback, plus an optional language message, and reads the server
    ''' version into _cnaVersion. UpgradeAvailable and Install compare that version with the
    ''' deployed Idep.ini, and PerformInstallation runs GetRelease.exe.
    ''' </summary>
    Public Class UpgradeManager
        Implements IDisposable

        Private _logger As Logger
        Private _connector As Connector

        Private _url As Uri
        ''' <summary>
        ''' Version string read from the downloaded idep.ini. It stays Nothing until Prepare
        ''' succeeds.
        ''' </summary>
        Private _cnaVersion As String

        Private _connectionForced As Boolean
        ''' <summary>
        ''' Set by UpgradeAvailable, so that a later Install can skip a second Prepare.
        ''' </summary>
        Private _upgradeAvailable As Boolean
        ''' <summary>
        ''' In start mode the class shows fewer messages, uses quick mode and widens the version
        ''' comparison in FirstVersionIsHigher.
        ''' </summary>
        Private _duringStart As Boolean

        Private Const _safetyUrl As String = "http://www.downloads.example/install/"
        Private _extraInfo As String

        ''' <summary>
        ''' Reset at the start of each Prepare. It becomes True when _url has been switched to
        ''' SafetyUrl, or when UpgradeAvailable has already checked the safety-net idep.ini.
        ''' </summary>
        Private _safetyNetFound As Boolean

        Public Shared ReadOnly Property SafetyUrl() As String
            Get
                If Context.OverallContext.AlternateDownloadUrl Is Nothing Then
                    Return _safetyUrl & Context.OverallContext.MemberState.ToString & "/"
                Else
                    Return Context.OverallContext.AlternateDownloadUrl.ToString.Trim("/"c) & "/"
                End If
            End Get
        End Property

        Public Sub New(url As Uri)
            Me.New(url, False)
        End Sub

        Public Sub New(url As Uri, duringStart As Boolean)

            _duringStart = duringStart

            If url IsNot Nothing Then
                ' The slash is appended for the same reason as in RatesDownloader: relative names
                ' must resolve under _url, not beside it.
                If Not url.ToString.EndsWith("/") Then
                    _url = New Uri(url.ToString & "/")
                Else
                    _url = url
                End If
            End If

            _logger = New Logger(Deployment.Deploy("Inet.txt"), Not _duringStart)
            _connector = New Connector(_logger, Preferences.ProxyConfiguration)

            If _duringStart Then
                _connector.QuickMode = True
            End If

            ' The progress bar may be Nothing, so the callback is attached only when it exists.
            If Main.ProgressBar IsNot Nothing Then
                _connector.ProgressCallback = AddressOf Main.ProgressBar.ShowInterrupted
            End If

        End Sub

        Public Property ProgressCallback() As Progress
            Get
                If _connector Is Nothing Then
                    Return Nothing
                End If
                Return _connector.ProgressCallback
            End Get
            Set(value As Progress)
                If _connector IsNot Nothing Then
                    _connector.ProgressCallback = value
                End If
            End Set
        End Property

        Public ReadOnly Property ExtraInfo() As String
            Get
                Return _extraInfo
            End Get
        End Property

        Public ReadOnly Property Info() As String
            Get
                If _cnaVersion Is Nothing Then
                    Return Nothing
                End If
                Return _cnaVersion.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Returns False when v1 is Nothing and True when v2 is Nothing. Otherwise allowGE chooses
        ''' between &gt;= and a strict &gt;. A string that Version cannot parse is reported and
        ''' yields False, unless the exception is critical.
        ''' </summary>
        Private Function FirstVersionIsHigher(v1 As String, v2 As String, allowGE As Boolean) As Boolean

            Try

                If v1 Is Nothing Then
                    Return False
                End If
                If v2 Is Nothing Then
                    Return True
                End If

                Dim version1 As New Version(v1)
                Dim version2 As New Version(v2)

                If _duringStart Then
                    allowGE = True
                    If Not version1 >= version2 AndAlso version1.Build = version2.Build AndAlso version1.Major = version2.Major AndAlso version1.MajorRevision = version2.MajorRevision AndAlso version1.Minor = version2.Minor Then
                        Return True
                    End If
                End If

                If allowGE Then
                    Return version1 >= version2
                End If
                If version1 = version2 Then
                    Return False
                End If
                Return version1 > version2
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns the value of the first line that starts with "IniVersion=". The value is
        ''' trimmed, each "-" becomes "." and each "V" is removed, so " V8-1-2 " gives "8.1.2". The
        ''' result is Nothing for a missing file, for no such line, or for a non-critical read
        ''' error.
        ''' </summary>
        Private Function IniVersion(fileName As String) As String

            If Not IO.File.Exists(fileName) Then
                Return Nothing
            End If

            Dim sr As IO.StreamReader = Nothing

            Try
                sr = New IO.StreamReader(fileName, System.Text.Encoding.Default, True)
                Dim line = sr.ReadLine()
                Do Until line Is Nothing
                    If line.StartsWith("IniVersion=") Then
                        Dim version = line.Substring("IniVersion=".Length).Trim.Replace("-"c, "."c).Replace("V", String.Empty)
                        _logger.Log("Version of " & fileName & "=" & version)
                        ' Returning from inside the Try is fine, because the Finally block still
                        ' closes the reader.
                        Return version
                    End If
                    line = sr.ReadLine()
                Loop
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return Nothing
            Finally
                If sr IsNot Nothing Then
                    sr.Close()
                    sr = Nothing
                End If
            End Try

            _logger.Log("No version in " & fileName)
            Return Nothing

        End Function

        ''' <summary>
        ''' Connects if needed, remembering that it did so for Dispose. It downloads address,
        ''' resolved under _url, into the temp file "unlocker.info" and appends that file's text to
        ''' payload. The temp file is deleted only on success, and a failed download returns False
        ''' without touching payload.
        ''' </summary>
        Public Function GetFileData(address As String, ByRef payload As String) As Boolean

            If _url Is Nothing Then
                Return False
            End If

            If Not _connector.Connected Then
                If Not _connector.Connect() Then
                    Message.ShowWarning("CouldNotConnect")
                    Return False
                End If
                _connectionForced = True
            End If

            Dim r As IO.StreamReader = Nothing

            Try

                Dim file = IO.Path.Combine(IO.Path.GetTempPath, "unlocker.info")

                If Not _connector.DownloadFile(New Uri(_url, address), file, False) Then
                    Return False
                End If

                r = New IO.StreamReader(file, System.Text.Encoding.Default, True)

                Dim s = String.Empty

                ' The first pass appends the empty s. Each later pass appends the line read before
                ' it, so lines "ab" and "cd" add "abcd": the line breaks are dropped and any
                ' existing payload text is kept in front.
                Do
                    payload += s
                    s = r.ReadLine()
                Loop While s IsNot Nothing

                r.Close()

                IO.File.Delete(file)

                Return True

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return False
            Finally
                If r IsNot Nothing Then
                    r.Close()
                    r = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Needs a connection that is already open and never dials one itself. It returns True when
        ''' the server version is higher than the deployed one, or when the safety net offers a
        ''' version that is not lower.
        ''' </summary>
        Public Function UpgradeAvailable() As Boolean

            _upgradeAvailable = False
            _cnaVersion = Nothing

            If _url Is Nothing Then
                Return False
            End If
            If Not _connector.Connected Then
                Return False
            End If

            Try

                ' Prepare may already switch _url to SafetyUrl and fill _cnaVersion.
                If Not Prepare() Then
                    Return False
                End If

                Dim curVersion = IniVersion(Deployment.Deploy("Idep.ini"))

                ' This branch is taken when the local version is unknown, or is at least the
                ' server version. The safety net is then tried. Example: local 8.1.0 and primary
                ' 8.1.0 with safety net 8.2.0 switch _url and report True. A Nothing curVersion
                ' makes FirstVersionIsHigher False, so any readable safety-net version is
                ' accepted.
                If curVersion Is Nothing OrElse FirstVersionIsHigher(curVersion, _cnaVersion, True) Then
                    If Not _safetyNetFound Then

                        Dim file = IO.Path.Combine(IO.Path.GetTempPath, "idep.ini")

                        If _connector.DownloadFile(New Uri(SafetyUrl & "idep.ini"), file, True) Then
                            Dim safetyNetVersion = IniVersion(file)
                            If safetyNetVersion IsNot Nothing AndAlso Not FirstVersionIsHigher(curVersion, safetyNetVersion, True) Then
                                _url = New Uri(SafetyUrl)
                                _cnaVersion = safetyNetVersion
                                _upgradeAvailable = True
                                Return True
                            End If
                            _safetyNetFound = True
                        End If

                    End If
                    Return False
                End If

                _upgradeAvailable = True

                Return True

            Finally

                ' Runs on every exit from inside the Try, including a failed Prepare. It does not
                ' run on the two early returns above.
                Operations.Support.ReleaseLock()

            End Try

        End Function

        ''' <summary>
        ''' The result is True only when _cnaVersion has been read from a downloaded idep.ini. The
        ''' download order decides which URL later steps use, because _url may be replaced by
        ''' SafetyUrl here.
        ''' </summary>
        Private Function Prepare() As Boolean

            _safetyNetFound = False

            If _url Is Nothing Then
                Return False
            End If
            If Not Operations.Support.MaintenanceOperationPossible("CheckForUpgrades", Not _duringStart) Then
                Return False
            End If

            If Not _connector.Connected Then
                If Not _connector.Connect() Then
                    If Not _duringStart Then
                        Message.ShowWarning("CouldNotConnect")
                    End If
                    Return False
                End If
                _connectionForced = True
            End If

            Dim idepIni = IO.Path.Combine(IO.Path.GetTempPath, "idep.ini")
            Dim getRelease = IO.Path.Combine(IO.Path.GetTempPath, "GetRelease.exe")
            ' A marker file named with the current year is looked for on the primary server. If it
            ' is present, only the safety net is used. If the safety net has no idep.ini, the
            ' check stops with ServerUpdateInProgress. The name is built the same way at both
            ' places.
            Dim doNotUseYet = IO.Path.Combine(IO.Path.GetTempPath, "do_not_use_yet_" & DateTime.Now.Year & " .txt")
            ' These deletions make the File.Exists check on idepIni below reflect only this run's
            ' downloads. The deleted GetRelease.exe also forces PerformInstallation to fetch a
            ' fresh copy.
            DeleteFile(idepIni)
            DeleteFile(getRelease)
            DeleteFile(doNotUseYet)

            If _connector.DownloadFile(New Uri(_url, "do_not_use_yet_" & DateTime.Now.Year & " .txt"), doNotUseYet, False) Then
                If _connector.DownloadFile(New Uri(SafetyUrl & "idep.ini"), idepIni, False) Then
                    _safetyNetFound = True
                    _url = New Uri(SafetyUrl)
                Else
                    Dim serverUpdate = Localisation.ResourceManager.GetCaption("ServerUpdateInProgress")
                    If Not _duringStart Then
                        Message.ShowWarning("NoUpgradeAvailable", serverUpdate)
                    End If
                    Return False
                End If
            End If

            ' Without the marker, the primary idep.ini is tried first and the safety net second.
            ' If both fail, idepIni stays absent and the zip route below runs.
            If Not _safetyNetFound Then
                If Not _connector.DownloadFile(New Uri(_url, "idep.ini"), idepIni, False) Then
                    If _connector.DownloadFile(New Uri(SafetyUrl & "idep.ini"), idepIni, False) Then
                        _safetyNetFound = True
                        _url = New Uri(SafetyUrl)
                    End If
                End If
            End If

            ' The message file for the user's language comes from whichever URL was chosen above.
            ' Its text becomes _extraInfo, which Install shows in its confirmation and in the
            ' NoUpgradeAvailable warning. Read errors are only logged.
            Dim messageName = "Message_" & Culture.EU.ConvertLanguage(Deployment.Language) & ".txt"
            Dim messageLang = IO.Path.Combine(IO.Path.GetTempPath, messageName)
            DeleteFile(messageLang)

            _extraInfo = Nothing

            If _connector.DownloadFile(New Uri(_url, messageName), messageLang, False) Then
                Dim reader As IO.StreamReader = Nothing
                Try
                    reader = New IO.StreamReader(messageLang, System.Text.Encoding.Default)
                    _extraInfo = reader.ReadToEnd()
                Catch ex As Exception
                    If Handler.IsCritical(ex) Then Throw
                    'Ik wil geen EH.AppException
                    EH.Handler.Log(ex, messageName)
                Finally
                    If reader IsNot Nothing Then
                        reader.Dispose()
                    End If
                End Try
            End If

            ' In start mode this gives up silently. Otherwise the zip is offered only when the
            ' WantToDownloadZIP text is non-empty, does not start with SKIP and differs from its
            ' own key. In any of those three cases, a warning is shown instead.
            If Not IO.File.Exists(idepIni) Then
                If _duringStart Then
                    Return False
                End If
                Dim wantToDownloadZIP = Localisation.ResourceManager.GetMessage("WantToDownloadZIP")
                If wantToDownloadZIP IsNot Nothing Then
                    wantToDownloadZIP = wantToDownloadZIP.Trim()
                End If
                If String.IsNullOrEmpty(wantToDownloadZIP) OrElse wantToDownloadZIP.StartsWith("SKIP", StringComparison.OrdinalIgnoreCase) OrElse wantToDownloadZIP = "WantToDownloadZIP" Then
                    Message.ShowWarning("CantDownloadUpgrade", "idep.ini")
                    Return False
                End If
                If Not Message.ConfirmYes("WantToDownloadZIP") Then
                    Return False
                End If
                ' DownloadFullZip returns False on every path, so Prepare fails and no
                ' installation follows. TopMost is reset in Finally even if it throws.
                Try
                    Message.TopMost = True
                    Return DownloadFullZip()
                Finally
                    Message.TopMost = False
                End Try
            End If

            _cnaVersion = IniVersion(idepIni)

            If _cnaVersion Is Nothing Then
                If Not _duringStart Then
                    Message.ShowWarning("CantDownloadUpgrade", "idep.ini [IniVersion=?]")
                End If
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Saves the media zip to the first free name on the desktop. Example: if IDEPCN8_Media.zip
        ''' and IDEPCN8_Media_1.zip exist, counter runs 0, 1, 2 and the target is
        ''' IDEPCN8_Media_2.zip. If the download fails, the URL is opened with Open so the user can
        ''' fetch the file.
        ''' </summary>
        Private Function DownloadFullZip() As Boolean

            Dim counter As Integer
            Dim fileName As String
            Dim target As String

            Do
                If counter = 0 Then
                    fileName = "IDEPCN8_Media.zip"
                Else
                    fileName = "IDEPCN8_Media_" & counter & ".zip"
                End If
                target = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), fileName)
                counter += 1
            Loop While IO.File.Exists(target)

            Dim uri = New Uri(_url, "idepcn8_media.zip")

            ' Even a successful download returns False, so the caller does not go on to install.
            If _connector.DownloadFile(uri, target, False) Then
                Message.ShowInformation("DownloadedZIP", fileName)
                Return False
            End If

            Try
                SystemSupport.Utility.Open(uri.ToString)
                Message.ShowInformation("DownloadZIPYourself")
            Catch ex As Exception
                Message.ShowWarning("CantDownloadUpgrade", uri.ToString & " [browser?]")
                EH.Handler.Log(ex, uri.ToString)
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
                Return False
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Outside start mode it first saves the work area and closes all forms and the context,
        ''' stopping if either refuses. GetRelease.exe then gets "/l &lt;language&gt; /t "&lt;base
        ''' directory&gt;"" plus /u for an upgrade or /f otherwise. Only exit code 0 counts as
        ''' success.
        ''' </summary>
        Private Function PerformInstallation(upgrade As Boolean) As Boolean

            If Not _duringStart Then
                Screens.WorkArea.Save()
                If Not ViewX.Manager.CloseAllForms() Then
                    Return False
                End If
                If Not Context.OverallContext.FullClosedown() Then
                    Return False
                End If
            End If

            Dim toggle As String

            If upgrade Then
                toggle = "/u"
            Else
                toggle = "/f"
            End If

            Dim success As Boolean

            Try

                Dim params = String.Format(Globalization.CultureInfo.InvariantCulture, "/l {0} /t ""{1}"" {2}", Culture.EU.ConvertLanguage(Deployment.Language), Deployment.BaseDirectory, toggle)

                _logger.Log("Executing GetRelease " & params)

                Dim exitcode = 0
                Dim getRelease = IO.Path.Combine(IO.Path.GetTempPath, "GetRelease.exe")
                ' An existing GetRelease.exe in the temp folder is reused. After Prepare it has
                ' been deleted, so it is downloaded again from _url.
                If Not IO.File.Exists(getRelease) Then
                    If Not _connector.DownloadFile(New Uri(_url, "getrelease.exe"), getRelease, False) Then
                        Message.ShowWarning("CantDownloadUpgrade", "GetRelease.exe / Setup.exe")
                        Return False
                    End If
                End If

                If Not CreateProcess(getRelease, params, exitcode) Then
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("CheckForUpgrades_BE", "IDEP"))
                    Else
                        Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("CheckForUpgrades", "IDEP"))
                    End If
                    _logger.Log("Could not execute GetRelease - see log\IDEP_*.txt")
                    success = False
                Else
                    _logger.Log("Executed GetRelease " & exitcode)
                    If exitcode = 0 Then
                        success = True
                    Else
                        Message.ShowWarning("UpgradeCanceled")
                        success = False
                    End If
                End If

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                success = False
            End Try

            ' After a failure outside start mode, the application is brought back from the
            ' closedown performed above.
            If Not success AndAlso Not _duringStart Then
                Context.OverallContext.RestartAfterClosedown()
            End If

            Return success

        End Function

        ''' <summary>
        ''' Turns logging on. A prior successful UpgradeAvailable only needs the maintenance check;
        ''' otherwise Prepare runs. With checkForUpgrades True, a local version that is at least the
        ''' server's blocks the install. With False, only a strictly higher local version blocks, so
        ''' 8.1.0 against 8.1.0 reinstalls with /f.
        ''' </summary>
        Public Function Install(checkForUpgrades As Boolean) As Boolean

            _logger.Logging = True

            If _upgradeAvailable AndAlso _cnaVersion IsNot Nothing Then
                If Not Operations.Support.MaintenanceOperationPossible("CheckForUpgrades") Then
                    Return False
                End If
            Else
                If Not Prepare() Then
                    Return False
                End If

            End If

            Dim curVersion = IniVersion(Deployment.Deploy("Idep.ini"))

            If curVersion IsNot Nothing AndAlso FirstVersionIsHigher(curVersion, _cnaVersion, checkForUpgrades) Then
                Message.ShowWarning("NoUpgradeAvailable", _extraInfo)
                Return False
            End If

            ' Confirmation is asked only when upgrading, outside start mode, and when the server
            ' sent a message text.
            If checkForUpgrades AndAlso Not String.IsNullOrEmpty(_extraInfo) AndAlso Not _duringStart AndAlso Not Message.Confirm("InstallUpgrade", Info, _extraInfo) Then
                Return False
            End If

            Return PerformInstallation(checkForUpgrades)

        End Function

        ''' <summary>
        ''' The caller must disconnect in Sharing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposing Then
                Return
            End If

            ' The maintenance lock and the progress bar are reset here as well, so an instance
            ' dropped after Prepare still frees them.
            Operations.Support.ReleaseLock()
            If Main.ProgressBar IsNot Nothing Then
                Main.ProgressBar.Reset()
            End If

            If _connector IsNot Nothing Then
                ' Disconnects only when this instance connected. If disconnecting fails, the user
                ' is asked to do it and the flag stays True.
                If _connectionForced Then
                    If Not _connector.Disconnect() Then
                        Message.ShowInformation("PleaseDisconnect")
                    Else
                        _connectionForced = False
                    End If
                End If
                _connector.Dispose()
                _connector = Nothing
            End If
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
