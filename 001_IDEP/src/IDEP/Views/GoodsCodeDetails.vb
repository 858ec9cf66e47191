' A details form binds a record's fields to entry controls and shows that record's validation
' state. The constructor takes the field set from the actor and wires each field to its control.
' F2 handlers, including the CN8 browser, are added only outside Consult mode. Each Evaluated
' event sets the message, enables OK and decides whether the chapter button is hidden, adds a
' missing chapter or opens the transposition picker. The button's Tag records that choice, so the
' click handler acts on whatever the last evaluation decided.
Imports Gui.Controls
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Imports ActorX
Imports WinForms = System.Windows.Forms
Imports Validation
Imports EntryControls
Imports Caching

Namespace IDEP.Views
Public Class GoodsCodeDetails
    Inherits ViewX.DetailsForm

    ''' <summary>
    ''' Stays Nothing when the form is built without an actor; WithEvents lets the Evaluated and
    ''' UnitQualifierChanged handlers below receive this record's events.
    ''' </summary>
    Private WithEvents myFieldSet As FieldSets.GoodsCodeRecord

    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal actor As Actors.GoodsCodeActor, ByVal listActor As ListActor)
        MyBase.New(actor, listActor)
        InitializeComponent()
        If actor IsNot Nothing Then
            myFieldSet = actor.FieldSet
            ConnectControls(myFieldSet)
        End If
    End Sub
    ''' <summary>
    ''' Re-runs evaluation of every field, which refreshes the message and OK button through the
    ''' Evaluated handler.
    ''' </summary>
    Protected Overrides Sub OnUpdateView()
        myFieldSet.EvaluateAll(True)
    End Sub

    Private Sub ConnectControls(ByVal record As FieldSets.GoodsCodeRecord)
        If record Is Nothing Then Return

        With record
            Validation.Utility.ConnectControl(.KeyField, Me.fldPsiGoodsCode)
            Validation.Utility.ConnectControl(.CopyGoodsDescription, Me.fldCopyGoodsCodeDescription)
            Me.fldCN8Code.NoDropList = True
            Validation.Utility.ConnectControl(.Cn8Code, Me.fldCN8Code)
            Me.fldCN8Code.FreeEdit = True
            ' An empty one-element column array is passed, so no cache columns are named for the
            ' CN8 drop-down.
            Me.fldCN8Code.AssignShowFields(New CacheColumn(0) {})
            Validation.Utility.ConnectControl(.AdditionalCode, Me.fldAdditionalCode)
            Validation.Utility.ConnectControl(.FactorName, Me.fldFactorName)
            Me.fldFactorName.AssignShowFields(CacheColumn.Key, CacheColumn.Description)
            Validation.Utility.ConnectControl(.GoodsDescription, Me.fldGoodsDescription)
        End With
        ' F2 lookups are wired only when the form can edit; in Consult mode the fields get no F2
        ' handlers.
        If Me.Actor.Mode <> ActorX.Mode.Consult Then
            Dim x As System.Windows.Forms.Control.ControlCollection = Me.PanelContents.Controls
            IDEP.Views.Utility.ConnectF2Handlers(x)
            AddHandler Me.fldCN8Code.F2, AddressOf Me.StartCN8Selection
        End If
    End Sub

#Region " CN8Code "
    Private Sub StartCN8Selection(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Opens the browser at the current CN8 value and the context's maximum year; FillInCN8Code
        ' is the callback that writes the chosen code back.
        CN8.Browser.StartSelection(Me.myFieldSet.Cn8Code.Value, Context.OverallContext.MaxYear, New CN8.Browser.FillerMethod(AddressOf FillInCN8Code))
    End Sub
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        ' Passes a delegate to the same method given to StartSelection so the browser can drop
        ' this form's callback when it closes.
        CN8.Browser.EndSelection(New CN8.Browser.FillerMethod(AddressOf FillInCN8Code))
        MyBase.OnClosed(e)
    End Sub
    Private Function FillInCN8Code(ByVal code As String) As Boolean
        ' Writes through the control's bound field, which must be an EnumField or the cast throws.
        ' The form is then shown and the CN8 control focused.
        CType(Me.fldCN8Code.Field, Validation.EnumField).Value = code
        Me.Show()
        Me.ActiveControl = Me.fldCN8Code
        Return True
    End Function

#End Region

    Protected Overrides Sub OnSetupForm()
        Dim g As System.Drawing.Graphics = Me.CreateGraphics()
        ' Takes the largest value the fields return for this Graphics, then uses it as one shared
        ' caption width so the inputs line up. The two optional fields count only when the record
        ' has them.
        Dim w As Integer = Math.Max(Me.fldPsiGoodsCode(g), Me.fldCN8Code(g))
        w = Math.Max(w, Me.fldFactorName(g))
        If Me.myFieldSet.CopyGoodsDescription IsNot Nothing Then w = Math.Max(w, Me.fldCopyGoodsCodeDescription(g))
        If Me.myFieldSet.AdditionalCode IsNot Nothing Then w = Math.Max(w, Me.fldAdditionalCode(g))
        Me.fldPsiGoodsCode.ResizeCaption(w)
        Me.fldCN8Code.ResizeCaption(w)
        If Me.myFieldSet.CopyGoodsDescription IsNot Nothing Then Me.fldCopyGoodsCodeDescription.ResizeCaption(w)
        If Me.myFieldSet.AdditionalCode IsNot Nothing Then Me.fldAdditionalCode.ResizeCaption(w)
        Me.fldFactorName.ResizeCaption(w)
        Me.fldGoodsDescription.Width = Me.fldPsiGoodsCode.Width
        ' With no caption, the description control spans the same width as the goods code field.
        Me.fldGoodsDescription.CaptionWidth = 0

        Me.lblQualifier.Width = Utility.CacheWidth(Context.OverallContext.CcUnitQualifiers, g, Me.Font)
        ' g is released only after its last use, the qualifier width measurement.
        g.Dispose()
        Me.pnlCN8Code.Height += 2
        ShrinkToFit(False)
        Me.btnAddChapter.Top += 2
        Me.btnAddChapter.Width -= 2
        Me.btnAddChapter.Height -= 2
        Me._tipTrans = Localisation.ResourceManager.GetToolTip("Trans", Me.ContextName)
        If Localisation.ResourceManager.NoTranslation(Me._tipTrans) Then Me._tipTrans = Nothing
        Me._tipAddChapter = Localisation.ResourceManager.GetToolTip("AddChapter", Me.ContextName)
        If Localisation.ResourceManager.NoTranslation(Me._tipAddChapter) Then Me._tipAddChapter = Nothing
    End Sub

    ''' <summary>
    ''' A field error message wins. The chapter-not-loaded caption is shown only when there is no
    ''' field error.
    ''' </summary>
    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        Message = Utility.FieldSetErrorMessage(myFieldSet, Me.ContextName)
        Me.OkButton.Enabled = isValid
        If Message = String.Empty AndAlso Me.myFieldSet.ChapterNotLoaded Then
            Me.Message = Localisation.ResourceManager.GetCaption("Cn8ChapterNotLoaded", Me.ContextName)
        End If
        If Not myFieldSet.Cn8Code.IsEmpty Then
            ' For strings, = Nothing is also true for an empty status, so both mean no
            ' transposition. The button then offers to add the chapter, visible only while that
            ' chapter is missing.
            If Me.myFieldSet.TranspositionStatus = Nothing Then
                Me._btnAddChapterAsAddChapter = True
                Me.btnAddChapter.Visible = Me.myFieldSet.ChapterNotLoaded
            ElseIf Me.myFieldSet.TranspositionStatus = "OldCn8CodeReplaced" Then
                'do nothing
            ElseIf Me.myFieldSet.TranspositionStatus = "ReusedCode" OrElse Me.myFieldSet.TranspositionStatus = "CodeOfLastYear" Then
                Dim s As String = Localisation.ResourceManager.GetCaption(Me.myFieldSet.TranspositionStatus, Me.ContextName)
                ' The localized caption is filled with the current CN8 code and the maximum year
                ' as arguments 0 and 1.
                Me.Message = String.Format(Culture.Settings.LocalCulture, s, Me.myFieldSet.Cn8Code.Value, Context.OverallContext.MaxYear)
                Me._btnAddChapterAsAddChapter = False
                Me.btnAddChapter.Visible = True
            End If
            If Me.btnAddChapter.Visible Then
                ' The Tag check means the image and tooltip are replaced only when the button
                ' actually switches role.
                If _btnAddChapterAsAddChapter AndAlso Not "AddChapter".Equals(Me.btnAddChapter.Tag) Then
                    Me.btnAddChapter.Image = MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Add)
                    Me.btnAddChapter.Tag = "AddChapter"
                    Me.SetToolTip(btnAddChapter, _tipAddChapter)
                ElseIf Not _btnAddChapterAsAddChapter AndAlso Not "Trans".Equals(Me.btnAddChapter.Tag) Then
                    Me.btnAddChapter.Image = MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ErroneousLines)
                    Me.btnAddChapter.Tag = "Trans"
                    Me.SetToolTip(btnAddChapter, _tipTrans)
                End If
            End If
        Else
            ' With an empty CN8 code, neither chapter adding nor transposition applies.
            Me.btnAddChapter.Visible = False
        End If

    End Sub

#Region " Qualifier "
    ''' <summary>
    ''' Only the qualifier label's text changes; its width was set once from all qualifiers in
    ''' OnSetupForm.
    ''' </summary>
    Private Sub myFieldSet_UnitQualifierChanged(ByVal qualifier As String) Handles myFieldSet.UnitQualifierChanged
        Me.lblQualifier.Text = Context.OverallContext.LookupQualifier(qualifier)
    End Sub
#End Region

#Region " CN8 Code "
    ''' <summary>
    ''' Tooltips are loaded in OnSetupForm and left Nothing when untranslated. The flag tells
    ''' Evaluated which role the button takes.
    ''' </summary>
    Private _tipAddChapter As String, _tipTrans As String, _btnAddChapterAsAddChapter As Boolean
    Private Sub btnAddChapter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddChapter.Click
        Dim s As String
        If Me.myFieldSet IsNot Nothing AndAlso Me.myFieldSet.Cn8Code IsNot Nothing AndAlso Me.btnAddChapter.Tag IsNot Nothing Then
            Select Case Me.btnAddChapter.Tag.ToString()
                Case "AddChapter" 'reset to Add Chapter
                    If Me.myFieldSet.Cn8Code.Value.Length >= 2 Then
                        ' The chapter is the first two characters, for example "84" from
                        ' "84713000". Codes shorter than two characters are ignored.
                        CN8.Browser.InvokeAddChapter(Me.myFieldSet.Cn8Code.Value.Substring(0, 2))
                        'force re-evaluation ..._OnChanged event handler - if any - is *not* to be called here
                        'if the field value is exactly the same - this is exactly what we want to avoid !
                        s = Me.myFieldSet.Cn8Code.Value
                        ' Setting Nothing first makes restoring the same value a real change, so
                        ' the record evaluates again against the newly added chapter.
                        Me.myFieldSet.Cn8Code.Value = Nothing
                        Me.myFieldSet.Cn8Code.Value = s
                    End If
                Case "Trans" 'pop-up the table for Trans
                    If Me.myFieldSet.Cn8Code IsNot Nothing AndAlso Me.myFieldSet.TranspositionList IsNot Nothing Then
                        Dim oldCode As String = Me.myFieldSet.Cn8Code.Value
                        Dim s1 As String = Localisation.ResourceManager.GetCaption("OldCn8CodeReplaced", Me.ContextName)
                        Dim trans As New Views.TranspositionSelection(oldCode, Me.myFieldSet.TranspositionList, Context.OverallContext.MaxYear)
                        trans.ShowDialog()
                        If trans.DialogResult = DialogResult.OK Then
                            ' Picking the code already in place accepts it as is: the message,
                            ' validation flag and status are cleared instead of reassigning the
                            ' value.
                            If Me.myFieldSet.Cn8Code.Value = trans.SelectedCode Then
                                'sanity check
                                Me.Message = Nothing
                                Me.myFieldSet.NeedsValidation.Value = False
                                Me.myFieldSet.TranspositionStatus = Nothing
                            Else
                                Me.myFieldSet.Cn8Code.Value = trans.SelectedCode
                                ' The caption receives the old code, the maximum year and the new
                                ' code as arguments 0, 1 and 2.
                                Me.Message = String.Format(Culture.Settings.LocalCulture, s1, oldCode, Context.OverallContext.MaxYear, Me.myFieldSet.Cn8Code.Value)
                            End If
                            ' Runs only after OK, so the record is re-evaluated once the dialog's
                            ' choice has been applied.
                            Me.myFieldSet.EvaluateAll()
                        End If
                        ' A form shown with ShowDialog is not disposed on close, so it is disposed
                        ' here whatever the result.
                        trans.Dispose()
                    End If
            End Select
        End If
    End Sub

#End Region


End Class
End Namespace
