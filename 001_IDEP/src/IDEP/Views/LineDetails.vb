' Shows and edits one declaration line, either a normal line from a LineActor or the line inside a
' model record from a LineModelActor. The constructors pick the LineRecord, adjust captions for
' the member state, join the currency picker to a value panel and bind each record field to its
' control. Load then places the header labels, aligns the captions and sizes the form. Each
' evaluation of the record raises Evaluated, which refreshes the validity label, tooltips,
' messages and the keyword button. When a model record swaps its inner line, FieldSetChanged
' rebuilds the control tree through ResetForm and repeats the binding, caption alignment and
' sizing.
Option Explicit On 

Imports LayoutManager = Gui.LayoutManager

Imports IDEP.Context

Imports Common.FieldMaps
Imports IDEP.FieldSets
Imports IDEP.Actors

Namespace IDEP.Views
    ''' <summary>
    ''' Details view for one line. The flag _isModel, taken from the record rather than from the
    ''' actor type, chooses between the line header (period, flow, type, change date) and the model
    ''' header (model name, description, flow) in Load, OnUpdateView and Layout.
    ''' </summary>
    Public Class LineDetails

        ''' <summary>
        ''' Holds whichever actor the constructor received. Mode is read from it for focus,
        ''' navigation, F2 handlers and the completer.
        ''' </summary>
        Private myActor As ActorX.ActorBase
        ''' <summary>
        ''' Set only by the LineActor constructor and stays Nothing for model lines. UpdateLineView,
        ''' IssueWarnings and the four navigation handlers use it; those handlers are wired only
        ''' when _isModel is false.
        ''' </summary>
        Private myLineActor As LineActor
        ''' <summary>
        ''' Declared WithEvents, so assigning a new record in FieldSetChanged moves the Evaluated
        ''' and UnitQualifierChanged handlers from the old record to the new one without extra
        ''' AddHandler calls.
        ''' </summary>
        Private WithEvents myFieldSet As LineRecord
        ''' <summary>
        ''' Set only by the LineModelActor constructor. Its FieldSetChanged event rebuilds the form,
        ''' and its Evaluated event combines model and line validity.
        ''' </summary>
        Private WithEvents myModelRecord As LineModelRecord
        ''' <summary>
        ''' Copied from LineRecord.IsLineModel once in each constructor. It decides which header
        ''' controls are shown, whether pckFormulaName is bound or removed, and how Layout places
        ''' the currency label.
        ''' </summary>
        Private _isModel As Boolean
        ''' <summary>
        ''' Load sets it for model records outside Add mode, and ResetForm sets it after its first
        ''' connect. Later rebuilds therefore skip reconnecting the F2 handlers of PanelContents.
        ''' </summary>
        Private _handlersAdded As Boolean ' true if all control event handlers have been added.

        ''' <summary>
        ''' Created lazily in ConnectControls the first time the partner VAT field binds, and then
        ''' hosted inside pckPartnerVat. Because the field is declared WithEvents,
        ''' btnAddPartner_Click stays attached once the button exists.
        ''' </summary>
        Private WithEvents btnAddPartner As Gui.Controls.FlatButton
        ''' <summary>
        ''' Keyword and transposition tooltips for btnKeyword. ConnectControls loads them and leaves
        ''' Nothing when no translation exists. GiveKeywordButtonCorrectImage applies one of them
        ''' when the button changes mode.
        ''' </summary>
        Private _tipKeyword As String
        Private _tipTrans As String

        ''' <summary>
        ''' Argument 0 is the change date, shown as two-digit day, month, four-digit year, then
        ''' 24-hour hours and minutes. Argument 1 is the user name. UpdateLineView lower-cases that
        ''' name with the invariant culture before formatting.
        ''' </summary>
        Private Const ChangeDateFormat As String = "{0:dd/MM/yyyy HH:mm} {1}"
        ''' <summary>
        ''' Pixel gap between the goods code or additional code, the keyword button and the
        ''' add-chapter button. LayoutForm also adds it to the width of pnlCN8 so both buttons fit
        ''' inside that panel.
        ''' </summary>
        Private Const SpectacleSpacing As Integer = 6

        ''' <summary>
        ''' Builds the designer controls only, with no actor or record. No binding, caption tweak or
        ''' gluing runs here.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call below.

        End Sub

        ' The line-details for normal lines.
        Public Sub New(ByVal actor As LineActor, ByVal listActor As ActorX.ListActor)
            ' The order matters. ExFR_NoMoreStatisticalValue sets caption texts before SetupForm
            ' runs. GlueFields must see the record's fields to choose a value panel.
            ' ConnectControls runs last, once the glued panel is in place.
            MyBase.New(actor, listActor)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call below.
            RestoreMode = ViewX.RestoreKind.Location

            ' With a Nothing actor, every record-dependent step is skipped and the form keeps only
            ' its designer state.
            If actor IsNot Nothing Then
                myLineActor = actor
                myActor = actor
                myFieldSet = myLineActor.LineRecord
                _isModel = myFieldSet.IsLineModel

                ' Reads HeaderContext.Year with no null check, so this needs a record with a
                ' header context.
                ExFR_NoMoreStatisticalValue()

                SetupForm()
                Ex_TweakPartnerCountry()
                GlueFields()
                ConnectControls(myFieldSet)
                Tag = "doemaar"
            End If
        End Sub

        ' The line-details for Model-Model lines.
        Public Sub New(ByVal actor As LineModelActor, ByVal listActor As ActorX.ListActor)
            ' Same sequence as the normal-line constructor, except that the record comes from the
            ' model record's LineRecord and the model-only controls are bound at the end.
            MyBase.New(actor, listActor)

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call below.
            RestoreMode = ViewX.RestoreKind.Location

            If actor IsNot Nothing Then
                myActor = actor
                myModelRecord = actor.FieldSet
                ' The model record owns the line record shown here. FieldSetChanged later replaces
                ' myFieldSet with the model record's current LineRecord.
                myFieldSet = myModelRecord.LineRecord
                _isModel = myFieldSet.IsLineModel

                ExFR_NoMoreStatisticalValue()

                SetupForm()
                Ex_TweakPartnerCountry()
                GlueFields()
                ConnectControls(myFieldSet)
                ' Binds model flow, model name and model description. These controls are only laid
                ' out in the model branch of Load.
                ConnectModelControls(myModelRecord)
                Tag = "doemaar"
            End If
        End Sub

        ''' <summary>
        ''' The partner country caption and tooltip are looked up with the field name and a context
        ''' of the return flow name followed by "Line", so each flow can have its own wording. Each
        ''' text replaces the designer text only when a translation exists. Nothing happens when the
        ''' record has no partner country field or no header context. FieldSetChanged calls this
        ''' again after rebinding.
        ''' </summary>
        Private Sub Ex_TweakPartnerCountry()
            If myFieldSet.PartnerCountry IsNot Nothing AndAlso myFieldSet.HeaderContext IsNot Nothing Then
                Dim partnerCountryCaption As String = Localisation.ResourceManager.GetCaption("PartnerCountry", _
                    myFieldSet.HeaderContext.ReturnFlow.ToString & "Line")
                If Not Localisation.ResourceManager.NoTranslation(partnerCountryCaption) Then
                    pckPartnerCountry.Text = partnerCountryCaption
                End If
                Dim partnerCountryToolTip As String = Localisation.ResourceManager.GetToolTip("PartnerCountry", _
                                    myFieldSet.HeaderContext.ReturnFlow.ToString & "Line")
                If Not Localisation.ResourceManager.NoTranslation(partnerCountryToolTip) Then
                    SetToolTip(pckPartnerCountry, partnerCountryToolTip)
                End If
            End If
        End Sub

        ''' <summary>
        ''' For FR with a header year of 2006 or later (2005 stays unchanged), the two invoice-value
        ''' captions are replaced by the texts "Value" and "ValueForeign". Other member states and
        ''' years keep their designer captions.
        ''' </summary>
        Private Sub ExFR_NoMoreStatisticalValue()
            If OverallContext.MemberState = Culture.EU.MemberState.FR AndAlso myFieldSet.HeaderContext.Year >= 2006 Then
                fldInvoiceValue.Text = "Value"
                fldInvoiceValueForeign.Text = "ValueForeign"
            End If
        End Sub

        ''' <summary>
        ''' The only gluing step at present. Both constructors and ResetForm call it after the
        ''' panels are in their designed places.
        ''' </summary>
        Private Sub GlueFields()
            GlueCurrencyCode()
        End Sub

        ''' <summary>
        ''' Wraps the currency picker and one value panel in a single panel so they lay out as one
        ''' block at the picker's designed place, the picker on top and the value panel under it.
        ''' The invoice panel is preferred, then the statistical panel. No glue panel is built when
        ''' the record has neither field. Example: a 256x48 invoice panel plus a 24-high picker
        ''' gives a 256x72 glue panel.
        ''' </summary>
        Private Sub GlueCurrencyCode()
            ' The second pnl is either pnlInvoiceValue or pnlStatisticalValue
            Dim pnlX As Panel = Nothing
            ' InvoiceValue wins whenever it exists. StatisticalValue is used only when
            ' InvoiceValue is Nothing. With neither field, pnlX stays Nothing and the controls are
            ' left where they are.
            If myFieldSet.InvoiceValue Is Nothing Then
                If myFieldSet.StatisticalValue IsNot Nothing Then pnlX = pnlStatisticalValue
            Else
                pnlX = pnlInvoiceValue
            End If

            If pnlX IsNot Nothing Then
                ' The child index is read before anything is removed, because removing
                ' pckCurrency, which SetFieldOrder places just before the value panels, shifts the
                ' value panel down one place.
                Dim index As Integer = PanelContents.Controls.GetChildIndex(pnlX)
                PanelContents.Controls.Remove(pckCurrency)
                PanelContents.Controls.Remove(pnlX)
                Dim pnlGlueCurrencyCode As New Panel
                pnlGlueCurrencyCode.Name = "pnlGlueCurrencyCode"
                ' The glue panel is as wide as the value panel and as tall as both controls
                ' together. Example: a 256x48 invoice panel with a 24-high picker gives 256x72.
                pnlGlueCurrencyCode.Size = New Size(pnlX.Width, pnlX.Height + pckCurrency.Height)
                ' A rebuild (ResetForm) finds the picker at its place inside the glue panel, so the
                ' designed place is kept from the first call.
                Static place As Point = pckCurrency.Location
                pnlGlueCurrencyCode.Location = place
                pckCurrency.Location = Point.Empty
                pnlX.Location = New Point(0, pckCurrency.Height)
                pnlGlueCurrencyCode.Controls.Add(pckCurrency)
                pnlGlueCurrencyCode.Controls.Add(pnlX)
                PanelContents.Controls.Add(pnlGlueCurrencyCode)
                ' The glue panel goes back one place earlier than the value panel's old index.
                ' With the SetFieldOrder order (currency 3, invoice 4), index 4 becomes 3, which
                ' is the slot the picker had. Choosing the statistical panel (index 5) puts the
                ' glue panel at 4, after the invoice panel.
                PanelContents.Controls.SetChildIndex(pnlGlueCurrencyCode, index - 1)
            End If
        End Sub

        ''' <summary>
        ''' Sizes the entry fields to their captions and content. The Graphics object is created
        ''' from lblQualifier so that text is measured with real device metrics, and it is disposed
        ''' at the end. AutoSizeForm later sets the qualifier width again from the supplementary
        ''' units field.
        ''' </summary>
        Private Sub ResizeFields()
            Dim g As Graphics

            fldSupplementaryUnits.AutoSizeField()
            fldNetMass.AutoSizeField()
            fldInvoiceValue.AutoSizeField()
            fldInvoiceValueForeign.AutoSizeField()
            fldStatisticalValue.AutoSizeField()
            fldStatisticalValueForeign.AutoSizeField()
            fldNumberOfConsignments.AutoSizeField()
            fldDeclarantReference.AutoSizeField()
            pckCurrency.AutoSizeField()
            pckFormulaName.AutoSizeField()

            ' Room for three text lines, each font height plus 2, plus 2 pixels above and below.
            ' Example: a 13-pixel font gives 3 * 15 + 4 = 49.
            fldGoodsDescription.Height = 3 * (fldGoodsDescription.Font.Height + 2) + 2 * 2
            g = lblQualifier.CreateGraphics
            ' The measured width of eight nines is used as room for an eight-digit goods code in
            ' the form font. Caption width plus that room plus 17 pixels gives the goods code
            ' width.
            Dim numberWidth As Integer = g.MeasureString("99999999", Me.Font).ToSize.Width + 3
            fldGoodsCode.Width = fldGoodsCode.CaptionWidth + numberWidth + 17

            ' The qualifier label gets the width that Utility.CacheWidth computes from the cached
            ' unit qualifiers, measured in the form font.
            lblQualifier.Width = Utility.CacheWidth(OverallContext.CcUnitQualifiers, g, Me.Font)

            g.Dispose()
        End Sub

        ''' <summary>
        ''' Focus priority: an empty new record goes to the first field; consult mode goes to Next; a
        ''' valid record goes to the first field; otherwise the field in error gets focus, with the
        ''' first field as fallback when no such field is found. A field without a control gets no
        ''' focus.
        ''' </summary>
        Public Sub SetFocus()
            ' An empty record in Add mode counts as new. It gets the first tab stop in
            ' PanelContents, before validity is considered.
            If myActor.Mode = ActorX.Mode.Add AndAlso myFieldSet.IsEmpty Then
                SelectNextControl(PanelContents, True, True, True, True)
            ElseIf myActor.Mode = ActorX.Mode.Consult Then
                ' ActiveControl is set as well as Focus, so the Next button becomes the selected
                ' control even when Focus has no effect because the form is not yet shown.
                ActiveControl = btnNext
                btnNext.Focus()
            ElseIf myFieldSet.IsValid Then
                SelectNextControl(PanelContents, True, True, True, True)
            Else
                ' FieldInError names the failing field. Field returns that field or Nothing, and
                ' Nothing falls back to the first tab stop.
                Dim field As Validation.AnyField = myFieldSet.Field(myFieldSet.FieldInError)
                If field IsNot Nothing Then
                    If field.Control IsNot Nothing Then
                        ActiveControl = field.Control
                        field.Control.Focus()
                    End If
                Else
                    SelectNextControl(PanelContents, True, True, True, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The line record is evaluated first, with True passed, so that its Evaluated handler has
        ''' filled lblIsValid and the captions before the view labels are set. Model lines then
        ''' evaluate the model record, whose handler combines both validities. SetFocus runs last so
        ''' it sees the fresh validity and FieldInError.
        ''' </summary>
        Protected Overrides Sub OnUpdateView()
            myFieldSet.EvaluateAll(True)
            If _isModel Then
                UpdateModelView()
                myModelRecord.EvaluateAll(True)
            Else
                ' UpdateLineView writes Yes or No from IsValid. The IssueWarnings branch below can
                ' then only turn that into No.
                UpdateLineView()
                ' This statement will cause the Warnings collection in the FieldSet to be
                ' populated before the Evaluate event of the FieldSet is raised.
                If myLineActor.IssueWarnings Then
                    lblIsValid.TextValue = Localisation.Constants.No
                End If
            End If
            SetFocus()
        End Sub

        ''' <summary>
        ''' Fills the header labels from the record's HeaderContext. Aggregated lines hide the
        ''' change date, the aggregated number and the validity. Add mode hides only the change
        ''' date. Approved headers whose year uses aggregation show the aggregated line number
        ''' instead of the validity.
        ''' </summary>
        Private Sub UpdateLineView()
            Dim header As HeaderContext = myFieldSet.HeaderContext
            lblReturnType.TextValue = FormatReturnType(header.ReturnType)

            If myLineActor.Aggregated Then
                lblChangeDate.Visible = False
                lblAggregatedLineNumber.Visible = False
                lblIsValid.Visible = False
            Else
                If myActor.Mode = ActorX.Mode.Add Then
                    lblChangeDate.Visible = False
                Else
                    lblChangeDate.TextValue = String.Format(Culture.Settings.LocalCulture, ChangeDateFormat, _
                        myFieldSet.ChangeDate, myFieldSet.ChangeUser.ToLower(Globalization.CultureInfo.InvariantCulture))
                End If

                ' The two labels share the slot to the right of the category (both are attached
                ' there in Load), so exactly one of them stays visible in this branch.
                If header.IsApproved AndAlso header.YearInfo.UseAggregation Then
                    lblIsValid.Visible = False
                    lblAggregatedLineNumber.TextValue = FormatLineNumber(myFieldSet.AggregatedLineNumber)
                Else
                    lblAggregatedLineNumber.Visible = False
                End If

                If myFieldSet.IsValid Then
                    lblIsValid.TextValue = Localisation.Constants.Yes
                Else
                    lblIsValid.TextValue = Localisation.Constants.No
                End If
            End If

            lblReturnPeriod.TextValue = FormatReturnPeriod(header.ReturnPeriod)

            ' ETS returns have no flow, so that label is hidden. For LU only the origin country
            ' caption changes, using the ETS context. Other member states rename the four value
            ' fields to income and expenditure captions.
            If header.ReturnCategory = Types.ReturnCategory.ETS Then
                lblReturnFlow.Visible = False
                If OverallContext.MemberState = Culture.EU.MemberState.LU Then
                    pckOriginCountry.Text = Localisation.ResourceManager.GetCaption(LineFields.OriginCountry.ToString, "ETS")
                Else
                    fldInvoiceValue.Text = Localisation.ResourceManager.GetCaption("EtsIncomeValue")
                    fldInvoiceValueForeign.Text = Localisation.ResourceManager.GetCaption("EtsIncomeValueForeign")
                    fldStatisticalValue.Text = Localisation.ResourceManager.GetCaption("EtsExpenditureValue")
                    fldStatisticalValueForeign.Text = Localisation.ResourceManager.GetCaption("EtsExpenditureValueForeign")
                End If
            Else
                lblReturnFlow.Visible = True
                lblReturnFlow.TextValue = FormatReturnFlow(header.ReturnFlow)
            End If

            ' This overload takes the category as text plus the header year. ConnectControls uses
            ' the enum overload for the same label.
            lblReturnCategory.TextValue = FormatReturnCategory(Types.TypeConverter.ToString(header.ReturnCategory), header.Year)

            ' The currency label shows EUR when the header keeps values in euro, otherwise the
            ' local currency code. Both texts go through GetCaption.
            If header.ValuesInEuro Then
                lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption("EUR")
            Else
                lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption(OverallContext.LocalCurrencyCode)
            End If
        End Sub

        ''' <summary>
        ''' Model lines show only the currency label from the header. The other line header labels
        ''' are hidden in Load.
        ''' </summary>
        Private Sub UpdateModelView()
            If myFieldSet.HeaderContext.ValuesInEuro Then
                lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption("EUR")
            Else
                lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption(OverallContext.LocalCurrencyCode)
            End If
        End Sub

        ''' <summary>
        ''' Acts only when the form itself is the affected control, or when AutoSizeForm calls it
        ''' with Nothing. Layouts raised for child controls are ignored. The currency label is
        ''' aligned with the top row of the header, which differs between model and line layouts.
        ''' </summary>
        Private Sub LineDetails_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs) Handles Me.Layout
            If e Is Nothing OrElse Me.Equals(e.AffectedControl) Then
                If _isModel Then
                    lblCurrencyCode.Top = fldDescription.Top
                Else
                    lblCurrencyCode.Top = lblReturnFlow.Top
                End If

                If pnlNavigation.Visible Then
                    ' Example: with the OK button at left 150 and a navigation panel 140 wide, 150
                    ' < 160, so the navigation goes to a second row under the OK button.
                    ' TwoButtonsRows makes the form grow by button height plus 8 only on the first
                    ' switch, so repeated layouts do not keep growing it.
                    If OkButton.Left < pnlNavigation.Width + 20 Then
                        If Not TwoButtonsRows Then Me.Height = Me.Height + (OkButton.Height + 8)
                        TwoButtonsRows = True
                        pnlNavigation.Top = OkButton.Top + OkButton.Height + 8
                        pnlNavigation.Left = OkButton.Left
                    Else
                        TwoButtonsRows = False
                        ' With enough room, the navigation panel is attached to the left of the OK
                        ' button on the same row, and the second-row flag is cleared.
                        LayoutManager.Position(pnlNavigation, OkButton, LayoutManager.AttachPosition.Left)
                    End If
                End If

                ' The whole content panel is laid out again before the small nudges below, so the
                ' nudges are applied to fresh positions.
                LayoutForm()

                If OverallContext.MemberState = Culture.EU.MemberState.FR Then
                    btnKeyword.Top += 2
                Else
                    btnKeyword.Top += 3
                End If

                ' Widening pnlCN8 here comes on top of the widening done in LayoutForm.
                pnlCN8.Width += 7
            End If
        End Sub

        ''' <summary>
        ''' Model lines pass pckFormulaName as a second argument to LayoutContainer. Normal lines
        ''' have already lost that control in ConnectControls.
        ''' </summary>
        Private Sub LayoutForm()
            If _isModel Then
                LayoutManager.LayoutContainer(PanelContents, pckFormulaName)
            Else
                LayoutManager.LayoutContainer(PanelContents)
            End If
            'pnlCN8 is te smal door 3 pixels
            pnlCN8.Width += 3

            'pnlCN8 smal door 6 pixels
            pnlCN8.Width += btnAddChapter.Width + SpectacleSpacing

            ' Button placement comes after the container layout, because it reads the final
            ' positions of the goods code and additional code controls.
            LayoutSpectacles()
        End Sub

        ''' <summary>
        ''' The keyword button is shown only when the CN8 code field exists and is both enabled and
        ''' visible. It is placed to the right of the additional code picker when that field exists,
        ''' is enabled and is visible, and otherwise to the right of the goods code. Example: a
        ''' goods code at left 0 and width 120 puts the keyword button at left 126. The add-chapter
        ''' button always follows the keyword button by the same gap, 2 pixels lower.
        ''' </summary>
        Private Sub LayoutSpectacles()
            If myFieldSet IsNot Nothing Then
                If myFieldSet.CN8Code Is Nothing Then
                    btnKeyword.Visible = False
                Else
                    btnKeyword.Visible = myFieldSet.CN8Code.Enabled AndAlso myFieldSet.CN8Code.Visible
                End If

                If btnKeyword.Visible Then
                    If myFieldSet.AdditionalCode Is Nothing Then
                        btnKeyword.Left = fldGoodsCode.Left + fldGoodsCode.Width + SpectacleSpacing
                        btnKeyword.Top = fldGoodsCode.Top + 2
                    ElseIf myFieldSet.AdditionalCode.Enabled AndAlso myFieldSet.AdditionalCode.Visible Then
                        btnKeyword.Left = pckAdditionalCode.Left + pckAdditionalCode.Width + SpectacleSpacing
                        btnKeyword.Top = pckAdditionalCode.Top + 1
                    Else
                        btnKeyword.Left = fldGoodsCode.Left + fldGoodsCode.Width + SpectacleSpacing
                        btnKeyword.Top = fldGoodsCode.Top + 2
                    End If

                    btnAddChapter.Left = btnKeyword.Left + btnKeyword.Width + SpectacleSpacing
                    btnAddChapter.Top = btnKeyword.Top + 2
                End If
            End If
        End Sub

        ''' <summary>
        ''' Forces one layout pass, then puts the qualifier under the supplementary units field, its
        ''' text right-aligned, in a panel of twice the height (24 becomes 48). It sizes the form to
        ''' the left column plus the supplementary column, with 8 pixels under the column. After that
        ''' it lays out again and widens the client area if the top group needs more room.
        ''' </summary>
        Private Sub AutoSizeForm()
            LineDetails_Layout(Nothing, Nothing)
            ' An empty left column means no real layout has happened yet. The form then only gets
            ' the top box width and a fixed height of 50.
            If pnlLeftColumn.Size.Equals(Size.Empty) Then
                ' At this time, pnlLeftColumn appears to be in Design Mode
                SetSize(TopBoxWidth, 50)
            Else
                ' The supplementary panel is twice the field height so the qualifier label fits
                ' below the field, for example 24 becomes 48.
                pnlSupplementaryUnits.Height = 2 * fldSupplementaryUnits.Height
                lblQualifier.Width = fldSupplementaryUnits.Width - 17
                lblQualifier.Location = New Point(fldSupplementaryUnits.Left, fldSupplementaryUnits.Bottom)
                lblQualifier.TextAlign = ContentAlignment.TopRight

                Dim width As Integer
                Dim height As Integer

                ' calculate width and height of the forms contents
                width = pnlLeftColumn.Left + pnlLeftColumn.Width + LayoutManager.HorizontalSpacing + pnlSupplementaryUnits.Width + LayoutManager.HorizontalSpacing
                ' Width is the left column's right edge, the supplementary panel and two
                ' horizontal gaps. Example: left 8, width 376, gap 8 and panel 392 give 8 + 376 +
                ' 8 + 392 + 8 = 792. Height is the column bottom plus 8 pixels.
                height = pnlLeftColumn.Top + pnlLeftColumn.Height + 2 * 4

                ' resize form to fit contents
                SetSize(width, height)

                ' then lay out the contents
                LayoutForm()

                ' if setting the form's size did not accommodate for the GroupButtons underneath
                ' the contenst, get the form's width to the size of the GroupTop.
                ShrinkToFit(True, False)
                ' TopBoxWidth includes hidden-control filtering and spacing. The client area only
                ' ever grows here and is never narrowed to it.
                width = TopBoxWidth()
                If width > ClientWidth Then ClientWidth = width
            End If
        End Sub

        ''' <summary>
        ''' The qualifier stays 17 pixels narrower than the supplementary units field, as AutoSizeForm
        ''' made it, also when the field's caption is aligned later (once the field shows).
        ''' </summary>
        Private Sub fldSupplementaryUnits_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles fldSupplementaryUnits.Resize
            ' Example: a field 200 wide gives a 183-wide qualifier label.
            lblQualifier.Width = fldSupplementaryUnits.Width - 17
        End Sub

        ''' <summary>
        ''' For model lines a false HasChanges on the model record takes the inner line record's
        ''' flag, so an edit made only to line fields counts as a model change when the base cancel
        ''' logic checks it. A model record already marked changed is left as it is.
        ''' </summary>
        Protected Overrides Sub OnCancelClick()
            If _isModel AndAlso Not myModelRecord.HasChanges Then
                myModelRecord.HasChanges = myModelRecord.LineRecord.HasChanges
            End If
            MyBase.OnCancelClick()
        End Sub

        ''' <summary>
        ''' Connected as the F2 handler of the goods code in Load. It opens the CN8 browser at the
        ''' current code and header year and registers FillInCN8Code to receive the chosen code.
        ''' </summary>
        Private Sub StartCN8Selection(ByVal sender As Object, ByVal e As System.EventArgs)
            CN8.Browser.StartSelection(myFieldSet.CN8Code.Value, myFieldSet.HeaderContext.Year, AddressOf FillInCN8Code)
        End Sub

        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
            ' Unregisters the same callback that StartCN8Selection and KeywordSearch registered,
            ' so the browser no longer calls into this closed form.
            CN8.Browser.EndSelection(AddressOf FillInCN8Code)
            ' The list actor is taken first: Mono disposes a closed MDI child (and so its actor)
            ' inside the base OnClosed.
            Dim listActor As ActorX.ListActor = myActor.ListActor
            MyBase.OnClosed(e)

            ' This refresh is needed so that after the lines are edited from the
            ' Error mode selection of the LineList, the caption will then say 'Yes'
            ' instead of 'No'.
            If Not _isModel Then
                ' Only normal lines refresh the line list, and only when it is in error mode; a
                ' list that is not in error mode is left as it is.
                Dim la As LineListActor = listActor
                If la.ErrorMode Then la.RefreshList(False)
            End If
        End Sub

        ''' <summary>
        ''' Writes the chosen code through the bound field rather than the control text, so
        ''' validation and the Evaluated handler run. The goods code becomes the active control,
        ''' Show brings the form back, and the result True is returned to the browser.
        ''' </summary>
        Private Function FillInCN8Code(ByVal code As String) As Boolean
            CType(fldGoodsCode.Field, Validation.TextField).Value = code
            ActiveControl = fldGoodsCode
            Show()
            Return True
        End Function

        ''' <summary>
        ''' Runs once after the constructor. It wires navigation and F2 handlers, places the header
        ''' labels for the line or model layout, sets the dropdown buttons, aligns captions with
        ''' temporary padding and finally sizes the form. The steps build on each other: captions
        ''' must be final before ResizeFields, and AutoSizeForm needs everything else in place.
        ''' </summary>
        Private Sub LineDetails_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            lblCurrencyCode.Visible = False

            ' Navigation exists only for saved normal lines. Each button's Tag gets its localised
            ' caption, which OnKeyDown searches for an Alt mnemonic. KeyPreview lets the form see
            ' those keys before the focused field does.
            If myActor.Mode <> ActorX.Mode.Add AndAlso Not _isModel Then
                AddHandler btnFirst.Click, New System.EventHandler(AddressOf Me.btnFirst_Click)
                AddHandler btnPrevious.Click, New System.EventHandler(AddressOf Me.btnPrevious_Click)
                AddHandler btnNext.Click, New System.EventHandler(AddressOf Me.btnNext_Click)
                AddHandler btnLast.Click, New System.EventHandler(AddressOf Me.btnLast_Click)
                btnFirst.Tag = Localisation.ResourceManager.GetCaptionUI("First", ContextName)
                btnPrevious.Tag = Localisation.ResourceManager.GetCaptionUI("Previous", ContextName)
                btnNext.Tag = Localisation.ResourceManager.GetCaptionUI("Next", ContextName)
                btnLast.Tag = Localisation.ResourceManager.GetCaptionUI("Last", ContextName)
                KeyPreview = True
            Else
                pnlNavigation.Visible = False
            End If

            ' Consult mode gets no F2 lookups. The supplementary units and net mass fields are
            ' connected one by one because they sit inside a panel.
            If myActor.Mode <> ActorX.Mode.Consult Then
                Utility.ConnectF2Handlers(PanelContents.Controls)

                Utility.ConnectF2Handler(fldSupplementaryUnits)
                Utility.ConnectF2Handler(fldNetMass)
                ' Denmark has special StatisticalValue logic.
                If OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    ' For DK, and for LU with an ETS line, the statistical value gets no dropdown
                    ' and no F2 handler. In all other cases both statistical value fields get F2.
                    ' The model-actor case never passes the LU check, because that check requires
                    ' a LineActor.
                    fldStatisticalValue.DropDownButton = False
                ElseIf OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso TypeOf myActor Is LineActor AndAlso CType(myActor, LineActor).LineRecord IsNot Nothing AndAlso CType(myActor, LineActor).LineRecord.HeaderContext IsNot Nothing AndAlso CType(myActor, LineActor).LineRecord.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
                    fldStatisticalValue.DropDownButton = False
                Else
                    Utility.ConnectF2Handler(fldStatisticalValue)
                    Utility.ConnectF2Handler(fldStatisticalValueForeign)
                End If
                Utility.ConnectF2Handler(fldGoodsCode)
                ' Besides the generic F2 handling, F2 on the goods code also opens the CN8 browser
                ' through StartCN8Selection.
                AddHandler fldGoodsCode.F2, New EntryControls.AnyEntry.F2EventHandler(AddressOf Me.StartCN8Selection)
                ' For model records outside Add mode, ResetForm must not reconnect the content
                ' panel's F2 handlers after a record swap, since they were connected just above.
                If _isModel And Not (myActor.Mode = ActorX.Mode.Add) Then _handlersAdded = True
            End If

            Dim g As Graphics = CreateGraphics()
            lblReturnPeriod.AddColon()
            lblReturnFlow.AddColon()
            lblReturnCategory.AddColon()
            lblChangeDate.AddColon()
            lblIsValid.AddColon()
            lblAggregatedLineNumber.AddColon()
            lblReturnType.AddColon()

            lblIsValid.ShrinkToFit(g)
            lblIsValid.Width += 12

            ' The change date label is filled with a sample of the current time and a fixed user
            ' so its width is measured on a realistic text. The saved text is put back once all
            ' labels are placed.
            Dim chBackup As String = lblChangeDate.TextValue
            lblChangeDate.TextValue = String.Format(Culture.Settings.LocalCulture, ChangeDateFormat, DateTime.Now, "testuser")

            If Not _isModel Then
                fldReturnFlow.Visible = False
                fldModelName.Visible = False
                fldDescription.Visible = False

                ' Line header layout: period above flow, category and type to their right,
                ' validity right of the category, and change date below the validity. The currency
                ' label goes to the right edge of GroupTop, and the group height fits two label
                ' rows.
                LayoutManager.Spacing = LayoutManager.SpacingMode.Tight
                lblReturnPeriod.MatchWidths(lblReturnFlow, g)
                LayoutManager.Position(lblReturnPeriod, GroupTop, LayoutManager.AttachPosition.TopLeft)
                LayoutManager.Position(lblReturnFlow, lblReturnPeriod, LayoutManager.AttachPosition.Below)

                lblReturnType.MatchWidths(lblReturnCategory, g)
                LayoutManager.Position(lblReturnCategory, lblReturnPeriod, LayoutManager.AttachPosition.Right)
                LayoutManager.Position(lblReturnType, lblReturnFlow, LayoutManager.AttachPosition.Right)

                ' The aggregated line number label is sized to a five-digit value, then its own
                ' text is restored, so any line number up to 99999 fits.
                Dim navigationHackText As String = lblAggregatedLineNumber.TextValue
                lblAggregatedLineNumber.TextValue = "99999"
                lblAggregatedLineNumber.ShrinkToFit(g)
                lblAggregatedLineNumber.TextValue = navigationHackText

                lblChangeDate.ShrinkToFit(g)

                LayoutManager.Position(lblIsValid, lblReturnCategory, LayoutManager.AttachPosition.Right)

                ' In Add mode the change date is hidden later, so it only shrinks to its text.
                ' Otherwise it takes the same width as the validity label above it.
                If myActor.Mode = ActorX.Mode.Add Then
                    lblChangeDate.ShrinkToFit(g)
                Else
                    lblChangeDate.MatchWidths(lblIsValid, g)
                End If

                LayoutManager.Position(lblChangeDate, lblIsValid, LayoutManager.AttachPosition.Below)

                lblCurrencyCode.Top = lblReturnFlow.Top
                ' Example: a 500-wide group, 60-wide label and 8-pixel margin give left 500 - 60 -
                ' 8 - 1 = 431.
                lblCurrencyCode.Left = GroupTop.Width - lblCurrencyCode.Width - LayoutManager.HorizontalMargin(GroupTop) - 1

                LayoutManager.Position(lblAggregatedLineNumber, lblReturnCategory, LayoutManager.AttachPosition.Right)
                ' GroupTop ends one vertical margin below the flow row, the lower of the two
                ' header rows.
                GroupTop.Height = lblReturnFlow.Top + lblReturnFlow.Height + LayoutManager.VerticalMargin(GroupTop)
            Else
                ' Model header layout: model name and description on the left, flow and validity
                ' to their right, and category at the far right. The labels that belong only to
                ' saved lines are hidden.
                lblReturnPeriod.Visible = False
                lblReturnFlow.Visible = False
                lblChangeDate.Visible = False
                lblAggregatedLineNumber.Visible = False

                LayoutManager.Spacing = LayoutManager.SpacingMode.Normal

                fldModelName.MatchCaptions(fldDescription, g)
                fldReturnFlow.MatchCaptions(lblIsValid, g)

                lblReturnCategory.ShrinkToFit(g)

                ' position controls in the proper order
                LayoutManager.Position(fldModelName, GroupTop, LayoutManager.AttachPosition.TopLeft)
                ' The caption widths were matched in pairs just before this, so fields attached
                ' below or to the right line up in columns.
                LayoutManager.Position(fldDescription, fldModelName, LayoutManager.AttachPosition.Below)
                LayoutManager.Position(fldReturnFlow, fldModelName, LayoutManager.AttachPosition.Right)
                LayoutManager.Position(lblIsValid, fldDescription, LayoutManager.AttachPosition.Right)
                ' the groupbox captions together define a cosy rectangle
                fldReturnFlow.Left = lblIsValid.Left
                ' The flow field moves to the validity label's left edge so the two right-hand
                ' controls start in the same column.
                LayoutManager.Position(lblReturnCategory, lblIsValid, LayoutManager.AttachPosition.Right)

                GroupTop.Height = fldDescription.Top + fldDescription.Height + LayoutManager.VerticalMargin(GroupTop)

                ' check the tab order of the fields
                fldModelName.TabIndex = 0
                ' Tab order follows reading order: model name, then flow, then description.
                fldReturnFlow.TabIndex = 1
                fldDescription.TabIndex = 2

                lblReturnType.Visible = False
            End If

            lblChangeDate.TextValue = chBackup

            ' A category caption marked not applicable is taken out of its parent entirely, so
            ' hiding it later cannot bring it back into layout.
            If Localisation.ResourceManager.NotApplicable(lblReturnCategory.Text) Then
                lblReturnCategory.Parent.Controls.Remove(lblReturnCategory)
            End If

            fldSupplementaryUnits.DropDownButton = True
            fldNetMass.DropDownButton = True
            ' by default, StatisticValue still has the dropdown, except for DK and LU ETS
            If OverallContext.MemberState = Culture.EU.MemberState.DK Then
                ' Repeats the DK and LU ETS rule from the F2 setup, here also for the foreign
                ' statistical value. Any F2 handler connected earlier is not touched.
                fldStatisticalValue.DropDownButton = False
                fldStatisticalValueForeign.DropDownButton = False
            ElseIf OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso TypeOf myActor Is LineActor AndAlso CType(myActor, LineActor).LineRecord IsNot Nothing AndAlso CType(myActor, LineActor).LineRecord.HeaderContext IsNot Nothing AndAlso CType(myActor, LineActor).LineRecord.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
                fldStatisticalValue.DropDownButton = False
                fldStatisticalValueForeign.DropDownButton = False
            Else
                fldStatisticalValue.DropDownButton = True
                fldStatisticalValueForeign.DropDownButton = True
            End If
            fldGoodsCode.DropDownButton = True

            ResizeFields()
            g.Dispose()

            ' try to sync the captionwidth of NetMass and OptionalNetMass
            Dim tmp As String
            ' For the caption alignment only, the net mass caption is set to the longer of its
            ' normal and optional captions, so the aligned width fits either text. Example:
            ' lengths 10 and 19 pick the optional caption. The saved caption is restored right
            ' after AlignCaptions.
            tmp = fldNetMass.Text
            Dim netmass As String
            Dim optionaltmp As String
            netmass = Localisation.ResourceManager.GetCaptionUI("NetMass", ContextName)
            optionaltmp = Localisation.ResourceManager.GetCaptionUI("OptionalNetMass", ContextName)
            If netmass IsNot Nothing AndAlso optionaltmp IsNot Nothing Then
                If netmass.Length > optionaltmp.Length Then
                    fldNetMass.Text = netmass
                Else
                    fldNetMass.Text = optionaltmp
                End If
            End If

            ' sync the uncolonized caption widths of the value fields
            Dim colon() As Char = {"?"c, "*"c}
            ' Captions holding the '?' or '*' placeholder, which the Evaluated handler later
            ' replaces with the currency code, get three '@' characters during alignment. This
            ' reserves room about the size of a three-letter code. TrimEnd removes them
            ' afterwards.
            If fldInvoiceValue.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValue.Text += "@@@"
            If fldStatisticalValue.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValue.Text += "@@@"
            If fldInvoiceValueForeign.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValueForeign.Text += "@@@"
            If fldStatisticalValueForeign.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValueForeign.Text += "@@@"
            LayoutManager.AlignCaptions(PanelContents)
            fldNetMass.Text = tmp
            If fldInvoiceValue.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValue.Text = fldInvoiceValue.Text.TrimEnd("@"c)
            If fldStatisticalValue.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValue.Text = fldStatisticalValue.Text.TrimEnd("@"c)
            If fldInvoiceValueForeign.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValueForeign.Text = fldInvoiceValueForeign.Text.TrimEnd("@"c)
            If fldStatisticalValueForeign.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValueForeign.Text = fldStatisticalValueForeign.Text.TrimEnd("@"c)

            ' The add-partner button sits inside the partner VAT picker, left of a scroll-bar
            ' width, with a 3-pixel margin and 2 pixels from the top. Example: a picker 200 wide,
            ' a 19-wide button and a 17-pixel scroll bar give left 161.
            If btnAddPartner IsNot Nothing Then btnAddPartner.Location = New System.Drawing.Point(pckPartnerVat.Width - btnAddPartner.Size.Width - 3 - SystemInformation.VerticalScrollBarWidth, CType(2, Integer))

            ' Tab order across the three main regions: header, contents, then buttons.
            GroupTop.TabIndex = 0
            PanelContents.TabIndex = 1
            GroupButtons.TabIndex = 2

            ' The add-chapter button shares the add image of the menus. Its Tag names the button,
            ' and its tooltip stays Nothing when no translation exists.
            btnAddChapter.Image = MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Add)
            btnAddChapter.Tag = "AddChapter"
            Dim tipAddChapter As String = Localisation.ResourceManager.GetToolTip("AddChapter", ContextName)
            If Localisation.ResourceManager.NoTranslation(tipAddChapter) Then tipAddChapter = Nothing
            SetToolTip(btnAddChapter, tipAddChapter)

            ' Sizing comes last because it depends on the final captions, widths and visibility
            ' set above.
            AutoSizeForm()
        End Sub


        ''' <summary>
        ''' Walks all GroupTop children and keeps the largest right edge of the visible ones, using
        ''' the function name as the accumulator starting at 0. One horizontal gap is added to the
        ''' result. Example: visible controls ending at 300 and 420 give 420 plus the gap. An empty
        ''' group returns just the gap.
        ''' </summary>
        Private Function TopBoxWidth() As Integer
            Dim t As Integer
            Dim c As Control

            For Each c In GroupTop.Controls
                t = c.Left + c.Width
                If c.Visible AndAlso t > TopBoxWidth Then TopBoxWidth = t
            Next
            Return TopBoxWidth + LayoutManager.HorizontalSpacing
        End Function

        Private Sub MakeVisible(ByVal control As Control)
            ' Recursively shows every control under the given one. PanelContents itself is skipped
            ' because FieldSetChanged shows it only after evaluation.
            If control IsNot PanelContents Then control.Visible = True
            Dim c As Control
            For Each c In control.Controls
                MakeVisible(c)
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the designer control tree for a newly swapped line record. Every panel is
        ''' emptied and refilled, and the panel sizes go back to their designed values (for example
        ''' 256x48 for invoice values). The glue panel drops out of the tree here and GlueFields
        ''' builds a new one. PanelContents stays hidden until FieldSetChanged shows it, and the
        ''' wait cursor covers the rebuild.
        ''' </summary>
        Private Sub ResetForm()
            Me.Cursor = Cursors.WaitCursor
            PanelContents.Visible = False

            PanelContents.SuspendLayout()
            pnlLeftColumn.SuspendLayout()
            pnlTransactionCode.SuspendLayout()
            pnlCN8.SuspendLayout()
            pnlSupplementaryUnits.SuspendLayout()
            pnlInvoiceValue.SuspendLayout()
            pnlStatisticalValue.SuspendLayout()

            PanelContents.Controls.Clear()
            pnlLeftColumn.Controls.Clear()
            pnlTransactionCode.Controls.Clear()
            pnlCN8.Controls.Clear()
            pnlSupplementaryUnits.Controls.Clear()
            pnlInvoiceValue.Controls.Clear()
            pnlStatisticalValue.Controls.Clear()
            pnlLeftColumn.Size = New Size(376, 536)
            pnlTransactionCode.Size = New Size(344, 56)
            pnlCN8.Size = New Size(320, 24)
            pnlSupplementaryUnits.Size = New Size(392, 24)
            pnlInvoiceValue.Size = New Size(256, 48)
            pnlStatisticalValue.Size = New Size(256, 56)

            pnlTransactionCode.Controls.Add(pckTransactionCodeA)
            pnlTransactionCode.Controls.Add(pckTransactionCodeB)
            pnlCN8.Controls.Add(fldGoodsCode)
            pnlCN8.Controls.Add(pckAdditionalCode)
            pnlCN8.Controls.Add(btnKeyword)
            pnlCN8.Controls.Add(btnAddChapter)

            pnlLeftColumn.Controls.Add(fldDeclarantReference)
            pnlLeftColumn.Controls.Add(pckProcedure)
            pnlLeftColumn.Controls.Add(pckPartnerVat)
            pnlLeftColumn.Controls.Add(pckPartnerCountry)
            pnlLeftColumn.Controls.Add(pckOriginCountry)
            pnlLeftColumn.Controls.Add(pnlTransactionCode)
            pnlLeftColumn.Controls.Add(pckTransport)
            pnlLeftColumn.Controls.Add(pckPort)
            pnlLeftColumn.Controls.Add(pckRegion)
            pnlLeftColumn.Controls.Add(pckDeliveryTerms)
            pnlLeftColumn.Controls.Add(pckLocationId)
            pnlLeftColumn.Controls.Add(fldLocationDescription)
            pnlLeftColumn.Controls.Add(fldDeliveryFreetext)
            pnlLeftColumn.Controls.Add(pckPsiGoodsCode)
            pnlLeftColumn.Controls.Add(pnlCN8)
            pnlLeftColumn.Controls.Add(pckServiceCode)
            pnlLeftColumn.Controls.Add(fldGoodsDescription)

            pnlSupplementaryUnits.Controls.Add(fldSupplementaryUnits)
            pnlSupplementaryUnits.Controls.Add(lblQualifier)

            pnlInvoiceValue.Controls.Add(fldInvoiceValueForeign)
            pnlInvoiceValue.Controls.Add(fldInvoiceValue)

            pnlStatisticalValue.Controls.Add(fldStatisticalValueForeign)
            pnlStatisticalValue.Controls.Add(fldStatisticalValue)

            ' The inner panels resume without a layout pass because the outer layout in
            ' AutoSizeForm places them later. Only the left column lays out now.
            pnlInvoiceValue.ResumeLayout(False)
            pnlStatisticalValue.ResumeLayout(False)
            pnlTransactionCode.ResumeLayout(False)

            pnlCN8.ResumeLayout(False)
            pnlSupplementaryUnits.ResumeLayout(False)
            pnlLeftColumn.ResumeLayout()

            PanelContents.Controls.Add(pnlLeftColumn)
            PanelContents.Controls.Add(pnlSupplementaryUnits)
            PanelContents.Controls.Add(fldNetMass)
            PanelContents.Controls.Add(pckCurrency)
            PanelContents.Controls.Add(pnlInvoiceValue)
            PanelContents.Controls.Add(pnlStatisticalValue)
            PanelContents.Controls.Add(fldNumberOfConsignments)
            ' The formula name picker is added only for model records, matching ConnectControls,
            ' which removes it for normal lines.
            If _isModel Then PanelContents.Controls.Add(pckFormulaName)

            ' Child order must be fixed before GlueFields, which reads the value panel's index.
            SetFieldOrder()
            GlueFields()

            If Not _handlersAdded Then
                Utility.ConnectF2Handlers(PanelContents.Controls)
                _handlersAdded = True
            End If
            ' The partner VAT picker gets its F2 handler only when it has none, so handlers are
            ' never stacked across rebuilds.
            If pckPartnerVat.EventHandler Is Nothing Then Utility.ConnectF2Handler(pckPartnerVat)
            Me.Cursor = Cursors.Default
        End Sub


        ''' <summary>
        ''' Sets one fixed child order in the left column and the content panel, independent of the
        ''' order in which the controls were added. GlueCurrencyCode depends on the currency picker
        ''' sitting directly before the value panels (indexes 3, 4 and 5).
        ''' </summary>
        Private Sub SetFieldOrder()
            pnlLeftColumn.Controls.SetChildIndex(fldDeclarantReference, 0)
            pnlLeftColumn.Controls.SetChildIndex(pckProcedure, 1)
            pnlLeftColumn.Controls.SetChildIndex(pckPartnerVat, 2)
            pnlLeftColumn.Controls.SetChildIndex(pckPartnerCountry, 3)
            pnlLeftColumn.Controls.SetChildIndex(pckOriginCountry, 4)
            pnlLeftColumn.Controls.SetChildIndex(pnlTransactionCode, 5)
            pnlLeftColumn.Controls.SetChildIndex(pckTransport, 6)
            pnlLeftColumn.Controls.SetChildIndex(pckPort, 7)
            pnlLeftColumn.Controls.SetChildIndex(pckRegion, 8)
            pnlLeftColumn.Controls.SetChildIndex(pckDeliveryTerms, 9)
            pnlLeftColumn.Controls.SetChildIndex(pckLocationId, 10)
            pnlLeftColumn.Controls.SetChildIndex(fldLocationDescription, 11)
            pnlLeftColumn.Controls.SetChildIndex(fldDeliveryFreetext, 12)
            pnlLeftColumn.Controls.SetChildIndex(pckPsiGoodsCode, 13)
            pnlLeftColumn.Controls.SetChildIndex(pnlCN8, 14)
            pnlLeftColumn.Controls.SetChildIndex(pckServiceCode, 15)
            pnlLeftColumn.Controls.SetChildIndex(fldGoodsDescription, 16)

            PanelContents.Controls.SetChildIndex(pnlLeftColumn, 0)
            PanelContents.Controls.SetChildIndex(pnlSupplementaryUnits, 1)
            PanelContents.Controls.SetChildIndex(fldNetMass, 2)
            PanelContents.Controls.SetChildIndex(pckCurrency, 3)
            PanelContents.Controls.SetChildIndex(pnlInvoiceValue, 4)
            PanelContents.Controls.SetChildIndex(pnlStatisticalValue, 5)
            PanelContents.Controls.SetChildIndex(fldNumberOfConsignments, 6)
            If _isModel Then
                PanelContents.Controls.SetChildIndex(pckFormulaName, 7)
            End If
        End Sub

        ''' <summary>
        ''' Raised when the model record switches to another line record. The WithEvents assignment
        ''' moves the line handlers to the new record. The tree is then rebuilt, rebound and
        ''' resized, and the caption padding from Load is repeated. MakeVisible runs before
        ''' EvaluateAll so that visibility set by the Evaluated handler, such as the qualifier
        ''' label's, is not overwritten. Contents are shown before AutoSizeForm measures them.
        ''' </summary>
        Private Sub myFieldSet_FieldSetChanged() Handles myModelRecord.FieldSetChanged
            myFieldSet = myModelRecord.LineRecord
            ResetForm()
            ConnectControls(myFieldSet)
            ResizeFields()
            Ex_TweakPartnerCountry()
            Dim colon() As Char = {"?"c, "*"c}
            If fldInvoiceValue.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValue.Text += "@@@"
            If fldStatisticalValue.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValue.Text += "@@@"
            If fldInvoiceValueForeign.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValueForeign.Text += "@@@"
            If fldStatisticalValueForeign.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValueForeign.Text += "@@@"
            LayoutManager.AlignCaptions(PanelContents)
            If fldInvoiceValue.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValue.Text = fldInvoiceValue.Text.TrimEnd("@"c)
            If fldStatisticalValue.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValue.Text = fldStatisticalValue.Text.TrimEnd("@"c)
            If fldInvoiceValueForeign.Text.IndexOfAny(colon) >= 0 Then fldInvoiceValueForeign.Text = fldInvoiceValueForeign.Text.TrimEnd("@"c)
            If fldStatisticalValueForeign.Text.IndexOfAny(colon) >= 0 Then fldStatisticalValueForeign.Text = fldStatisticalValueForeign.Text.TrimEnd("@"c)

            MakeVisible(PanelContents)
            lblReturnCategory.ShrinkToFit()
            myFieldSet.EvaluateAll(True)
            PanelContents.Visible = True
            AutoSizeForm()
            If btnAddPartner IsNot Nothing Then btnAddPartner.Location = New System.Drawing.Point(pckPartnerVat.Width - btnAddPartner.Size.Width - 3 - SystemInformation.VerticalScrollBarWidth, 2)
        End Sub

        ''' <summary>
        ''' The flow gets alternate show fields only when ConnectControl reports that it bound. A
        ''' Nothing record binds nothing.
        ''' </summary>
        Private Sub ConnectModelControls(ByVal record As LineModelRecord)
            If record IsNot Nothing Then
                Dim fs As LineModelRecord = record
                If Validation.Utility.ConnectControl(record.ModelFlow, Me.fldReturnFlow) Then
                    fldReturnFlow.AssignAlternateShowFields()
                End If
                Validation.Utility.ConnectControl(fs.ModelName, Me.fldModelName)
                Validation.Utility.ConnectControl(fs.ModelDescription, Me.fldDescription)
            End If
        End Sub

        ''' <summary>
        ''' Binds each LineRecord field to its control. A True result from ConnectControl triggers
        ''' control-specific setup, and a False result for supplementary units removes their whole
        ''' panel from the contents. For normal lines the formula picker is removed from its parent.
        ''' Both keyword button tooltips are loaded at the end. This runs from the constructors and
        ''' again after every record swap.
        ''' </summary>
        Private Sub ConnectControls(ByVal record As LineRecord)
            Dim fs As LineRecord = record

            ' A category value of 0 hides the label. Any other value is formatted into it.
            If fs.HeaderContext.ReturnCategory = 0 Then
                lblReturnCategory.Visible = False
            Else
                lblReturnCategory.Visible = True
                lblReturnCategory.TextValue = FormatReturnCategory(fs.HeaderContext.ReturnCategory)
            End If
            Validation.Utility.ConnectControl(fs.DeclarantReference, Me.fldDeclarantReference)
            Validation.Utility.ConnectControl(fs.Procedure, Me.pckProcedure)
            Validation.Utility.ConnectControl(fs.PartnerCountry, Me.pckPartnerCountry)
            ' A bound partner VAT accepts free text. The add button is created only once and
            ' reused after later rebinds. Its square side is the picker height minus 5, so a
            ' 24-high picker gives a 19x19 button.
            If Validation.Utility.ConnectControl(fs.PartnerVat, Me.pckPartnerVat) Then
                pckPartnerVat.FreeEdit = True
                If btnAddPartner Is Nothing Then
                    btnAddPartner = New Gui.Controls.FlatButton
                    Dim h As Integer = pckPartnerVat.Height - 5
                    btnAddPartner.Size = New Size(h, h)
                    btnAddPartner.Location = New System.Drawing.Point(pckPartnerVat.Width - h - 2 - SystemInformation.VerticalScrollBarWidth, 2)
                    btnAddPartner.Text = "+"
                    btnAddPartner.TabStop = False
                    SetToolTip(btnAddPartner, Localisation.ResourceManager.GetToolTip("AddPartner", ContextName))
                    pckPartnerVat.Controls.Add(btnAddPartner)
                    pckPartnerVat.Controls.SetChildIndex(btnAddPartner, 0)
                End If
            End If
            ' the origincountry combo never drops down.
            pckOriginCountry.NoDropList = True

            ' The origin country shows the Extra and Description cache columns and has no drop
            ' list.
            If Validation.Utility.ConnectControl(fs.OriginCountry, Me.pckOriginCountry) Then
                pckOriginCountry.AssignShowFields(Caching.CacheColumn.Extra, Caching.CacheColumn.Description)
            End If
            Validation.Utility.ConnectControl(fs.TransactionCodeA, Me.pckTransactionCodeA)
            Validation.Utility.ConnectControl(fs.TransactionCodeB, Me.pckTransactionCodeB)
            Validation.Utility.ConnectControl(fs.TransportMode, Me.pckTransport)
            Validation.Utility.ConnectControl(fs.Port, Me.pckPort)
            Validation.Utility.ConnectControl(fs.Region, Me.pckRegion)
            Validation.Utility.ConnectControl(fs.DeliveryTerms, Me.pckDeliveryTerms)
            Validation.Utility.ConnectControl(fs.LocationId, Me.pckLocationId)
            Validation.Utility.ConnectControl(fs.LocationDescription, Me.fldLocationDescription)
            Validation.Utility.ConnectControl(fs.DeliveryFreeText, Me.fldDeliveryFreetext)
            If Validation.Utility.ConnectControl(fs.PsiGoodsCode, Me.pckPsiGoodsCode) Then
                ' This field is shown standalone when used; no second line needed . (Hack-lite)

                pckPsiGoodsCode.AssignShowFields(Caching.CacheColumn.Key)

            End If
            Validation.Utility.ConnectControl(fs.CN8Code, Me.fldGoodsCode)
            If Validation.Utility.ConnectControl(fs.AdditionalCode, Me.pckAdditionalCode) Then
                pckAdditionalCode.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
            End If
            If Validation.Utility.ConnectControl(fs.ServiceCode, Me.pckServiceCode) Then
                pckServiceCode.NoDropList = True
            End If
            Validation.Utility.ConnectControl(fs.GoodsDescription, Me.fldGoodsDescription)
            Validation.Utility.ConnectControl(fs.NetMass, Me.fldNetMass)
            ' A record without supplementary units loses the whole panel, qualifier label
            ' included, so the layout closes the gap.
            If Not Validation.Utility.ConnectControl(fs.SupplementaryUnits, Me.fldSupplementaryUnits) Then
                PanelContents.Controls.Remove(pnlSupplementaryUnits)
            End If
            If Validation.Utility.ConnectControl(fs.Currency, Me.pckCurrency) Then
                pckCurrency.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                ' For Sweden Timestamp shows next to currency.
                If OverallContext.MemberState = Culture.EU.MemberState.SE Then
                    ' The second currency column differs by member state: SE shows a timestamp, LU
                    ' with the WorldCurrencies pick list gets no drop list, and every other state
                    ' uses the plain currency lookup.
                    pckCurrency.Alt2ndColumnFormatter = AddressOf LookupCurrencyTimestamp
                ElseIf OverallContext.MemberState = Culture.EU.MemberState.LU Then
                    'Only when LU overwrite C&V list panel exists
                    If CType(pckCurrency.Field, Validation.EnumField).PickList.Name = "WorldCurrencies" Then
                        pckCurrency.NoDropList = True
                        'drop down is disabled so that currencies list of overwrite C&V table will be shown
                    End If
                Else
                    pckCurrency.Alt2ndColumnFormatter = AddressOf LookupCurrency
                End If
            End If
            Validation.Utility.ConnectControl(fs.InvoiceValueForeign, Me.fldInvoiceValueForeign)
            Validation.Utility.ConnectControl(fs.InvoiceValue, Me.fldInvoiceValue)
            Validation.Utility.ConnectControl(fs.StatisticalValueForeign, Me.fldStatisticalValueForeign)
            Validation.Utility.ConnectControl(fs.StatisticalValue, Me.fldStatisticalValue)
            Validation.Utility.ConnectControl(fs.NumberOfConsignments, Me.fldNumberOfConsignments)

            If _isModel Then
                If Validation.Utility.ConnectControl(fs.FormulaName, Me.pckFormulaName) Then
                    pckFormulaName.AssignShowFields(Caching.CacheColumn.Key)
                End If
            Else
                ' Normal lines remove the formula picker from whatever parent holds it, so the
                ' layout never reserves room for it.
                pckFormulaName.Parent.Controls.Remove(pckFormulaName)
            End If

            fs = Nothing

            _tipTrans = Localisation.ResourceManager.GetToolTip("Trans", ContextName)
            If Localisation.ResourceManager.NoTranslation(_tipTrans) Then _tipTrans = Nothing
            _tipKeyword = Localisation.ResourceManager.GetToolTip("Keyword", ContextName)
            If Localisation.ResourceManager.NoTranslation(_tipKeyword) Then _tipKeyword = Nothing
        End Sub

        ''' <summary>
        ''' Validity shows Yes only when both the model record and its line record are valid, and No
        ''' in every other case. The OK button follows only the model record's own result.
        ''' </summary>
        Private Sub myModelRecord_Evaluated(ByVal isValid As Boolean) Handles myModelRecord.Evaluated
            ' Does this form show the IsValid-field?
            If isValid Then
                If myFieldSet.IsValid Then
                    lblIsValid.TextValue = Localisation.Constants.Yes
                Else
                    lblIsValid.TextValue = Localisation.Constants.No
                End If
            Else
                lblIsValid.TextValue = Localisation.Constants.No
            End If

            ' Enable the move/delete/... toolbar
            OkButton.Enabled = isValid
        End Sub

        ''' <summary>
        ''' Shows the text that LookupQualifier returns for the new qualifier and resynchronises the
        ''' CN8 completer with the current code, which the main window uses to fill the code back
        ''' through CompletionCallback.
        ''' </summary>
        Private Sub ShowUnitQualifier(ByVal qualifier As String) Handles myFieldSet.UnitQualifierChanged
            lblQualifier.Text = OverallContext.LookupQualifier(qualifier)
            Main.MainWindow.SynchroniseCn8Completer(myFieldSet.CN8Code.Value, AddressOf CompletionCallback, Me)

        End Sub


        ''' <summary>
        ''' Last formula and factor names for which tooltips were set, so tooltips change only when
        ''' the value changes. Because VB string comparison treats Nothing and empty alike, an empty
        ''' name on the first evaluation sets no tooltip.
        ''' </summary>
        Private _previousFormulaName As String
        Private _previousFactorName As String

        ''' <summary>
        ''' Runs after every evaluation of the line record. It sets validity and qualifier
        ''' visibility, refreshes the formula and factor tooltips, picks the message for the current
        ''' check result, places the keyword buttons, shows the not-often-used country warning,
        ''' switches the keyword button between keyword and transposition mode, and rewrites the
        ''' value captions with the currency code.
        ''' </summary>
        Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
            If isValid Then
                lblIsValid.TextValue = Localisation.Constants.Yes
            Else
                lblIsValid.TextValue = Localisation.Constants.No
            End If

            If myFieldSet.SupplementaryUnits IsNot Nothing Then
                lblQualifier.Visible = myFieldSet.SupplementaryUnits.Visible
            End If

            ' Put the formula into a tooltip.
            If myFieldSet.FormulaName IsNot Nothing Then
                ' The formula tooltip goes on the picker and on both statistical value fields. A
                ' formula missing from the cache gives an empty tooltip.
                Dim formulaName As String = myFieldSet.FormulaName.Value
                If formulaName <> _previousFormulaName Then
                    Dim item As Caching.CacheItem = PsiContext.Current.CcStatisticalFormulas(formulaName)
                    Dim tip As String
                    If item Is Nothing Then
                        tip = String.Empty
                    Else
                        tip = FieldSets.FormulaRecord.FormatFormula(item.Extra)
                    End If
                    SetToolTip(pckFormulaName, tip)
                    SetToolTip(fldStatisticalValue, tip)
                    SetToolTip(fldStatisticalValueForeign, tip)
                End If
                _previousFormulaName = formulaName
            End If

            ' Put the conversion factor into a tooltip.
            If myFieldSet.FactorName IsNot Nothing Then
                ' The factor name itself is the tooltip of both quantity fields.
                Dim factorName As String = myFieldSet.FactorName.Value
                If factorName <> _previousFactorName Then
                    SetToolTip(fldNetMass, factorName)
                    SetToolTip(fldSupplementaryUnits, factorName)
                End If
                _previousFactorName = factorName
            End If

            ' Hidden on each pass and shown again only for the chapter-not-loaded case below.
            btnAddChapter.Visible = False

            ' The first two cases show their message and then clear the error, so they appear once
            ' rather than on every evaluation. A missing CN8 chapter shows its message with the
            ' add-chapter button. The sign cases use fixed messages, and everything else uses the
            ' generic field-set error message.
            Select Case myFieldSet.AdditionalInfo.ErrorType

                Case DetailsRecord.CheckType.NewTransactionCodes
                    Message = String.Format(Culture.Settings.LocalCulture, _
                        Localisation.ResourceManager.GetMessage("NewTransactionCodes"), myFieldSet.AdditionalInfo.Values)
                    myFieldSet.ResetError()


                Case DetailsRecord.CheckType.MaxValueExceeded
                    Message = String.Format(Culture.Settings.LocalCulture, _
                        Localisation.ResourceManager.GetMessage("MaxValExceeded"), myFieldSet.AdditionalInfo.Values)
                    myFieldSet.ResetError()


                Case DetailsRecord.CheckType.Cn8ChapterNotLoaded
                    Message = String.Format(Culture.Settings.LocalCulture, _
                        Localisation.ResourceManager.GetCaption("Cn8ChapterNotLoaded", ContextName), myFieldSet.AdditionalInfo.Values)
                    btnAddChapter.Visible = True

                Case DetailsRecord.CheckType.NegativeRequired
                    Message = Localisation.ResourceManager.GetMessage("NegativeRequired")

                Case DetailsRecord.CheckType.PositiveRequired
                    Message = Localisation.ResourceManager.GetMessage("NoNegativeAllowed")

                Case Else
                    Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)

            End Select

            ' CN8 and additional code visibility can change with evaluation, so the buttons are
            ' placed again.
            LayoutSpectacles()

            If myFieldSet.NotOftenUsedCountry Then
                chkNotOftenUsedCountry.Visible = True
                ' The message's "\n" text is turned into real line breaks. The checkbox starts
                ' unchecked and red on each evaluation. In Add mode it is enlarged to 300x40 so
                ' two lines fit.
                Dim TheCountry As String = myFieldSet.OriginCountry.PickList(myFieldSet.OriginCountry.Value).Description
                chkNotOftenUsedCountry.Text = String.Format(Globalization.CultureInfo.InvariantCulture, _
                    Localisation.ResourceManager.GetMessage("NotOftenUsedCountry"), TheCountry).Replace("\n", Chr(10))
                chkNotOftenUsedCountry.ForeColor = Color.Red
                If Actor.Mode = ActorX.Mode.Add Then
                    chkNotOftenUsedCountry.Size = New Size(300, 40)
                End If
                chkNotOftenUsedCountry.BringToFront()
                chkNotOftenUsedCountry.Checked = False
            Else
                chkNotOftenUsedCountry.Visible = False
            End If

            If btnKeyword.Visible Then
                ' The transposition status chooses the message and the button mode. No status
                ' means keyword mode; VB Case Nothing also matches an empty string here. A
                ' replaced code keeps keyword mode but names the old and new codes. Reused and
                ' last-year codes switch to transposition mode. ChangedQualifier shows its message
                ' only when the caption does not end with its own key, and leaves the mode
                ' unchanged, as does any other status.
                Select Case myFieldSet.TranspositionStatus
                    Case Nothing
                        _btnKeyWordAsKeyword = True
                    Case "OldCn8CodeReplaced"
                        Dim tipCn8CodeReplaced As String = Localisation.ResourceManager.GetCaption("OldCn8CodeReplaced", ContextName)
                        Message = String.Format(Culture.Settings.LocalCulture, tipCn8CodeReplaced, myFieldSet.TranspositionReplacedCode, myFieldSet.HeaderContext.Year, myFieldSet.CN8Code.Value)
                        _btnKeyWordAsKeyword = True
                    Case "ReusedCode", "CodeOfLastYear"
                        Dim tipReusedCode As String
                        tipReusedCode = Localisation.ResourceManager.GetCaption(myFieldSet.TranspositionStatus, ContextName)
                        Message = String.Format(Culture.Settings.LocalCulture, tipReusedCode, myFieldSet.CN8Code.Value, myFieldSet.HeaderContext.Year)
                        _btnKeyWordAsKeyword = False
                    Case "ChangedQualifier"
                        Dim tipChangedQualifier As String = Localisation.ResourceManager.GetCaption("ChangedQualifier", ContextName)
                        If Not tipChangedQualifier.EndsWith("ChangedQualifier") Then
                            Message = String.Format(Culture.Settings.LocalCulture, tipChangedQualifier, myFieldSet.CN8Code.Value _
                            , OverallContext.LookupQualifier(myFieldSet.TranspositionReplacedCode))
                        End If
                End Select
                ' The image, Tag and tooltip are applied only while the keyword button is visible.
                GiveKeywordButtonCorrectImage()
            End If

            If myFieldSet.PartnerVat IsNot Nothing AndAlso myFieldSet.PartnerVat.Value IsNot Nothing Then
                ' Partner VAT values starting with "RO" or "BG" set OverruleAutomaticTab to True,
                ' and all other values set it to False.
                pckPartnerVat.OverruleAutomaticTab = myFieldSet.PartnerVat.Value.StartsWith("RO") OrElse _
                    myFieldSet.PartnerVat.Value.StartsWith("BG")
            End If

            ' For LU with ETS enabled and a visible service code, the value captions depend on
            ' whether the service code state is a stock code. A '?' in them becomes the currency
            ' code on visible fields. Otherwise the foreign value captions are reloaded and their
            ' '*' becomes the currency code, for example "EUR".
            If OverallContext.EtsEnabled AndAlso OverallContext.MemberState = Culture.EU.MemberState.LU Then
                Dim StockCode As Boolean
                If myFieldSet.ServiceCode IsNot Nothing AndAlso myFieldSet.ServiceCode.Visible Then
                    StockCode = (myFieldSet.ServiceCodeState = LineRecord.eServiceCodeState.eStockCode)
                    ' Lux ETS
                    If StockCode Then
                        fldInvoiceValue.Text = Localisation.ResourceManager.GetCaption("EtsStockAValue", ContextName)
                        fldStatisticalValue.Text = Localisation.ResourceManager.GetCaption("EtsStockDValue", ContextName)
                    Else
                        fldInvoiceValue.Text = Localisation.ResourceManager.GetCaption("EtsTransAValue", ContextName)
                        fldStatisticalValue.Text = Localisation.ResourceManager.GetCaption("EtsTransDValue", ContextName)
                    End If

                    If fldInvoiceValue.Visible Then fldInvoiceValue.Text = fldInvoiceValue.Text.Replace("?", myFieldSet.Currency.Value)
                    If fldStatisticalValue.Visible Then fldStatisticalValue.Text = fldStatisticalValue.Text.Replace("?", myFieldSet.Currency.Value)
                Else
                    If fldInvoiceValueForeign.Visible Then fldInvoiceValueForeign.Text = Localisation.ResourceManager.GetCaption("InvoiceValueForeign", ContextName).Replace("*", myFieldSet.Currency.Value)
                    If fldStatisticalValueForeign.Visible Then fldStatisticalValueForeign.Text = Localisation.ResourceManager.GetCaption("StatisticalValueForeign", ContextName).Replace("*", myFieldSet.Currency.Value)
                End If
            Else
                If fldInvoiceValueForeign.Visible Then fldInvoiceValueForeign.Text = Localisation.ResourceManager.GetCaption("InvoiceValueForeign", ContextName).Replace("*", myFieldSet.Currency.Value)
                If fldStatisticalValueForeign.Visible Then fldStatisticalValueForeign.Text = Localisation.ResourceManager.GetCaption("StatisticalValueForeign", ContextName).Replace("*", myFieldSet.Currency.Value)
            End If
        End Sub

        ''' <summary>
        ''' True means btnKeyword opens keyword search, False means it offers transpositions. It
        ''' starts False and is set only from the transposition status or the transposition dialog.
        ''' </summary>
        Private _btnKeyWordAsKeyword As Boolean

        ''' <summary>
        ''' The Tag records the current mode, so the image and tooltip change only on a real switch.
        ''' KeywordSearch reads the same Tag to decide what a click does. In keyword mode the button
        ''' is a tab stop only while the CN8 code is invalid. The transposition mode sets its tab
        ''' stop only when it switches.
        ''' </summary>
        Private Sub GiveKeywordButtonCorrectImage()
            If _btnKeyWordAsKeyword Then
                If Not ("Keyword".Equals(btnKeyword.Tag)) Then
                    btnKeyword.Image = MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Keywords)
                    btnKeyword.Tag = "Keyword"
                    SetToolTip(btnKeyword, _tipKeyword)
                End If
                btnKeyword.TabStop = myFieldSet.CN8Code IsNot Nothing AndAlso Not myFieldSet.CN8Code.IsValid
            Else
                If Not ("Trans".Equals(btnKeyword.Tag)) Then
                    btnKeyword.Image = MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ErroneousLines)
                    btnKeyword.Tag = "Trans"
                    SetToolTip(btnKeyword, _tipTrans)
                    btnKeyword.TabStop = True
                End If
            End If
        End Sub


        ''' <summary>
        ''' The completer callback. A "-" removes the last two characters of the code, for example
        ''' "847130" becomes "8471", and a code of two characters or fewer becomes empty. Any other
        ''' value replaces the code. It always returns True.
        ''' </summary>
        Private Function CompletionCallback(ByVal cn8code As String) As Boolean
            If "-".Equals(cn8code, System.StringComparison.Ordinal) Then
                Dim text As String = myFieldSet.CN8Code.Value
                If text.Length > 2 Then
                    myFieldSet.CN8Code.Value = Strings.Utility.Left(text, text.Length - 2)
                Else
                    myFieldSet.CN8Code.Value = String.Empty
                End If
            Else
                myFieldSet.CN8Code.Value = cn8code
            End If
            Return True
        End Function

        Private Sub btnFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The four navigation handlers only ask the line actor to move. Loading and showing
            ' the new record is left to the actor.
            myLineActor.MoveRecord(LineActor.RecordMotion.MoveFirst)
        End Sub

        Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            myLineActor.MoveRecord(LineActor.RecordMotion.MovePrevious)
        End Sub

        Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            myLineActor.MoveRecord(LineActor.RecordMotion.MoveNext)
        End Sub

        Private Sub btnLast_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            myLineActor.MoveRecord(LineActor.RecordMotion.MoveLast)
        End Sub

        ''' <summary>
        ''' With Alt held and navigation visible, only the low 16 bits of KeyData, the key code, are
        ''' kept. A code in the character range "a" to "z" goes straight to the base handler.
        ''' Otherwise the first navigation button whose Tag caption has that mnemonic is clicked and
        ''' the key is marked handled; for example Alt+N with the caption "&amp;Next" clicks Next.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            Dim key As Char
            If e.Alt AndAlso pnlNavigation.Visible Then
                key = Convert.ToChar(CInt(e.KeyData) And &HFFFF)
                If key >= "a" AndAlso key <= "z" Then
                    MyBase.OnKeyDown(e)
                    Return
                End If
                For Each c As Control In pnlNavigation.Controls
                    If Control.IsMnemonic(key, c.Tag.ToString) Then
                        CType(c, Button).PerformClick()
                        e.Handled = True
                        Return
                    End If
                Next
            End If
            MyBase.OnKeyDown(e)
        End Sub

        ''' <summary>
        ''' One handler serves the four numeric fields and shows the same warning.
        ''' </summary>
        Private Sub fldInvoiceValue_IllegalDecimalChar(ByVal sender As Object, ByVal e As System.EventArgs) Handles fldInvoiceValue.IllegalDecimalChar, fldNetMass.IllegalDecimalChar, fldSupplementaryUnits.IllegalDecimalChar, fldStatisticalValue.IllegalDecimalChar
            IllegalDecimalCharMessage()
        End Sub

        Private Shared Sub IllegalDecimalCharMessage()
            ' The warning shows only when the NoDecimals message exists, so a missing message
            ' shows no warning at all.
            If Localisation.ResourceManager.MessageExists("NoDecimals") Then
                Localisation.Message.ShowWarning("NoDecimals")
            End If
        End Sub

        Private Sub pckPartnerVat_Updated() Handles pckPartnerVat.Updated
            If btnAddPartner IsNot Nothing Then
                ' The button is usable and visible only for a valid, non-empty partner VAT that is
                ' not yet in the cached partner list.
                btnAddPartner.Enabled = myFieldSet.PartnerVat.IsValid AndAlso Not myFieldSet.PartnerVat.IsEmpty AndAlso Not myFieldSet.PsiContext.CcPsiPartners.Contains(myFieldSet.PartnerVat.Value)
                btnAddPartner.Visible = btnAddPartner.Enabled
            End If
        End Sub

        ''' <summary>
        ''' The same three conditions are checked again before inserting, because the button state
        ''' may be stale. The new partner row gets a sequence number two above the cache's last
        ''' update and a name of "+ " followed by the VAT. Single quotes are doubled so the value
        ''' fits in the SQL literal, for example AB'1 becomes AB''1. Non-critical errors are
        ''' reported and swallowed. An early Return skips the cache refresh.
        ''' </summary>
        Private Sub btnAddPartner_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddPartner.Click
            Try
                If myFieldSet.PsiContext.CcPsiPartners.Contains(myFieldSet.PartnerVat.Value) Then Return
                If Not myFieldSet.PartnerVat.IsValid Then Return
                If myFieldSet.PartnerVat.IsEmpty Then Return
                btnAddPartner.Enabled = False
                btnAddPartner.Visible = False
                Dim sequenceNumber As Long = myFieldSet.PsiContext.CcPsiPartners.LastUpdated + 2L
                Dim partnerVat As String = myFieldSet.PartnerVat.Value.Replace("'", "''")
                Dim sql As String = String.Format(Globalization.CultureInfo.InvariantCulture, _
                    "INSERT INTO PsiPartners (IsValid, PartnerVat, PartnerName, IsLocked, SequenceNumber) VALUES (-1, '{0}' ,'{1}' ,0, {2} )", _
                    partnerVat, "+ " & partnerVat, sequenceNumber)
                myFieldSet.PsiContext.Connection.Execute(sql)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
            PsiContext.RefreshCaches()
            pckPartnerVat.UpdateDisplay()
        End Sub

        ''' <summary>
        ''' The button's Tag chooses the action. In keyword mode, a chosen code shorter than 8
        ''' characters opens the CN8 browser at that prefix, a longer one is written directly, and
        ''' an empty one clears the code. In transposition mode, confirming the current code clears
        ''' the status and returns to keyword mode, while picking another code writes and evaluates
        ''' it and reports the replacement.
        ''' </summary>
        Private Sub KeywordSearch(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnKeyword.Click
            Dim label As String = btnKeyword.Tag.ToString
            If "Keyword".Equals(label) Then
                'Invoke the CN8keywordwindow
                Dim newCode As String
                CN8.Browser.Instance.Year = myFieldSet.HeaderContext.Year
                If CN8.Browser.InvokeKeywords(sender) Then
                    newCode = CN8.Browser.SelectedKeywordCode
                    If Not newCode Is Nothing AndAlso newCode.Length > 0 AndAlso newCode.Length < 8 Then
                        CN8.Browser.StartSelection(newCode, myFieldSet.HeaderContext.Year, AddressOf FillInCN8Code)

                    ElseIf Not newCode Is Nothing Then
                        myFieldSet.CN8Code.Value = CN8.Browser.SelectedKeywordCode
                    End If
                End If

            ElseIf "Trans".Equals(label) Then
                ' Nothing happens without both a CN8 field and a transposition list. The code is
                ' saved before the dialog so the message can name the old code after it is
                ' replaced.
                If Not myFieldSet.CN8Code Is Nothing AndAlso Not myFieldSet.TranspositionList Is Nothing Then
                    Dim newcode As String = myFieldSet.CN8Code.Value
                    Dim tipCn8CodeReplaced As String = Localisation.ResourceManager.GetCaption("OldCn8CodeReplaced", ContextName)


                    Dim selectionForm As New TranspositionSelection(newcode, myFieldSet.TranspositionList, myFieldSet.HeaderContext.Year)
                    selectionForm.ShowDialog()
                    If selectionForm.DialogResult = Windows.Forms.DialogResult.OK Then
                        If myFieldSet.CN8Code.Value = selectionForm.SelectedCode Then
                            Message = Nothing
                            _btnKeyWordAsKeyword = True
                            myFieldSet.ClearTranspositionStatus()
                            GiveKeywordButtonCorrectImage()
                        Else
                            myFieldSet.CN8Code.Value = selectionForm.SelectedCode
                            myFieldSet.EvaluateAll()
                            Message = String.Format(Culture.Settings.LocalCulture, tipCn8CodeReplaced, newcode, myFieldSet.HeaderContext.Year, myFieldSet.CN8Code.Value)
                        End If
                    End If
                    ' The dialog is disposed on every path, whatever its result.
                    selectionForm.Dispose()
                End If
                'If an InvalidCN8-Code is found in the manual entry,
                'Try and offer a transposition via a popup
            End If
        End Sub

        ''' <summary>
        ''' Tab stops are refreshed on each activation because pick lists can change while the form
        ''' is inactive. An empty currency with no choices, or only EUR in an EMU country, leaves
        ''' the tab order. The index is raised by 1000 while its lower part is kept, and Mod 1000
        ''' restores it, for example 5 to 1005 and back to 5. The PSI goods code follows the same
        ''' rule when its list is empty.
        ''' </summary>
        Private Sub LineDetails_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
            Dim field As Validation.EnumField

            field = CType(pckCurrency.Field, Validation.EnumField)
            If field IsNot Nothing Then
                pckCurrency.TabStop = True
                If field.IsEmpty AndAlso (field.PickList.Count = 0 OrElse (field.PickList.Count = 1 AndAlso field.PickList.GetByIndex(0).Key = "EUR" AndAlso OverallContext.IsEmuCountry)) Then
                    pckCurrency.TabIndex = pckCurrency.TabIndex Mod 1000 + 1000
                    pckCurrency.TabStop = False
                Else
                    pckCurrency.TabIndex = pckCurrency.TabIndex Mod 1000
                    pckCurrency.TabStop = True
                End If
            End If

            field = CType(pckPsiGoodsCode.Field, Validation.EnumField)
            If field IsNot Nothing Then
                ' Remove PsiGoodsCode if not available
                If field.IsEmpty AndAlso field.PickList.Count = 0 Then
                    pckPsiGoodsCode.TabIndex = pckPsiGoodsCode.TabIndex Mod 1000 + 1000
                    pckPsiGoodsCode.TabStop = False
                Else
                    pckPsiGoodsCode.TabIndex = pckPsiGoodsCode.TabIndex Mod 1000
                    pckPsiGoodsCode.TabStop = True
                End If
            End If

            If myActor.Mode <> ActorX.Mode.Consult AndAlso myFieldSet.CN8Code IsNot Nothing Then
                ' Outside Consult mode the completer is pointed at this form's current code each
                ' time the form is activated.
                Main.MainWindow.SynchroniseCn8Completer(myFieldSet.CN8Code.Value, AddressOf CompletionCallback, Me)
            End If
        End Sub

        ''' <summary>
        ''' Maintains the shared collection of countries that are rarely used but accepted. Checking
        ''' adds the current origin country once, with no duplicates, and turns the text black.
        ''' Unchecking removes it and turns the text red again. Nothing happens without an origin
        ''' country field.
        ''' </summary>
        Private Sub chkNotOftenUsedCountry_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNotOftenUsedCountry.Click

            If myFieldSet.OriginCountry IsNot Nothing Then
                Dim NotOftenUsedButUsedCountries As Collections.Specialized.StringCollection = OverallContext.NotOftenUsedButUsedCountries
                Dim CountryCode As String = myFieldSet.OriginCountry.Value
                If chkNotOftenUsedCountry.Checked Then
                    If Not NotOftenUsedButUsedCountries.Contains(CountryCode) Then Call NotOftenUsedButUsedCountries.Add(CountryCode)
                    chkNotOftenUsedCountry.ForeColor = Color.Black
                Else
                    If NotOftenUsedButUsedCountries.Contains(CountryCode) Then Call NotOftenUsedButUsedCountries.Remove(CountryCode)
                    chkNotOftenUsedCountry.ForeColor = Color.Red
                End If
            End If

        End Sub


        Private Sub btnAddChapter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddChapter.Click

            ' The first two characters of the code name the chapter to add, for example "84713000"
            ' gives "84". Codes shorter than two characters are ignored.
            If myFieldSet IsNot Nothing AndAlso myFieldSet.CN8Code IsNot Nothing AndAlso myFieldSet.CN8Code.Value.Length >= 2 Then
                CN8.Browser.InvokeAddChapter(myFieldSet.CN8Code.Value.Substring(0, 2))
                ' Update the display.
                Dim v As String = myFieldSet.CN8Code.Value
                ' Setting the code to Nothing and back forces a real value change, so the field is
                ' evaluated again against the newly added chapter and the display refreshes.
                myFieldSet.CN8Code.Value = Nothing
                myFieldSet.CN8Code.Value = v
            End If

        End Sub

    End Class
End Namespace
