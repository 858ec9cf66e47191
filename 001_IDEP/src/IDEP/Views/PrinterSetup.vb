' A printer settings dialog. On setup it fills a pick list with the installed printers, selects
' the saved printer or a fallback, and loads the orientation and safe-printing flags from the
' stored preferences. OK writes the choices back to the preferences and passes the safe-printing
' flag on to MyPrintDocument. Cancelling with unsaved changes asks for confirmation. The test
' button previews a diagnostic page using the current, still unsaved, printer and orientation.
' OnSetupForm creates the fields that every later handler reads, so it has to run first.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Text
Imports System.Globalization

Imports IDEP.Settings
Imports Printing
Imports Validation

Namespace IDEP.Views

Partial Public Class PrinterSetup

	Inherits ViewX.ManagedForm

	<SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")> _
	Public Sub New()
		MyBase.New()

		' This call is required by Windows Form Designer.
		InitializeComponent()

		AssignContextName("SelectPrinter")
		SetIcon(MenuHandling.ImageIndex.Settings)

		FormBorderStyle = FormBorderStyle.FixedSingle
	End Sub

	Protected Overrides Sub OnSetupForm()

		_preferences = New Settings.Preferences
		_printers = New Caching.Cache("Printers")

		_printerField = New EnumField("Printer", Nothing)
		_printerField.Mandatory = True
		_printerField.PickList = _printers

		For Each line As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
			_printers.Add(line, String.Empty)
		Next

		' With no printers installed the test page cannot target anything, so its button is
		' disabled. The field stays empty, and the OK button follows whatever Evaluate reports for
		' that empty mandatory field.
		If _printers.Count = 0 Then
			Localisation.Message.ShowInformation("NoPrinter")
			btnTest.Enabled = False
		Else
			Dim printerName As String = _preferences.Printer
			' When no printer has been saved yet, Printing.Utility.GetPrinter supplies the
			' starting name.
			If printerName Is Nothing Then
				printerName = Printing.Utility.GetPrinter(printerName)
			End If

			_printerField.Value = printerName
			_printerField.Evaluate()

			' Any name that fails evaluation against the pick list, such as a saved printer that
			' is no longer installed, is replaced by the first cached printer.
			If Not _printerField.IsValid Then
				If _printers.Count = 1 OrElse Not _printerField.IsValid Then
					_printerField.Value = _printers.GetByIndex(0).Key
				End If
			End If
		End If
		' Re-evaluating here makes IsValid reflect any fallback value before it decides whether OK
		' is enabled.
		_printerField.Evaluate()

		btnTest.ShrinkToFit()

		OkButton.Enabled = _printerField.IsValid

		optLandscape.Checked = _preferences.Landscape
		optPortrait.Checked = Not optLandscape.Checked

		chkSafePrinting.Checked = _preferences.SafePrinting

		Dim g As Graphics = CreateGraphics()

		' The extra 25 pixels leave room for the check box glyph beside the measured text, so 120
		' pixels of text gives a 145-pixel-wide control.
		Dim textWith As Integer = g.MeasureString(chkSafePrinting.Text, Font).ToSize.Width + 25
		chkSafePrinting.Width = textWith

		g.Dispose()

		' pckPrinters_Updated depends on this link between the picker and the field to recheck
		' validity after each selection.
		Validation.Utility.ConnectControl(_printerField, pckPrinters)
		pckPrinters.AssignShowFields(CType(Nothing, Caching.CacheColumn))

		ShrinkToFit(False)
	End Sub

	#Region "Data forms specific"
	Private Function HasChanges() As Boolean

		' A difference in any one of the three settings counts as a change, which is what makes a
		' cancel ask for confirmation.
		If chkSafePrinting.Checked <> _preferences.SafePrinting _
		OrElse optLandscape.Checked <> _preferences.Landscape _
		OrElse _printerField.Value <> _preferences.Printer Then
			Return True
		End If

		Return False
	End Function

	Protected Overrides Sub OnOkClick()

		If optLandscape.Checked Then
			_preferences.Landscape = True
		Else
			_preferences.Landscape = False
		End If
		_preferences.Printer = _printerField.Value
		_preferences.SafePrinting = chkSafePrinting.Checked

		' The shared print document is updated at once, so later printing uses the new flag.
		MyPrintDocument.SafePrinting = _preferences.SafePrinting
	End Sub
	#End Region

	Private Sub Preferences_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
		If DialogResult = DialogResult.Cancel AndAlso HasChanges() Then
			' When Confirm returns false, the close is cancelled and the form stays open with its
			' edits.
			e.Cancel = Not Localisation.Message.Confirm("ConfirmCancel", Text)
		End If
	End Sub

	Private Sub pckPrinters_Updated() Handles pckPrinters.Updated
		OkButton.Enabled = _printerField.IsValid
	End Sub

	#Region "Testing printer"
	Private Sub PrintTestPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
		e.HasMorePages = False

		Dim drawingArea As Rectangle
		Dim printerMargins As RectangleF = Printing.Utility.GetHardMargins(e.Graphics, e.PageBounds)

		Dim rapport As String = String.Format(CultureInfo.InvariantCulture, "Page bounds: {0}, Hard margins: {1}", e.PageBounds, printerMargins)

		' A clip narrower than the page means the printer cannot reach the full sheet. The frame
		' then uses the hard-margin size from the origin, minus one pixel so its right and bottom
		' edges stay drawable.
		If e.Graphics.VisibleClipBounds.Width < e.PageBounds.Width Then
			drawingArea = New Rectangle(0, 0, Convert.ToInt32(printerMargins.Width) - 1, Convert.ToInt32(printerMargins.Height) - 1)
		Else
			e.Graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
			drawingArea = e.PageBounds
		End If

		Dim info As String = SystemSupport.VersionInfo.Summary & Environment.NewLine & Context.OverallContext.Release & " " & Context.OverallContext.Version & " " & Context.OverallContext.MemberState.ToString & "(" & Localisation.ResourceManager.GetCaption(Culture.EU.ConvertLanguage(Deployment.Language), "Language") & ")"

		e.Graphics.DrawString(info, Font, SystemBrushes.WindowText, e.MarginBounds.Left + 10, e.MarginBounds.Top + 10)

		Dim starSize As System.Drawing.Size = e.Graphics.MeasureString("*", Font).ToSize

		e.Graphics.DrawString("*", Font, Brushes.Black, drawingArea.Left, drawingArea.Top)
		' The right-hand stars sit at width minus left minus star width. For an area of
		' 0,0,800,1100 with a 10-pixel star, x is 790.
		e.Graphics.DrawString("*", Font, Brushes.Black, drawingArea.Width - drawingArea.Left - starSize.Width, drawingArea.Top)
		e.Graphics.DrawString("*", Font, Brushes.Black, drawingArea.Left, drawingArea.Height - drawingArea.Top - starSize.Height)
		e.Graphics.DrawString("*", Font, Brushes.Black, drawingArea.Width - drawingArea.Left - starSize.Width, drawingArea.Height - drawingArea.Top - starSize.Height)

		e.Graphics.DrawRectangle(Pens.Black, drawingArea)
		e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds)

		' Images and font samples start 60 units below the top margin, under the version text
		' drawn above.
		Dim offset As Integer = e.MarginBounds.Top + 60

		' Each image is drawn, disposed, and then moves the offset down by its height plus 10.
		Dim picture As Image = Deployment.Image("idep")
		If Not picture Is Nothing Then
			e.Graphics.DrawImage(picture, e.MarginBounds.Left + 10, offset)
			offset += picture.Height + 10
			picture.Dispose() : picture = Nothing
		End If
		picture = Deployment.Image("splash")
		If Not picture Is Nothing Then
			e.Graphics.DrawImage(picture, e.MarginBounds.Left + 10, offset)
			offset += picture.Height + 10
			picture.Dispose() : picture = Nothing
		End If

		' The page bounds and margins report sits two star heights above the bottom of the drawing
		' area.
		e.Graphics.DrawString(rapport, Font, Brushes.Black, drawingArea.Left + 10, drawingArea.Height - drawingArea.Top - 2 * starSize.Height)

		' Two sizes times two fonts gives four sample lines. The offset moves down by each font's
		' height plus 2 before its line is drawn.
		Dim pointSizes() As Single = {7.8F, 6.5F}
		For Each pointSize As Single In pointSizes
			Dim fontNames() As String = {"Courier New", "Tahoma"}
			For Each fontname As String In fontNames
				Dim testFont As New Font(fontname, pointSize, FontStyle.Regular, GraphicsUnit.Point, 0)

				Dim testLine As String = String.Format(CultureInfo.InvariantCulture, "{0} {1}: This is a test, 1, 2, 3 ...", fontname, testFont.Size)
				offset += testFont.Height + 2
				e.Graphics.DrawString(testLine, testFont, Brushes.Black, e.MarginBounds.Left + 10, offset)
				testFont.Dispose() : testFont = Nothing
			Next
		Next

	End Sub

	Private Sub btnTest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTest.Click

		Dim preview As PreviewDialog = Nothing
		Dim doc As System.Drawing.Printing.PrintDocument = Nothing

		' Non-critical failures are only reported, and critical ones are wrapped and rethrown.
		' Either way, the Finally block disposes the document and the dialog.
		Try
			preview = New PreviewDialog

			preview.Text = btnTest.Text.Replace("&", String.Empty)

			doc = New System.Drawing.Printing.PrintDocument
			AddHandler doc.PrintPage, AddressOf PrintTestPage

			' The preview uses the current selections, not the saved preferences.
			doc.PrinterSettings.PrinterName = _printerField.Value
			doc.DefaultPageSettings.Landscape = optLandscape.Checked

			preview.Document = doc

			preview.ShowDialog(Me)
		Catch ex As Exception
			EH.Handler.Report(ex)
			If EH.Handler.IsCritical(ex) Then
				Throw New EH.AppException(ex)
			End If
		Finally
			If Not doc Is Nothing Then
				doc.Dispose() : doc = Nothing
			End If
			If Not preview Is Nothing Then
				preview.Dispose()
			End If
		End Try
	End Sub
	#End Region

	Private Sub PrinterSetup_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs) Handles MyBase.Layout
		' The group box is resized on every layout to the client width minus the left and right
		' padding.
		grpContents.Width = ClientWidth - DockPadding.Left - DockPadding.Right
	End Sub

	''' <summary>
	''' All three fields are assigned in OnSetupForm.
	''' </summary>
	Private _printerField As EnumField
	Private _printers As Caching.Cache
	Private _preferences As Settings.Preferences
End Class

End Namespace
