' Provides actors for statistical formulas: FormulaListActor lists the StatisticalFormulas table
' on the PSI context connection, ordered by formula name, and FormulaActor holds one FormulaRecord
' for the details form. Choosing Add, Modify or Consult runs ShowDetails, which builds an instance
' id from the mode and the selected row. It then either brings back an existing form with that id
' or spawns a FormulaActor and opens FormulaDetails. After a save the PSI context caches are
' refreshed.
Imports Actor = ActorX.ActorBase
Imports ActorList = ActorX.ListActor
Imports GridSelection = Gui.Grid.Selection
Imports ColumnStyle = Gui.Grid.ColumnStyle
Imports ColumnStyles = Gui.Grid.ColumnStyles
Imports FieldSets = IDEP.FieldSets

Namespace IDEP.Actors
Public Class FormulaActor
    Inherits Actor
    Public Const IdBase As String = "Formula"
    ''' <summary>
    ''' Subject cast to the FormulaRecord that the constructor creates.
    ''' </summary>
    Public ReadOnly Property FieldSet() As FieldSets.FormulaRecord
        Get
            Return CType(Subject, FieldSets.FormulaRecord)
        End Get
    End Property

    Public Sub New(ByVal psiContext As Context.PsiContext)
        MyBase.New(IdBase)
        subject = New FieldSets.FormulaRecord(psiContext)
        IconImage = MenuHandling.ImageIndex.Formulas
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Free unmanaged resources
            If disposing Then
                ' The record is released only on explicit disposal; Finally guarantees the base
                ' dispose.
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
                ' The title is the default text plus the prompt field of the current row.
                View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    "{0} {1}", View.DefaultText, Rows.Utility.GetString(DataRow, PromptFieldName))
        End Select
    End Sub
End Class

Public Class FormulaListActor
    Inherits ActorList
    Private Const _TABLENAME As String = "StatisticalFormulas"
    Private Const _ORDERFIELD As String = "FormulaName"

    Public Const IdBase As String = _TABLENAME

    ''' <summary>
    ''' Taken from the current PSI context at creation. It is used for the connection and passed to
    ''' each FormulaActor.
    ''' </summary>
    Private _psiContext As Context.PsiContext = Context.PsiContext.Current

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _psiContext = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New(ByVal editable As Boolean)
        MyBase.New(_TABLENAME, Actor.Psi, editable)
        PromptFieldName = _ORDERFIELD
        IconImage = MenuHandling.ImageIndex.Formulas
    End Sub

    Protected Overrides Function ConfigureDataSource() As String
        ' The list query runs on the PSI context connection.
        Me.Connection = _psiContext.Connection
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, _
            "SELECT * FROM {0} ORDER BY {1}", _TABLENAME, _ORDERFIELD)
    End Function

    Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
        Dim result As New Gui.Grid.ColumnStyles(_TABLENAME)
        result.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
        ' The Formula column is rendered by the record's FormatFormula rather than shown as
        ' stored.
        result.AddL("Formula", AddressOf FieldSets.FormulaRecord.FormatFormula)
        result.Add("Description", Gui.Grid.ColumnType.Text)
        result.Add("IsValid", Gui.Grid.ColumnType.YesNo)
        ' initialise the appearance - no message to pick it up, as it is much to early
        Dim prefs As New IDEP.Settings.Preferences()
        ' Red colouring applies only when it is enabled in the user's preferences.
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
            ' Add, Modify and Delete appear only when editing is allowed. This list has no import
            ' or export entries.
            If EditAllowed Then .Add("Add", New MenuHandling.EventHandler(AddressOf Add), MenuHandling.ImageIndex.Add)
            If EditAllowed Then .Add("Modify", New MenuHandling.EventHandler(AddressOf Edit), MenuHandling.ImageIndex.Modify)
            .Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)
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
    ''' Caches are refreshed after every save attempt, and the base result is returned.
    ''' </summary>
    Public Overrides Function Save() As Boolean
        Dim superResult As Boolean = MyBase.Save()
        Context.PsiContext.RefreshCaches()
        Return superResult
    End Function

    ''' <summary>
    ''' Returns False when a row is needed but none is selected, or when spawning fails. It returns
    ''' True when a form was shown or one with the same id was already open.
    ''' </summary>
    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
        Dim grid As GridSelection = Nothing
        Dim translate As String = Nothing
        If Not showMode = ActorX.Mode.Add Then
            grid = Me(Gui.Grid.SelectionKind.SingleRow)
            If grid Is Nothing Then Return False
            translate = Rows.Utility.GetFields(grid.Row, 1, 0)
        End If
        Dim instanceId As String = ComputeId(showMode, FormulaActor.IdBase, translate)
        If ViewX.Manager.FormExists(instanceId) Then Return True
        Dim detailActor As New FormulaActor(_psiContext)
        If Not SpawnActor(detailActor, showMode, instanceId, grid) Then
            detailActor.Dispose() : detailActor = Nothing : Return False
        End If
        Dim form As New Views.FormulaDetails(detailActor, Me)
        form.Show()
        Return True
    End Function
End Class
End Namespace
