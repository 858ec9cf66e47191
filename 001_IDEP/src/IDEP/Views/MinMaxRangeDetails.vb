' Binds the entry controls of a minimum/maximum range form to the fields of the record its actor
' supplies, then keeps the form in step with that record. Each view update re-evaluates the
' record. The record's Evaluated and UnitQualifierChanged events refresh the message, the OK
' button and the qualifier label. Outside Consult mode, F2 on the CN8 field opens a browser that
' calls FillInCN8Code back, and that callback is removed when the form closes. OnSetupForm lines
' up the captions before the form shrinks to fit.
Imports EntryControls
Imports ActorX
Imports IDEP.FieldSets
Imports IDEP.Actors


Namespace IDEP.Views
Public Class MinMaxRangeDetails

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events; it is only set by the
    ''' constructor that takes an actor and stays Nothing otherwise.
    ''' </summary>
    Private WithEvents myFieldSet As MinMaxRangeRecord

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal actor As MinMaxRangeActor, ByVal listActor As ListActor)
        MyBase.New(actor, listActor)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Without an actor, no record is bound and the controls stay unconnected.
        If Not actor Is Nothing Then
            Me.myFieldSet = actor.FieldSet
            ConnectControls(Me.myFieldSet)
        End If

        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub OnUpdateView()
        ' Re-evaluates every field of the record on each view update.
        Me.myFieldSet.EvaluateAll(True)
    End Sub

    Private Sub ConnectControls(ByVal record As MinMaxRangeRecord)
        If record Is Nothing Then Exit Sub

        With record

            fldCN8Code.NoDropList = True
            Validation.Utility.ConnectControl(.CN8Code, fldCN8Code)
            fldCN8Code.FreeEdit = True
            fldCN8Code.AssignShowFields(New Caching.CacheColumn(0) {})

            Validation.Utility.ConnectControl(.MinUnitValue, fldMinUnitValue)
            Validation.Utility.ConnectControl(.MaxUnitValue, fldMaxUnitValue)
            Validation.Utility.ConnectControl(.MinNetMassValue, fldMinNetMassValue)
            Validation.Utility.ConnectControl(.MaxNetMassValue, fldMaxNetMassValue)
            Validation.Utility.ConnectControl(.MinUnitNetMass, fldMinUnitNetMass)
            Validation.Utility.ConnectControl(.MaxUnitNetMass, fldMaxUnitNetMass)

            Validation.Utility.ConnectControl(.GoodsDescription, fldGoodsDescription)

        End With
        
        ' Browsing is hooked up only outside Consult mode, so a view opened for consulting cannot
        ' start a selection.
        If Actor.Mode <> ActorX.Mode.Consult Then
            AddHandler fldCN8Code.F2, AddressOf StartCN8Selection
        End If
    End Sub

    Private Sub StartCN8Selection(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Opens the browser at the current code value, limited by MaxYear, and passes
        ' FillInCN8Code as the callback for the chosen code.
        CN8.Browser.StartSelection(myFieldSet.CN8Code.Value, Context.OverallContext.MaxYear, AddressOf FillInCN8Code)

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        ' Removes this form's callback so the browser does not call back into a closed form.
        CN8.Browser.EndSelection(AddressOf Me.FillInCN8Code)
        MyBase.OnClosed(e)
    End Sub

    Private Function FillInCN8Code(ByVal code As String) As Boolean

        ' Sets the value on the field bound to the control, then focuses the control and shows the
        ' form again.
        DirectCast(fldCN8Code.Field, Validation.EnumField).Value = code
        Me.ActiveControl = fldCN8Code
        Me.Show()

        Return True
    End Function

    Protected Overrides Sub OnSetupForm()
        Dim g As Drawing.Graphics = Me.CreateGraphics

        ' Determine largest Caption Width
        Dim maxCaptionWidth As Integer
        Dim ctl As Control
        ' Makes two passes: the first finds the widest NumberEntry caption measured with g, and
        ' the second gives every NumberEntry that width. For example, captions of 80 and 120
        ' pixels both become 120.
        For Each ctl In PanelContents.Controls
            If TypeOf ctl Is NumberEntry Then
                maxCaptionWidth = Math.Max(maxCaptionWidth, DirectCast(ctl, NumberEntry)(g))
            End If
        Next

        ' Set all CaptionWidths to the largest width
        For Each ctl In PanelContents.Controls
            If TypeOf ctl Is NumberEntry Then
                DirectCast(ctl, NumberEntry).ResizeCaption(maxCaptionWidth)
            End If
        Next
        ' Sizes the label to the widest cached qualifier text so that any qualifier fits.
        lblQualifier.Width = Utility.CacheWidth(Context.OverallContext.CcUnitQualifiers, g, Me.Font)

        g.Dispose()
        ShrinkToFit(False)
    End Sub

    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        Me.Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)
        Me.OkButton.Enabled = isValid

        ' The chapter-not-loaded caption is shown only when no validation error message already
        ' fills the message.
        If Me.Message = String.Empty AndAlso myFieldSet.ChapterNotLoaded Then
            Me.Message = Localisation.ResourceManager.GetCaption("Cn8ChapterNotLoaded", Me.ContextName)
        End If
    End Sub

    Private Sub myFieldSet_UnitQualifierChanged(ByVal qualifier As String) Handles myFieldSet.UnitQualifierChanged
        ' Shows the text looked up for the qualifier code, not the code itself.
        Me.lblQualifier.Text = Context.OverallContext.LookupQualifier(qualifier)
    End Sub

End Class
End Namespace
