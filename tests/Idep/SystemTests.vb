Imports System.Diagnostics

Namespace Idep

  ''' <summary>
  ''' System > Preferences and Edit views, the Window and Help menus, the interface
  ''' language and Exit, and the work the main window starts in the background, run from
  ''' the program's start as the user runs them. Variants (LU, DA) are copied over the base folder
  ''' and the other member states removed, so the login offers one member state.
  ''' </summary>
  Public Class SystemTests

    Private Const Psi As String = "12345678"

    ''' <summary>
    ''' The member state folder ms (after copying the variant, if any) as the only one, with the
    ''' declarant 12345678 and its empty database.
    ''' </summary>
    Private Shared Function Prepare(ByVal s As Session, ByVal ms As String, Optional ByVal overlay As String = Nothing) As String
      If overlay IsNot Nothing Then s.Overlay(overlay)
      For Each other As String In New String() {"DK", "SE", "PT", "BE", "LU"}
        If other <> ms AndAlso Directory.Exists(Path.Combine(s.BaseFolder, other)) Then Directory.Delete(Path.Combine(s.BaseFolder, other), True)
      Next
      Dim folder As String = Path.Combine(s.BaseFolder, ms)
      Directory.CreateDirectory(Path.Combine(folder, "psi"))
      File.Copy(Path.Combine(folder, "Templates", "psi.mdb"), Path.Combine(folder, "psi", Psi & ".mdb"))
      ' local.mdb ships zipped: inflated here (the zip dropped) as a first start does.
      Dim zip As String = Path.Combine(folder, "local.mdb.zip")
      If File.Exists(zip) AndAlso Compression.Utility.Inflate(zip, folder) Then File.Delete(zip)
      Session.Sql(Path.Combine(folder, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('" & Psi & "', 'Org', '2', '2');")
      Return folder
    End Function

    ''' <summary>System > Preferences; the choices are stored and take effect at once.</summary>
    <Fact>
    Public Sub PreferencesAreStoredAndApplied()
      Using s As New Session()
        Prepare(s, "DK")
        s.OnDialog(Of Global.IDEP.Views.Preferences)(
          Sub(f)
            Session.FindControl(Of CheckBox)(f, "chkCentering").Checked = False
            Session.FindControl(Of CheckBox)(f, "chkAutomaticBackup").Checked = False
            f.OkButton.PerformClick()
          End Sub)
        s.Run(Sub()
                Assert.True(Gui.Grid.ColumnStyles.Centering)
                s.Menu("Preferences")
                Assert.Contains(s.Dialogs, Function(d) d.StartsWith("Preferences|"))
                Assert.False(Gui.Grid.ColumnStyles.Centering)
                Dim stored As New Global.IDEP.Settings.Preferences()
                Assert.False(stored.Centering)
                Assert.False(stored.AutomaticBackup)
              End Sub)
      End Using
    End Sub

    ''' <summary>
    ''' LU: System > Edit views moves the unused columns into the user's view of category 2;
    ''' OK writes Config/ADMIN-Views.xml and the lines list's view (ViewManager.GetView) has them.
    ''' </summary>
    <Fact>
    Public Sub LuUserEditsTheListColumnView()
      Using s As New Session()
        Dim folder As String = Prepare(s, "LU", "LU")
        Dim shown As String = Nothing
        s.OnDialog(Of Global.IDEP.Extensions.View.ViewEditor)(
          Sub(f)
            ' Category 2 (the declarant's) is selected; the lists show its fields again after
            ' another category was chosen.
            Dim categories As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdCategories")
            Dim used As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUsed")
            Dim unused As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUnused")
            Dim two As Integer = categories.CurrentRowIndex
            categories.ForceSelect(If(two = 0, 1, 0))
            categories.ForceSelect(two)
            shown = used.VisibleRowCount & "/" & used.DataView.Count & " " & unused.VisibleRowCount & "/" & unused.DataView.Count
            DirectCast(Session.FindControl(Of Control)(f, "btnAddAll"), IButtonControl).PerformClick()
            f.OkButton.PerformClick()
          End Sub)
        s.Run(Sub()
                Dim fields As New List(Of String)
                For Each item As Global.IDEP.Extensions.View.ViewItem In Global.IDEP.Extensions.View.ViewManager.GetView(Global.IDEP.Types.ReturnCategory.Detailed, Date.Today.Year)
                  fields.Add(item.FieldName)
                Next
                Assert.DoesNotContain("GoodsDescription", fields)
                s.Menu("EditViews")
                fields.Clear()
                For Each item As Global.IDEP.Extensions.View.ViewItem In Global.IDEP.Extensions.View.ViewManager.GetView(Global.IDEP.Types.ReturnCategory.Detailed, Date.Today.Year)
                  fields.Add(item.FieldName)
                Next
                Assert.Contains("GoodsDescription", fields)
                Assert.Equal("CN8Code", fields(1))
              End Sub)
        Assert.Matches("^([1-9][0-9]*)/\1 ([1-9][0-9]*)/\2$", shown)
        Assert.Contains("<Field>GoodsDescription</Field>", File.ReadAllText(Path.Combine(folder, "Config", "ADMIN-Views.xml")))
      End Using
    End Sub

    ''' <summary>
    ''' LU: edits in System > Edit views that are cancelled (the cancel confirmed) are
    ''' dropped: the lines list's view (ViewManager.GetView) stays without the columns added.
    ''' </summary>
    <Fact>
    Public Sub LuCancelledViewEditsAreDropped()
      Using s As New Session()
        Prepare(s, "LU", "LU")
        s.OnDialog(Of Global.IDEP.Extensions.View.ViewEditor)(
          Sub(f)
            DirectCast(Session.FindControl(Of Control)(f, "btnAddAll"), IButtonControl).PerformClick()
            s.Answers.Enqueue(DialogResult.Yes)
            f.CancelButton.PerformClick()
          End Sub)
        s.Run(Sub()
                s.Menu("EditViews")
                Assert.Contains(s.Dialogs, Function(d) d.StartsWith("ViewEditor|"))
                Dim fields As New List(Of String)
                For Each item As Global.IDEP.Extensions.View.ViewItem In Global.IDEP.Extensions.View.ViewManager.GetView(Global.IDEP.Types.ReturnCategory.Detailed, Date.Today.Year)
                  fields.Add(item.FieldName)
                Next
                Assert.DoesNotContain("GoodsDescription", fields)
              End Sub)
      End Using
    End Sub

    ''' <summary>
    ''' Window > Cascade, Tile vertical and Close all on the open lists; Exit keeps the work
    ''' area (the lists open at the end) for the next start.
    ''' </summary>
    <Fact>
    Public Sub WindowMenuAndWorkAreaKeptAtExit()
      Using s As New Session()
        Prepare(s, "DK")
        s.Run(Sub()
                s.Menu("Users")
                Dim children As Form() = s.Mdi.MdiChildren
                Assert.True(children.Length >= 2)
                s.Menu("TileVertical")
                Assert.Equal(1, children.Select(Function(f) f.Top).Distinct().Count())
                Assert.Equal(children.Length, children.Select(Function(f) f.Left).Distinct().Count())
                s.Menu("Cascade")
                Assert.Equal(children.Length, children.Select(Function(f) f.Top).Distinct().Count())
                s.Menu("CloseAll")
                Assert.Empty(s.Mdi.MdiChildren)
                s.Menu("Users")
              End Sub)
        Assert.Equal(New String() {"Users"}, New Configuration.UserSettings("WorkArea", True, True).GetValueNames())
      End Using
    End Sub

    ''' <summary>
    ''' The interface language switches through Window > UI language (DK in Danish and
    ''' English, Variants/DA): captions change, the open lists come back and the choice is the next
    ''' login's language.
    ''' </summary>
    <Fact>
    Public Sub LanguageSwitchesFromDanishToEnglish()
      Using s As New Session()
        Prepare(s, "DK", "DA")
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(
          Sub(f)
            f.SelectedOption = "EN"
            f.OkButton.PerformClick()
          End Sub)
        s.Run(Sub()
                Assert.Equal(Culture.EU.Language.Danish, Global.IDEP.Deployment.Language)
                Assert.Equal("&Vindue", MenuHandling.MenuHandler.FindMenuItem("Window", s.Mdi.Menu).Text)
                s.Menu("Users")
                s.Menu("UILanguage")
                Assert.Equal(Culture.EU.Language.English, Global.IDEP.Deployment.Language)
                Assert.Equal("&Window", MenuHandling.MenuHandler.FindMenuItem("Window", s.Mdi.Menu).Text)
                Assert.Contains(s.Mdi.MdiChildren, Function(f) TypeOf f Is ViewX.ListForm AndAlso DirectCast(f, ViewX.ManagedForm).ContextName = "Users")
              End Sub)
        Assert.Equal("EN", New Configuration.UserSettings("Login", False, False).GetString("DefaultLanguage", String.Empty))
      End Using
    End Sub

    ''' <summary>
    ''' The Help menu opens the help file (EN/EN_IDEP.chm) in the help viewer (the stand-in
    ''' chmsee records its calls in STUB_LOG): Contents at its contents page, This form at the page
    ''' of the active window's topic (Topics.xml), Support, and help.xml's entry for a topic of the
    ''' help file (@H) at its anchor; help.xml's entries for a document and a web address reach the
    ''' desktop's opener (the stand-in xdg-open records them in STUB_LOG), About shows, and without
    ''' bin/ideptest.exe there is no Diagnostics.
    ''' </summary>
    <Fact>
    Public Sub HelpMenuOpensTheHelpFileAtItsTopics()
      Using s As New Session()
        Prepare(s, "DK")
        Dim chm As String = Path.Combine(s.BaseFolder, "DK", "EN", "EN_IDEP.chm")
        Dim viewed As Func(Of String()) = Function() StubLog().Split(ControlChars.Lf).Where(Function(l) l.StartsWith("chmsee ") AndAlso l.Contains(s.BaseFolder)).Select(Function(l) l.Replace(chm, "CHM").Substring(7)).ToArray()
        Dim logged As Integer = StubLog().Length
        Dim opened As Func(Of String()) = Function() StubLog().Substring(logged).Split(ControlChars.Lf).Where(Function(l) l.StartsWith("xdg-open ")).Select(Function(l) l.Substring(9)).ToArray()
        Dim about As String = Nothing
        s.OnDialog(Of Global.IDEP.Screens.About)(Sub(f)
                                                   about = f.Info & "|" & f.Branding
                                                   f.DialogResult = DialogResult.Cancel
                                                 End Sub)
        s.Run(Sub()
                s.Menu("Users")
                s.Menu("HelpThisForm")
                ' Mono lists the open windows in the Window menu as plain menu items: the lists
                ' are closed for the menu searches below.
                s.Menu("CloseAll")
                s.Menu("HelpContents")
                s.Menu("HelpSupport")
                s.Menu("@Hsupport#mail")
                Assert.False(s.MenuEnabled("Diagnostics"))
                s.Menu("EN\Guide.txt")
                s.Menu("http://127.0.0.1:8080/")
                s.Menu("HelpAbout")
                Assert.Contains(s.Dialogs, Function(d) d.StartsWith("About|"))
                Session.WaitFor(Function() viewed().Length >= 5)
              End Sub)
        ' The viewers run side by side: their calls are compared in sorted order.
        Assert.Equal(New String() {"CHM", "CHM::/Users.htm", "CHM::/contents.htm", "CHM::/support.htm", "CHM::/support.htm#mail"}, viewed().OrderBy(Function(v) v, StringComparer.Ordinal).ToArray())
        Assert.DoesNotContain(s.Messages, Function(m) m.Contains("|No help."))
        ' About: the version, then release, version, member state and language; no branding.
        Assert.Matches("^\S[^\r\n]*\r\n\S.* DK \(\w+\)\|$", about)
        Assert.True(Session.WaitFor(Function() opened().Length >= 2))
        Assert.Equal(New String() {Path.Combine(s.BaseFolder, "DK", "EN", "Guide.txt"), "http://127.0.0.1:8080/"}, opened().OrderBy(Function(v) v, StringComparer.Ordinal).ToArray())
      End Using
    End Sub

    Private Shared Function StubLog() As String
      Dim log As String = Environment.GetEnvironmentVariable("STUB_LOG")
      If log Is Nothing OrElse Not File.Exists(log) Then Return String.Empty
      Return File.ReadAllText(log)
    End Function

    ''' <summary>
    ''' Safe mode (no local database): Help offers MdacFix (bin/MdacFix.exe, program 003),
    ''' which starts after the confirmation.
    ''' </summary>
    <Fact>
    Public Sub SafeModeStartsMdacFixFromHelp()
      Using s As New Session()
        File.Delete(Path.Combine(s.BaseFolder, "DK", "local.mdb"))
        File.Delete(Path.Combine(s.BaseFolder, "DK", "local.mdb.zip"))
        Dim started As Process = Nothing
        s.Run(Sub()
                Assert.True(Global.IDEP.Context.OverallContext.SafeMode)
                s.Answers.Enqueue(DialogResult.Yes)
                s.Menu("MdacFix")
                Session.WaitFor(Function()
                                  started = Process.GetProcesses().FirstOrDefault(Function(p) CommandLine(p).Contains(Path.GetFileName(s.BaseFolder)) AndAlso CommandLine(p).Contains("MdacFix.exe"))
                                  Return started IsNot Nothing
                                End Function)
              End Sub)
        Assert.NotNull(started)
        started.Kill()
      End Using
    End Sub

    Private Shared Function CommandLine(ByVal p As Process) As String
      Try
        Return File.ReadAllText("/proc/" & p.Id & "/cmdline").Replace(ChrW(0), " "c)
      Catch ex As Exception
        Return String.Empty
      End Try
    End Function

    ''' <summary>
    ''' The background work at start on the shipped data: locks left by a crashed session are
    ''' purged, logs older than six months removed, the deadline warning given (last month's
    ''' declaration is not sent) and the automatic backup of the day made (so no reminder).
    ''' </summary>
    <Fact>
    Public Sub StartUpWorkOnShippedData()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Dim oldLog As String = Path.Combine(folder, "log", "IDEP_01012020.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(oldLog))
        File.WriteAllText(oldLog, "old")
        File.SetLastWriteTime(oldLog, New Date(2020, 1, 1))
        Dim psiFile As String = Path.Combine(folder, "psi", Psi & ".mdb")
        Session.Sql(psiFile, "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, IsCorrect, IsApproved, IsLocked, ApprovedStatus, LastItemNumber, LineCount, AggregatedLineCount, NetMassTotal, InvoiceTotal, StatisticalTotal, UnitsTotal) VALUES (1, '" & Date.Today.Year & "01', 'A', '1', '2', 0, 0, -1, 'N', 0, 0, 0, 0, 0, 0, 0);")
        Dim started As Date = Date.Now.AddSeconds(-1)
        s.Run(Sub()
              End Sub)
        Assert.Equal("0", Session.Sql(psiFile, "SELECT IsLocked FROM ReturnHeaders;"))
        Assert.False(File.Exists(oldLog))
        Assert.Contains(s.Messages, Function(m) m.EndsWith("|Dead line."))
        Dim backup As String = Path.Combine(Global.IDEP.Maintenance.BackupRestore.BackupDirectory, "DK_IDEPBAK_" & Date.Today.ToString("yyyyMMdd") & ".pritalor")
        Assert.True(File.Exists(backup) AndAlso File.GetLastWriteTime(backup) >= started, backup)
        Assert.DoesNotContain(s.Messages, Function(m) m.EndsWith("|Remind backup."))
      End Using
    End Sub

    ''' <summary>
    ''' The announcement of the language file, the upgrade request when the year is past the last
    ''' ms_YYYY, and the backup reminder when the automatic backup is off (BackupSize 0).
    ''' </summary>
    <Fact>
    Public Sub AnnouncementUpgradeRequestAndBackupReminder()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Dim last As Integer = Date.Today.Year - 1
        File.Delete(Path.Combine(folder, "ms_" & Date.Today.Year & ".xml"))
        File.WriteAllText(Path.Combine(folder, "ms.xml"), File.ReadAllText(Path.Combine(folder, "ms.xml")).Replace("<MS N=""ToYear"" V=""" & Date.Today.Year & """/>", "<MS N=""ToYear"" V=""" & last & """/>"))
        Dim gui As String = Path.Combine(folder, "EN", "Gui.xml")
        File.WriteAllText(gui, File.ReadAllText(gui).Replace("<CP M=""BackupSize"" T=""300""/>", "<CP M=""BackupSize"" T=""0""/>").Replace("</Gui>", "  <MS M=""Announcement"" N=""900"" T=""Office closed on Friday.""/>" & vbLf & "</Gui>"))
        s.Run(Sub()
              End Sub)
        Assert.Contains(s.Messages, Function(m) m.EndsWith("|Office closed on Friday."))
        Assert.Contains(s.Messages, Function(m) m.EndsWith("|Request upgrade."))
        Assert.Contains(s.Messages, Function(m) m.EndsWith("|Remind backup."))
      End Using
    End Sub

    ''' <summary>
    ''' The declarant checks at start: the current declarant's goods codes are validated once (the
    ''' invalid one is named, the declarant marked checked, no warning at the next start), and a
    ''' declarant whose database is missing is named when its locks can't be purged.
    ''' </summary>
    <Fact>
    Public Sub DeclarantChecksAtStart()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Session.Sql(Path.Combine(folder, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('87654321', 'Gone', '2', '2');")
        Session.Sql(Path.Combine(folder, "psi", Psi & ".mdb"), "INSERT INTO PsiGoodsCodes (IsValid, PsiGoodsCode, CN8Code) VALUES (-1, 'BADCODE', '99999999');")
        s.Run(Sub()
              End Sub)
        Assert.Contains(s.Messages, Function(m) m.Contains("|Invalid value.") AndAlso m.Contains("BADCODE"))
        Assert.Contains(s.Messages, Function(m) m.Contains("|The file does not exist:") AndAlso m.Contains("87654321"))
        Assert.Equal("-1", Session.Sql(Path.Combine(folder, "local.mdb"), "SELECT Checked FROM Declarants WHERE Declarant='" & Psi & "';"))
        s.Messages.Clear()
        s.Run(Sub()
              End Sub)
        Assert.DoesNotContain(s.Messages, Function(m) m.Contains("|Invalid value."))
      End Using
    End Sub

    ''' <summary>
    ''' The reminder to send the e-mail files at start (ms.xml MessageSendEmail): the files still in
    ''' the output folder (ms.xml TelecomOutputPath, OUT) are offered to the super user, who deletes
    ''' them; a file named after a declarant counts only with a valid VAT number (never here: no
    ''' VatCheck); a user without super rights is told the names.
    ''' </summary>
    <Fact>
    Public Sub SendEmailReminderAtStart()
      Using s As New Session()
        Prepare(s, "DK")
        Dim out As String = Path.Combine(s.BaseFolder, "OUT")
        Directory.CreateDirectory(out)
        File.WriteAllText(Path.Combine(out, "SKAT_1.XML"), "x")
        ' No underscore in its name, while the base folder's path holds one (idep_...).
        File.WriteAllText(Path.Combine(out, "INTRA.XML"), "x")
        File.WriteAllText(Path.Combine(out, Psi & "_AA261200.xml"), "x")
        Dim listed As New List(Of String)
        s.OnDialog(Of Global.IDEP.Views.DeleteFiles)(
          Sub(f)
            For Each item As Object In Session.FindControl(Of CheckedListBox)(f, "lstFiles").Items
              listed.Add(item.ToString().Split(ControlChars.Tab)(0))
            Next
            Session.FindControl(Of CheckBox)(f, "chkAll").Checked = True
            f.OkButton.PerformClick()
          End Sub)
        s.Run("USER", "USER", Sub()
                              End Sub)
        Assert.Contains(s.Messages, Function(m) m.Contains("|Send email.") AndAlso m.Contains("SKAT_1.XML"))
        Assert.Empty(listed)
        s.Run(Sub()
              End Sub)
        Assert.Equal(New String() {"INTRA.XML", "SKAT_1.XML"}, listed.OrderBy(Function(n) n).ToArray())
        Assert.False(File.Exists(Path.Combine(out, "SKAT_1.XML")))
        Assert.False(File.Exists(Path.Combine(out, "INTRA.XML")))
        Assert.True(File.Exists(Path.Combine(out, Psi & "_AA261200.xml")))
      End Using
    End Sub

    ''' <summary>
    ''' BE: the latest information of the collection centre (ExtraInfo.txt on its site, ms.xml
    ''' ALT_URL) shows at start and again from Help > Latest info.
    ''' </summary>
    <Fact>
    Public Sub BeLatestInfoAtStartAndFromHelp()
      Using s As New Session()
        Prepare(s, "BE", "BE")
        s.Run(Sub()
                Dim shown As Func(Of Global.IDEP.Screens.LatestInfo) = Function() s.Mdi.MdiChildren.OfType(Of Global.IDEP.Screens.LatestInfo)().FirstOrDefault()
                Assert.NotNull(shown())
                Assert.Contains("New CN8 codes", Session.FindControl(Of TextBox)(shown(), "txtInfo").Text)
                shown().Close()
                Assert.Null(shown())
                s.Menu("LatestInfo")
                Assert.Contains("New CN8 codes", Session.FindControl(Of TextBox)(shown(), "txtInfo").Text)
              End Sub)
      End Using
    End Sub

  End Class

End Namespace
