' Namespace holding a dialog that outputs a draft of a range of returns, either to a file on disk
' or to a printer. The constructor builds a field set for the given return range and keeps the
' caller's draft driver; OnSetupForm binds the controls to that field set, picks default values
' and sizes the layout. OnOkClick checks the chosen destination and then calls the driver's
' Perform, passing AfterDraft as its completion callback. While the draft runs, _busy keeps OK
' disabled and makes Cancel request an interruption instead of closing the form.
Namespace IDEP.Views
Partial Public Class DraftOutput
    Inherits ViewX.DetailsForm

	Private WithEvents myFieldSet As FieldSets.Gui.DraftOutputRecord

	''' <summary>
	''' Draft driver supplied by the caller; AfterDraft reads its PrintAborted, Aborted and Success
	''' flags after each run.
	''' </summary>
	Private _outputter As Output.Draft
	''' <summary>
	''' True from just before Perform until AfterDraft runs.
	''' </summary>
	Private _busy As Boolean

	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub


	Public Sub New( _
			fromReturn As Integer, _
			toReturn As Integer, _
			draftDriver As Output.Draft)

		Me.New()

		AssignContextName("DraftOutput")

		myFieldSet = New FieldSets.Gui.DraftOutputRecord(fromReturn, toReturn)

		_outputter = draftDriver

		SetIcon(MenuHandling.ImageIndex.DraftOutput)

		FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

	End Sub

	Protected Overrides Sub OnSetupForm()
		Dim maxFromWidth As Integer
		Dim scrollBarWidth As Integer

		Validation.Utility.ConnectControl(myFieldSet.FromReturn, Me.pckFrom)
		Validation.Utility.ConnectControl(myFieldSet.ToReturn, Me.pckTo)

		Validation.Utility.ConnectControl(myFieldSet.Disk, optDisk)
		Validation.Utility.ConnectControl(myFieldSet.Paper, optPaper)
		Validation.Utility.ConnectControl(myFieldSet.ErroneousOnly, chkErroneousOnly)
		Validation.Utility.ConnectControl(myFieldSet.Aggregate, chkAggregate)
		Validation.Utility.ConnectControl(myFieldSet.ShowUnitQualifier, chkShowUnitQualifier)
		Validation.Utility.ConnectControl(myFieldSet.DraftFormat, pckDraftFormat)
		Validation.Utility.ConnectControl(myFieldSet.PathName, fldPathName)
		Validation.Utility.ConnectControl(myFieldSet.Landscape, optLandscape)
		Validation.Utility.ConnectControl(myFieldSet.Portrait, optPortrait)

		' Each range picker gets a one-element array holding that type's default element.
		Me.pckFrom.AssignShowFields(New Caching.CacheColumn(0) {})
		Me.pckTo.AssignShowFields(New Caching.CacheColumn(0) {})
		Me.pckDraftFormat.AssignShowFields(New Caching.CacheColumn() {Caching.CacheColumn.Description, Caching.CacheColumn.Extra})

		'F2 handlers
		Utility.ConnectF2Handler(pckFrom)
		Utility.ConnectF2Handler(pckTo)
		Utility.ConnectF2Handler(pckDraftFormat)

		' Fields are loaded and evaluated before the destination default below, so that default is
		' tested against evaluated values.
		myFieldSet.LoadDataRow(Nothing)

		myFieldSet.EvaluateAll(True)

		' Guarantees one destination; with neither option set, Disk becomes the default.
		If (Not myFieldSet.Disk.Value AndAlso Not myFieldSet.Paper.Value) Then
			myFieldSet.Disk.Value = True
		End If

		Dim Prefs As IDEP.Settings.Preferences = _
				New IDEP.Settings.Preferences()

		Dim printerName As String = Printing.Utility.GetPrinter(Prefs.Printer)

		' OnOkClick later compares the label with this same message to detect that no printer is
		' available.
		If (printerName Is Nothing) Then
			Me.lblPrinter.Text = Localisation.ResourceManager.GetMessage("NoPrinter")

		Else
			Me.lblPrinter.Text = printerName

		End If

		Gui.LayoutManager.AlignCaptions(Me.PanelContents)

		Dim graphics As Graphics = Me.CreateGraphics()

		' Width of the widest possible return number, measured as MaxLength nines: with MaxLength
		' 6, "999999" is measured, then the scroll bar width, 7 pixels and the caption width are
		' added.
		maxFromWidth = graphics. _
				MeasureString(New String( _
				"9"c, Me.myFieldSet.FromReturn.MaxLength), Me.pckFrom.Font).ToSize().Width
		scrollBarWidth = Windows.Forms.SystemInformation.VerticalScrollBarWidth

		Me.pckFrom.Width = maxFromWidth + scrollBarWidth + 5 + 2 + Me.pckFrom.CaptionWidth
		Me.pckTo.Width = Me.pckFrom.Width
		Me.pckFrom.OverruleAutomaticTab = True
		Me.pckTo.OverruleAutomaticTab = True

		' Group widths are matched only after layout, so they copy grpDraft's laid-out width.
		Gui.LayoutManager.LayoutContainer(Me.PanelContents)

		Me.grpRange.Width = Me.grpDraft.Width
		Me.grpPrinter.Width = Me.grpDraft.Width

		graphics.Dispose()

		Me.ShrinkToFit(False, False)

		Utility.ConnectF2Handler(Me.fldPathName, Me.btnBrowse, AddressOf Me.btnBrowse_Click)

	End Sub

	Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
		' The file type for the dialog comes from the current format, so browsing does nothing
		' until a format is chosen.
		If Not Me.myFieldSet.CurrentFormat Is Nothing Then
			With myFieldSet.PathName
				Dim Caption As String = Localisation.ResourceManager.GetCaption("SpecifyPath", Me.ContextName)
				Dim pathName As String
				FileSystem.Prompt.ResetFilter()
				pathName = FileSystem.Prompt.GetFile(.Value, Caption, Me.myFieldSet.CurrentFormat.FileType, True)

				' The path is kept only if WarnProtectedDirectory returns False and the dialog
				' returned a path.
				If (Not IDEP.Operations.Warnings.WarnProtectedDirectory(pathName)) Then
					If (pathName IsNot Nothing) Then
						.Value = pathName

					End If

				End If

			End With

		End If

	End Sub

	Protected Overrides Sub OnCancelClick()
		' During a run, Cancel keeps the form open and sets the progress bar's Interrupted flag.
		If (Me._busy) Then
			Me.MayClose = False
			Main.ProgressBar.Interrupted = True

		Else
			Me.MayClose = True

		End If

		MyBase.OnCancelClick()

	End Sub

	Private Function AfterDraft() As Boolean
		' Completion may arrive on another thread; the call is re-run on the UI thread through
		' Invoke, and the outer call returns False.
		If (InvokeRequired) Then
			Me.Invoke(New Output.OutputFinishedCallback(AddressOf Me.AfterDraft))

		Else
			Me.BringToFront()
			_busy = False
			Me.OkButton.Enabled = True
			Me.MayClose = True

			' The checks run in order: a print abort returns quietly, any other abort warns, an
			' unsuccessful run informs, and only a successful run closes the form and returns
			' True.
			If (_outputter.PrintAborted) Then

				Return False

			ElseIf (_outputter.Aborted) Then
				Localisation.Message.ShowWarning("OperationAborted", Me.Text)

				Return False

			ElseIf (Not _outputter.Success) Then
				Localisation.Message.ShowInformation("NoInformation", Me.Text)

				Return False

			Else
				Me.Close()

				Return True

			End If

		End If

		Return False

	End Function

	Protected Overrides Sub OnOkClick()
		myFieldSet.SaveDataRow(Nothing)

		Dim importDefinition As CacheObjects.ImportDefinitionCacheObject = _
				myFieldSet.SaveData()
		' Return numbers are parsed with the invariant culture, so separators do not depend on
		' user locale.
		Dim fromLedger As Integer = _
				Convert.ToInt32(myFieldSet.FromReturn.Value, Globalization.CultureInfo.InvariantCulture)
		Dim toLedger As Integer = _
				Convert.ToInt32(myFieldSet.ToReturn.Value, Globalization.CultureInfo.InvariantCulture)
		Dim aggregate As Boolean
		Dim pathname As String = myFieldSet.PathName.Value

		If (Not myFieldSet.Aggregate Is Nothing) Then
			aggregate = myFieldSet.Aggregate.Value

		End If

		Dim disk As Boolean = myFieldSet.Disk.Value

		' MayClose is cleared before the checks; every early Exit Sub below leaves it False.
		Me.MayClose = False

		' Unless OverallContext.DraftOnDisk is set, a disk draft to drive A or B is refused; for
		' example, a path on A:\ gives a drive starting with "A".
		If (disk AndAlso Not Context.OverallContext.DraftOnDisk) Then
			Dim drive As String = FileSystem.Utility.DriveOfPath(pathname)

			If (drive.StartsWith("A") OrElse drive.StartsWith("B")) Then
				Localisation.Message.ShowWarning("DraftWarning")

				Exit Sub

			End If

		End If

		' Paper output needs a printer: an empty label or the NoPrinter message stops here.
		If (Not disk AndAlso (Me.lblPrinter.Text.Length = 0 OrElse Me.lblPrinter.Text = Localisation.ResourceManager.GetMessage("NoPrinter"))) Then
			Localisation.Message.ShowInformation("NoPrinter")

			Exit Sub

		End If

		If (Not disk OrElse Not IDEP.Operations.Warnings.WarnProtectedDirectory(pathname)) Then
			' An existing file must be confirmed and deleted first; a refusal or a failed delete
			' ends the click.
			If (disk AndAlso System.IO.File.Exists(pathname)) Then
				If (Localisation.Message.Confirm("FileExistsOverwrite", pathname)) Then
					If (Not FileSystem.Utility.DeleteFile(pathname)) Then
						Localisation.Message.ShowWarning("ErrorAction", Localisation.ResourceManager.GetCaption("Delete"), pathname)

						Exit Sub

					End If

				Else
					Exit Sub

				End If

			End If

			' OK is disabled and the busy flag set before Perform, so validation events cannot
			' re-enable OK during the run.
			Me.OkButton.Enabled = False
			Me._busy = True
			Me._outputter.Callback = AddressOf Me.AfterDraft
			Me.SendToBack()
			_outputter.Perform(Me.Text, importDefinition, aggregate, fromLedger, toLedger, myFieldSet.ErroneousOnly.Value, disk, myFieldSet.Landscape.Value, myFieldSet.ShowUnitQualifier.Value, pathname)

			' A Callback still set after Perform returns is taken as an asynchronous run. If it is
			' Nothing, AfterDraft is called directly and its result becomes MayClose.
			If (Me._outputter.Callback Is Nothing) Then
				'Use hackish way to circumvent the potential of getting Disposed
				'Looks like driver did not execute asynchronously
				Me.MayClose = AfterDraft()

			End If

		End If

	End Sub

	Private Sub myFieldSet_Evaluated(isValid As Boolean) _
			Handles myFieldSet.Evaluated

		' OK stays disabled while a draft runs, even when all fields are valid.
		Me.OkButton.Enabled = isValid AndAlso Not _busy

		Me.grpPrinter.Visible = Me.myFieldSet.Landscape.Visible
	End Sub

	Private Sub fldPathName_Updated() Handles fldPathName.Updated
		Me.pnlPathName.Visible = Me.myFieldSet.PathName.Visible
	End Sub

	Private Sub CheckedChanged(sender As Object, e As EventArgs) _
			Handles chkAggregate.CheckedChanged, chkErroneousOnly.CheckedChanged

		' Aggregate and erroneous-only exclude each other; unchecking the other box raises this
		' handler again, but it does nothing then because that box is unchecked.
		If (sender Is Me.chkAggregate) Then
			If (Me.chkAggregate.Checked) Then
				Me.chkErroneousOnly.Checked = False

			End If

		ElseIf (sender Is Me.chkErroneousOnly) Then
			If (Me.chkErroneousOnly.Checked) Then
				Me.chkAggregate.Checked = False

			End If

		End If

	End Sub

End Class
End Namespace
