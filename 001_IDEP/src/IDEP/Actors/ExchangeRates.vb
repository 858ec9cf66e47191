' Provides two actors for currency exchange rates: a list actor that shows the ExchangeRates table
' on the overall context connection, and a detail actor that wraps one ExchangeRateRecord. The
' list's ShowDetails creates the detail actor with the PSI context captured when the list was
' built, spawns it for the selected row and opens the details form. If a form is already open
' under the same computed id, it is reused instead. Saving from the list refreshes the overall
' context caches afterwards. Import goes through the shared import manager, and export goes
' through the grid export utility.
Imports Actor = ActorX.ActorBase
Imports ActorList = ActorX.ListActor
Imports GridSelection = Gui.Grid.Selection
Imports FieldSets = IDEP.FieldSets

Namespace IDEP.Actors
Public Class ExchangeRateActor
    Inherits Actor
    Public Const IdBase As String = "ExchangeRate"
    ''' <summary>
    ''' Typed view of Subject. The cast holds because the constructor stores an ExchangeRateRecord
    ''' there.
    ''' </summary>
    Public ReadOnly Property FieldSet() As FieldSets.ExchangeRateRecord
        Get
            Return CType(Subject, FieldSets.ExchangeRateRecord)
        End Get
    End Property

    Public Sub New(ByVal psiContext As Context.PsiContext)
        MyBase.New(IdBase)
        subject = New FieldSets.ExchangeRateRecord(psiContext)
        IconImage = MenuHandling.ImageIndex.ExchangeRates
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Free unmanaged resources
            If disposing Then
                ' The subject record is disposed and cleared only on explicit disposal; the base
                ' dispose runs in every case through Finally.
                subject.Dispose()
                subject = Nothing
            End If
        Finally
            ' Call on Base Class
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Protected Overrides Sub OnInitialise()
    End Sub

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Initial
                ' The window title is the default text followed by the value of the prompt field
                ' in the current row.
                View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    "{0} {1}", View.DefaultText, Rows.Utility.GetString(DataRow, PromptFieldName))
        End Select
    End Sub
End Class

Public Class ExchangeRateListActor
    Inherits ActorList
    Private Const _TABLENAME As String = "ExchangeRates"
    Private Const _ORDERFIELD As String = "CurrencyCode"

    Public Const IdBase As String = _TABLENAME

    Public Sub New(ByVal editable As Boolean)
        MyBase.New(_TABLENAME, Actor.Local, editable)
        PromptFieldName = _ORDERFIELD
        IconImage = MenuHandling.ImageIndex.ExchangeRates
    End Sub

    Protected Overrides Function ConfigureDataSource() As String
        Me.Connection = IDEP.Context.OverallContext.Connection
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, _
            "SELECT * FROM {0} ORDER BY {1}", _TABLENAME, _ORDERFIELD)
    End Function

    ''' <summary>
    ''' Grid formatter for the Timestamp column, which converts the stored integer to a date. Null,
    ''' DBNull and a conversion yielding Date.MinValue all show an empty cell.
    ''' </summary>
    Private Function FormatChangeDate(ByVal value As Object) As String
        If value Is Nothing OrElse value Is Convert.DBNull Then Return Nothing
        Dim result As Date = Jalvedor.Alternative.IntegerToDateTime(CInt(value))
        If result = Date.MinValue Then Return Nothing
        Return result.ToString("dd/MM/yyyy HH:mm", Culture.Settings.LocalCulture)
    End Function

    Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
        Dim result As New Gui.Grid.ColumnStyles(_TABLENAME)
        ' Pipe-delimited names of the columns to centre.
        result.CenterColumns = "|CurrencyCode|Timestamp|"
        result.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
        ' Rates show thousands separators and up to six decimals; for example, 1234.5 shows as
        ' 1,234.5.
        result.Add("ExchangeRate", Gui.Grid.ColumnType.Text, "#,##0.######")
        ' Description is produced by the currency lookup formatter rather than shown raw.
        result.AddL("Description", AddressOf Formatters.LookupCurrency)
        result.AddL("Timestamp", AddressOf FormatChangeDate)
        result.Add("IsValid", Gui.Grid.ColumnType.YesNo)
        result.Column("Timestamp").HeaderText = Localisation.ResourceManager.GetCaption("ChangeDate", Name)
        ' Red colouring is added only when the user preferences enable colouring.
        Dim prefs As New Settings.Preferences()
        If prefs.UseColoring Then
            result.ColorCondition(0, False, System.Drawing.Color.Red)
        End If
        Return result
    End Function

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Initial
                View.Text = Localisation.ResourceManager.GetCaption(Name, "Title")
        End Select
    End Sub

    Protected Overrides Sub OnInitialise()
        With Menu
            ' Add, Modify, Import, Export and Delete exist only when editing is allowed. Consult,
            ' Print and Refresh are always present.
            If EditAllowed Then _
                .Add("Add", New MenuHandling.EventHandler(AddressOf Add), MenuHandling.ImageIndex.Add)
            If EditAllowed Then _
                .Add("Modify", New MenuHandling.EventHandler(AddressOf Edit), MenuHandling.ImageIndex.Modify)
            .Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)
            If EditAllowed Then
                .Separator()
                .Add("Import", New MenuHandling.EventHandler(AddressOf DoImport), _
                    MenuHandling.ImageIndex.Import, Shortcut.F9)
                .Add("Export", New MenuHandling.EventHandler(AddressOf DoExport), _
                     MenuHandling.ImageIndex.Export)
            End If
            If EditAllowed Then
                .Separator()
                .Add("Delete", New MenuHandling.EventHandler(AddressOf DeleteFromList), MenuHandling.ImageIndex.Delete)
            End If
            .Separator()
            .Add("Print", New MenuHandling.EventHandler(AddressOf PrintList), MenuHandling.ImageIndex.Print, Shortcut.F2)
            .Add("Refresh", New MenuHandling.EventHandler(AddressOf RefreshList), MenuHandling.ImageIndex.Refresh, Shortcut.F12)
        End With
    End Sub

    ''' <summary>
    ''' Add mode needs no selection. Other modes require one selected row, whose fields feed the
    ''' instance id so each record gets its own window.
    ''' </summary>
    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
        Dim grid As GridSelection = Nothing
        Dim translate As String = Nothing
        If Not showMode = ActorX.Mode.Add Then
            grid = Me(Gui.Grid.SelectionKind.SingleRow)
            If grid Is Nothing Then Return False
            translate = Rows.Utility.GetFields(grid.Row, 1, 0)
        End If
        Dim instanceId As String = ComputeId(showMode, ExchangeRateActor.IdBase, translate)
        ' An open form with the same id counts as success, so no second window opens.
        If ViewX.Manager.FormExists(instanceId) Then Return True
        Dim detailActor As New ExchangeRateActor(_psiContext)
        If Not SpawnActor(detailActor, showMode, instanceId, grid) Then
            ' If spawning fails, the new actor is disposed here, since nothing else holds it.
            detailActor.Dispose() : detailActor = Nothing : Return False
        End If
        Dim form As New Views.ExchangeRateDetails(detailActor, Me)
        form.Show()
        Return True
    End Function

    ''' <summary>
    ''' Passes a fresh record as the template for the exchange-rate import into this list. It always
    ''' returns True.
    ''' </summary>
    Public Function DoImport(ByVal sender As Object) As Boolean
        Dim factor As New FieldSets.ExchangeRateRecord(_psiContext)
        Import.Manager.ListActorImport(Me, CacheObjects.ImportType.ExchangeRate, factor)
        Return True
    End Function

    Private Function DoExport(ByVal sender As Object) As Boolean
        ' Exports the rows currently in the grid under the table name.
        Return (Output.Utility.ExportGrid(ListView.Grid, _TABLENAME))
    End Function

    ''' <summary>
    ''' Captured from the current PSI context when the list actor is created, and handed to each
    ''' detail actor.
    ''' </summary>
    Private _psiContext As Context.PsiContext = Context.PsiContext.Current
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _psiContext = Nothing
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Caches are refreshed after the base save regardless of its outcome, and the base result is
    ''' returned unchanged.
    ''' </summary>
    Public Overrides Function Save() As Boolean
        Dim superResult As Boolean = MyBase.Save()
        Context.OverallContext.RefreshCaches()
        Return superResult
    End Function
End Class
End Namespace
