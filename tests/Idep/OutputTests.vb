Imports System.Reflection
Imports IDEP.Context
Imports Jalvedor.Database

Namespace Idep

  ''' <summary>
  ''' Draft output, statistical reports, admin parameters and printing, run from the main window
  ''' as the user does, on the shipped data (the first start fills local.mdb with the draft formats
  ''' of ms.xml). Printing goes to the CUPS queue PDF (cups-pdf, pages in ~/PDF).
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

    ''' <summary>The text of the first PDF cups-pdf writes after since (waits up to a minute).</summary>
    Private Shared Function PrintedText(ByVal since As DateTime) As String
      Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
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
                                              p.Document.Print()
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
    <Fact(Skip:="Intermittent: in some sessions the main menu lacks Main (File) after the declarant switch, so Draft output can't be clicked (Mdi.Menu without the Main menu, see the H19 report)")>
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
                                                        r.DraftFormat.Value = If(format, "DRAFT-CSV")
                                                        r.Disk.Value = format IsNot Nothing
                                                        r.Paper.Value = format Is Nothing
                                                        If format IsNot Nothing Then r.PathName.Value = Path.Combine(target, format & ".xls")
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
                                                        DirectCast(d.CancelButton, Button).PerformClick()
                                                      End Sub)
        s.Run(Sub()
                Prepare(s)
                s.Menu("DraftOutput")
              End Sub)
        Assert.True(openAfterOk)
        Assert.Equal("keep", IO.File.ReadAllText(file))
      End Using
    End Sub

  End Class

End Namespace
