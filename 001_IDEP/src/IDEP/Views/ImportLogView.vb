' Shows the result of an import in a dialog. Header labels come from the log's Information rows. A
' Summary grid and a Details grid get columns that depend on the import type, and a Print button
' renders the same data through temporary XML files. Setup happens in two stages: the constructor
' stores the log and type, then the Load handler builds the column styles and sizes the window
' from the grids' auto-sized widths. When Discardable is set, closing without OK asks for
' confirmation and raises CancelUpdate, while OnOkClick clears both flags.
Option Explicit On

Imports DB=Database
Imports IDEP.Import.Schemas
Imports IDEP.CacheObjects

Namespace IDEP.Views
    Public Class ImportLogView

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
        End Sub

#Region " Method Data "
        Private _logData As ImportLog
        Private _summaryCols As Gui.Grid.ColumnStyles
        Private _detailsCols As Gui.Grid.ColumnStyles
        Private _importType As ImportType
        Private _discardable As Boolean
        Private _cancelUpdate As Boolean
        ''' <summary>
        ''' Must be set after the constructor, which forces ConsultOnly to True; assigning True here
        ''' flips ConsultOnly back to False, and Load then relabels a button as a discard action.
        ''' </summary>
        Public Property Discardable() As Boolean
            Get
                Return _discardable
            End Get
            Set(ByVal Value As Boolean)
                _discardable = Value
                ConsultOnly = Not _discardable
            End Set
        End Property
#End Region

#Region " Constructors & Destructors "
        ''' <summary>
        ''' Stores the log and import type for Load and printing; ConsultOnly starts True, so the
        ''' view stays consult-only unless Discardable is set afterwards.
        ''' </summary>
        Public Sub New(ByVal logData As ImportLog, ByVal importType As ImportType)
            Me.New()
            AssignContextName("ImportLog")
            _logData = logData
            _importType = importType
            Me.ConsultOnly = True
            Me.SetIcon(MenuHandling.ImageIndex.AnyList)
            SetImage()
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' True only after the user confirmed discarding while closing a discardable view;
        ''' OnOkClick resets it to False.
        ''' </summary>
        Public ReadOnly Property CancelUpdate() As Boolean
            Get
                Return _cancelUpdate
            End Get
        End Property
#End Region

#Region " Methods "

#Region " Load "
        Private Sub ImportLogView_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load
            ' Builds a three-section numeric format: positive and negative values print as the
            ' quoted workstation text followed by six zero-padded digits, and zero prints as an
            ' empty string. With a workstation value of "W1", both 42 and -42 give "W1000042" and
            ' 0 gives "".
            Dim RetNumberFormat As String = "'$'000000;'$'000000;""""".Replace("$", Context.OverallContext.Workstation)
            Gui.LayoutManager.AlignCaptions(GroupTop)

            If _discardable Then
                ' The button is picked by its position in GroupButtons, so reordering those
                ' controls changes which one is relabelled.
                GroupButtons.Controls(4).Text = Localisation.ResourceManager.GetCaptionUI("DiscardImport")
                SetToolTip(GroupButtons.Controls(4), Localisation.ResourceManager.GetToolTip("DiscardImport"))
            End If

            Dim tblInf As ImportLog.InformationDataTable = _logData.Information
            Dim hAlign As HorizontalAlignment
            Dim fixedWidth, summaryWidth, detailsWidth As Integer
            ' Each FindByInfoName result is dereferenced directly, so the log needs ImportType,
            ' StartImport, EndImport, ImportName and PathName rows; only Table is optional, as the
            ' check below shows.
            lblImportType.TextValue = Localisation.ResourceManager.GetCaption(tblInf.FindByInfoName("ImportType").Description, "ImportType") _
                & " (" & tblInf.FindByInfoName("StartImport").Description & " - " & tblInf.FindByInfoName("EndImport").Description & ")"
            lblImportName.TextValue = Formatters.LookupImportName(tblInf.FindByInfoName("ImportName").Description)
            lblPathName.TextValue = tblInf.FindByInfoName("PathName").Description
            Dim tblRow As ImportLog.InformationRow = tblInf.FindByInfoName("Table")
            If tblRow IsNot Nothing Then
                lblPathName.TextValue &= " - " & tblRow.Description
            End If
            tblInf = Nothing

            ' Initialize the column styles of the Summary grid
            _summaryCols = New Gui.Grid.ColumnStyles("SummaryLog")
            ' CenterColumns is a pipe-delimited list; the text appended below continues after the
            ' trailing pipe, giving "|ReturnPeriod|ReturnFlow|Declarant|...|".
            _summaryCols.CenterColumns = "|ReturnPeriod|ReturnFlow|"
            ' Count columns stay right-aligned unless the LU member state and the shared Centering
            ' flag both hold.
            hAlign = HorizontalAlignment.Right
            If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                _summaryCols.CenterColumns &= "Declarant|ReturnNumber|LineCount|ErrorCount|"
                If Gui.Grid.ColumnStyles.Centering Then hAlign = HorizontalAlignment.Center
            End If

            With _summaryCols
                ' Return-level columns exist only for Line, Ets and MultiPsi imports; other types
                ' show just the two counts.
                If _importType = ImportType.Line OrElse _
                _importType = ImportType.Ets OrElse _
                _importType = ImportType.MultiPsi Then
                    .Add("Declarant", Gui.Grid.ColumnType.Text)
                    .Add("ReturnNumber", Gui.Grid.ColumnType.Text, RetNumberFormat)
                    .Add("ReturnPeriod", Gui.Grid.ColumnType.Text)
                    .AddL("ReturnFlow", AddressOf FormatReturnFlow)
                    .Column("ReturnNumber").HeaderText = Localisation.ResourceManager.GetCaption("RetNumber", ContextName)
                End If

                ' The empty third section makes a zero count show as a blank cell, while other
                ' values print as plain integers.
                .Add("LineCount", Gui.Grid.ColumnType.Text, "0;0;""""")
                .Column("LineCount").Alignment = hAlign
                .Add("ErrorCount", Gui.Grid.ColumnType.Text)
                .Column("ErrorCount").HeaderText = Localisation.ResourceManager.GetCaption("ErroneousLines", ContextName)
                .Column("ErrorCount").Alignment = hAlign
            End With

            ' Assign the column styles to the Summary grid objects
            grdSummary.UseColumnStyles(_summaryCols)
            grdSummary.DataSource = _logData.SummaryLog.DefaultView
            ' The auto-sized width is kept to size the form once the Details grid is set up.
            summaryWidth = grdSummary.AutoSizeColumns()

            ' Initialize the column styles of the Details grid
            _detailsCols = New Gui.Grid.ColumnStyles("DetailsLog")
            If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                _detailsCols.CenterColumns = "|Declarant|ReturnNumber|LineNumber|ImportLineNumber|"
            End If
            ' Stays 0 except for a discardable ExchangeRate import, where 190 is added to the
            ' summary width below.
            fixedWidth = 0
            With _detailsCols
                ' Declarant and ReturnNumber appear on each detail row only for MultiPsi imports.
                If _importType = ImportType.MultiPsi Then
                    .Add("Declarant", Gui.Grid.ColumnType.Text)
                    .Add("ReturnNumber", Gui.Grid.ColumnType.Text, RetNumberFormat)
                    .Column("ReturnNumber").HeaderText = Localisation.ResourceManager.GetCaption("RetNumber", ContextName)
                End If

                If _importType = ImportType.Line OrElse _
                _importType = ImportType.Ets OrElse _
                _importType = ImportType.MultiPsi Then
                    .Add("LineNumber", Gui.Grid.ColumnType.Text, "0;0;""""")
                    .Column("LineNumber").HeaderText = Localisation.ResourceManager.GetCaption("RetLineNr", ContextName)
                    .Column("LineNumber").Alignment = hAlign
                Else
                    If _discardable AndAlso _importType = ImportType.ExchangeRate Then
                        fixedWidth = 190
                    End If
                End If

                .Add("ImportLineNumber", Gui.Grid.ColumnType.Text, "0;0;""""")
                .Column("ImportLineNumber").Alignment = hAlign
                .AddL("ErrorField", AddressOf Formatters.LookupFieldName)
                .Add("ErrorValue", Gui.Grid.ColumnType.Text)
                .Column("ImportLineNumber").HeaderText = Localisation.ResourceManager.GetCaption("ImpLineNr", ContextName)
            End With

            ' Assign the column styles to the Details grid objects
            grdDetails.UseColumnStyles(_detailsCols)
            grdDetails.DataSource = _logData.DetailsLog.DefaultView
            ' The width budget is the summary columns plus the row header plus three scroll-bar
            ' widths plus fixedWidth, capped at 760. For example, 500 + 40 + 3*17 + 190 = 781
            ' becomes 760. The form then takes the widest of this, the details width and the type
            ' label, plus 60.
            summaryWidth += grdSummary.RowHeaderWidth + SystemInformation.VerticalScrollBarWidth * 3
            summaryWidth += fixedWidth
            summaryWidth = Math.Min(summaryWidth, 760)
            detailsWidth = grdDetails.AutoSizeColumns()
            Me.Width = Math.Max(Math.Max(summaryWidth, detailsWidth), lblImportType.Width) + 60
            ' Leaves room for the header row plus up to five data rows: with 2 summary rows the
            ' height is 3 row heights, with 12 rows it stops at 6 and the grid scrolls. The
            ' horizontal scroll bar and 4 more are added.
            grdSummary.Height = grdSummary.RowHeight * (Math.Min(_logData.SummaryLog.Rows.Count, 5) + 1) + _
            SystemInformation.HorizontalScrollBarHeight + 4

            ' Add the image to the Print button
            btnPrint.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
            ' Remove any unused white space after the contents
            ShrinkToFit(True)

        End Sub
#End Region

#Region " Terminating "
        ''' <summary>
        ''' For a discardable log, closing asks for confirmation. Declining sets e.Cancel and skips
        ''' the base handler so the form stays open; accepting marks CancelUpdate before the normal
        ''' close.
        ''' </summary>
        Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
            If _discardable Then
                If Not Localisation.Message.Confirm("ConfirmDiscardImport") Then
                    e.Cancel = True
                Else
                    _cancelUpdate = True
                    MyBase.OnClosing(e)
                End If
            Else
                MyBase.OnClosing(e)
            End If
        End Sub

        ''' <summary>
        ''' Clears both flags so a later OnClosing takes the plain branch without confirmation and
        ''' CancelUpdate reports False.
        ''' </summary>
        Protected Overrides Sub OnOkClick()
            _cancelUpdate = False
            _discardable = False
        End Sub

#End Region

#Region " Layout "

        Private Sub ImportLogView_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) _
        Handles MyBase.Layout
            Gui.LayoutManager.Position(btnPrint, GroupButtons, Gui.LayoutManager.AttachPosition.Left)
            ' The labels stretch to the group width minus lblImportName's left offset and a margin
            ' on each side, so all three share one width and line up.
            Dim MaxWidth As Integer = 2 * Gui.LayoutManager.VerticalMargin(GroupTop) + lblImportName.Left
            lblImportName.Width = GroupTop.Width - MaxWidth
            lblImportType.Width = lblImportName.Width
            lblPathName.Width = lblImportName.Width
        End Sub

        ''' <summary>
        ''' Maps the stored flow names to the display text for codes "A" and "D". Any other value,
        ''' including Nothing, yields an empty string, because Equals is called on the literal
        ''' rather than on the value.
        ''' </summary>
        Private Function FormatReturnFlow(ByVal value As Object) As String
            If "Arrival".Equals(value) Then
                Return Context.OverallContext.LookupReturnFlow("A")
            ElseIf "Dispatch".Equals(value) Then
                Return Context.OverallContext.LookupReturnFlow("D")
            Else
                Return String.Empty
            End If
        End Function
#End Region

#Region " Print "
        Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles btnPrint.Click
            ' Declared outside the loop so Finally can close a file left open by an exception;
            ' each pass sets it back to Nothing once closed.
            Dim xmlSaver As DB.XmlSaver = Nothing
            Const SumDecl As Integer = 0
            Const SumErrF As Integer = 1
            Const SumErrV As Integer = 2
            Const LDecl As String = "NotDeclarantRelated"
            Dim fldList As New ArrayList()
            Dim maxLen() As Integer = {0, 0, 0}
            Dim remEmpty As Integer
            Dim fileName As String
            ' The larger of the caption length for LDecl and the PsiVatFormat length, used as the
            ' Declarant column width in the pass-1 report.
            Dim leftWidth As Integer = Math.Max(Localisation.ResourceManager.GetCaption(LDecl).Length, Context.OverallContext.PsiVatFormat.Length)

            Try
                ' MultiPsi runs the loop twice: pass 1 prints one line per summary row, then pass
                ' 0 prints the error details. Every other type runs pass 0 only.
                If _importType = ImportType.MultiPsi Then
                    remEmpty = 1
                End If

                For pass As Integer = remEmpty To 0 Step -1
                    ' Each pass writes a new temporary XML file with a one-record Summary table
                    ' for the report header and a Details table for the body lines.
                    fileName = FileSystem.Utility.GetTempFileName("xml")
                    xmlSaver = New DB.XmlSaver(fileName, "ImportLogRoot", "Details")
                    xmlSaver.OpenTable("Summary")
                    xmlSaver.StartRecord()
                    Dim sumRow As ImportLog.SummaryLogRow
                    With _logData
                        ' fldList records, in order, which Summary fields were written; XmlPrinter
                        ' receives it to lay out the header.
                        For Each infRow As ImportLog.InformationRow In .Information.Rows
                            fldList.Add(infRow.InfoName)
                            If infRow.InfoName = "ImportType" Then
                                xmlSaver.WriteValue(infRow.InfoName, Localisation.ResourceManager.GetCaption(infRow.Description, "ImportType"))
                            ElseIf infRow.InfoName = "ImportName" Then
                                xmlSaver.WriteValue(infRow.InfoName, Formatters.LookupImportName(infRow.Description))
                            Else
                                xmlSaver.WriteValue(infRow.InfoName, infRow.Description)
                            End If
                        Next

                        ' For non-MultiPsi imports the header also carries the figures of the
                        ' first summary row; MultiPsi shows those figures as Details lines in pass
                        ' 1 instead.
                        If pass = 0 AndAlso _importType <> ImportType.MultiPsi Then
                            sumRow = .SummaryLog(0)

                            If _importType = ImportType.Line OrElse _
                            _importType = ImportType.Ets Then
                                fldList.Add("Declarant")
                                fldList.Add("RetNumber")
                                fldList.Add("ReturnFlow")
                                xmlSaver.WriteValue("Declarant", Formatters.FormatPsi(sumRow.Declarant))
                                xmlSaver.WriteValue("RetNumber", Formatters.FormatReturnNumber(sumRow.ReturnNumber))
                                xmlSaver.WriteValue("ReturnFlow", FormatReturnFlow(sumRow.ReturnFlow))
                                xmlSaver.WriteValue("LineCount", sumRow.LineCount)
                                xmlSaver.WriteValue("ErroneousLines", sumRow.ErrorCount)
                            Else
                                xmlSaver.WriteValue("LineCount", sumRow.LineCount)
                                xmlSaver.WriteValue("ErroneousLines", sumRow.ErrorCount)
                            End If

                            fldList.Add("LineCount")
                            fldList.Add("ErroneousLines")
                        End If
                    End With
                    xmlSaver.EndRecord()
                    xmlSaver.OpenTable("Details")
                    If pass = 1 Then
                        With _logData
                            For Each row As ImportLog.SummaryLogRow In .SummaryLog
                                xmlSaver.StartRecord()
                                xmlSaver.WriteValue("Declarant", row.Declarant)
                                ' Zero return numbers and empty periods or flows are left out of
                                ' the record rather than written as blank values.
                                If row.ReturnNumber <> 0 Then
                                    xmlSaver.WriteValue("RetNumber", Formatters.FormatReturnNumber(row.ReturnNumber))
                                End If
                                If row.ReturnPeriod.Length <> 0 Then
                                    xmlSaver.WriteValue("ReturnPeriod", row.ReturnPeriod)
                                End If
                                If row.ReturnFlow.Length <> 0 Then
                                    xmlSaver.WriteValue("ReturnFlow", FormatReturnFlow(row.ReturnFlow))
                                End If
                                xmlSaver.WriteValue("LineCount", row.LineCount)
                                xmlSaver.WriteValue("ErroneousLines", row.ErrorCount)
                                xmlSaver.EndRecord()
                            Next
                        End With
                    Else
                        With _logData
                            For Each row As ImportLog.DetailsLogRow In .DetailsLog.Rows
                                xmlSaver.StartRecord()
                                xmlSaver.WriteValue("Declarant", row.Declarant)
                                ' The longest Declarant, field name and error value are tracked so
                                ' the pass-0 printer columns fit the widest entry.
                                If row.Declarant IsNot Nothing Then
                                    maxLen(SumDecl) = Math.Max(maxLen(SumDecl), row.Declarant.Length)
                                End If
                                Dim fld As String = Formatters.LookupFieldName(row.ErrorField)
                                xmlSaver.WriteValue("ErrorField", fld)
                                If fld IsNot Nothing Then maxLen(SumErrF) = Math.Max(maxLen(SumErrF), fld.Length)
                                xmlSaver.WriteValue("ErrorValue", row.ErrorValue)
                                If row.ErrorValue IsNot Nothing Then
                                    maxLen(SumErrV) = Math.Max(maxLen(SumErrV), row.ErrorValue.Length)
                                End If
                                xmlSaver.WriteValue("RetNumber", Formatters.FormatReturnNumber(row.ReturnNumber))
                                xmlSaver.WriteValue("ImpLineNr", row.ImportLineNumber)
                                xmlSaver.WriteValue("RetLineNr", row.LineNumber)
                                xmlSaver.EndRecord()
                            Next
                        End With
                    End If
                    xmlSaver.Close()
                    ' XmlPrinter gets the record count of the file just closed; the data fields
                    ' added below choose which Details columns print and how wide they are.
                    With New Printing.XmlPrinter(ContextName, "Summary", "Details", fldList, xmlSaver.RecordCount, Me)
                        If pass = 0 Then
                            If _importType = ImportType.MultiPsi Then
                                .AddDataField("Declarant", maxLen(SumDecl))
                                .AddDataField("RetNumber", 8, True)
                            End If
                            If _importType = ImportType.Line OrElse _
                            _importType = ImportType.Ets OrElse _
                            _importType = ImportType.MultiPsi Then
                                .AddDataField("RetLineNr", 6, True)
                            End If
                            .AddDataField("ImpLineNr", 6, True)
                            .AddDataField("ErrorField", maxLen(SumErrF))
                            .AddDataField("ErrorValue", maxLen(SumErrV))
                        Else
                            .AddDataField("Declarant", leftWidth)
                            .AddDataField("RetNumber", 8, True)
                            .AddDataField("ReturnFlow", 1)
                            .AddDataField("ReturnPeriod", 6, Printing.Positioning.Middle)
                            .AddDataField("LineCount", 6, True)
                            .AddDataField("ErroneousLines", 6, True)
                        End If
                        .Print(Me.Text, fileName)
                    End With
                    ' Cleared between passes so the second report's header lists only its own
                    ' fields; resetting xmlSaver tells Finally nothing is left open.
                    fldList.Clear()
                    xmlSaver = Nothing
                Next
            Catch ex As Exception
                ' Every exception is reported; only those judged critical propagate, wrapped in
                ' AppException, while others just end the printing.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            Finally
                If xmlSaver IsNot Nothing Then
                    xmlSaver.Close()
                    xmlSaver = Nothing
                End If
            End Try
        End Sub
#End Region

#End Region

    End Class
End Namespace
