Imports System.Reflection
Imports IDEP.Context
Imports Jalvedor.Database

Namespace Idep

  ''' <summary>
  ''' Draft output, statistical reports, admin parameters and printing, run from the main window
  ''' as the user does, on the shipped data (the first start fills local.mdb with the draft formats
  ''' of ms.xml). Printing goes to the CUPS queue PDF (cups-pdf: pages in PDF under the user's home).
  ''' </summary>
  Public Class OutputTests

    Private Const Psi As String = "12345678"

    ''' <summary>A declarant (added as the user does), made current, with declaration 1.</summary>
    Private Shared Sub Prepare(ByVal s As Session)
      Assert.True(s.AddDeclarant(Psi, "Draft Org"))
      s.Mdi.SwitchPsi(Psi)
      Assert.Equal(Psi, PsiContext.CurrentId)
      AddDeclaration()
      ' The returns list the switch opened shows the declaration, as after the user's entry.
      Dim returns As Global.IDEP.Actors.ReturnListActor = s.ListActor(Of Global.IDEP.Actors.ReturnListActor)()
      If returns IsNot Nothing Then returns.RefreshList(True)
      Assert.True(Session.WaitFor(Function() s.MenuEnabled("DraftOutput"), 30))
    End Sub

    ''' <summary>Declaration 1 (June, arrivals) with two lines, in the current declarant's database.</summary>
    Private Shared Sub AddDeclaration()
      Dim cmd As New PritalorCommand()
      cmd.Connection = PsiContext.Current.Connection
      cmd.CommandText = "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, IsCorrect, IsApproved, LineCount, LastItemNumber, NetMassTotal, InvoiceTotal, StatisticalTotal, UnitsTotal) VALUES (1, '" & Date.Today.Year & "06', 'A', '1', '2', -1, -1, 2, 2, 150, 3000, 3100, 0)"
      cmd.ExecuteNonQuery()
      For Each line As Object() In New Object()() {New Object() {1, "84713000", "DE", 100D, 2000D}, New Object() {2, "01012100", "SE", 50D, 1000D}}
        cmd.CommandText = String.Format("INSERT INTO ReturnLines (ReturnNumber, LineNumber, IsValid, CN8Code, PartnerCountry, OriginCountry, TransactionCodeA, TransportMode, NetMass, InvoiceValue, StatisticalValue, GoodsDescription) VALUES (1, {0}, -1, '{1}', '{2}', '{2}', '1', '3', {3}, {4}, {4}, 'Goods {0}')", line)
        cmd.ExecuteNonQuery()
      Next
    End Sub

    ''' <summary>The home folder of this user in the password file: cups-pdf writes the pages to its PDF folder.</summary>
    Private Shared Function PrinterHome() As String
      Dim info As New Diagnostics.ProcessStartInfo("sh", "-c ""getent passwd $(id -u) | cut -d: -f6""")
      info.UseShellExecute = False
      info.RedirectStandardOutput = True
      Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
        Dim home As String = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Return home
      End Using
    End Function

    ''' <summary>The text of the first PDF cups-pdf writes after since (waits up to a minute).</summary>
    Private Shared Function PrintedText(ByVal since As DateTime) As String
      Dim folder As String = Path.Combine(PrinterHome(), "PDF")
      Dim pdf As String = Nothing
      Session.WaitFor(Function()
                        If Not Directory.Exists(folder) Then Return False
                        pdf = Directory.GetFiles(folder, "*.pdf").Where(Function(f) File.GetLastWriteTime(f) >= since AndAlso New FileInfo(f).Length > 0).FirstOrDefault()
                        Return pdf IsNot Nothing
                      End Function, 60)
      Assert.NotNull(pdf)
      Threading.Thread.Sleep(500)
      Dim info As New Diagnostics.ProcessStartInfo("pdftotext", "-layout """ & pdf & """ -")
      info.UseShellExecute = False
      info.RedirectStandardOutput = True
      Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
        Dim text As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        File.Delete(pdf)
        Return text
      End Using
    End Function

    ''' <summary>In the preview the user clicks Print (the document goes to the printer), then Close.</summary>
    Private Shared Sub PrintFromPreview(ByVal s As Session)
      s.OnDialog(Of Printing.PreviewDialog)(Sub(p)
                                              ' Mono's preview has a ToolBar; its Print button has the tag 0.
                                              Dim bar As ToolBar = p.Controls.OfType(Of ToolBar)().First()
                                              Dim button As ToolBarButton = bar.Buttons.Cast(Of ToolBarButton)().First(Function(b) TypeOf b.Tag Is Integer AndAlso CInt(b.Tag) = 0)
                                              GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, New Object() {New ToolBarButtonClickEventArgs(button)})
                                              p.DialogResult = DialogResult.OK
                                            End Sub)
    End Sub

    Private Shared Function FieldSet(Of T)(ByVal form As Form) As T
      Return CType(form.GetType().GetField("_myFieldSet", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    ''' <summary>
    ''' Main > Draft output of declaration 1: on paper (preview, Print: the lines reach the
    ''' printer) and to disk as Excel, with the draft formats the first start put in local.mdb.
    ''' </summary>
    <Fact>
    Public Sub DraftOutputPrintsAndSaves()
      Dim target As String = Path.Combine(Path.GetTempPath(), "draft_" & Guid.NewGuid().ToString("N"))
      Directory.CreateDirectory(target)
      Dim format As String = Nothing
      Dim printed As String = Nothing
      Using s As New Session()
        PrintFromPreview(s)
        s.OnDialog(Of Global.IDEP.Views.DraftOutput)(Sub(d)
                                                        Dim r As Global.IDEP.FieldSets.Gui.DraftOutputRecord = FieldSet(Of Global.IDEP.FieldSets.Gui.DraftOutputRecord)(d)
                                                        r.FromReturn.Value = "1"
                                                        r.ToReturn.Value = "1"
                                                        r.Disk.Value = format IsNot Nothing
                                                        r.Paper.Value = format Is Nothing
                                                        Session.Type(d, "pckDraftFormat", If(format, "DRAFT-CSV"))
                                                        If format IsNot Nothing Then Session.Type(d, "fldPathName", Path.Combine(target, format & ".xls"))
                                                        r.EvaluateAll(True)
                                                        If d.OkButton.Enabled Then d.OkButton.PerformClick() Else d.DialogResult = DialogResult.Cancel
                                                      End Sub)
        s.Run(Sub()
                Prepare(s)
                Dim started As DateTime = DateTime.Now
                s.Menu("DraftOutput")
                printed = PrintedText(started)
                format = "DRAFT-XLS"
                s.Menu("DraftOutput")
              End Sub)
        Assert.Contains("84713000", printed)
        Assert.Contains("01012100", printed)
        Assert.True(New FileInfo(Path.Combine(target, "DRAFT-XLS.xls")).Length > 0)
      End Using
    End Sub

    ''' <summary>
    ''' A dialog whose OK handler keeps it open (MayClose False) stays open: the draft to an
    ''' existing file, overwrite refused, leaves the dialog up and the file as it was.
    ''' </summary>
    <Fact>
    Public Sub DraftOutputStaysOpenWhenOverwriteRefused()
      Dim file As String = Path.Combine(Path.GetTempPath(), "draft_" & Guid.NewGuid().ToString("N") & ".xls")
      IO.File.WriteAllText(file, "keep")
      Dim openAfterOk As Boolean
      Using s As New Session()
        s.OnDialog(Of Global.IDEP.Views.DraftOutput)(Sub(d)
                                                        Dim r As Global.IDEP.FieldSets.Gui.DraftOutputRecord = FieldSet(Of Global.IDEP.FieldSets.Gui.DraftOutputRecord)(d)
                                                        r.DraftFormat.Value = "DRAFT-XLS"
                                                        r.Disk.Value = True
                                                        r.PathName.Value = file
                                                        r.EvaluateAll(True)
                                                        s.Answers.Enqueue(DialogResult.No)
                                                        d.OkButton.PerformClick()
                                                        openAfterOk = d.Visible AndAlso Not d.IsDisposed
                                                        d.CancelButton.PerformClick()
                                                      End Sub)
        s.Run(Sub()
                Prepare(s)
                s.Menu("DraftOutput")
              End Sub)
        Assert.True(openAfterOk)
        Assert.Equal("keep", IO.File.ReadAllText(file))
      End Using
    End Sub

    ''' <summary>
    ''' System > Admin parameters, as the super user opens it. Cancel: the workstation code the
    ''' first start corrects is a pending change, so the user confirms the cancel; nothing is saved
    ''' and the main menu keeps its commands. Then OK and Cancel show in the button strip; an
    ''' output folder that names a file is refused (OK disabled); a new workstation code with a
    ''' real folder is saved in local.mdb's settings; the session ends normally.
    ''' </summary>
    <Fact>
    Public Sub AdminParametersSaveAndRefuse()
      Dim shown, refused, accepted, cancelled As Boolean
      Dim saved As Object = Nothing
      Dim opened As Integer
      Using s As New Session()
        s.OnDialog(Of Global.IDEP.Views.AdminParameters)(Sub(d)
                                                           opened += 1
                                                           If opened = 1 Then
                                                             s.Answers.Enqueue(DialogResult.Yes)
                                                             d.CancelButton.PerformClick()
                                                             Return
                                                           End If
                                                           Dim ok As Control = d.OkButton
                                                           Dim cancel As Control = DirectCast(d.CancelButton, Control)
                                                           shown = ok.Visible AndAlso ok.Top >= 0 AndAlso ok.Bottom <= ok.Parent.ClientSize.Height AndAlso cancel.Top >= 0 AndAlso cancel.Bottom <= cancel.Parent.ClientSize.Height
                                                           Dim r As Global.IDEP.FieldSets.AdminParametersRecord = DirectCast(d.Actor, Global.IDEP.Actors.AdminParametersActor).FieldSet
                                                           r.Workstation.Value = "07"
                                                           r.TelecomOutputPath.Value = Path.Combine(s.BaseFolder, "Users.xml")
                                                           r.EvaluateAll(True)
                                                           refused = Not ok.Enabled
                                                           r.TelecomOutputPath.Value = s.BaseFolder
                                                           r.EvaluateAll(True)
                                                           accepted = ok.Enabled
                                                           DirectCast(ok, IButtonControl).PerformClick()
                                                         End Sub)
        Assert.Equal(1, s.Run(Sub()
                                Dim cmd As New PritalorCommand()
                                cmd.Connection = OverallContext.Connection
                                cmd.CommandText = "SELECT SettingValue FROM LocalSettings WHERE SettingName='Workstation'"
                                Dim before As Object = cmd.ExecuteScalar()
                                Dim commands As Integer = s.Mdi.Menu.MenuItems.Count
                                s.Menu("AdminParameters")
                                cancelled = s.Messages.Any(Function(m) m.Contains("Confirm cancel")) AndAlso Equals(before, cmd.ExecuteScalar()) AndAlso
                                            s.Mdi.Menu.MenuItems.Count = commands AndAlso s.MenuEnabled("AdminParameters")
                                s.Menu("AdminParameters")
                                saved = cmd.ExecuteScalar()
                              End Sub))
      End Using
      Assert.True(cancelled, "Cancel: no confirmation, a save or a changed main menu")
      Assert.True(shown, "OK or Cancel lies outside the button strip")
      Assert.True(refused, "a file was taken as the output folder")
      Assert.True(accepted)
      Assert.Equal("07", CStr(saved))
    End Sub

    ''' <summary>
    ''' Main > Report, each kind the window offers for DK, on declaration 1 (June, arrivals: line 1
    ''' 84713000 from DE, line 2 01012100 from SE): the report is previewed and printed, and its
    ''' pages hold the rows of that kind and selection only, under their column captions.
    ''' </summary>
    <Fact>
    Public Sub ReportsPrintEachKind()
      Dim period As String = Date.Today.Year & "06"
      Dim printed As New Dictionary(Of String, String)
      Using s As New Session()
        PrintFromPreview(s)
        s.Run(Sub()
                Prepare(s)
                For Each kind As String In New String() {"OriginCountry", "PartnerCountry", "Cn8Code", "TotalsByPsi", "TransactionsByPartner"}
                  s.Menu("Report")
                  Dim window As Global.IDEP.Views.Report = s.Window(Of Global.IDEP.Views.Report)()
                  Dim r As Global.IDEP.FieldSets.Gui.ReportRecord = FieldSet(Of Global.IDEP.FieldSets.Gui.ReportRecord)(window)
                  For Each name As String In New String() {"PartnerCountry", "OriginCountry", "PartnerVat", "TotalsByPsi", "Cn8Code", "TransactionsByPartner", "Procedure", "SpecialTotal"}
                    Dim field As Validation.BooleanField = CType(r.GetType().GetProperty(name).GetValue(r), Validation.BooleanField)
                    If field IsNot Nothing Then field.Value = (name = kind)
                  Next
                  r.ReturnFlow.Value = "A"
                  r.FromPeriod.Value = period
                  r.ToPeriod.Value = period
                  r.EvaluateAll(True)
                  Select Case kind
                    Case "PartnerCountry" : r.Selection.Value = "DE"
                    Case "OriginCountry" : r.Selection.Value = "SE"
                    Case "Cn8Code" : r.Selection.Value = "84713000"
                    Case "TotalsByPsi" : r.Selection.Value = Psi
                  End Select
                  r.EvaluateAll(True)
                  Assert.True(window.OkButton.Enabled, kind & ": OK disabled")
                  Dim started As DateTime = DateTime.Now
                  window.OkButton.PerformClick()
                  Try
                    printed(kind) = PrintedText(started)
                  Catch ex As Exception
                    Throw New Exception(kind & ": " & String.Join("; ", s.Messages) & " / " & String.Join("; ", s.Dialogs), ex)
                  End Try
                  Assert.True(Session.WaitFor(Function() window.IsDisposed, 30), kind & ": the window stays open; " & String.Join("; ", s.Messages))
                Next
              End Sub)
      End Using
      ' Each report holds its rows (value, invoice value, net mass) and none of the other line.
      Dim rows As String(,) = {{"PartnerCountry", "84713000\s+2000\s+100\s", "01012100"},
                               {"OriginCountry", "01012100\s+1000\s+50\s", "84713000"},
                               {"Cn8Code", "DE\s+2000\s+100\s", "1000"},
                               {"TotalsByPsi", period & "\s+3000", "2000"},
                               {"TransactionsByPartner", "000001\s+" & period & "\s+3000", "2000"}}
      For i As Integer = 0 To rows.GetLength(0) - 1
        Dim pages As String = printed(rows(i, 0))
        Assert.True(Text.RegularExpressions.Regex.IsMatch(pages, rows(i, 1)), rows(i, 0) & " lacks its row: " & pages)
        Assert.DoesNotContain(rows(i, 2), pages)
      Next
      ' Captions too wide for their columns are printed turned a quarter (vertical).
      Assert.Contains("Net mass", printed("Cn8Code"))
      Assert.Contains("Declarant reference", printed("TransactionsByPartner"))
    End Sub

    ''' <summary>
    ''' Printing from the main window: the active list, the declarants (its Print command) and a
    ''' snapshot of it (Window > Print form), then System > Select printer: the PDF queue is
    ''' chosen, its test page printed and the choice kept. Each print job ends as a PDF.
    ''' </summary>
    <Fact>
    Public Sub PrintListSnapshotAndTestPage()
      Dim list, snapshot, testPage As String
      Using s As New Session()
        PrintFromPreview(s)
        s.OnDialog(Of Global.IDEP.Views.PrinterSetup)(Sub(d)
                                                        DirectCast(Session.FindControl(Of EntryControls.EnumEntry)(d, "pckPrinters").Field, Validation.EnumField).Value = "PDF"
                                                        Dim started As DateTime = DateTime.Now
                                                        DirectCast(Session.FindControl(Of Control)(d, "btnTest"), IButtonControl).PerformClick()
                                                        testPage = PrintedText(started)
                                                        d.OkButton.PerformClick()
                                                      End Sub)
        s.Run(Sub()
                Prepare(s)
                Dim started As DateTime = DateTime.Now
                s.Menu("Print")
                list = PrintedText(started)
                started = DateTime.Now
                s.Menu("PrintForm")
                snapshot = PrintedText(started)
                s.Menu("SelectPrinter")
              End Sub)
        Assert.Contains("Draft Org", list)
        Assert.NotNull(snapshot)
        Assert.Contains("DK", testPage)
        Assert.Equal("PDF", New Global.IDEP.Settings.Preferences().Printer)
      End Using
    End Sub

  End Class

End Namespace
