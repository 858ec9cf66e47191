Imports actors = IDEP.Actors
Imports ghm = MenuHandling
Imports vs = ViewX

Namespace IDEP.Actors

	''' <summary>
	''' Holds a single ImportDefinitionRecord, created either for adding or for editing.
	''' </summary>
	Public Class ImportDefinitionActor
		Inherits ActorX.ActorBase

		Public Const IdBase As String = "ImportDefinitionDetails"

		Public Sub New(ByVal psiContext As Context.PsiContext, ByVal adding As Boolean)

			MyBase.New(IdBase)

			Subject = New FieldSets.ImportDefinitionRecord(psiContext, adding)

			IconImage = MenuHandling.ImageIndex.ImportFields

		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' clean-up managed resources
		''' </summary>
		''' 
		'''<param name="disposing">
		''' <see cref="False"/> when called via the destructor  
		''' </param>
		'''-----------------------------------------------------------------------------
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			Try

				If disposing Then

					' The subject is disposed only on an explicit dispose. The base dispose still
					' runs if that throws.
					DirectCast(Subject, Validation.InfluenceGroup).Dispose()
					Subject = Nothing
				End If
			Finally
				MyBase.Dispose(disposing)
			End Try
		End Sub

		''' <summary>
		''' Return the subject of this Actor.
		''' </summary>
		''' 
		''' <history>
		'''    22 Dec 2005	Created
		''' </history>
		Public ReadOnly Property FieldSet() As FieldSets.ImportDefinitionRecord
			Get
				Return DirectCast(Subject, FieldSets.ImportDefinitionRecord)
			End Get
		End Property

		Public Overrides Function Save() As Boolean

			' The user is asked only when there are changes and the path names an existing file.
			' On a refusal, "#" replaces the last separator, so C:\data\goods.txt becomes
			' C:\data#goods.txt. The save goes ahead either way.
			If FieldSet.HasChanges AndAlso FieldSet.PathName.Value <> String.Empty _
			AndAlso IO.File.Exists(FieldSet.PathName.Value) Then

				'TIR 533. Once user selects existing file, add path bit to filename to signal it's
				'	there at least twice

				If Not Localisation.Message.ConfirmYes("AlwaysSameImportFile") Then _
				  FieldSet.PathName.Value = IO.Path.GetDirectoryName _
				  (FieldSet.PathName.Value).TrimEnd("\"c) & "#" & IO.Path.GetFileName(FieldSet.PathName.Value)
			End If
			Return MyBase.Save()
		End Function

		Protected Overrides Sub OnInitialise()
			' this actor doesn't deal with menu
		End Sub

		Protected Overrides Sub OnUpdate(ByVal state As vs.UpdateState)

			Select Case state

				Case vs.UpdateState.Title
					' The title is the default text followed by the import name looked up from the
					' prompt field.
					View.Text = String.Format(Globalization.CultureInfo.InvariantCulture, _
					  "{0} {1}", View.DefaultText, _
					  Formatters.LookupImportName(Rows.Utility.GetString(DataRow, _
					   PromptFieldName)))
			End Select
		End Sub

	End Class
End Namespace
