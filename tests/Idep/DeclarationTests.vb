Imports IDEP.Context
Imports Actors = IDEP.Actors
Imports Views = IDEP.Views

Namespace Idep

  Public Class DeclarationTests

    Private Shared Sub AddDeclarants(ByVal s As Session, ByVal ParamArray ids() As String)
      Dim ms As String = Path.Combine(s.BaseFolder, "DK")
      Directory.CreateDirectory(Path.Combine(ms, "psi"))
      Dim add As Action =
        Sub()
          For Each id As String In ids
            File.Copy(Path.Combine(ms, "Templates", "psi.mdb"), Path.Combine(ms, "psi", id & ".mdb"))
            Session.Sql(Path.Combine(ms, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('" & id & "', 'Org " & id & "', '2', '2');")
          Next
        End Sub
      ' local.mdb ships zipped: a first start inflates it and fills it from ms.xml. The declarants
      ' go in while it runs, and its caches are refreshed (they outlive the session in this process).
      If File.Exists(Path.Combine(ms, "local.mdb.zip")) Then
        File.Delete(Path.Combine(ms, "local.mdb"))
        s.Run(Sub()
                add()
                OverallContext.RefreshCaches()
              End Sub)
      Else
        add()
      End If
    End Sub

    Private Shared Function Psi(ByVal s As Session, ByVal id As String, ByVal text As String) As String
      Return Session.Sql(Path.Combine(s.BaseFolder, "DK", "psi", id & ".mdb"), text)
    End Function

    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    Private Shared Function Enabled(ByVal form As Form, ByVal key As String) As Boolean
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      Return item IsNot Nothing AndAlso item.Enabled
    End Function

    Private Shared Sub SelectRow(ByVal list As ActorX.ListActor, ByVal number As Integer)
      Dim grid As Gui.Grid.ListGrid = CType(list.View, ViewX.ListForm).Grid
      For i As Integer = 0 To grid.DataView.Count - 1
        If CInt(grid.DataView(i).Row(0)) = number Then
          grid.ForceSelect(i)
          Application.DoEvents()
          Return
        End If
      Next
      Throw New InvalidOperationException("No row " & number)
    End Sub

    ''' <summary>The user adds a header in the returns list; the saved return's lines list opens (closed here).</summary>
    Private Shared Sub AddHeader(ByVal s As Session, ByVal flow As String, ByVal period As String)
      Command(s.ListActor(Of Actors.ReturnListActor)().View, "Add")
      Dim d As Views.ReturnDetails = s.Window(Of Views.ReturnDetails)()
      Session.Type(d, "fldReturnType", "1")
      Session.Type(d, "fldReturnFlow", flow)
      Session.Type(d, "fldReturnPeriod", period)
      d.OkButton.PerformClick()
      Application.DoEvents()
    End Sub

    Private Shared Function AddLine(ByVal s As Session, ByVal cn8 As String, ByVal value As Decimal) As Views.LineDetails
      Dim lines As Actors.LineListActor = s.ListActor(Of Actors.LineListActor)()
      Dim ld As Views.LineDetails = s.Window(Of Views.LineDetails)()
      If ld Is Nothing Then
        Command(lines.View, "Add")
        ld = s.Window(Of Views.LineDetails)()
      End If
      Session.Type(ld, "fldGoodsCode", cn8)
      Session.Type(ld, "pckPartnerCountry", "DE")
      Session.Type(ld, "pckTransactionCodeA", "1")
      Session.Type(ld, "pckTransport", "3")
      Session.Type(ld, "fldNetMass", 12D)
      ' Codes with a supplementary unit show the units field; the others need none.
      If Session.Shown(Session.FindControl(Of Control)(ld, "fldSupplementaryUnits")) Then Session.Type(ld, "fldSupplementaryUnits", 3D)
      Session.Type(ld, "fldInvoiceValue", value)
      ld.OkButton.PerformClick()
      Application.DoEvents()
      Return ld
    End Function

    ''' <summary>Closes the line details and the lines list, as the user does with Cancel and Close.</summary>
    Private Shared Sub CloseLines(ByVal s As Session)
      Dim ld As Views.LineDetails = s.Window(Of Views.LineDetails)()
      If ld IsNot Nothing Then
        CType(ld.Actor, Actors.LineActor).LineRecord.Reset()
        ld.Close()
      End If
      Dim lines As Actors.LineListActor = s.ListActor(Of Actors.LineListActor)()
      If lines IsNot Nothing Then lines.View.Close()
      Application.DoEvents()
    End Sub

    ' Main > Edit opens the returns list; Add (a second header of a flow and period is
    ' announced and may be left unsaved), View header, Modify header, Modify, Consult.
    <Fact>
    Public Sub HeadersAddViewModify()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        s.Run(Sub()
                s.Menu("Edit")
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                AddHeader(s, "A", "202611")

                ' Saving a new header opens its lines list for entry.
                Assert.Equal(Global.ActorX.Mode.Add, s.ListActor(Of Actors.LineListActor)().Mode)
                CloseLines(s)
                AddHeader(s, "D", "202610")
                CloseLines(s)
                Assert.Equal("1|A|202611|1|2" & vbLf & "2|D|202610|1|2", Psi(s, "11111111", "SELECT ReturnNumber, ReturnFlow, ReturnPeriod, ReturnType, ReturnCategory FROM ReturnHeaders ORDER BY 1;"))

                ' A second arrival header for the same period is announced; the user does not save it.
                s.Answers.Enqueue(DialogResult.OK)
                s.Answers.Enqueue(DialogResult.No)
                AddHeader(s, "A", "202611")
                Assert.Contains(s.Messages, Function(m) m.Contains("Have previous declaration"))
                Assert.Equal("2", Psi(s, "11111111", "SELECT count(*) FROM ReturnHeaders;"))
                Dim refused As Views.ReturnDetails = s.Window(Of Views.ReturnDetails)()
                CType(refused.Actor, Actors.ReturnActor).FieldSet.Reset()
                refused.Close()
                Application.DoEvents()

                SelectRow(list, 1)
                Command(list.View, "ViewHeader")
                Dim view As Views.ReturnDetails = s.Window(Of Views.ReturnDetails)()
                Assert.Equal(Global.ActorX.Mode.Consult, view.Actor.Mode)
                Assert.Equal("202611", CType(view.Actor, Actors.ReturnActor).FieldSet.ReturnPeriod.Value)
                view.Close()
                Application.DoEvents()

                Command(list.View, "ModifyHeader")
                Dim modify As Views.ReturnDetails = s.Window(Of Views.ReturnDetails)()
                CType(modify.Actor, Actors.ReturnActor).FieldSet.ReturnPeriod.Value = "202609"
                modify.OkButton.PerformClick()
                Application.DoEvents()
                Assert.Equal("202609", Psi(s, "11111111", "SELECT ReturnPeriod FROM ReturnHeaders WHERE ReturnNumber = 1;"))

                Command(list.View, "Modify")
                Assert.Equal(Global.ActorX.Mode.Modify, s.ListActor(Of Actors.LineListActor)().Mode)
                CloseLines(s)
                Command(list.View, "Consult")
                Assert.Equal(Global.ActorX.Mode.Consult, s.ListActor(Of Actors.LineListActor)().Mode)
                CloseLines(s)
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Line entry with its checks, copy line, clear, CN8 look-up (F2), models, the error
    ' view (a line mended there), totals, copy lines from another return, the aggregated and
    ' detailed views of an approved return.
    <Fact>
    Public Sub LinesEntryAndTools()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(
          Sub(f)
            Dim entries As List(Of EntryControls.TextEntry) = Session.Controls(Of EntryControls.TextEntry)(f)
            Dim name As Object = entries(0).Field : name.Value = "PC"
            Dim description As Object = entries(1).Field : description.Value = "Computers"
            f.DialogResult = DialogResult.OK
          End Sub)
        s.OnDialog(Of Global.IDEP.Prompting.Views.PickListView)(
          Sub(f)
            f.Value = "PC"
            f.DialogResult = DialogResult.OK
          End Sub)
        s.OnDialog(Of Views.LineCopy)(
          Sub(f)
            Dim returnnumber As Object = Session.FindControl(Of EntryControls.AnyEntry)(f, "fldReturnNumber").Field : returnnumber.Value = "1"
            Dim fromline As Object = Session.FindControl(Of EntryControls.AnyEntry)(f, "fldFromLine").Field : fromline.Value = "1"
            Dim toline As Object = Session.FindControl(Of EntryControls.AnyEntry)(f, "fldToLine").Field : toline.Value = "2"
            f.OkButton.PerformClick()
          End Sub)
        s.Run(Sub()
                s.Menu("Edit")
                AddHeader(s, "A", "202611")
                Dim ld As Views.LineDetails = AddLine(s, "84713000", 1500D)
                ' The invoice value stands under the net mass, in its column, inside the main window's client area.
                Dim mass As Control = Session.FindControl(Of Control)(ld, "fldNetMass")
                Dim panel As Control = Session.FindControl(Of Control)(ld, "pnlInvoiceValue")
                Dim value As Drawing.Rectangle = panel.RectangleToScreen(panel.ClientRectangle)
                Dim corner As Drawing.Point = mass.PointToScreen(New Drawing.Point(0, mass.Height))
                Assert.True(Math.Abs(value.Left - corner.X) <= 16 AndAlso value.Top >= corner.Y AndAlso ld.Parent.RectangleToScreen(ld.Parent.ClientRectangle).Contains(value), "Invoice value at " & value.ToString() & ", net mass ends at " & corner.ToString())
                ' A code with units shows its qualifier under the supplementary units field, inside it too.
                Session.Type(ld, "fldGoodsCode", "84713000")
                Dim units As Control = Session.FindControl(Of Control)(ld, "fldSupplementaryUnits")
                Dim unit As Control = Session.FindControl(Of Control)(ld, "lblQualifier")
                Dim field As Drawing.Rectangle = units.RectangleToScreen(units.ClientRectangle)
                Dim qualifier As Drawing.Rectangle = unit.RectangleToScreen(unit.ClientRectangle)
                Assert.True(Session.Shown(unit) AndAlso qualifier.Top >= field.Bottom AndAlso qualifier.Left >= field.Left AndAlso qualifier.Right <= field.Right AndAlso ld.Parent.RectangleToScreen(ld.Parent.ClientRectangle).Contains(qualifier), "Qualifier at " & qualifier.ToString() & ", supplementary units at " & field.ToString())
                AddLine(s, "01022110", 250D)
                AddLine(s, "04011010", 50D)
                Assert.Equal("1|-1|84713000|1500|3" & vbLf & "2|-1|01022110|250|3" & vbLf & "3|-1|04011010|50|", Psi(s, "11111111", "SELECT LineNumber, IsValid, CN8Code, InvoiceValue, SupplementaryUnits FROM ReturnLines;"))
                Assert.Equal("-1|3|1800|36", Psi(s, "11111111", "SELECT IsCorrect, LineCount, InvoiceTotal, NetMassTotal FROM ReturnHeaders;"))

                ' Copy line (F6) takes the last line without its amounts; Clear (F8) empties it.
                Dim line As Global.IDEP.FieldSets.LineRecord = CType(ld.Actor, Actors.LineActor).LineRecord
                Command(ld, "Copy")
                Assert.Equal("04011010", line.CN8Code.Value)
                Assert.Equal(0D, line.InvoiceValue.Value)
                Command(ld, "Clear")
                Assert.True(String.IsNullOrEmpty(line.CN8Code.Value))

                ' F2 on the goods code opens the CN8 browser; the code chosen there fills the field.
                Session.FindControl(Of Button)(ld.fldGoodsCode, "btnDropDown").PerformClick()
                Application.DoEvents()
                Dim browser As CN8.Views.List = s.Window(Of CN8.Views.List)()
                Dim codes As DataView = browser.Grid.DataView
                browser.Grid.ForceSelect(Enumerable.Range(0, codes.Count).First(Function(i) codes(i).Row(0).ToString() = "0102 21 10"))
                Application.DoEvents()
                Command(browser, "SelectAndQuit")
                Assert.Equal("01022110", line.CN8Code.Value)

                ' Save as model (F12), then apply it to the new line (F9).
                line.CN8Code.Value = "84713000"
                line.PartnerCountry.Value = "FR"
                Command(ld, "SaveAs")
                Assert.Equal("PC|A", Psi(s, "11111111", "SELECT ModelName, ReturnFlow FROM LineModels;"))
                Command(ld, "Clear")
                Command(ld, "Model")
                Assert.Equal("84713000", line.CN8Code.Value)
                Assert.Equal("FR", line.PartnerCountry.Value)

                ' A line with a code not in the nomenclature is refused, unless saved as an error.
                s.Answers.Enqueue(DialogResult.Yes)
                AddLine(s, "12345678", 100D)
                Assert.Contains(s.Messages, Function(m) m.Contains("CN8 code"))
                Assert.Equal("4|0|12345678", Psi(s, "11111111", "SELECT LineNumber, IsValid, CN8Code FROM ReturnLines WHERE LineNumber = 4;"))
                CloseLines(s)
                Assert.Equal("0|4", Psi(s, "11111111", "SELECT IsCorrect, LineCount FROM ReturnHeaders;"))

                ' The error view shows only the wrong line; the totals group by reference.
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                SelectRow(list, 1)
                ' A return with a wrong line can't be approved.
                Assert.False(Enabled(list.View, "Approve"))
                Command(list.View, "Modify")
                Dim lines As Actors.LineListActor = s.ListActor(Of Actors.LineListActor)()
                Command(lines.View, "Errors")
                Dim grid As Gui.Grid.ListGrid = CType(lines.View, ViewX.ListForm).Grid
                Assert.Equal(1, grid.DataView.Count)
                ' The line mended from the error view leaves it when its window closes.
                grid.ForceSelect(0)
                Command(lines.View, "Modify")
                ld = s.Window(Of Views.LineDetails)()
                Session.Type(ld, "fldGoodsCode", "84713000")
                Session.Type(ld, "fldSupplementaryUnits", 3D)
                ld.OkButton.PerformClick()
                Application.DoEvents()
                If Not ld.IsDisposed Then ld.Close()
                Application.DoEvents()
                Assert.Equal(0, grid.DataView.Count)
                Command(lines.View, "Errors")
                Assert.Equal(4, CType(lines.View, ViewX.ListForm).Grid.DataView.Count)
                Command(lines.View, "TotalsByReference")
                Assert.Contains(s.Dialogs, Function(d) d.StartsWith("ListForm|"))

                ' Copy lines 1-2 of return 1 into a second return (Shift+F6).
                CloseLines(s)
                AddHeader(s, "A", "202610")
                Command(s.ListActor(Of Actors.LineListActor)().View, "Copy")
                CloseLines(s)
                Assert.Equal("1|84713000" & vbLf & "2|01022110", Psi(s, "11111111", "SELECT LineNumber, CN8Code FROM ReturnLines WHERE ReturnNumber = 2;"))
                Assert.Equal("-1|2|1750", Psi(s, "11111111", "SELECT IsCorrect, LineCount, InvoiceTotal FROM ReturnHeaders WHERE ReturnNumber = 2;"))

                ' Approved, the return's lines show aggregated (one per code); F8 shows the
                ' detailed lines of one aggregated line.
                SelectRow(list, 2)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Approve")
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Consult")
                Dim aggregated As Actors.LineListActor = s.ListActor(Of Actors.LineListActor)()
                Assert.True(aggregated.Aggregated)
                Assert.Equal(2, CType(aggregated.View, ViewX.ListForm).Grid.DataView.Count)
                CType(aggregated.View, ViewX.ListForm).Grid.ForceSelect(0)
                Command(aggregated.View, "DetailedLines")
                Dim detailed As ViewX.ListForm = Application.OpenForms.OfType(Of ViewX.ListForm)().First(Function(f) TypeOf f.Actor Is Actors.LineListActor AndAlso f.Actor IsNot aggregated)
                Assert.Equal(1, detailed.Grid.DataView.Count)
              End Sub)
        Assert.True(s.LoggedIn)
        ' Closing line windows (also from the error view) reports no error.
        Assert.DoesNotContain(s.Messages, Function(m) m.Contains("Unrecoverable"))
      End Using
    End Sub

    ' Tab in the still empty lines list of a new return does nothing.
    <Fact>
    Public Sub TabInEmptyLinesList()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        s.Run(Sub()
                s.Menu("Edit")
                AddHeader(s, "A", "202611")
                Dim grid As Gui.Grid.ListGrid = CType(s.ListActor(Of Actors.LineListActor)().View, ViewX.ListForm).Grid
                ' The key as the message loop hands it to the focused grid.
                Dim tab As Message = Message.Create(grid.Handle, &H100, New IntPtr(Keys.Tab), IntPtr.Zero)
                grid.PreProcessMessage(tab)
                Application.DoEvents()
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' The line window's title names the line by its number and its return's.
    <Fact>
    Public Sub LineWindowTitleShowsLineNumber()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        s.Run(Sub()
                s.Menu("Edit")
                AddHeader(s, "A", "202611")
                Command(s.ListActor(Of Actors.LineListActor)().View, "Add")
                ' The CN8 completer opens with the line, over its title bar: the user closes it.
                s.Window(Of Views.Cn8Completer)().Close()
                Dim title As String = TitleBar(s.Window(Of Views.LineDetails)())
                ' Line 1 saved, the window waits for line 2 of return AA000001 (workstation AA),
                ' and its title bar shows so at once.
                Dim ld As Views.LineDetails = AddLine(s, "84713000", 1500D)
                Assert.Equal("Add Detail line 2-AA000001", ld.Text)
                Assert.True(TitleBar(ld) <> title, "The title bar still shows line 1")
                CloseLines(s)
              End Sub)
      End Using
    End Sub

    ''' <summary>
    ''' Where the left part of a window's title bar shows white (its text) on the screen, once
    ''' drawn; not its colours, which change with the window's width.
    ''' </summary>
    Private Shared Function TitleBar(ByVal f As Form) As String
      Session.WaitFor(Function() False, 1)
      Dim bar As Drawing.Rectangle = f.Parent.RectangleToScreen(f.Bounds)
      bar.Size = New Drawing.Size(300, f.RectangleToScreen(f.ClientRectangle).Top - bar.Top)
      Using picture As Drawing.Bitmap = Session.Screenshot(bar)
        Return String.Join(",", From x In Enumerable.Range(0, bar.Width) From y In Enumerable.Range(0, bar.Height) Where picture.GetPixel(x, y).GetBrightness() > 0.9 Select x & ":" & y)
      End Using
    End Function

    ''' <summary>A correct return with one line, entered as the user does; its lines list is closed again.</summary>
    Private Shared Sub AddReturn(ByVal s As Session, ByVal period As String)
      AddHeader(s, "A", period)
      AddLine(s, "84713000", 1500D)
      CloseLines(s)
    End Sub

    Private Shared Function Headers(ByVal s As Session, ByVal id As String) As String
      Return Psi(s, id, "SELECT ReturnNumber, IsApproved, IsSent FROM ReturnHeaders ORDER BY 1;")
    End Function

    ' Approve (F8), DisApprove (Alt+F8), Unlock (F9) a sent return, and Parties > ApproveAll
    ' over every declarant.
    <Fact>
    Public Sub ApproveDisapproveUnlockApproveAll()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        s.Run(Sub()
                s.Menu("Edit")
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                AddReturn(s, "202611")
                SelectRow(list, 1)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Approve")
                Assert.Equal("1|-1|0", Headers(s, "11111111"))
                Assert.False(Enabled(list.View, "Modify"))
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "DisApprove")
                Assert.Equal("1|0|0", Headers(s, "11111111"))

                ' A sent return can't be disapproved, only unlocked (made approved and unsent).
                Psi(s, "11111111", "UPDATE ReturnHeaders SET IsApproved = -1, IsSent = -1;")
                Command(list.View, "Refresh")
                SelectRow(list, 1)
                Assert.False(Enabled(list.View, "DisApprove"))
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Unlock")
                Assert.Equal("1|-1|0", Headers(s, "11111111"))

                ' Approve all: a second correct return here and one of the other declarant.
                AddReturn(s, "202610")
                s.Mdi.SwitchPsi("22222222")
                Application.DoEvents()
                s.Menu("Edit")
                AddReturn(s, "202611")
                ' Yes: all declarants; Yes: start the operation.
                s.Answers.Enqueue(DialogResult.Yes)
                s.Answers.Enqueue(DialogResult.Yes)
                s.Menu("ApproveAll")
                Assert.Equal("1|-1|0" & vbLf & "2|-1|0", Headers(s, "11111111"))
                Assert.Equal("1|-1|0", Headers(s, "22222222"))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ''' <summary>
    ''' The user clicks the row (none for row -1) and presses the key: Mono's loop hands the key
    ''' with its modifiers to the focused control's ProcessCmdKey.
    ''' </summary>
    Private Shared Sub ClickAndPress(ByVal grid As Gui.Grid.ListGrid, ByVal row As Integer, ByVal key As Keys)
      Dim cell As Drawing.Rectangle = grid.GetCellBounds(Math.Max(row, 0), 0)
      Dim at As New IntPtr(((cell.Top + 2) << 16) Or (cell.Left + 2))
      Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
      If row >= 0 Then
        GetType(Control).GetMethod("WndProc", flags).Invoke(grid, {Message.Create(grid.Handle, &H201, New IntPtr(1), at)})
        GetType(Control).GetMethod("WndProc", flags).Invoke(grid, {Message.Create(grid.Handle, &H202, IntPtr.Zero, at)})
      End If
      Dim focused As Control = Session.Controls(Of Control)(grid.FindForm()).FirstOrDefault(Function(c) c.Focused)
      If focused Is Nothing Then Throw New InvalidOperationException("No control has the keyboard")
      Dim down As Integer = If((key And Keys.Alt) = Keys.Alt, &H104, &H100)
      GetType(Control).GetMethod("ProcessCmdKey", flags).Invoke(focused, {Message.Create(focused.Handle, down, New IntPtr(key And Keys.KeyCode), IntPtr.Zero), key})
      Application.DoEvents()
    End Sub

    ' Approve and Delete by their shortcuts in the returns list (the list opens with a message box):
    ' Alt+F8 disapproves, F7 deletes.
    <Fact>
    Public Sub ShortcutsDisapproveDelete()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent) VALUES (1, '202611', 'A', '1', -1, -1, 0), (2, '202610', 'A', '1', -1, 0, 0);")
        s.Run(Sub()
                s.Menu("Edit")
                Dim grid As Gui.Grid.ListGrid = CType(s.ListActor(Of Actors.ReturnListActor)().View, ViewX.ListForm).Grid
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, 0, Keys.Alt Or Keys.F8)
                Assert.Equal("1|0|0" & vbLf & "2|0|0", Headers(s, "11111111"))
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, 1, Keys.F7)
                Assert.Equal("1|0|0", Headers(s, "11111111"))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Approve by its shortcuts, the keys down and up as the user's come: F8 approves, Alt+F8
    ' disapproves, and then F8 approves again and, where Approve isn't offered, leaves the Window
    ' menu closed (Mono's main menu stayed in the keyboard mode of the Alt press; F8 has W's code).
    ' After each box the keys go on without a click (Mono gave the keyboard back to no control).
    <Fact>
    Public Sub ShortcutsApproveAfterDisapprove()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        s.Run(Sub()
                s.Menu("Edit")
                AddReturn(s, "202611")
                Dim grid As Gui.Grid.ListGrid = CType(s.ListActor(Of Actors.ReturnListActor)().View, ViewX.ListForm).Grid
                Dim windowMenu As MenuItem = s.Mdi.Menu.MenuItems.Cast(Of MenuItem)().First(Function(m) m.MdiList)
                Dim opened As Boolean
                AddHandler windowMenu.Popup, Sub() opened = True
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, 0, Keys.F8)
                Assert.Equal("1|-1|0", Headers(s, "11111111"))
                ClickAndPress(grid, -1, Keys.Alt Or Keys.Menu)
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, -1, Keys.Alt Or Keys.F8)
                Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                For Each key As Keys In {Keys.Menu, Keys.F8}
                  GetType(Control).GetMethod("WndProc", flags).Invoke(grid, {Message.Create(grid.Handle, &H101, New IntPtr(key), IntPtr.Zero)})
                Next
                Assert.Equal("1|0|0", Headers(s, "11111111"))
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, -1, Keys.F8)
                Assert.Equal("1|-1|0", Headers(s, "11111111"))
                ClickAndPress(grid, -1, Keys.F8)
                Assert.False(opened, "F8 opened the Window menu")
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' F7 deletes the last header; a click on another then makes it current, and the window's
    ' menu follows it (Mono's grid stayed on the deleted row until Refresh).
    <Fact>
    Public Sub ClickAfterDeletingTheLastHeader()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent) VALUES (1, '202611', 'A', '1', -1, -1, 0), (2, '202610', 'A', '1', -1, 0, 0), (3, '202609', 'A', '1', -1, 0, 0);")
        s.Run(Sub()
                s.Menu("Edit")
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                Dim grid As Gui.Grid.ListGrid = CType(list.View, ViewX.ListForm).Grid
                s.Answers.Enqueue(DialogResult.Yes)
                ClickAndPress(grid, 2, Keys.F7)
                Assert.Equal("1|-1|0" & vbLf & "2|0|0", Headers(s, "11111111"))
                ClickAndPress(grid, 0, Keys.None)
                Assert.Equal(1, CInt(grid.CurrentRow(0)))
                Assert.False(Enabled(list.View, "Modify"))
                Assert.True(Enabled(list.View, "DisApprove"))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    Private Shared Function Overview(ByVal s As Session) As Actors.OverviewListActor
      Return s.ListActor(Of Actors.OverviewListActor)()
    End Function

    ' Delete in the returns list (header and lines), and Maintenance > DeleteHeaders over
    ' the archived headers of every declarant.
    <Fact>
    Public Sub DeleteOneAndInBulk()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        Psi(s, "22222222", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent, IsArchived) VALUES (1, '202609', 'A', '1', -1, -1, -1, -1);")
        s.Run(Sub()
                s.Menu("Edit")
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                AddReturn(s, "202611")
                AddReturn(s, "202610")
                SelectRow(list, 2)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Delete")
                Assert.Equal("1|0|0", Headers(s, "11111111"))
                Assert.Equal("1", Psi(s, "11111111", "SELECT DISTINCT ReturnNumber FROM ReturnLines;"))

                ' An approved return that is not archived can't be deleted from the list.
                Psi(s, "11111111", "UPDATE ReturnHeaders SET IsApproved = -1, IsSent = -1;")
                Command(list.View, "Refresh")
                SelectRow(list, 1)
                Assert.False(Enabled(list.View, "Delete"))

                ' Bulk: only archived headers are listed (DK deletes no unarchived ones).
                Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent, IsArchived) VALUES (5, '202608', 'A', '1', -1, -1, -1, -1);")
                s.Menu("DeleteHeaders")
                Dim bulk As Actors.OverviewListActor = Overview(s)
                Assert.Equal(1, bulk.DataSet.Tables(0).Rows.Count)
                Session.FindControl(Of CheckBox)(bulk.View, "chkAllPsis").Checked = True
                Application.DoEvents()
                Assert.Equal(2, bulk.DataSet.Tables(0).Rows.Count)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(bulk.View, "DeleteHeaders")
                Assert.Equal("1|-1|-1", Headers(s, "11111111"))
                Assert.Equal("", Headers(s, "22222222"))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Main > ListDeclarations, for the current declarant or all, with the status filters.
    <Fact>
    Public Sub OverviewAllDeclarantsAndFilter()
      Using s As New Session()
        AddDeclarants(s, "11111111", "22222222")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved) VALUES (1, '202611', 'A', '1', -1, -1), (2, '202610', 'D', '1', 0, 0);")
        Psi(s, "22222222", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved) VALUES (1, '202611', 'A', '1', -1, 0);")
        s.Run(Sub()
                s.Menu("ListDeclarations")
                Dim list As Actors.OverviewListActor = Overview(s)
                Dim rows As Func(Of String) = Function() String.Join(",", list.DataSet.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Declarant").ToString() & ":" & r("ReturnNumber").ToString()))
                ' The overview opens on the approved returns of the current declarant.
                Assert.Equal("11111111:1", rows())
                Session.FindControl(Of CheckBox)(list.View, "chkAllPsis").Checked = True
                Application.DoEvents()
                Assert.Equal("11111111:1", rows())
                ' The status filters are radio buttons: one status at a time.
                Session.FindControl(Of RadioButton)(list.View, "chkReturnsCorrect").Checked = True
                Application.DoEvents()
                Assert.Equal("11111111:1,22222222:1", rows())
                Session.FindControl(Of RadioButton)(list.View, "chkReturnsError").Checked = True
                Application.DoEvents()
                Assert.Equal("11111111:2", rows())
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' With the end period cleared, the start period still limits the list.
    <Fact>
    Public Sub OverviewFromPeriodOnly()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved) VALUES (1, '202609', 'A', '1', -1, -1), (2, '202610', 'A', '1', -1, -1), (3, '202611', 'A', '1', -1, -1);")
        s.Run(Sub()
                s.Menu("ListDeclarations")
                Dim list As Actors.OverviewListActor = Overview(s)
                Dim rows As Func(Of String) = Function() String.Join(",", list.DataSet.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ReturnNumber").ToString()))
                Session.Type(list.View, "pckFromPeriod", "202610")
                Session.Type(list.View, "pckToPeriod", "202610")
                Assert.Equal("2", rows())
                Session.Type(list.View, "pckToPeriod", "")
                Assert.Equal("2,3", rows())
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ''' <summary>The Mono file dialogs: the user types the next name and clicks Save or Open.</summary>
    Private Shared Sub AnswerFileDialogs(ByVal s As Session, ByVal names As Queue(Of String))
      s.OnDialog(Of Form)(
        Sub(f)
          Dim owner As Object = f.GetType().GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
          If names.Count = 0 OrElse Not TypeOf owner Is FileDialog Then
            f.DialogResult = DialogResult.Cancel
          Else
            Session.Controls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = names.Dequeue()
            f.AcceptButton.PerformClick()
          End If
        End Sub)
    End Sub

    ' Maintenance > Archive moves sent returns into a chosen file (headers stay, marked),
    ' never into the program's folder; DeArchive brings them back; AnalyseArchive registers
    ' another archive file.
    <Fact>
    Public Sub ArchiveDeArchiveAnalyse()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent, LineCount) VALUES (1, '202611', 'A', '1', -1, -1, -1, 1), (2, '202610', 'A', '1', -1, -1, 0, 1), (3, '202609', 'D', '1', -1, -1, -1, 1);" &
                 "INSERT INTO ReturnLines (ReturnNumber, LineNumber, CN8Code) VALUES (1, 1, '84713000'), (2, 1, '01022110'), (3, 1, '84714900');")
        Dim folder As String = Path.Combine(Path.GetTempPath(), "archives_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim archive As String = Path.Combine(folder, "a.mdb")
        Dim copy As String = Path.Combine(folder, "b.mdb")
        AnswerFileDialogs(s, New Queue(Of String)({Path.Combine(s.BaseFolder, "a.mdb"), archive, copy}))
        s.Run(Sub()
                s.Menu("Archive")
                Dim list As Actors.OverviewListActor = Overview(s)
                Assert.Equal(2, list.DataSet.Tables(0).Rows.Count)
                Dim grid As Gui.Grid.ListGrid = CType(list.View, ViewX.ListForm).Grid
                grid.ForceSelect(0)
                grid.[Select](1)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Archive")
                Assert.Contains(s.Messages, Function(m) m.Contains("Illegal file") AndAlso m.Contains("a.mdb"))
                Assert.Equal("0", Psi(s, "11111111", "SELECT count(*) FROM ReturnHeaders WHERE IsArchived <> 0;"))
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Archive")
                Assert.Equal("1|-1" & vbLf & "2|0" & vbLf & "3|-1", Psi(s, "11111111", "SELECT ReturnNumber, IsArchived FROM ReturnHeaders ORDER BY 1;"))
                Assert.Equal("2", Psi(s, "11111111", "SELECT ReturnNumber FROM ReturnLines;"))
                Assert.Equal("1|84713000" & vbLf & "3|84714900", Session.Sql(archive, "SELECT ReturnNumber, CN8Code FROM ReturnLines_11111111 ORDER BY 1;"))
                list.View.Close()

                s.Menu("DeArchive")
                Dim archives As Actors.DeArchiveListActor = s.ListActor(Of Actors.DeArchiveListActor)()
                CType(archives.View, ViewX.ListForm).Grid.ForceSelect(0)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(archives.View, "DeArchive")
                Assert.Equal("1|0" & vbLf & "2|0" & vbLf & "3|0", Psi(s, "11111111", "SELECT ReturnNumber, IsArchived FROM ReturnHeaders ORDER BY 1;"))
                Assert.Equal("1|84713000" & vbLf & "2|01022110" & vbLf & "3|84714900", Psi(s, "11111111", "SELECT ReturnNumber, CN8Code FROM ReturnLines ORDER BY 1;"))

                File.Copy(archive, copy)
                Command(archives.View, "AnalyseArchive")
                Assert.Equal("A|D|I", Session.Sql(Path.Combine(s.BaseFolder, "DK", "local.mdb"), "SELECT group_concat(Operation, '|') FROM (SELECT Operation FROM Archives ORDER BY TimeStamp);"))
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

    ' Archive from the returns list: Context > Archive moves the selected sent return; the list
    ' then shows every return again, with no error.
    <Fact>
    Public Sub ArchiveFromReturnsList()
      Using s As New Session()
        AddDeclarants(s, "11111111")
        Psi(s, "11111111", "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, IsCorrect, IsApproved, IsSent, LineCount) VALUES (1, '202611', 'A', '1', -1, -1, -1, 0), (2, '202610', 'A', '1', -1, -1, -1, 0), (3, '202609', 'D', '1', -1, 0, 0, 0);")
        AnswerFileDialogs(s, New Queue(Of String)({Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".mdb")}))
        s.Run(Sub()
                s.Menu("Edit")
                Dim list As Actors.ReturnListActor = s.ListActor(Of Actors.ReturnListActor)()
                SelectRow(list, 2)
                s.Answers.Enqueue(DialogResult.Yes)
                Command(list.View, "Archive")
                Assert.Equal("2", Psi(s, "11111111", "SELECT ReturnNumber FROM ReturnHeaders WHERE IsArchived <> 0;"))
                Assert.Contains(s.Messages, Function(m) m.Contains("Post archive reminder"))
                Assert.DoesNotContain(s.Messages, Function(m) m.Contains("OnViewAction"))
                Assert.Equal(3, CType(list.View, ViewX.ListForm).Grid.VisibleRowCount)
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

  End Class

End Namespace
