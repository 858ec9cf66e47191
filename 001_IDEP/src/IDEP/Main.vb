' Drives the desktop application's start-up and shutdown from a class that is never instantiated.
' Main checks permissions, and ApplicationMain prepares shared services, hands over to a newer
' downloaded executable if there is one, and then calls RunSession in a loop: exit code 0 starts
' another session, and any other code ends the process. Each session logs in from the command line
' or a dialog, moves the current, _new and _old member-state directories into place, inflates
' zipped deployment files, checks the database libraries, upgrades data if needed and runs the
' main window until it closes. A Finally block then releases everything. Steps share state only
' through the Shared fields, so Login or ParseCommandLine must run before Deployment.Initialise
' and before anything that reads the member state, language or user.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Threading
Imports ADODB

Namespace IDEP
Public NotInheritable Class Main

  ''' <summary>
  ''' The constructor is private so that no instance can be made; every member is Shared.
  ''' </summary>
  Private Sub New()
    ' Dummy to prevent instantiation
  End Sub

#Region "Shared members"
  ''' <summary>
  ''' Application name. It is also the default user name and password for a started executable, the
  ''' user tried for password-less login and the resource section for message captions.
  ''' </summary>
  Private Const IdepApplication As String = "IDEP"
  Private Const Cn8Application As String = "CN8"

  ''' <summary>
  ''' Credentials come from the command line or the login dialog. TestAndStartTngVersion passes them
  ''' on when it starts another executable.
  ''' </summary>
  Private Shared _username As String
  Private Shared _password As String
  ''' <summary>
  ''' PSI identifier from the sixth command-line argument of a normal start. SetStartPsi prefers it
  ''' unless it begins with "-".
  ''' </summary>
  Private Shared _userData As String
  Private Shared _language As Culture.EU.Language
  Private Shared _memberState As Culture.EU.MemberState
  Private Shared _superUser As Boolean
  Private Shared _consultOnly As Boolean
  ''' <summary>
  ''' Set from the login dialog's recovery result for the current member state. RunSession then
  ''' warns the user, showing this text in brackets.
  ''' </summary>
  Private Shared _recovered As String
  Private Shared _cn8Mode As Boolean
  ''' <summary>
  ''' CN8 browse year and code from the command line. A year of 0 means none was given, and then
  ''' only member state and language are passed to a started CN8 executable.
  ''' </summary>
  Private Shared _cn8Year As Integer
  Private Shared _cn8Code As String
  Private Shared _cn8Language As Culture.EU.Language
  ''' <summary>
  ''' True when directories for more than one member state exist. After the main window closes,
  ''' RunSession then returns 0, so a new session with a fresh login follows.
  ''' </summary>
  Private Shared _multiMs As Boolean
  Private Shared _splash As Screens.Splash
  ''' <summary>
  ''' Set by a "-quick" sixth argument. It suppresses the DifferentSymbols notice and is handed to
  ''' the main window.
  ''' </summary>
  Private Shared _quickStart As Boolean
  ''' <summary>
  ''' Set when the command line alone passed login. After the main window closes, the process then
  ''' ends instead of offering another session.
  ''' </summary>
  Private Shared _commandLineOk As Boolean
  ''' <summary>
  ''' Cleared at the start of every UpgradeIfNeeded and set only when an upgrade was actually run.
  ''' </summary>
  Private Shared _upgraded As Boolean
  ''' <summary>
  ''' Read from the feature settings in RetrieveSettings; UpgradeAtStartup only checks for updates
  ''' when it is True.
  ''' </summary>
  Private Shared _cfuDuringStart As Boolean
  ''' <summary>
  ''' Set after an accepted start-up upgrade so that the next RunSession reuses the current
  ''' credentials instead of showing the login dialog. It is cleared again once that session reaches
  ''' the upgrade check.
  ''' </summary>
  Private Shared _restart As Boolean
  ''' <summary>
  ''' Derived in RetrieveSettings from a local-machine registry value; it is False when that value
  ''' is missing.
  ''' </summary>
  Private Shared _isClient As Boolean

  ''' <summary>
  ''' Indicates whether the application has been restarted by the maintenance modules
  ''' </summary>
  Public Shared ReadOnly Property Upgraded() As Boolean
    Get
      Return _upgraded
    End Get
  End Property

  ''' <summary>
  ''' Indicates whether this is a client station or a stand-alone
  ''' </summary>
  Public Shared ReadOnly Property IsClient() As Boolean
    Get
      Return _isClient
    End Get
  End Property

  ''' <summary>
  ''' Indicates whether we are in CN8 mode
  ''' </summary>
  Public Shared ReadOnly Property Cn8Mode() As Boolean
    Get
      Return _cn8Mode
    End Get
  End Property
#End Region

#Region "MultiCompany code to be used during testing with the unit test fixtures."
' ReSharper disable UnusedMember.Public

  <Conditional("TEST_FIXTURES")> _
  Public Shared Sub Setup4Test( _
    ByVal lang As Culture.EU.Language, _
    ByVal full As Boolean)

    ' Builds the shared state that a session would otherwise set up, for use by unit tests.
    ' Because of the Conditional attribute, calls to this method are only compiled where
    ' TEST_FIXTURES is defined. The member state is fixed to DK, and the application-name user is
    ' made a superuser with full rights.
    InitialiseSingletons()   ' EH, ResourceSettings, Deployment

    _memberState = Culture.EU.MemberState.DK
    _language = lang

    ' Deployment must be initialised first, because Deploy("LogFile") resolves a path that depends
    ' on the member state and language.
    Deployment.Initialise(_memberState, _language)
    EH.Handler.Instance.LogFile = Deployment.Deploy("LogFile")

    _username = IdepApplication
    _superUser = True
    _consultOnly = False

    Context.OverallContext.Initialise( _
      _memberState, _username, _superUser, _consultOnly, False)
    Context.OverallContext.LoadAfterUpgradeData()

    CN8.Browser.Instance.Configure( _
      Nothing, Nothing, Deployment.BaseDirectory, Deployment.Language, False, True)

    ' RetrieveSettings reads the user id and member state from OverallContext, so it has to come
    ' after OverallContext.Initialise.
    RetrieveSettings()
    EH.Handler.Instance.SetGlobalHandlers()

    ' With full set, the same localisation, language, formatting and start-PSI steps run as in a
    ' real session.
    If full Then
      Localisation.ResourceManager.LoadGui()
      Localisation.Constants.Initialise()
      Localisation.Utility.Initialise()
      Localisation.Message.Initialise( _
        Localisation.ResourceManager.GetCaption("MessageNumber", IdepApplication))

      Context.LanguageContext.Initialise(Deployment.Instance)
      Context.LanguageContext.Load()

      Formatters.Initialise()
      Culture.Settings.Initialise()

      ' Creates the lock manager for the member-state directory. Teardown4Test disposes this same
      ' instance.
      Dim lm As FileSystem.LockManager = FileSystem.LockManager.Instance(Deployment.MemberStateDirectory)

      SetStartPsi()
    End If
  End Sub

  ''' <summary>
  ''' Undoes Setup4Test, roughly in reverse order. Like Setup4Test, calls to it are compiled away
  ''' unless TEST_FIXTURES is defined.
  ''' </summary>
  <Conditional("TEST_FIXTURES")> _
  Public Shared Sub Teardown4Test()
    FileSystem.LockManager.Instance(Deployment.MemberStateDirectory).Dispose()
    CN8.Browser.Instance.Dispose()
    Context.PsiContext.SetCurrentId(Nothing)
    Context.OverallContext.Clear()
    EH.Handler.Instance.Dispose()
  End Sub
' ReSharper restore UnusedMember.Public
#End Region

  Public Shared Property PreviewDialog() As Printing.PreviewDialog
    Get
      Return _pd
    End Get
    Set(ByVal value As Printing.PreviewDialog)
      _pd = value
    End Set
  End Property

  Public Shared Sub ClosePreviewDialogIfAllowed()
    ' Does nothing when no preview dialog has been registered.
    If _pd IsNot Nothing Then _pd.CloseIfAllowed()
  End Sub

  Private Shared _pd As Printing.PreviewDialog

  Public Shared ReadOnly Property ProgressBar() As _
      Gui.Controls.ProgressBarProvider
    Get
      ' Returns Nothing until RunGui creates the main window, and again after RunGui disposes it.
      Return If(_mdi Is Nothing, _
        Nothing, _
        _mdi.ProgressBar)
    End Get
  End Property

  Public Shared ReadOnly Property MainWindow() As Screens.Mdi
    Get
      Return _mdi
    End Get
  End Property

#Region "Main and Run"

  ''' <summary>
  ''' Exit code of a normal stop. ApplicationMain logs any other code that ends the session loop as
  ''' abnormal.
  ''' </summary>
  Private Const StopNormally As Integer = 1

  <STAThread()> _
  Public Shared Sub Main()
    ' When the permission check fails, the method returns without setting an exit code or
    ' disposing the error handler.
    If Not CodeAccessSecurity.Utility.CheckPermissions() Then Return
    ExitApplication(ApplicationMain())
  End Sub

  ''' <summary>
  ''' Returns the process exit code. It is -3 when the access probes fail, 0 when control was handed
  ''' to a forked executable or a non-critical exception escaped, and otherwise the code of the last
  ''' RunSession.
  ''' </summary>
  Private Shared Function ApplicationMain() As Integer
    Try
      If Not InitialiseSingletons() Then Return -3

      ' This must run before any session, because RunSession's final exit code depends on
      ' _multiMs.
      DetectMultiMs()

      ' True means another executable was started to replace this one, so this process exits with
      ' 0.
      If JuggleIdepExe() Then Return 0

      UpgradeUsers()

      Dim exitCode As Integer
      ' A session returning 0 (an accepted upgrade, or several member states installed) is
      ' followed by another session. Every other code leaves the loop.
      Do
        exitCode = RunSession()
      Loop While exitCode = 0

      If exitCode <> StopNormally Then
        EH.Handler.Log(Nothing, "Abnormal exit with code", exitCode)
      End If
      Return exitCode

    Catch ex As Exception
      ' Critical exceptions propagate. Others are reported and end the application with code 0.
      If EH.Handler.IsCritical(ex) Then Throw
      EH.Handler.Report(ex, "[TopLevel]")
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Until the deployment is known, the log goes to a file in the temporary folder. Only after both
  ''' access probes pass is it switched to the deployed log file. Returning False makes
  ''' ApplicationMain stop with -3.
  ''' </summary>
  Private Shared Function InitialiseSingletons() As Boolean
    EH.Handler.Instance.LogFile = Path.Combine(Path.GetTempPath, _
      IdepApplication & "_log")
    Configuration.UserSettings.ApplicationName = IdepApplication    ' For LanguageContext
    Dynamic.AssemblyLoader.SetupDomainHandlers()
    Localisation.ResourceManager.Initialise(Deployment.Instance)

    Dim ass As Configuration.ApplicationSettings = Configuration.ApplicationSettings.Instance
    Deployment.BaseDirectory = ass.BaseDirectory

    ' The error handler's probe runs first, and ProbeAcces only when that probe finds nothing. A
    ' non-Nothing string is the reason for refusing to start.
    Dim rr As String = EH.Handler.ProbeAccess()
    If rr Is Nothing Then rr = ProbeAcces()
    If rr IsNot Nothing Then
      ' If the localised NoAccess message is missing, the raw reason is shown under a fixed title.
      ' Otherwise the localised message is shown with the base directory.
      Dim m As String = Configuration.ResourceSettings.GetMessage1("NoAccess", Nothing)
      If m Is Nothing Then
        Localisation.Message.ShowError("Unauthorised Access", rr)
      Else
        Localisation.Message.ShowError(m, ass.BaseDirectory)
      End If
      Return False
    End If

    EH.Handler.Instance.LogFile = Deployment.Deploy("LogFile")

    ' Stop the periodical refresh function from the Caching.CacheManager
    ' as we are currently (temporarily) running within a single thread.
    Caching.CacheManager.SuspendPeriodicRefresh = True

    Dim fc As New Settings.FieldColours
    fc.Initialise()
    Return True
  End Function

  ''' <summary>
  ''' Checks that both the OLE DB provider and the ADODB COM interop work by opening the first
  ''' existing file among the EmptyDatabase, Psi and Local deployments. A False result does not stop
  ''' the session: RunSession switches the context to safe mode instead.
  ''' </summary>
  Private Shared Function CheckMdac() As Boolean
    Dim f As String = Deployment.Deploy("EmptyDatabase")
    If Not System.IO.File.Exists(f) Then
      f = Deployment.Deploy("Psi")
    End If
    If Not System.IO.File.Exists(f) Then
      f = Deployment.Deploy("Local")
    End If
    If Not System.IO.File.Exists(f) Then
      EH.Handler.Log(Nothing, "File does not exist", f)
      Localisation.Message.ShowError( _
        "FileDoesNotExist", f)
      Return False
    End If

    Dim oleDb As System.Data.OleDb.OleDbConnection = Nothing
    Dim adoConnection As Connection = Nothing

    Dim connString As String = Strings.Utility.ConstructConnectString(f, True)

    ' l records the last step reached, so a logged exception shows how far the check got.
    Dim l As String = "0"
    Try
      l = "Step 1"
      oleDb = New System.Data.OleDb.OleDbConnection(connString)
      oleDb.Open()
      If oleDb.State <> ConnectionState.Open Then
        EH.Handler.Log(Nothing, "Could not open OleDb.OleDbConnection", f)
        Localisation.Message.ShowError("MdacError", f, "[OleDb.OleDbConnection]")
        Return False
      End If
      oleDb.Dispose()
      oleDb = Nothing

      l = "Step 2"
      adoConnection = New Connection
      adoConnection.ConnectionString = connString
      adoConnection.Open()
      If adoConnection.State <> ObjectStateEnum.adStateOpen Then
        EH.Handler.Log(Nothing, "Could not open ADODB.Connection", f)
        Localisation.Message.ShowError("MdacError", f, "[ADODB.Connection]")
        Return False
      End If

      ' Setting and then clearing the active connection on a Recordset and a Command exercises
      ' those interop types as well. Failures surface as the exceptions caught below.
      l = "Step 3"
      Dim rs As New Recordset
      rs.ActiveConnection = adoConnection
      rs.ActiveConnection = Nothing

      l = "Step 4"
      Dim com As New Command
      com.ActiveConnection = adoConnection
      com.CommandText = "dummy"
      com.ActiveConnection = Nothing

      adoConnection.Close()
      adoConnection = Nothing

      l = "Step 5"
      Return True

    Catch tx As InvalidCastException
      EH.Handler.Log(tx, l & " [MDAC Interop]")
      Localisation.Message.ShowError("MdacError", f, "[MDAC Interop]")

    Catch io As InvalidOperationException
      EH.Handler.Log(io, l & " [MDAC Version]")
      Localisation.Message.ShowError("MdacError", f, "[MDAC Version]")
      Return False

    Catch nf As System.Runtime.InteropServices.COMException
      EH.Handler.Log(nf, l & "[MDAC Registration]")
      Localisation.Message.ShowError("MdacError", f, "[MDAC Registration]")
      Return False

    Catch f_ As FileNotFoundException
      EH.Handler.Log(f_, l & " [FileNotFoundException]")
      Localisation.Message.ShowError("WrapperError", f)

    Catch ex As Exception
      EH.Handler.Log(ex, l & "[MDAC Exception]")
      Localisation.Message.ShowError("MdacError", f, "[MDAC Exception]")
      If EH.Handler.IsCritical(ex) Then Throw
      Return False

    Finally
      ' Cleanup closes whatever is still open after an early return or an exception, then calls
      ' WaitForClosed before control goes back to the session. Errors here are reported rather
      ' than replacing the result.
      Try
        If adoConnection IsNot Nothing Then
          If adoConnection.State = ObjectStateEnum.adStateOpen Then
            adoConnection.Close()
          End If
          adoConnection = Nothing
        End If
        If oleDb IsNot Nothing Then
          oleDb.Dispose()
          oleDb = Nothing
        End If
        Jalvedor.Database.Utility.WaitForClosed()
      Catch ex As Exception
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
    End Try
  End Function

#End Region

#Region "Command line"
  ''' <summary>
  ''' Resets the login fields and fills them from the process arguments. A normal start reads user,
  ''' password, member state, language and user data; a first argument of "-cn8" switches to CN8
  ''' mode, with member state, language, year and code in positions 2 to 5. Returns True only when
  ''' both member state and language were recognised, which is what lets Login skip the dialog.
  ''' </summary>
  Private Shared Function ParseCommandLine() As Boolean
    _cn8Mode = False
    _userData = Nothing     ' Will be used for the selected PSI
    _username = Nothing
    _password = Nothing
    _memberState = Culture.EU.MemberState.Undefined
    _language = Culture.EU.Language.Undefined

    Dim args As String() = Environment.GetCommandLineArgs

    '  0. IdepTng full path (= Application.ExecutablePath)
    '  1. User name  or  -cn8
    '  2. Password
    '  3. Member State
    '  4. Language
    '  5. User Data

    If args.Length > 1 Then
      _username = args(1)
    End If

    If "-cn8".Equals(_username) Then

      ' If the first parameter is '-cn8' we are in CN8 mode.
      ' So either -cn8 or -cn8  MS  LANG
      ' or -cn8 MS LANG [year [code]]
      ' e.g. -cn8 DK EN 2005 AB
      _username = Nothing
      _cn8Mode = True

      If args.Length > 2 Then _memberState = Culture.EU.ConvertMemberState(args(2))
      If args.Length > 3 Then _language = Culture.EU.ConvertLanguage(args(3))

      ' The year text is parsed as a decimal and then converted to Int32.
      If args.Length > 4 Then _cn8Year = Convert.ToInt32(Jalvedor.Alternative.ToDecimal(args(4)))
      ' Only the first 8 characters of the code are kept.
      If args.Length > 5 Then _cn8Code = Strings.Utility.Left(args(5), 8)

    Else
      ' Other applications

      ' Read PsiId (UserData) as well to be able to use the SignOnDialog

      If args.Length > 2 Then _password = args(2)
      If args.Length > 3 Then _memberState = Culture.EU.ConvertMemberState(args(3))
      If args.Length > 4 Then _language = Culture.EU.ConvertLanguage(args(4))
      If args.Length > 5 Then _userData = args(5)
      ' "-quick" in the user-data position is a flag, not a PSI identifier, so it is removed from
      ' _userData.
      If "-quick".Equals(_userData) Then
        _userData = Nothing
        _quickStart = True
      End If
    End If

    ' And evaluates both sides without short-circuiting. For example, "user pass DK" with no
    ' language gives False, and Login then opens the dialog with DK already selected.
    Return (_language <> Culture.EU.Language.Undefined And _
      _memberState <> Culture.EU.MemberState.Undefined)
  End Function
#End Region

#Region "RunSession and helper members"
  Private Shared _mdi As Screens.Mdi
  Private Const IdepNew As String = "idepnew.exe"
  Private Const IdepOld As String = "idep.old"
  Private Const IdepExe As String = "idep.exe"

  ''' <summary>
  ''' Sets the exit code before tearing down the error handler and the message loop, so the code
  ''' survives the shutdown.
  ''' </summary>
  Private Shared Sub ExitApplication(ByVal exitCode As Integer)
    Environment.ExitCode = exitCode
    EH.Handler.Instance.Dispose()
    Application.Exit()
    GC.Collect(GC.MaxGeneration)
  End Sub

  ''' <summary>
  ''' Tests for write permission in the bin folder
  ''' </summary>
  ''' <returns>
  ''' Nothing if the bin is ok, else a message 
  ''' </returns>
  ''' <remarks>
  ''' We need this test, since the SearchAndReplaceUserControl copies a file
  ''' dunzip32.dll stored in the bin into the language folder.
  ''' This copy process will fail if we incorrectly set
  ''' file access rights with respect to the bin folder.
  '''   By using dunzip32.dll for this test the test becomes even more fool-proof.
  ''' </remarks>
  Private Shared Function ProbeAcces() As String
    ' A ".nocheck" file in the current directory disables the probe. An error while checking for
    ' that file also skips the probe.
    Try
      If File.Exists(".nocheck") Then Return Nothing
    Catch ex As Exception
      EH.Handler.Log(ex)
      If EH.Handler.IsCritical(ex) Then Throw
      Return Nothing
    End Try

    Try
      Const f As String = "dunzip32.dll"
      Dim fb As String = Path.Combine("bin", f)
      ' Without the DLL there is nothing to test with, so the probe passes.
      If Not File.Exists(fb) Then Return Nothing

      ' Setting and then clearing the ReadOnly attribute must both succeed for the bin folder to
      ' count as writable.
      If FileSystem.Utility.SetAttribute(fb, FileAttributes.ReadOnly) Then
        If FileSystem.Utility.ClearAttribute(fb, FileAttributes.ReadOnly) Then
          Return Nothing
        End If
      End If
      Return ("No access to " & fb)
    Catch ex As Exception
      EH.Handler.Log(ex)
      If EH.Handler.IsCritical(ex) Then Throw
      ' The exception message becomes the reason for refusing to start.
      Return ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Returns True when a user is known, either from the command line or from a confirmed login
  ''' dialog. It then sets the application name and the rights: CN8 sessions are always consult-only
  ''' without superuser rights. Returns False when the dialog is cancelled or fails, and RunSession
  ''' then ends with 1. The handler and the form are disposed in every case.
  ''' </summary>
  Private Shared Function Login() As Boolean
    Dim handler As LoginHandler = Nothing
    Dim loginForm As Views.Login = Nothing
    Try
      handler = New LoginHandler

      ' AndAlso short-circuits, so the credentials are never checked when ParseCommandLine fails
      ' or when CN8 mode is on.
      If ParseCommandLine() AndAlso _
          (_cn8Mode OrElse handler.UserPassIsCorrect(_username, _password) >= LoginHandler.State.Correct) Then
        _commandLineOk = True
      Else
        ' Values still undefined after parsing are taken from the saved login defaults of the
        ' previous successful login.
        Dim defaults As New Configuration.UserSettings("Login", False, False)

        If _memberState = Culture.EU.MemberState.Undefined Then
          _memberState = Culture.EU.ConvertMemberState(defaults.GetString("DefaultMemberState", String.Empty))
        End If
        If _language = Culture.EU.Language.Undefined Then
          _language = Culture.EU.ConvertLanguage(defaults.GetString("DefaultLanguage", String.Empty))
        End If
        ' VB's = treats Nothing as equal to String.Empty, so this also covers the case where no
        ' user argument was given.
        If _username = String.Empty Then
          _username = defaults.GetString("DefaultUsername")
        End If
        ' When no user is known, the application-name user is preselected if it needs no password.
        If _username = String.Empty AndAlso handler.UserPassIsCorrect(IdepApplication, String.Empty) = LoginHandler.State.CorrectNoPasswordRequired Then
          _username = IdepApplication
        End If

        loginForm = New Views.Login(_memberState, _language, _username, handler)
        ' A CN8 language kept from an earlier session in this process wins over the saved default.
        If _cn8Language = Culture.EU.Language.Undefined Then
          loginForm.Cn8Language = Culture.EU.ConvertLanguage( _
            defaults.GetString("Cn8Language", String.Empty))
        Else
          loginForm.Cn8Language = _cn8Language
        End If
        loginForm.Cn8Mode = defaults.GetBoolean("Cn8Mode", False)

        Dim res As DialogResult = loginForm.ShowDialog()
        ' The CN8 language is saved even when the dialog is cancelled; the other defaults are
        ' saved only on a successful login.
        defaults.Save("Cn8Language", _
          Culture.EU.ConvertLanguage(loginForm.Cn8Language))
        _cn8Language = loginForm.Cn8Language

        If res = DialogResult.OK AndAlso loginForm.Passed Then
          defaults.Save("DefaultMemberState", Culture.EU.ConvertMemberState(loginForm.SelectedMemberState))
          defaults.Save("DefaultLanguage", Culture.EU.ConvertLanguage(loginForm.SelectedLanguage))
          defaults.Save("DefaultUsername", loginForm.SelectedUserName)
          defaults.Save("Cn8Mode", loginForm.Cn8Mode)

          _memberState = loginForm.SelectedMemberState
          _language = loginForm.SelectedLanguage
          _username = loginForm.SelectedUserName
          _password = loginForm.SelectedPassword
          _cn8Mode = loginForm.Cn8Mode
        Else
          Return False
        End If
      End If

      If _cn8Mode Then
        _applicationName = Cn8Application
        _superUser = False
        _consultOnly = True
      Else
        _applicationName = IdepApplication
        _superUser = handler.SuperUser
        _consultOnly = handler.ConsultOnly
      End If

      ' loginForm is Nothing when the command line was enough, so _recovered keeps its earlier
      ' value.
      If loginForm IsNot Nothing Then
        _recovered = loginForm.Recovered(_memberState.ToString)
      End If
      Return True

    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
      Return False
    Finally
      If handler IsNot Nothing Then
        handler.Dispose()
        handler = Nothing
      End If
      If loginForm IsNot Nothing Then
        loginForm.Dispose()
        loginForm = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' RunSession starts the application
  ''' </summary>
  ''' <remarks>The routine is used by the process singleton
  ''' to start different sessions with different MemberStates.</remarks>
  Private Shared Function RunSession() As Integer
    ' Runs one complete session and returns the code that ApplicationMain's loop acts on. It
    ' returns 0 to start another session, 1 for a normal stop, a cancelled login or a handover to
    ' another executable, -1 when directory juggling fails or after a repair, -2 when an upgrade
    ' is blocked, and -99 for missing DLLs or errors. The Finally block clears the context,
    ' disposes the view and lock managers, and closes the splash screen whatever the outcome.
    Dim fileSystemLockManager As FileSystem.LockManager = Nothing
    Dim views As Extensions.View.ViewManager = Nothing

    Try

      ' Only the zip library is checked here, because the other DLLs may still be zipped until
      ' UnzipAll has run.
      If Not CheckDlls(True) Then
        Return -99
      End If

      ' Login is skipped only when restarting after an upgrade with member state, language and
      ' user all known. In that case the error handler's WrapUp is called instead.
      If Not _restart OrElse _
          _memberState = Culture.EU.MemberState.Undefined OrElse _
          _language = Culture.EU.Language.Undefined OrElse _
          String.IsNullOrEmpty(_username) Then
        If Not Login() Then
          Return 1
        End If
      Else
        EH.Handler.WrapUp()
      End If

      ' This initialises the local deployment BaseDirectory
      Deployment.Initialise(_memberState, _language)
      Formatters.DisplayCode = (_memberState = Culture.EU.MemberState.FR)

      ' The splash screen stays open until RunGui dismisses it. The Finally block dismisses it
      ' too, if the session ends earlier.
      _splash = New Screens.Splash
      _splash.Logo = Deployment.MemberStateFile("images", "splash")
      _splash.Text = "Starting up ..."
      _splash.Version = SystemSupport.VersionInfo.Summary
      _splash.Show()

      ' Fails, and ends the process with -1, when the member-state directories cannot be swapped.
      If Not JuggleMsNew() Then Return -1

      ' We will start a new version, if present.
      If TestAndStartTngVersion(_username, _password) Then Return 1

      Dim pd As String = String.Empty

      ' The log moves to the member-state log file now that Deployment knows the member state.
      EH.Handler.Instance.LogFile = Deployment.Deploy("LogFile")
      EH.Handler.Info = _
        _memberState.ToString & " " & _
        _language.ToString & " " & _
        _username & _
        pd

      If _restart Then
        Try
          ' After an upgrade restart, the GUI texts may still be zipped. They are inflated to the
          ' same name without ".zip" before LoadGui reads them, and the zip is deleted only if
          ' inflating succeeds.
          Dim z As String = Deployment.LanguageFile("Gui.xml.zip")
          If (File.Exists(z)) Then
            If Compression.Utility.Inflate(z, z.Substring(0, z.Length - 4)) Then
              FileSystem.Utility.DeleteFile(z)
            End If
          End If
        Catch ex As Exception
          EH.Handler.Report(ex)
          If EH.Handler.IsCritical(ex) Then Throw
        End Try
      End If
      Localisation.ResourceManager.LoadGui()
      Localisation.Constants.Initialise()
      Localisation.Utility.Initialise()
      Localisation.Message.Initialise( _
        Localisation.ResourceManager.GetCaption("MessageNumber", IdepApplication))
      Context.LanguageContext.Initialise(Deployment.Instance)
      Formatters.Initialise()
      ' The DifferentSymbols notice appears only when Culture.Settings.Initialise returns False,
      ' outside quick start and CN8 mode, and only if the message exists. When the message text
      ' holds {0}, the group separator and decimal digit are filled in.
      If Not Culture.Settings.Initialise() AndAlso Not _quickStart AndAlso Not _cn8Mode AndAlso Localisation.ResourceManager.MessageExists("DifferentSymbols") Then
        If Localisation.Message.GetMessage("DifferentSymbols").IndexOf("{0}") >= 0 Then
          Localisation.Message.ShowInformation( _
            "DifferentSymbols", _
            Culture.Settings.GroupSeparator, _
            Culture.Settings.DecimalDigit)
        Else
          Localisation.Message.ShowInformation("DifferentSymbols")
        End If
      End If
      ' Any "#" in the caption is shown as a space.
      Dim opening As String = Localisation.ResourceManager.GetCaption("OpeningInProgress", _applicationName).Replace("#", " ")
      _splash.ShowInfo(opening)

      ' The lock manager is held for the whole session and disposed in Finally.
      fileSystemLockManager = FileSystem.LockManager.Instance(Deployment.MemberStateDirectory)

      ' This is worked out before UnzipAll runs, so a Local database that exists only as a zip
      ' still counts as fresh.
      Dim freshLocalDatabase As Boolean = Not File.Exists(Deployment.Deploy("Local"))

      ' Without a usable traverse file, the default set covers the base directory, Bin, Cn8Data
      ' and the current member state's plain, _Old and _New directories, all under the current
      ' directory.
      Dim traverse As Hashtable = ReadTraverseFile()
      If traverse Is Nothing OrElse traverse.Count = 0 Then
        Dim bd As String = Environment.CurrentDirectory
        Dim ms As String = _memberState.ToString
        traverse = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim dir As String
        For Each d As String In _
          New String() {String.Empty, "Bin", "Cn8Data", ms, ms & "_Old", ms & "_New"}
          dir = Path.Combine(bd, d)
          traverse.Add(dir, Nothing)
        Next
      End If
      UnzipAll(Deployment.BaseDirectory, traverse, 0)
      If traverse IsNot Nothing Then
        traverse.Clear()
        traverse = Nothing
      End If

      ' Now that everything is unzipped, the full set of required DLLs is checked.
      If Not CheckDlls(False) Then
        Return -99
      End If

      Context.LanguageContext.Load()
      Localisation.ResourceManager.LoadHelp()
      _splash.ShowInfo2("5")

      ' A failed library check does not end the session; it puts the context into safe mode, which
      ' skips upgrades, bootstrapping and start-PSI selection.
      If Not CheckMdac() Then
        Context.OverallContext.SafeMode = True
      End If

      _splash.ShowInfo2("6")

      ' In CN8 mode, when no upgrade is needed, the context is loaded without its full data.
      Dim noFullLoad As Boolean = _
        _cn8Mode AndAlso _
        Not Maintenance.UpgradePsi.NeedUpgrade

      If freshLocalDatabase Then
        noFullLoad = False
      ElseIf noFullLoad Then
        ' Only checked when the full load would otherwise be skipped. A read-only Local.mdb is
        ' one that UnzipAll has just inflated, so it is bootstrapped like a fresh database.
        If (File.GetAttributes(Deployment.Deploy("Local")) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
          freshLocalDatabase = True
          noFullLoad = False
        End If
      End If

      Context.OverallContext.Initialise(_memberState, _username, _superUser, _consultOnly, noFullLoad)

      _splash.ShowInfo2("4")

      ' A failed validation only shows a notice for two seconds; start-up continues.
      If Not VatCheck.Validate() Then
        _splash.ShowInfo2("Invalid DLL")
        Thread.Sleep(2000)
      End If

      ' RetrieveSettings must run before UpgradeAtStartup, because that method reads
      ' _cfuDuringStart.
      RetrieveSettings()

      ' The session that follows an accepted upgrade does not check for updates again.
      If _restart Then
        _restart = False
      ElseIf UpgradeAtStartup() Then
        ' A downloaded executable is waiting, so the process stops; JuggleIdepExe switches to it
        ' on the next start.
        If File.Exists(IdepNew) Then
          Localisation.Message.ShowInformation("ExitAfterDownload")
          Return 1
        End If

        _restart = True               ' We assume that the user was succesful
        Return 0
      End If

      _splash.ShowInfo(opening)
      ' Returns -2 when an upgrade is needed but the maintenance lock cannot be taken.
      If Not UpgradeIfNeeded(freshLocalDatabase) Then
        Return -2
      End If

      _splash.ShowInfo2("3")

      Context.OverallContext.LoadAfterUpgradeData()
      ' We should not call UpgradeRegistrySettings directly, since it will failed in PROD
      If _upgraded AndAlso Maintenance.UpgradePsi.TngUpgraded Then
        UpgradeRegistrySettings()
      End If

      _splash.ShowInfo2("2")

      ' If the local database is freshly installed bootstrap its data.
      If freshLocalDatabase AndAlso Not Context.OverallContext.SafeMode Then
        ' Bootstrapping fills a fresh Local database from the member-state data; the caches are
        ' then refreshed so that they see it.
        Maintenance.UpgradePsi.BootstrapLocal(Context.OverallContext.Connection, Deployment.Deploy("MS"))
        Context.OverallContext.RefreshCaches()
      End If

      _splash.ShowInfo2("1")

      ' Creating an instance and assign to variable (as unused variables are removed by) the compiler
      views = Extensions.View.ViewManager.Instance(Context.OverallContext.MemberState)

      _splash.ShowInfo2("0")

      ' In safe mode, or after a failed upgrade, the session tries to bring back the _old
      ' directory. If that succeeds, the user is asked to restart and the process ends with -1.
      If Context.OverallContext.SafeMode OrElse _upgradeFailed Then
        If RestoreRunningSituation() Then
          Localisation.Message.ShowInformation("RestartAfterRepair")
          Return -1
        End If
      End If

      SetStartPsi()

      If _recovered IsNot Nothing Then
        Localisation.Message.ShowWarning( _
            "RestoredAfterFailedUpgrade", _
            String.Concat("[", _recovered, "]"))
      End If

      RunGui()
      ' After the main window closes, only a multi-member-state installation that was not started
      ' from a valid command line, with no downloaded executable waiting, returns 0 and gets a new
      ' login.
      If File.Exists(IdepNew) Then
        Return 1
      ElseIf _commandLineOk Then
        Return 1
      ElseIf _multiMs Then
        Return 0
      Else
        Return 1
      End If

    Catch ex As FileNotFoundException
      ' A missing file ends the session with -99 and shows the missing name to the user.
      EH.Handler.Log(ex)
      Localisation.Message.ShowError("FileDoesNotExist", ex.Message)
      Return -99

    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
      Return -99

    Finally
      Try
        Context.PsiContext.SetCurrentId(Nothing)
        Context.OverallContext.Clear()
        If views IsNot Nothing Then
          views.Dispose()
          views = Nothing
        End If
        If fileSystemLockManager IsNot Nothing Then
          fileSystemLockManager.Dispose()
          fileSystemLockManager = Nothing
        End If

        DismissSplash()

        ' Collecting on both sides of WaitForPendingFinalizers also reclaims objects whose
        ' finalizers have just run, before any next session starts.
        GC.Collect(GC.MaxGeneration)
        GC.WaitForPendingFinalizers()
        GC.Collect(GC.MaxGeneration)
      Catch ex As Exception
        EH.Handler.Report(ex, "[RunSession.Finally]")
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
    End Try
  End Function

  ''' <summary>
  ''' Read traverse.txt and return a HashTable of all directory names, which may be
  ''' visited.
  ''' </summary>
  ''' <remarks>
  ''' The first time traverse.txt is read, it has no extraction path. It is because 
  ''' this file is zipTraverse.zip.
  ''' </remarks>
  Private Shared Function ReadTraverseFile() As Hashtable
    ' Builds the set of directories that UnzipAll may enter, read from the deployed Traverse file.
    ' A zipped version of that file replaces the text file first. Returns Nothing when the zip
    ' cannot be inflated or no file exists, so RunSession falls back to its default set. Keys
    ' compare case-insensitively.
    Dim tf As String = Deployment.Deploy("Traverse")
    Dim tz As String = tf & ".zip"     ' 'Traverse.txt.zip
    If File.Exists(tz) Then
      FileSystem.Utility.DeleteFile(tf)
      If Compression.Utility.Inflate(tz, Path.GetDirectoryName(tz)) _
        Then
        FileSystem.Utility.DeleteFile(tz)
      Else
        Return Nothing
      End If
    End If

    If Not File.Exists(tf) Then Return Nothing

    Dim reader As StreamReader = Nothing
    Dim result As Hashtable = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
    Dim cd As String = Environment.CurrentDirectory
    Try
      reader = New StreamReader(tf, System.Text.Encoding.UTF8)
      Dim ln As String = reader.ReadLine
      Dim key As String
      While ln IsNot Nothing
        If 0 < ln.Length Then
          ' A line "." stands for the current directory itself; any other line is combined with
          ' the current directory.
          If 0 = ln.Length OrElse ln = "." Then
            key = cd
          Else
            key = Path.Combine(cd, ln)
          End If
          ' A repeated line is added only once.
          If Not result.Contains(key) Then result.Add(key, Nothing)
        End If
        ln = reader.ReadLine
      End While
      Return result
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
      ' On a read error, the lines read so far are still returned.
      Return result
    Finally
      If reader IsNot Nothing Then reader.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Applies the user's preferences and features to static GUI settings and finds out whether this
  ''' is a client station. It needs OverallContext to be initialised, because it reads the user id
  ''' and member state from it. Non-critical errors are reported and the remaining settings are
  ''' skipped.
  ''' </summary>
  Private Shared Sub RetrieveSettings()
    Try
      HelpSupport.Utility.Initialise(Deployment.Deploy("Help"))

      If _cn8Mode Then
        ' In CN8 mode all sessions share one fixed settings user, "_cn8_", instead of a per-user
        ' one.
        Configuration.UserSettings.User = "_cn8_"
      Else
        Configuration.UserSettings.User = Context.OverallContext.User.Id
      End If

      Dim memberState As Culture.EU.MemberState = Context.OverallContext.MemberState
      Configuration.UserSettings.SubKey = memberState.ToString()

      Dim op As New Settings.Preferences()
      ViewX.ManagedForm.EnterAsTab = op.EnterAsTab
      ViewX.ManagedForm.LocalToolBar = op.LocalToolBar
      EntryControls.AnyEntry.AutomaticTab = op.AutomaticTab

      Printing.MyPrintDocument.SafePrinting = op.SafePrinting

      For c As Integer = 0 To 2     ' 2 is 1 less than the number of lists
        Gui.Grid.ListGrid.ListColour(c) = op(c)
      Next

      Dim fe As New Settings.Features
      Gui.MessageBox.Utility.UseSounds = fe.UseSounds
      _cfuDuringStart = fe.CfuDuringStart

      Dim localMachineSetting As String = Configuration.RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Jalvedor\IDEP TNG", _
        "SetupType")          ' Might be Nothing
      ' A missing registry value means a stand-alone station; only the exact value "Client" makes
      ' this a client station.
      If localMachineSetting Is Nothing Then
        _isClient = False
      Else
        _isClient = ("Client" = localMachineSetting)
      End If
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
  End Sub

  ''' <summary>
  ''' Sets the current PsiId from user default (_userData),
  ''' PsiId from ini file, first in collection.
  ''' </summary>
  ''' <remarks>In safe mode, this procedure is undefined</remarks>
  Private Shared Sub SetStartPsi()
    ' Chooses the start PSI in order: the user-data argument, then the user's default PSI, then
    ' the PSI saved from the last session, then the first declarant. Whatever is chosen must be in
    ' CcDeclarants; otherwise the first declarant is used, or Nothing when there are none. Safe
    ' mode and CN8 mode leave the current PSI untouched.
    If Context.OverallContext.SafeMode Then Return

    If _cn8Mode Then Return

    Dim psiId As String
    ' A value beginning with "-" is treated as a flag, not as a PSI identifier.
    If _userData IsNot Nothing AndAlso Not _userData.StartsWith("-") Then
      psiId = _userData
    Else
      psiId = Context.OverallContext.UserDefaultPsi
    End If

    If psiId Is Nothing OrElse psiId.Length = 0 Then
      ' No current startup PSI. Try if there is one from previous session
      Dim pf As New Settings.Preferences
      psiId = pf.StartupPsi
      ' A saved PSI that is no longer among the declarants is dropped.
      If Not Context.OverallContext.CcDeclarants.Contains(psiId) Then
        psiId = Nothing
      End If
    End If

    If psiId Is Nothing OrElse psiId.Length = 0 Then
      ' No startup PSI from previous session. Take the first one as a default.
      If 0 < Context.OverallContext.CcDeclarants.Count Then
        psiId = Context.OverallContext.CcDeclarants.GetByIndex(0).Key
      End If
    End If

    ' A command-line or default PSI is only checked here. For example, an unknown "X" from the
    ' command line is replaced by the first declarant.
    If Not Context.OverallContext.CcDeclarants.Contains(psiId) Then psiId = Nothing
    If psiId Is Nothing AndAlso 0 < Context.OverallContext.CcDeclarants.Count _
      Then psiId = Context.OverallContext.CcDeclarants.GetByIndex(0).Key

    Context.PsiContext.SetCurrentId(psiId)
  End Sub

  ''' <summary>
  ''' Creates the main window for CN8 or normal mode, registers it as the main form and blocks in
  ''' Application.Run until it closes. Afterwards it saves the CN8 language, unregisters the shared
  ''' references and disposes the window, the application context and other singletons. If that
  ''' cleanup fails, the process is ended with -99.
  ''' </summary>
  Private Shared Sub RunGui()
    Dim appContext As ApplicationContext = Nothing
    Try
      ActorX.ActorBase.Workspace = Screens.WorkArea.Instance

      If _cn8Mode Then
        _mdi = New Screens.Mdi(_cn8Year, _cn8Code)
      Else
        _mdi = New Screens.Mdi(False)
        _mdi.QuickStart = _quickStart
      End If
      _mdi.Cn8Language = _cn8Language

      ViewX.Manager.MainForm = _mdi
      Gui.MessageBox.Utility.MainForm = _mdi
      appContext = New ApplicationContext(_mdi)
      EH.Handler.Instance.SetGlobalHandlers()

      DismissSplash()

      ' Blocks until the main window closes.
      Application.Run(appContext)

      _cn8Language = _mdi.Cn8Language
      Dim defaults As New Configuration.UserSettings("Login", False, False)
      defaults.Save("Cn8Language", _
        Culture.EU.ConvertLanguage(_cn8Language))

    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try

    ' Stop the periodical refresh function from the Caching.CacheManager
    ' as we are currently running within a single thread.
    Caching.CacheManager.SuspendPeriodicRefresh = True

    ViewX.Manager.MainForm = Nothing
    Gui.MessageBox.Utility.MainForm = Nothing
    ActorX.ActorBase.Workspace = Nothing
    Try
      HelpSupport.Utility.Terminate()
      Screens.WorkArea.Instance.Dispose()
      CN8.Browser.Instance.Dispose()

      ' The main form is detached from the context before the window is disposed, and the context
      ' exits its thread afterwards.
      If appContext IsNot Nothing Then appContext.MainForm = Nothing
      If _mdi IsNot Nothing Then            ' if start up cancelled, confirm closing: No
        _mdi.Dispose()
        _mdi = Nothing
      End If
      If appContext IsNot Nothing Then
        appContext.ExitThread()
        appContext.Dispose()
        appContext = Nothing
      End If

      DismissSplash()

    Catch ex As Exception
      EH.Handler.Report(ex, "[RunGui.Finally]")
      If EH.Handler.IsCritical(ex) Then Throw
      ' When cleanup fails, the whole process is terminated here rather than returning to
      ' RunSession.
      ExitApplication(-99)
      Application.Exit()
      End
    End Try
  End Sub

#End Region

#Region "Upgrading WSG_S"

  ''' <summary>
  ''' Check For Updates (during Start) . 
  ''' Let the operator accept.
  ''' </summary>
  ''' <returns>True - When upgraded an restart is required</returns>
  Private Shared Function UpgradeAtStartup() As Boolean
    ' Offers to install an update from the base URL while starting up. This happens only when the
    ' context allows it, a base URL exists and the user feature is on. Client stations and
    ' non-superusers are only told that an update exists. Returns True only when a superuser
    ' confirmed and Install succeeded; any exception yields False.
    If Not Context.OverallContext.AllowCfuDuringStart Then Return False

    ' Check if we have connection with the BaseUrl
    If Context.OverallContext.BaseUrl Is Nothing Then Return False
    If Not _cfuDuringStart Then Return False

    Dim manager As Maintenance.UpgradeManager = Nothing
    Try
      manager = New Maintenance.UpgradeManager(Context.OverallContext.BaseUrl, True)

      If _splash IsNot Nothing Then
        ' Progress from the download is shown on the splash screen, which can interrupt it while
        ' this check runs.
        manager.ProgressCallback = New Inet.Progress(AddressOf _splash.ShowInterrupted)
        _splash.AllowInterrupt = True
        _splash.ShowInfo("...")
      End If

      If Not manager.UpgradeAvailable() Then Return False

      If _isClient OrElse Not Context.OverallContext.User.IsSuperUser Then
        Localisation.Message.ShowInformation("UpgradeAvailable", _
            manager.Info, _
            manager.ExtraInfo)
        Return False
      End If


      If Not Localisation.Message.Confirm("InstallUpgrade", _
          manager.Info, _
          manager.ExtraInfo) Then
        Return False
      End If

      Return manager.Install(True)

    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    Finally

      ' Interruption is turned off again on every exit path.
      If _splash IsNot Nothing Then _splash.AllowInterrupt = False

      If manager IsNot Nothing Then
        manager.Dispose()
        manager = Nothing
      End If
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Checks if IDEP tng needs to be upgrade and if so performs the upgrade if allowed.
  ''' </summary>
  Private Shared Function UpgradeIfNeeded(ByRef freshLocalDatabase As Boolean) As Boolean
    ' Returns False only when an upgrade is needed but the maintenance lock cannot be taken. In
    ' safe mode, or when no upgrade is needed, it returns True without doing anything.
    _upgraded = False
    If Context.OverallContext.SafeMode Then Return True

    Maintenance.UpgradePsi.SetMemberState(_memberState)
    ' The member state must be set before NeedUpgrade is asked.
    If Not Maintenance.UpgradePsi.NeedUpgrade() Then Return True

    ' Only process next section if an upgrade is necessary
    '   Test if we can have lock
    If Not Operations.Support.MaintenanceOperationPossible("UpgradePsi") Then
      Localisation.Message.ShowWarning("MaintenanceBusy")
      Return False
    End If

    ' No fresh local database is required
    ' when the 'Old' IDEP exists and has Psi data
    If Directory.Exists(Path.Combine(Deployment.OldMemberStateDirectory, "psi")) _
      AndAlso _
      Directory.GetFiles( _
      Path.Combine(Deployment.OldMemberStateDirectory, "psi"), "*.mdb").Length > 0 _
      Then
      ' If the _old directory already has PSI databases, the ByRef flag is cleared so that
      ' RunSession does not bootstrap the Local database.
      freshLocalDatabase = False
    End If

    ' A failed upgrade still returns True, but _upgradeFailed makes RunSession try
    ' RestoreRunningSituation.
    If Not Maintenance.UpgradePsi.UpgradeNetOrTng() Then
      _upgradeFailed = True
      Localisation.Message.ShowWarning("WindowsUpgradeFailed")
      ' N.B. do not return False when the backup failed!
    End If

    ' The lock is released, and _upgraded set, whether or not the upgrade succeeded.
    Operations.Support.ReleaseLock()
    _upgraded = True

    Return True
  End Function

  Private Shared Sub UpgradeRegistrySettings()
    Dim s As FieldSets.EdiSettingsRecord = Nothing
    Try
      ' The settings key is set to the current member state before the record is created, so that
      ' the upgrade acts on that member state's settings.
      Configuration.UserSettings.SubKey = Context.OverallContext.MemberState.ToString
      s = New FieldSets.EdiSettingsRecord()
      s.Upgrade()     ' Upgrade EDI-Settings from 1.08 to 1.10
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    Finally
      If s IsNot Nothing Then
        s.Dispose()
        s = Nothing
      End If
    End Try
  End Sub

#End Region

#Region "Unzip Idep.exe to Bin\ApplicationExecute.exe"
  ''' <summary>
  ''' Set by UpgradeIfNeeded when the upgrade fails; RunSession then attempts a restore.
  ''' </summary>
  Private Shared _upgradeFailed As Boolean
  ''' <summary>
  ''' Resource section used for the OpeningInProgress caption; Login sets it to the CN8 or the
  ''' default name.
  ''' </summary>
  Private Shared _applicationName As String = IdepApplication

  ''' <summary>
  ''' Starts exeName with the same arguments and working directory as this process. Returns True
  ''' when a process object was obtained.
  ''' </summary>
  Private Shared Function ForkExe(ByVal exeName As String) As Boolean
    Dim args As String() = Environment.GetCommandLineArgs
    Dim psi As New ProcessStartInfo
    psi.FileName = FileSystem.Utility.EnsureAbsolutePath(exeName, True)
    ' Use same directory as current session
    psi.WorkingDirectory = Environment.CurrentDirectory
    If 1 < args.Length Then
      ' The executable path in args(0) is left out; for example {exe, "user", "pass", "DK", "EN"}
      ' becomes "user pass DK EN".
      psi.Arguments = String.Join(" ", args, 1, args.Length - 1)
    End If
    Return (Process.Start(psi) IsNot Nothing)
  End Function

  ''' <summary>
  ''' Test for being ForkExe'd.
  ''' </summary>
  ''' <remarks>
  ''' This function tries to be as fail safe as possible. The next time we
  ''' start IDEP.exe it will always be the latest release. When deleting the file fails
  ''' for any reason, the next time we will delete the file as well as it can not be newer.
  ''' </remarks>
  Private Shared Function JuggleIdepExe() As Boolean
    ' Returns True when this process has started a replacement and should exit. Run as
    ' idepnew.exe, it turns the old executable into idep.old, copies itself to idep.exe and starts
    ' that. Run under any other name, it deletes idep.old, starts idepnew.exe if it is newer than
    ' idep.exe, or otherwise tries to delete idepnew.exe. The file names are relative to the
    ' current directory.
    Dim args As String() = Environment.GetCommandLineArgs
    Dim count As Integer
    If 0 < args.Length Then
      Dim exePath As String = args(0)

      ' Are we the run-time version of idepnew.exe ?
      If exePath.ToLower(Globalization.CultureInfo.InvariantCulture).EndsWith(IdepNew) Then
        If File.Exists(IdepOld) Then
          FileSystem.Utility.DeleteFile(IdepOld)
        End If
        ' If renaming or copying fails, an error is shown and the normal start goes on.
        If Not FileSystem.Utility.Rename(IdepExe, IdepOld) Then
          Localisation.Message.ShowError( _
            Configuration.ResourceSettings.GetMessage1("JuggleError", _
            "Could not rename '{0}' to '{1}'"), IdepExe, IdepOld)
          Return False
        End If
        If Not FileSystem.Utility.CopyFile(IdepNew, IdepExe) Then
          Localisation.Message.ShowError( _
            Configuration.ResourceSettings.GetMessage1("JuggleError", _
            "Could not copy '{0}' to '{1}'"), IdepNew, IdepExe)
          Return False
        End If

        ' Fork to idep.exe
        Return ForkExe(IdepExe)

      Else

        If File.Exists(IdepOld) Then FileSystem.Utility.DeleteFile(IdepOld)

        If File.Exists(IdepNew) Then
          ' A newer idepnew.exe takes over, and on its own start it performs the rename and copy
          ' above.
          If File.GetLastWriteTime(IdepNew) > File.GetLastWriteTime(IdepExe) Then
            Return ForkExe(IdepNew)
          End If

          ' The delete is retried up to 20 times with 100 ms pauses, about two seconds in all,
          ' before it is given up.
          Do
            Try
              File.Delete(IdepNew)
              Exit Do
            Catch ex As Exception
              EH.Handler.Ignore(ex)
              If EH.Handler.IsCritical(ex) Then Throw
              count += 1
              Thread.Sleep(100)
            End Try
          Loop While count < 20
        End If

      End If
    End If
    Return False
  End Function

#End Region

#Region "Check if IDEP is not in Use"

  ''' <summary>
  ''' The member-state directory counts as in use when a session*.mem file in it cannot be deleted;
  ''' files that can be deleted are removed. A missing directory or no such files means the
  ''' directory is not in use, and a non-critical error also counts as not in use.
  ''' </summary>
  Private Shared Function IsInUse() As Boolean
    Try
      Dim pd As String = Deployment.MemberStateDirectory
      If Not Directory.Exists(pd) Then Return False

      Dim sm() As String = Directory.GetFiles(pd, "session*.mem")
      If sm Is Nothing OrElse sm.Length = 0 Then Return False

      For Each s As String In sm
        If Not FileSystem.Utility.DeleteFile(s) Then
          ' The GUI texts are loaded here because JuggleMsNew calls this before RunSession has
          ' loaded them.
          Localisation.ResourceManager.LoadGui()
          Localisation.Message.ShowWarning( _
            "ErrorAction", _
            Localisation.ResourceManager.GetCaption("UserLoggedIn"), _
            pd)
          Return True
        End If
      Next
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try

    Return False
  End Function

#End Region

#Region "Restore situation"
  ''' <summary>
  ''' Will restore the situation in the discovery mode. 
  '''   Back to the starting position.
  ''' </summary>
  ''' <returns>
  ''' True is returned when maintenance is possible. The user is triggered
  ''' to restart the session.
  ''' </returns>
  ''' <remarks>
  ''' IDEP
  ''' IDEP_new = supposed to be the upgraded version.
  ''' IDEP_old = supposed to be the original version to be used for a restore.
  ''' 
  ''' Possibilities:
  ''' 1. IDEP_new     - present
  '''      &amp; IDEP     - present
  '''      &amp; IDEP_old - not present
  '''      --> restore IDEP              TNG
  ''' 
  ''' 2. IDEP_new     - present
  '''      &amp; IDEP     - present
  '''      &amp; IDEP_old - present
  '''      --> restore IDEP
  ''' 
  ''' 3. IDEP_new     - not present
  '''      &amp; IDEP     - present
  '''      &amp; IDEP_old - present
  '''      --> InComplete Ignore
  ''' 
  ''' 4. IDEP_new     - not present
  '''      &amp; IDEP     - not present
  '''      &amp; IDEP_old - present
  '''      --> Complete
  ''' </remarks>
  Private Shared Function RestoreRunningSituation() As Boolean
    ' Swaps the _old member-state directory back in when both it and the current directory exist
    ' and no _new directory exists. The swap is skipped when the current directory already has PSI
    ' databases, or when _old is incomplete. Returns True only when the old directory was moved
    ' into place and the temporary copy was deleted.
    Try
      ' If the directory IDEP_new becomes present in the mean time, return.
      If Directory.Exists(Deployment.NewMemberStateDirectory()) Then Return False

      Dim dirOld As String = Deployment.OldMemberStateDirectory()
      Dim oldPresent As Boolean = Directory.Exists(dirOld)
      Dim dir As String = Deployment.MemberStateDirectory()
      Dim idepPresent As Boolean = Directory.Exists(dir)

      If oldPresent Then

        If idepPresent Then
          Dim tngPresent As Boolean
          Dim oldHasPsiData As Boolean
          ' The ByRef result records only whether the current directory's psi folder holds .mdb
          ' files; its completeness result is ignored.
          IsComplete(dir, False, tngPresent)
          Dim oldPresentComplete As Boolean = IsComplete(dirOld, False, oldHasPsiData)

          ' The current directory is kept when it already holds PSI databases.
          If tngPresent Then
            Return False
          End If


          If oldPresentComplete Then
            'emergency close down.

            ' Stop other MS processes
            EH.Handler.WrapUp()

            Dim doReload As Boolean
            If Not Context.OverallContext.SafeMode Then
              doReload = True
              ' Release the lock to enable shutdown
              Context.OverallContext.FullClosedown()
            End If

            ' The session lock must be released before the current directory can be renamed to
            ' "_tmp" and the old one moved into its place. Each step runs only if the one before
            ' it succeeded.
            If FileSystem.LockManager.ReleaseLock("session0") AndAlso _
              FileSystem.Utility.RenameDirectory(dir, dir & "_tmp") AndAlso _
              FileSystem.Utility.RenameDirectory(dirOld, dir) Then
              Return FileSystem.Utility.DeleteDirectory(dir & "_tmp", True)

            Else
              ' When the swap does not happen, the log file is pointed back at the deployment and
              ' the data is reloaded if it was closed down.
              EH.Handler.Instance.LogFile = Deployment.Deploy("LogFile")
              If doReload Then Context.OverallContext.LoadAfterUpgradeData()
            End If
          End If
        End If
      End If
    Catch ex As Exception
      If EH.Handler.IsCritical(ex) Then Throw
      EH.Handler.Report(ex)
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Tests if a language directory is complete 
  ''' </summary>
  ''' <remarks>
  ''' Complete language directory:
  '''   new:
  '''       contains gui.xml
  '''       contains refly_void.xml  or refly_void.xml.zip,
  '''                         where void is equal to the trailing 4 characters
  '''                         of the MS xml file name
  '''   old:
  '''       contains gui.xml         or gui.xml.zip
  '''       contains refly_void.xml,
  '''                         where void is equal to the trailing 4 characters
  '''                         of the MS xml file name
  ''' </remarks>
  Private Shared Function IsComplete( _
    ByVal languageDirectory As String, _
    ByVal asNew As Boolean, _
    ByVal msXMLs As String()) As Boolean

    ' An empty or missing list of member-state XML files makes the directory incomplete.
    If Not Directory.Exists(languageDirectory) Then Return False

    If msXMLs Is Nothing OrElse 0 = msXMLs.Length Then Return False

    If asNew Then
      If Not (File.Exists(Path.Combine(languageDirectory, "Gui.xml"))) Then Return False
    Else
      Dim gxz As String = Path.Combine(languageDirectory, "Gui.xml.zip")
      Dim gx As String = Path.Combine(languageDirectory, "Gui.xml")
      If Not (File.Exists(gx) OrElse File.Exists(gxz)) Then Return False
    End If

    Dim ryb As String
    Dim ry As String

    For Each xml As String In msXMLs
      If asNew Then
        ' For example, ms_abcd.xml.zip loses ".zip", then the extension, and its last four
        ' characters give refly_abcd.xml, which may also be present as a zip.
        ryb = Strings.Utility.Right(Path.GetFileNameWithoutExtension(xml.Replace(".zip", String.Empty)), 4)
        ry = Path.Combine(languageDirectory, "refly_" & ryb & ".xml")
        If File.Exists(ry) OrElse File.Exists(ry & ".zip") Then Continue For
        Return False

      Else
        ryb = Strings.Utility.Right(Path.GetFileNameWithoutExtension(xml), 4)
        ry = Path.Combine(languageDirectory, "refly_" & ryb & ".xml")
        If Not File.Exists(ry) Then Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Test if a Member State directory contains a complete IDEP installation
  ''' </summary>
  ''' <param name="asNew">
  '''   When True file names are extended to 'name.xxx.zip'
  ''' </param>
  ''' <returns>True when the installation is complete</returns>
  Public Shared Function IsComplete( _
    ByVal msDirectory As String, _
    ByVal asNew As Boolean, _
    ByRef hasPsiData As Boolean) As Boolean

    ' Checks for local.mdb, ms.xml, at least one ms_????.xml, the three template databases and
    ' every language folder present among the eight listed. In new mode, zipped forms also count.
    ' At least one language folder must exist.
    If Not Directory.Exists(msDirectory) Then Return False

    Dim psiDirectory As String = Path.Combine(msDirectory, "psi")
    If Directory.Exists(psiDirectory) Then
      ' hasPsiData is only assigned when the psi folder exists; otherwise the caller's value is
      ' left unchanged.
      hasPsiData = (Directory.GetFiles(psiDirectory, "*.mdb").Length > 0)
    End If

    If asNew Then
      If Not (File.Exists(Path.Combine(msDirectory, "local.mdb")) OrElse File.Exists(Path.Combine(msDirectory, "local.mdb.zip"))) Then Return False
      If Not (File.Exists(Path.Combine(msDirectory, "ms.xml")) OrElse File.Exists(Path.Combine(msDirectory, "ms.xml.zip"))) Then Return False

    Else
      If Not File.Exists(Path.Combine(msDirectory, "local.mdb")) Then Return False
      If Not File.Exists(Path.Combine(msDirectory, "ms.xml")) Then Return False
    End If

    Dim msXMLs As String()
    If asNew Then
      ' In new mode, any extension after .xml matches, for example ms_abcd.xml.zip.
      msXMLs = Directory.GetFiles(msDirectory, "ms_????.xml.*")
    Else
      msXMLs = Directory.GetFiles(msDirectory, "ms_????.xml")
    End If
    If msXMLs.Length = 0 Then Return False

    ' We parse all directories to return false if not all are correct, even when one is correct.
    Dim msg As String = Path.Combine(msDirectory, "Templates")
    If Not Directory.Exists(msg) Then Return False

    Dim oneLanguage As Boolean

    Dim template As String = String.Empty
    For Each template In New String() {"empty.mdb", "local.mdb", "psi.mdb"}
      If asNew Then
        If Not (File.Exists(Path.Combine(msg, template)) OrElse File.Exists(Path.Combine(msg, template & ".zip"))) Then Return False
      ElseIf Not File.Exists(Path.Combine(msg, template)) Then
        Return False
      End If
    Next

    For Each sld As String In New String() {"DA", "DE", "EN", "FR", "LU", "NL", "PT", "SV"}
      Dim fds As String = Path.Combine(msDirectory, sld)
      If Directory.Exists(fds) Then
        ' One incomplete language folder makes the whole installation incomplete, even if other
        ' folders pass.
        If Not IsComplete(fds, asNew, msXMLs) Then Return False
        oneLanguage = True
      End If
    Next

    ' The result equals oneLanguage.
    Return If(oneLanguage, True, False)
  End Function

#End Region

#Region "Helpers"
  ''' <summary>
  ''' Moves the member-state directories into place before the session uses them. A _new directory
  ''' replaces the current one: the current directory becomes _old, or is deleted if an _old already
  ''' exists. Without _new, an orphaned _old becomes current. Returns False when the directory is in
  ''' use or a move fails.
  ''' </summary>
  Private Shared Function JuggleMsNew() As Boolean
    Dim oldPresent As Boolean = Directory.Exists(Deployment.OldMemberStateDirectory)
    Dim idepPresent As Boolean = Directory.Exists(Deployment.MemberStateDirectory)
    Dim newPresent As Boolean = Directory.Exists(Deployment.NewMemberStateDirectory)

    Try
      If newPresent Then
        If idepPresent Then
          ' The swap is refused while another session holds the current directory.
          If IsInUse() Then Return False
          If Not oldPresent Then
            Directory.Move(Deployment.MemberStateDirectory, _
              Deployment.OldMemberStateDirectory)
          Else
            FileSystem.Utility.DeleteDirectory(Deployment.MemberStateDirectory, True)
          End If
        End If
        Directory.Move(Deployment.NewMemberStateDirectory, _
          Deployment.MemberStateDirectory)
      ElseIf (Not idepPresent) And oldPresent Then
        Directory.Move(Deployment.OldMemberStateDirectory, _
          Deployment.MemberStateDirectory)
      End If

      Return True
    Catch ex As Exception
      EH.Handler.Log(ex)
      Localisation.Message.ShowError( _
        "ErrorAction", _
        "-> " & Deployment.MemberStateDirectory, _
        ex.Message)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Returns False, after logging and warning with the list of missing names, when any required
  ''' file is found neither in the current directory nor in bin. With justZip set, only the zip
  ''' library is checked.
  ''' </summary>
  Private Shared Function CheckDlls(ByVal justZip As Boolean) As Boolean
    Dim missing As New System.Text.StringBuilder
    Dim dlls As String()
    If justZip Then
      dlls = New String() {"SharpZip.dll"}
    Else
      dlls = New String() {"ADODB.dll", "ADOX.dll", "JRO.dll", "SharpZip.dll", "VatCheck.ell"}
    End If
    For Each dll As String In dlls
      If Not File.Exists(dll) AndAlso Not File.Exists(Path.Combine("bin", dll)) Then
        missing.Append(Environment.NewLine)
        missing.Append("   ")
        missing.Append(dll)
      End If
    Next
    If 0 <> missing.Length Then
      Dim msg As String = Configuration.ResourceSettings.GetMessage1("FileDoesNotExist", "FileDoesNotExist")
      EH.Handler.Log(Nothing, "Dlls are missing", missing)
      Localisation.Message.ShowWarning(msg, missing)
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Counts the member-state names that have a plain, _new or _old directory under the current
  ''' directory. Counting stops at two, since only "more than one" matters.
  ''' </summary>
  Private Shared Sub DetectMultiMs()
    Try
      Dim count As Integer
      For Each memberState As String In [Enum].GetNames(GetType(Culture.EU.MemberState))
        If Directory.Exists(memberState & "_new") OrElse _
          Directory.Exists(memberState) OrElse _
          Directory.Exists(memberState & "_old") Then
          count += 1
          If 1 < count Then Exit For
        End If
      Next
      _multiMs = (1 < count)
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
  End Sub

  ''' <summary>
  ''' Safe to call repeatedly; after the first call the field is Nothing.
  ''' </summary>
  Private Shared Sub DismissSplash()
    If _splash Is Nothing Then Return
    _splash.Close()
    _splash.Dispose()
    _splash = Nothing
  End Sub

#End Region

#Region "Unzip"

  ''' <summary>
  ''' Decides whether UnzipAll may enter a directory. With a traverse set, levels 0 and 1 must be
  ''' listed; deeper levels are always allowed. At level 1, a directory named like a member state
  ''' (two characters, or ending in _NEW or _OLD) must belong to the current one. For example, with
  ''' member state DK, "FR" and "NL_Old" are skipped even when they are listed, while "DK_New"
  ''' passes.
  ''' </summary>
  Private Shared Function MayTraverse(ByVal directoryName As String, ByVal traverse As Hashtable, ByVal level As Integer) As Boolean
    Dim result As Boolean = True
    If traverse IsNot Nothing Then
      result = False
      If traverse.Contains(directoryName) Then
        result = True
      ElseIf 1 < level Then
        result = True
      End If
    End If

    If result AndAlso 1 = level Then
      Dim n As String = Path.GetFileName(directoryName)
      If n.EndsWith("_NEW", StringComparison.OrdinalIgnoreCase) OrElse n.EndsWith("_OLD", StringComparison.OrdinalIgnoreCase) _
        OrElse 2 = n.Length Then
        If Not n.StartsWith(_memberState.ToString, StringComparison.OrdinalIgnoreCase) Then result = False
      End If
    End If
    Return result
  End Function

  ''' <summary>
  ''' Walks the tree depth first from directoryName and inflates every zip whose inner name still
  ''' has an extension, deleting each zip once it has been inflated. The traverse set and level
  ''' limit the walk through MayTraverse. Returns False when the directory is missing, not allowed
  ''' or fails.
  ''' </summary>
  Private Shared Function UnzipAll(ByVal directoryName As String, ByVal traverse As Hashtable, ByVal level As Integer) As Boolean
    directoryName = FileSystem.Utility.EnsureAbsolutePath(directoryName)
    If Not Directory.Exists(directoryName) Then Return False

    ' Does the directory need traversing ?
    If Not MayTraverse(directoryName, traverse, level) Then Return False

    Try
      Dim dirs As String() = Nothing
      Try
        dirs = Directory.GetDirectories(directoryName)
        For Each d As String In dirs
          ' Subdirectories are handled before this directory's own zips; their results are
          ' ignored.
          UnzipAll(d, traverse, level + 1)
        Next
      Catch ex As DirectoryNotFoundException
        EH.Handler.Log(ex, directoryName)
        Return False
      End Try

      Dim zipFiles As String() = Directory.GetFiles(directoryName, "*.zip")
      For Each zipFile As String In zipFiles
        ' The path keeps its case: on a case-sensitive file system a lower-cased path (DK → dk)
        ' names another folder.
        Dim asLower As String = zipFile
        ' Only zips that name one file are inflated: local.mdb.zip becomes local.mdb, while a
        ' plain data.zip is left alone.
        If Path.HasExtension(Path.GetFileNameWithoutExtension(asLower)) Then
          Dim fd As String = Path.ChangeExtension(asLower, Nothing)
          ' The ReadOnly attribute left by an earlier inflate is cleared so that the file can be
          ' overwritten.
          FileSystem.Utility.ClearAttribute(fd, FileAttributes.ReadOnly)
          If _splash IsNot Nothing Then
            Dim display As String = Path.Combine(Path.GetFileName(Path.GetDirectoryName(asLower)), Path.GetFileName(asLower))
            _splash.ShowInfo2(display)
          End If
          ' After a successful inflate, the file is marked ReadOnly; RunSession reads that
          ' attribute to treat a just-inflated Local database as fresh.
          If Compression.Utility.Inflate(zipFile, Path.GetDirectoryName(asLower)) Then
            FileSystem.Utility.DeleteFile(asLower)
            ' Zip date time is local. Just set the flags. Don't need to restore it.
            FileSystem.Utility.SetAttribute(fd, FileAttributes.ReadOnly)
            FileSystem.Utility.ClearAttribute(fd, FileAttributes.Archive)
          End If
        End If
      Next
      Return True
    Catch ex As Exception
      EH.Handler.Report(ex, directoryName)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
    Return False
  End Function
#End Region

#Region "TestAndStartTngVersion(username, password)"
  ''' <summary>
  ''' Starts a new version of IDEP by calling idep.exe with username and password 
  ''' </summary>
  ''' <returns>
  ''' True - if successfully started idep.exe
  ''' </returns>
  ''' <remarks>Unzips idep.exe.zip into idep.exe</remarks>
  Private Shared Function TestAndStartTngVersion(ByVal username As String, ByVal password As String) As Boolean
    ' Empty credentials become the application name, so that the started program always receives
    ' both arguments.
    If username Is Nothing OrElse 0 = username.Length Then username = IdepApplication
    If password Is Nothing OrElse 0 = password.Length Then password = IdepApplication

    Dim f As String
    If _cn8Mode Then
      f = Deployment.MemberStateFile("Cn8.exe")
    Else
      f = Deployment.MemberStateFile("Idep.exe")
    End If
    Dim z As String = f & ".zip"       ' idep.exe.zip

    If File.Exists(z) Then
      ' A zipped executable in the member-state directory is inflated first, and the zip is
      ' deleted only if that works.
      If Compression.Utility.Inflate(z, f) Then
        FileSystem.Utility.DeleteFile(z)
      End If
    End If
    If File.Exists(f) Then
      Try
        Dim arguments As String
        If _cn8Mode Then
          ' For CN8 without a year, only member state and language are passed; otherwise year and
          ' code follow them.
          If _cn8Year = 0 Then
            arguments = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", _
              Culture.EU.ConvertMemberState(_memberState), _
              Culture.EU.ConvertLanguage(_language))
          Else
            arguments = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", _
            Culture.EU.ConvertMemberState(_memberState), _
            Culture.EU.ConvertLanguage(_language), _
            _cn8Year, _
            _cn8Code _
            )
          End If
        Else
          arguments = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3}", _
            username, _
            password, _
            Culture.EU.ConvertMemberState(_memberState), _
            Culture.EU.ConvertLanguage(_language) _
            )
        End If
        ' A True result makes RunSession return 1, so this process ends and leaves the started
        ' program running.
        Process.Start(f, arguments)
        Return True

      Catch ex As Exception
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw
        Return True ' We probably started the program

      End Try

    Else
      Return False
    End If
  End Function
#End Region

#Region "UpgradeUsers"

  ''' <summary>
  ''' Converts the user data once, when the old users file exists but the new one does not. Errors
  ''' are reported without stopping start-up.
  ''' </summary>
  Private Shared Sub UpgradeUsers()
    Try
      Dim ou As String = Deployment.Deploy("OldUsersInfo")
      Dim ui As String = Deployment.Deploy("UsersInfo")
      ' Does a user ini file require conversion ?
      If File.Exists(ou) AndAlso Not File.Exists(ui) Then
        Maintenance.UpgradePsi.UpgradeIdepDatabase()
      End If
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
  End Sub
#End Region

End Class
End Namespace
