' Runs the official EDI submission for one PSI or all PSIs. Perform shows the options dialog under
' a single-user lock, adjusts the media and range for the member state, and calls OfficialOutput.
' OfficialOutput resolves and validates the collecting centre and the settings, then builds an EDI
' driver, plus a VIES driver for DK with ETS. The drivers' files go to the chosen media through
' the OutputFile overloads, which log and commit each session and show the result. ShowEdiLog then
' opens the log with a legend and an optional hyperlink. The fields carry the dialog choices,
' e-mail text and per-file output results between these steps.
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports IDEP.Types

Namespace IDEP.Output
	''' <summary>
	''' Implements IOutput for the official output; Perform is the only entry point, and it must run
	''' before the private methods because they read _dialog and the range fields it sets.
	''' </summary>
	Public Class [Official]
		Implements IOutput

#Region " Private data "

		''' <summary>
		''' Return range; Perform sets both to 0 for the all-PSIs case, and ShowEdiLog treats a zero
		''' sum as "no range".
		''' </summary>
		Private _fromNumber As Int32
		Private _toNumber As Int32
		''' <summary>
		''' "*" when all PSIs were chosen, otherwise the current PSI id; read by ShowEdiLog to build
		''' the legend.
		''' </summary>
		Private _psi As String
		''' <summary>
		''' Recipient address from ComputeEmailAddress, replaced by the SKAT contact e-mail in VIES
		''' mode; used for SMTP/MAPI sending and for the mailto link.
		''' </summary>
		Private _email As String
		Private _subject As String
		''' <summary>
		''' E-mail body and subject from the last e-mail output; ShowEdiLog puts them into the
		''' $BODY$ and $SUBJECT$ placeholders of a mailto link.
		''' </summary>
		Private _body As String
		Private _useSelection As Boolean
		Private _dialog As Views.OfficialOutput
		Private _ediSettings As FieldSets.EdiSettingsRecord
		''' <summary>
		''' Results of the last OutputFile call (descriptor, info and file name); the ETS overload
		''' reads them after each file is sent.
		''' </summary>
		Private _outputMnemonic As String
		Private _outputInfo As String
		Private _outputFilename As String
		''' <summary>
		''' VIES counterparts of the output info and file name, written only when OutputFile runs in
		''' VIES mode, so the EDI values survive the VIES call.
		''' </summary>
		Private _viesInfo As String
		Private _viesFilename As String
		''' <summary>
		''' Set from the outputter after each send; once true, the ETS overload skips the VIES file,
		''' logging and the success message.
		''' </summary>
		Private _aborted As Boolean
#End Region

#Region " Construction "
		''' <summary>
		''' Settings are loaded and evaluated here, so the dialog and every later validation read
		''' computed field values.
		''' </summary>
		Public Sub New(ByVal fromNumber As Int32, ByVal toNumber As Int32, _
				ByVal useSelection As Boolean)
			MyBase.New()
			_fromNumber = fromNumber
			_toNumber = toNumber
			_ediSettings = New FieldSets.EdiSettingsRecord()
			_useSelection = useSelection

			' loads global EDI settings
			_ediSettings.LoadDataRow(Nothing)
			' evaluates all fields so that the expressions (if any) set fields' values
			_ediSettings.EvaluateAll(True)
		End Sub

#Region " IDisposable "
		''' <summary>
		''' Releases the dialog created by Perform and the EDI settings created by the constructor;
		''' both are set to Nothing so a second call does nothing.
		''' </summary>
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If _dialog IsNot Nothing Then
					_dialog.Dispose()
					_dialog = Nothing
				End If
				If _ediSettings IsNot Nothing Then
					_ediSettings.Dispose()
					_ediSettings = Nothing
				End If
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region

#End Region

#Region " Private methods "
		''' <summary>
		''' Returns False when there is no PSI, the lock is held, the user cancels, validation fails
		''' or a non-critical exception occurs; a non-critical exception leaves the function without
		''' a Return, so it yields the default False.
		''' </summary>
		Public Function Perform() As Boolean Implements IOutput.Perform

			If Not Context.PsiContext.IsPresent Then
				Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("OfficialOutput"))
				Return False
			End If

			' operation is restricted to one user at a time
			If (Not Operations.Support.AcquireLock("OfficialOutput")) Then Return False

			' The dialog receives the settings object, so choices made there can change the
			' settings before they are read below.
			_dialog = New Views.OfficialOutput(_fromNumber, _toNumber, _ediSettings, _useSelection)
			Dim dr As DialogResult = _dialog.ShowDialog(Main.MainWindow)
			' The dialog is shown before the Try, but any Return inside the Try, including the
			' Cancel one, still runs the Finally, so the lock is released on every path after it
			' was acquired.
			Try
				If dr = DialogResult.Cancel Then Return False
				Dim all As Boolean = _dialog.AllPsis
				' All PSIs clears the range to 0/0, which ShowEdiLog later reads as "no range"
				' through the sum check.
				If all Then
					_psi = "*"
					_fromNumber = 0
					_toNumber = 0
				Else
					_psi = Context.PsiContext.CurrentId
					_fromNumber = _dialog.FromReturn
					_toNumber = _dialog.ToReturn
				End If

				' Always passed as Nothing; OfficialOutput picks the actual collecting centre
				' itself.
				Dim recipient As String = Nothing
				Dim media As OutputBitmap = _dialog.Media
				Select Case Context.OverallContext.MemberState
					Case Culture.EU.MemberState.BE
						' BE requirement: Post is sent by OneGate directly, Internet by OneGate manually
						Select Case media
							Case OutputBitmap.Post
								media = OutputBitmap.OneGateDirect
							Case OutputBitmap.Internet
								media = OutputBitmap.OneGateManual
						End Select
					Case Else
				End Select

				' The e-mail checkbox is saved and re-evaluated only when an AutoEmail field
				' exists; SE and AT never write it.
				If Context.OverallContext.MemberState <> Culture.EU.MemberState.SE AndAlso _
						Context.OverallContext.MemberState <> Culture.EU.MemberState.AT Then
					' update local auto-email (report submission by E-mail) (except for SE and AT member states)
					' from runtime choice in OfficialOutput
					If _ediSettings.AutoEmail IsNot Nothing Then
						_ediSettings.AutoEmail.Value = _dialog.AutomaticEmail
						_ediSettings.SaveDataRow(Nothing)
						' evaluates again so that the expressions use the saved data
						_ediSettings.EvaluateAll(True)
					End If
				End If

				' PT exports a single return: for example a range 5..9 becomes 5..5.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.PT Then
					_toNumber = _fromNumber
				End If

				Dim result As Boolean = OfficialOutput(all, _fromNumber, _toNumber, recipient, media)
				If result Then
					If Main.MainWindow IsNot Nothing Then
						' After a successful output, the EDI log list, if it is open, is refreshed
						' to show the new session.
						Dim listActor As ActorX.ListActor = Main.MainWindow.FindActor(GetType(Actors.EdiLogListActor))
						If listActor IsNot Nothing Then
							' refreshes the view regarding selection criteria
							listActor.RefreshList(True)
						End If
					End If
				End If

				Return result

			Catch ex As Exception
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex)
				End If
			Finally
				FileSystem.LockManager.ReleaseLock("OfficialOutput")
			End Try
		End Function

		''' <summary>
		''' Chooses the recipient, checks the media and member-state prerequisites (each failure
		''' shows a warning and returns False), then generates the output and delegates delivery to
		''' OutputFile.
		''' </summary>
		Private Function OfficialOutput(ByVal allPsis As Boolean, _
				ByVal fromReturn As Int32, ByVal toReturn As Int32, ByVal recipient As String, _
				ByVal media As OutputBitmap) As Boolean

			' defaults collecting centre
			If Context.OverallContext.CcCollectionCentres.Count = 1 Then
				recipient = Context.OverallContext.CcCollectionCentres.GetByIndex(0).Key
			End If

			' for all PSIs case - use the TPD Recipient, if any
			If recipient Is Nothing Then
				' With TPD active, the TPD recipient is used; a single PSI may override it with
				' its own recipient only when the local settings allow and enable this.
				If Context.OverallContext.TpdActive Then
					recipient = Context.OverallContext.LocalSetting("TpdRecipient")
					' allow usage Collecting Centre field from PSI Details instead of TpdRecipient
					If Not allPsis AndAlso Context.OverallContext.AllowUsePsiRecipient AndAlso Context.OverallContext.UsePsiRecipient Then
						recipient = Context.PsiContext.Current.Recipient
					End If
				Else
					recipient = Context.PsiContext.Current.Recipient
				End If
			End If

			If recipient Is Nothing OrElse recipient.Length = 0 Then
				Localisation.Message.ShowWarning("NoCollectingCentre")
				Return False
			End If
			' The recipient must be a key in the collecting-centre cache, or nothing is generated.
			If Not Context.OverallContext.CcCollectionCentres.Contains(recipient) Then
				Localisation.Message.ShowWarning("InvalidCollectingCentre", recipient)
				Return False
			End If

			_email = _ediSettings.ComputeEmailAddress(recipient)

			' Per media, the setting the delivery will need must be present: an FTP server, an
			' address for SMTP/MAPI e-mail, or a contact e-mail for Post/Internet; BE has already
			' turned Post/Internet into OneGate media, which need none of these here.
			Select Case media
				Case OutputBitmap.Ftp
					If _ediSettings.FtpServer Is Nothing OrElse _
						 _ediSettings.FtpServer.Value Is Nothing OrElse _ediSettings.FtpServer.Value.Length = 0 Then
						Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("Server", "EdiSettings"))
						Return False
					End If
				Case OutputBitmap.Email
					Select Case _ediSettings.EmailMethod
						Case OutputBitmap.InetEmail, OutputBitmap.MapiEmail
							If _email Is Nothing OrElse _email.Length = 0 Then
								Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("EmailAddress", "EdiSettings"))
								Return False
							End If
					End Select

				Case OutputBitmap.Post, OutputBitmap.Internet
					Dim cContactEmail As String
					If Context.OverallContext.TpdActive Then
						cContactEmail = Context.OverallContext.LocalSetting("TpdContactEmail")
					Else
						cContactEmail = Context.PsiContext.Current.ContactEmail
					End If
					If cContactEmail Is Nothing OrElse cContactEmail.Length = 0 Then
						Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("ContactEmail", "PSIDetails"))
						Return False
					End If

				Case Else

			End Select

			' agreement Id
			If Context.OverallContext.SendAgreementId AndAlso _
					Context.OverallContext.MemberState <> Culture.EU.MemberState.FI AndAlso _
					Context.OverallContext.MemberState <> Culture.EU.MemberState.BE AndAlso _
					Context.OverallContext.AgreementId Is Nothing Then
				Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("AgreementId"))
				Return False
			End If

			' reverse routing address
			If Context.OverallContext.ReverseRoutingAddress.Length = 0 AndAlso Context.OverallContext.RoutingAddressUse <> Types.RoutingAddressUse.None Then
				Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("ReverseRoutingAddress"))
				Return False
			End If

			' receiver Id
			If Context.OverallContext.SendRecipientReference AndAlso _
					Context.OverallContext.RecipientReference Is Nothing Then
				Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("RecipientReference"))
				Return False
			End If

			' Austria authentication code
			If Context.OverallContext.MemberState = Culture.EU.MemberState.AT AndAlso _
					Context.OverallContext.SendAuthentication AndAlso _
					Context.OverallContext.AuthenticationCode Is Nothing Then
				Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("AuthenticationCode"))
				Return False
			End If

			Dim ediDriver As Edi.Driver = Nothing
			Dim viesDriver As Edi.Driver = Nothing
			Dim result As Boolean
			Try
				' creates EDI output
				If Context.OverallContext.XmlOutput Then
					' The second argument is True only for the two OneGate media.
					ediDriver = New Edi.Driver(Edi.Driver.OutputKind.Xml, media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual)
				Else
					ediDriver = New Edi.Driver(Edi.Driver.OutputKind.Edifact, media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual)
				End If

				' The SMTP server is passed to the driver only for Internet e-mail.
				If _ediSettings IsNot Nothing AndAlso _ediSettings.EmailServer IsNot Nothing AndAlso _
						_ediSettings.EmailMethod = OutputBitmap.InetEmail Then
					ediDriver.MailServerAddress = _ediSettings.EmailServer.Value
				End If
				' configure the EDI output
				ediDriver.Configure(allPsis, fromReturn, toReturn, recipient, Main.ProgressBar)
				' generate the EDI output
				result = ediDriver.Generate()

				Dim viesResult As Boolean = True
				' DK with ETS also generates a VIES output addressed to the SKAT collecting
				' centre, over the same range.
				If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
					' creates the VIES output
					viesDriver = New Edi.Driver(Edi.Driver.OutputKind.Vies, False)
					' configures the VIES output
					viesDriver.Configure(allPsis, fromReturn, toReturn, "SKAT", Main.ProgressBar)
					' generates the VIES output
					viesResult = viesDriver.Generate()
				End If

				' outputs the EDI file to the media
				If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
					' ETS
					If Not result OrElse Not viesResult Then
						' A failure of either driver reports only the EDI driver's error message.
						Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("OfficialOutput"), ediDriver.ErrorMessage)
						result = False
					Else
						' Output goes ahead when either the EDI messages or the VIES lines are
						' non-empty; for example, 0 messages and 12 VIES lines still send the VIES
						' file.
						If ediDriver.MessageCount = 0 AndAlso viesDriver.Data.TotalLineCount = 0 Then
							' neither EDI messages nor VIES lines
							Localisation.Message.ShowWarning("NoOutput", Localisation.ResourceManager.GetCaption("OfficialOutput"))
							result = False
						Else
							If OutputFile(ediDriver, viesDriver, media) Then
								result = True
							Else
								result = False
							End If
						End If
					End If
				Else
					' non ETS
					If Not result Then
						Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("OfficialOutput"), ediDriver.ErrorMessage)
					Else
						If ediDriver.MessageCount = 0 Then
							Localisation.Message.ShowWarning("NoOutput", Localisation.ResourceManager.GetCaption("OfficialOutput"))
							result = False
						Else
							' conclude is True, so the single-file overload logs, commits and
							' reports by itself; the ETS path instead does this in the two-driver
							' overload.
							If OutputFile(ediDriver, media, False, True) Then
								result = True
							Else
								result = False
							End If
						End If
					End If
				End If

			Catch ex As Exception
				result = False
				EH.Handler.Report(ex, allPsis, fromReturn, toReturn, recipient, media)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex, allPsis, fromReturn, toReturn, recipient, media)
				End If
			Finally
				' The drivers are disposed on every path, success, failure or exception, after
				' OutputFile has finished with their files.
				If ediDriver IsNot Nothing Then
					ediDriver.Dispose()
					ediDriver = Nothing
				End If
				If viesDriver IsNot Nothing Then
					viesDriver.Dispose()
					viesDriver = Nothing
				End If
			End Try

			Return result
		End Function

		''' <summary>
		''' Builds a four-line legend for the EDI log view: index 0 holds PSI and range, 1 the file
		''' name, 2 an optional hyperlink, 3 the media caption.
		''' </summary>
		Private Sub ShowEdiLog(ByVal data As DataView, _
				ByVal filename As String, ByVal media As OutputBitmap, ByVal mnemonic As String)

			' -1- Legend
			Dim legend As String(), area As String, psi As String

			' "*" means all PSIs; the legend then shows the TPD declarant when TPD is active,
			' otherwise the current PSI.
			If _psi = "*" Then
				If Context.OverallContext.TpdActive Then
					psi = Formatters.FormatPsi(Context.OverallContext.LocalSetting("TpdDeclarant"))
					area = String.Concat(psi, " (", Context.OverallContext.LocalSetting("TpdOrganisation"), ") ")
				Else
					psi = Formatters.FormatPsi(Context.PsiContext.CurrentId)
					area = psi
					If Context.PsiContext.Current IsNot Nothing Then
						area = String.Concat(area, " (", Context.PsiContext.Current.Name, ") ")
					End If
				End If
			Else
				psi = Formatters.FormatPsi(_psi)
				area = String.Concat(psi, " (", Context.PsiContext.Current.Name, ") ")
			End If

			ReDim legend(3)
			' A zero sum marks the all-PSIs case from Perform; for example 0+0 omits the From/To
			' part, while 3+7 shows "From: 3  To: 7".
			If _fromNumber + _toNumber = 0 Then
				legend(0) = String.Format(CultureInfo.InvariantCulture, "{0}: {1}", _
					Localisation.ResourceManager.GetCaption("Psi"), area)
				legend(3) = String.Format(CultureInfo.InvariantCulture, "{0}: {1}", _
					Localisation.ResourceManager.GetCaption("Media"), Localisation.ResourceManager.GetCaption(mnemonic, "EdiLog"))
			Else
				legend(0) = String.Format(CultureInfo.InvariantCulture, "{0}: {1}  {2}: {3}  {4}: {5}", _
					Localisation.ResourceManager.GetCaption("Psi"), area, _
					Localisation.ResourceManager.GetCaption("From"), _fromNumber, Localisation.ResourceManager.GetCaption("To"), _toNumber)
				legend(3) = String.Format(CultureInfo.InvariantCulture, "{0}: {1}", _
					Localisation.ResourceManager.GetCaption("Media"), Localisation.ResourceManager.GetCaption(mnemonic, "EdiLog"))
			End If

			' OneGate direct sends leave no local file, so the file name line stays empty.
			If media <> OutputBitmap.OneGateDirect Then
				legend(1) = filename
			End If
			legend(2) = Nothing

			' For e-mail, a mailto link comes from _email when no URL is configured or for FR;
			' otherwise the configured URL is used only when its scheme is http, https or mailto.
			If media = OutputBitmap.Email Then
				Dim linkUri As Uri = Context.OverallContext.Url
				If linkUri Is Nothing OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
					' no URL configured (or FR): the link is built from the e-mail address
					If _email IsNot Nothing AndAlso _email.Length <> 0 Then
						' we'll try to create an interactive E-MAIL link
						Try
							' An address that already starts with "mailto:" in any case is not
							' prefixed again.
							If _email.ToLower(CultureInfo.InvariantCulture).StartsWith("mailto:") Then
								linkUri = New Uri(_email)
							Else
								linkUri = New Uri("mailto:" & _email)
							End If
							legend(2) = linkUri.AbsoluteUri
						Catch ex As Exception
							EH.Handler.Report(ex, _email)
							If EH.Handler.IsCritical(ex) Then
								Throw New EH.AppException(ex, media)
							End If
							' non critical exception
						End Try
					End If
				ElseIf linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps OrElse _
						 linkUri.Scheme = Uri.UriSchemeMailto Then
					legend(2) = linkUri.AbsoluteUri
				End If

				' patch the BODY and SUBJECT
				If linkUri IsNot Nothing AndAlso linkUri.Scheme = Uri.UriSchemeMailto Then
					Dim s As String = linkUri.ToString()
					Try
						If _body Is Nothing Then
							s = s.Replace("$BODY$", "no-body")
						Else
							s = s.Replace("$BODY$", _body)
						End If
						If _subject Is Nothing Then
							s = s.Replace("$SUBJECT$", "no-subject")
						Else
							s = s.Replace("$SUBJECT$", _subject)
						End If
						Dim uriClick As Uri = New Uri(s)
						legend(2) = uriClick.AbsoluteUri
					Catch ex As Exception
						EH.Handler.Report(ex, s)
						If EH.Handler.IsCritical(ex) Then
							Throw New EH.AppException(ex, media)
						End If
						' non-critical exception
					End Try
				End If

			Else
				Select Case media
					' Internet and OneGate media link to the configured URL; other media get no
					' hyperlink.
					Case OutputBitmap.Internet, OutputBitmap.OneGateDirect, OutputBitmap.OneGateManual
						If Context.OverallContext.Url IsNot Nothing Then
							legend(2) = Context.OverallContext.Url.AbsoluteUri
						End If
					Case Else
						' no hyperlink
				End Select
			End If

			Actors.EdiLogListActor.ShowLog(data, Main.MainWindow, True, legend, media)
		End Sub

		''' <summary>
		''' Outputs EDI and VIES files to the given OutputMedia
		''' </summary>
		''' <param name="ediDriver">The EDI output datastream holder</param>
		''' <param name="viesDriver">The VIES output datastream holder</param>
		''' <param name="media">The OutputBitmap element corresponding to the selected output device</param>
		''' <returns>True if the output has succeeded, False in other case</returns>
		''' <remarks></remarks>
		Private Function OutputFile(ByVal ediDriver As Edi.Driver, ByVal viesDriver As Edi.Driver, ByVal media As OutputBitmap) As Boolean
			' ETS: outputs the EDI file, then the VIES file
			Dim ediFilename As String = Nothing
			Dim ediInfo As String = Nothing
			Dim ediMnemonic As String = Nothing
			_aborted = False
			Dim result As Boolean = True
			' The EDI file is sent only when there are EDI messages; the VIES file only when
			' nothing was aborted, the EDI step (if any) succeeded, and VIES lines exist.
			If ediDriver.MessageCount <> 0 Then
				result = OutputFile(ediDriver, media, False, False)
				ediFilename = _outputFilename
				ediInfo = _outputInfo
				ediMnemonic = _outputMnemonic
			End If

			' skat VIES file is sent via E-Mail only
			Const viesMedia As OutputBitmap = OutputBitmap.Email
			If Not _aborted AndAlso result AndAlso viesDriver.Data.TotalLineCount <> 0 Then
				' The VIES file always goes by e-mail, with conclude False, so its logging and
				' messages happen below.
				result = OutputFile(viesDriver, viesMedia, True, False)
				If ediFilename Is Nothing Then
					ediFilename = _viesFilename
				Else
					ediFilename = ediFilename & ", " & _viesFilename
				End If

				' Info texts that are equal ignoring case are not repeated; for example "X" and
				' "x" give "X", while "X" and "Y" give "X,Y".
				If ediInfo Is Nothing Then
					ediInfo = _viesInfo
				ElseIf String.Compare(_outputInfo, _viesInfo, StringComparison.OrdinalIgnoreCase) <> 0 Then
					ediInfo = ediInfo & "," & _viesInfo
				End If
			End If

			' Sessions are logged and committed only for files that were produced, and only when
			' nothing failed or was aborted.
			If result AndAlso Not _aborted Then
				If ediDriver.MessageCount <> 0 Then
					ediDriver.Logger.LogSession(ediMnemonic, result, _outputFilename, _outputInfo)
					ediDriver.Logger.Commit(result, media)
				End If
				If viesDriver.Data.TotalLineCount <> 0 Then
					' This uses _outputMnemonic, which at this point holds the VIES call's
					' descriptor.
					viesDriver.Logger.LogSession(_outputMnemonic, result, _viesFilename, _viesInfo)
					viesDriver.Logger.Commit(result, viesMedia)
				End If
			End If

			' The message key is media plus "OK" or "NOK"; when no such message exists, the EdiLog
			' caption of that key becomes the argument and a generic message is used instead.
			Dim key As String = Nothing
			Dim localization As String = Nothing
			Dim mnemonic As String
			If result Then
				mnemonic = media.ToString() & "OK"
				localization = "OperationComplete"
			Else
				mnemonic = media.ToString() & "NOK"
				localization = "ErrorAction"
			End If
			If Not Localisation.ResourceManager.MessageExists(mnemonic) Then
				key = Localisation.ResourceManager.GetCaption(mnemonic, "EdiLog")
				If key Is Nothing Then key = String.Empty
				mnemonic = localization
			End If

			If _aborted Then
				Localisation.Message.ShowWarning("OperationAborted", Localisation.ResourceManager.GetCaption("OfficialOutput"))
			ElseIf result Then
				' merges the VIES LogDriver to the EDI LogDriver
				ediDriver.Logger.Merge(viesDriver.Logger)
				Localisation.Message.ShowInformation(mnemonic, key, ediFilename, ediInfo)
				' The legend gets the last call's descriptor, which is the VIES one when a VIES
				' file was sent.
				ShowEdiLog(ediDriver.Logger.DataView, ediFilename, media, _outputMnemonic)
			Else
				Localisation.Message.ShowWarning(mnemonic, key, ediFilename, ediInfo)
			End If

			Return result
		End Function


		''' <summary>
		''' Outputs an EDI or VIES file to the given OutputMedia
		''' </summary>
		''' <param name="ediDriver">The EDI output datastream holder</param>
		''' <param name="media">The OutputBitmap element corresponding to the selected output device</param>
		''' <param name="viesMode">If True, the output is a VIES file; an EDI file in other case</param>
		''' <returns>True if the output has succeeded, False in other case</returns>
		''' <remarks></remarks>
		Private Function OutputFile(ByVal ediDriver As Edi.Driver, ByVal media As OutputBitmap, ByVal viesMode As Boolean, ByVal conclude As Boolean) As Boolean
			Dim useMailMethod As Boolean
			Dim ext As String
			Dim gateOutput As OneGateOutput = Nothing

			' determine the extension according to the type of media
			If Context.OverallContext.XmlOutput OrElse media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual Then
				ext = ".xml"
			Else
				ext = ".EDI"
				If Context.OverallContext.MemberState = Culture.EU.MemberState.PT Then ext = ".CSV"
			End If

			' the EDI output is held in a temporary disk file
			Dim diskPath As String = ediDriver.FileName

			' check whether the EDI output file has been successfully created
			If Not File.Exists(diskPath) Then
				Return False
			End If

			Dim archiveName As String = Nothing
			Dim outputter As IOutputTarget = Nothing
			' determines whether compression is turned on
			Dim compress As Boolean = ((Context.OverallContext.UseCompression And media) = media)
			' determines whether encryption is turned on
			Dim encrypt As Boolean = ((Context.OverallContext.UseEncryption And media) = media)

			' The EDI settings can only switch compression off, never on.
			If compress AndAlso _ediSettings.Compression IsNot Nothing AndAlso Not _ediSettings.Compression.Value Then
				' compression can be turned off in the EDI settings
				compress = False
			End If

			' VIES files are plain ".dat" files, never compressed or encrypted, sent to SKAT's
			' contact e-mail, or to "unknown@unknown" when SKAT is not a known centre.
			If viesMode Then
				ext = ".dat"
				compress = False
				encrypt = False
				' the e-mail address of SKAT comes from its collecting centre
				Dim collectingCentreCacheItem As Caching.CacheItem = Context.OverallContext.CcCollectionCentres("SKAT")
				If collectingCentreCacheItem Is Nothing Then
					_email = "unknown@unknown"
				Else
					_email = DirectCast(collectingCentreCacheItem.Obj, CacheObjects.CollectingCentreObject).ContactEmail
				End If
			End If

			Try
				' --------------------------------------------------
				' -1- DEFINE SUBSTITUTION VARIABLES (WITHIN XML INTERNET SETTINGS)
				Dim xmlInetSettings As Configuration.XmlSettings = _ediSettings.InetSettings
				' Substitutions that the internet settings templates can use: %D date as ddMMyyyy,
				' %T time as HHmmss, %J the three-digit day of the year (day 5 becomes "005"), %V
				' the sender.
				xmlInetSettings.DefineSubstitution("%D", String.Format(CultureInfo.InvariantCulture, "{0:ddMMyyyy}", ediDriver.Data.Timestamp))
				xmlInetSettings.DefineSubstitution("%T", String.Format(CultureInfo.InvariantCulture, "{0:HHmmss}", ediDriver.Data.Timestamp))
				xmlInetSettings.DefineSubstitution("%J", String.Format(CultureInfo.InvariantCulture, "{0:000}", ediDriver.Data.Timestamp.DayOfYear))
				xmlInetSettings.DefineSubstitution("%V", ediDriver.Data.Sender)

				Dim attachment As String = Nothing
				Dim descriptor As String = media.ToString()
				Dim info As String = Nothing
				Dim mediaName As String
				' mediaName is used only for the FTP and Telecom file names below.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
					mediaName = "ED"
				Else
					mediaName = "EDI"
				End If
				If viesMode Then
					mediaName = "SKAT_"
				End If

				Select Case media
					Case OutputBitmap.Diskette
						info = Localisation.ResourceManager.GetCaption("OfficialOnDiskette")
						' Diskette names join the timestamp's yyMM, the two-digit last interchange
						' number and the configured extension; for example interchange 7 gives
						' "07" after the yyMM part.
						attachment = String.Format(CultureInfo.InvariantCulture, "{0:yyMM}{1:00}00.{2}", _
							ediDriver.Data.Timestamp, Context.OverallContext.LastInterchangeNumber, _
							Context.OverallContext.DisketteOutputExtension)
						outputter = New DiskOutput(True)
						CType(outputter, DiskOutput).Label = _
							String.Format(CultureInfo.InvariantCulture, "{0},{1:yyMMddHHss}", ediDriver.Data.Sender, ediDriver.Data.Timestamp)

					Case OutputBitmap.Internet
						info = Localisation.ResourceManager.GetCaption("OfficialByInternet")
						attachment = String.Concat(ediDriver.Data.Sender, "_", ediDriver.Data.InterchangeId, ext)
						descriptor = "OfficialByInternet"
						' Internet output writes the file to disk and sends nothing over the
						' network.
						outputter = New DiskOutput(False, True)

					Case OutputBitmap.Post
						attachment = String.Concat(ediDriver.Data.Sender, "_", ediDriver.Data.InterchangeId, ext)
						' %F/%B are defined first so the attachment template can build on the
						' default name, then defined again so later templates see the final name.
						xmlInetSettings.DefineSubstitution("%F", attachment)
						xmlInetSettings.DefineSubstitution("%B", Path.GetFileNameWithoutExtension(attachment))
						Dim s As String = xmlInetSettings.GetString("Email", "Attachment")
						If s IsNot Nothing Then
							attachment = s
							xmlInetSettings.DefineSubstitution("%F", attachment)
							xmlInetSettings.DefineSubstitution("%B", Path.GetFileNameWithoutExtension(attachment))
						End If
						descriptor = "Post"

						outputter = New HttpOutput()
						With CType(outputter, HttpOutput)
							If Context.OverallContext.TpdActive Then
								.Email = Context.OverallContext.LocalSetting("TpdContactEmail")
							Else
								.Email = Context.PsiContext.Current.ContactEmail
							End If
							.RemoteFileName = attachment

							.Url = Context.OverallContext.PostUrl

							' optional credentials from the local settings, else from the EDI settings
							If Context.OverallContext.PostUrlUserName IsNot Nothing Then
								.UserName = Context.OverallContext.PostUrlUserName
							Else
								.UserName = _ediSettings.PostUserName.Value
							End If
							If Context.OverallContext.PostUrlPassword IsNot Nothing Then
								.Password = Context.OverallContext.PostUrlPassword
							Else
								.Password = _ediSettings.PostPassword.Value
							End If
							.Logging = _ediSettings.PostLogging.Value
						End With

					Case OutputBitmap.Email
						attachment = String.Concat(ediDriver.Data.Sender, "_", ediDriver.Data.InterchangeId, ext)
						If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
							' DK specific requirement: different prefix is used for file attachments for tax (DST) and VAT (SKAT) EDIFACT transactions
							If viesMode Then
								attachment = String.Concat("SKAT_", attachment)
							Else
								attachment = String.Concat("DST_", attachment)
							End If
						End If
						xmlInetSettings.DefineSubstitution("%F", attachment)
						xmlInetSettings.DefineSubstitution("%B", Path.GetFileNameWithoutExtension(attachment))
						Dim s As String = xmlInetSettings.GetString("Email", "Attachment")
						If s IsNot Nothing Then
							attachment = s
							xmlInetSettings.DefineSubstitution("%F", attachment)
							xmlInetSettings.DefineSubstitution("%B", Path.GetFileNameWithoutExtension(attachment))
						End If
						' From here media is the configured e-mail method, so it decides the
						' outputter, the log entry and the message keys; VIES always uses the
						' plain Email method, which writes to disk.
						media = _ediSettings.EmailMethod
						If viesMode Then media = OutputBitmap.Email

						Dim descriptor1, contactPerson, email, body, subject As String
						Select Case media
							Case OutputBitmap.Email
								descriptor = "NAEmail"
								outputter = New DiskOutput(False)
							Case OutputBitmap.MapiEmail
								descriptor = "Mapi"
								outputter = New EmailOutput(False)
							Case OutputBitmap.InetEmail
								descriptor = "Smtp"
								outputter = New EmailOutput(True)
								useMailMethod = True
							' An unknown e-mail method stops the output with a warning; line
							' breaks come from "|" in the caption.
							Case Else
								Localisation.Message.Show( _
									Localisation.ResourceManager.GetCaption("EmailNotConfigured").Replace("|", vbNewLine), _
									Nothing, MessageBoxIcon.Exclamation, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, _
									Nothing, Nothing)
								Return False
						End Select

						Dim uName As String = Context.OverallContext.User.Id
						If Context.OverallContext.TpdActive Then
							descriptor1 = Context.OverallContext.LocalSetting("TpdOrganisation")
							contactPerson = Context.OverallContext.LocalSetting("TpdContactPerson")
							email = Context.OverallContext.LocalSetting("TpdContactEmail")
						Else
							descriptor1 = Context.PsiContext.Current.Name
							contactPerson = Context.PsiContext.Current.ContactPerson
							email = Context.PsiContext.Current.ContactEmail
						End If

						' defines the substitution variables for the e-mail settings
						xmlInetSettings.DefineSubstitution("%U", Context.OverallContext.User.Id)
						' uName holds the user id, so %U and %N get the same value.
						xmlInetSettings.DefineSubstitution("%N", uName)
						xmlInetSettings.DefineSubstitution("%P", contactPerson)
						xmlInetSettings.DefineSubstitution("%C", descriptor1)
						If Context.OverallContext.MessageEnabled Then
							xmlInetSettings.DefineSubstitution("%M", _ediSettings.Message.Value)
						Else
							xmlInetSettings.DefineSubstitution("%M", String.Empty)
						End If

						' e-mail body and subject from the settings
						body = xmlInetSettings.GetString("Email", "Body")
						subject = xmlInetSettings.GetString("Email", "Subject")

						' VIES mail may use its own subject, when the settings define a non-empty
						' one.
						If viesMode Then
							Dim skat_subject As String = xmlInetSettings.GetString("Email", "SKAT_Subject")
							If Not String.IsNullOrEmpty(skat_subject) Then
								subject = skat_subject
							End If
						End If

						' Saved before the optional subject suffix below, so the mailto link gets
						' the template subject.
						_body = body
						_subject = subject

						' Only MAPI and SMTP get recipient and sender details; the plain Email
						' method just writes the file.
						If media <> OutputBitmap.Email Then

							Dim fromEmail As String = _ediSettings.FromEmail.Value
							If fromEmail Is Nothing OrElse fromEmail.Length = 0 Then fromEmail = email
							If fromEmail Is Nothing OrElse fromEmail.Length = 0 Then fromEmail = ediDriver.Data.Sender & "@sender.example"

							Dim displayName As String = _ediSettings.DisplayName.Value
							If displayName Is Nothing OrElse displayName.Length = 0 Then displayName = contactPerson
							If displayName Is Nothing OrElse displayName.Length = 0 Then displayName = ediDriver.Data.Sender & "-" & descriptor1

							' SUBJECT only when optional email SUBJECT IS ENABLED
							If Context.OverallContext.SubjectEnabled Then
								' String.Concat treats Nothing as empty, so a missing template
								' subject with suffix "Q" gives "Q" after Trim.
								subject = String.Concat(subject, " ", _ediSettings.Subject.Value).Trim()
							End If

							With CType(outputter, EmailOutput)
								.ToEmail = _email
								.FromEmail = fromEmail
								.DisplayName = displayName
								.Organisation = descriptor1
								.Attachment = attachment
								.Logging = _ediSettings.EmailLogging.Value
								.Server = _ediSettings.EmailServer.Value
								.Port = Convert.ToInt32(_ediSettings.EmailPortNumber.Value)

								' config required UserName Password pair
								If _ediSettings.Authentication.Value Then
									.UserName = _ediSettings.EmailUserName.Value
									.Password = _ediSettings.EmailPassword.Value
								End If
								.Subject = subject
								.Body = body
							End With
						End If

					Case OutputBitmap.Ftp
						' FTP and Telecom names use the next interchange number; for example
						' mediaName "EDI" and last number 4 give "EDI0005.103", or "ED0005.103"
						' for FR.
						attachment = String.Format(CultureInfo.InvariantCulture, "{0}00{1:00}.103", _
							mediaName, Context.OverallContext.LastInterchangeNumber + 1)

						xmlInetSettings.DefineSubstitution("%F", attachment)
						xmlInetSettings.DefineSubstitution("%B", Path.GetFileNameWithoutExtension(attachment))
						Dim ftpBatch As Boolean
						If _ediSettings.FtpBatch IsNot Nothing Then ftpBatch = _ediSettings.FtpBatch.Value
						' batch mode is forced for AT
						If Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then
							' during testing, the forced batch mode can be turned off using the IDEP_NO_FORCE_FTP_BATCH=yes environment variable
							If Not "yes".Equals(Environment.GetEnvironmentVariable("IDEP_NO_FORCE_FTP_BATCH"), StringComparison.OrdinalIgnoreCase) Then
								ftpBatch = True
							End If
						End If
						outputter = New FtpOutput(ftpBatch)
						With CType(outputter, FtpOutput)
							.Server = _ediSettings.FtpServer.Value
							.Port = Convert.ToInt32(_ediSettings.FtpPortNumber.Value)
							.UserName = _ediSettings.FtpUserName.Value
							.Password = _ediSettings.FtpPassword.Value
							' Remote directory and file name come from templates that can use %F
							' and %B.
							.Directory = xmlInetSettings.GetString("Ftp", "Directory")
							.RemoteFileName = xmlInetSettings.GetString("Ftp", "Filename")
							.Logging = _ediSettings.FtpLogging.Value
						End With

					Case OutputBitmap.Telecom
						attachment = String.Format(CultureInfo.InvariantCulture, "{0}00{1:00}.103", _
							mediaName, Context.OverallContext.LastInterchangeNumber + 1)
						outputter = New TelecomOutput()

					Case OutputBitmap.OneGateManual, OutputBitmap.OneGateDirect
						' OneGate sends the driver's own file and file list, without renaming,
						' compression or encryption.
						archiveName = diskPath
						gateOutput = New OneGateOutput()
						outputter = gateOutput
						With gateOutput
							.FileList = ediDriver.FileList

							If media = OutputBitmap.OneGateDirect Then
								.Logging = True
								.Url = Context.OverallContext.PostUrl

								' AllPsis is read from the dialog that Perform created; with TPD
								' and all PSIs, or a PSI with neither agreement id nor recipient,
								' the local-settings credentials are used.
								If (_dialog.AllPsis AndAlso Context.OverallContext.TpdActive) OrElse _
									(Context.PsiContext.Current.AgreementId = String.Empty AndAlso _
											Context.PsiContext.Current.Recipient = String.Empty) Then
									' multiple PSIs processing (TPD) or no PSI credentials: use the Local Settings values
									.UserName = Context.OverallContext.AgreementId
									.Password = Context.OverallContext.AuthenticationCode
									.CertLocation = Context.OverallContext.Recipient
									.CertPassword = Context.OverallContext.RecipientReference
								Else
									.UserName = Context.PsiContext.Current.AgreementId
									.Password = Context.PsiContext.Current.AuthenticationCode
									.CertLocation = Context.PsiContext.Current.Recipient
									.CertPassword = Context.PsiContext.Current.RecipientReference
								End If

								' VB string "=" treats Nothing as empty, so an unset value counts
								' as missing too; login or certificate path, and password or
								' certificate password, are each required.
								If .UserName = String.Empty AndAlso .CertLocation = String.Empty Then
									' no credentials entered
									Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("AgreementId", "Missing"))
									Return False
								End If
								If .Password = String.Empty AndAlso .CertPassword = String.Empty Then
									Localisation.Message.ShowWarning("ValueMissing", Localisation.ResourceManager.GetCaption("AuthenticationCode", "Missing"))
									Return False
								End If
							End If
						End With

				End Select

				Select Case media
					Case OutputBitmap.OneGateDirect, OutputBitmap.OneGateManual
					Case Else
						' renames the disk file to the attachment name
						archiveName = Path.ChangeExtension(Path.Combine(Path.GetDirectoryName(diskPath), _
								attachment), ext)
						FileSystem.Utility.DeleteFile(archiveName)
						If Not FileSystem.Utility.Rename(diskPath, archiveName) Then
							Localisation.Message.ShowWarning("CantCreateFile", archiveName)
							Return False
						End If

						' COMPRESSION
						If compress AndAlso Not Compression.Utility.Compress(archiveName) AndAlso _
								Not Localisation.Message.Confirm("CompressFail", attachment) Then
							' operation was not confirmed
							Return False
						End If

						' ENCRYPTION
						If encrypt Then
							Dim encryptInfo As Encryption.EncryptInfo = Nothing
							' Encryption logs to one file per day in the log directory.
							Dim destination As String = String.Format(CultureInfo.InvariantCulture, "Encrypt_{0:ddMMyyyy}.txt", DateTime.Now)
							encryptInfo.LogFile = Deployment.Deploy("LogDirectory", destination)
							encryptInfo.RecipientId = Context.OverallContext.KeyId
							encryptInfo.PubRing = Deployment.MemberStateFile(Context.OverallContext.PubRing)
							encryptInfo.Comments = SystemSupport.VersionInfo.Summary
							encryptInfo.Dll = Deployment.Deploy("encrypt.dll")
							If Not Encryption.Utility.Encrypt(archiveName, encryptInfo) AndAlso _
									Not Localisation.Message.Confirm("EncryptFail", attachment, encryptInfo.Result) Then
								' operation was not confirmed
								Return False
							End If
						End If
				End Select

				' -5- OUTPUTS A FILE
				Dim result As Boolean = outputter.Output(archiveName)
				If useMailMethod Then
					Dim emailOutputter As EmailOutput = TryCast(outputter, EmailOutput)
					If emailOutputter IsNot Nothing AndAlso Not String.IsNullOrEmpty(emailOutputter.MailMethod) Then
						descriptor = emailOutputter.MailMethod
					End If
				End If

				' Results are stored for the ETS overload, in the VIES or the EDI fields depending
				' on viesMode.
				_outputMnemonic = descriptor
				_aborted = outputter.Aborted
				If viesMode Then
					_viesInfo = outputter.Info
					_viesFilename = outputter.FileName
				Else
					_outputInfo = outputter.Info
					_outputFilename = outputter.FileName
				End If

				' Without conclude, the caller does the logging and the messages.
				If Not conclude Then
					Return result
				End If

				Dim psierr As String = String.Empty

				If Not outputter.Aborted Then
					ediDriver.Logger.LogSession(descriptor, result, outputter.FileName, outputter.Info)

					If media = OutputBitmap.OneGateDirect Then
						' stores the OneGate file list in the log
						ediDriver.Logger.FileList = gateOutput.FileList

						' processes in a FOR EACH loop the ONEGATE result document list populated by OneGateOutput
						For Each kvp As KeyValuePair(Of String, String) In ediDriver.Logger.FileList
							' OneGate marks failed PSIs with "$PSIERR$"; their keys are collected
							' with a leading space each, for example " A B" for two failures.
							If "$PSIERR$".Equals(kvp.Value, StringComparison.Ordinal) Then
								' stores the failed PSI in a string list
								psierr &= " " & kvp.Key
							End If
						Next
					End If
					ediDriver.Logger.Commit(result, media)
				End If

				Dim localizedMessageKey As String
				Dim ediLogKey As String = Nothing
				Dim fallbackKey As String
				' Message keys are media plus a suffix: OK, PARTLY when some PSIs failed, or for
				' OneGate failures PROXYERROR (HTTP 407), USERERROR (HTTP 500) or NOK; other
				' failures give NOK or PSIERR.
				If result Then
					If psierr = String.Empty Then
						localizedMessageKey = media.ToString() & "OK"
					Else
						localizedMessageKey = media.ToString() & "PARTLY"
					End If

					fallbackKey = "OperationComplete"
				Else
					If gateOutput IsNot Nothing Then
						Select Case gateOutput.ResponseCode
							Case HttpStatusCode.ProxyAuthenticationRequired
								localizedMessageKey = media.ToString() & "PROXYERROR"
								Exit Select
							Case HttpStatusCode.InternalServerError
								localizedMessageKey = media.ToString() & "USERERROR"
								Exit Select
							Case Else
								localizedMessageKey = media.ToString() & "NOK"
								Exit Select
						End Select
					Else
						If psierr = String.Empty Then
							localizedMessageKey = media.ToString() & "NOK"
						Else
							localizedMessageKey = media.ToString() & "PSIERR"
						End If
					End If
					fallbackKey = "ErrorAction"
				End If

				' A missing message falls back to the generic key, with the specific key's EdiLog
				' caption passed as an argument.
				If Not Localisation.ResourceManager.MessageExists(localizedMessageKey) Then
					ediLogKey = Localisation.ResourceManager.GetCaption(localizedMessageKey, "EdiLog")
					localizedMessageKey = fallbackKey
				End If
				If ediLogKey Is Nothing Then ediLogKey = String.Empty

				If result Then
					If media = OutputBitmap.Post Then
						' shows the contact e-mail of the HTTP post
						Dim email As String = DirectCast(outputter, HttpOutput).Email
						Localisation.Message.ShowInformation(localizedMessageKey, ediLogKey, outputter.FileName, outputter.Info, email)
					Else
						Localisation.Message.ShowInformation(localizedMessageKey, ediLogKey, outputter.FileName, outputter.Info, psierr)
					End If

					' For PORTUGAL, the folder containing the .CSV outputted file is opened in explorer automatically.
					If Context.OverallContext.MemberState = Culture.EU.MemberState.PT AndAlso "NAEmail".Equals(descriptor) Then
						Dim psiOutput As String = outputter.FileName
						If Not Path.IsPathRooted(psiOutput) Then
							psiOutput = Path.Combine(FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath")), psiOutput)
						End If

						If File.Exists(psiOutput) Then
							Try
								Process.Start("explorer", " /select," & psiOutput)
							Catch ex As Exception
								EH.Handler.Report(ex, outputter.FileName)
								If EH.Handler.IsCritical(ex) Then
									Throw New EH.AppException(ex, psiOutput)
								End If
								' non-critical exception
							End Try
						End If
					End If

					ShowEdiLog(ediDriver.Logger.DataView, outputter.FileName, media, descriptor)

				Else
					If outputter.Aborted Then
						Localisation.Message.ShowWarning("OperationAborted", info)
					Else
						' When a OneGate direct send fails with no per-PSI errors, the detail text
						' is built from the last error, the response code and the web exception
						' text.
						If media = OutputBitmap.OneGateDirect AndAlso psierr = String.Empty AndAlso gateOutput IsNot Nothing Then
							psierr = gateOutput.LastError & ": " & gateOutput.ResponseCode.ToString() & " " & gateOutput.WebExceptionVerbose
						End If
						If gateOutput Is Nothing Then
							Localisation.Message.ShowWarning(localizedMessageKey, ediLogKey, outputter.FileName, outputter.Info, psierr)
						Else
							' OneGate file-system errors show the output path and a hint to check
							' it, instead of the generic failure message.
							Select Case gateOutput.LastError
								Case "CantCreateDirectory", "CantCreateFile"
									Localisation.Message.ShowWarning(gateOutput.LastError, _
										Context.OverallContext.LocalSetting("TelecomOutputPath") & " => " & "OneGate", _
										Localisation.ResourceManager.GetCaption("CheckOutputPath"))
								Case Else
									' gateOutput.WebExceptionVerbose is part of psierr
									Localisation.Message.ShowWarning(localizedMessageKey, ediLogKey, outputter.FileName, outputter.Info, psierr)
							End Select
						End If
					End If
				End If

				Return result

			Catch ex As Exception
				EH.Handler.Report(ex, media)
				If EH.Handler.IsCritical(ex) Then
					Throw New EH.AppException(ex, media)
				End If
				' Non-critical exceptions are reported and end in False; critical ones are
				' rethrown wrapped.
				Return False
				' non-critical exception

			Finally
				If outputter IsNot Nothing Then
					outputter.Dispose()
					outputter = Nothing
				End If

				gateOutput = Nothing

				' delete the disk file just created
				FileSystem.Utility.DeleteFile(archiveName)
			End Try
		End Function

#End Region
	End Class
End Namespace
