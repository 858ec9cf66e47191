' Binds a user record's validated fields to this details form and maps its SuperUser and
' IsConsultOnly flags onto three mutually exclusive options. The constructor that takes an actor
' supplies the field set and connects each control to it. OnUpdateView then re-evaluates every
' field, and the record's Evaluated event pushes the flag state, the error message and the OK
' button state back into the form. Checking an option writes the matching flag pair into the
' record.
Namespace IDEP.Views
Partial Public Class UserDetails
	Inherits ViewX.DetailsForm

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Without an actor, no field set is kept and no controls are connected.
	''' </summary>
	Public Sub New(actor As Actors.UserActor, listActor as ActorX.ListActor)
		MyBase.New(actor, listActor)
		InitializeComponent()
		If Not (actor Is Nothing) Then
			myFieldSet = actor.FieldSet
			ConnectControls(myFieldSet)
		End If
	End Sub

	Protected Overrides Sub OnUpdateView()
		myFieldSet.EvaluateAll(True)
	End Sub

	Private Sub ConnectControls(ByVal [record] As FieldSets.UserRecord)
		If Not [record] Is Nothing Then
			With [record]
				Validation.Utility.ConnectControl(.User, fldUser)
				Validation.Utility.ConnectControl(.Password, fldPassword)
				Validation.Utility.ConnectControl(.UserName, fldUserName)
				Validation.Utility.ConnectControl(.Contact, fldContact)
				Validation.Utility.ConnectControl(.Department, fldDepartment)
				Validation.Utility.ConnectControl(.UserFunction, fldFunction)
				Validation.Utility.ConnectControl(.DefaultPsi, fldDefaultPsi)
				' When the member state is LU, the default PSI allows two characters beyond the
				' VAT format's length; for example, a format 11 long gives a maximum of 13.
				If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
					record.DefaultPsi.MaxLength = (Context.OverallContext.PsiVatFormat.Length + 2)
				Else
					record.DefaultPsi.MaxLength = Context.OverallContext.PsiVatFormat.Length
				End If
				fldDefaultPsi.AssignShowFields(New Caching.CacheColumn() {Caching.CacheColumn.Extra, Caching.CacheColumn.Description})
			End With
		End If
	End Sub

	Private Sub UserDetails_Load(sender As Object, e As System.EventArgs) Handles Me.Load
		Gui.LayoutManager.AlignCaptions(PanelContents)
		fldUser.AutoSizeField()
		fldPassword.AutoSizeField()
		ShrinkToFit(False)
		grpRequired.Width = grpOptional.Width
	End Sub

	Private WithEvents myFieldSet As FieldSets.UserRecord

	''' <summary>
	''' Setting Checked on an option that is not yet checked raises its CheckedChanged handler
	''' below, which writes the flag pair back. SuperUser therefore wins over IsConsultOnly when
	''' both are set.
	''' </summary>
	Private Sub myFieldSet_Evaluated(isValid As Boolean) Handles myFieldSet.Evaluated
		If myFieldSet.SuperUser.Value Then
			optSuperUser.Checked = True
		ElseIf myFieldSet.IsConsultOnly.Value Then
			optConsultOnly.Checked = True
		Else
			optEditor.Checked = True
		End If

		optSuperUser.Enabled = myFieldSet.SuperUser.Enabled
		optEditor.Enabled = myFieldSet.SuperUser.Enabled
		optConsultOnly.Enabled = myFieldSet.IsConsultOnly.Enabled

		Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)

		' The OK button is enabled only for a record that passed evaluation.
		OkButton.Enabled = isValid
	End Sub

	Private Sub optSuperUser_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles optSuperUser.CheckedChanged
		If optSuperUser.Checked Then
			myFieldSet.SuperUser.Value = True
			myFieldSet.IsConsultOnly.Value = False
		End If
	End Sub

	Private Sub optEditor_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles optEditor.CheckedChanged
		If optEditor.Checked Then
			myFieldSet.SuperUser.Value = False
			myFieldSet.IsConsultOnly.Value = False
		End If
	End Sub

	Private Sub optConsultOnly_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles optConsultOnly.CheckedChanged
		If optConsultOnly.Checked Then
			myFieldSet.SuperUser.Value = False
			myFieldSet.IsConsultOnly.Value = True
		End If
	End Sub
End Class
End Namespace
