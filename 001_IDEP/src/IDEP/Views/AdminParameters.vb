' Edits administrative parameters in a form bound to its actor's field set. The actor constructor
' takes the record, links each field to its control and sets up the form. Each evaluation of the
' record raises Evaluated, which refreshes the error message and OK button. After the base OK
' handling, a valid, editable record triggers an email-sending warning.
Namespace IDEP.Views
Public Class AdminParameters

#Region " Constructor "

	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

#End Region

#Region " FieldSet "

	Private WithEvents myFieldSet As FieldSets.AdminParametersRecord

#End Region

#Region " Initializer "

	''' <summary>
	''' The field set must be stored before ConnectControls and SetupForm use it; with no actor,
	''' nothing is bound.
	''' </summary>
	Public Sub New(ByVal actor As Actors.AdminParametersActor)
		MyBase.New(actor)
		InitializeComponent()
		If Not actor Is Nothing Then
			myFieldSet = actor.FieldSet
			ConnectControls(myFieldSet)
			SetupForm()
			Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		End If
	End Sub

#End Region

#Region " Initializer "

	Protected Overrides Sub OnUpdateView()
		' Re-evaluates every field, which raises Evaluated and so refreshes the message and button
		' states.
		myFieldSet.EvaluateAll(True)
	End Sub

#End Region

#Region " Connect "

	Private Sub ConnectControls(ByVal record As FieldSets.AdminParametersRecord)
		If Not record Is Nothing Then
			With record
				Validation.Utility.ConnectControl(.Workstation, Me.fldWorkstation)
				Validation.Utility.ConnectControl(.ReverseRoutingAddress, Me.fldReverseRoutingAddress)
				' The input path panel is always taken out, so it never shows on this form.
				grpContents.Controls.Remove(pnlInputPath)
				' VB's Or does not short-circuit, so the output path is always connected, even in
				' consult mode. The browse button is dropped when connecting fails or the actor
				' only consults.
				If Not Validation.Utility.ConnectControl(.TelecomOutputPath, Me.fldTelecomOutputPath) _
				Or Me.Actor.Mode = ActorX.Mode.Consult Then
					pnlOutputPath.Controls.Remove(btnOutputPath)
				End If
				Validation.Utility.ConnectControl(.LastInterchangeNumber, Me.fldLastInterchangeNumber)
				Validation.Utility.ConnectControl(.IncrementalNumber, Me.fldIncrementalNumber)
				Validation.Utility.ConnectControl(.OfficialByEmail, Me.fldOfficialByEmail)
				Validation.Utility.ConnectControl(.OfficialByFtp, Me.fldOfficialByFtp)
				Validation.Utility.ConnectControl(.OfficialByTelecom, Me.fldOfficialByTelecom)
				Validation.Utility.ConnectControl(.OfficialOnDiskette, Me.fldOfficialOnDiskette)
				Validation.Utility.ConnectControl(.OfficialByPost, Me.fldOfficialByPost)
				Validation.Utility.ConnectControl(.OfficialByInternet, Me.fldOfficialByInternet)
				Validation.Utility.ConnectControl(.ArchiveEnabled, Me.fldArchiveEnabled)
				Validation.Utility.ConnectControl(.AutomaticEuro, Me.fldAutomaticEuro)
			End With
		End If
	End Sub

#End Region

#Region " Setup Form "

	Protected Overrides Sub OnSetupForm()
		Gui.LayoutManager.AlignCaptions(PanelContents)
		btnPrint.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
		ShrinkToFit(False)
		' Routes both the output path field and its button to PromptTelecomPath.
		Utility.ConnectF2Handler(Me.fldTelecomOutputPath, btnOutputPath, AddressOf Me.PromptTelecomPath)
	End Sub

	Private Sub AdminParameters_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
		' Runs on every layout pass so the print button stays to the left of OK after resizing.
		Gui.LayoutManager.Position(btnPrint, OkButton, Gui.LayoutManager.AttachPosition.Left)
	End Sub

	Private Sub PromptTelecomPath(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim field As Validation.TextField = Utility.GetField(sender)
		If field Is Nothing Then Return
		Dim title As String = Localisation.ResourceManager.GetCaption(field.Name, ContextName)
		Dim initialValue As String = field.Value
		Dim newValue As String = FileSystem.Prompt.GetDirectory(initialValue, title, True)
		' If the prompt returns Nothing, the field keeps its current value.
		If newValue Is Nothing Then Return
		field.Value = newValue

	End Sub

#End Region

#Region " FieldSet Evaluated "

	Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
		Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)
		' OK is enabled only while the whole record is valid.
		OkButton.Enabled = isValid
		' Each browse button follows its field's visibility, as set by the evaluation.
		btnInputPath.Visible = fldTelecomInputPath.Visible
		btnOutputPath.Visible = fldTelecomOutputPath.Visible

	End Sub

#End Region

#Region " Button Handlers "

	Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
		Me.Actor.Print(sender)
	End Sub

	Protected Overrides Sub OnOkClick()
		' The base handling runs first. The warning follows only for a valid record that is not
		' consult-only.
		MyBase.OnOkClick()
		If myFieldSet.IsValid AndAlso Not myFieldSet.ConsultOnly Then
			Operations.Warnings.WarnSendEmail(False)
		End If

	End Sub

#End Region

End Class
End Namespace
