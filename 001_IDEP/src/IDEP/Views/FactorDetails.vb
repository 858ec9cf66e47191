Imports System.ComponentModel

Namespace IDEP.Views
Partial Public Class FactorDetails

    ' our private reference
    Private WithEvents myFieldSet As FieldSets.FactorRecord

    ' create us for the designer
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ' create us
    Public Sub New(ByVal actor As Actors.FactorActor, ByVal listActor As ActorX.ListActor)
        ' A Nothing actor still reaches the base constructor, but then no field set is taken and
        ' no controls are bound.
        MyBase.New(actor, listActor)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        '-- the fieldset
        If actor IsNot Nothing Then
            ' borrow the reference
            myFieldSet = actor.FieldSet

            ' connect to the controls
            ConnectControls(myFieldSet)

            '-- other form preps
            If actor.Mode <> ActorX.Mode.Consult Then
                ' log effective "GotFocus" so we can determine what field triggered a F2 press
                Utility.ConnectF2Handlers(PanelContents.Controls)
            End If
        End If
    End Sub

    ' layout, validate etc
    Protected Overrides Sub OnUpdateView()

        ' force evaluation
        myFieldSet.EvaluateAll(True)
    End Sub

    ' hook-up to controls
    Private Sub ConnectControls(ByVal record As FieldSets.FactorRecord)
        ' hook-up
        If record IsNot Nothing Then
            ' Each ConnectControl binds a record field to its control; the Evaluated handler then
            ' sets the message and the OK button from these fields.
            With record
                Validation.Utility.ConnectControl(.KeyField, fldFactorName)
                Validation.Utility.ConnectControl(.Factor, fldFactor)
                Validation.Utility.ConnectControl(.Description, fldDescription)
                ' The qualifier's lookup list shows the Description and Extra cache columns beside
                ' each value.
                Validation.Utility.ConnectControl(.UnitQualifier, fldUnitQualifier)

                ' preload F2 lookups
                fldUnitQualifier.AssignShowFields(New Caching.CacheColumn() {Caching.CacheColumn.Description, Caching.CacheColumn.Extra})
            End With
        End If
    End Sub

    ' layout, validate etc
    Protected Overrides Sub OnSetupForm()
        ' some special control alignment
        Gui.LayoutManager.AlignCaptions(PanelContents)

        ' put dropdown-list in same width as the freetext
        ' since the item descriptions tend to be longer than
        ' the values, but we still want a userfriendly display
        ' when the list drops down
        fldUnitQualifier.Width = fldDescription.Width

        ' recalculate the form size
        ShrinkToFit(False)
    End Sub

    ' validation handling
    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        ' feedback some info
        Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)

        ' enable the OK button
        OkButton.Enabled = isValid
    End Sub
End Class
End Namespace
