Imports System.Globalization
Imports ViewX
Imports MenuHandling
Imports IDEP.Context
Imports Localisation
Imports IDEP.Types
Imports IDEP.Types.TypeConverter
Imports IDEP.Types.DataLayer
Imports IDEP.Types.Path
Imports IDEP.Types.Time
Imports IDEP.Types.Money
Imports IDEP.Types.Weight
Imports IDEP.Types.Quantity
Imports IDEP.FieldSets
Imports IDEP.Formatters
Imports ActorX

Namespace IDEP.Actors

#Region "LineModelActor"

    ''' <summary>
    ''' Actor that handles line model details. 
    ''' It uses predefined EDI records.
    ''' </summary>
    Public Class LineModelActor : Inherits ActorBase
#Region "Private Declarations"

        Public Const IdBase As String = "LineModel"

        Private myRecord As LineModelRecord
        Private _psiContext As PsiContext
#End Region

#Region "Constructor"

        Public Sub New(ByVal psiContext As PsiContext)
            MyBase.New(IdBase)
            _psiContext = psiContext
            ' This lets Save keep an invalid model after the user confirms it.
            AllowSaveInvalid = True
            IconImage = ImageIndex.LineModels
        End Sub
#End Region

#Region "IDisposable implementation"
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                ' The record is also held as Subject, so it is disposed here once through this
                ' field. The base Dispose runs in Finally, so it still runs if disposing the
                ' record throws.
                If disposing Then
                    ' Free other state (managed objects).
                    If myRecord IsNot Nothing Then
                        myRecord.Dispose()
                        myRecord = Nothing
                    End If
                    _psiContext = Nothing
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property FieldSet As LineModelRecord
            Get
                Return DirectCast(Subject, LineModelRecord)
            End Get
        End Property

#End Region

#Region "Overrides"

        Protected Overrides Sub OnLoadDataRow()
            Dim row As System.Data.DataRow = DataRow
            Dim id As ReturnFlow
            If Me.Mode <> Mode.Add Then
                id = ToFlow(row(1))
            End If
            ' In Add mode id keeps its default value, so the record starts as a new, empty model.
            ' Otherwise the return flow comes from column 1 of the selected row.
            myRecord = New LineModelRecord(_psiContext, id)
            Subject = myRecord
        End Sub

        ''' <summary>
        ''' Initialize control actions (menu items and toolbar buttons).
        ''' </summary>
        Protected Overrides Sub OnInitialise()
            ' Clear is not offered when the form only shows a model, because it would change the
            ' fields.
            If Mode <> Mode.Consult Then
                ' Add line model clear menu item and toolbar button.
                Menu.Add("Clear", AddressOf Me.ClearFields, ImageIndex.Clear, Shortcut.F8)
            End If
        End Sub

        ''' <summary>
        ''' Handles clear fields actions.
        ''' </summary>
        Private Function ClearFields(ByVal sender As Object) As Boolean
            ' Clear the fields for "send" and "receive" directions. 
            myRecord.LineRecord.ClearFields()
            Return True
        End Function

        ''' <summary>
        ''' Handles Update requests from the parent.
        ''' </summary>
        Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
            If state = UpdateState.InitialUpdate Then
                ' The window title is the default caption followed by the value in column 2 of the
                ' row.
                View.Text = String.Format(CultureInfo.InvariantCulture, "{0} {1}", View.DefaultText, Rows.Utility.GetString(DataRow, 2))
            End If
        End Sub

        ''' <summary>
        ''' Handle save requests from the parent.
        ''' </summary>
        Public Overrides Function Save() As Boolean
            ' A line model may be saved while invalid because the constructor sets
            ' AllowSaveInvalid. The user is asked to confirm and is shown the caption of the first
            ' field in error. Declining returns focus to the form and cancels the save.
            If Not myRecord.LineRecord.IsValid Then
                Dim fieldName As String = myRecord.LineRecord.FieldInError
                If Not Message.Confirm("InvalidForm", View.Text, _
                                       New String() {ResourceManager.GetCaptionUI("LimSaveAsError", Name), _
                                       "@Cancel"}, _
                                       ResourceManager.GetCaption(fieldName, Name)) Then
                    DirectCast(View, Views.LineDetails).SetFocus()
                    Return False
                End If
            End If

            ' Edits made in the line record are not seen by the model record on their own. The
            ' change flag is copied up so that the base Save finds something to write.
            If myRecord.LineRecord.HasChanges Then
                myRecord.HasChanges = True
            End If
            Return MyBase.Save()
        End Function

#End Region

    End Class
#End Region

#Region "LineModelListActor"

    ''' <summary>
    ''' Actor that handles lists of line models. It lists predefined EDI lines.</summary>
    Public Class LineModelListActor : Inherits ListActor
#Region "Private Declarations"
        ' The database table to use for the selection.
        Private Const _TABLENAME As String = "LineModels"
        ' The column to select the sort order on.

        Private Const _ORDERFIELD As String = "ModelName"

        Public Const IdBase As String = "LineModels"

        ' A reference to a PsiContext object.
        Private _psiContext As PsiContext

#End Region

#Region "Constructor and Dispose"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal editable As Boolean)
            MyBase.New(_TABLENAME, "Psi", editable)
            _psiContext = PsiContext.Current
            PromptFieldName = _ORDERFIELD
            IconImage = ImageIndex.LineModels
        End Sub

        ''' <summary>
        ''' Constructor using the given context.
        ''' </summary>
        ''' <param name="psiContext">The context to use.</param>
        Public Sub New(ByVal psiContext As PsiContext)
            Me.New(True)
            ' A null context is ignored, and the one taken from PsiContext.Current in the other
            ' constructor is kept.
            If psiContext IsNot Nothing Then
                _psiContext = psiContext
            End If
        End Sub

#End Region

#Region "Public IDisposable interface"

        ''' <summary>
        ''' Override dispose for some specifics processing.
        ''' </summary>
        ''' <param name="disposing">true if it's a normal call, false if we're running inside
        ''' the finalizer.</param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Free other state (managed objects).
            _psiContext = Nothing
            ' Always call base class Dispose.
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Implementation of method ConfigureDataSource()
        ''' </summary>
        ''' <returns>The select string or null on failure.</returns>
        Protected Overrides Function ConfigureDataSource() As String
            ' The connection must be set before the select text is returned, because the base list
            ' runs the query on it.
            Connection = _psiContext.Connection
            Return String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0} ORDER BY {1}", _
                _TABLENAME, _ORDERFIELD)
        End Function

        ''' <summary>
        ''' Implementation of method CreateColumnStyle()
        ''' </summary>
        ''' <returns></returns>
        Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
            Dim styles As New Gui.Grid.ColumnStyles(_TABLENAME)
            styles.CenterColumns = "|ReturnFlow|CN8Code|PartnerCountry|"
            styles.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
            styles.AddL("ReturnFlow", AddressOf OverallContext.LookupReturnFlow)
            styles.Add("DeclarantReference", Gui.Grid.ColumnType.Text)
            styles.Add("CN8Code", Gui.Grid.ColumnType.Text)
            styles.Add("PartnerCountry", Gui.Grid.ColumnType.Text)
            styles.Add("Description", Gui.Grid.ColumnType.Text)
            styles.Add("IsValid", Gui.Grid.ColumnType.YesNo)
            Dim pref As New IDEP.Settings.Preferences
            ' Rows are only coloured when the user preference asks for it.
            If pref.UseColoring Then
                styles.ColorCondition(0, False, Color.Red)
            End If
            Return styles
        End Function


        ''' <summary>
        ''' Implementation of the method OnUpdate()
        ''' </summary>
        Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
            Select Case state
                Case UpdateState.InitialUpdate
                    ' Update the title.
                    View.Text = ResourceManager.GetCaption(Name, "Title")
                ' These states can arrive before the view or the menu exist. Leaving early avoids
                ' touching them.
                Case UpdateState.RowChanged, UpdateState.Empty
                    If View Is Nothing OrElse Menu Is Nothing Then
                        Return
                    End If
                    Dim flowDescription As String
                    ' With no filter or "*", nothing is added to the title. Any value other than
                    ' "A" is shown as the "D" flow.
                    If _filter Is Nothing OrElse _filter = "*" Then
                        Menu.Checked("Filter") = False
                        flowDescription = Nothing
                    Else
                        Menu.Checked("Filter") = True
                        If _filter = "A" Then
                            flowDescription = Formatters.FormatReturnFlow("A")
                        Else
                            flowDescription = Formatters.FormatReturnFlow("D")
                        End If
                    End If
                    ' Concatenating Nothing leaves the caption unchanged.
                    View.Text = ResourceManager.GetCaption(Name, "Title") + flowDescription
            End Select
        End Sub

        ''' <summary>
        ''' Implementation of the method OnInitialise()
        ''' Here we initialize the control's menu and toolbar.
        ''' </summary>
        Protected Overrides Sub OnInitialise()
            ' Set the menu (also toolbar).
            With Menu
                ' Register the menu actions.
                .Add("Filter", AddressOf Filter, ImageIndex.Filter)
                ' The menu order below is also the toolbar order. Add, Modify and Delete appear
                ' only when the list is editable.
                If EditAllowed Then
                    .Add("Add", AddressOf Add, ImageIndex.Add)
                    .Add("Modify", AddressOf Edit, ImageIndex.Modify)
                End If
                .Add("Consult", AddressOf Consult, ImageIndex.Consult)
                If EditAllowed Then
                    .Separator()
                    .Add("Delete", AddressOf DeleteFromList, ImageIndex.Delete)
                End If

                .Separator()
                .Add("Print", AddressOf PrintList, ImageIndex.Print, Shortcut.F2)
                .Add("Refresh", AddressOf RefreshList, ImageIndex.Refresh, Shortcut.F12)
            End With
        End Sub

        ''' <summary>
        ''' Handle save requests from the parent.
        ''' </summary>
        Public Overrides Function Save() As Boolean
            ' The caches are refreshed even when the base save fails. This keeps the shared
            ' lookups in line with whatever reached the database.
            Dim result As Boolean = MyBase.Save()
            ' Reload EDI lines
            PsiContext.RefreshCaches()
            Return result
        End Function

#Region "Details actions"

        ''' <summary>
        ''' Implementation of the abstract action ShowDetails.
        ''' </summary>
        ''' <param name="showMode">Mode to open the detail view in.</param>
        ''' <returns>True if show detail is OK, false otherwise.</returns>
        Protected Overrides Function ShowDetails(ByVal showMode As Mode) As Boolean
            Dim selection As Gui.Grid.Selection = Nothing
            Dim qualifier As String = Nothing
            If showMode <> Mode.Add Then
                selection = Me(Gui.Grid.SelectionKind.SingleRow)
                If selection Is Nothing Then
                    Return False
                End If

                ' The form key is built from columns 2 and 1 of the selected row. Opening the same
                ' model again in the same mode therefore finds the form already open.
                qualifier = Rows.Utility.GetFields(selection.Row, New Integer() {2, 1})
            Else
                ' Add a new potential dummy line model.
                qualifier = "add model"
            End If

            Dim key As String = ComputeId(showMode, "DetailLine", qualifier)
            ' When a form with this key already exists, no new actor or view is made.
            If Manager.FormExists(key) Then
                Return True
            End If

            Dim detailsActor As New LineModelActor(_psiContext)
            ' If spawning fails, no view takes ownership of the actor, so it is disposed here.
            If Not SpawnActor(detailsActor, showMode, key, selection) Then
                detailsActor.Dispose()
                detailsActor = Nothing
                Return False
            End If
            Dim detailsView As New Views.LineDetails(detailsActor, Me)
            detailsView.Show()
            Return True
        End Function

#End Region

#End Region

#Region "Filtering"
        ''' <summary>
        ''' The value is Nothing until the first filter is accepted. In that state the title and the
        ''' Filter check mark act as if no filter were set.
        ''' </summary>
        Private _filter As String ' A for Arrival, D for Dispatch, else *

        Private Function ApplyFilter() As Boolean
            Dim filter As String
            ' "*" clears the row filter. Any other value keeps only rows whose ReturnFlow equals
            ' it.
            If _filter <> "*" Then
                filter = String.Format(CultureInfo.InvariantCulture, "ReturnFlow='{0}'", _filter)
            Else
                filter = String.Empty
            End If
            ' The filter runs on the rows already loaded, so the database is not queried again.
            ListView.Grid.DataView.RowFilter = filter
            Update()
            Return True
        End Function
        ' Prompt for a filter value and reload the list if accepted.
        Private Function Filter(ByVal sender As Object) As Boolean
            Dim result As String = Prompting.Predefined.ModelFilter(_filter)
            ' Nothing means the prompt was cancelled. An unchanged value also returns without
            ' reapplying the filter.
            If result Is Nothing Then
                Return False
            End If
            If result = _filter Then
                Return False
            End If
            _filter = result

            Return ApplyFilter()
        End Function
#End Region

    End Class
#End Region

#Region "MinMaxRangeActor"
    ''' <summary>
    ''' Actor that handles minimum unit value and minimum net mass details.
    ''' </summary>
    Public Class MinMaxRangeActor : Inherits ActorBase

#Region "Private declarations"
        Public Const IdBase As String = "MinMaxRange"
#End Region

#Region "Constructor and/or Dispose"

        ''' <summary>
        ''' Public Constructor. 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal psiContext As PsiContext)

            MyBase.New(IdBase)
            ' Unlike the line model actor, the record is created in the constructor rather than
            ' when the row is loaded.
            Subject = New MinMaxRangeRecord(psiContext)
            IconImage = ImageIndex.MinMaxRanges
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            Try
                ' Subject is released here. The base Dispose sits in Finally, so it still runs if
                ' this throws.
                If disposing = True Then

                    ' Free other state (managed objects).
                    Subject.Dispose()
                    Subject = Nothing
                End If
            Finally

                ' Release unmanaged resources, If any

                MyBase.Dispose(disposing)
            End Try
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property FieldSet() As MinMaxRangeRecord
            Get
                Return CType(Subject, MinMaxRangeRecord)
            End Get
        End Property

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Implementation of the method OnInitialise()
        ''' </summary>
        Protected Overrides Sub OnInitialise()

        End Sub

        ''' <summary>
        ''' Implementation of the method OnUpdate()
        ''' </summary>
        ''' 
        Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
            If state = UpdateState.InitialUpdate Then
                View.Text = String.Format(CultureInfo.InvariantCulture, "{0} {1}", _
                View.DefaultText, Rows.Utility.GetString(DataRow, PromptFieldName))
            End If
        End Sub

#End Region

    End Class
#End Region

#Region "MinMaxRangeListActor"

    ''' <summary>
    ''' Actor that handles lists of minimum unit value and minimum net mass. 
    ''' </summary>

    Public Class MinMaxRangeListActor : Inherits ListActor

#Region "Private declarations."
        ' The database table to use for the selection.
        Private Const _TABLENAME As String = "MinMaxRanges"
        ' The column to select the sort order on.

        Private Const _ORDERFIELD As String = "CN8Code"

        Public Const IdBase As String = "MinMaxRanges"
#End Region

#Region "Construction and Initialization"

#Region "Constructor and Dispose"
        ' A reference to a PsiContext object.
        Private _psiContext As PsiContext

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal editable As Boolean)
            MyBase.New(_TABLENAME, "Psi", editable)
            _psiContext = PsiContext.Current
            PromptFieldName = _ORDERFIELD
            IconImage = ImageIndex.MinMaxRanges
        End Sub

        ' IDisposable implementation

        ''' <summary>
        ''' Overide dispose for some specifics processing.
        ''' </summary>
        ''' <param name="disposing">true if it's an normal call, false if we're running inside
        ''' the finalizer.</param>
        ''' <remarks>Dispose() call o Dispose(true) is ok, so you
        ''' can be sure that code is executed once only.
        ''' Here Dispose() is called by the Form.Dispose/Close
        ''' methods.
        ''' Warning: this method call occurs before the call of
        ''' onClosing event (because destroy of Window handle is done
        ''' during the closing event).
        ''' </remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Free other state (managed objects).
            _psiContext = Nothing
            ' Always call base class Dispose.
            MyBase.Dispose(disposing)
        End Sub

#End Region

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Implementation of method ConfigureDataSource()
        ''' </summary>
        ''' <returns>The select string or null on failure.</returns>
        Protected Overrides Function ConfigureDataSource() As String
            ' The connection must be set before the select text is returned. Table and order
            ' column are constants, so the query text never varies.
            Connection = _psiContext.Connection
            Return String.Format(CultureInfo.InvariantCulture, _
                "SELECT * FROM {0} ORDER BY {1}", _
                _TABLENAME, _ORDERFIELD)
        End Function

        ''' <summary>
        ''' Implementation of method CreateColumnStyle()
        ''' </summary>
        ''' <returns></returns>
        ''' 

        Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
            Dim styles As New Gui.Grid.ColumnStyles(_TABLENAME) With {.CenterColumns = "|CN8Code|"}
            styles.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
            styles.Add("MinUnitValue", Gui.Grid.ColumnType.Text)
            styles.Add("MaxUnitValue", Gui.Grid.ColumnType.Text)
            styles.Add("MinNetMassValue", Gui.Grid.ColumnType.Text)
            styles.Add("MaxNetMassValue", Gui.Grid.ColumnType.Text)
            styles.Add("MinUnitNetMass", Gui.Grid.ColumnType.Text)
            styles.Add("MaxUnitNetMass", Gui.Grid.ColumnType.Text)
            Return styles
        End Function


        ''' <summary>
        ''' Implementation of the method OnUpdate()
        ''' </summary>

        Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
            Select Case state
                Case UpdateState.InitialUpdate
                    ' Update the title.
                    View.Text = ResourceManager.GetCaption(Name, "Title")
            End Select
        End Sub

        ''' <summary>
        ''' Implementation of the method OnInitialise()
        ''' Here we initialize the control's menu and toolbar.
        ''' </summary>
        Protected Overrides Sub OnInitialise()
            ' Set the menu (also toolbar)
            With Menu
                ' Register the menu actions
                If EditAllowed Then
                    .Add("Add", AddressOf Add, ImageIndex.Add)
                    .Add("Modify", AddressOf Edit, ImageIndex.Modify)
                End If
                .Add("Consult", AddressOf Consult, ImageIndex.Consult)
                If EditAllowed Then
                    .Separator()
                    .Add("Delete", AddressOf DeleteFromList, ImageIndex.Delete)
                End If
                .Separator()
                .Add("Print", AddressOf PrintList, ImageIndex.Print, Shortcut.F2)
                .Add("Refresh", AddressOf RefreshList, ImageIndex.Refresh, Shortcut.F12)
            End With
        End Sub

        ''' <summary>
        ''' Handle save requests from the parent.
        ''' </summary>
        Public Overrides Function Save() As Boolean
            ' As with line models, the caches are refreshed whatever the base save returns. This
            ' lets range checks see the saved ranges.
            Dim result As Boolean = MyBase.Save()
            ' Reload MinMaxRanges
            PsiContext.RefreshCaches()
            Return result
        End Function

        ''' <summary>
        ''' Implementation of the abstract action ShowDetails.
        ''' </summary>
        ''' <param name="showMode">Mode to open the detail view in.</param>
        ''' <returns>True if show detail is OK, false otherwise.</returns>
        Protected Overrides Function ShowDetails(ByVal showMode As Mode) As Boolean
            Dim selection As Gui.Grid.Selection = Nothing
            Dim qualifier As String = Nothing
            If showMode <> Mode.Add Then
                selection = Me(Gui.Grid.SelectionKind.SingleRow)
                If selection Is Nothing Then
                    Return False
                End If

                ' The key uses column 0 of the row, which is CN8Code in the ordered select. In Add
                ' mode the qualifier stays Nothing, so all Add forms share one key.
                qualifier = Rows.Utility.GetString(selection.Row, 0)
            End If

            Dim key As String = ComputeId(showMode, MinMaxRangeActor.IdBase, qualifier)
            If Manager.FormExists(key) Then
                Return True
            End If

            Dim detailsActor As New MinMaxRangeActor(_psiContext)
            ' If spawning fails, the unused actor is disposed here because no view owns it.
            If Not SpawnActor(detailsActor, showMode, key, selection) Then
                detailsActor.Dispose()
                detailsActor = Nothing
                Return False
            End If
            Dim detailsView As New Views.MinMaxRangeDetails(detailsActor, Me)
            detailsView.Show()
            Return True
        End Function

#End Region

    End Class
#End Region

End Namespace
