' Dialog where the user picks an output medium and a range of returns or PSIs, backed by an
' OfficialOutputRecord field set held in myFieldSet. The constructor builds that record.
' OnSetupForm binds each option control to its field, adds an automatic-email checkbox when email
' output is offered, loads and evaluates the fields, chooses initial focus from Media, and then
' sizes and arranges the controls. The Evaluated handler keeps tooltips, the returns group and the
' OK button in step with the field values. OnOkClick saves the fields, and the read-only
' properties expose the chosen values to the caller.
Imports EntryControls
Imports System.ComponentModel
Imports Validation
Imports Validation.Utility
Imports Gui
Imports IDEP.FieldSets.Gui
Imports IDEP.FieldSets
Imports Caching
Imports IDEP.Types
Imports System.Globalization
Imports IDEP.CaptionUtility
Imports Controls = Gui.Controls
Imports Localisation
Imports Localisation.UiHelpers

Namespace IDEP.Views
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Dialog showing possible selections that can be made in the screen and the
'''     options that are available for the output
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Public Class OfficialOutput

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Assign context and icon to the dialog
	''' </summary>
	''' -----------------------------------------------------------------------------
	Sub New(fromReturn As Integer, toReturn As Integer, ediSettings As EdiSettingsRecord, useSelection As Boolean)
		Me.New()
		AssignContextName("OfficialOutput")
		' The field set is created after the parameterless constructor runs, and every property
		' and handler in this class reads it.
		myFieldSet = New OfficialOutputRecord(fromReturn, toReturn, ediSettings, useSelection)
		Me.SetIcon(MenuHandling.ImageIndex.OfficialOutput)
		Me.FormBorderStyle = FormBorderStyle.FixedSingle
	End Sub

	Public ReadOnly Property FromReturn As Integer
		Get
			' A hidden range field yields 0 rather than its value. The invariant culture makes
			' text such as "12" convert to 12 whatever the user's locale.
			If myFieldSet.FromReturn.Visible Then
				Return Convert.ToInt32(myFieldSet.FromReturn.Value, CultureInfo.InvariantCulture)
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property ToReturn As Integer
		Get
			' Unlike FromReturn, this also guards against a field set without a ToReturn field.
			If myFieldSet.ToReturn IsNot Nothing AndAlso myFieldSet.ToReturn.Visible Then
				Return Convert.ToInt32(myFieldSet.ToReturn.Value, CultureInfo.InvariantCulture)
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property AllPsis As Boolean
		Get
			' A field set without an AllPsis field reports False.
			If myFieldSet.AllPsis Is Nothing Then
				Return False
			Else
				Return myFieldSet.AllPsis.Value
			End If
		End Get
	End Property

	Public ReadOnly Property Media As OutputBitmap
		Get
			Return myFieldSet.Media
		End Get
	End Property

	Public ReadOnly Property AutomaticEmail As Boolean
		Get
			' The checkbox exists only when OnSetupForm offered email output outside SE and AT, so
			' Nothing means automatic email is off.
			If chkAutoEmail Is Nothing Then
				Return False
			Else
				Return chkAutoEmail.Checked
			End If
		End Get
	End Property
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	Creates the interface and field set including some specific rules
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Overrides Sub OnSetupForm()
		Dim visibleButtons As Integer
		' PT relabels the from-picker as a return number, clears the selection caption and hides
		' the PSI group. With TPD active the captions stay as designed. Otherwise the PSI group
		' takes the ReturnsSelection caption only when a translation exists.
		If Context.OverallContext.MemberState = Culture.EU.MemberState.PT Then
			Me.pckFrom.Text = ResourceManager.GetCaption("ReturnNumber", Me.ContextName)
			Me.grpSelectReturns.Text = ""
			Me.grpPsi.Visible = False
		ElseIf Context.OverallContext.TpdActive Then
			'Nothing changed on titles
		Else
			Dim defaultTitle As String
			defaultTitle = ResourceManager.GetCaption("ReturnsSelection", Me.ContextName)
			If Not ResourceManager.NoTranslation(defaultTitle) Then
				grpPsi.Text = defaultTitle
			End If
		End If
		' ConnectControl's result tells whether the option was bound, and only then is the tooltip
		' set and the count raised.
		If ConnectControl(myFieldSet.Internet, optInternet) AndAlso Not Context.OverallContext.Url Is Nothing Then
			SetToolTip(optInternet, Context.OverallContext.Url.ToString)
			visibleButtons += 1
		End If
		If ConnectControl(myFieldSet.Disk, optDisk) Then
			visibleButtons += 1
		End If

		If ConnectControl(myFieldSet.Telecom, optTelecom) Then
			visibleButtons += 1
		End If

		If ConnectControl(myFieldSet.Email, optEmail) AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.SE _
		AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.AT Then
			visibleButtons += 1
			' The checkbox is built in code, so it exists only in this branch.
			chkAutoEmail = New Gui.Controls.FlatCheckBox
			chkAutoEmail.Text = ResourceManager.GetCaptionUI("AutoEmail", Me.ContextName)
			chkAutoEmail.CheckAlign = ContentAlignment.MiddleRight
			chkAutoEmail.TextAlign = ContentAlignment.MiddleRight
			grpMedia.Controls.Add(chkAutoEmail)
			' visibleButtons is reused here as an index: if optEmail sits at child index 3, the
			' checkbox is placed at index 4, right after it in the group's control order.
			visibleButtons = grpMedia.Controls.GetChildIndex(optEmail) + 1
			grpMedia.Controls.SetChildIndex(chkAutoEmail, visibleButtons)

			ConnectControl(myFieldSet.AutoEmail, chkAutoEmail)
		End If

		ConnectControl(myFieldSet.Ftp, optFtp)

		If ConnectControl(myFieldSet.Post, optPost) AndAlso Not Context.OverallContext.PostUrl Is Nothing Then
			SetToolTip(optPost, Context.OverallContext.PostUrl.ToString)
		End If
		ConnectControl(myFieldSet.AllPsis, optAllPsis)
		ConnectControl(myFieldSet.CurrentPsi, optCurrentPsi)
		ConnectControl(myFieldSet.AllReturns, optAllEntries)
		ConnectControl(myFieldSet.SelectedReturns, optSelectReturns)

		' The recipient picker is bound with no field behind it.
		ConnectControl(Nothing, Me.pckRecipient)
		ConnectControl(myFieldSet.FromReturn, Me.pckFrom)
		Me.pckFrom.AssignShowFields(New CacheColumn(0) {})
		ConnectControl(myFieldSet.ToReturn, Me.pckTo)
		Me.pckTo.AssignShowFields(New CacheColumn(0) {})
		ConnectF2Handler(pckFrom)
		ConnectF2Handler(pckTo)
		pckFrom.OverruleAutomaticTab = True
		pckTo.OverruleAutomaticTab = True

		' Values are loaded and evaluated before Media is read below to choose the focused option.
		myFieldSet.LoadDataRow(Nothing)
		myFieldSet.EvaluateAll(True)
		myFieldSet.EvaluateAll(True)

		' The option matching the stored medium gets focus. With no recognised medium, focus falls
		' to email when that field exists.
		Select Case myFieldSet.Media
			Case OutputBitmap.Diskette
				Me.ActiveControl = optDisk
			Case OutputBitmap.Email
				Me.ActiveControl = optEmail
			Case OutputBitmap.Ftp
				Me.ActiveControl = optFtp
			Case OutputBitmap.Telecom
				Me.ActiveControl = optTelecom
			Case OutputBitmap.Post
				Me.ActiveControl = optPost
			Case OutputBitmap.Internet
				Me.ActiveControl = optInternet
			Case Else
				If Not myFieldSet.Email Is Nothing Then
					Me.ActiveControl = optEmail
				End If
		End Select
		LayoutManager.AlignCaptions(PanelContents)
		'And make sure all outputbuttons have the same size
		Dim gr As Graphics = CreateGraphics
		Dim maxWidth As Integer
		Dim fromTextWidth As Integer
		' The widest caption across both groups sets a common width. For example, a widest text of
		' 96 px gives every option 96 + 24 = 120 px.
		For Each ctrl As Control In grpMedia.Controls
			maxWidth = Math.Max(maxWidth, gr.MeasureString(ctrl.Text, ctrl.Font).ToSize.Width)
		Next
		For Each ctrl As Control In grpPsi.Controls
			maxWidth = Math.Max(maxWidth, gr.MeasureString(ctrl.Text, ctrl.Font).ToSize.Width)
		Next
		maxWidth += 24  'Width of grouped button is about 20 pixels
		For Each ctrl As Control In grpMedia.Controls
			ctrl.Width = maxWidth
		Next
		For Each ctrl As Control In grpPsi.Controls
			ctrl.Width = maxWidth
		Next
		' The from-picker fits MaxLength nines plus a scroll bar and 7 pixels. For example,
		' "99999" at 35 px with a 17 px bar gives 59 px plus the caption width. The to-picker
		' copies it.
		fromTextWidth = gr.MeasureString(New String("9"c, myFieldSet.FromReturn.MaxLength), pckFrom.Font).ToSize().Width +
			SystemInformation.VerticalScrollBarWidth + 5 + 2
		pckFrom.Width = fromTextWidth + pckFrom.CaptionWidth
		pckTo.Width = pckFrom.Width
		pckRecipient.AutoSizeField()

		'let the form shrink-wrap around the panel
		pnlTop.Height = 24
		' The layout pass runs first, so the group sizes read below are final.
		LayoutManager.LayoutContainer(PanelContents)
		'let the panel, selectgroupbox and the media and psigroupboxes shrink-wrap as well
		If grpPsi.Visible Then
			' With PSIs shown, the selection group spans the top panel. Otherwise the panel, media
			' group and selection group all take the wider of the two group widths.
			grpSelectReturns.Width = pnlTop.Width
		Else
			Dim maxTopWidth As Integer = Math.Max(grpMedia.Width, grpSelectReturns.Width)
			pnlTop.Width = maxTopWidth
			grpMedia.Width = maxTopWidth
			grpSelectReturns.Width = maxTopWidth
		End If
		' The media and PSI groups are given equal heights so that they line up side by side.
		Dim maxHeight As Integer = Math.Max(grpMedia.Height, grpPsi.Height)
		grpMedia.Height = maxHeight
		grpPsi.Height = maxHeight

		' The recipient picker is placed below the selection group after its size is known.
		pckRecipient.Top = grpSelectReturns.Bottom + LayoutManager.FieldSpacing
		pckRecipient.Left = grpSelectReturns.Left

		' The graphics object was needed only for text measuring above.
		gr.Dispose()
		ShrinkToFit(False, False)

	End Sub


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	We need to do something with the output button first
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Overrides Sub OnOkClick()
		' The chosen values are written back to the field set, which the public properties read
		' after the dialog closes.
		myFieldSet.SaveDataRow(Nothing)
	End Sub

	''' <summary>
	''' Automatic email shows the official address in the tooltip, and manual email shows the
	''' telecom output folder. No outputs disables OK. A valid email choice further needs configured
	''' mail for automatic sending, or a valid TelecomOutputPath otherwise.
	''' </summary>
	Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
		If Not myFieldSet.AutoEmail Is Nothing Then
			If myFieldSet.AutoEmail.Value Then
				SetToolTip(optEmail, myFieldSet.OfficialEmailAddress)
			Else
				SetToolTip(optEmail, FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath")))
			End If
		End If
		' The selection group follows the visibility of the from-return field.
		If Not myFieldSet.FromReturn.Visible Then
			grpSelectReturns.Visible = False
		Else
			grpSelectReturns.Visible = True
		End If
		If myFieldSet.Outputs = 0 Then
			OkButton.Enabled = False
		Else
			If isValid AndAlso Not myFieldSet.Email Is Nothing AndAlso myFieldSet.Email.Value Then
				If myFieldSet.AutoEmail.Value Then
					isValid = myFieldSet.EmailIsConfigured
				Else
					isValid = OfficialOutputRecord.ValidPath("TelecomOutputPath")
				End If
			End If
			OkButton.Enabled = isValid
		End If
	End Sub

	Private Sub OfficialOutput_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
		' Only an OK close of an FR email output is checked.
		If DialogResult <> Windows.Forms.DialogResult.OK Then Return
		If Context.OverallContext.MemberState <> Culture.EU.MemberState.FR Then Return
		Dim emailAddress As String
		If myFieldSet.Media <> OutputBitmap.Email Then Return
		Dim title As String
		If Context.OverallContext.TpdActive Then
			emailAddress = Context.OverallContext.LocalSetting("TpdContactEmail")
			title = "TPD"
		Else
			emailAddress = Context.PsiContext.Current.ContactEmail
			title = "PSIDetails"
		End If
		' A missing contact address gives a warning only, since e.Cancel is never set, so the
		' dialog still closes.
		If emailAddress Is Nothing OrElse emailAddress.Length = 0 Then
			Localisation.Message.ShowWarning("FillInEmail", ResourceManager.GetCaption(title, "Title"))
		End If
	End Sub

	Private Sub OfficialOutput_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout

		' With the PSI group hidden, the top panel is centred. For example, a client width of 400
		' and a panel of 300 give Left 50, and the selection group aligns to it.
		If Not grpPsi.Visible Then
			pnlTop.Left = (Me.ClientWidth - pnlTop.Width) \ 2
			grpSelectReturns.Left = pnlTop.Left
		End If
	End Sub
	Private Sub optEmail_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEmail.CheckedChanged
		If Not chkAutoEmail Is Nothing Then
			' Automatic email can be toggled only while the email option is selected.
			chkAutoEmail.Enabled = optEmail.Checked
		End If
	End Sub

	Private Sub chkAutoEmail_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoEmail.CheckedChanged
		If Not chkAutoEmail Is Nothing Then
			' Repeats the Evaluated tooltip choice so the tooltip updates as soon as the box is
			' clicked.
			If chkAutoEmail.Checked Then
				SetToolTip(optEmail, myFieldSet.OfficialEmailAddress)
			Else
				SetToolTip(optEmail, FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath")))
			End If
		End If
	End Sub
End Class
End Namespace
