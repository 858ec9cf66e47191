Imports System.Globalization.CultureInfo

Namespace IDEP.Prompting
	''' <summary>
	''' 	A utility class for reusable Prompters.
	''' </summary>
	Public NotInheritable Class Predefined
		Private Sub New()
		End Sub

		#Region "Free Variables Prompt"
		''' <summary>
		''' 	Asks the end-user to supply a numeric value for a Free Variable attached
		'''		to a Model and/or EstimationMethod.  As this value is only entered when
		'''		preparing the calculation, the supplied value is limited in range only
		'''		by the range of the database field where it is stored and not subject to
		'''		any specific validation rule.
		''' </summary>
		''' <param name="variableName">The user-visible name of the Variable.</param>
		''' <returns>
		'''		A numeric <c>String</c> value representing the value input is returned,
		'''		or <c>Nothing</c> when the user cancelled the prompt.
		''' </returns>
		''' <remarks>
		'''		The supplied variable name, in a form of <paramref name="variableName"/>,
		'''		is used to instantiate the caption of the prompt.  The prompt arranges
		'''		for only numeric values to be accepted; the correct precision is selected
		'''		from the latest year information.
		''' </remarks>
		Public Shared Function FreeVariable(ByVal variableName As String) As String
			' Using disposes the prompter, and so its form, even though the value is returned from
			' inside the block.
			Using p As New Prompter(Nothing, "FreeVariable")
				p.IconImage = MenuHandling.ImageIndex.Formulas

				' Setup the Value field
				Dim valueField As New Validation.NumberField("VariableD", Nothing)
				valueField.Mandatory = True
				' Both the decimal precision and the maximum length come from the latest year
				' information under the "FreeVariable" key.
				valueField.DecimalDigits = IDEP.Context.OverallContext.LatestYearInfo("FreeVariable")
				valueField.MaxLength = IDEP.Context.OverallContext.LatestYearInfo.FieldLength("FreeVariable")
				valueField.NegativeAllowed = True

				' Add the caption, translating if possible
				Dim header As String = Localisation.ResourceManager.GetCaption("VariablePrompt", "FreeVariable")
				' When no translation exists, the caption just quotes the variable name, e.g. Rate
				' is shown as 'Rate'.
				If Localisation.ResourceManager.NoTranslation(header) Then
					header = "'{0}'"
				End If
				p.AddCaption(String.Format(InvariantCulture, header, variableName))
				p.AddField(valueField)

				' Prompt the values - return the entered value or Nothing
				Dim retv As String = Nothing
				If p.PromptValues() Then
					' After OK, an invalid field still yields Nothing, so callers cannot tell a
					' cancel from an invalid entry.
					If valueField.IsValid Then
						' Formatting with the invariant culture keeps the returned string the same
						' whatever the user's locale is.
						retv = valueField.Value.ToString(InvariantCulture)
					End If
				End If
				Return retv
			End Using
		End Function
		#End Region

		#Region "Model Information Prompt"
		''' <summary>
		''' 	Asks the end-user to supply the necessary information needed to create
		'''		a new Model to the user's liking.
		''' </summary>
		''' <returns>
		''' 	An array of two Strings containing the entered name and description of
		'''		the Model, in that order; or Nothing if the user cancelled the prompt.
		''' </returns>
		''' <remarks>
		'''		At least one value must be given to the Name; the Description value
		'''		is optional, the same as it is in overall IDEP.
		''' </remarks>
		Public Shared Function ModelInformation() As String()
			Dim p As New Prompter(Nothing, "ModelName")
			p.IconImage = MenuHandling.ImageIndex.LineModels

			' Setup the Name field
			Dim nameField As Validation.TextField = Validation.Utility.SetupTextField("ModelName", Nothing)
			nameField.Mandatory = True

			' Setup the Description field
			Dim descField As Validation.TextField = Validation.Utility.SetupTextField("Description", Nothing)

			p.AddField(nameField)
			p.AddField(descField)

			' Prompt the values - return the entered values or Nothing
			Dim retv() As String = Nothing
			If p.PromptValues() Then
				If nameField.IsValid Then
					' Both values are trimmed, so a description made only of blanks comes back as
					' an empty string.
					retv = New String() {nameField.Value.Trim(), descField.Value.Trim()}
				End If
			End If

			' The fields are detached from their entry controls before the prompter and its form
			' are disposed.
			nameField.Control = Nothing
			descField.Control = Nothing
			nameField = Nothing
			descField = Nothing
			p.Dispose()
			p = Nothing
			Return retv
		End Function
		#End Region

		''' <summary>
		''' 	Asks the end-user to select an item from a list of Model Filters,
		'''     all of which are enumerated from <see cref="IDEP.Types.ReturnFlow"/>.
		''' </summary>
		''' <returns>
		'''		The user-visible string representing the selected Model filter or Nothing
		'''		when the user cancelled the prompt.
		''' </returns>
		Public Shared Function ModelFilter(ByVal currentValue As String) As String
			Dim p As New Prompter(Nothing, "FilterSettings")
				p.IconImage = MenuHandling.ImageIndex.Filter
				' Only "NoFilter" is translated, since the flow captions are already formatted;
				' the returned values are "*", "A" or "D".
				p.AddRadioChoice("NoFilter", True, "*")
				p.AddRadioChoice(Formatters.FormatReturnFlow(Types.ReturnFlow.Arrival), False, "A")
				p.AddRadioChoice(Formatters.FormatReturnFlow(Types.ReturnFlow.Dispatch), False, "D")
				' A value other than these three leaves the default choice in place. Nothing
				' selects the first panel control.
				p.SelectedOption = currentValue
				' Returns Nothing when the prompt is cancelled.
				Dim retv As String = p.PromptOption()
				p.Dispose()
			Return retv
		End Function

		''' <summary>
		'''     Asks the end-user to select drive (A or B) for export.
		''' </summary>
		''' <returns>
		'''     Returns drive A or B for export.
		''' </returns>
		Public Shared Function DriveAorB() As String
			Dim p As New Prompter(Nothing, "ChooseAorB")
			p.IconImage = MenuHandling.ImageIndex.OfficialOutput
			p.AddCaption(Localisation.ResourceManager.GetCaption("ChooseDrive"))
			p.AddRadioChoice("A:", False, "A:\")
			p.AddRadioChoice("B:", False, "B:\")
			' Drive A is preselected. The returned value includes the trailing backslash, e.g.
			' "A:\", or is Nothing on cancel.
			p.SelectedOption = "A:\"
			Dim retv As String = p.PromptOption()
			p.Dispose()
			Return retv
		End Function
	End Class
End Namespace
