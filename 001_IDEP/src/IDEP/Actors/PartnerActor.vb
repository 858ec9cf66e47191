' Edits a single partner: a PartnerRecord built from the given PsiContext is the actor's subject
' and is exposed, typed, through FieldSet. When the view is initialised, its caption becomes the
' default text followed by the prompt field's value from the current data row. Disposing with
' disposing True disposes the subject and clears it before the base class cleans up.
Imports System.Data.OleDb

Imports IDEP.Context
Imports ActorX
Imports Gui.Grid
Imports IDEP.Constants
Imports MenuHandling
Imports ViewX
Imports Localisation
Imports IDEP.FieldSets
Imports Main
Imports Jalvedor.Database

Namespace IDEP.Actors

	Public Class PartnerActor
		Inherits ActorBase

		Public Const IdBase As String = "PartnerDetails"

		' ************************************************************************************************************************************************************
		Public Sub New(ByVal psiContext As PsiContext)
			MyBase.New(IdBase)
			Subject = New PartnerRecord(psiContext)
			IconImage = ImageIndex.Partners
		End Sub
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			Try
				If disposing Then
					Subject.Dispose()
					Subject = Nothing
				End If
			Finally
				MyBase.Dispose(disposing)
			End Try
		End Sub

		Public ReadOnly Property FieldSet() As PartnerRecord
			Get
				Return Subject
			End Get
		End Property
		Protected Overrides Sub OnInitialise()
		End Sub
		' ************************************************************************************************************************************************************
		Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
			If state = UpdateState.Initialised Then
				View.Text = View.DefaultText & " " & Rows.Utility.GetString(DataRow, PromptFieldName)
			End If
		End Sub
	End Class


End Namespace
