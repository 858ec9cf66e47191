' Shows one return record's details in a form, binding each field of the actor's ReturnRecord to a
' label or entry control and refreshing the message, category highlight, move-threshold checkbox
' and OK button each time the record is evaluated. New returns (Add mode) and existing ones are
' set up differently: existing returns get a Print button, an F2 handler on the reference return
' and no move-threshold checkbox, while new returns may get an editable category picker. When the
' member state is FR, a warning banner is added and, in Add mode, a second total computed by SQL
' over the return's lines. The constructor connects controls first; OnSetupForm then captures the
' caption text and colours that the Evaluated handler restores.
#Region " Imports "

Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports ActorX
Imports Gui
Imports Gui.Views
Imports EntryControls
Imports Validation
Imports Kernel
Imports Caching
Imports Configuration
Imports Strings
Imports Localisation
Imports MenuHandling
Imports Culture
Imports Culture.EU


#End Region

Namespace IDEP.Views
    ''' <summary>
    ''' Details view for a single return, built on the base view's actor, list actor, button group
    ''' and content panel.
    ''' </summary>
    Public Class ReturnDetails

#Region " Fields "

        ''' <summary>
        ''' The record being shown; WithEvents lets myFieldSet_Evaluated receive its Evaluated
        ''' event.
        ''' </summary>
        Private WithEvents myFieldSet As FieldSets.ReturnRecord
        ''' <summary>
        ''' Filled by ExFR_ComputeInvoiceTotal and read straight afterwards by ExFR_ShowWarning; it
        ''' stays 0 if the query yields nothing.
        ''' </summary>
        Private _totalInvoiceValue As Decimal
        ''' <summary>
        ''' Set at the end of OnSetupForm to 85% of each control-colour channel; used as the picker
        ''' background while a category must be chosen.
        ''' </summary>
        Private _darkerBackground As Color
        Private _originalReturnCategoryForeColor As Color
        ''' <summary>
        ''' Caption of the category picker without the " »»" marker, so the marker can be added and
        ''' removed without piling up.
        ''' </summary>
        Private _originalReturnCategoryLabel As String
        ''' <summary>
        ''' Created only for existing returns, so it is Nothing in Add mode.
        ''' </summary>
        Private btnPrint As Gui.Controls.FlatButton

#End Region

#Region " Construct & Destruct "

        Public Sub New()
            MyBase.New()

            InitializeComponent()
        End Sub

        ''' <summary>
        ''' A Nothing actor leaves the form unbound: no field set, no print button and no connected
        ''' controls.
        ''' </summary>
        Public Sub New(ByVal actor As Actors.ReturnActor, ByVal listActor As ActorX.ListActor)
            MyBase.New(actor, listActor)

            InitializeComponent()

            If actor Is Nothing = False Then
                myFieldSet = actor.FieldSet
                ' Only saved returns can be printed; a return being added gets neither the button
                ' nor the size-only restore mode.
                If Not (myFieldSet.Mode = ActorX.Mode.Add) Then
                    Me.RestoreMode = ViewX.RestoreKind.Size
                    ' The button is placed at the left edge of the button group, level with the OK
                    ' button.
                    Me.btnPrint = New Gui.Controls.FlatButton
                    With btnPrint
                        .Text = "Print"
                        .Name = "btnPrint"
                        .SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
                        .Top = Me.OkButton.Top
                        .Left = 8
                        AddHandler .Click, AddressOf Print_Click
                    End With
                    Me.GroupButtons.Controls.Add(Me.btnPrint)
                End If

                ' Runs for both new and existing returns, after the print button is in place.
                ConnectControls(myFieldSet)
            End If
        End Sub

#End Region

#Region " Print support "
        ''' <summary>
        ''' The Using block disposes the printer once the form snapshot has been printed, even if
        ''' printing throws.
        ''' </summary>
        Private Sub Print_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Using printer As New Printing.SnapshotPrinter(Me)
                printer.Print(Me)
            End Using
        End Sub
#End Region

#Region " Utility "

        ''' <summary>
        ''' Pairs each field of the record with its control; the formatting that follows each If
        ''' runs only when ConnectControl returns True for that pair.
        ''' </summary>
        Private Sub ConnectControls(ByVal record As FieldSets.ReturnRecord)
            If record Is Nothing = False Then
                With record
                    ConnectControl(.ReturnNumber, lblReturnNumber)
                    lblReturnNumber.ValueFormatter = AddressOf Formatters.FormatReturnNumber
                    ConnectControl(.ValuesInEuro, fldValuesInEuro)
                    ConnectControl(.IsFirstReturn, fldIsFirstReturn)
                    ConnectControl(.IsLastReturn, fldIsLastReturn)
                    ConnectControl(.ReturnType, fldReturnType)
                    fldReturnType.AssignAlternateShowFields()
                    If ConnectControl(.ReferenceReturn, fldReferenceReturn) Then
                        fldReferenceReturn.AssignShowFields(CacheColumn.Description)
                    End If
                    ConnectControl(.ReturnFlow, fldReturnFlow)
                    fldReturnFlow.AssignAlternateShowFields()

                    ' The category is editable through the picker only while adding a return for
                    ' FR or PT; otherwise it is shown read-only in the label. Only one of the two
                    ' controls is given the field, the other receives Nothing.
                    If MyBase.Actor.Mode = ActorX.Mode.Add AndAlso (Context.OverallContext.MemberState = MemberState.FR OrElse _
                       Context.OverallContext.MemberState = MemberState.PT) Then
                        ConnectControl(.ReturnCategory, pckReturnCategory)
                        pckReturnCategory.AssignShowFields(CacheColumn.Extra, CacheColumn.Description)
                        ConnectControl(Nothing, lblReturnCategory)
                    Else
                        ConnectControl(.ReturnCategory, lblReturnCategory)
                        ConnectControl(Nothing, pckReturnCategory)
                    End If

                    ConnectControl(.ReturnPeriod, fldReturnPeriod)

                    ' True unless the member state is LU and the header category is ETS, so only
                    ' that one combination passes False to CurrencyFormat.
                    Dim ExtractMode As Boolean = Not Context.OverallContext.MemberState = MemberState.LU OrElse Not DirectCast(record, FieldSets.ReturnRecord).HeaderContext.ReturnCategory = Types.ReturnCategory.ETS

                    If ConnectControl(.InvoiceTotal, lblInvoiceTotal) Then
                        lblInvoiceTotal.Format = Culture.Settings.CurrencyFormat(0, ExtractMode)
                        ' For ETS returns both totals take the income and expenditure captions and
                        ' get the "$Skip" tag.
                        If DirectCast(record, FieldSets.ReturnRecord).HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
                            lblInvoiceTotal.Text = Localisation.ResourceManager.GetCaption("EtsIncomeValue", ContextName)
                            lblInvoiceTotal.Tag = "$Skip"
                        End If
                    End If

                    If ConnectControl(.StatisticalTotal, lblStatisticalTotal) Then
                        lblStatisticalTotal.Format = Culture.Settings.CurrencyFormat(0, ExtractMode)
                        If DirectCast(record, FieldSets.ReturnRecord).HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
                            lblStatisticalTotal.Text = Localisation.ResourceManager.GetCaption("EtsExpenditureValue", ContextName)
                            lblStatisticalTotal.Tag = "$Skip"
                        End If
                    End If

                    ' The count and mass totals are shown as whole numbers with thousands
                    ' separators, so 12345 is shown as 12,345.
                    If ConnectControl(.UnitsTotal, lblUnitsTotal) Then lblUnitsTotal.Format = "#,##0"
                    If ConnectControl(.NetMassTotal, lblNetMassTotal) Then lblNetMassTotal.Format = "#,##0"
                    If ConnectControl(.LineCount, lblLineCount) Then lblLineCount.Format = "#,##0"
                    ConnectControl(.IsApproved, lblIsApproved)
                    If ConnectControl(.AggregatedLineCount, lblAggregatedLineCount) Then lblAggregatedLineCount.Format = "#,##0"
                    ConnectControl(.IsSent, lblIsSent)
                    ConnectControl(.SendDate, lblSendDate)
                    ConnectControl(.SendUser, lblSendUser)
                    If ConnectControl(.SendMedium, lblSendMedium) Then
                        lblSendMedium.AssignShowFields(CacheColumn.Description)
                    End If
                    ConnectControl(.IsArchived, lblIsArchived)
                    ConnectControl(.IsCorrect, lblIsCorrect)
                    ' The F2 handler on the reference return is attached only to existing returns.
                    If Not MyBase.Actor.Mode = ActorX.Mode.Add Then
                        Utility.ConnectF2Handler(fldReferenceReturn)
                    End If
                End With
            End If
        End Sub

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Re-evaluates every field of the record; the results reach the form through
        ''' myFieldSet_Evaluated.
        ''' </summary>
        Protected Overrides Sub OnUpdateView()
            myFieldSet.EvaluateAll(True)
        End Sub

        ''' <summary>
        ''' Each layout pass lays out the content panel again, so the controls follow the form size.
        ''' </summary>
        Private Sub ReturnDetails_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
            LayoutManager.LayoutContainer(MyBase.PanelContents)
        End Sub

        ''' <summary>
        ''' Refreshes the message, the category display, the picker highlight and the move-threshold
        ''' checkbox; the OK button is enabled only when the evaluation reports the record valid.
        ''' </summary>
        Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
            ' A record that modifies a referenced return shows that caption in place of any field
            ' error message.
            If myFieldSet.ModifyReferenced Then
                MyBase.Message = Localisation.ResourceManager.GetCaption("ModifyReferenced", MyBase.ContextName)
            Else
                MyBase.Message = Utility.FieldSetErrorMessage(myFieldSet, MyBase.ContextName)
            End If

            ' With a known header year (above 0) the category text is formatted for that year,
            ' otherwise without one.
            If myFieldSet.HeaderContext IsNot Nothing AndAlso _
               myFieldSet.HeaderContext.Year > 0 Then
                lblReturnCategory.TextValue = Formatters.FormatReturnCategory(myFieldSet.ReturnCategory.Value, myFieldSet.HeaderContext.Year)
            Else
                lblReturnCategory.TextValue = Formatters.FormatReturnCategory(myFieldSet.ReturnCategory.Value)
            End If

            ' An enabled category field marks the picker with " »»", red text and the darker
            ' background, and when there is no other message it asks for the correct category for
            ' the year of the return period.
            If myFieldSet.ReturnCategory.Enabled Then
                If String.IsNullOrEmpty(Message) Then
                    Dim yearDeclaration As Integer = Types.TypeConverter.YearOfPeriod(myFieldSet.ReturnPeriod.Value)
                    MyBase.MessageLabel.Top = -3
                    Message = String.Format(System.Globalization.CultureInfo.InvariantCulture, Localisation.ResourceManager.GetCaption("ChooseCorrectCategory", MyBase.ContextName), yearDeclaration)
                End If
                pckReturnCategory.Text = _originalReturnCategoryLabel & " »»"

                pckReturnCategory.BackColor = _darkerBackground
                pckReturnCategory.ForeColor = Color.Red

            Else
                ' Restores the caption and foreground saved in OnSetupForm, so OnSetupForm must
                ' have run before this branch is taken.
                pckReturnCategory.Text = _originalReturnCategoryLabel
                pckReturnCategory.ForeColor = _originalReturnCategoryForeColor
                pckReturnCategory.BackColor = SystemColors.Control
            End If

            ShowMoveThresholdCheckBoxNeeded()
            OkButton.Enabled = isValid
        End Sub

        ''' <summary>
        ''' Shows the move-threshold checkbox only when the record replaces a visible, valid
        ''' reference return whose category is below the current category for the return's flow, and
        ''' words it with both categories.
        ''' </summary>
        Private Function ShowMoveThresholdCheckBoxNeeded() As Boolean

            Dim isAdmissible As Boolean = False
            Dim showMoveThreshold As Boolean = False
            Dim category As Types.ReturnCategory = Types.ReturnCategory.Unknown
            Dim referenceCategory As Types.ReturnCategory = Types.ReturnCategory.Unknown

            If (Not myFieldSet.ReferenceReturn Is Nothing AndAlso myFieldSet.ReferenceReturn.Visible AndAlso myFieldSet.ReferenceReturn.IsValid) AndAlso _
            Types.TypeConverter.ToReturnType(myFieldSet.ReturnType.Value) = Types.ReturnType.Replace Then

                ' The reference category is taken from the record's own ReturnCategory, and the
                ' target category comes from the current context by flow.
                referenceCategory = Types.TypeConverter.ToReturnCategory(myFieldSet.ReturnCategory.Value)
                If Types.TypeConverter.ToFlow(myFieldSet.ReturnFlow.Value) = Types.ReturnFlow.Arrival Then
                    category = Context.PsiContext.Current.CategoryArrival
                Else
                    category = Context.PsiContext.Current.CategoryDispatch
                End If

                ' Equal categories never show the checkbox.
                If category = referenceCategory Then
                    showMoveThreshold = False
                Else
                    ' Example: reference Simplified and a current dispatch category of Detailed
                    ' shows the checkbox; reference Detailed with current Simplified does not.
                    ' Fiscal references show it only for member state FR.
                    Select Case referenceCategory
                        Case Types.ReturnCategory.Detailed
                            showMoveThreshold = (category = Types.ReturnCategory.VeryDetailed)
                        Case Types.ReturnCategory.Simplified
                            showMoveThreshold = (category = Types.ReturnCategory.Detailed) OrElse _
                                                (category = Types.ReturnCategory.VeryDetailed)
                        Case Types.ReturnCategory.Fiscal
                            If Context.OverallContext.MemberState = MemberState.FR Then
                                showMoveThreshold = True
                            Else
                                showMoveThreshold = False
                            End If
                        Case Else
                            showMoveThreshold = False
                    End Select
                End If

            End If

            If Not showMoveThreshold Then
                chkMoveThreshold.Visible = False
            Else
                chkMoveThreshold.Visible = True
                ' The message's two placeholders receive the current and reference categories,
                ' each turned from its enum value into a character and formatted for the header
                ' year.
                chkMoveThreshold.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, Localisation.ResourceManager.GetMessage("ReplaceWithHigherThreshold"), Formatters.FormatReturnCategory(Convert.ToChar(CInt(category)), myFieldSet.HeaderContext.Year), Formatters.FormatReturnCategory(Convert.ToChar(CInt(referenceCategory)), myFieldSet.HeaderContext.Year))
            End If
        End Function

        ''' <summary>
        ''' Runs once when the form is set up: aligns captions, sizes the fields, decides whether
        ''' the checkbox and the category label stay, adds the FR warning and shrinks the form.
        ''' </summary>
        Protected Overrides Sub OnSetupForm()
            _originalReturnCategoryLabel = pckReturnCategory.Text
            _originalReturnCategoryForeColor = pckReturnCategory.ForeColor
            ' Captions are aligned while the picker carries the " »»" marker, so they keep their
            ' alignment when the Evaluated handler adds it later.
            pckReturnCategory.Text = _originalReturnCategoryLabel + " »»"
            LayoutManager.AlignCaptions(MyBase.PanelContents)
            pckReturnCategory.Text = _originalReturnCategoryLabel

            fldReturnFlow.Width = fldReturnPeriod.Width
            fldReturnType.Width = fldReturnPeriod.Width

            ' Assigning Nothing to a Boolean gives False, so the checkbox is removed unless a year
            ' is found below.
            Dim existing As Boolean = Nothing
            ' Existing returns never offer the checkbox; for a new return it stays only if some
            ' year from MaxYear down to MinYear lists Replace among its return types, and the
            ' search stops at the newest such year.
            If myFieldSet.Mode <> Mode.Add Then
                pnlLeft.Controls.Remove(chkMoveThreshold)
            Else
                For year As Integer = Context.OverallContext.MaxYear To Context.OverallContext.MinYear Step -1
                    If Context.OverallContext.YearContext(year).CcReturnType.Contains(Types.TypeConverter.ToString(Types.ReturnType.Replace)) Then
                        existing = True
                        Exit For
                    End If
                Next
                If Not existing Then
                    pnlLeft.Controls.Remove(chkMoveThreshold)
                End If
            End If

            ' A caption marked as not applicable removes the category label from its parent
            ' entirely.
            If Localisation.ResourceManager.NotApplicable(Me.lblReturnCategory.Text) Then
                Me.lblReturnCategory.Parent.Controls.Remove(Me.lblReturnCategory)
            Else
                ' The label is made wide enough for the widest category description of the latest
                ' year plus the width of "XX-", its caption and 11 pixels of padding. The Graphics
                ' object is disposed once measuring is done.
                Dim g As Graphics = Me.lblReturnCategory.CreateGraphics
                Dim w As Integer = Utility.CacheWidth(Context.OverallContext.LatestYearInfo.CcReturnCategory, g, Me.lblReturnCategory.Font)
                w += g.MeasureString("".PadRight(2, "X"c) & "-", Me.lblReturnCategory.Font).ToSize.Width
                Me.lblReturnCategory.Width = Me.lblReturnCategory.CaptionWidth + w + 2 * 1 + 3 * 3
                g.Dispose()
            End If

            ' The FR warning is added before ShrinkToFit, so the extra controls count in the final
            ' size; the first argument is True only for existing returns.
            ExFR_ShowWarning()
            ShrinkToFit(Not (myFieldSet.Mode = Mode.Add), True)

            ' Each channel is scaled to 85% and truncated, so a channel of 240 becomes 204; alpha
            ' is kept.
            _darkerBackground = Color.FromArgb(SystemColors.Control.A, _
                                  CInt(SystemColors.Control.R * 0.85F), _
                                  CInt(SystemColors.Control.G * 0.85F), _
                                  CInt(SystemColors.Control.B * 0.85F))
        End Sub

#End Region

#Region " ExFR "

        ''' <summary>
        ''' Sums the return's line invoice values into _totalInvoiceValue, showing a wait cursor and
        ''' a status text while the queries run.
        ''' </summary>
        Private Sub ExFR_ComputeInvoiceTotal()
            Dim rsData As ADODB.Recordset = Nothing
            Try
                Me.Cursor = Cursors.WaitCursor
                Main.MainWindow.Info = "... ... ..."

                ' Aggregated lines are used only when the year uses aggregation and the return is
                ' approved; otherwise the raw return lines are used.
                Dim lineTable As String = If(myFieldSet.HeaderContext.YearInfo.UseAggregation AndAlso myFieldSet.IsApproved.Value, "AggregatedLines", "ReturnLines")
                ' Flow "A" excludes procedure '19' from the sum, and any other flow excludes '29'.
                Dim filter As String = If(myFieldSet.ReturnFlow.Value = "A", "19", "29")

                ' INT(InvoiceValue+0.5) rounds each line to a whole value before summing, so 12.5
                ' counts as 13 and 12.4 as 12.
                Dim sql As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT SUM(INT(InvoiceValue+0.5)) AS TotalInvVal FROM {0} WHERE ReturnNumber={1} AND (Procedure <> '{2}')", lineTable, myFieldSet.ReturnNumber.Value, filter)
                Dim obj As Object = (Context.PsiContext.Current.Connection.Execute(sql))
                ' No result or a NULL sum, as for a return with no lines, gives a total of 0.
                If obj Is Nothing OrElse obj Is Convert.DBNull Then
                    _totalInvoiceValue = 0
                Else
                    _totalInvoiceValue = Convert.ToDecimal(obj, System.Globalization.CultureInfo.InvariantCulture)
                End If

                ' For dispatches, lines with procedure '25' were already counted once, so
                ' subtracting twice their sum makes them count negatively: 1000 in total with 100
                ' from procedure '25' gives 800.
                If myFieldSet.ReturnFlow.Value = "D" Then
                    sql = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT SUM(INT(InvoiceValue+0.5)) AS TotalInvVal FROM {0} WHERE ReturnNumber={1} AND (Procedure = '25')", lineTable, myFieldSet.ReturnNumber.Value)
                    obj = (Context.PsiContext.Current.Connection.Execute(sql))
                    If Not (obj Is Nothing OrElse obj Is Convert.DBNull) Then
                        _totalInvoiceValue -= 2 * Convert.ToDecimal(obj, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If

            Catch ex As Exception
                ' Errors are reported; only critical ones are thrown again, wrapped, so on other
                ' errors the total keeps whatever value it had reached.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            Finally
                If Not (rsData Is Nothing) Then
                    rsData.Close()
                    rsData = Nothing
                End If
                ' The status text and the cursor are reset even when the query fails.
                Main.MainWindow.Info = Nothing
                Me.Cursor = Cursors.Default
            End Try
        End Sub
        ''' <summary>
        ''' Runs only for member state FR: builds a warning text that depends on the mode, shows it
        ''' in a bordered label at the top of the panel and sets the record's DisplayWarning.
        ''' </summary>
        Private Sub ExFR_ShowWarning()
            If Context.OverallContext.MemberState = MemberState.FR Then
                Dim messageText As String = Nothing
                Dim addReturn As Boolean = False

                ' For existing returns the warning is shown only when correction returns are
                ' allowed, and only this case gets the colour options and the bold font below.
                If Not (Me.Actor.Mode = ActorX.Mode.Add) AndAlso Context.OverallContext.AllowCorrectionReturns Then
                    messageText = Localisation.ResourceManager.GetMessage("AddReturnWarning")
                    addReturn = True
                End If

                If Me.Actor.Mode = ActorX.Mode.Add Then
                    Dim raw0 As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo", Me.ContextName)
                    Dim raw1 As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo1", Me.ContextName)
                    Dim raw2 As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo2", Me.ContextName)
                    ' Untranslated parts are dropped, and the trimmed join of what remains becomes
                    ' the message; if all three are dropped it is empty and no label is added.
                    If Localisation.ResourceManager.NoTranslation(raw0) Then raw0 = Nothing
                    If Localisation.ResourceManager.NoTranslation(raw1) Then raw1 = Nothing
                    If Localisation.ResourceManager.NoTranslation(raw2) Then raw2 = Nothing
                    messageText = (raw0 & " " & raw1 & " " & raw2).Trim
                    lblInvoiceTotal.ForeColor = Color.Red

                    ' The computed total is shown in green with the local currency format in a new
                    ' label of the same size as the invoice total, placed just after it in the
                    ' panel's child order.
                    ExFR_ComputeInvoiceTotal()
                    Dim txtTotal As New EntryControls.LabelEntry
                    txtTotal.Size = lblInvoiceTotal.Size
                    txtTotal.TextValue = _totalInvoiceValue.ToString(Culture.Settings.CurrencyFormat(0, True), Culture.Settings.LocalCulture)
                    txtTotal.Text = Localisation.ResourceManager.GetCaption("SpecialTotal", Me.ContextName)
                    txtTotal.ForeColor = Color.Green
                    txtTotal.ValueAlign = ContentAlignment.MiddleRight
                    Me.PanelContents.Controls.Add(txtTotal)
                    Me.PanelContents.Controls.SetChildIndex(txtTotal, Me.PanelContents.Controls.GetChildIndex(Me.lblInvoiceTotal) + 1)
                End If

                If (Not messageText Is Nothing) AndAlso messageText.Length > 0 Then
                    ' A message of the form "options@text" is split at its first '@'; an '@' at
                    ' the very first position is not treated as a separator.
                    Dim SplitMessageText As Integer = If(messageText.IndexOf("@") > 0, messageText.IndexOf("@"), Int32.MaxValue)
                    Dim optionText As String = Nothing

                    If SplitMessageText <> Int32.MaxValue Then
                        optionText = Strings.Utility.BeforeFirst(messageText, "@") : messageText = Strings.Utility.AfterFirst(messageText, "@")
                    End If

                    Dim lbl As New Label
                    lbl.Text = messageText
                    LayoutManager.Position(lbl, Me.PanelContents, LayoutManager.AttachPosition.Left)
                    ' The label matches the category label's width and is 2.3 font lines tall.
                    lbl.Size = New Size(Me.lblReturnCategory.Width, CInt(2.3 * lbl.Font.Height))
                    lbl.BorderStyle = BorderStyle.FixedSingle
                    lbl.TabStop = False

                    If Me.Actor.Mode = ActorX.Mode.Add Then
                        lbl.ForeColor = Color.Red
                    End If

                    ' With no options the label turns orange; otherwise the ';'-separated options
                    ' are read as colours, the first valid one setting the text colour and each
                    ' later valid one the background, so the last of those wins.
                    If addReturn Then
                        If String.IsNullOrEmpty(optionText) Then
                            lbl.BackColor = Color.Orange
                        Else
                            Dim first As Boolean = True
                            For Each item As String In optionText.Split(";"c)
                                Dim tColour As Color = RegistryUtility.StringToColour(item)
                                If Not tColour = Color.Empty Then
                                    If first Then
                                        first = False
                                        lbl.ForeColor = tColour
                                    Else
                                        lbl.BackColor = tColour
                                    End If
                                End If
                            Next
                        End If

                        If lbl.Font Is Nothing Then
                            lbl.Font = New Font(Me.Font, FontStyle.Bold)
                        Else
                            lbl.Font = New Font(lbl.Font, FontStyle.Bold)
                        End If
                    End If

                    ' Child index 0 puts the warning label first in the panel's control order.
                    Me.PanelContents.Controls.Add(lbl)
                    Me.PanelContents.Controls.SetChildIndex(lbl, 0)

                    myFieldSet.DisplayWarning = True

                End If

            End If
        End Sub
#End Region

#Region " Help support "
        ''' <summary>
        ''' Looks for a help topic specific to the form's mode first, falling back to the plain
        ''' topic.
        ''' </summary>
        Protected Overrides Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)
            Dim modeTopic As String
            ' The mode is formatted by name, so mode Add with topic "Details" looks for
            ' "Add_Details".
            modeTopic = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}_{1}", Me.myFieldSet.Mode, topic)
            If HelpSupport.Utility.TopicExists(modeTopic) Then
                MyBase.ShowHelpTopic(modeTopic, bookmark)
                Return
            End If
            MyBase.ShowHelpTopic(topic, bookmark)
        End Sub
#End Region

    End Class
End Namespace
