Imports System.Reflection
Imports System.Runtime.CompilerServices

' The program keeps its state in shared members, so no two tests may run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Idep

  ''' <summary>
  ''' Runs IDEP.exe inside the test process, the way its Sub Main does: a fresh copy of the built
  ''' base folder becomes the current folder, IDEP.Main.ApplicationMain runs (singletons, users,
  ''' session: the login dialog answered with the given user and password, Deployment, LoadGui,
  ''' OverallContext, LoadAfterUpgradeData, SetStartPsi, New Mdi, Application.Run) and, once the
  ''' main window is up and its start-up threads are done, the test body runs inside the
  ''' program's message loop. Then the harness exits through the program's Exit and the session's
  ''' own teardown runs (when the body makes the program exit, e.g. an installed feature, the
  ''' session ends there; a login dialog shown again after the body is cancelled). With
  ''' Cn8AtLogin the login dialog's CN8 choice is ticked. Modal windows never block: a timer on
  ''' the loop answers message boxes (the default button, or the next queued Answers entry) and
  ''' records their texts in Messages;
  ''' other modal windows go to the action given with OnDialog for their type, else are cancelled
  ''' (their type and title are recorded in Dialogs).
  ''' Each Session starts from a fresh copy of the base folder and with the program's registry
  ''' settings (HKCU SOFTWARE\Jalvedor) cleared: a first run. Run again for a next start on the
  ''' same folder and settings (Messages and Dialogs go on).
  ''' Usage:  Using s As New Session()
  '''           s.Run("ADMIN", "ADMIN", Sub() s.Menu("Users") ... )
  '''         End Using
  ''' </summary>
  Public Class Session
    Implements IDisposable

    Public ReadOnly BaseFolder As String
    ''' <summary>Title and text of each message box, in order: "title|text".</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Type name and title of each other modal window: "TypeName|title".</summary>
    Public ReadOnly Dialogs As New List(Of String)
    ''' <summary>Buttons for the next message boxes, in order; the default button when empty.</summary>
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Public ExitCode As Integer
    Public LoggedIn As Boolean
    ''' <summary>The user ticks the login dialog's CN8 choice (the stand-alone CN8 browser).</summary>
    Public Cn8AtLogin As Boolean
    ''' <summary>Seconds a session may take before the harness stops its message loop.</summary>
    Public TimeoutSeconds As Integer = 180

    Private ReadOnly _handlers As New List(Of KeyValuePair(Of Type, Action(Of Form)))
    Private ReadOnly _seen As New HashSet(Of Form)
    Private _user, _password As String
    Private _body As Action
    Private _bodyStarted, _bodyDone, _closing, _loopEnded As Boolean
    Private _closeAsked As DateTime
    Private _started As DateTime
    Private _readySince As DateTime = DateTime.MaxValue
    Private _failure As Exception
    Private _notReady As String

    Public Sub New(<CallerFilePath> Optional ByVal source As String = Nothing)
      BaseFolder = Path.Combine(Path.GetTempPath(), "idep_" & Guid.NewGuid().ToString("N"))
      CopyFolder(BuiltBaseFolder(source), BaseFolder)
      Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Jalvedor", False)
    End Sub

    ''' <summary>The built base folder: where IDEP.exe was loaded from, else the App build output.</summary>
    Private Shared Function BuiltBaseFolder(ByVal source As String) As String
      Dim here As String = Path.GetDirectoryName(GetType(Global.IDEP.Main).Assembly.Location)
      If File.Exists(Path.Combine(here, "DK", "Templates", "psi.mdb")) Then Return here
      Dim repo As String = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(source)))
      Return Path.Combine(repo, "001_IDEP", "src", "bin", "Debug", "net48")
    End Function

    Private Shared Sub CopyFolder(ByVal from As String, ByVal target As String)
      Directory.CreateDirectory(target)
      For Each f As String In Directory.GetFiles(from)
        File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
      Next
      For Each d As String In Directory.GetDirectories(from)
        CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
      Next
    End Sub

    ''' <summary>Copies the base folder's Variants/name over the base folder (a member state's other settings).</summary>
    Public Sub Overlay(ByVal name As String)
      CopyFolder(Path.Combine(BaseFolder, "Variants", name), BaseFolder)
    End Sub

    ''' <summary>The main window while the session runs.</summary>
    Public ReadOnly Property Mdi() As Global.IDEP.Screens.Mdi
      Get
        Return Global.IDEP.Main.MainWindow
      End Get
    End Property

    ''' <summary>What the test gives to a modal window of type T (or a subtype) when it opens.</summary>
    Public Sub OnDialog(Of T As Form)(ByVal action As Action(Of T))
      _handlers.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) action(DirectCast(f, T))))
    End Sub

    ''' <summary>
    ''' Starts the program logged in as user (the login dialog is filled in as the user does),
    ''' runs body once the main window is ready, exits the program and returns its exit code
    ''' (1 = normal stop; also when the login was refused: then body does not run and LoggedIn
    ''' is False). An exception of body is thrown again here, after the program has ended.
    ''' </summary>
    Public Function Run(ByVal user As String, ByVal password As String, ByVal body As Action) As Integer
      _user = user
      _password = password
      _body = body
      _started = DateTime.Now
      _bodyStarted = False
      _bodyDone = False
      _closing = False
      _loopEnded = False
      _notReady = Nothing
      ' In use each session is a process of its own: connections that threads of an earlier
      ' session in this process still hold (e.g. a download waiting on its closed window) must
      ' not use up the two each server gets.
      Net.ServicePointManager.DefaultConnectionLimit = 1000
      LoggedIn = False
      Environment.CurrentDirectory = BaseFolder
      ' The application settings are read once per process; each session has its own base folder.
      GetType(Configuration.ApplicationSettings).GetField("_singleton", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
      Using watcher As New Timer()
        watcher.Interval = 50
        AddHandler watcher.Tick, AddressOf Watch
        watcher.Start()
        ExitCode = CInt(GetType(Global.IDEP.Main).GetMethod("ApplicationMain", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
        watcher.Stop()
      End Using
      If _failure IsNot Nothing Then Throw New Exception("The test body failed: " & _failure.Message, _failure)
      If _bodyStarted AndAlso Not _bodyDone Then Throw New TimeoutException("The session was stopped after " & TimeoutSeconds & " s")
      If _notReady IsNot Nothing Then Throw New TimeoutException("The main window was not ready after " & TimeoutSeconds & " s; open: " & _notReady)
      Return ExitCode
    End Function

    Public Function Run(ByVal body As Action) As Integer
      Return Run("ADMIN", "ADMIN", body)
    End Function

    Private Sub Watch(ByVal sender As Object, ByVal e As EventArgs)
      Try
        WatchForms()
      Catch ex As InvalidOperationException
        ' Another thread opened or closed a form meanwhile (Mono's list of open forms is not
        ' thread-safe): next tick. Let through, it would end the loop and stop this timer.
      End Try
    End Sub

    Private Sub WatchForms()
      For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
        If Not f.Modal OrElse Not f.IsHandleCreated OrElse f.IsDisposed Then Continue For
        Try
          If Not _seen.Contains(f) Then
            _seen.Add(f)
            ' Handled from the form's own message loop (message boxes of start-up threads run on
            ' their thread), and outside this tick, so a handler may open further dialogs.
            f.BeginInvoke(New MethodInvoker(Sub() Answer(f)))
          End If
        Catch ex As InvalidOperationException
          ' closed meanwhile
        End Try
      Next
      Dim window As Global.IDEP.Screens.Mdi = Mdi
      If window IsNot Nothing AndAlso window.IsDisposed Then
        ' The program closed its main window inside the body (an installed feature exits): Mono
        ' posts the loop's quit message to the context's main window, which is gone by then, so
        ' the loop runs on. It is ended here once, through a context without that window.
        If Not _loopEnded AndAlso (_bodyDone OrElse DateTime.Now > _started.AddSeconds(TimeoutSeconds)) Then
          _loopEnded = True
          _closing = True
          Dim loopThread As Type = GetType(Application).GetNestedType("MWFThread", BindingFlags.NonPublic)
          Dim current As Object = loopThread.GetProperty("Current", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
          Dim context As ApplicationContext = CType(loopThread.GetProperty("Context", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(current), ApplicationContext)
          context.MainForm = Nothing
          context.ExitThread()
        End If
        Return
      End If
      If window Is Nothing OrElse Not window.IsHandleCreated Then Return
      If Not _bodyStarted AndAlso Ready(window) Then
        _bodyStarted = True
        window.BeginInvoke(New MethodInvoker(AddressOf RunBody))
      ElseIf _bodyDone AndAlso Not _closing Then
        _closing = True
        _closeAsked = DateTime.Now
        window.BeginInvoke(New MethodInvoker(Sub() window.ExitInvoke(Nothing)))
      ElseIf (_closing AndAlso DateTime.Now > _closeAsked.AddSeconds(20)) OrElse DateTime.Now > _started.AddSeconds(TimeoutSeconds) Then
        If Not _bodyStarted AndAlso _notReady Is Nothing Then _notReady = String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & "|" & f.Text))
        _closing = True
        _closeAsked = DateTime.Now
        Application.ExitThread()
      End If
    End Sub

    ''' <summary>
    ''' The main window shows, the start-up threads are done and no modal window is open, for a
    ''' whole second.
    ''' </summary>
    Private Function Ready(ByVal window As Global.IDEP.Screens.Mdi) As Boolean
      ' The start-up threads (not with quick start or in safe mode) end by resuming the cache refresh.
      Dim threaded As Boolean = Not window.QuickStart AndAlso Not Global.IDEP.Context.OverallContext.SafeMode
      Dim now As Boolean = window.Visible AndAlso Not (threaded AndAlso Caching.CacheManager.SuspendPeriodicRefresh) AndAlso _
        Not Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal)
      For Each flag As String In New String() {"_thread1Busy", "_thread2Busy", "_thread3Busy"}
        Dim fi As FieldInfo = GetType(Global.IDEP.Screens.Mdi).GetField(flag, BindingFlags.NonPublic Or BindingFlags.Instance)
        If fi IsNot Nothing AndAlso CBool(fi.GetValue(window)) Then now = False
      Next
      If Not now Then
        _readySince = DateTime.MaxValue
        Return False
      End If
      If _readySince = DateTime.MaxValue Then _readySince = DateTime.Now
      Return DateTime.Now > _readySince.AddSeconds(1)
    End Function

    Private Sub RunBody()
      LoggedIn = True
      Try
        _body()
      Catch ex As Exception
        _failure = ex
      Finally
        _bodyDone = True
      End Try
    End Sub

    Private Sub Answer(ByVal f As Form)
      Try
        If f.IsDisposed Then Return
        If TypeOf f Is Global.IDEP.Views.Login Then
          LogIn(f)
        ElseIf f.GetType().Name = "MessageForm" OrElse f.GetType().Name = "MessageBoxForm" Then
          AnswerMessage(f)
        ElseIf Not CBool(GetType(Form).GetField("shown_raised", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)) Then
          ' Answered as the user sees it: once shown (its Load done).
          Threading.Thread.Sleep(20)
          f.BeginInvoke(New MethodInvoker(Sub() Answer(f)))
        Else
          Dialogs.Add(f.GetType().Name & "|" & f.Text)
          For Each h As KeyValuePair(Of Type, Action(Of Form)) In _handlers
            If h.Key.IsInstanceOfType(f) Then
              h.Value.Invoke(f)
              Return
            End If
          Next
          f.DialogResult = DialogResult.Cancel
        End If
      Catch ex As Exception
        If _failure Is Nothing Then _failure = ex
        If Not f.IsDisposed Then f.DialogResult = DialogResult.Cancel
      End Try
    End Sub

    Private Sub AnswerMessage(ByVal f As Form)
      Dim text As String = String.Join(" ", Controls(Of Label)(f).Select(Function(l) l.Text))
      Dim monoText As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
      If monoText IsNot Nothing Then text = CStr(monoText.GetValue(f))
      Dim buttons As List(Of Button) = Controls(Of Button)(f)
      If buttons.Count > 0 AndAlso Not buttons(0).CanSelect Then
        ' A box that can't be clicked yet (disabled while another thread's box shows) is answered
        ' once it can.
        Threading.Thread.Sleep(50)
        f.BeginInvoke(New MethodInvoker(Sub() Answer(f)))
        Return
      End If
      Messages.Add(f.Text & "|" & text)
      Dim choice As Button = TryCast(f.AcceptButton, Button)
      ' While the harness exits, confirmations take the first button (Yes / OK).
      If _closing AndAlso buttons.Count > 0 Then choice = buttons(0)
      If Answers.Count > 0 Then
        Dim wanted As DialogResult = Answers.Dequeue()
        choice = buttons.FirstOrDefault(Function(b) b.DialogResult = wanted)
        If choice Is Nothing Then Throw New InvalidOperationException("No button " & wanted.ToString() & " in message " & text)
      End If
      If choice Is Nothing Then f.Close() Else choice.PerformClick()
    End Sub

    ''' <summary>The user types the name and the password, and clicks OK when it becomes enabled.</summary>
    Private Sub LogIn(ByVal f As Form)
      Dim name As TextBox = FindControl(Of TextBox)(f, "txtUsername")
      Dim password As TextBox = FindControl(Of TextBox)(f, "txtPassword")
      name.Text = _user
      password.Text = _password
      If Cn8AtLogin AndAlso Not _bodyStarted Then FindControl(Of RadioButton)(f, "optCn8").PerformClick()
      Dim ok As Control = FindControl(Of Control)(f, "btnOk")
      ' With several member states the program shows the login again after the session: cancel it.
      If _bodyStarted Then
        DirectCast(FindControl(Of Control)(f, "btnCancel"), IButtonControl).PerformClick()
      ElseIf ok.Enabled Then
        DirectCast(ok, IButtonControl).PerformClick()
      Else
        Dialogs.Add("Login|refused")
        DirectCast(FindControl(Of Control)(f, "btnCancel"), IButtonControl).PerformClick()
      End If
    End Sub

    ''' <summary>Every control of type T on the form, in order.</summary>
    Public Shared Function Controls(Of T As Control)(ByVal parent As Control) As List(Of T)
      Dim result As New List(Of T)
      For Each c As Control In parent.Controls
        If TypeOf c Is T Then result.Add(DirectCast(c, T))
        result.AddRange(Controls(Of T)(c))
      Next
      Return result
    End Function

    Public Shared Function FindControl(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
      Dim found As Control() = parent.Controls.Find(name, True)
      If found.Length = 0 Then Throw New InvalidOperationException("No control " & name & " on " & parent.GetType().Name)
      Return DirectCast(found(0), T)
    End Function

    ''' <summary>
    ''' True when the user can see the control: it is visible, has a size and its middle lies in
    ''' the client area of each container up to its window.
    ''' </summary>
    Public Shared Function Shown(ByVal c As Control) As Boolean
      If Not c.Visible OrElse c.Width <= 0 OrElse c.Height <= 0 Then Return False
      Dim middle As New Drawing.Point(c.Width \ 2, c.Height \ 2)
      While Not TypeOf c Is Form
        middle.Offset(c.Location)
        If c.Width <= 0 OrElse c.Height <= 0 OrElse Not c.Parent.ClientRectangle.Contains(middle) Then Return False
        c = c.Parent
      End While
      Return True
    End Function

    ''' <summary>The user types value into the entry named name, which must be shown (Shown).</summary>
    Public Shared Sub Type(ByVal f As Control, ByVal name As String, ByVal value As Object)
      Dim entry As EntryControls.AnyEntry = FindControl(Of EntryControls.AnyEntry)(f, name)
      Assert.True(Shown(entry), name & " can't be seen in " & f.Text)
      entry.Field.AnyValue = value
      Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicks the command with this mnemonic (key) in the main window's menus, as the user does:
    ''' through the program's MenuHandling click handler. Disabled or missing commands fail.
    ''' </summary>
    Public Sub Menu(ByVal key As String)
      Dim item As MenuHandling.MenuItem = FindMenu(key, Mdi.Menu)
      If item Is Nothing Then Throw New InvalidOperationException("No menu command " & key)
      If Not item.Enabled OrElse Not item.Visible Then Throw New InvalidOperationException("Menu command " & key & " is disabled")
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>True when the main menus hold an enabled, visible command with this mnemonic.</summary>
    Public Function MenuEnabled(ByVal key As String) As Boolean
      Dim item As MenuHandling.MenuItem = FindMenu(key, Mdi.Menu)
      Return item IsNot Nothing AndAlso item.Enabled AndAlso item.Visible
    End Function

    ''' <summary>The command with this key (MenuHandler.FindMenuItem fails on the window list's plain items).</summary>
    Public Shared Function FindMenu(ByVal key As String, ByVal menu As Menu) As MenuHandling.MenuItem
      For Each item As System.Windows.Forms.MenuItem In menu.MenuItems
        Dim own As MenuHandling.MenuItem = TryCast(item, MenuHandling.MenuItem)
        If own IsNot Nothing AndAlso own.Key = key Then Return own
        Dim found As MenuHandling.MenuItem = FindMenu(key, item)
        If found IsNot Nothing Then Return found
      Next
      Return Nothing
    End Function

    ''' <summary>The first open window of type T (a child of the main window or any other form).</summary>
    Public Function Window(Of T As Form)() As T
      Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>The actor of the open list window with this actor type (Mdi.FindActor).</summary>
    Public Function ListActor(Of T As ActorX.ListActor)() As T
      Return DirectCast(Mdi.FindActor(GetType(T)), T)
    End Function

    ''' <summary>
    ''' Adds a declarant as a super user does, in the "Add PSI details" window (the start opens it
    ''' while there is none; else Parties > Psis, Add): the declarant code, the organisation and
    ''' the first category of each flow go into the window's record. The VAT component can't load
    ''' here, so VatCheck.Check refuses every declarant code and OK stays disabled; the harness
    ''' then does what PsiActor.Save does after that check: copies the PSI template database and
    ''' saves the record's row through the list. The new declarant becomes the current one.
    ''' </summary>
    Public Function AddDeclarant(ByVal id As String, ByVal organisation As String) As Boolean
      Dim details As ViewX.ManagedForm = PsiDetailsWindow()
      If details Is Nothing Then
        Menu("Psis")
        Menu("Add")
        details = PsiDetailsWindow()
      End If
      Dim actor As ActorX.ActorBase = details.Actor
      Dim record As Global.IDEP.FieldSets.DeclarantRecord = DirectCast(actor, Global.IDEP.Actors.PsiActor).FieldSet
      record.KeyField.Value = id
      record.Organisation.Value = organisation
      For Each category As Validation.EnumField In New Validation.EnumField() {record.CategoryArrival, record.CategoryDispatch}
        If category IsNot Nothing AndAlso String.IsNullOrEmpty(category.Value) Then category.Value = category.PickList.GetByIndex(0).Key
      Next
      Dim ok As Control = FindControl(Of Control)(details, "btnOk")
      If ok.Enabled Then
        DirectCast(ok, IButtonControl).PerformClick()
      Else
        Dim psi As String = Global.IDEP.Deployment.Deploy("Psi", id)
        Directory.CreateDirectory(Path.GetDirectoryName(psi))
        File.Copy(Global.IDEP.Deployment.Deploy("Psi"), psi, True)
        File.SetAttributes(psi, FileAttributes.Normal)
        Dim row As DataRow = actor.DataRow
        record.SaveDataRow(row)
        actor.ListActor.DataSet.Tables(0).Rows.Add(row)
        If Not actor.ListActor.Save() Then Return False
        record.HasChanges = False
        details.Close()
      End If
      Application.DoEvents()
      Global.IDEP.Context.OverallContext.RefreshCaches()
      If Not Global.IDEP.Context.PsiContext.IsCurrentId(id) Then Mdi.SwitchPsi(id)
      Return Global.IDEP.Context.PsiContext.IsCurrentId(id)
    End Function

    Private Function PsiDetailsWindow() As ViewX.ManagedForm
      Return Application.OpenForms.OfType(Of ViewX.ManagedForm)().FirstOrDefault(Function(f) TypeOf f.Actor Is Global.IDEP.Actors.PsiActor AndAlso f.Actor.Mode = ActorX.Mode.Add)
    End Function

    ''' <summary>Runs the message loop until condition holds or seconds pass; returns condition.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
      Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
      While Not condition()
        If DateTime.Now > until Then Return False
        Application.DoEvents()
        Threading.Thread.Sleep(20)
      End While
      Return True
    End Function

    ''' <summary>What the screen shows in place, as a picture.</summary>
    Public Shared Function Screenshot(ByVal place As Drawing.Rectangle) As Drawing.Bitmap
      Dim picture As New Drawing.Bitmap(place.Width, place.Height)
      Using g As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
        g.CopyFromScreen(place.Location, Drawing.Point.Empty, place.Size)
      End Using
      Return picture
    End Function

    ''' <summary>Runs SQL on a database file with the sqlite3 command; returns its output.</summary>
    Public Shared Function Sql(ByVal file As String, ByVal text As String) As String
      Dim info As New Diagnostics.ProcessStartInfo("sqlite3", """" & file & """")
      info.UseShellExecute = False
      info.RedirectStandardInput = True
      info.RedirectStandardOutput = True
      Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
        p.StandardInput.Write(text)
        p.StandardInput.Close()
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
      End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      Environment.CurrentDirectory = Path.GetTempPath()
      Try
        Directory.Delete(BaseFolder, True)
      Catch ex As IOException
      End Try
    End Sub

  End Class

End Namespace
