' A dialog that collects export options for the code range it is given: a pattern, a choice
' between the selection and the pattern, and a print flag. It passes them to the actor's Export
' call. The field colour and the OK button's state are recomputed whenever the mask text or either
' option changes. The OK, Cancel and closing handlers share the MayClose and _busy flags, so
' Export's result and an export still in progress decide whether a close goes through.
Imports Gui
Imports Chart.Dialogs
Imports Chart.Charting
Imports Chart.Data
Imports Chart
Imports ADODB

Namespace CN8.Views
	''' <summary>
	''' Summary description for Export.
	''' </summary>
	Partial Public Class ExportDialog
		Inherits ViewX.DetailsForm

		Private _actor As CN8Actor = Nothing

        Private _fromCode As String	' Starting code for export
        Private _toCode As String		' Ending code for export

        ''' <summary>
        ''' True only while OnOkClick runs Export, so that Cancel requests an interrupt instead of
        ''' closing.
        ''' </summary>
        Private _busy As Boolean

		Public Sub New()
			MyBase.New()

			'
			' Required for Windows Form Designer support
			'
			InitializeComponent()
		End Sub

		Public Sub New(ByVal theActor As CN8Actor, ByVal fromCode As String, ByVal toCode As String)
			Me.New()

			AssignContextName("ExportCN8")
			SetIcon(MenuHandling.ImageIndex.Print)
			Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
			_actor = theActor
			_fromCode = fromCode
			_toCode = toCode
		End Sub
		Public ReadOnly Property ForPrinting() As Boolean
			Get
				Return chkPrint.Checked
			End Get
		End Property

		Protected Overrides Sub OnSetupForm()
            Me.lblFrom.Text = Localisation.ResourceManager.GetCaption("From", ContextName) + "    " + _fromCode 
			Me.lblTo.Text = Localisation.ResourceManager.GetCaption("To", ContextName) + "    " + _toCode
			Dim g As Graphics = Me.CreateGraphics
            Me.txtMask.ShowCaption = False
            Me.txtMask.CaptionWidth = 1
            ' Sizes the field to fit the sample mask in the current font, plus a 5-pixel margin.
            Me.txtMask.FieldWidth = g.MeasureString("9999 99 99",Me.Font).ToSize.Width + 5
            g.Dispose	
			Me.ShrinkToFit(False, False)
		End Sub

		''' <summary>
		''' A pattern is valid if it is non-empty and holds only digits, '*', '?' or spaces; for
		''' example "85 17*" passes, while "85-17" fails on the hyphen.
		''' </summary>
		Private Shared Function IsValidPattern(ByVal pattern As String) As Boolean
			If pattern Is Nothing Then Return False
			If pattern.Length = 0 Then Return False
			For Each ch As Char In pattern.ToCharArray
				If Not Char.IsDigit(ch) AndAlso ch <> "*"c AndAlso ch <> "?"c AndAlso ch <> " "c Then Return False
			Next ch
			Return True
		End Function

		''' <summary>
		''' When MayClose is False, one close is cancelled and the flag is reset, so the next close
		''' attempt goes through.
		''' </summary>
		Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
			If Me.MayClose Then
				MyBase.OnClosing(e)
			Else
				Me.MayClose = True
            e.Cancel = True
			End If
		End Sub
		Protected Overrides Sub OnCancelClick()
            ' While an export runs, MayClose becomes False so the resulting close is swallowed by
            ' OnClosing.
            Me.MayClose = Not _busy
            If _busy Then
                _actor.ProgressBar.Interrupted = True
            End If
            MyBase.OnCancelClick()
		End Sub
		Protected Overrides Sub OnOkClick()
            _busy = True
            Me.OkButton.Enabled = False
            ' Export's Boolean result decides MayClose; the mask value is passed even when the
            ' selection option is chosen.
            Me.MayClose = _actor.Export(Me.txtMask.Value, Me.optExportSelection.Checked, chkPrint.Checked)
            _busy = False
            Me.OkButton.Enabled = True
		End Sub
		Private Sub txtMask_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMask.TextChanged
			' The mask affects OK only in pattern mode; an empty or invalid mask leaves OK
			' disabled.
			If Me.optApplyPattern.Checked Then
				Me.OkButton.Enabled = False ' We'll set it depending on the mask
				If Me.txtMask.Value.Length = 0 Then
					Me.txtMask.FieldColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Empty)
				ElseIf Not IsValidPattern(Me.txtMask.Value) Then
					Me.txtMask.FieldColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid)
				Else
					Me.txtMask.FieldColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
					Me.OkButton.Enabled = True
				End If
			Else
				Me.txtMask.FieldColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional)
				Me.OkButton.Enabled = True
			End If
		End Sub
		Private Sub CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optExportSelection.CheckedChanged, optApplyPattern.CheckedChanged
			' Reuses the TextChanged logic, which ignores its arguments, so passing Nothing is
			' harmless.
			txtMask_TextChanged(Nothing, Nothing)
		End Sub

		Private Sub txtMask_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMask.Enter
			' Entering an empty mask switches to pattern mode, and the CheckedChanged handler then
			' revalidates the mask.
			If txtMask.Value.Length = 0 Then
				optApplyPattern.Checked = True
			End If
		End Sub

	End Class
End Namespace
