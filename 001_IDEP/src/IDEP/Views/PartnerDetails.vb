' An edit form for one partner record, bound to the FieldSet of the PartnerActor it is given. The
' VAT and name fields are connected to the record's fields, and VAT input is upper-cased. A view
' update re-evaluates the record, and the Evaluated handler turns the result into the form message
' and the OK button state.
Imports System.Windows.Forms
Imports IDEP.FieldSets
Imports IDEP.Actors

Namespace IDEP.Views
	Partial Public Class PartnerDetails : Inherits ViewX.DetailsForm

		'----- businesss data object for the form
		Private WithEvents myFieldSet As Fieldsets.PartnerRecord

		'----- configure form as data entry form
		Public Sub New()

			' This call is required by the Windows Form Designer.
			InitializeComponent()

			' Add any initialization after the InitializeComponent() call.

		End Sub

		Public Sub New(ByVal actor As Actors.PartnerActor, ByVal listActor As ActorX.ListActor)
			MyBase.New(CType(actor, ActorX.ActorBase), listActor)
			Me.InitializeComponent()
			' Without an actor, no field set is kept and no controls are connected.
			If Not actor Is Nothing Then
				Me.myFieldSet = actor.FieldSet
				Me.ConnectControls(myFieldSet)
				fldPartnerVat.CharacterCasing = CharacterCasing.Upper
			End If

		End Sub

		Protected Overrides Sub OnUpdateView()
			myFieldSet.EvaluateAll(True)
		End Sub

		Private Sub ConnectControls(ByVal record As PartnerRecord)
			If Not record Is Nothing Then
				With CType(record, PartnerRecord)
					Validation.Utility.ConnectControl(.KeyField, fldPartnerVat)
					Validation.Utility.ConnectControl(.PartnerName, fldPartnerName)
				End With
			End If
		End Sub

		Protected Overrides Sub OnSetupForm()
			' The Graphics object is needed only to measure captions, so it is disposed before the
			' form shrinks.
			Dim myGraphics As Graphics = Me.CreateGraphics
			fldPartnerName.MatchCaptions(fldPartnerVat, myGraphics)
			myGraphics.Dispose()
			ShrinkToFit(False)
		End Sub

		Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated

			Me.Message = Utility.FieldSetErrorMessage(myFieldSet, Me.ContextName)
			' OK stays disabled while the record is invalid.
			Me.OkButton.Enabled = isValid

		End Sub

	End Class
End Namespace
