Imports IDEP.Context

Namespace Idep

  ''' <summary>
  ''' The Parties and PSI lists menus: the current declarant, the third-party declarant,
  ''' the declarants and their psi databases, the PSI copy of master data, the users.
  ''' VAT numbers check invalid here (VatCheck.ell does not load), so a declarant is never saved
  ''' through its details; the tests' declarants are put in the base folder before the start,
  ''' the way Maintenance > Download adds them: a Declarants row in local.mdb and a psi database
  ''' copied from the template.
  ''' </summary>
  Public Class PartiesTests

    Private Shared Sub AddDeclarants(ByVal s As Session, ByVal ParamArray ids() As String)
      Dim ms As String = Path.Combine(s.BaseFolder, "DK")
      Directory.CreateDirectory(Path.Combine(ms, "psi"))
      ' local.mdb ships zipped: inflated here (the zip dropped) as a first start does.
      Dim zip As String = Path.Combine(ms, "local.mdb.zip")
      If File.Exists(zip) AndAlso Compression.Utility.Inflate(zip, ms) Then File.Delete(zip)
      For Each id As String In ids
        File.Copy(Path.Combine(ms, "Templates", "psi.mdb"), PsiFile(s, id))
        Session.Sql(Path.Combine(ms, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('" & id & "', 'Org " & id & "', '2', '2');")
      Next
    End Sub

    Private Shared Function PsiFile(ByVal s As Session, ByVal id As String) As String
      Return Path.Combine(s.BaseFolder, "DK", "psi", id & ".mdb")
    End Function

    ''' <summary>Clicks a command of a window (its context menu), as the user does.</summary>
    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>Selects the row whose first column is key in a list window's grid.</summary>
    Private Shared Sub SelectRow(ByVal grid As Gui.Grid.ListGrid, ByVal key As String)
      For i As Integer = 0 To grid.DataView.Count - 1
        If grid.DataView(i).Row(0).ToString() = key Then
          grid.ForceSelect(i)
          Return
        End If
      Next
      Throw New InvalidOperationException("No row " & key)
    End Sub

    ''' <summary>The pick list of declarants: the user selects key and clicks OK.</summary>
    Private Shared Sub Pick(ByVal view As Global.IDEP.Prompting.Views.PickListView, ByVal key As String)
      SelectRow(Session.FindControl(Of Gui.Grid.ListGrid)(view, "grdList"), key)
      view.OkButton.PerformClick()
    End Sub

    ' Parties > Change PSI, its tool bar button, the work area's context menu and the
    ' declarants list's Change PSI.
    <Fact>
    Public Sub ChangeCurrentDeclarant()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222", "33333333")
        Dim wanted As New Queue(Of String)
        s.OnDialog(Of Global.IDEP.Prompting.Views.PickListView)(Sub(f) Pick(f, wanted.Dequeue()))
        s.Run(Sub()
                ' The start opens the first declarant.
                Assert.Equal("11111111", PsiContext.CurrentId)

                wanted.Enqueue("22222222")
                s.Menu("ChangePSI")
                Assert.Equal("22222222", PsiContext.CurrentId)
                Assert.Contains("Org 22222222", s.Mdi.Text)

                wanted.Enqueue("33333333")
                Dim tools As ToolBar = Session.FindControl(Of ToolBar)(s.Mdi, "tbTools")
                Dim button As MenuHandling.ToolBarButton = MenuHandling.MenuHandler.FindToolBarButton("ChangePSI", tools)
                MenuHandling.MenuHandler.DispatchButton(button, button.Tag)
                Application.DoEvents()
                Assert.Equal("33333333", PsiContext.CurrentId)

                ' The work area: the main window's context menu.
                wanted.Enqueue("22222222")
                Command(s.Mdi, "ChangePSI")
                Assert.Equal("22222222", PsiContext.CurrentId)

                ' Picking the declarant that is already current changes nothing.
                wanted.Enqueue("22222222")
                s.Menu("ChangePSI")
                Assert.Equal("22222222", PsiContext.CurrentId)

                s.Menu("Psis")
                Dim psis As Global.IDEP.Actors.PsiListActor = s.ListActor(Of Global.IDEP.Actors.PsiListActor)()
                Dim grid As Gui.Grid.ListGrid = CType(psis.View, ViewX.ListForm).Grid
                ' The list opens on the current declarant.
                Assert.True(Session.WaitFor(Function() grid.CurrentRow IsNot Nothing AndAlso grid.CurrentRow(0).ToString() = "22222222"))
                SelectRow(grid, "11111111")
                Command(psis.View, "ChangePSI")
                Assert.Equal("11111111", PsiContext.CurrentId)
                Assert.Contains("Org 11111111", s.Mdi.Text)
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Parties > Set TPD. With the switch off the details are kept without the VAT check;
    ' switched on, the TPD number must pass it (refused here) and the organisation is mandatory.
    <Fact>
    Public Sub ThirdPartyDeclarant()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Dim refusals As New List(Of String)
        s.OnDialog(Of Global.IDEP.Views.TpdDetails)(
          Sub(f)
            Dim tpd As Global.IDEP.FieldSets.DeclarantRecord = CType(f.Actor, Global.IDEP.Actors.TpdActor).FieldSet
            If tpd.KeyField.Value = "" Then
              tpd.TpdSwitch.Value = False
              tpd.KeyField.Value = "99999999"
              tpd.Organisation.Value = "Agent One"
              tpd.ContactPerson.Value = "Anna Agent"
              f.OkButton.PerformClick()
            Else
              tpd.TpdSwitch.Value = True
              tpd.Organisation.Value = ""
              If Not f.OkButton.Enabled Then refusals.AddRange({tpd.FieldInError, CStr(tpd.KeyField.IsValid), CStr(tpd.Organisation.IsValid)})
              s.Answers.Enqueue(DialogResult.Yes)
              Session.FindControl(Of Button)(f, "btnCancel").PerformClick()
            End If
          End Sub)
        s.Run(Sub()
                s.Menu("SetTPD")
                Assert.Equal("99999999", OverallContext.LocalSetting("TpdDeclarant"))
                Assert.Equal("Agent One", OverallContext.LocalSetting("TpdOrganisation"))
                Assert.Equal("Anna Agent", OverallContext.LocalSetting("TpdContactPerson"))
                Assert.False(OverallContext.TpdActive)

                s.Menu("SetTPD")
                Assert.Equal({"Declarant", "False", "False"}, refusals)
                Assert.False(OverallContext.TpdActive)
                Assert.Equal("Agent One", OverallContext.LocalSetting("TpdOrganisation"))
                Assert.DoesNotContain("TPD", Session.FindControl(Of StatusBar)(s.Mdi, "sbStatus").Panels.Cast(Of StatusBarPanel)().Last().Text)
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Parties > PSIs. A new declarant is refused (an existing key, an empty organisation,
    ' and here the VAT check): OK stays disabled. Deleting one deletes its psi database and the
    ' next declarant becomes current.
    <Fact>
    Public Sub CreateAndDeleteDeclarants()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        s.Run(Sub()
                s.Menu("Psis")
                Dim psis As Global.IDEP.Actors.PsiListActor = s.ListActor(Of Global.IDEP.Actors.PsiListActor)()
                Command(psis.View, "Add")
                Dim details As Global.IDEP.Views.PsiDetails = s.Window(Of Global.IDEP.Views.PsiDetails)()
                Dim psi As Global.IDEP.FieldSets.DeclarantRecord = CType(details.Actor, Global.IDEP.Actors.PsiActor).FieldSet
                psi.KeyField.Value = "22222222"
                Assert.True(psi.IsDuplicate)
                psi.KeyField.Value = "33333333"
                Assert.False(psi.IsDuplicate)
                Assert.False(psi.Organisation.IsValid)
                psi.Organisation.Value = "Org 33333333"
                psi.CategoryArrival.Value = "2"
                psi.CategoryDispatch.Value = "2"
                Assert.True(psi.Organisation.IsValid)
                Assert.Equal("Declarant", psi.FieldInError)
                Assert.False(details.OkButton.Enabled)
                s.Answers.Enqueue(DialogResult.Yes)
                details.Close()
                Assert.False(File.Exists(PsiFile(s, "33333333")))
                Assert.Equal(2, OverallContext.CcDeclarants.Count)

                SelectRow(CType(psis.View, ViewX.ListForm).Grid, "11111111")
                s.Answers.Enqueue(DialogResult.Yes)
                Command(psis.View, "Delete")
                Assert.False(File.Exists(PsiFile(s, "11111111")))
                Assert.False(OverallContext.CcDeclarants.Contains("11111111"))
                Assert.Equal("22222222", PsiContext.CurrentId)
              End Sub)
        Assert.True(s.LoggedIn)
        Assert.Equal("22222222", Session.Sql(Path.Combine(s.BaseFolder, "DK", "local.mdb"), "SELECT Declarant FROM Declarants;"))
      End Using
    End Sub

    ' Each declarant's details open in a window of their own.
    <Fact>
    Public Sub ConsultTwoDeclarants()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        s.Run(Sub()
                s.Menu("Psis")
                Dim psis As Global.IDEP.Actors.PsiListActor = s.ListActor(Of Global.IDEP.Actors.PsiListActor)()
                For Each id As String In {"11111111", "22222222"}
                  SelectRow(CType(psis.View, ViewX.ListForm).Grid, id)
                  Command(psis.View, "Consult")
                Next
                Assert.Equal({"11111111", "22222222"}, Application.OpenForms.OfType(Of Global.IDEP.Views.PsiDetails)().Select(Function(f) CType(f.Actor, Global.IDEP.Actors.PsiActor).FieldSet.KeyField.Value).OrderBy(Function(id) id).ToArray())
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' PSI lists > PSI copy into the current declarant: without "discard duplicates" only
    ' new keys are added, with it the source's rows replace those with the same key.
    <Fact>
    Public Sub CopyMasterData()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        Session.Sql(PsiFile(s, "11111111"), "INSERT INTO PsiGoodsCodes (IsValid, PsiGoodsCode, CN8Code, GoodsDescription) VALUES (-1, 'G1', '01012100', 'source one'), (-1, 'G2', '04011010', 'source two');" &
            "INSERT INTO NetMassFactors (IsValid, FactorName, UnitQualifier, Factor) VALUES (-1, 'F1', 'NAR', 2.5);")
        Session.Sql(PsiFile(s, "22222222"), "INSERT INTO PsiGoodsCodes (IsValid, PsiGoodsCode, CN8Code, GoodsDescription) VALUES (-1, 'G1', '01012100', 'target one');")
        Dim discard As New Queue(Of Boolean)({False, True})
        Dim noTable As New List(Of Boolean)
        s.OnDialog(Of Global.IDEP.Views.PsiCopy)(
          Sub(f)
            For Each box As CheckBox In Session.Controls(Of CheckBox)(Session.FindControl(Of Control)(f, "grpTables"))
              box.Checked = False
            Next
            noTable.Add(f.OkButton.Enabled)
            For Each box As CheckBox In Session.Controls(Of CheckBox)(Session.FindControl(Of Control)(f, "grpTables"))
              box.Checked = True
            Next
            Session.FindControl(Of CheckBox)(f, "chkDiscardDuplicates").Checked = discard.Dequeue()
            s.Answers.Enqueue(DialogResult.Yes)
            f.OkButton.PerformClick()
          End Sub)
        s.Run(Sub()
                s.Messages.Clear()
                s.Mdi.SwitchPsi("22222222")
                s.Menu("PsiCopy")
                Dim target As String = PsiFile(s, "22222222")
                Assert.Equal("G1|target one" & vbLf & "G2|source two", Session.Sql(target, "SELECT PsiGoodsCode, GoodsDescription FROM PsiGoodsCodes ORDER BY 1;"))
                Assert.Equal("F1|2.5", Session.Sql(target, "SELECT FactorName, Factor FROM NetMassFactors;"))
                s.Menu("PsiCopy")
                Assert.Equal("G1|source one" & vbLf & "G2|source two", Session.Sql(target, "SELECT PsiGoodsCode, GoodsDescription FROM PsiGoodsCodes ORDER BY 1;"))
                Assert.Equal("F1|2.5", Session.Sql(target, "SELECT FactorName, Factor FROM NetMassFactors;"))
                Assert.Equal({False, False}, noTable)
                Assert.All(s.Messages, Sub(m) Assert.Contains("Proceed", m))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Parties > Users. A user is added with a default declarant, modified, refused under
    ' an id that exists or is empty, deleted; the new user logs in on its default declarant.
    <Fact>
    Public Sub ManageUsers()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        s.Run(Sub()
                s.Menu("Users")
                Dim users As Global.IDEP.Actors.UsersListActor = s.ListActor(Of Global.IDEP.Actors.UsersListActor)()
                Command(users.View, "Add")
                Dim details As Global.IDEP.Views.UserDetails = s.Window(Of Global.IDEP.Views.UserDetails)()
                Dim user As Global.IDEP.FieldSets.UserRecord = CType(details.Actor, Global.IDEP.Actors.UserActor).FieldSet
                user.User.Value = "USER"
                Assert.False(details.OkButton.Enabled)
                user.User.Value = ""
                Assert.False(details.OkButton.Enabled)
                user.User.Value = "CLERK"
                user.Password.Value = "SECRET"
                user.UserName.Value = "Clerk"
                Session.FindControl(Of RadioButton)(details, "optEditor").Checked = True
                user.DefaultPsi.Value = "22222222"
                details.OkButton.PerformClick()

                SelectRow(CType(users.View, ViewX.ListForm).Grid, "CLERK")
                Command(users.View, "Modify")
                details = s.Window(Of Global.IDEP.Views.UserDetails)()
                user = CType(details.Actor, Global.IDEP.Actors.UserActor).FieldSet
                Assert.Equal("22222222", user.DefaultPsi.Value)
                user.Department.Value = "Sales"
                details.OkButton.PerformClick()

                SelectRow(CType(users.View, ViewX.ListForm).Grid, "CONSULT")
                s.Answers.Enqueue(DialogResult.Yes)
                Command(users.View, "Delete")
              End Sub)
        Dim xml As String = File.ReadAllText(Path.Combine(s.BaseFolder, "Users.xml"))
        Assert.Contains("<Department>Sales</Department>", xml)
        Assert.DoesNotContain("CONSULT", xml)
        Assert.DoesNotContain("SECRET", xml)
        s.Run("CLERK", "SECRET", Sub()
                                   Assert.Equal("22222222", PsiContext.CurrentId)
                                   Assert.False(OverallContext.User.IsSuperUser)
                                   Assert.True(OverallContext.User.EditAllowed)
                                 End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

  End Class

End Namespace
