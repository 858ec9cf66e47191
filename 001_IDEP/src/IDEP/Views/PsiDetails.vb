' Binds a declarant record supplied by a PsiActor to the entry controls of a details form. The
' form hides or removes panels depending on which record fields exist, the actor mode, the member
' state and whether ETS is enabled. The constructor stores the actor's field set in myFieldSet and
' wires up the controls. OnLoad then fits captions, adds ellipsis tooltips, fills the information
' box from localised captions and shrinks the form. Each Evaluated event from the field set
' refreshes the message, the OK button, the year labels and the colouring of totals.
Option Strict On
Option Explicit On

Imports IDEP.External
Imports Context
Imports Actors
Imports Validation.Utility
Imports Localisation
Imports Gui.LayoutManager
Imports EntryControls

Namespace IDEP.Views

Public Class PsiDetails
    Inherits ViewX.DetailsForm

#Region " Variables Declarations "

    ''' <summary>
    ''' Assigned only by the actor constructor; WithEvents ties myFieldSet_Evaluated to whichever
    ''' record is stored here, and every override and handler below reads it.
    ''' </summary>
    Private WithEvents myFieldSet As FieldSets.DeclarantRecord
    Const MinumumOkButtonOffset As Integer = 200

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Designer constructor: no actor is given, so no controls are bound and myFieldSet stays
    ''' Nothing.
    ''' </summary>
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer
        InitializeComponent()
        'NOTE: Add any initialisation after the InitializeComponent() call        
    End Sub

    Public Sub New(ByVal actor As IDEP.Actors.PsiActor,
                   ByVal listActor As ActorX.ListActor)
        MyBase.New(actor, listActor)

        'This call is required by the Windows Form Designer
        InitializeComponent()

        ' With a Nothing actor the form is still built, but RestoreMode keeps its default and no
        ' field is connected.
        If actor Is Nothing = False Then

            RestoreMode = ViewX.RestoreKind.Location

            ' Application-specific initializations
            myFieldSet = actor.FieldSet

            'Connect controls to class fields
            ConnectControls(myFieldSet)
        End If

    End Sub


#End Region

#Region " Methods to override "

	Protected Overrides Sub OnUpdateView()
        ' Asks the record to re-evaluate all of its fields whenever the base view requests an
        ' update.
        myFieldSet.EvaluateAll(True)
    End Sub

#End Region

#Region " Control Initialisation "

    ''' <summary>
    ''' Lays out PanelContents first, then stretches txtInfo to the declarant panel's width, so the
    ''' two-line height set in OnLoad is kept.
    ''' </summary>
    Private Sub PsiDetails_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
        Gui.LayoutManager.LayoutContainer(PanelContents)

        'Remark: Do not use Gui.LayoutManager.FitFieldTop(txtInfo) or Gui.LayoutManager.FitFieldLeft(txtInfo) 
        'if the height should remain 2 lines.  These methods base the width on the longest line in the control.
        txtInfo.Width = pnlDeclarant.Width

    End Sub

	''' <summary>
	''' Does nothing for a Nothing record. Fields the record does not provide (Nothing) are used to
	''' decide which panels and controls are removed.
	''' </summary>
	Private Sub ConnectControls(ByVal [record] As FieldSets.DeclarantRecord)

		If [record] IsNot Nothing Then
			Dim myRec As FieldSets.DeclarantRecord = [record]

            'Provide support for country specific field prefixes in the declarant 
            'number field
            If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                ' Only for LU: the declarant number field gets the member state's enum name as its
                ' fixed prefix.
                Me.fldDeclarant.FixedIsoPrefix = Context.OverallContext.MemberState.ToString
            End If

            ConnectControl(myRec.KeyField, fldDeclarant)
            ConnectControl(myRec.Organisation, fldOrganisation)
            ConnectControl(myRec.StreetAddress, fldStreetAddress)
            ConnectControl(myRec.Postcode, fldPostCode)
            ConnectControl(myRec.PostalDistrict, fldPostalDistrict)

            ConnectControl(myRec.ContactPerson, fldContactPerson)
            ConnectControl(myRec.ContactPhone, fldContactPhone)
            ConnectControl(myRec.ContactFax, fldContactFax)
            ConnectControl(myRec.ContactEmail, fldContactEmail)

            ConnectControl(myRec.AgreementId, fldAgreementId)

            ConnectControl(myRec.AuthenticationCode, fldAuthenticationCode)

            ' The recipient panel is dropped only when all four of these fields are absent; if any
            ' one exists, the panel stays.
            If myRec.Recipient Is Nothing AndAlso myRec.RecipientReference Is Nothing AndAlso _
                myRec.AgreementId Is Nothing AndAlso myRec.AuthenticationCode Is Nothing Then
                'Remark: Panel recipient is still not cleared, but hidden.
                pnlRecipient.Visible = False
                PanelContents.Controls.Remove(pnlRecipient)

            End If

            ' In Add mode the info panel is taken out of PanelContents, which leaves pnlInfo
            ' without a parent later on.
            If Actor.Mode = ActorX.Mode.Add Then
                PanelContents.Controls.Remove(pnlInfo)
            End If

            If Context.OverallContext.EtsEnabled = True Then

                ' With ETS on, a category picker is bound to its category only when the matching
                ' Intrastat flag field is absent; otherwise it is connected to Nothing.
                If myRec.IntrastatArrivalEnabled Is Nothing = True Then
                    ConnectControl(myRec.CategoryArrival, pckCategoryArrival)
                Else
                    ConnectControl(Nothing, pckCategoryArrival)
                End If

                If myRec.IntrastatDispatchEnabled Is Nothing = True Then
                    ConnectControl(myRec.CategoryDispatch, pckCategoryDispatch)
                Else
                    ConnectControl(Nothing, pckCategoryDispatch)
                End If

                ConnectControl(myRec.IntrastatArrivalEnabled, chkIntrastatArrival)
                ConnectControl(myRec.IntrastatDispatchEnabled, chkIntrastatDispatch)
                ConnectControl(myRec.ViesEnabled, chkVIES)
                ConnectControl(myRec.EtsEnabled, chkETS)

                ' For DK the last return number label is widened: the caption takes 150 of its 190
                ' pixels, leaving 40 for the value.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    lblLastReturnNumber.CaptionWidth = 150
                    lblLastReturnNumber.Width = 190
                End If


            Else    'ETS features are turned off, cleanup categories/totals panel and move info panel up.

                ' With ETS off, both pickers are always bound to their categories, whatever the
                ' Intrastat flag fields hold.
                ConnectControl(myRec.CategoryArrival, pckCategoryArrival)
                ConnectControl(myRec.CategoryDispatch, pckCategoryDispatch)

                chkETS.Visible = False
                chkIntrastatArrival.Visible = False
                chkIntrastatDispatch.Visible = False
                chkVIES.Visible = False
                lblSurveyType.Visible = False

                pnlCategory.Controls.Remove(chkETS)
                pnlCategory.Controls.Remove(chkIntrastatArrival)
                pnlCategory.Controls.Remove(chkIntrastatDispatch)
                pnlCategory.Controls.Remove(chkVIES)
                pnlCategory.Controls.Remove(lblSurveyType)
                pnlCategory.Controls.Remove(pnlEts)


                ' When the record has no arrival total, every child of the arrival panel is
                ' cleared and only the category picker is put back; the dispatch panel follows the
                ' same rule.
                If myRec.TotalArrival Is Nothing = True Then
                    pnlIntrastatArrival.Controls.Clear()
                    pnlIntrastatArrival.Controls.Add(pckCategoryArrival)
                End If
                If myRec.TotalDispatch Is Nothing = True Then
                    pnlIntrastatDispatch.Controls.Clear()
                    pnlIntrastatDispatch.Controls.Add(pckCategoryDispatch)
                End If

                ' The Parent check is needed because in Add mode pnlInfo was already removed from
                ' PanelContents, so SetChildIndex would have no collection to work on.
                Me.Height = 600
                If pnlInfo.Parent IsNot Nothing Then
                    pnlInfo.Parent.Controls.SetChildIndex(pnlInfo, 10)
                End If
                ' Runs after the check boxes, the label and pnlEts are removed, so the category
                ' panel shrinks to the controls that remain.
                Gui.LayoutManager.ShrinkToFit(pnlCategory)

            End If


            ' Runs after both ETS branches, so both pickers show the Extra and Description columns
            ' in either case.
            pckCategoryArrival.AssignShowFields(Caching.CacheColumn.Extra, _
                Caching.CacheColumn.Description)
            pckCategoryDispatch.AssignShowFields(Caching.CacheColumn.Extra, _
                Caching.CacheColumn.Description)

            ' The F2 handler is hooked up only when the region field was actually connected and
            ' the actor is in a mode other than Consult.
            If ConnectControl(myRec.DefaultNationalRegion, pckDefaultNationalRegion) = True Then
                'update hot keys       
                If Actor.Mode <> ActorX.Mode.Consult Then
                    ConnectF2Handler(pckDefaultNationalRegion)
                End If
            End If

            ConnectControl(myRec.LastReturnNumber, lblLastReturnNumber)
            ' The quarterly declarations picker is always connected to Nothing, whatever the
            ' record holds.
            ConnectControl(Nothing, pckQuarterlyDeclarations)
            ConnectControl(myRec.TotalArrival, lblTotalArrival)
            ConnectControl(myRec.TotalDispatch, lblTotalDispatch)
            ConnectControl(myRec.ThresholdArrival, lblThresholdArrival)
            ConnectControl(myRec.ThresholdDispatch, lblThresholdDispatch)

            ' Current-year totals and thresholds share one currency format; the ETS totals below
            ' use the variant with False as the second argument.
            lblTotalArrival.Format = Culture.Settings.CurrencyFormat(0, True)
            lblTotalDispatch.Format = Culture.Settings.CurrencyFormat(0, True)
            lblThresholdArrival.Format = Culture.Settings.CurrencyFormat(0, True)
            lblThresholdDispatch.Format = Culture.Settings.CurrencyFormat(0, True)

            lblTotalETS.Format = Culture.Settings.CurrencyFormat(0, False)
            lblTotalEtsPrev.Format = Culture.Settings.CurrencyFormat(0, False)

            ConnectControl(myRec.TotalEts, lblTotalETS)
            ConnectControl(myRec.TotalEtsPrev, lblTotalEtsPrev)

            ConnectControl(myRec.TotalArrivalPrev, lblTotalArrivalPrev)
            ConnectControl(myRec.TotalDispatchPrev, lblTotalDispatchPrev)
            ConnectControl(myRec.ThresholdArrivalPrev, lblThresholdArrivalPrev)
            ConnectControl(myRec.ThresholdDispatchPrev, lblThresholdDispatchPrev)

            lblTotalArrivalPrev.Format = Culture.Settings.CurrencyFormat(0, True)
            lblTotalDispatchPrev.Format = Culture.Settings.CurrencyFormat(0, True)
            lblThresholdArrivalPrev.Format = Culture.Settings.CurrencyFormat(0, True)
            lblThresholdDispatchPrev.Format = Culture.Settings.CurrencyFormat(0, True)

        End If

	End Sub

    ''' <summary>
    ''' Walks the control tree recursively and stops at a Nothing or childless container. Controls
    ''' that are not AnyEntry are searched further; AnyEntry controls are not descended into. Each
    ''' entry gets ellipsis turned on, and a tooltip with its full text when it is truncated.
    ''' </summary>
    Private Sub AutoEllipsis(ByVal container As Control)
        '10-11-2006: Check to see if any of the fields with long captions/values need to show tooltips.
        If container Is Nothing OrElse container.HasChildren = False Then
            Exit Sub
        End If
        For Each ctl As Control In container.Controls
            Dim fld As EntryControls.AnyEntry = TryCast(ctl, EntryControls.AnyEntry)
            If fld Is Nothing Then
                AutoEllipsis(ctl)
                Continue For
            Else
                fld.AutoEllipsis = True
                If fld.IsShowingEllipsis = True Then
                    SetToolTip(fld, fld.Text)
                End If
            End If
            ' fld is never Nothing here; for a LabelEntry the tooltip is set again from TextValue
            ' instead of Text.
            Dim fld2 As EntryControls.LabelEntry = TryCast(fld, EntryControls.LabelEntry)
            If fld2 IsNot Nothing Then
                fld2.AutoEllipsis = True
                If fld2.IsShowingEllipsis = True Then
                    SetToolTip(fld2, fld2.TextValue)
                End If
            End If
        Next
    End Sub

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		MyBase.OnLoad(e)

        'Calculate the maximum caption width and set the caption width of all EntryControls to this width.
        Dim loc As Culture.EU.MemberState = Context.OverallContext.MemberState

        ' The Graphics object is only used to measure caption widths and is disposed once the
        ' measuring and ellipsis pass are done.
        Dim grp As System.Drawing.Graphics = Me.CreateGraphics

        ' Both captions take the larger preferred width, so the two value boxes line up; for
        ' example widths of 80 and 110 both become 110.
        Dim maxCaptionWidth As Integer = Math.Max(fldDeclarant.PreferredCaptionWidth(grp), fldOrganisation.PreferredCaptionWidth(grp))
        fldDeclarant.CaptionWidth = maxCaptionWidth
        fldOrganisation.CaptionWidth = maxCaptionWidth

        ' Runs after the caption widths change, because whether a field shows an ellipsis depends
        ' on the space left for its value.
        AutoEllipsis(Me)

        grp.Dispose()

        ' A "#" in the information caption becomes a line break. Extra captions without a
        ' translation are set to Nothing so they add no text.
        Dim fulltext As String = ResourceManager.GetCaption("PsiInformation", ContextName).Replace("#", Environment.NewLine)
        Dim extra1 As String = ResourceManager.GetCaption("PsiExtra1", ContextName)
        Dim extra2 As String = ResourceManager.GetCaption("PsiExtra2", ContextName)
        If ResourceManager.NoTranslation(extra1) = True Then
            extra1 = Nothing
        End If
        If ResourceManager.NoTranslation(extra2) = True Then
            extra2 = Nothing
        End If
        If ResourceManager.NoTranslation(fulltext) = True Then
            ' Fallback when the main caption is untranslated: the extras are joined with a space
            ' and trimmed. If only PsiExtra1 exists, its text stands alone with no trailing space.
            fulltext = String.Concat(extra1, " ", extra2).Trim
        End If

        ' The literal two-character sequence \n is also turned into a line break, alongside the
        ' "#" replacement above.
        Me.txtInfo.Text = fulltext.Replace("\n", vbCrLf)

        ' Fixed to two field spacings, the two-line height the Layout handler preserves by setting
        ' only the width.
        txtInfo.Height = Gui.LayoutManager.FieldSpacing * 2

        txtInfo.BorderStyle = BorderStyle.FixedSingle
        ' If the final text still counts as untranslated, the box is hidden and removed from the
        ' layout.
        If ResourceManager.NoTranslation(txtInfo.Text) = True Then
            txtInfo.Visible = False
            PanelContents.Controls.Remove(txtInfo)
        Else
            'autoscroll bar
            If txtInfo.Lines.Length >= 2 Then
                ' A vertical scroll bar is added from two lines upward, since the box only shows
                ' about two lines.
                txtInfo.ScrollBars = ScrollBars.Vertical
            End If
        End If

        ' Shrinks the form after the optional removals above, so removed panels leave no gap.
        ShrinkToFit(True)

        Me.ActiveControl = fldDeclarant
    End Sub

	Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        ' Only in Add mode: focus goes to the control of the field in error, or to the declarant
        ' number when no field is in error. This is set before the base handler runs.
        If Actor.Mode = ActorX.Mode.Add Then
            'Force focus in the declarant number.
            If myFieldSet.FieldInError Is Nothing Then
                Me.ActiveControl = Me.fldDeclarant
            Else
                Me.ActiveControl = myFieldSet.Field(myFieldSet.FieldInError).Control
            End If
        End If
        MyBase.OnActivated(e)
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Runs after every evaluation of the record; the OK button is enabled only while the whole
    ''' record is valid.
    ''' </summary>
    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        Me.Message = FieldSetErrorMessage(myFieldSet, ContextName) 'centralised rules

        Me.OkButton.Enabled = isValid
        ' Each year label mirrors the visibility of its total, so a hidden total also hides its
        ' year.
        Me.lblYearArrival.Visible = Me.lblTotalArrival.Visible
        Me.lblYearArrivalPrev.Visible = Me.lblTotalArrivalPrev.Visible
        Me.lblYearDispatch.Visible = Me.lblTotalDispatch.Visible
        Me.lblYearDispatchPrev.Visible = Me.lblTotalDispatchPrev.Visible
        Me.lblYearEts.Visible = Me.lblTotalETS.Visible
        Me.lblYearEtsPrev.Visible = Me.lblTotalEtsPrev.Visible

        ' Current and previous years come from the latest year info and are formatted with the
        ' invariant culture, so Y and Y-1 appear without group separators.
        Dim CurrYear As String = Context.OverallContext.LatestYearInfo.Year.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim PrevYear As String = (Context.OverallContext.LatestYearInfo.Year - 1).ToString(Globalization.CultureInfo.InvariantCulture)

        Me.lblYearArrival.TextValue = CurrYear
        Me.lblYearArrivalPrev.TextValue = PrevYear

        Me.lblYearDispatch.TextValue = CurrYear
        Me.lblYearDispatchPrev.TextValue = PrevYear

        Me.lblYearEts.TextValue = CurrYear
        Me.lblYearEtsPrev.TextValue = PrevYear

        ' A total is painted red when its value exceeds the field's MaxValue, otherwise in the
        ' normal text colour; absent fields are skipped. The other three totals use the same rule.
        If Me.myFieldSet.TotalArrival Is Nothing = False Then
            If Me.myFieldSet.TotalArrival.Value > Me.myFieldSet.TotalArrival.MaxValue Then
                Me.lblTotalArrival.ForeColor = Color.Red
            Else
                Me.lblTotalArrival.ForeColor = SystemColors.ControlText
            End If
        End If

        If Me.myFieldSet.TotalDispatch Is Nothing = False Then
            If Me.myFieldSet.TotalDispatch.Value > Me.myFieldSet.TotalDispatch.MaxValue Then
                Me.lblTotalDispatch.ForeColor = Color.Red
            Else
                Me.lblTotalDispatch.ForeColor = SystemColors.ControlText
            End If
        End If

        If Me.myFieldSet.TotalArrivalPrev Is Nothing = False Then
            If Me.myFieldSet.TotalArrivalPrev.Value > Me.myFieldSet.TotalArrivalPrev.MaxValue Then
                Me.lblTotalArrivalPrev.ForeColor = Color.Red
            Else
                Me.lblTotalArrivalPrev.ForeColor = SystemColors.ControlText
            End If
        End If

        If Me.myFieldSet.TotalDispatchPrev Is Nothing = False Then
            If Me.myFieldSet.TotalDispatchPrev.Value > Me.myFieldSet.TotalDispatchPrev.MaxValue Then
                Me.lblTotalDispatchPrev.ForeColor = Color.Red
            Else
                Me.lblTotalDispatchPrev.ForeColor = SystemColors.ControlText
            End If
        End If

        ' The record's own message is cleared after the form message has been built from the
        ' record's errors.
        myFieldSet.Message = String.Empty

    End Sub

    ''' <summary>
    ''' On leaving the email box, a field that reports itself empty while its Value still holds
    ''' characters is marked not empty and invalid, then redisplayed.
    ''' </summary>
    Private Sub fldContactEmail_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles fldContactEmail.Leave
        If Me.myFieldSet.ContactEmail Is Nothing = False Then
            With Me.myFieldSet.ContactEmail
                If .IsEmpty = True AndAlso .Value Is Nothing = False AndAlso .Value.Length > 0 Then
                    .IsValid = False
                    .IsEmpty = False
                    .Control.UpdateDisplay()
                End If
            End With
        End If
    End Sub

#End Region

End Class

End Namespace
