Imports System.Reflection

Namespace Idep

  ''' <summary>
  ''' The CN8 browser on the shipped Cn8Data (EN, this year and last), started
  ''' through the login dialog's CN8 choice. Every load of the nomenclature reports the error of
  ''' XmlLoadSave.FilterCn8 (CryptoIO's placeholder key); the browser then shows what it loaded.
  ''' </summary>
  Public Class Cn8Tests

    ''' <summary>Runs a command of the browser window's own menu (tool bar and context menu).</summary>
    Private Shared Sub Command(ByVal key As String)
      Dim list As CN8.Views.List = Application.OpenForms.OfType(Of CN8.Views.List)().First()
      Dim item As MenuItem = list.ContextMenu.MenuItems.Cast(Of MenuItem)().First(Function(m) TypeOf m Is MenuHandling.MenuItem AndAlso CType(m, MenuHandling.MenuItem).Key = key)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>The codes (column 0) of the rows the browser window shows.</summary>
    Private Shared Function Codes() As List(Of String)
      Dim grid As Gui.Grid.ListGrid = Application.OpenForms.OfType(Of CN8.Views.List)().First().Grid
      Return Enumerable.Range(0, grid.DataView.Count).Select(Function(i) grid.DataView(i).Row(0).ToString()).ToList()
    End Function

    <Fact>
    Public Sub Cn8ChoiceAtLoginBrowsesTheNomenclature()
      Using s As New Session()
        s.Cn8AtLogin = True
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(Sub(p)
                                                                p.SelectedOption = (DateTime.Now.Year - 1).ToString()
                                                                p.DialogResult = DialogResult.OK
                                                              End Sub)
        s.Run("CONSULT", "CONSULT",
          Sub()
            Assert.True(Global.IDEP.Main.Cn8Mode)
            Assert.NotNull(s.Window(Of CN8.Views.List)())
            Dim browser As CN8.Browser = CN8.Browser.Instance
            Assert.Equal(DateTime.Now.Year, browser.Year)
            ' Official text of this year: the new code of the year is there, flagged N.
            Assert.Contains("0105 11 91", Codes())
            ' Hierarchy: only the sections, then back to the full list.
            Command("HierarchicalSearch")
            Assert.True(Codes().All(Function(c) c = ""))
            Assert.Equal(6, Codes().Count)
            Command("HierarchicalSearch")
            ' Self-explanatory text, keyed by the spaced code a line takes with F2.
            Command("ToggleView")
            Assert.Equal("01", Codes()(0))
            Assert.Equal("Pure-bred breeding horses", CN8.Browser.Description("01012100", DateTime.Now.Year, True))
            ' Last year's nomenclature has no 0105 11 91.
            Command("ToggleYear")
            Assert.Equal(DateTime.Now.Year - 1, browser.Year)
            Assert.DoesNotContain("0105 11 91", Codes())
            ' Introductory text is the first text row; chapter texts are keyed chapter * 1000 + 2.
            Assert.StartsWith("Introduction.", CType(browser(CN8.ViewMode.Texts), CN8.Schemas.Cn8Data.TextsDataTable)(0).Text)
            Assert.StartsWith("Chapter 84", browser.GetChapterText(84002D))
          End Sub)
        Assert.True(s.LoggedIn)
        Assert.Contains(s.Messages, Function(m) m.Contains("CN8.Browser.GetRequiredData"))
      End Using
    End Sub

    ''' <summary>The keyword rules FilterCn8 applies to the self-explanatory text (English stemmer).</summary>
    <Fact>
    Public Sub KeywordsKeepOneWordPerStemAndSkipExcludedParts()
      CN8.XmlLoadSave.ConfigureLanguageFeatures(Culture.EU.Language.English)
      Dim keywords As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
      Dim synonyms As New Hashtable(StringComparer.InvariantCultureIgnoreCase) From {{"Cars", "Automobiles"}}
      CN8.XmlLoadSave.LookupKeywords("Live horses (excl. for slaughter) 10% horse", keywords, synonyms, CN8.XmlLoadSave.LookupAction.Browser, 0)
      CN8.XmlLoadSave.LookupKeywords("New motor cars", keywords, synonyms, CN8.XmlLoadSave.LookupAction.Browser, 0)
      ' An excluded part that the description doesn't close runs to its end.
      CN8.XmlLoadSave.LookupKeywords("Live mules (excl. for slaughter", keywords, synonyms, CN8.XmlLoadSave.LookupAction.Browser, 0)
      Assert.False(keywords.ContainsKey("Slaughter"))
      Assert.Equal("Cars", keywords("Automobiles"))
      Dim droplist As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
      CN8.XmlLoadSave.FilterKeywords(keywords, droplist)
      ' "Horses" and "Horse" share a stem: the shorter stays.
      Assert.True(droplist.ContainsKey("Horses"))
      Assert.False(droplist.ContainsKey("Horse"))
    End Sub

    ' ---- In the program: the browser from the main window's CN8 menu, as ADMIN.
    ' The error box of each load (CryptoIO, see above) is answered by the harness.

    ''' <summary>Runs a command of a window's own menu (its tool bar and context menu).</summary>
    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>Marks the rows of the browser from index first to last, as the user does with Shift.</summary>
    Private Shared Sub SelectRows(ByVal first As Integer, ByVal last As Integer)
      Dim grid As Gui.Grid.ListGrid = Application.OpenForms.OfType(Of CN8.Views.List)().First().Grid
      grid.ForceSelect(first)
      For i As Integer = first + 1 To last
        grid.Select(i)
      Next
      Application.DoEvents()
    End Sub

    ''' <summary>The row index of a code in the browser.</summary>
    Private Shared Function RowOf(ByVal code As String) As Integer
      Return Codes().IndexOf(code)
    End Function

    ''' <summary>The file dialog: the user types the name and clicks Save.</summary>
    Private Shared Sub SaveAs(ByVal f As Form, ByVal name As String)
      Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = name
      Dim types As ComboBox = Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDownList)
      Dim wanted As Object = types.Items.Cast(Of Object)().FirstOrDefault(Function(i) i.ToString().Contains("*" & Path.GetExtension(name)))
      If wanted IsNot Nothing Then types.SelectedItem = wanted
      f.AcceptButton.PerformClick()
    End Sub

    ''' <summary>
    ''' Seeds declarant 12345678 (arrivals and dispatches) in a first start, as DeclarationTests does.
    ''' </summary>
    Private Shared Sub AddDeclarant(ByVal s As Session)
      Dim ms As String = Path.Combine(s.BaseFolder, "DK")
      Directory.CreateDirectory(Path.Combine(ms, "psi"))
      File.Copy(Path.Combine(ms, "Templates", "psi.mdb"), Path.Combine(ms, "psi", "12345678.mdb"))
      s.Run(Sub()
              Dim info As New Diagnostics.ProcessStartInfo("sqlite3", """" & Path.Combine(ms, "local.mdb") & """ ""INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('12345678', 'Cn8 Org', '2', '2');""")
              info.UseShellExecute = False
              Diagnostics.Process.Start(info).WaitForExit()
              Global.IDEP.Context.OverallContext.RefreshCaches()
            End Sub)
    End Sub

    ''' <summary>
    ''' A new declaration of the seeded declarant (Main > Edit, Add): its lines list opens and Add
    ''' gives the line window.
    ''' </summary>
    Private Shared Function NewLine(ByVal s As Session) As Global.IDEP.Views.LineDetails
      s.Menu("Edit")
      Command(s.ListActor(Of Global.IDEP.Actors.ReturnListActor)().View, "Add")
      Dim d As Global.IDEP.Views.ReturnDetails = s.Window(Of Global.IDEP.Views.ReturnDetails)()
      With CType(d.Actor, Global.IDEP.Actors.ReturnActor).FieldSet
        .ReturnType.Value = "1"
        .ReturnFlow.Value = "A"
        .ReturnPeriod.Value = DateTime.Now.Year & "06"
      End With
      d.OkButton.PerformClick()
      Application.DoEvents()
      Command(s.ListActor(Of Global.IDEP.Actors.LineListActor)().View, "Add")
      Return s.Window(Of Global.IDEP.Views.LineDetails)()
    End Function

    ''' <summary>
    ''' Export: the browser's Export with a pattern writes the matching codes, with their
    ''' captions and the new/changed flag, to the text file chosen.
    ''' </summary>
    <Fact>
    Public Sub ExportWritesTheCodesOfThePattern()
      Dim target As String = Path.Combine(Path.GetTempPath(), "cn8_" & Guid.NewGuid().ToString("N") & ".txt")
      Using s As New Session()
        s.OnDialog(Of CN8.Views.ExportDialog)(Sub(d)
                                                Session.FindControl(Of RadioButton)(d, "optApplyPattern").Checked = True
                                                Session.FindControl(Of Gui.Controls.FlatText)(d, "txtMask").Value = "0101*"
                                                d.OkButton.PerformClick()
                                              End Sub)
        s.OnDialog(Of Form)(Sub(f) SaveAs(f, target))
        s.Run(Sub()
                s.Menu("OfficialText")
                Command(s.Window(Of CN8.Views.List)(), "ExportSelText")
              End Sub)
      End Using
      Dim text As String = File.ReadAllText(target)
      File.Delete(target)
      Assert.Contains("0101 21 00", text)
      Assert.Contains("Asses, pure-bred or not", text)
      Assert.Contains("Changed", text)
      Assert.DoesNotContain("0102", text)
    End Sub

    ''' <summary>Print: the rows marked in the browser reach the printer (CUPS PDF queue) with their unit qualifier.</summary>
    <Fact>
    Public Sub PrintSendsTheMarkedRowsToThePrinter()
      Dim started As DateTime = DateTime.Now
      Using s As New Session()
        ' In the preview the user clicks the print button (Mono's dialog has a ToolBar).
        s.OnDialog(Of Printing.PreviewDialog)(Sub(p)
                                                Session.WaitFor(Function() False, 2)
                                                Dim bar As ToolBar = p.Controls.OfType(Of ToolBar)().First()
                                                Dim print As ToolBarButton = bar.Buttons.Cast(Of ToolBarButton)().First(Function(b) Equals(b.Tag, 0))
                                                bar.GetType().GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, {New ToolBarButtonClickEventArgs(print)})
                                              End Sub)
        s.Run(Sub()
                s.Menu("OfficialText")
                SelectRows(RowOf("0101 21 00"), RowOf("0101 90 00"))
                Command(s.Window(Of CN8.Views.List)(), "Print")
              End Sub)
      End Using
      Dim printed As String = PrintedText(started, "--- For slaughter")
      Assert.NotNull(printed)
      ' The rows reach the paper, each code beside its description and unit qualifier.
      Assert.Contains(printed.Split(ControlChars.Lf), Function(l) l.Contains("0101 29 10") AndAlso l.Contains("--- For slaughter") AndAlso l.Contains("p/st"))
      Assert.Contains("- Asses, pure-bred or not", printed)
      Assert.DoesNotContain("Heifers", printed)
    End Sub

    ''' <summary>
    ''' The text of a PDF cups-pdf writes (in the user's home of the system) after since that holds
    ''' marker (other runs may print at the same time); waits up to a minute.
    ''' </summary>
    Private Shared Function PrintedText(ByVal since As DateTime, ByVal marker As String) As String
      Dim home As String = File.ReadAllLines("/etc/passwd").Select(Function(l) l.Split(":"c)).First(Function(p) p(0) = Environment.UserName)(5)
      Dim folder As String = Path.Combine(home, "PDF")
      Dim found As String = Nothing
      Session.WaitFor(Function()
                        For Each pdf As String In If(Directory.Exists(folder), Directory.GetFiles(folder, "*.pdf"), New String() {})
                          If File.GetLastWriteTime(pdf) < since Then Continue For
                          Threading.Thread.Sleep(500)
                          Dim info As New Diagnostics.ProcessStartInfo("pdftotext", "-layout """ & pdf & """ -")
                          info.UseShellExecute = False
                          info.RedirectStandardOutput = True
                          info.RedirectStandardError = True
                          Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
                            Dim text As String = p.StandardOutput.ReadToEnd()
                            p.WaitForExit()
                            If text.Contains(marker) Then
                              found = text
                              File.Delete(pdf)
                              Return True
                            End If
                          End Using
                        Next
                        Return False
                      End Function, 60)
      Return found
    End Function

    ''' <summary>
    ''' A key pressed in a control, handed on as the message loop does: first to the shortcuts of
    ''' its window and of the menus the main window shows, else to the control.
    ''' </summary>
    Private Shared Sub PressKey(ByVal c As Control, ByVal key As Keys)
      c.Focus()
      Dim m As Message = Message.Create(c.Handle, &H100, New IntPtr(key), IntPtr.Zero)
      If c.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {m})
      End If
      Application.DoEvents()
    End Sub

    ''' <summary>
    ''' F2 pressed in a line's goods code opens the browser (self-explanatory text) at that code;
    ''' the user picks a row and Select and quit (F9) puts the code into the line. The browser
    ''' stays open behind the line, and a second F2 there picks again.
    ''' </summary>
    <Fact>
    Public Sub F2PicksACodeIntoTheLine()
      Using s As New Session()
        AddDeclarant(s)
        s.Run(Sub()
                Dim ld As Global.IDEP.Views.LineDetails = NewLine(s)
                Dim line As Global.IDEP.FieldSets.LineRecord = CType(ld.Actor, Global.IDEP.Actors.LineActor).LineRecord
                line.CN8Code.Value = "0101"
                Dim goods As TextBox = Session.Controls(Of TextBox)(Session.FindControl(Of EntryControls.AnyEntry)(ld, "fldGoodsCode")).First()
                For Each code As String In {"0101 29 10", "0101 29 90"}
                  PressKey(goods, Keys.F2)
                  Dim browser As CN8.Views.List = s.Window(Of CN8.Views.List)()
                  Assert.Equal(CN8.ViewMode.SelfExplanatory, CType(browser.Actor, CN8.CN8Actor).ViewMode)
                  browser.Grid.ForceSelect(RowOf(code))
                  Application.DoEvents()
                  Command(browser, "SelectAndQuit")
                  Assert.Equal(code.Replace(" ", ""), line.CN8Code.Value)
                Next
                line.Reset()
                ld.Close()
              End Sub)
      End Using
    End Sub

    ''' <summary>
    ''' Minimal hierarchy (F5) on a code far down the list shows the code and its parents; a click
    ''' then selects the row clicked (Mono's grid kept the long list's selected row).
    ''' </summary>
    <Fact>
    Public Sub MinimalHierarchyOfACodeFarDownTheList()
      Using s As New Session()
        s.Run(Sub()
                s.Menu("OfficialText")
                Dim browser As CN8.Views.List = s.Window(Of CN8.Views.List)()
                Session.FindControl(Of Gui.Controls.FlatText)(browser, "txtCn8Code").Value = "84716060"
                Application.DoEvents()
                PressKey(browser.Grid, Keys.F5)
                Assert.Equal({"", "", "8471", "8471 60", "8471 60 60"}, Codes())
                Dim cell As Drawing.Rectangle = browser.Grid.GetCellBounds(2, 0)
                Dim at As New IntPtr(((cell.Top + 2) << 16) Or (cell.Left + 2))
                For Each m As Integer In {&H201, &H202}
                  GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(browser.Grid, {Message.Create(browser.Grid.Handle, m, New IntPtr(If(m = &H201, 1, 0)), at)})
                Next
                Application.DoEvents()
                Assert.Equal("8471", browser.Grid.CurrentRow(0).ToString())
              End Sub)
        Assert.DoesNotContain(s.Messages, Function(m) m.Contains("MinimalHierarchy"))
      End Using
    End Sub

    ''' <summary>
    ''' The CN8 completer (CN8 > Cn8Completer) follows the goods code typed in a line: it lists
    ''' the codes that complete it, and a click on one puts it into the line.
    ''' </summary>
    <Fact>
    Public Sub CompleterCompletesTheLinesGoodsCode()
      Using s As New Session()
        AddDeclarant(s)
        s.Run(Sub()
                Dim ld As Global.IDEP.Views.LineDetails = NewLine(s)
                s.Menu("Cn8Completer")
                Dim completer As Global.IDEP.Views.Cn8Completer = s.Window(Of Global.IDEP.Views.Cn8Completer)()
                Assert.True(completer.Visible)
                Dim line As Global.IDEP.FieldSets.LineRecord = CType(ld.Actor, Global.IDEP.Actors.LineActor).LineRecord
                line.CN8Code.Value = "010129"
                Application.DoEvents()
                Dim grid As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(completer, "grdList")
                Dim listed As List(Of String) = Enumerable.Range(0, grid.DataView.Count).Select(Function(i) grid.DataView(i).Row("CN8Code").ToString()).ToList()
                Assert.Equal({"0101 29 10", "0101 29 90"}, listed.Where(Function(c) c.Length = 10).ToArray())
                grid.ForceSelect(listed.IndexOf("0101 29 90"))
                completer.GetType().GetMethod("grdList_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(completer, {grid, EventArgs.Empty})
                Assert.Equal("01012990", line.CN8Code.Value)
                line.Reset()
                ld.Close()
              End Sub)
      End Using
    End Sub

    ''' <summary>With the browser open, CN8 > Introductory text shows the nomenclature's introduction.</summary>
    <Fact>
    Public Sub IntroTextShowsTheIntroduction()
      Dim shown As String = Nothing
      Using s As New Session()
        s.OnDialog(Of CN8.Views.Texts)(Sub(t)
                                         shown = t.Text & "|" & t.Info
                                         t.DialogResult = DialogResult.Cancel
                                       End Sub)
        s.Run(Sub()
                s.Menu("OfficialText")
                s.Menu("IntroText")
              End Sub)
      End Using
      Assert.StartsWith("Intro text|Introduction.", shown)
    End Sub

    ''' <summary>
    ''' CN8 > Chapter (SelectChapters): the dialog lists the chapters of the nomenclature
    ''' and the choice is saved to Chp.xml; the reload that follows stops where FilterCn8 creates
    ''' its CryptoIO (placeholder key, by design), reported by Browser.SelectChapters.
    ''' </summary>
    <Fact>
    Public Sub ChapterChoiceIsSavedThenTheReloadStopsOnCryptoIO()
      Dim listed As New List(Of String)
      Using s As New Session()
        s.OnDialog(Of CN8.Views.SelectChapters)(Sub(d)
                                                  Dim chapters As List(Of TreeNode) = Session.FindControl(Of TreeView)(d, "tvChapters").Nodes.Cast(Of TreeNode)().SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)()).ToList()
                                                  listed.AddRange(chapters.Select(Function(n) n.Text.Substring(0, 2)))
                                                  chapters.First(Function(n) n.Text.StartsWith("04")).Checked = False
                                                  d.OkButton.PerformClick()
                                                End Sub)
        s.Run(Sub() s.Menu("Chapter"))
        Dim saved As New DataSet()
        saved.ReadXml(Path.Combine(s.BaseFolder, "Cn8Data", "Chp.xml"))
        Assert.Single(saved.Tables(0).Select("Selected = true AND Chapter = '01'"))
        Assert.Empty(saved.Tables(0).Select("Selected = true AND Chapter = '04'"))
        Assert.Contains(s.Messages, Function(m) m.Contains("CN8.Browser.SelectChapters"))
      End Using
      Assert.Contains("01", listed)
      Assert.Contains("84", listed)
    End Sub

    ''' <summary>
    ''' Clicks the command with this key as the user does: the item the main window's menu bar
    ''' shows (Mono's merged copy of the main menu while a child is maximised).
    ''' </summary>
    Private Shared Sub ShownMenu(ByVal s As Session, ByVal key As String)
      Dim bar As Menu = CType(GetType(Form).GetProperty("ActiveMenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s.Mdi), Menu)
      Dim text As String = Session.FindMenu(key, s.Mdi.Menu).Text
      Dim items As Func(Of Menu, IEnumerable(Of MenuItem)) = Nothing
      items = Function(m) m.MenuItems.Cast(Of MenuItem)().SelectMany(Function(i) {i}.Concat(items(i)))
      items(bar).First(Function(i) i.Text = text).PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The stand-alone browser (CN8 at login, as IDEP.exe -cn8), through the menu bar it shows:
    ''' CN8 > Introductory text, Export of the marked rows to an HTML file (.htm), and File > Exit
    ''' by its key Alt+F10.
    ''' </summary>
    <Fact>
    Public Sub StandaloneBrowserShowsTheIntroductionAndExports()
      Dim target As String = Path.Combine(Path.GetTempPath(), "cn8_" & Guid.NewGuid().ToString("N") & ".htm")
      Dim shown As String = Nothing
      Using s As New Session()
        s.Cn8AtLogin = True
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(Sub(p) p.DialogResult = DialogResult.OK)
        s.OnDialog(Of CN8.Views.Texts)(Sub(t)
                                         shown = t.Info
                                         t.DialogResult = DialogResult.Cancel
                                       End Sub)
        s.OnDialog(Of CN8.Views.ExportDialog)(Sub(d)
                                                Session.FindControl(Of RadioButton)(d, "optExportSelection").Checked = True
                                                d.OkButton.PerformClick()
                                              End Sub)
        s.OnDialog(Of Form)(Sub(f) SaveAs(f, target))
        s.Run("CONSULT", "CONSULT",
          Sub()
            Assert.True(Global.IDEP.Main.Cn8Mode)
            ShownMenu(s, "IntroText")
            SelectRows(RowOf("0102 21 10"), RowOf("0102 21 90"))
            Command(s.Window(Of CN8.Views.List)(), "ExportSelText")
            ' Alt+F10 (File > Exit) as the main window takes a key: through the menus it shows.
            Dim args As Object() = {Message.Create(s.Mdi.Handle, &H104, New IntPtr(Keys.F10), IntPtr.Zero), Keys.Alt Or Keys.F10}
            GetType(Form).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(s.Mdi, args)
            Assert.True(s.Mdi.IsDisposed)
          End Sub)
      End Using
      Assert.StartsWith("Introduction.", shown)
      Dim text As String = File.ReadAllText(target)
      File.Delete(target)
      Assert.Contains("Heifers", text)
      Assert.Contains("0102 21 30", text)
      Assert.DoesNotContain("0101 21 00", text)
    End Sub

    ''' <summary>
    ''' Language in the browser offers each Cn8Data language folder; choosing another loads its
    ''' nomenclature for the same year (a Danish folder is seeded from the shipped English one).
    ''' </summary>
    <Fact>
    Public Sub LanguageSwitchLoadsTheOtherNomenclature()
      Dim offered As String = Nothing
      Using s As New Session()
        Dim da As String = Path.Combine(s.BaseFolder, "Cn8Data", "DA")
        Directory.CreateDirectory(da)
        For Each f As String In Directory.GetFiles(Path.Combine(s.BaseFolder, "Cn8Data", "EN"), "Cn8_*.xml")
          File.WriteAllText(Path.Combine(da, Path.GetFileName(f)), File.ReadAllText(f).Replace("Live horses, asses, mules and hinnies", "Levende heste, æsler, muldyr og mulæsler"))
        Next
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(Sub(p)
                                                                offered = p.SelectedOption
                                                                p.SelectedOption = "DA"
                                                                p.DialogResult = DialogResult.OK
                                                              End Sub)
        s.Run(Sub()
                s.Menu("OfficialText")
                Command(s.Window(Of CN8.Views.List)(), "Language")
                Assert.Equal(Culture.EU.Language.Danish, CN8.Browser.Instance.Language)
                Assert.Equal(DateTime.Now.Year, CN8.Browser.Instance.Year)
                Dim grid As Gui.Grid.ListGrid = s.Window(Of CN8.Views.List)().Grid
                Assert.Contains("Levende heste, æsler, muldyr og mulæsler", Enumerable.Range(0, grid.DataView.Count).Select(Function(i) grid.DataView(i).Row(1).ToString()))
              End Sub)
      End Using
      Assert.Equal("EN", offered)
    End Sub

  End Class

End Namespace
