Imports IDEP.Context
Imports IDEP.Actors

Namespace Idep

  ''' <summary>
  ''' Deadlines and recipients, the PSI lists (goods codes, partners, line
  ''' models, min/max ranges, net mass factors, statistical formulas), exchange rates with SE's
  ''' download at start (from the rates server .ci/run starts on 127.0.0.1:8081, serving
  ''' tests/data/rates) and the ERP code lists. Declarants are put in the base folder before the
  ''' start (VAT numbers check invalid here), as the other job tests do.
  ''' </summary>
  Public Class MasterDataTests

    Private Const Psi As String = "12345678"

    ''' <summary>
    ''' A declarant of member state ms with its database; the other member states removed. The
    ''' first start inflates and fills local.mdb; the declarant is added after it.
    ''' </summary>
    Private Shared Function Prepare(ByVal s As Session, ByVal ms As String) As String
      ' One member state only: with several, the program's exit shows the login again.
      For Each other As String In Directory.GetDirectories(s.BaseFolder)
        If File.Exists(Path.Combine(other, "ms.xml")) AndAlso Path.GetFileName(other) <> ms Then Directory.Delete(other, True)
      Next
      Dim folder As String = Path.Combine(s.BaseFolder, ms)
      Dim local As String = Path.Combine(folder, "local.mdb")
      If Not File.Exists(local) Then s.Run(Sub()
                                           End Sub)
      File.SetAttributes(local, FileAttributes.Normal)
      Directory.CreateDirectory(Path.Combine(folder, "psi"))
      File.Copy(Path.Combine(folder, "Templates", "psi.mdb"), Path.Combine(folder, "psi", Psi & ".mdb"))
      Sql(local, "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('" & Psi & "', 'Org', '2', '2');")
      Return Path.Combine(folder, "psi", Psi & ".mdb")
    End Function

    ''' <summary>Session.Sql with the output's rows on one line.</summary>
    Private Shared Function Sql(ByVal file As String, ByVal text As String) As String
      Return Session.Sql(file, text).Replace(vbLf, " ")
    End Function

    ''' <summary>Clicks a command of a window (its context menu), as the user does.</summary>
    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>The list window of actor type T, opened with its menu command; rows selected by key.</summary>
    Private Shared Function List(Of T As ActorX.ListActor)(ByVal s As Session, ByVal menuKey As String) As T
      s.Menu(menuKey)
      Return s.ListActor(Of T)()
    End Function

    Private Shared Sub SelectRow(ByVal list As ActorX.ListActor, ByVal key As String)
      Dim grid As Gui.Grid.ListGrid = CType(list.View, ViewX.ListForm).Grid
      For i As Integer = 0 To grid.DataView.Count - 1
        For Each value As Object In grid.DataView(i).Row.ItemArray
          If key.Equals(value.ToString()) Then
            grid.ForceSelect(i)
            Return
          End If
        Next
      Next
      Throw New InvalidOperationException("No row " & key)
    End Sub

    ''' <summary>Runs a list command that opens a detail window; gives that window.</summary>
    Private Shared Function Details(ByVal list As ActorX.ListActor, ByVal key As String) As ViewX.ManagedForm
      Dim before As Form() = Application.OpenForms.Cast(Of Form)().ToArray()
      Command(list.View, key)
      Return Application.OpenForms.OfType(Of ViewX.ManagedForm)().First(Function(f) Not before.Contains(f))
    End Function

    ''' <summary>The user has filled in the fields (set) and clicks OK; False when OK stays disabled.</summary>
    Private Shared Function Save(ByVal form As ViewX.ManagedForm, ByVal record As Validation.InfluenceGroup) As Boolean
      record.EvaluateAll()
      Application.DoEvents()
      If Not form.OkButton.Enabled Then Return False
      form.OkButton.PerformClick()
      Application.DoEvents()
      Return True
    End Function

    ''' <summary>
    ''' A file to export to, not there yet. Not in the program's folder, which the program refuses,
    ''' nor in a session's folder: the file dialog starts in the last folder used, which must still
    ''' exist (Mono's dialog spins on a deleted folder).
    ''' </summary>
    Private Shared Function ExportFile(ByVal name As String) As String
      Dim folder As String = Path.Combine(Path.GetTempPath(), "idep_exports")
      Directory.CreateDirectory(folder)
      If File.Exists(Path.Combine(folder, name)) Then File.Delete(Path.Combine(folder, name))
      Return Path.Combine(folder, name)
    End Function

    ''' <summary>What a detail window shows as wrong (for a failed assertion).</summary>
    Private Shared Function Problem(ByVal form As ViewX.ManagedForm) As String
      Return form.Text & ": " & form.Message
    End Function

    ' File > View deadlines and System > Recipient show the year's deadlines and the
    ' collection centre of ms.xml.
    <Fact>
    Public Sub DeadlinesAndRecipient()
      Using s As New Session()
        Prepare(s, "DK")
        Dim shown As New List(Of String)
        s.OnDialog(Of Global.IDEP.Prompting.Views.PickListView)(
          Sub(f)
            Dim grid As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdList")
            For i As Integer = 0 To grid.DataView.Count - 1
              shown.Add(String.Join("|", grid.DataView(i).Row.ItemArray))
            Next
            f.DialogResult = DialogResult.Cancel
          End Sub)
        s.Run(Sub()
                s.Menu("ViewDeadLines")
                Assert.Equal(12, shown.Count)
                Assert.Contains(shown, Function(r) r.StartsWith("03|") AndAlso r.Contains("10") AndAlso r.Contains("04") AndAlso r.Contains(OverallContext.MaxYear.ToString()))
                shown.Clear()
                s.Menu("Recipient")
                Assert.Single(shown)
                Assert.StartsWith("DK-CC|Collection centre DK|", shown(0))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' SE downloads Rates.xml at start and stores the latest period's rates; the user adds
    ' a currency from its euro rate, is refused a duplicate, modifies and deletes one.
    <Fact>
    Public Sub ExchangeRatesDownloadedAndKept()
      Using s As New Session()
        Prepare(s, "SE")
        Dim local As String = Path.Combine(s.BaseFolder, "SE", "local.mdb")
        s.Run(Sub()
                Assert.Equal("EUR|11.45 USD|9.87", Sql(local, "SELECT CurrencyCode, ExchangeRate FROM ExchangeRates ORDER BY CurrencyCode;"))
                Dim rates As ExchangeRateListActor = List(Of ExchangeRateListActor)(s, "ExchangeRates")
                Dim f As ViewX.ManagedForm = Details(rates, "Add")
                Dim rec As Global.IDEP.FieldSets.ExchangeRateRecord = CType(f.Actor, ExchangeRateActor).FieldSet
                rec.KeyField.Value = "USD"
                Assert.False(Save(f, rec))
                rec.KeyField.Value = "GBP"
                rec.EuroRate.Value = 1.25D
                Assert.True(Save(f, rec), Problem(f))
                Assert.Equal("GBP|9.16 USD|9.87", Sql(local, "SELECT CurrencyCode, round(ExchangeRate, 2) FROM ExchangeRates WHERE CurrencyCode <> 'EUR' ORDER BY CurrencyCode;"))

                SelectRow(rates, "USD")
                f = Details(rates, "Modify")
                rec = CType(f.Actor, ExchangeRateActor).FieldSet
                rec.ExchangeRate.Value = 10.5D
                Assert.True(Save(f, rec), Problem(f))
                s.Answers.Enqueue(DialogResult.Yes)
                SelectRow(rates, "GBP")
                Command(rates.View, "Delete")
                Assert.Equal("EUR USD|10.5", Sql(local, "SELECT CurrencyCode || CASE WHEN CurrencyCode = 'USD' THEN '|' || ExchangeRate ELSE '' END FROM ExchangeRates ORDER BY CurrencyCode;"))
              End Sub)
        Assert.Contains(s.Messages, Function(m) m.Contains("Download new rates ok"))
      End Using
    End Sub

    ''' <summary>
    ''' The file dialogs: the user types the next name and clicks Save; other modal windows of
    ''' the program (not a file dialog) are cancelled. With browse, the user first opens the
    ''' name's folder in the dialog, then types the name alone.
    ''' </summary>
    Private Shared Sub AnswerFileDialogs(ByVal s As Session, ByVal names As Queue(Of String), Optional ByVal browse As Boolean = False)
      s.OnDialog(Of Form)(
        Sub(f)
          Dim owner As Object = f.GetType().GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
          If names.Count = 0 OrElse Not TypeOf owner Is FileDialog Then
            f.DialogResult = DialogResult.Cancel
          Else
            Dim name As String = names.Dequeue()
            Dim nameBox As ComboBox = Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If browse AndAlso Path.IsPathRooted(name) Then
              Dim folders As ListView = Session.Controls(Of ListView)(f).First()
              folders.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = Path.GetFileName(Path.GetDirectoryName(name))).Selected = True
              f.AcceptButton.PerformClick()
              name = Path.GetFileName(name)
            End If
            nameBox.Text = name
            ' The file type: the filter of the name's extension.
            Dim types As ComboBox = Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDownList)
            Dim wanted As Object = types.Items.Cast(Of Object)().FirstOrDefault(Function(i) i.ToString().Contains("*" & Path.GetExtension(name)))
            If wanted IsNot Nothing Then types.SelectedItem = wanted
            f.AcceptButton.PerformClick()
          End If
        End Sub)
    End Sub

    ' PSI lists > PSI goods codes: add (a code twice refused), modify, delete and export
    ' the declarant's codes (text, XML, database). A code known only last year is valid but flagged; the transposition button offers this
    ' year's codes of DK/Trans_<year>.xml and the chosen one replaces it.
    <Fact>
    Public Sub GoodsCodesKeptAndTransposed()
      Using s As New Session()
        Dim psiDb As String = Prepare(s, "DK")
        Dim offered As New List(Of String)
        s.OnDialog(Of Global.IDEP.Views.TranspositionSelection)(
          Sub(f)
            Dim codes As ListBox = Session.FindControl(Of ListBox)(f, "lstCodes")
            offered.AddRange(codes.Items.Cast(Of Object)().Select(Function(i) i.ToString().Substring(0, 10)))
            codes.SelectedIndex = 1
            f.OkButton.PerformClick()
          End Sub)
        ' The user goes into a folder of the documents (where the dialog first opens) to export;
        ' the next export dialog opens there and the user types a name only.
        Dim documents As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim export As String = Path.Combine(documents, "codes_" & Guid.NewGuid().ToString("N"), "codes.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(export))
        Dim exportDb As String = Path.Combine(documents, "codes.mdb")
        If File.Exists(exportDb) Then File.Delete(exportDb)
        ' The program remembers the last file chosen while it runs; this start is a fresh one.
        GetType(FileSystem.Prompt).GetField("_mruFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        AnswerFileDialogs(s, New Queue(Of String)({export, "codes.xml", "codes.mdb"}), True)
        s.Run(Sub()
                Dim codes As GoodsCodeListActor = List(Of GoodsCodeListActor)(s, "PsiGoodsCodes")
                Dim f As ViewX.ManagedForm = Details(codes, "Add")
                Dim rec As Global.IDEP.FieldSets.GoodsCodeRecord = CType(f.Actor, GoodsCodeActor).FieldSet
                rec.KeyField.Value = "LAPTOP"
                rec.Cn8Code.Value = "84713000"
                Assert.Null(rec.TranspositionStatus)
                Assert.True(Save(f, rec), Problem(f))

                f = Details(codes, "Add")
                rec = CType(f.Actor, GoodsCodeActor).FieldSet
                rec.KeyField.Value = "LAPTOP"
                rec.Cn8Code.Value = "84714100"
                Assert.False(Save(f, rec))
                rec.KeyField.Value = "SYSTEM"
                rec.EvaluateAll()
                Assert.Equal("CodeOfLastYear", rec.TranspositionStatus)
                Assert.True(rec.NeedsValidation.Value, "NeedsValidation")
                Session.FindControl(Of Control)(f, "btnAddChapter").Visible = True
                DirectCast(Session.FindControl(Of Control)(f, "btnAddChapter"), IButtonControl).PerformClick()
                Assert.Equal({"8471 30 00", "8471 49 00"}, offered)
                Assert.Equal("84714900", rec.Cn8Code.Value)
                Assert.False(rec.NeedsValidation.Value)
                Assert.True(Save(f, rec), Problem(f))
                Assert.Equal("LAPTOP|84713000|0 SYSTEM|84714900|0", Sql(psiDb, "SELECT PsiGoodsCode, CN8Code, NeedsValidation FROM PsiGoodsCodes ORDER BY PsiGoodsCode;"))

                SelectRow(codes, "LAPTOP")
                f = Details(codes, "Modify")
                rec = CType(f.Actor, GoodsCodeActor).FieldSet
                rec.Cn8Code.Value = "01022110"
                Assert.True(Save(f, rec), Problem(f))
                s.Answers.Enqueue(DialogResult.Yes)
                SelectRow(codes, "SYSTEM")
                Command(codes.View, "Delete")
                Assert.Equal("LAPTOP|01022110", Sql(psiDb, "SELECT PsiGoodsCode, CN8Code FROM PsiGoodsCodes;"))

                Command(codes.View, "Export")
                Assert.True(File.Exists(export), String.Join(" ", s.Messages))
                Assert.Contains("01022110", File.ReadAllText(export))
                Command(codes.View, "Export")
                Assert.Contains("01022110", File.ReadAllText(Path.ChangeExtension(export, ".xml")))

                ' That folder is gone: the dialog opens in the user's documents (not in the
                ' program's folder, which refuses the name) and the database is saved there.
                Directory.Delete(Path.GetDirectoryName(export), True)
                Command(codes.View, "Export")
                Assert.True(File.Exists(exportDb), String.Join(" ", s.Messages))
                Assert.Equal("LAPTOP|01022110", Sql(exportDb, "SELECT PsiGoodsCode, CN8Code FROM PsiGoodsCodes;"))
              End Sub)
      End Using
    End Sub

    ' PSI lists > Line models: a dispatch model with its goods code is saved (incomplete
    ' models may be kept); its name is taken for that flow, another is saved. Min/max ranges: one range per goods
    ' code, a second range for the same code refused.
    <Fact>
    Public Sub LineModelsAndRanges()
      Using s As New Session()
        Dim psiDb As String = Prepare(s, "DK")
        s.Run(Sub()
                Dim models As LineModelListActor = List(Of LineModelListActor)(s, "LineModels")
                Dim f As ViewX.ManagedForm = Details(models, "Add")
                Dim model As Global.IDEP.FieldSets.LineModelRecord = CType(f.Actor, LineModelActor).FieldSet
                model.ModelFlow.Value = "D"
                model.ModelName.Value = "Laptops"
                model.LineRecord.CN8Code.Value = "84713000"
                Assert.True(Save(f, model), Problem(f))
                Assert.Equal("D|Laptops|84713000", Sql(psiDb, "SELECT ReturnFlow, ModelName, CN8Code FROM LineModels;"))
                f = Details(models, "Add")
                model = CType(f.Actor, LineModelActor).FieldSet
                model.ModelFlow.Value = "D"
                model.ModelName.Value = "Laptops"
                Assert.False(Save(f, model))
                model.ModelName.Value = "Desktops"
                Assert.True(Save(f, model), Problem(f))
                Assert.Equal("Desktops Laptops", Sql(psiDb, "SELECT ModelName FROM LineModels ORDER BY ModelName;"))

                Dim ranges As MinMaxRangeListActor = List(Of MinMaxRangeListActor)(s, "MinMaxRanges")
                f = Details(ranges, "Add")
                Dim range As Global.IDEP.FieldSets.MinMaxRangeRecord = CType(f.Actor, MinMaxRangeActor).FieldSet
                range.CN8Code.Value = "84713000"
                range.MinUnitValue.Value = 100D
                range.MaxUnitValue.Value = 2000D
                Assert.True(Save(f, range), Problem(f))
                Assert.Equal("84713000|100|2000", Sql(psiDb, "SELECT CN8Code, MinUnitValue, MaxUnitValue FROM MinMaxRanges;"))
                f = Details(ranges, "Add")
                range = CType(f.Actor, MinMaxRangeActor).FieldSet
                range.CN8Code.Value = "84713000"
                Assert.False(Save(f, range))
                f.Close()
              End Sub)
      End Using
    End Sub

    ' A line model's description, saved, shows again when the model is modified.
    <Fact>
    Public Sub LineModelDescriptionShownInModify()
      Using s As New Session()
        Prepare(s, "DK")
        s.Run(Sub()
                Dim models As LineModelListActor = List(Of LineModelListActor)(s, "LineModels")
                Dim f As ViewX.ManagedForm = Details(models, "Add")
                Session.Type(f, "fldReturnFlow", "D")
                Session.Type(f, "fldModelName", "Laptops")
                Session.Type(f, "fldDescription", "Portable computers")
                Assert.True(Save(f, CType(f.Actor, LineModelActor).FieldSet), Problem(f))
                SelectRow(models, "Laptops")
                f = Details(models, "Modify")
                Dim shown As TextBox = Session.FindControl(Of TextBox)(Session.FindControl(Of Control)(f, "fldDescription"), "txtField")
                Assert.Equal("Portable computers", shown.Text)
                f.Close()
              End Sub)
      End Using
    End Sub

    ' SE, where statistical values apply: PSI lists > Net mass factors and Statistical
    ' formulas: a factor and a formula (an expression of the invoice value A) are saved, a formula
    ' with a syntax error refused; on a dispatch line the chosen formula computes the statistical
    ' value from the invoice value.
    <Fact>
    Public Sub FactorsAndFormulas()
      Using s As New Session()
        Dim psiDb As String = Prepare(s, "SE")
        s.Run(Sub()
                Dim factors As FactorListActor = List(Of FactorListActor)(s, "NetMassFactors")
                Dim f As ViewX.ManagedForm = Details(factors, "Add")
                Dim factor As Global.IDEP.FieldSets.FactorRecord = CType(f.Actor, FactorActor).FieldSet
                factor.KeyField.Value = "BOX"
                factor.UnitQualifier.Value = "NAR"
                factor.Factor.Value = 2.5D
                Assert.True(Save(f, factor), Problem(f))
                Assert.Equal("BOX|NAR|2.5", Sql(psiDb, "SELECT FactorName, UnitQualifier, Factor FROM NetMassFactors;"))

                Dim formulas As FormulaListActor = List(Of FormulaListActor)(s, "StatisticalFormulas")
                f = Details(formulas, "Add")
                Dim formula As Global.IDEP.FieldSets.FormulaRecord = CType(f.Actor, FormulaActor).FieldSet
                formula.KeyField.Value = "CIF"
                formula.UseAnExpression.Value = True
                formula.Variable.Value = "A*(1.1"
                Assert.False(Save(f, formula))
                formula.Variable.Value = "1.1*A+50"
                Assert.True(Save(f, formula), Problem(f))
                Assert.Equal("CIF|1.1*A+50", Sql(psiDb, "SELECT FormulaName, Formula FROM StatisticalFormulas;"))

                s.Menu("Edit")
                Command(s.ListActor(Of ReturnListActor)().View, "Add")
                Dim header As Global.IDEP.Views.ReturnDetails = s.Window(Of Global.IDEP.Views.ReturnDetails)()
                With CType(header.Actor, ReturnActor).FieldSet
                  .ReturnType.Value = "1"
                  .ReturnFlow.Value = "D"
                  .ReturnPeriod.Value = "202611"
                End With
                header.OkButton.PerformClick()
                Application.DoEvents()
                Dim lines As LineListActor = s.ListActor(Of LineListActor)()
                Dim ld As Global.IDEP.Views.LineDetails = s.Window(Of Global.IDEP.Views.LineDetails)()
                If ld Is Nothing Then
                  Command(lines.View, "Add")
                  ld = s.Window(Of Global.IDEP.Views.LineDetails)()
                End If
                Dim line As Global.IDEP.FieldSets.LineRecord = CType(ld.Actor, LineActor).LineRecord
                line.CN8Code.Value = "84713000"
                line.InvoiceValue.Value = 1000D
                line.FormulaName.Value = "CIF"
                Assert.Equal(1150D, line.StatisticalValue.Value)
                line.Reset()
                ld.Close()
              End Sub)
      End Using
    End Sub

    ' DK with ETS (the DK-ETS variant's ms.xml): Export > Country codes and Transaction
    ' codes write this year's code lists for ERP systems, as XML or as text, but not into the
    ' program's own folder.
    <Fact>
    Public Sub ErpCodeListsExported()
      Using s As New Session()
        File.Copy(Path.Combine(s.BaseFolder, "Variants", "DK-ETS", "DK", "ms.xml"), Path.Combine(s.BaseFolder, "DK", "ms.xml"), True)
        Prepare(s, "DK")
        Dim folder As String = Path.GetDirectoryName(ExportFile("CountryCodes.xml"))
        AnswerFileDialogs(s, New Queue(Of String)({Path.Combine(s.BaseFolder, "CountryCodes.xml"), ExportFile("CountryCodes.xml"), ExportFile("TransactionCodes.txt")}))
        s.Run(Sub()
                ' Not into the program's own folder.
                s.Menu("CountryCodes")
                Assert.Contains(s.Messages, Function(m) m.Contains("Illegal file"))
                Assert.False(File.Exists(Path.Combine(s.BaseFolder, "CountryCodes.xml")))
                s.Menu("CountryCodes")
                s.Menu("TransactionCodes")
              End Sub)
        Dim countries As String = File.ReadAllText(Path.Combine(folder, "CountryCodes.xml"))
        Assert.Matches("<c:code>DE</c:code>\s*<c:eu>true</c:eu>", countries)
        Assert.Matches("<c:code>CH</c:code>\s*<c:eu>false</c:eu>", countries)
        Dim codes As String() = File.ReadAllLines(Path.Combine(folder, "TransactionCodes.txt"))
        Assert.True(codes.Length > 1)
        Assert.Equal(2, s.Messages.Where(Function(m) m.Contains(folder)).Count())
      End Using
    End Sub

    ' DK with ETS: Export > CN8 codes as text marks a code without supplementary units
    ' (ZZZ) as not requiring units and a code with units as requiring them, as the XML export does.
    <Fact>
    Public Sub ErpCn8CodesExportedAsText()
      Using s As New Session()
        File.Copy(Path.Combine(s.BaseFolder, "Variants", "DK-ETS", "DK", "ms.xml"), Path.Combine(s.BaseFolder, "DK", "ms.xml"), True)
        Prepare(s, "DK")
        Dim exported As String = ExportFile("CN8Codes.txt")
        AnswerFileDialogs(s, New Queue(Of String)({exported}))
        s.Run(Sub() s.Menu("CN8Codes"))
        Dim lines As String() = File.ReadAllLines(exported)
        Assert.Contains(lines, Function(l) l.StartsWith("2;99500000;") AndAlso l.EndsWith(";N;ZZZ"))
        Assert.Contains(lines, Function(l) l.StartsWith("2;84713000;") AndAlso l.EndsWith(";Y;NAR"))
      End Using
    End Sub

    ' PSI lists > PSI partners (DK: the partner VAT number applies). The VAT component
    ' can't load here, so a new partner's VAT number checks invalid and is refused; partners the
    ' declarant already has are listed and one is deleted.
    <Fact>
    Public Sub PartnersListedNewVatRefused()
      Using s As New Session()
        Dim psiDb As String = Prepare(s, "DK")
        Sql(psiDb, "INSERT INTO PsiPartners (IsValid, PartnerVat, PartnerName) VALUES (-1, 'DE123456789', 'Kunde GmbH'), (-1, 'FR12345678901', 'Client SA');")
        s.Run(Sub()
                Dim partners As PartnerListActor = List(Of PartnerListActor)(s, "PsiPartners")
                Dim f As ViewX.ManagedForm = Details(partners, "Add")
                Dim partner As Global.IDEP.FieldSets.PartnerRecord = CType(f.Actor, PartnerActor).FieldSet
                partner.KeyField.Value = "SE556677889901"
                partner.PartnerName.Value = "Kund AB"
                Assert.False(Save(f, partner))
                f.Close()
                s.Answers.Enqueue(DialogResult.Yes)
                SelectRow(partners, "DE123456789")
                Command(partners.View, "Delete")
                Assert.Equal("FR12345678901", Sql(psiDb, "SELECT PartnerVat FROM PsiPartners WHERE PartnerVat IN ('DE123456789', 'FR12345678901', 'SE556677889901');"))
              End Sub)
      End Using
    End Sub

  End Class

End Namespace
