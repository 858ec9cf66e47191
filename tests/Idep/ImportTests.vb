Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Idep

  ''' <summary>
  ''' Import formats, imports of lines into a declaration (text, Excel, Access, XML in
  ''' BE, and a file read over ftp), the multi-declarant import, the master data imports and the
  ''' last import log. Test files are in tests/data/import.
  ''' </summary>
  Public Class ImportTests

    Private Const Psi As String = "12345678"
    Private Const Psi2 As String = "87654321"
    Private Const LineFields As String = "GoodsCode,PartnerCountry,TransactionCodeA,TransportMode,NetMass,SupplementaryUnits,InvoiceValue,OriginCountry"

    ' ---- set-up --------------------------------------------------------------------------------

    Private Shared Function DataFile(ByVal name As String, <CallerFilePath> Optional ByVal source As String = Nothing) As String
      Return Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(source)), "data", "import", name)
    End Function

    ''' <summary>Copies test files into the session's base folder.</summary>
    Private Shared Sub Copy(ByVal s As Session, ByVal ParamArray names() As String)
      For Each name As String In names
        File.Copy(DataFile(name), Path.Combine(s.BaseFolder, name), True)
      Next
    End Sub

    ''' <summary>The member state whose folder the test works in.</summary>
    Private _ms As String = "DK"

    Private Function Local(ByVal s As Session) As String
      Return Path.Combine(s.BaseFolder, _ms, "local.mdb")
    End Function

    Private Function PsiFile(ByVal s As Session, ByVal id As String) As String
      Return Path.Combine(s.BaseFolder, _ms, "psi", id & ".mdb")
    End Function

    ''' <summary>
    ''' Declarants as the declarant window stores them (they cannot be typed in here: the VAT
    ''' check refuses every number): a row in local.mdb and a database copied from the template.
    ''' </summary>
    Private Sub AddDeclarants(ByVal s As Session, ByVal ParamArray ids() As String)
      Directory.CreateDirectory(Path.Combine(s.BaseFolder, _ms, "psi"))
      ' local.mdb ships zipped: inflated here (the zip dropped) as a first start does.
      Dim zip As String = Path.Combine(s.BaseFolder, _ms, "local.mdb.zip")
      If File.Exists(zip) AndAlso Compression.Utility.Inflate(zip, Path.Combine(s.BaseFolder, _ms)) Then File.Delete(zip)
      For Each id As String In ids
        File.Copy(Path.Combine(s.BaseFolder, _ms, "Templates", "psi.mdb"), PsiFile(s, id))
        Session.Sql(Local(s), "INSERT INTO Declarants (Declarant, Organisation, CategoryArrival, CategoryDispatch) VALUES ('" & id & "', 'Declarant " & id & "', '2', '2');")
      Next
    End Sub

    ''' <summary>
    ''' An import definition as the formats window stores it. A field is "Name" (its order is its
    ''' place in the list) or "Name@start:length": in fixed-position files, else its column.
    ''' </summary>
    Private Sub AddDefinition(ByVal s As Session, ByVal name As String, ByVal type As String, ByVal fileType As String, ByVal file As String, ByVal delimiter As String, ByVal rowsToSkip As Integer, ByVal table As String, ByVal fields As String)
      Dim pathName As String = file
      If Not file.Contains("://") Then pathName = Path.Combine(s.BaseFolder, file)
      Dim text As String = String.Format("INSERT INTO ImportDefinitions (ImportName, ImportType, FileType, PathName, Delimiter, RowsToSkip, TableName, Description, ReturnPeriodFormat, ReturnFlowFormat) VALUES ('{0}', '{1}', '{2}', '{3}', '{4}', {5}, '{6}', '{0}', 'YYYYMM', 'A/D');", name, type, fileType, pathName, delimiter, rowsToSkip, table)
      Dim order As Integer = 0
      For Each field As String In fields.Split(","c)
        order += 1
        Dim parts As String() = field.Split("@"c, ":"c)
        If parts.Length = 1 Then
          text &= String.Format("INSERT INTO ImportFields VALUES ('{0}', '{1}', {2}, 0, NULL);", name, field, order)
        Else
          text &= String.Format("INSERT INTO ImportFields VALUES ('{0}', '{1}', {2}, {3}, NULL);", name, parts(0), parts(1), parts(2))
        End If
      Next
      Session.Sql(Local(s), text)
    End Sub

    Private Shared Function Field(ByVal f As Form, ByVal control As String) As Validation.AnyField
      Return Session.FindControl(Of EntryControls.AnyEntry)(f, control).Field
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal button As String)
      DirectCast(Session.FindControl(Of Control)(f, button), IButtonControl).PerformClick()
    End Sub

    ''' <summary>A declaration (return AA000001, arrivals of 2026-11) without lines.</summary>
    Private Sub AddHeader(ByVal s As Session, ByVal id As String)
      Session.Sql(PsiFile(s, id), "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, IsCorrect, LineCount, LastItemNumber) VALUES (1, '202611', 'A', '1', '2', -1, 0, 0);")
    End Sub

    ''' <summary>A command of a list window's menu, clicked as the user does.</summary>
    Private Shared Sub Command(ByVal form As Form, ByVal key As String)
      Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem(key, form.ContextMenu)
      If item Is Nothing OrElse Not item.Enabled Then Throw New InvalidOperationException("No enabled command " & key & " on " & form.Text)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The error messages the session showed, but for two that come by design: VatCheck.ell
    ''' cannot be loaded here (every start), and XmlLoadSave.FilterCn8 cannot write its files with
    ''' CryptoIO's placeholder key (each load of the nomenclature, as the goods codes are checked).
    ''' </summary>
    Private Shared Function Errors(ByVal s As Session) As String
      Return String.Join(" / ", s.Messages.Where(Function(m) m.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not m.Contains("Dynamic.AssemblyLoader") AndAlso Not m.Contains("CN8.Browser.GetRequiredData")))
    End Function

    Private Shared Function Rows(ByVal text As String) As String
      Return text.Replace(vbLf, " ")
    End Function

    ''' <summary>The dark pixels of picture (text drawn on it), margin pixels in from its edges.</summary>
    Private Shared Function Ink(ByVal picture As Drawing.Bitmap, ByVal margin As Integer) As Integer
      Dim count As Integer = 0
      For x As Integer = margin To picture.Width - 1 - margin
        For y As Integer = margin To picture.Height - 1 - margin
          If picture.GetPixel(x, y).GetBrightness() < 0.4 Then count += 1
        Next
      Next
      Return count
    End Function

    ''' <summary>The dark pixels the screen shows in place, margin pixels in from its edges.</summary>
    Private Shared Function InkOnScreen(ByVal place As Drawing.Rectangle, ByVal margin As Integer) As Integer
      Using picture As Drawing.Bitmap = Session.Screenshot(place)
        Return Ink(picture, margin)
      End Using
    End Function

    ''' <summary>
    ''' The delimiter box of the formats window stands right of the text type's combo, whole, takes
    ''' a click at its middle and shows its value.
    ''' </summary>
    Private Shared Sub AssertDelimiterShown(ByVal f As Form)
      Dim type As Control = Session.FindControl(Of Control)(f, "fldTextType")
      Dim box As Control = Session.FindControl(Of Control)(f, "fldDelimiter")
      Dim middle As New Drawing.Point(box.Left + box.Width \ 2, box.Top + box.Height \ 2)
      Assert.True(Session.Shown(box) AndAlso box.Left >= type.Right AndAlso box.Right <= box.Parent.ClientSize.Width AndAlso box.Parent.GetChildAtPoint(middle) Is box, "The delimiter " & box.Bounds.ToString() & " is not whole right of the text type " & type.Bounds.ToString())
      Assert.True(InkOnScreen(box.RectangleToScreen(box.ClientRectangle), 3) > 1, "The delimiter doesn't show")
    End Sub

    ''' <summary>The formats to pick in the next import windows, in order.</summary>
    Private ReadOnly _formats As New Queue(Of String)
    ''' <summary>The logs the imports showed, in order.</summary>
    Private ReadOnly _logs As New List(Of Global.IDEP.Import.Schemas.ImportLog)

    ''' <summary>
    ''' Answers the import windows as the user does: picks the next format (a file on a server is
    ''' first downloaded with the button beside its address) and clicks OK; the import log shown
    ''' after it is kept and closed with OK, which keeps the imported data.
    ''' </summary>
    Private Sub AnswerImports(ByVal s As Session, ByVal ParamArray formats() As String)
      For Each name As String In formats
        _formats.Enqueue(name)
      Next
      s.OnDialog(Of Global.IDEP.Views.ImportDetails)(
        Sub(f)
          Session.Type(f, "fldImportName", _formats.Dequeue())
          Assert.True(Session.Shown(Session.FindControl(Of Control)(f, "fldPathName")), "The path can't be seen in the import window")
          If Field(f, "fldPathName").AnyValue.ToString().Contains("://") Then Click(f, "btnBrowse")
          Assert.True(f.OkButton.Enabled, "OK is not enabled in the import window")
          f.OkButton.PerformClick()
        End Sub)
      s.OnDialog(Of Global.IDEP.Views.ImportLogView)(
        Sub(f)
          _logs.Add(DirectCast(f.GetType().GetField("_logData", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Global.IDEP.Import.Schemas.ImportLog))
          If f.OkButton.Visible Then f.OkButton.PerformClick() Else f.Close()
        End Sub)
    End Sub

    ' ---- import formats ------------------------------------------------------------------------

    ''' <summary>
    ''' Import > Formats > Add: a format for a delimited file; the preview reads the sample file,
    ''' Map fields gives each column its field, and OK stores them. The partner country column
    ''' stays unmapped: the sample's XX scores it below zero.
    ''' </summary>
    <Fact>
    Public Sub MakesFormatFromSampleFile()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "lines.csv")
        s.Run(
          Sub()
            s.Menu("Formats")
            Command(s.Mdi.FindActor(GetType(Global.IDEP.Actors.ImportDefinitionListActor)).View, "Add")
            Dim f As Global.IDEP.Views.ImportDefinitionDetails = s.Window(Of Global.IDEP.Views.ImportDefinitionDetails)()
            Session.Type(f, "fldImportName", "MY LINES")
            Session.Type(f, "fldImportType", "Line")
            Session.Type(f, "fldPathName", Path.Combine(s.BaseFolder, "lines.csv"))
            Session.Type(f, "fldRowsToSkip", 1)
            Assert.Equal("Text", Field(f, "fldFileType").AnyValue)
            Assert.Equal(";", Field(f, "fldDelimiter").AnyValue)
            Assert.True(Session.Shown(Session.FindControl(Of Control)(f, "fldTextType")) AndAlso Session.Shown(Session.FindControl(Of Control)(f, "fldDelimiter")))
            Click(f, "btnPreview")
            s.Answers.Enqueue(DialogResult.Yes)
            Click(f, "btnMapFields")
            ' The field mapped to column 3 shows on the screen at once.
            Session.WaitFor(Function() False, 1)
            Dim used As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUsedFields")
            Assert.True(InkOnScreen(used.RectangleToScreen(used.GetCellBounds(2, 1)), 0) > 20, "The mapped field doesn't show")
            f.OkButton.PerformClick()
          End Sub)
        Assert.Equal("GoodsCode|1 TransactionCodeA|3 TransportMode|4 NetMass|5 SupplementaryUnits|6 InvoiceValue|7 OriginCountry|8",
                     Rows(Session.Sql(Local(s), "SELECT FieldName || '|' || FieldOrder FROM ImportFields WHERE ImportName = 'MY LINES' ORDER BY FieldOrder;")))
      End Using
    End Sub

    ''' <summary>
    ''' The user presses the mouse on a row of a field list, moves it onto row onto of target
    ''' (target Nothing: a click) and lets go. The press starts the list's drag, whose loop (Mono's)
    ''' follows the pointer and drops on the list under it.
    ''' </summary>
    Private Shared Sub DragRow(ByVal source As Gui.Grid.ListGrid, ByVal row As Integer, ByVal target As Gui.Grid.ListGrid, ByVal onto As Integer)
      Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
      Dim cell As Drawing.Rectangle = source.GetCellBounds(row, 0)
      Dim at As New IntPtr(((cell.Top + 2) << 16) Or (cell.Left + 2))
      Dim forms As Assembly = GetType(Control).Assembly
      Dim release As MethodInvoker = Sub() forms.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {GetType(IntPtr), forms.GetType("System.Windows.Forms.Msg"), GetType(IntPtr), GetType(IntPtr)}, Nothing).Invoke(Nothing, {source.Handle, [Enum].ToObject(forms.GetType("System.Windows.Forms.Msg"), &H202), IntPtr.Zero, at})
      Cursor.Position = source.PointToScreen(cell.Location + New Drawing.Size(2, 2))
      If target Is Nothing Then
        release()
      Else
        ' Let go a moment after the list under the pointer has taken the drag over it.
        Dim moved As New Timer With {.Interval = 200}
        Dim over As DragEventHandler = Sub() moved.Start()
        AddHandler target.DragOver, over
        AddHandler moved.Tick, Sub()
                                 moved.Stop()
                                 RemoveHandler target.DragOver, over
                                 release()
                               End Sub
        source.BeginInvoke(Sub() Cursor.Position = target.PointToScreen(target.GetCellBounds(onto, 0).Location + New Drawing.Size(2, 2)))
      End If
      GetType(Control).GetMethod("WndProc", flags).Invoke(source, {Message.Create(source.Handle, &H201, New IntPtr(1), at)})
      Application.DoEvents()
    End Sub

    ''' <summary>The user clicks the control with the mouse: pressed and released on it.</summary>
    Private Shared Sub MouseClick(ByVal c As Control)
      For Each button As Integer In {&H201, &H202}
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {Message.Create(c.Handle, button, New IntPtr(If(button = &H201, 1, 0)), New IntPtr(&H50005))})
      Next
      Application.DoEvents()
    End Sub

    ''' <summary>Import > Formats, Modify the format, Preview and Map fields (Yes): the window.</summary>
    Private Shared Function ModifyAndMap(ByVal s As Session) As Global.IDEP.Views.ImportDefinitionDetails
      s.Menu("Formats")
      Command(s.Mdi.FindActor(GetType(Global.IDEP.Actors.ImportDefinitionListActor)).View, "Modify")
      Dim f As Global.IDEP.Views.ImportDefinitionDetails = s.Window(Of Global.IDEP.Views.ImportDefinitionDetails)()
      Click(f, "btnPreview")
      s.Answers.Enqueue(DialogResult.Yes)
      Click(f, "btnMapFields")
      Return f
    End Function

    ''' <summary>
    ''' Import > Formats > Add in a main window the size of the screen, filled in for the sample file
    ''' as in MakesFormatFromSampleFile, then Preview: the window it leaves open.
    ''' </summary>
    Private Shared Function PreviewSampleFormat(ByVal s As Session) As Global.IDEP.Views.ImportDefinitionDetails
      s.Mdi.Bounds = Screen.PrimaryScreen.WorkingArea
      s.Menu("Formats")
      Command(s.Mdi.FindActor(GetType(Global.IDEP.Actors.ImportDefinitionListActor)).View, "Add")
      Dim f As Global.IDEP.Views.ImportDefinitionDetails = s.Window(Of Global.IDEP.Views.ImportDefinitionDetails)()
      Session.Type(f, "fldImportName", "MY LINES")
      Session.Type(f, "fldImportType", "Line")
      Session.Type(f, "fldPathName", Path.Combine(s.BaseFolder, "lines.csv"))
      Session.Type(f, "fldRowsToSkip", 1)
      Click(f, "btnPreview")
      Session.WaitFor(Function() False, 1)
      Return f
    End Function

    ''' <summary>
    ''' After Map fields the user drags the first used field onto the third and clicks it: the two
    ''' swap places, the row dropped on stays selected, and Modify (Yes: always the same file) saves
    ''' them.
    ''' </summary>
    <Fact>
    Public Sub DragsUsedFieldOntoAnother()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "lines.csv")
        AddDefinition(s, "LINES CSV", "Line", "Text", "lines.csv", ";", 1, "", LineFields)
        s.Run(
          Sub()
            Dim f As Global.IDEP.Views.ImportDefinitionDetails = ModifyAndMap(s)
            Dim used As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUsedFields")
            DragRow(used, 0, used, 2)
            ' Mono's drop may come after the drag has ended; then the user clicks the row.
            Assert.True(Session.WaitFor(Function() used.Item(2)(1).ToString() = "GoodsCode"), "The fields were not swapped")
            DragRow(used, 2, Nothing, 0)
            Assert.Equal(2, used.CurrentRowIndex)
            s.Answers.Enqueue(DialogResult.Yes)
            MouseClick(f.OkButton)
          End Sub)
        Assert.Equal("TransactionCodeA|1 GoodsCode|3 TransportMode|4 NetMass|5 SupplementaryUnits|6 InvoiceValue|7 OriginCountry|8",
                     Rows(Session.Sql(Local(s), "SELECT FieldName || '|' || FieldOrder FROM ImportFields WHERE ImportName = 'LINES CSV' ORDER BY FieldOrder;")))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>
    ''' After Preview the formats window, laid out again, stays inside the main window: Add, Cancel
    ''' and Help can be reached, and the six buttons between the field lists are whole, beside the
    ''' unused fields. Map fields shows right under Preview, both with their captions, the used
    ''' fields' column header "Field order" is whole, the caption "Import goods code", aligned
    ''' right, keeps its gap before the field, and the detected delimiter shows.
    ''' </summary>
    <Fact>
    Public Sub FormatWindowIsWholeAfterPreview()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "lines.csv")
        s.Run(
          Sub()
            Dim f As Global.IDEP.Views.ImportDefinitionDetails = PreviewSampleFormat(s)
            Assert.True(f.Parent.ClientRectangle.Contains(f.Bounds), "The window " & f.Bounds.ToString() & " leaves the main window's " & f.Parent.ClientRectangle.ToString())
            For Each name As String In {"btnOk", "btnCancel", "btnHelp"}
              Assert.True(Session.Shown(Session.FindControl(Of Control)(f, name)), name & " can't be seen")
            Next
            Dim unused As Control = Session.FindControl(Of Control)(f, "grdUnUsedFields")
            For Each name As String In {"btnUp", "btnAdd", "btnAddAll", "btnRemoveAll", "btnRemove", "btnDown"}
              Dim b As Control = Session.FindControl(Of Control)(f, name)
              Dim place As Drawing.Rectangle = b.RectangleToScreen(b.ClientRectangle)
              Assert.True(Session.Shown(b) AndAlso b.Parent.ClientRectangle.Contains(b.Bounds) AndAlso Not unused.RectangleToScreen(unused.ClientRectangle).IntersectsWith(place), name & " is not whole: " & b.Bounds.ToString() & " in " & b.Parent.Bounds.ToString())
            Next
            Dim preview As Control = Session.FindControl(Of Control)(f, "btnPreview")
            Dim map As Control = Session.FindControl(Of Control)(f, "btnMapFields")
            Dim p As Drawing.Rectangle = preview.RectangleToScreen(preview.ClientRectangle)
            Dim m As Drawing.Rectangle = map.RectangleToScreen(map.ClientRectangle)
            Assert.True(Session.Shown(map) AndAlso m.Left = p.Left AndAlso m.Top >= p.Bottom AndAlso m.Top - p.Bottom <= 6, "Map fields " & m.ToString() & " is not under Preview " & p.ToString())
            For Each b As Control In {preview, map}
              ' The caption's dark pixels, inside the border.
              Using picture As New Drawing.Bitmap(b.Width, b.Height)
                b.DrawToBitmap(picture, New Drawing.Rectangle(0, 0, b.Width, b.Height))
                Assert.True(Ink(picture, 3) > 20, b.Name & " shows no caption")
              End Using
            Next
            Dim grid As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUsedFields")
            Dim order As DataGridColumnStyle = grid.Column("FieldOrder")
            Assert.True(TextRenderer.MeasureText(order.HeaderText, grid.HeaderFont, Drawing.Size.Empty, TextFormatFlags.NoPadding).Width <= order.Width, order.HeaderText & " is cut at " & order.Width)
            Dim caption As Control = Session.FindControl(Of Control)(Session.FindControl(Of Control)(f, "fldContainsPsiGC"), "lblCaption")
            ' The rightmost column of the caption's dark pixels.
            Dim rightmost As Integer = -1
            Using picture As New Drawing.Bitmap(caption.Width, caption.Height)
              caption.DrawToBitmap(picture, New Drawing.Rectangle(0, 0, caption.Width, caption.Height))
              For x As Integer = 0 To caption.Width - 1
                For y As Integer = 0 To caption.Height - 1
                  If picture.GetPixel(x, y).GetBrightness() < 0.4 Then rightmost = x
                Next
              Next
            End Using
            Assert.True(Session.Shown(caption) AndAlso rightmost >= 0 AndAlso rightmost < caption.Width - 3, "The caption ends at " & rightmost & " of " & caption.Width)
            AssertDelimiterShown(f)
          End Sub)
      End Using
    End Sub

    ''' <summary>
    ''' Modify a format whose goods code and transaction columns were swapped, Preview, Map fields
    ''' (which gives the two rows each other's field): the used fields show the sample values
    ''' (column Field value) and the delimiter shows. The user types another delimiter and clicks
    ''' Modify (Yes: always the same file): the mapped fields and the delimiter are saved and the
    ''' window closes without an error box.
    ''' </summary>
    <Fact>
    Public Sub ModifiesMappedFormatWithoutError()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "lines.csv")
        AddDefinition(s, "LINES CSV", "Line", "Text", "lines.csv", ";", 1, "", "TransactionCodeA,PartnerCountry,GoodsCode,TransportMode,NetMass,SupplementaryUnits,InvoiceValue,OriginCountry")
        Dim closed As Boolean
        s.Run(
          Sub()
            Dim f As Global.IDEP.Views.ImportDefinitionDetails = ModifyAndMap(s)
            Session.WaitFor(Function() False, 1)
            Dim used As Gui.Grid.ListGrid = Session.FindControl(Of Gui.Grid.ListGrid)(f, "grdUsedFields")
            Dim value As Drawing.Rectangle = used.GetCellBounds(0, 3)
            ' The grid's cells end before its scroll bar.
            Dim hit As DataGrid.HitTestInfo = used.HitTest(value.Right - 1, value.Top + 2)
            Assert.True(hit.Type = DataGrid.HitTestType.Cell AndAlso hit.Column = 3 AndAlso value.Right <= used.ClientSize.Width AndAlso InkOnScreen(used.RectangleToScreen(value), 0) > 20, "The sample value " & value.ToString() & " doesn't show in " & used.ClientSize.ToString())
            AssertDelimiterShown(f)
            Session.Type(f, "fldDelimiter", ",")
            s.Answers.Enqueue(DialogResult.Yes)
            MouseClick(f.OkButton)
            closed = f.IsDisposed OrElse Not f.Visible
          End Sub)
        Assert.True(closed, "The window stayed open")
        Assert.Equal("GoodsCode|1 TransactionCodeA|3 TransportMode|4 NetMass|5 SupplementaryUnits|6 InvoiceValue|7 OriginCountry|8",
                     Rows(Session.Sql(Local(s), "SELECT FieldName || '|' || FieldOrder FROM ImportFields WHERE ImportName = 'LINES CSV' ORDER BY FieldOrder;")))
        Assert.Equal(",", Session.Sql(Local(s), "SELECT Delimiter FROM ImportDefinitions WHERE ImportName = 'LINES CSV';"))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>
    ''' The fields a format offers: an import takes the goods code as GoodsCode, a draft format
    ''' the line's columns CN8Code and PsiGoodsCode; a multi-declarant import adds the header keys.
    ''' </summary>
    <Fact>
    Public Sub FormatsOfferTheFieldsOfTheirType()
      Using s As New Session()
        Dim line As String() = Nothing, draft As String() = Nothing, multi As String() = Nothing
        s.Run(
          Sub()
            line = Global.IDEP.Context.OverallContext.ImportPrototype(Global.IDEP.CacheObjects.ImportType.Line).Cast(Of String)().ToArray()
            draft = Global.IDEP.Context.OverallContext.ImportPrototype(Global.IDEP.CacheObjects.ImportType.Draft).Cast(Of String)().ToArray()
            multi = Global.IDEP.Context.OverallContext.ImportPrototype(Global.IDEP.CacheObjects.ImportType.MultiPsi).Cast(Of String)().ToArray()
          End Sub)
        Assert.Equal("GoodsCode", line(0))
        Assert.Contains("PartnerCountry", line)
        Assert.DoesNotContain("CN8Code", line)
        Assert.Contains("CN8Code", draft)
        Assert.Contains("PsiGoodsCode", draft)
        Assert.DoesNotContain("GoodsCode", draft)
        Assert.Equal(New String() {"Declarant", "ReturnFlow", "ReturnPeriod", "GoodsCode"}, multi.Take(4).ToArray())
      End Using
    End Sub

    ' ---- imports of lines ----------------------------------------------------------------------

    ''' <summary>
    ''' Import > Import in current declaration, on the declaration selected in the list: every
    ''' record becomes a line; the bad one (partner country XX) is stored invalid and logged.
    ''' </summary>
    <Fact>
    Public Sub ImportsLinesIntoCurrentDeclaration()
      Using s As New Session()
        AddDeclarants(s, Psi)
        AddHeader(s, Psi)
        Copy(s, "lines.csv")
        AddDefinition(s, "LINES CSV", "Line", "Text", "lines.csv", ";", 1, "", LineFields)
        Dim shown As String = Nothing
        s.Run(
          Sub()
            AnswerImports(s, "LINES CSV")
            s.Menu("ImportInCurrentDeclaration")
            ' The line list the import opened shows the new lines, the last one selected.
            Dim grid As Gui.Grid.ListGrid = CType(s.ListActor(Of Global.IDEP.Actors.LineListActor)().View, ViewX.ListForm).Grid
            shown = grid.DataView.Count & "|" & grid.CurrentRow("LineNumber").ToString()
          End Sub)
        Assert.Equal("3|3", shown)
        Assert.Equal(1, _logs.Count)
        Assert.Equal(3, _logs(0).SummaryLog(0).LineCount)
        Assert.Equal(1, _logs(0).SummaryLog(0).ErrorCount)
        Assert.Equal("XX", _logs(0).DetailsLog(0).ErrorValue)
        Assert.Equal(4, _logs(0).DetailsLog(0).ImportLineNumber)
        Assert.Equal("1|87032110|DE|-1 2|84713000|SE|-1 3|84713000|XX|0", Rows(Session.Sql(PsiFile(s, Psi), "SELECT LineNumber || '|' || CN8Code || '|' || PartnerCountry || '|' || IsValid FROM ReturnLines ORDER BY LineNumber;")))
        Assert.Equal("3|22800", Session.Sql(PsiFile(s, Psi), "SELECT LineCount || '|' || InvoiceTotal FROM ReturnHeaders;"))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>
    ''' Import > Import in current declaration, an Excel format picked among two: the window shows
    ''' the format's sheet beside External name, and the button beside the path is in view.
    ''' </summary>
    <Fact>
    Public Sub ImportWindowShowsSheetOfExcelFormat()
      Using s As New Session()
        AddDeclarants(s, Psi)
        AddHeader(s, Psi)
        Copy(s, "lines.csv", "lines.xls")
        AddDefinition(s, "LINES CSV", "Line", "Text", "lines.csv", ";", 1, "", LineFields)
        AddDefinition(s, "XLS", "Line", "Excel", "lines.xls", "", 1, "Lines", LineFields)
        Dim sheet As String = Nothing, screenColour As Integer, colour As Integer, browse As Boolean
        s.OnDialog(Of Global.IDEP.Views.ImportDetails)(
          Sub(f)
            Session.Type(f, "fldImportName", "XLS")
            Session.WaitFor(Function() False, 1)
            Dim combo As Control = Session.FindControl(Of Control)(Session.FindControl(Of Control)(f, "fldTableName"), "cboField")
            sheet = Field(f, "fldTableName").AnyValue.ToString()
            colour = combo.BackColor.ToArgb()
            ' What the screen shows there, right of the sheet's name.
            Dim place As Drawing.Rectangle = combo.RectangleToScreen(combo.ClientRectangle)
            Using picture As New Drawing.Bitmap(1, 1)
              Using g As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
                g.CopyFromScreen(place.Left + place.Width * 2 \ 3, place.Top + place.Height \ 2, 0, 0, New Drawing.Size(1, 1))
              End Using
              screenColour = picture.GetPixel(0, 0).ToArgb()
            End Using
            browse = Session.Shown(Session.FindControl(Of Control)(f, "btnBrowse"))
            f.Close()
          End Sub)
        s.Run(
          Sub()
            s.Menu("ImportInCurrentDeclaration")
          End Sub)
        Assert.Equal("Lines", sheet)
        Assert.True(colour = screenColour, "The sheet field is not on the screen")
        Assert.True(browse, "The button beside the path can't be seen")
      End Using
    End Sub

    ''' <summary>The same good lines from a fixed-position text file, an Excel sheet and an Access table.</summary>
    <Fact>
    Public Sub ImportsEachKindOfFile()
      Using s As New Session()
        AddDeclarants(s, Psi)
        AddHeader(s, Psi)
        Copy(s, "lines.txt", "lines.xls", "lines.mdb")
        AddDefinition(s, "TXT", "Line", "Text", "lines.txt", "", 0, "", "GoodsCode@1:8,PartnerCountry@9:2,TransactionCodeA@11:1,TransportMode@12:1,NetMass@13:6,SupplementaryUnits@19:6,InvoiceValue@25:8,OriginCountry@33:2")
        AddDefinition(s, "XLS", "Line", "Excel", "lines.xls", "", 1, "Lines", LineFields)
        AddDefinition(s, "MDB", "Line", "Access", "lines.mdb", "", 0, "Lines", LineFields)
        s.Run(
          Sub()
            AnswerImports(s, "TXT", "XLS", "MDB")
            For i As Integer = 1 To 3
              s.Menu("ImportInCurrentDeclaration")
            Next
          End Sub)
        Assert.Equal(New Integer() {2, 2, 2}, _logs.Select(Function(l) l.SummaryLog(0).LineCount).ToArray())
        Assert.Equal("6", Session.Sql(PsiFile(s, Psi), "SELECT COUNT(*) FROM ReturnLines WHERE IsValid <> 0;"))
        Assert.Equal("87032110|1500|1|20000|DE", Session.Sql(PsiFile(s, Psi), "SELECT CN8Code || '|' || NetMass || '|' || SupplementaryUnits || '|' || InvoiceValue || '|' || OriginCountry FROM ReturnLines WHERE LineNumber = 1;"))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>
    ''' The file downloaded over http, then over ftp (the servers .ci/run starts), each format
    ''' picked among two.
    ''' </summary>
    <Fact>
    Public Sub ImportsFileFromServer()
      Using s As New Session()
        AddDeclarants(s, Psi)
        AddHeader(s, Psi)
        AddDefinition(s, "FTP", "Line", "Text", "ftp://127.0.0.1:2122/lines.csv", ";", 1, "", LineFields)
        AddDefinition(s, "HTTP", "Line", "Text", "http://127.0.0.1:8082/lines.csv", ";", 1, "", LineFields)
        s.Run(
          Sub()
            AnswerImports(s, "HTTP", "FTP")
            s.Menu("ImportInCurrentDeclaration")
            s.Menu("ImportInCurrentDeclaration")
          End Sub)
        Assert.Equal(New Integer() {3, 3}, _logs.Select(Function(l) l.SummaryLog(0).LineCount).ToArray())
        Assert.Equal("4", Session.Sql(PsiFile(s, Psi), "SELECT COUNT(*) FROM ReturnLines WHERE IsValid <> 0;"))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>
    ''' In BE a template whose name holds XML reads an XML declaration file: it is first turned
    ''' into tab-separated text (declarant, period, flow, then the line's columns), which the
    ''' format's columns read; the lines land in the current declaration.
    ''' </summary>
    <Fact>
    Public Sub ImportsXmlFileInBelgium()
      Using s As New Session()
        s.Overlay("BE")
        For Each other As String In {"DK", "SE", "PT"}
          Directory.Delete(Path.Combine(s.BaseFolder, other), True)
        Next
        _ms = "BE"
        AddDeclarants(s, "BE0123456789")
        AddHeader(s, "BE0123456789")
        Copy(s, "lines.xml")
        AddDefinition(s, "XML", "Line", "Text", "lines.xml", "T", 1, "", "PartnerCountry@4:0,TransactionCodeA@5:0,GoodsCode@7:0,NetMass@8:0,SupplementaryUnits@9:0,InvoiceValue@10:0,TransportMode@11:0,OriginCountry@13:0")
        Session.Sql(Local(s), "UPDATE ImportDefinitions SET IsTemplate = -1 WHERE ImportName = 'XML';")
        s.Run(
          Sub()
            AnswerImports(s, "XML")
            s.Menu("ImportInCurrentDeclaration")
          End Sub)
        Assert.Equal(2, _logs.Single().SummaryLog(0).LineCount)
        Assert.Equal("1|87032110|DE|1500|-1 2|84713000|SE|20|-1", Rows(Session.Sql(PsiFile(s, "BE0123456789"), "SELECT LineNumber || '|' || CN8Code || '|' || PartnerCountry || '|' || NetMass || '|' || IsValid FROM ReturnLines ORDER BY LineNumber;")))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ''' <summary>Import > Import in new declaration: the new declaration's header, then its lines.</summary>
    <Fact>
    Public Sub ImportsLinesIntoNewDeclaration()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "lines.csv")
        AddDefinition(s, "LINES CSV", "Line", "Text", "lines.csv", ";", 1, "", LineFields)
        s.Run(
          Sub()
            AnswerImports(s, "LINES CSV")
            s.Menu("ImportInNewDeclaration")
            Dim details As Global.IDEP.Views.ReturnDetails = s.Window(Of Global.IDEP.Views.ReturnDetails)()
            Session.Type(details, "fldReturnType", "1")
            Session.Type(details, "fldReturnFlow", "A")
            Session.Type(details, "fldReturnPeriod", "202611")
            details.OkButton.PerformClick()
          End Sub)
        Assert.Equal(1, _logs.Count)
        Assert.Equal("1|A|202611|3", Session.Sql(PsiFile(s, Psi), "SELECT ReturnNumber || '|' || ReturnFlow || '|' || ReturnPeriod || '|' || LineCount FROM ReturnHeaders;"))
      End Using
    End Sub

    ' ---- multi-declarant import ----------------------------------------------------------------

    ''' <summary>
    ''' Import > Multi PSI import: one file makes a declaration per declarant, period and flow; a
    ''' record of an unknown declarant is logged and left out.
    ''' </summary>
    <Fact>
    Public Sub ImportsForSeveralDeclarants()
      Using s As New Session()
        AddDeclarants(s, Psi, Psi2)
        Copy(s, "multi.csv")
        AddDefinition(s, "MULTI", "MultiPsi", "Text", "multi.csv", ";", 1, "", "Declarant,ReturnPeriod,ReturnFlow," & LineFields)
        Session.Sql(Local(s), "UPDATE ImportDefinitions SET ReturnFlowFormat = 'AD' WHERE ImportName = 'MULTI';")
        s.Run(
          Sub()
            AnswerImports(s, "MULTI")
            s.Menu("MultiPsiImport")
          End Sub)
        Assert.Equal(1, _logs.Count)
        ' The refused record is filed and counted under no declaration.
        Dim refused As Global.IDEP.Import.Schemas.ImportLog.DetailsLogRow = _logs(0).DetailsLog.Single()
        Assert.Equal("99999999||0", refused.ErrorValue & "|" & refused.Declarant & "|" & refused.ReturnNumber)
        Assert.Equal("0 0 0", String.Join(" ", _logs(0).SummaryLog.Select(Function(r) r.ErrorCount)))
        Assert.Equal("202610|D|1 202611|A|2", Rows(Session.Sql(PsiFile(s, Psi), "SELECT ReturnPeriod || '|' || ReturnFlow || '|' || LineCount FROM ReturnHeaders ORDER BY ReturnPeriod;")))
        Assert.Equal("202611|A|1", Session.Sql(PsiFile(s, Psi2), "SELECT ReturnPeriod || '|' || ReturnFlow || '|' || LineCount FROM ReturnHeaders;"))
        Assert.Equal("3", Session.Sql(PsiFile(s, Psi), "SELECT COUNT(*) FROM ReturnLines;"))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ' ---- master data imports -------------------------------------------------------------------

    ''' <summary>
    ''' Import > Import PSI goods codes, exchange rates and partner VATs, each into its list; the
    ''' rate that is no number is logged.
    ''' </summary>
    <Fact>
    Public Sub ImportsMasterData()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Copy(s, "goodscodes.csv", "rates.csv", "partners.csv")
        AddDefinition(s, "CODES", "PsiGoodsCode", "Text", "goodscodes.csv", ";", 1, "", "PsiGoodsCode,CN8Code,GoodsDescription")
        AddDefinition(s, "RATES", "ExchangeRate", "Text", "rates.csv", ";", 1, "", "CurrencyCode,ExchangeRate,Description")
        AddDefinition(s, "PARTNERS", "TradePartner", "Text", "partners.csv", ";", 1, "", "PartnerVat,PartnerName")
        s.Run(
          Sub()
            AnswerImports(s, "CODES", "RATES", "PARTNERS")
            s.Menu("ImportPSIGoodsCodes")
            s.Menu("ImportExchangeRates")
            s.Menu("ImportPartnerVats")
          End Sub)
        Assert.Equal(3, _logs.Count)
        Assert.Equal("HORSE|01012100 LAPTOP|84713000", Rows(Session.Sql(PsiFile(s, Psi), "SELECT PsiGoodsCode || '|' || CN8Code FROM PsiGoodsCodes ORDER BY PsiGoodsCode;")))
        Assert.Equal("SEK|0.65 USD|6.9", Rows(Session.Sql(Local(s), "SELECT CurrencyCode || '|' || ExchangeRate FROM ExchangeRates WHERE CurrencyCode IN ('USD', 'SEK') ORDER BY CurrencyCode;")))
        Assert.Equal("abc", _logs(1).DetailsLog.Single().ErrorValue)
        Assert.Equal("DE123456789 SE123456789001", Rows(Session.Sql(PsiFile(s, Psi), "SELECT PartnerVat FROM PsiPartners WHERE PartnerVat LIKE 'DE%' OR PartnerVat LIKE 'SE%' ORDER BY PartnerVat;")))
        Assert.Equal("", Errors(s))
      End Using
    End Sub

    ' ---- import log ----------------------------------------------------------------------------

    ''' <summary>Import > Import log shows the last import's log (DK/log/ImportLog.xml); Print prints it.</summary>
    <Fact>
    Public Sub ShowsAndPrintsLastImportLog()
      Using s As New Session()
        AddDeclarants(s, Psi)
        Directory.CreateDirectory(Path.Combine(s.BaseFolder, "DK", "log"))
        File.Copy(DataFile("ImportLog.xml"), Path.Combine(s.BaseFolder, "DK", "log", "ImportLog.xml"))
        Dim previews As New List(Of String)
        s.OnDialog(Of Printing.PreviewDialog)(Sub(p)
                                                previews.Add(p.Text)
                                                p.DialogResult = DialogResult.Cancel
                                              End Sub)
        Dim shown As String = Nothing
        s.Run(
          Sub()
            s.Menu("ImportLog")
            Dim view As Global.IDEP.Views.ImportLogView = s.Window(Of Global.IDEP.Views.ImportLogView)()
            shown = Session.FindControl(Of EntryControls.LabelEntry)(view, "lblImportName").TextValue
            Click(view, "btnPrint")
          End Sub)
        Assert.Contains("LINES CSV", shown)
        Assert.Equal(1, previews.Count)
        Assert.Equal("", Errors(s))
      End Using
    End Sub

  End Class

End Namespace
