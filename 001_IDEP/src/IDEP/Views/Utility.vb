' Shared helpers for entry forms: they wire F2 pick-list handlers onto entry controls and their
' companion buttons, turn a field set's error into a localised message, and measure the widest
' description in a cache. F2 on an enum entry opens a list picker for its value, while F2 on a
' number entry picks a formula or a factor on the owning line record. Each button carries its
' entry control in Tag, and a click is routed to that control's handler. The class cannot be
' instantiated.
Namespace IDEP.Views
Public NotInheritable Class Utility
	Private Shared Sub EnumEntryF2Handler(sender As Object, e As System.EventArgs)
		If Not sender Is Nothing AndAlso TypeOf (sender) Is Validation.EnumField Then
			With DirectCast(sender, Validation.EnumField)
				' Fields whose pick list is named CN8GoodsCodes are skipped. A cancelled pick
				' returns Nothing and leaves the value unchanged.
				If Not (.PickList.Name = "CN8GoodsCodes") Then
					Dim selectedid As String = Prompting.ListPicker.PickValue(.PickList, .Value, .Name)
					If Not (selectedid Is Nothing) Then
						.Value = selectedid
					End If
				End If
			End With
		End If
	End Sub

	Private Shared Sub NumberEntryF2Handler(sender As Object, e As System.EventArgs)
		If Not sender Is Nothing AndAlso TypeOf (sender) Is Validation.NumberField Then
			Dim numberField As Validation.NumberField = DirectCast(sender, Validation.NumberField)
			' The number field must belong to a LineRecord; otherwise the cast throws.
			Dim lineRecord As FieldSets.LineRecord = DirectCast(numberField.InfluenceGroup, FieldSets.LineRecord)
			Dim numberFrom As Decimal

			With numberField
				Select Case .Name
					Case "StatisticalValue", "StatisticalValueForeign"
						Dim selectedid As String = Prompting.ListPicker.PickValue(lineRecord.FormulaName.PickList, lineRecord.FormulaName.Value, numberField.Name)
						If Not (selectedid Is Nothing) Then
							lineRecord.FormulaName.Value = selectedid
						End If

					Case "SupplementaryUnits", "NetMass"
						If Not (lineRecord.FactorName Is Nothing) Then
							lineRecord.CreateApplicableFactorCache()
							Dim selectedid As String = Prompting.ListPicker.PickValue(lineRecord.FactorName.PickList, lineRecord.FactorName.Value, numberField.Name)
							If Not (selectedid Is Nothing) Then
								' The quantity not being edited is saved before the factor
								' changes, then cleared and reassigned, so it is set again under
								' the new factor. For example, picking a factor from NetMass with
								' SupplementaryUnits at 10 ends with SupplementaryUnits set back
								' to 10.
								Dim otherNumberField As Validation.NumberField
								If .Name = "SupplementaryUnits" Then
									otherNumberField = lineRecord.NetMass
								Else
									otherNumberField = lineRecord.SupplementaryUnits
								End If
								If Not (otherNumberField Is Nothing) Then
									numberFrom = otherNumberField.Value
								End If

								lineRecord.FactorName.Value = selectedid
								lineRecord.AllowFactorCalculation()

								If Not (otherNumberField Is Nothing) Then
									otherNumberField.Clear()
									otherNumberField.Value = numberFrom
								End If
							End If
						End If

				End Select
			End With
		End If
	End Sub

	Public Shared Sub ConnectF2Handler(control As EntryControls.AnyEntry)
		If Not (control Is Nothing) Then
			' Controls that are neither number nor enum entries get no handler.
			If TypeOf (control) Is EntryControls.NumberEntry Then
				AddHandler control.F2, AddressOf NumberEntryF2Handler
			ElseIf TypeOf (control) Is EntryControls.EnumEntry Then
				AddHandler control.F2, AddressOf EnumEntryF2Handler
			End If
		End If
	End Sub

	Private Shared Sub RedirectEntryControlHandler(sender As Object, e As System.EventArgs)
		Try
			Dim entryControl As EntryControls.AnyEntry
			' Tag must hold the entry control stored by ConnectF2Handler. A missing Tag ends in
			' the NullReferenceException branch, which is reported but not rethrown. Other
			' exceptions are rethrown, wrapped, only when critical.
			entryControl = DirectCast(DirectCast(sender, Control).Tag, EntryControls.AnyEntry)
			entryControl.EventHandler(entryControl.Field, e)
		Catch nullRef As NullReferenceException
			EH.Handler.Report(nullRef)
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
		End Try
	End Sub

	Public Shared Sub ConnectF2Handler(entryControl As EntryControls.AnyEntry, button As Gui.Controls.FlatButton, textHandler As EntryControls.AnyEntry.F2EventHandler)
		If Not entryControl Is Nothing AndAlso Not button Is Nothing Then
			' Centres the button vertically using integer division; for example, an entry 21 high
			' and a button 15 high give a top of 3.
			button.Top = (entryControl.Height - button.Height) \ 2
			button.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.PickPath))
			AddHandler entryControl.F2, textHandler
			button.Tag = entryControl
			AddHandler button.Click, AddressOf RedirectEntryControlHandler
		End If
	End Sub

	Public Shared Function GetField(sender As Object) As Validation.TextField
		If sender Is Nothing Then
			Return Nothing
		ElseIf TypeOf (sender) Is Validation.TextField Then
			Return DirectCast(sender, Validation.TextField)
		ElseIf (TypeOf (sender) Is Button) AndAlso (TypeOf (DirectCast(sender, Button).Tag) Is Validation.TextField) Then
			Return DirectCast(DirectCast(sender, Button).Tag, Validation.TextField)
		End If
		Return Nothing
	End Function

	Public Shared Sub ConnectF2Handlers(controls As Control.ControlCollection)
		If Not (controls Is Nothing) Then
			' Only enum entries are wired, and the recursion descends only into Panel containers.
			For Each subcontrol As Control In controls
				If TypeOf subcontrol Is EntryControls.EnumEntry Then
					AddHandler DirectCast(subcontrol, EntryControls.EnumEntry).F2, AddressOf EnumEntryF2Handler
				ElseIf TypeOf subcontrol Is Panel Then
					ConnectF2Handlers(subcontrol.Controls)
				End If
			Next
		End If
	End Sub

	Public Shared Function FieldSetErrorMessage(fieldSet As FieldSets.KeyFieldSet, contextName As String) As String
		' A message is produced only when the set is invalid, has non-empty errors and names a
		' field in error. That field name is turned into its caption within the given context.
		If fieldSet Is Nothing Then Return Nothing
		If fieldSet.IsValid Then Return Nothing
		If Not (fieldSet.ContainsErrorsThatAreNotEmpty) Then Return Nothing

		Dim fieldInError As String = fieldSet.FieldInError
		If fieldInError Is Nothing Then Return Nothing

		If fieldSet.IsDuplicate Then
			Return Localisation.Message.GetMessage("ValueAlreadyExists", Localisation.ResourceManager.GetCaption(fieldInError, contextName))
		Else
			Return Localisation.Message.GetMessage("InvalidValue", Localisation.ResourceManager.GetCaption(fieldInError, contextName))
		End If
	End Function

	''' <summary>
	''' Same checks as the key field set overload, but with no duplicate case, so the message is
	''' always InvalidValue.
	''' </summary>
	Public Shared Function FieldSetErrorMessage(fieldSet As Validation.InfluenceGroup, contextName As String) As String
		If fieldSet Is Nothing Then Return Nothing
		If fieldSet.IsValid Then Return Nothing
		If Not (fieldSet.ContainsErrorsThatAreNotEmpty) Then Return Nothing

		Dim fieldInError As String = fieldSet.FieldInError
		If fieldInError Is Nothing Then Return Nothing

		Return Localisation.Message.GetMessage("InvalidValue", Localisation.ResourceManager.GetCaption(fieldInError, contextName))
	End Function

	Public Shared Function CacheWidth(theCache As Caching.Cache, theGraphics As Drawing.Graphics, theFont As Drawing.Font) As Integer
		If theCache Is Nothing Then Return 0
		If theGraphics Is Nothing Then Return 0

		Dim maxWidth As Integer

		' The result is the largest measured description width in pixels; an empty cache gives 0.
		For Each itm As Caching.CacheItem In theCache
			maxWidth = Math.Max(maxWidth, theGraphics.MeasureString(itm.Description, theFont).ToSize.Width)
		Next

		Return maxWidth
	End Function
	Private Sub New()
		'do not create
	End Sub
End Class
End Namespace
