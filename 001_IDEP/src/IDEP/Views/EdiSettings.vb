Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.IO
Imports Localisation
Imports EH
Imports EH.Handler
Imports Strings.Utility
Imports IDEP.FieldSets
Imports HelpSupport
Imports Gui
Imports Configuration
Imports Validation.Utility

Namespace IDEP.Views
Partial Public Class EdiSettings

	Private _collapsedWidth, _collapsedHeight, _expandedWidth, _expandedHeight As Integer

	Private chkCompress As Gui.Controls.FlatCheckBox
	Private WithEvents _settingsRecord As EdiSettingsRecord

	Private _office365PasswordAccessLink, _outLookPasswordAccessLink, _gmailPasswordAccessLink As String

	Private _office365, _outlook, _gmail As String

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'This is the form to display when the EDI Settings menu is selected.
		SetIcon(MenuHandling.ImageIndex.Settings)

		'This ensures that the maximize button is not enabled on this form.
		FormBorderStyle = FormBorderStyle.FixedSingle

	End Sub

	Private Sub lnkAppPassword_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAppPassword.LinkClicked
		Try
			lnkAppPassword.Links(lnkAppPassword.Links.IndexOf(e.Link)).Visited = True
			SystemSupport.Utility.Open(CStr(e.Link.LinkData))
		Catch exc As Exception
			EH.Handler.Report(exc)
			' Non-critical failures to open the link are reported and swallowed.
			If IsCritical(exc) Then Throw
		End Try
	End Sub

	' Layout is a mess.... Many different conditions for offical submissions, layout must be adapted
	' for each of these. This might cause problems when translating the form as texts become longer
	' or shorter....
	' probably would be an idea to design the form with different dynamic layout managers. Each of them
	' will take care of one logical part and these logical parts should be stacked on top of each other
	' therefore, all parts have the same border, we just need to define a "group dock style to make the parts
	' stack on top of each other

	Protected Overrides Sub OnSetupForm()
		ViewX.Manager.CenterForm(Me)

		_settingsRecord = New EdiSettingsRecord()

		' The compress checkbox exists only when the record has a Compression field. Otherwise
		' both are Nothing when connected below.
		If _settingsRecord.Compression IsNot Nothing Then
			chkCompress = New Gui.Controls.FlatCheckBox
			chkCompress.Text = ResourceManager.GetCaptionUI("Compress", ContextName)
		End If

		grpAuthentication.Text = ResourceManager.GetCaptionWithoutFallback("MailerAuthentication", ContextName)
		grpSMTPFields.Text = ResourceManager.GetCaptionWithoutFallback("MailerConfiguration", ContextName)

		_office365 = ResourceManager.GetCaptionUI("Office365", ContextName)
		If ResourceManager.NoTranslation(_office365) Then _office365 = "&Office 365"
		optOffice365.Text = _office365

		_outlook = ResourceManager.GetCaptionUI("Outlook", ContextName)
		If ResourceManager.NoTranslation(_outlook) Then _outlook = "&Outlook"
		optOutlook.Text = _outlook

		_gmail = ResourceManager.GetCaptionUI("Gmail", ContextName)
		If ResourceManager.NoTranslation(_gmail) Then _gmail = "&Gmail"
		optGmail.Text = _gmail

		_office365PasswordAccessLink = ResourceManager.GetCaptionUI("Office365AccessLink", ContextName)
		_outLookPasswordAccessLink = ResourceManager.GetCaptionUI("OutlookAccessLink", ContextName)
		_gmailPasswordAccessLink = ResourceManager.GetCaptionUI("GmailAccessLink", ContextName)

		' Literal "\n" sequences in the resource become line breaks. Double spaces are reduced in
		' a single pass, so four spaces become two.
		lblInfo.Text = ResourceManager.GetCaption("Info", ContextName). _
			Replace("\n", vbCrLf).Replace("  ", " ").Replace(vbTab, " ").Trim()

		lblInfo.Visible = False

		Dim applyFtpBatchDefault As Boolean

		If Context.OverallContext.MemberState = Culture.EU.MemberState.AT _
			AndAlso Not "yes".Equals(Environment.GetEnvironmentVariable("IDEP_NO_FORCE_FTP_BATCH"), _
				StringComparison.OrdinalIgnoreCase) Then
			applyFtpBatchDefault = True
		End If

		Dim minimumWidth As Integer
		Dim accu As Integer

		With _settingsRecord
			' connect input fields to DataRow Element
			ConnectControl(.DisplayName, fldDisplayName)
			ConnectControl(.EmailAddress, fldEmailAddress)
			ConnectControl(.EmailPassword, fldEmailPassword)
			ConnectControl(.EmailPortNumber, fldEmailPortNumber)
			ConnectControl(.EmailServer, fldEmailServer)
			ConnectControl(.EmailUserName, fldEmailUsername)
			ConnectControl(.FromEmail, fldFromEmail)
			ConnectControl(.Message, fldMessage)
			ConnectControl(.Subject, fldSubject)

			ConnectControl(.Authentication, chkAuthentication)
			ConnectControl(.AutoEmail, chkAutoEmail)

			ConnectControl(.Mapi, optMapi)
			ConnectControl(.Smtp, optSmtp)
			ConnectControl(.Office365, optOffice365)
			ConnectControl(.Outlook, optOutlook)
			ConnectControl(.Gmail, optGmail)

			ConnectControl(.Compression, chkCompress)
			ConnectControl(.EmailLogging, chkEmailLogging)
			ConnectControl(Nothing, chkEmailProxyWithLogin)
			ConnectControl(Nothing, chkEmailWithDun)
			ConnectControl(Nothing, chkForceLogin)

			ConnectControl(.FtpPassword, fldFtpPassword)

			' FtpPort may differ for different markets
			If applyFtpBatchDefault Then
				' For Austria the port field is left unbound unless IDEP_NO_FORCE_FTP_BATCH is
				' "yes" in any letter case, so the record's FtpPortNumber keeps its own value and
				' edits here are not stored.
				ConnectControl(Nothing, fldFtpPortNumber)
			Else
				ConnectControl(.FtpPortNumber, fldFtpPortNumber)
			End If

			ConnectControl(.FtpServer, fldFtpServer)
			ConnectControl(.FtpUserName, fldFtpUsername)
			ConnectControl(.FtpLogging, chkFtpLogging)

			' FtpBatch default may differ for different markets
			If applyFtpBatchDefault Then
				' Same rule as the port: under the Austrian default the batch checkbox is unbound
				' and FtpBatch is not taken from the dialog.
				ConnectControl(Nothing, chkFtpBatch)
			Else
				ConnectControl(.FtpBatch, chkFtpBatch)
			End If

			ConnectControl(Nothing, chkFtpProxyWithLogin)
			ConnectControl(Nothing, chkFtpWithDun)

			ConnectControl(.ProxyAddress, fldProxyAddress)
			ConnectControl(.ProxyUserName, fldProxyUsername)
			ConnectControl(.ProxyPassword, fldProxyPassword)
			ConnectControl(.ProxyDomain, fldProxyDomain)

			ConnectControl(.PostUserName, fldPostUsername)
			ConnectControl(.PostPassword, fldPostPassword)
			ConnectControl(.PostLogging, chkPostLogging)
		End With

		' remove tabs as requested

		If Context.OverallContext.OfficialByEmail Then
			LayoutManager.AlignCaptions(tpgEmailSettings)
			btnEmailDefaults.ShrinkToFit()
		Else
			tabEdiSettings.TabPages.Remove(tpgEmailSettings)
		End If

		If Context.OverallContext.OfficialByFtp Then
			' The FTP defaults button is removed whenever the FTP tab is kept.
			pnlFtpSettings.Controls.Remove(btnFtpDefaults)
			LayoutManager.AlignCaptions(tpgFtpSettings)
		Else
			tabEdiSettings.TabPages.Remove(tpgFtpSettings)
		End If

		If Context.OverallContext.OfficialByTelecom Then
			btnModemSetup.ShrinkToFit()
		Else
			tabEdiSettings.TabPages.Remove(tpgModemSetup)
		End If

		' Belgium never gets the postal tab, even when postal submission is offered.
		If Context.OverallContext.OfficialByPost AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.BE Then
			lnkPOST_URL.Links.Clear()
			lnkPOST_URL.Text = Context.OverallContext.PostUrl.ToString()
			' The URL is stored as LinkData and read back in lnkPOST_URL_LinkClicked.
			lnkPOST_URL.Links.Add(0, lnkPOST_URL.Text.Length, Context.OverallContext.PostUrl.ToString())
			LayoutManager.AlignCaptions(tpgPostSettings)
		Else
			tabEdiSettings.TabPages.Remove(tpgPostSettings)
		End If

		LayoutManager.AlignCaptions(tpgProxy)
		LayoutManager.ShrinkToFit(tabEdiSettings)

		' calculated minimum width of tab control
		minimumWidth = pnlProxyAddress.Left + pnlProxyAddress.Width + (1 * LayoutManager.HorizontalSpacing)

		' the layout is a bit strange. the grpRadio does not fit the grpAuthentication correct. Should be smaller by some pixel
		grpRadio.Width = grpAuthentication.Width
		' The checkbox sits 16 pixels from the left, so this keeps it inside the group's right
		' edge.
		chkAuthentication.Width = grpRadio.Width - 16

		If Context.OverallContext.OfficialByEmail Then
			' shrink the panel with the email message if necessary
			' must be done before conversion to Anchor

			fldMessage.Width = fldEmailAddress.Width

			' shrink the width of the form if necessary and not to small

			With tabEdiSettings
				' The tab control is laid out without the advanced panel, which AdjustLayout adds
				' back by resizing the form. It is never narrower than the proxy row.
				.Width = .Width - (pnlAdvanced.Width + LayoutManager.HorizontalSpacing)
				If tabEdiSettings.Width < minimumWidth Then tabEdiSettings.Width = minimumWidth
			End With

			' shrink the height of the form if necessary
			' this must be done before new layout, even though the complete layout will be useless anyway

			If Context.OverallContext.OfficialByFtp Then
				' The height saved by dropping the advanced panel. Example: 16 + 384 - (8 + 296) =
				' 96 pixels.
				accu = pnlAdvanced.Top + pnlAdvanced.Height - (pnlFtpSettings.Top + pnlFtpSettings.Height)
			Else
				' Without FTP the saving comes from the basic panel instead. Example: 352 + 8 - 50
				' = 310 pixels. accu stays 0 when email is not offered, so the expanded height
				' then equals the collapsed one.
				accu = pnlBasicSettings.Height + 8
				accu = accu - 50
			End If

			With tabEdiSettings
				.Height = .Height - accu
			End With

		End If

		If Not chkCompress Is Nothing Then
			' display compression beside the auto email option
			Dim g As Graphics = CreateGraphics()
			' Each checkbox is sized to its text plus 24 pixels so the compress box can sit
			' directly to the right of auto email.
			Dim width As Integer = g.MeasureString(chkCompress.Text, chkAutoEmail.Font).ToSize.Width
			chkCompress.Width = width + 24
			width = g.MeasureString(chkAutoEmail.Text, chkAutoEmail.Font).ToSize.Width
			chkAutoEmail.Width = width + 24
			g.Dispose()
			chkCompress.TabIndex = chkAutoEmail.TabIndex + 1
			tpgEmailSettings.Controls.Add(chkCompress)
			tpgEmailSettings.Controls.SetChildIndex(chkCompress, 1)
			LayoutManager.Position(chkCompress, chkAutoEmail, LayoutManager.AttachPosition.Right)
		End If

		Me.ShrinkToFit(False)

		' conversion to Anchor and Autoresizing

		tabEdiSettings.Dock = DockStyle.Fill

		' For autoresize at runtime
		_collapsedWidth = ClientSize.Width
		_collapsedHeight = ClientSize.Height
		' The expanded size must be captured before LoadDataRow and EvaluateAll. Evaluation raises
		' Evaluated, which calls AdjustLayout, and AdjustLayout reads these sizes.
		_expandedWidth = _collapsedWidth + (pnlAdvanced.Width + LayoutManager.HorizontalSpacing)
		_expandedHeight = _collapsedHeight + accu

		' Load the settings record

		_settingsRecord.LoadDataRow(Nothing)

		' Traverse dependencies and display controls as requested

		_settingsRecord.EvaluateAll(True)

		' always display the first tab in front as SelectIndexChanged Event Handler Timing is sometimes strange
		tabEdiSettings.SelectedIndex = 0

		btnDefaultProxy.Text = "..."
		btnDefaultProxy.Left = fldProxyAddress.Left + fldProxyAddress.Width
		' Centres the button vertically in the field. Example: (24 - 20) \ 2 = 2 pixels down.
		btnDefaultProxy.Top = fldProxyAddress.Top + (fldProxyAddress.Height - btnDefaultProxy.Height) \ 2

		' F2 in the proxy address field does the same as the "..." button.
		AddHandler fldProxyAddress.F2, AddressOf btnDefaultProxy_Click
	End Sub

	Private Sub btnDefaultProxy_Click(sender As Object, e As EventArgs) Handles btnDefaultProxy.Click
		Dim defaultProxy As Uri = GetDefaultProxy()

		With _settingsRecord
			' With no system proxy the current address is left unchanged.
			If defaultProxy IsNot Nothing Then
				.ProxyAddress.Value = defaultProxy.ToString()
				.EvaluateAll()
			End If
		End With
	End Sub

	Private Shared Function GetDefaultProxy() As Uri
		Dim myProxy As Uri = Nothing

		Try
			' The registry value is either one "host:port" or a list such as
			' "http=a:80;https=b:443".
			Dim o As Object = RegistryUtility.GetSetting("Software\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyServer", Nothing)

			If o Is Nothing Then Return Nothing

			Dim proxy As String = o.ToString()

			If proxy.Length = 0 Then Return Nothing

			Dim proxyServer As String = Nothing

			' there might be a http entry

			If proxy.IndexOf("http=") >= 0 Then
				' the registry may deliver a list such as 'http=host:port;https=host:port'

				Dim serverList() As String = proxy.Split(New Char() {";"c})
				For Each s As String In serverList
					' Only the http entry is used. A list without one leaves proxyServer Nothing,
					' so no proxy is returned.
					If s.StartsWith("http=") Then proxyServer = AfterFirst(s, "=") : Exit For
				Next
			Else
				proxyServer = proxy
			End If

			If proxyServer IsNot Nothing AndAlso proxyServer.Length > 0 Then

				proxyServer = proxyServer.ToLower(Globalization.CultureInfo.InvariantCulture)

				' add http if not included
				If proxyServer.IndexOf("://") = -1 Then proxyServer = "http://" & proxyServer

				Try
					myProxy = New Uri(proxyServer)
				Catch exc As UriFormatException
					' A malformed value is only logged, and the result stays Nothing.
					Log(exc, proxyServer)
				End Try
			End If

		Catch exc As Exception
			EH.Handler.Report(exc)
			' Critical failures are rethrown wrapped; all others give Nothing.
			If IsCritical(exc) Then Throw New AppException(exc)
			Return Nothing
		End Try

		Return myProxy
	End Function

	Protected Overrides Sub OnOkClick()
		' Apply Data
		_settingsRecord.SaveDataRow(Nothing)
	End Sub


	Private Sub Preferences_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		' check if user wants to save changes
		If Me.DialogResult = DialogResult.Cancel AndAlso _settingsRecord.HasChanges Then
			' Answering no to the confirmation keeps the dialog open with its edits.
			e.Cancel = Not Localisation.Message.Confirm("ConfirmCancel", Text)
		End If
	End Sub


	Private Sub btnModemSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnModemSetup.Click
		Dim s As String = Deployment.Deploy("Euterm") ' actually at this time, "Euterm" is returned, not the resource text
		' A missing modem setup program is shown as an error naming the path, not thrown.
		If Not IO.File.Exists(s) Then ' error means user should be invited to insert proper media before executing modem setup
			Localisation.Message.ShowError("FileDoesNotExist", s)
		Else
			Dim hProcess As Integer
			SystemSupport.Utility.CreateProcess(s, "/I /L:" & Culture.EU.ConvertLanguage(Deployment.Language), hProcess)
		End If
	End Sub

	' overloaded default help handler reroutes to the corresponding topic of the selected tab

	Protected Overrides Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)
		' Help is looked up by the selected tab's control name and falls back to the caller's
		' topic.
		Dim fileID As String = ViewX.ManagedForm.GetControlName(tabEdiSettings.SelectedTab)
		If TopicExists(fileID) Then
			MyBase.ShowHelpTopic(fileID, bookmark)
		Else
			MyBase.ShowHelpTopic(topic, bookmark)
		End If
	End Sub

	' Email Settings: First row: Server, Port Number Fields
	' Second row: Authentication Username, Password

	Private Sub AdjustLayout()

		pnlBasicSettings.Visible = chkAutoEmail.Checked
		pnlAdvanced.Visible = chkAutoEmail.Checked

		Dim trio As Boolean = (optOffice365.Checked OrElse optOutlook.Checked OrElse optGmail.Checked)
		' A hosted service always needs credentials and server fields, whatever the Authentication
		' checkbox says.
		grpAuthentication.Visible = chkAuthentication.Checked OrElse trio
		grpSMTPFields.Visible = optSmtp.Checked OrElse trio

		If optMapi.Checked Then
			' With MAPI the SMTP fields are hidden, so authentication moves up under the radio
			' group. The extra 10 pixels match the group's top margin.
			grpAuthentication.Top = grpRadio.Top + grpRadio.Height
		Else
			grpAuthentication.Top = grpSMTPFields.Top + grpSMTPFields.Height
		End If
		grpAuthentication.Top += 10

		chkEmailProxyWithLogin.Visible = optSmtp.Checked OrElse trio

		If Context.OverallContext.OfficialByEmail Then
			' Autoresize
			Dim newWidth As Integer, newHeight As Integer
			If chkAutoEmail.Checked Then newWidth = _expandedWidth Else newWidth = _collapsedWidth
			If chkAutoEmail.Checked Then newHeight = _expandedHeight Else newHeight = _collapsedHeight

			' if again, set to existing value, no more event sent
			If ClientSize.Height <> newHeight OrElse ClientSize.Width <> newWidth Then
				ClientSize = New Size(newWidth, newHeight)
			End If
		End If
	End Sub

	Private Sub EnableOkButton(isValid As Boolean)
		' Enabling depends on current panel

		If Not isValid Then
			' When the record is invalid, the modem tab always allows OK. Email and FTP check only
			' their own fields. Proxy and Post never allow OK. With no matching tab the button
			' keeps its state.
			If tabEdiSettings.SelectedTab Is tpgModemSetup Then
				OkButton.Enabled = True
			ElseIf tabEdiSettings.SelectedTab Is tpgEmailSettings Then
				OkButton.Enabled = _settingsRecord.FieldsAreValid(True)
			ElseIf tabEdiSettings.SelectedTab Is tpgFtpSettings Then
				OkButton.Enabled = _settingsRecord.FieldsAreValid(False)
			ElseIf tabEdiSettings.SelectedTab Is tpgProxy Then
				OkButton.Enabled = False
			ElseIf tabEdiSettings.SelectedTab Is tpgPostSettings Then
				OkButton.Enabled = False
			End If
		Else
			OkButton.Enabled = True
		End If
	End Sub

	Private Sub tabEdiSettings_SelectedIndexChanged(sender As System.Object, e As EventArgs) Handles tabEdiSettings.SelectedIndexChanged
		' Translate SelectedIndexChanged Event into Tab change event
		If _settingsRecord IsNot Nothing Then ' may be called at SetupForm()
			EnableOkButton(_settingsRecord.IsValid)
		End If
	End Sub

	' There are two distinct possibilities: Either EMail values are used, or Proxy and FTP values. The other possibility
	' should be concealed

	Private Sub myFieldSet_Evaluated(isValid As Boolean) Handles _settingsRecord.Evaluated
		Dim name As String = Nothing

		' internal data have already been parsed either by field or pseudo-field

		EnableOkButton(isValid)

		' convert Mail Media back to dialog control
		' separated to be able to change the mail media without changing the strings
		If _settingsRecord.Smtp IsNot Nothing AndAlso _settingsRecord.Smtp.Value Then
			' With no MailClient, name stays Nothing and the label shows only the SMTP caption.
			If _settingsRecord.MailClient IsNot Nothing Then name = _settingsRecord.MailClient
			lblMailSystem.Text = ResourceManager.GetCaption("Smtp", ContextName) & " " & name
		ElseIf _settingsRecord.Mapi IsNot Nothing AndAlso _settingsRecord.Mapi.Value Then
			' With MAPI a missing client is shown as the "Incorrect" caption rather than left
			' blank.
			If _settingsRecord.MailClient Is Nothing Then
				name = ResourceManager.GetCaption("Incorrect", ContextName)
			Else
				name = _settingsRecord.MailClient
			End If
			lblMailSystem.Text = ResourceManager.GetCaption("Mapi", ContextName) & " " & name
		End If

		' ------------------------------------------------------------------------------------------

		If _settingsRecord.Trio Then

			' in the end, we have ONE link. It has to connect
			Dim accessLink, vendor As String

			' Trio is taken to mean one of the three is set; anything other than Office 365 or
			' Outlook falls through to Gmail.
			If _settingsRecord.Office365.Value Then
				accessLink = _settingsRecord.Office365AccessLink
				vendor = _office365
				lnkAppPassword.Text = _office365PasswordAccessLink
			ElseIf _settingsRecord.Outlook.Value Then
				accessLink = _settingsRecord.OutlookAccessLink
				vendor = _outlook
				lnkAppPassword.Text = _outLookPasswordAccessLink
			Else
				accessLink = _settingsRecord.GmailAccessLink
				vendor = _gmail
				lnkAppPassword.Text = _gmailPasswordAccessLink
			End If

			' Strips the mnemonic marker from the option caption. Example: "&Office 365" becomes
			' "Office 365".
			lblMailSystem.Text = vendor.Replace("&", String.Empty)

			lnkAppPassword.Links.Clear()
			' A single link spans the whole text, and its LinkData is the URL that
			' lnkAppPassword_LinkClicked opens.
			lnkAppPassword.Links.Add(0, lnkAppPassword.Text.Length, accessLink)
			SetToolTip(lnkAppPassword, accessLink)
			lnkAppPassword.Visible = True
			lblInfo.Visible = True

		Else

			lblInfo.Visible = False
			lnkAppPassword.Visible = False

		End If

		AdjustLayout()
	End Sub

	Private Sub btnEmailDefaults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEmailDefaults.Click
		' more dependencies if market or user selection changes

		_settingsRecord.RestoreEmailDefaults(True)
	End Sub

	Private Sub lnkPOST_URL_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkPOST_URL.LinkClicked
		lnkPOST_URL.Links(lnkPOST_URL.Links.IndexOf(e.Link)).Visited = True
		Dim url As String = CType(e.Link.LinkData, String)
		If url IsNot Nothing Then SystemSupport.Utility.Open(url)
	End Sub

End Class
End Namespace
