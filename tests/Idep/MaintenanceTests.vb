Imports System.Globalization
Imports System.Reflection
Imports ICSharpCode.SharpZipLib.Zip
Imports IDEP.Context
Imports IDEP.Maintenance

Namespace Idep

  ''' <summary>
  ''' The Maintenance menu (super user): backup (manual, automatic at start, reminder),
  ''' restore, compact and repair, download from another installation, check for upgrades and
  ''' install features. Declarants are put in the base folder before the start, as Maintenance >
  ''' Download leaves them: a Declarants row in local.mdb and a psi database with one return.
  ''' The upgrade site is the one .ci/run serves on 127.0.0.1:8083 (DK/ms.xml NET_URL).
  ''' </summary>
  Public Class MaintenanceTests

    Private Shared Sub AddDeclarant(ByVal ms As String, ByVal id As String, ByVal period As String)
      Directory.CreateDirectory(Path.Combine(ms, "psi"))
      File.Copy(Path.Combine(ms, "Templates", "psi.mdb"), Path.Combine(ms, "psi", id & ".mdb"))
      ' local.mdb ships zipped: inflated here (the zip dropped) as a first start does.
      Dim zip As String = Path.Combine(ms, "local.mdb.zip")
      If File.Exists(zip) AndAlso Compression.Utility.Inflate(zip, ms) Then File.Delete(zip)
      Session.Sql(Path.Combine(ms, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch, LastReturnNumber) VALUES ('" & id & "', 'Org " & id & "', '2', '2', 1);")
      Session.Sql(Path.Combine(ms, "psi", id & ".mdb"), "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, LastItemNumber, LineCount) VALUES (1, '" & period & "', 'A', '1', '2', 1, 1);" &
          "INSERT INTO ReturnLines (ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, PartnerCountry, CN8Code, NetMass, InvoiceValue, StatisticalValue) VALUES (1, 1, 1, -1, 'DE', '01012100', 100, 5000, 5000);")
    End Sub

    ''' <summary>
    ''' The file and folder dialogs: the user types the next name and clicks Save or Open, or picks
    ''' the next folder and clicks OK.
    ''' </summary>
    Private Shared Sub AnswerFileDialogs(ByVal s As Session, ByVal names As Queue(Of String))
      s.OnDialog(Of Form)(
        Sub(f)
          Dim owner As Object = f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)
          If names.Count = 0 OrElse owner Is Nothing Then
            f.DialogResult = DialogResult.Cancel
          ElseIf TypeOf owner Is FolderBrowserDialog Then
            DirectCast(owner, FolderBrowserDialog).SelectedPath = names.Dequeue()
            Session.Controls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
          Else
            Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = names.Dequeue()
            f.AcceptButton.PerformClick()
          End If
        End Sub)
    End Sub

    ''' <summary>Clicks a command of a window (its context menu), as the user does.</summary>
    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    Private Shared Function Entries(ByVal zip As String) As String()
      Using z As New ZipFile(zip)
        Return z.Cast(Of ZipEntry)().Select(Function(e) e.Name).Where(Function(n) Not n.Contains("/log/")).OrderBy(Function(n) n).ToArray()
      End Using
    End Function

    Private Shared Function StubLog() As String
      Dim log As String = Environment.GetEnvironmentVariable("STUB_LOG")
      If log Is Nothing OrElse Not File.Exists(log) Then Return String.Empty
      Return File.ReadAllText(log)
    End Function

    ' The automatic backup at start (once a day, into the backup folder), Maintenance >
    ' Backup into a chosen file (not into the base folder itself), and the reminder the start
    ' gives when automatic backups are off (again only after its interval).
    <Fact>
    Public Sub BackupManualAutomaticAndReminder()
      Using s As New Session()
        AddDeclarant(Path.Combine(s.BaseFolder, "DK"), "11111111", Date.Today.Year & "01")
        Dim saved As String = Path.Combine(s.BaseFolder, "saved")
        Directory.CreateDirectory(saved)
        AnswerFileDialogs(s, New Queue(Of String)({Path.Combine(s.BaseFolder, "here.pritalor"), Path.Combine(saved, "mine.pritalor")}))
        Dim started As DateTime = DateTime.Now.AddSeconds(-2)
        s.Run(Sub()
                Dim automatic As String = Path.Combine(BackupRestore.BackupDirectory, "DK_IDEPBAK_" & Date.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".pritalor")
                Assert.True(File.GetLastWriteTime(automatic) >= started)
                Assert.Equal({"DK/BackupMarker.inf", "DK/local.mdb", "DK/psi/11111111.mdb", "Users.xml"}, Entries(automatic))
                Assert.Equal(Date.Today, New Global.IDEP.Settings.Preferences().LastBackupDate)

                s.Menu("Backup")
                Assert.Contains("Illegal file", s.Messages.Last())
                Assert.False(File.Exists(Path.Combine(s.BaseFolder, "here.pritalor")))
                s.Answers.Enqueue(DialogResult.Yes)
                s.Menu("Backup")
                Dim mine As String = Path.Combine(saved, "mine.pritalor")
                Assert.Equal({"DK/BackupMarker.inf", "DK/local.mdb", "DK/Maintenance.xml", "DK/psi/11111111.mdb", "Users.xml"}, Entries(mine))
                Assert.False(File.Exists(Path.Combine(s.BaseFolder, "DK", "BackupMarker.inf")))
                Assert.Contains(mine, File.ReadAllText(Path.Combine(s.BaseFolder, "DK", "Maintenance.xml")))

                ' The start's backup step again, with automatic backups switched off: a reminder,
                ' then none until the interval (M3 in Gui.xml) has passed.
                Dim prefs As New Global.IDEP.Settings.Preferences()
                prefs.AutomaticBackup = False
                Dim startupBackup As MethodInfo = GetType(Global.IDEP.Screens.Mdi).GetMethod("PerformStartupActions_3", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim count As Integer = s.Messages.Count
                startupBackup.Invoke(s.Mdi, Nothing)
                Assert.Equal(count + 1, s.Messages.Count)
                Assert.Contains("Remind backup", s.Messages.Last())
                startupBackup.Invoke(s.Mdi, Nothing)
                Assert.Equal(count + 1, s.Messages.Count)
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Maintenance > Restore lists the backups of the maintenance log; restoring one puts
    ' the databases back as they were (a return deleted since comes back) and the program goes on
    ' with them (only an older-generation backup asks for an exit).
    <Fact>
    Public Sub RestoreBackup()
      Using s As New Session()
        Dim psi As String = Path.Combine(s.BaseFolder, "DK", "psi", "11111111.mdb")
        AddDeclarant(Path.Combine(s.BaseFolder, "DK"), "11111111", Date.Today.Year & "01")
        Dim saved As String = Path.Combine(s.BaseFolder, "saved")
        Directory.CreateDirectory(saved)
        AnswerFileDialogs(s, New Queue(Of String)({Path.Combine(saved, "before.pritalor")}))
        Dim code As Integer = s.Run(
          Sub()
            s.Answers.Enqueue(DialogResult.Yes)
            s.Menu("Backup")
            Session.Sql(psi, "DELETE FROM ReturnLines; DELETE FROM ReturnHeaders;")
            s.Menu("Restore")
            Dim restore As Global.IDEP.Actors.RestoreListActor = s.ListActor(Of Global.IDEP.Actors.RestoreListActor)()
            Dim grid As Gui.Grid.ListGrid = CType(restore.View, ViewX.ListForm).Grid
            Dim row As Integer = Enumerable.Range(0, grid.DataView.Count).First(Function(i) grid.DataView(i)("FileName").ToString().EndsWith("before.pritalor"))
            grid.ForceSelect(row)
            s.Answers.Enqueue(DialogResult.Yes)
            Command(restore.View, "RestoreSelected")
            Assert.Contains("before.pritalor", s.Messages.Last())
            Assert.Equal("1|1", Session.Sql(psi, "SELECT count(*) FROM ReturnHeaders; SELECT count(*) FROM ReturnLines;").Replace(vbLf, "|"))
            Assert.Equal("11111111", PsiContext.CurrentId)
            Assert.Contains("Restore", File.ReadAllText(Path.Combine(s.BaseFolder, "DK", "Maintenance.xml")))
          End Sub)
        Assert.True(s.LoggedIn)
        Assert.Equal(1, code)
      End Using
    End Sub

    ' Maintenance > Compact and Repair rebuild local.mdb and every psi database (keeping a
    ' .bak copy; repair also keeps the damaged one as .sav) with their data; in safe mode too
    ' (here: ms.xml's years do not match ms_YYYY.xml), where every psi database of the folder is taken.
    <Fact>
    Public Sub CompactAndRepairAllDatabases()
      For Each safe As Boolean In {False, True}
        Using s As New Session()
          Dim ms As String = Path.Combine(s.BaseFolder, "DK")
          AddDeclarant(ms, "11111111", Date.Today.Year & "01")
          AddDeclarant(ms, "22222222", Date.Today.Year & "02")
          If safe Then File.WriteAllText(Path.Combine(ms, "ms.xml"), File.ReadAllText(Path.Combine(ms, "ms.xml")).Replace("<MS N=""FromYear"" V=""2025""/>", "<MS N=""FromYear"" V=""2024""/>"))
          s.Run(Sub()
                  Assert.Equal(safe, OverallContext.SafeMode)
                  For Each operation As String In {"Compact", "Repair"}
                    s.Answers.Enqueue(DialogResult.Yes)
                    s.Menu(operation)
                    Assert.EndsWith("3/3", s.Messages.Last())
                    For Each db As String In {"local", "psi/11111111", "psi/22222222"}
                      Assert.True(File.Exists(Path.Combine(ms, db & If(operation = "Compact", ".bak", ".sav"))))
                    Next
                  Next
                End Sub)
          Assert.True(s.LoggedIn)
          Assert.Equal("11111111|22222222", Session.Sql(Path.Combine(ms, "local.mdb"), "SELECT Declarant FROM Declarants ORDER BY 1;").Replace(vbLf, "|"))
          Assert.Equal("1|1", Session.Sql(Path.Combine(ms, "psi", "22222222.mdb"), "SELECT count(*) FROM ReturnHeaders; SELECT count(*) FROM ReturnLines;").Replace(vbLf, "|"))
        End Using
      Next
    End Sub

    ' Maintenance > Download from another installation's member state folder: a new
    ' declarant comes with its database, a known one gets the other's returns under new numbers;
    ' its log tells what was done, and Maintenance > Download log shows it.
    <Fact>
    Public Sub DownloadFromOtherInstallation()
      Using s As New Session()
        Dim ms As String = Path.Combine(s.BaseFolder, "DK")
        AddDeclarant(ms, "11111111", Date.Today.Year & "01")
        Dim other As String = Path.Combine(s.BaseFolder, "other", "DK")
        Directory.CreateDirectory(other)
        File.Copy(Path.Combine(ms, "Templates", "local.mdb"), Path.Combine(other, "local.mdb"))
        Directory.CreateDirectory(Path.Combine(other, "Templates"))
        File.Copy(Path.Combine(ms, "Templates", "psi.mdb"), Path.Combine(other, "Templates", "psi.mdb"))
        AddDeclarant(other, "11111111", Date.Today.Year & "03")
        AddDeclarant(other, "33333333", Date.Today.Year & "04")
        AnswerFileDialogs(s, New Queue(Of String)({other}))
        s.Run(Sub()
                s.Answers.Enqueue(DialogResult.No)
                s.Menu("Download")
                Assert.True(OverallContext.CcDeclarants.Contains("33333333"))
                Assert.Equal(Date.Today.Year & "01|" & Date.Today.Year & "03", Session.Sql(Path.Combine(ms, "psi", "11111111.mdb"), "SELECT ReturnPeriod FROM ReturnHeaders ORDER BY ReturnNumber;").Replace(vbLf, "|"))
                Assert.Equal("2|2", Session.Sql(Path.Combine(ms, "psi", "11111111.mdb"), "SELECT max(ReturnNumber) FROM ReturnHeaders; SELECT count(*) FROM ReturnLines;").Replace(vbLf, "|"))
                Assert.Equal("1", Session.Sql(Path.Combine(ms, "psi", "33333333.mdb"), "SELECT count(*) FROM ReturnHeaders;"))
                Assert.Contains("Download complete", s.Messages.First(Function(m) m.Contains("33333333*")))
                Dim log As String = File.ReadAllText(Path.Combine(ms, "log", "DownloadLog.txt"))
                Assert.Contains("33333333", log)
                Assert.Contains("Download: " & Localisation.Constants.Yes, log)
                ' The progress log written during the merge is kept ahead of the summary.
                Assert.Contains("STARTED at", log)
                Assert.False(File.Exists(Path.Combine(other, "download.mem")))
                ' Maintenance > Download log opens the log (through explorer, the stand-in on PATH).
                s.Menu("DownloadLog")
                Assert.True(Session.WaitFor(Function() StubLog().Contains("explorer " & Path.Combine(ms, "log", "DownloadLog.txt"))))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Maintenance > Check for upgrades and Install features against the upgrade site. The
    ' installed release (DK/setup/idep.ini) is the site's: no upgrade; installing features runs the
    ' site's installer with /f, then the program exits. An older installation is offered the
    ' upgrade at start, with the site's message (Message_EN.txt); it installs it (the installer
    ' with /u) and starts again. A newer release on the safety site only is offered too.
    <Fact>
    Public Sub CheckForUpgradesAndInstallFeatures()
      Using s As New Session()
        Dim code As Integer = s.Run(
          Sub()
            s.Menu("CheckForUpgrades")
            Assert.Contains("No upgrade available", s.Messages.Last(), StringComparison.OrdinalIgnoreCase)
            s.Menu("CfuDuringStart")
            Assert.False(New Global.IDEP.Settings.Features().CfuDuringStart)
            s.Menu("InstallFeatures")
          End Sub)
        Assert.True(s.LoggedIn)
        Assert.Equal(1, code)
        Assert.Contains("GetRelease /l EN /t " & s.BaseFolder & " /f", StubLog())
        Assert.Contains("Exit after download", s.Messages.Last())
      End Using
      Using s As New Session()
        Dim installed As String = Path.Combine(s.BaseFolder, "DK", "setup", "idep.ini")
        File.WriteAllText(installed, "[IDEP]" & vbCrLf & "IniVersion=V0-9-0" & vbCrLf)
        s.Answers.Enqueue(DialogResult.Yes)
        s.Run(Sub()
                Assert.Contains(s.Messages, Function(m) m.IndexOf("Install upgrade", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso m.Contains("Release 1.0.0 of the program"))
                Assert.Contains("IniVersion=V1-0-0", File.ReadAllText(installed))
              End Sub)
        Assert.True(s.LoggedIn)
        Assert.Contains("GetRelease /l EN /t " & s.BaseFolder & " /u", StubLog())
      End Using
      Dim safety As String = Path.Combine(Environment.GetEnvironmentVariable("IDEP_UPGRADE_DIR"), "safety", "DK", "idep.ini")
      Using s As New Session()
        Directory.CreateDirectory(Path.GetDirectoryName(safety))
        File.WriteAllText(safety, "[IDEP]" & vbCrLf & "IniVersion=V1-1-0" & vbCrLf)
        s.Answers.Enqueue(DialogResult.No)
        Try
          s.Run(Sub() Assert.Contains(s.Messages, Function(m) m.IndexOf("Install upgrade", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso m.Contains("1.1.0")))
        Finally
          File.Delete(safety)
        End Try
      End Using
    End Sub

  End Class

End Namespace
