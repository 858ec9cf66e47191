' Checks an MDAC installation and re-registers its components. Initialise picks the Common Files
' folder from three sources: the registry, the CommonProgramFiles special folder and an optional
' user override. It then logs the MDAC version values from the registry and runs each entry of
' _dlls through CheckFile, which tests the file with FileVersion and queues files that pass into
' _registrables. CheckAndFix later hands each queued file to regsvr32 through Fix. All state is
' shared, so OverrideDirectory must be set before Initialise, CheckAndFix needs Initialise to have
' run, and Terminate, which drops the Gui, comes last.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports MdacFix.EH
Imports MdacFix.Configuration
Imports MdacFix.SystemSupport.VersionInfo
Imports Microsoft.Win32

Public NotInheritable Class Core
  Private Shared _commonFilesDir As String
  Private Shared _windowsSystemDir As String
  Private Shared _gui As Gui
  Private Shared _override As String
  Private Shared _isVista As Boolean

  ''' <summary>
  ''' Full paths of the files whose version passed in CheckFile; these are the only files
  ''' CheckAndFix registers. Each Initialise call starts a new list.
  ''' </summary>
  Private Shared _registrables As ArrayList
  ''' <summary>
  ''' Paths relative to the Common Files folder; CheckFile replaces the "&lt;system&gt;" marker with
  ''' the Windows system folder.
  ''' </summary>
  Private Shared _dlls As String() = { _
"Microsoft Shared\DAO\dao360.dll", _
"MSSoap\Binaries\mssoap1.dll", _
"MSSoap\Binaries\wisc10.dll", _
"System\ado\msado15.dll", _
"System\ado\msadomd.dll", _
"System\ado\msador15.dll", _
"System\ado\msadox.dll", _
"System\ado\msadrh15.dll", _
"System\ado\msjro.dll", _
"System\msadc\msadce.dll", _
"System\msadc\msadcf.dll", _
"System\msadc\msadco.dll", _
"System\msadc\msadds.dll", _
"System\msadc\msdaprst.dll", _
"System\msadc\msdarem.dll", _
"System\msadc\msdfmap.dll", _
"System\Ole DB\msdadc.dll", _
"System\Ole DB\msdaenum.dll", _
"System\Ole DB\msdaer.dll", _
"System\Ole DB\msdaora.dll", _
"System\Ole DB\msdaosp.dll", _
"System\Ole DB\msdaps.dll", _
"System\Ole DB\msdasc.dll", _
"System\Ole DB\msdasql.dll", _
"System\Ole DB\msdatt.dll", _
"System\Ole DB\msdaurl.dll", _
"System\Ole DB\msxactps.dll", _
"System\Ole DB\oledb32.dll", _
"System\Ole DB\oledb32r.dll", _
"System\Ole DB\sqloledb.dll", _
"System\Ole DB\sqlxmlx.dll", _
"<system>\msjetoledb40.dll"}

  Private Sub New()
    ' pure static class
  End Sub

  ''' <summary>
  ''' Only Initialise reads this, so a value set after Initialise has no effect until Initialise
  ''' runs again.
  ''' </summary>
  Public Shared Property OverrideDirectory() As String
    Get
      Return _override
    End Get
    Set(ByVal value As String)
      _override = value
    End Set
  End Property

  Public Shared Sub Initialise(ByVal guiForm As Gui)
    _gui = guiForm

    ' Only major version 6 sets the flag. It decides which version ranges FileVersion accepts and
    ' which missing files CheckFile logs as absent rather than missing.
    _isVista = System.Environment.OSVersion.Version.Major = 6
    If (_isVista) Then
      _gui.Log("This is Windows Vista (or higher)")
    End If

    ' The service pack name is logged only when the registry holds a non-empty value.
    Dim name As String = RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CSDVersion")
    If (name IsNot Nothing AndAlso name.Length > 0) Then
      _gui.Log(name)
    End If

    _registrables = New ArrayList()

    Try
      _gui.Log("Determine Common Program Files")
      _gui.Indent()
      Dim programFiles As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
      Dim commonFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
      Dim env_cfiles As String = Environment.GetEnvironmentVariable("CommonProgramFiles")
      _windowsSystemDir = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
      ' Takes the drive root of the system folder, so "C:\Windows\system32" gives "C:\Program
      ' Files\Common Files"; an empty system folder gives an empty root. This value is only logged
      ' and compared, never used as the folder to check.
      Dim default_cfiles As String = Path.Combine(Left(_windowsSystemDir, 3), "Program Files\Common Files")
      _commonFilesDir = GetStringFromLocalMachine("SOFTWARE\Microsoft\Windows\CurrentVersion", "CommonFilesDir")
      _gui.Log("PROGRAM_FILES         (Env)  = " + programFiles)
      _gui.Log("CommonProgramFiles    (Reg)  = " + _commonFilesDir)
      _gui.Log("COMMON_PROGRAM_FILES  (Env)  = " + commonFiles)
      _gui.Log("%CommonProgramFiles%  (Env%) = " + env_cfiles)
      _gui.Log("Common Program Files  (DFLT) = " + default_cfiles)
      ' Compares the two paths ignoring case, with the invariant culture.
      If (String.Compare(commonFiles, default_cfiles, True, CultureInfo.InvariantCulture) = 0) Then
        _gui.Log("Default common program files used")
      Else
        _gui.Log("*NON* Default common program files used")
      End If
      ' On a mismatch the special folder wins over the registry value, and the GUI is alerted.
      If (String.Compare(commonFiles, _commonFilesDir, True, CultureInfo.InvariantCulture) <> 0) Then
        _gui.Log("MISMATCH DETECTED we'll assume system call prevails!")
        _gui.Log("ASSUMING " + commonFiles)
        _commonFilesDir = commonFiles
        _gui.Alert()
      Else
        _gui.Log("Registry and Environment agree on Common Program Files")
      End If
      ' An override that exists replaces both earlier choices; one that does not exist is only
      ' logged, and the earlier choice stays.
      If (_override IsNot Nothing) Then
        _gui.Log(String.Empty)
        If (Directory.Exists(_override)) Then
          _gui.Log("USING USER SUPPLIED DIRECTORY")
          _gui.Log(" " + _override)
          ' Its full path: Mono maps the backslashes of the file names only in a rooted path.
          _commonFilesDir = Path.GetFullPath(_override)
        Else
          _gui.Log("USER SUPPLIED DIRECTORY DOES NOT EXIST")
          _gui.Log(" " + _override)
        End If
        _gui.Log(String.Empty)
      End If
      _gui.Log(String.Empty)
      _gui.Exdent()

      _gui.Log("Determine MDAC Version")
      _gui.Indent()
      ' These values are only logged. A missing FullInstallVer raises an alert; a missing Version
      ' does not.
      Dim versionText As String = GetStringFromLocalMachine("SOFTWARE\Microsoft\DataAccess", "FullInstallVer")
      If (versionText Is Nothing OrElse versionText.Length = 0) Then
        _gui.Log("MISSING FullInstallVer")
        _gui.Alert()
      Else
        _gui.Log("FullInstallVer = " + versionText)
      End If
      versionText = GetStringFromLocalMachine("SOFTWARE\Microsoft\DataAccess", "Version")
      If (versionText Is Nothing OrElse versionText.Length = 0) Then
        _gui.Log("MISSING Version")
      Else
        _gui.Log("Version = " + versionText)
      End If
      _gui.Log(String.Empty)
      _gui.Log(String.Empty)
      _gui.Exdent()

      _gui.Log("Checking DLLs")
      _gui.Indent()
      For Each filename As String In _dlls
        CheckFile(filename)
      Next filename
      _gui.Exdent()

    Catch ex As Exception
      ' Critical exceptions are wrapped and rethrown. Others are reported, and Initialise returns,
      ' so any DLL not yet checked is never queued.
      If (Handler.IsCritical(ex)) Then
        Throw (New AppException(ex))
      End If
      Handler.Report(ex)
      'better than crashing out without at least reporting why
    End Try
  End Sub

  Private Shared Sub CheckFile(ByVal filename As String)
    Try
      ' For example, "<system>\msjetoledb40.dll" becomes "C:\Windows\system32\msjetoledb40.dll".
      ' Because that path is rooted, Path.Combine returns it unchanged and ignores the Common
      ' Files folder; the other entries are appended to that folder.
      filename = filename.Replace("<system>", _windowsSystemDir)
      filename = Path.Combine(_commonFilesDir, filename)
      Dim basename As String = Path.GetFileNameWithoutExtension(filename)
      If (Not File.Exists(filename)) Then
        ' Missing files are never queued and raise no alert. On Vista the two SOAP files differ
        ' only in the log wording.
        If (_isVista AndAlso ((basename = "mssoap1") Or (basename = "wisc10"))) Then
          'These don't exist on Vista
          _gui.Log("ABSENT FILE: " + filename + ControlChars.CrLf)
        Else
          _gui.Log("MISSING FILE: " + filename + ControlChars.CrLf)
        End If
      Else
        _gui.Log(filename)
        _gui.Indent()
        Dim versionText As String = FileVersion(filename)
        If (versionText Is Nothing) Then
          _gui.Log("NO VERSION INFO!")
          _gui.FatalAlert()
        Else
          _gui.Log(versionText)
          ' FileVersion appends asterisks when a range check fails, so any "*" keeps the file out
          ' of _registrables and raises a fatal alert.
          If (versionText.IndexOf("*"c) >= 0) Then
            _gui.Log("INCORRECT VERSION!")
            _gui.FatalAlert()
          Else
            _registrables.Add(filename)
          End If
        End If
        _gui.Exdent()
        _gui.Log(String.Empty)
      End If
    Catch ex As Exception
      ' A non-critical exception for one file is reported, and the loop in Initialise carries on
      ' with the next file.
      If (Handler.IsCritical(ex)) Then
        Throw (New AppException(ex))
      End If
      Handler.Report(ex)
      'better than crashing out without at least reporting why
    End Try
  End Sub

  ''' <summary>
  ''' Builds "major.minor.build.private InternalName FileDescription" and picks the rule by the
  ''' file's internal name; a failed rule appends "***". Returns Nothing for an empty name, a
  ''' missing file or a non-critical exception.
  ''' </summary>
  Private Shared Function FileVersion(ByVal fileName As String) As String
    If (fileName Is Nothing OrElse fileName.Length = 0) Then Return Nothing
    Try
      If (Not File.Exists(fileName)) Then Return Nothing
      Dim fi As System.Diagnostics.FileVersionInfo = FileVersionInfo.GetVersionInfo(fileName)
      Dim versionText As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}.{3} {4} {5}", _
                      fi.FileMajorPart, fi.FileMinorPart, fi.FileBuildPart, _
                      fi.FilePrivatePart, fi.InternalName, fi.FileDescription)

      ' For example, on a non-Vista system an ADO file at 2.81 passes (major 2, minor at least
      ' 70), while one at 2.60 gets "***". On Vista only major 6 passes.
      Select Case fi.InternalName
        Case "ADO15", "ADORH15", "ADOR15", "ADOMD", "JRO21", _
             "msdasc.dll", "msdaora.dll", "msADOX", "msdasql.dll", "msdaenum.dll", _
             "msdaer.dll", "msdaosp.dll", "msadds.dll", "msdatt.dll", "msdadc.dll", _
             "msadce.dll", "msdaprst.dll", "msxactps.dll", "msdfmap.dll", "msadcf.dll", _
             "msadco.dll", "msdarem.dll", "msdaps.dll", "oledb32.dll", "oledb32r.dll", _
             "''~[20070234]", "msjro.dll", "msadrh15.dll", "msadox.dll", "msador15.dll", _
             "msado15.dll", "sqloledb.dll", "msadomd.dll", "sqlxmlx.dll"
          If (_isVista) Then
            If (fi.FileMajorPart <> 6 OrElse fi.FileMinorPart < 0) Then versionText += "***"
          Else
            If (fi.FileMajorPart <> 2 OrElse fi.FileMinorPart < 70) Then versionText += "***"
          End If
          ' Following are OK - stable
        Case "DAO360"
          If (fi.FileMajorPart <> 3 OrElse fi.FileMinorPart <> 60) Then versionText += "***"
        Case "MSSOAP1"
          If (fi.FileMajorPart <> 1) Then versionText += "***"
        Case "WiSC10"
          If (fi.FileMajorPart <> 1) Then versionText += "***"
        Case "msdaurl.dll"
          'Apparently this has (unbelievably) been removed from vista
          If (_isVista) Then
            If (fi.FileMajorPart <> 6 OrElse fi.FileMinorPart < 0) Then versionText += "***"
          Else
            If (fi.FileMajorPart <> 9) Then versionText += "***"
          End If
        Case "sqloledb"
          If (fi.FileMajorPart <> 2000) Then versionText += "***"
        Case "sqlxmlx"
          If (fi.FileMajorPart <> 2000) Then versionText += "***"
        Case "MSJETOLEDB40"
          If (fi.FileMajorPart <> 4) Then versionText += "***"
        ' An unknown internal name gets " [name] ***??", so that file is never registered. The
        ' exception is msjetoledb40, recognised by its file name, which gets the major-4 check and
        ' a warning.
        Case Else
          If (Path.GetFileNameWithoutExtension(fileName) = "msjetoledb40") Then
            If (fi.FileMajorPart <> 4) Then versionText += "***"
            _gui.Log("WARNING: Could not determine version info of 'msjetoledb40'")
          Else
            versionText += " [" + fi.InternalName + "] ***??"
          End If
      End Select
      Return versionText
    Catch ex As Exception
      ' After a non-critical exception the function falls through to return Nothing, which
      ' CheckFile treats as missing version info and marks with a fatal alert.
      Handler.Report(ex, fileName)
      If (Handler.IsCritical(ex)) Then Throw (New AppException(ex))
      'better than crashing out without at least reporting why
    End Try
    Return Nothing
  End Function

  Public Shared Sub Terminate()
    _gui = Nothing
  End Sub

  ''' <summary>
  ''' Registers one file by running regsvr32 silently on the quoted path, waits for it to exit, and
  ''' logs success only for exit code 0. A missing file returns after the FIXING line and before
  ''' Indent, so the indentation stays balanced.
  ''' </summary>
  Private Shared Sub Fix(ByVal filename As String)
    If (filename Is Nothing OrElse filename.Length = 0) Then Return
    Dim proc As Process = Nothing
    Try
      _gui.Log("FIXING: " + filename)
      If (Not File.Exists(filename)) Then Return
      _gui.Indent()

      proc = New Process()
      proc.StartInfo.WorkingDirectory = Environment.CurrentDirectory
      proc.StartInfo.FileName = "regsvr32"
      proc.StartInfo.Arguments = " /s """ + filename + """"
      proc.StartInfo.WindowStyle = ProcessWindowStyle.Normal

      proc.Start()
      proc.WaitForExit()
      If (proc.ExitCode = 0) Then
        _gui.Log("REGISTER OK")
      Else
        _gui.Log("REGSVR32 returned " & proc.ExitCode)
      End If
      _gui.Log(String.Empty)
      _gui.Exdent()
    Catch ex As Exception
      Handler.Report(ex, filename)
      If (Handler.IsCritical(ex)) Then Throw (New AppException(ex))
      'better than crashing out without at least reporting why
    Finally
      ' Runs whether registration succeeded, failed or threw, and disposes the process if one was
      ' created.
      If (proc IsNot Nothing) Then
        proc.Dispose()
        proc = Nothing
      End If
    End Try
  End Sub

  Public Shared Sub CheckAndFix()
    Try
      ' When CheckFile queued no file, for example because every version check failed, the message
      ' is logged and nothing is registered.
      If (_registrables Is Nothing OrElse _registrables.Count = 0) Then
        _gui.Log("NO FILES FOUND THAT CAN BE REPAIRED")
      Else
        _gui.Log("FIXING REGISTRATION")
        _gui.Indent()
        For Each filename As String In _registrables
          Fix(filename)
        Next
        _gui.Log(String.Empty)
        _gui.Exdent()
        _gui.Log(String.Empty)
        _gui.Log("FINISHED")
      End If
    Catch ex As Exception
      Handler.Report(ex)
      If (Handler.IsCritical(ex)) Then Throw (New AppException(ex))
      'better than crashing out without at least reporting why
    End Try
  End Sub

  ''' <summary>
  ''' The invariant culture keeps the pattern's slashes and 24-hour time as written, whatever the
  ''' user's locale; a space follows the time.
  ''' </summary>
  Public Shared Function Stamp() As String
    Return DateTime.Now.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture) + " "
  End Function

  ''' <summary>
  ''' Returns True when the caller may swallow the exception. Argument, access and disposed errors
  ''' are reported or logged and marked ignored, a SecurityException is only reported, and other
  ''' non-critical exceptions pass silently. Returns False only for critical exceptions, which the
  ''' caller wraps and rethrows.
  ''' </summary>
  Private Shared Function HandleCommonExceptions(ByVal ex As Exception, ByVal ParamArray parameters() As Object) As Boolean
    If (TypeOf (ex) Is ArgumentNullException) Then
      Handler.Report(ex, parameters)
      Handler.Ignore(ex)
    ElseIf (TypeOf (ex) Is ArgumentException) Then
      Handler.Report(ex, parameters)
      Handler.Ignore(ex)
    ElseIf (TypeOf (ex) Is UnauthorizedAccessException) Then
      Handler.Report(ex, parameters)
      Handler.Ignore(ex)
    ElseIf (TypeOf (ex) Is ObjectDisposedException) Then
      Handler.Log(ex, parameters)
      Handler.Ignore(ex)
    ElseIf (TypeOf (ex) Is SecurityException) Then
      Handler.Report(ex, parameters)
    ElseIf (Handler.IsCritical(ex)) Then
      Handler.Report(ex, parameters)
      Return (False)
    End If
    Return (True)
  End Function

  ''' <summary>
  ''' Reads a value under HKEY_LOCAL_MACHINE as text. A missing key, a missing value or a swallowed
  ''' exception gives Nothing.
  ''' </summary>
  Private Shared Function GetStringFromLocalMachine(ByVal name As String, ByVal value As String) As String
    Try
      Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(name)
      If (key Is Nothing) Then Return Nothing
      Dim data As Object = key.GetValue(value, Nothing)
      key.Close()
      If (data Is Nothing) Then Return Nothing
      Return data.ToString()
    Catch ex As Exception
      ' The key path and value name travel with the AppException as its parameters.
      If (Not HandleCommonExceptions(ex, name, value)) Then Throw (New AppException(ex, name, value))
    End Try
    Return Nothing
  End Function

End Class
