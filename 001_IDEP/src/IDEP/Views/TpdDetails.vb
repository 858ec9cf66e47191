' Binds the declarant record supplied by the actor to this form's entry controls and keeps the OK
' button in step with the record's validation. The actor-based constructor takes the actor's field
' set and connects each field to its control. OnUpdateView re-evaluates every field, and the
' Evaluated handler then copies the error message to the form and enables OK only when the record
' is valid. Setup gives two captions a shared width and places the print button beside OK.
Imports Validation
Imports Gui
Imports EntryControls
Imports System.ComponentModel

Namespace IDEP.Views
Public Class TpdDetails
	Inherits ViewX.DetailsForm

	Private WithEvents myFieldSet As FieldSets.DeclarantRecord

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	Public Sub New(ByVal actor As Actors.TpdActor)
		MyBase.New(actor)

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		If actor IsNot Nothing Then
			myFieldSet = actor.FieldSet
			ConnectControls(myFieldSet)
			Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
		End If
	End Sub

	Protected Overrides Sub OnUpdateView()
		myFieldSet.EvaluateAll(True)
	End Sub

	Private Sub ConnectControls(ByVal record As FieldSets.DeclarantRecord)
		If Not record Is Nothing Then
			With record
				Validation.Utility.ConnectControl(.TpdSwitch, pckTpdSwitch)
				' Only for the LU member state does the declarant field get a fixed ISO prefix,
				' taken from the member state's name.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
					fldDeclarant.FixedIsoPrefix = Context.OverallContext.MemberState.ToString
				End If
				Validation.Utility.ConnectControl(.KeyField, fldDeclarant)
				Validation.Utility.ConnectControl(.Organisation, fldOrganisation)
				Validation.Utility.ConnectControl(.StreetAddress, fldStreetAddress)
				Validation.Utility.ConnectControl(.Postcode, fldPostCode)
				Validation.Utility.ConnectControl(.PostalDistrict, fldPostalDistrict)
				Validation.Utility.ConnectControl(.ContactPerson, fldContactPerson)
				Validation.Utility.ConnectControl(.ContactPhone, fldContactPhone)
				Validation.Utility.ConnectControl(.ContactFax, fldContactFax)
				Validation.Utility.ConnectControl(.ContactEmail, fldContactEmail)

				Validation.Utility.ConnectControl(.UsePsiRecipient, pckUseColCenterPsi)
				' The F2 handler is attached only when the region field was connected and the
				' actor's mode is not 0.
				If Validation.Utility.ConnectControl(.DefaultNationalRegion, pckDefaultNationalRegion) Then
					If Me.Actor.Mode <> 0 Then
						Utility.ConnectF2Handler(pckDefaultNationalRegion)
					End If
				End If
				Validation.Utility.ConnectControl(.AgreementId, fldAgreementId)
				Validation.Utility.ConnectControl(.AuthenticationCode, fldAuthenticationCode)

				' When the recipient, recipient reference, agreement id and authentication code
				' fields are all Nothing, the recipient panel is taken out of the form's contents.
				If .Recipient Is Nothing Then
					If .RecipientReference Is Nothing Then
						If .AgreementId Is Nothing Then
							If .AuthenticationCode Is Nothing Then
								pnlRecipient.Visible = True
								PanelContents.Controls.Remove(pnlRecipient)
							End If
						End If
					End If
				End If

			End With
		End If
	End Sub

	Protected Overrides Sub OnSetupForm()
		Dim tempGraphics As Graphics = Me.CreateGraphics
		' Both captions get the larger of the two measured widths so the declarant and
		' organisation fields line up.
		Dim commonColumnwidth As Integer = Math.Max(fldDeclarant(tempGraphics), fldOrganisation(tempGraphics))
		fldDeclarant.CaptionWidth = commonColumnwidth
		fldOrganisation.CaptionWidth = commonColumnwidth
		tempGraphics.Dispose()

		btnPrint.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
		Me.ShrinkToFit(False)
	End Sub

	Private Sub TpdDetails_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
		LayoutManager.Position(btnPrint, OkButton, LayoutManager.AttachPosition.Left)
	End Sub

	Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
		' The field set's message is copied to the form before it is cleared on the field set.
		Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)
		OkButton.Enabled = isValid
		myFieldSet.Message = String.Empty
	End Sub

	Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
		Actor.Print(sender)
	End Sub

	Private Sub fldContactEmail_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles fldContactEmail.Leave
		If Not Me.myFieldSet.ContactEmail Is Nothing Then
			With Me.myFieldSet.ContactEmail
				' Text is present but the field is still flagged empty, so it is marked invalid
				' and not empty, and its control is redrawn to show that.
				If .IsEmpty AndAlso .Value IsNot Nothing AndAlso .Value.Length > 0 Then
					.IsValid = False
					.IsEmpty = False
					.Control.UpdateDisplay()
				End If
			End With
		End If
	End Sub

End Class
End Namespace
