Namespace IDEP.Views
	Partial Public Class PartnerDetails : Inherits ViewX.DetailsForm

		Private components As System.ComponentModel.IContainer

		'----- where the magic begins
		Private WithEvents fldPartnerVat As EntryControls.TextEntry
		Private WithEvents fldPartnerName As EntryControls.TextEntry

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
				' own mess
				myFieldSet = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub

		'----- form appearance and behaviour definition: contents
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			Me.fldPartnerVat = New EntryControls.TextEntry
			Me.fldPartnerName = New EntryControls.TextEntry
			Me.PanelContents.SuspendLayout()
			Me.SuspendLayout()
			'
			'GroupButtons
			'
			Me.GroupButtons.Location = New System.Drawing.Point(1, 172)
			Me.GroupButtons.Size = New System.Drawing.Size(454, 52)
			'
			'GroupTop
			'
			Me.GroupTop.Size = New System.Drawing.Size(454, 56)
			'
			'PanelContents
			'
			Me.PanelContents.Controls.Add(Me.fldPartnerVat)
			Me.PanelContents.Controls.Add(Me.fldPartnerName)
			Me.PanelContents.Location = New System.Drawing.Point(1, 56)
			Me.PanelContents.Size = New System.Drawing.Size(454, 116)
			'
			'fldPartnerVat
			'
			Me.fldPartnerVat.CaptionWidth = 150
			Me.fldPartnerVat.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
			Me.fldPartnerVat.DropDownButton = False
			Me.fldPartnerVat.Field = Nothing
			Me.fldPartnerVat.Location = New System.Drawing.Point(8, 8)
			Me.fldPartnerVat.Multiline = False
			Me.fldPartnerVat.Name = "fldPartnerVat"
			Me.fldPartnerVat.Size = New System.Drawing.Size(432, 24)
			Me.fldPartnerVat.TabIndex = 0
			Me.fldPartnerVat.Text = "PartnerVat"
			Me.fldPartnerVat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
			'
			'fldPartnerName
			'
			Me.fldPartnerName.CaptionWidth = 150
			Me.fldPartnerName.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
			Me.fldPartnerName.DropDownButton = False
			Me.fldPartnerName.Field = Nothing
			Me.fldPartnerName.Location = New System.Drawing.Point(8, 40)
			Me.fldPartnerName.Multiline = False
			Me.fldPartnerName.Name = "fldPartnerName"
			Me.fldPartnerName.Size = New System.Drawing.Size(432, 24)
			Me.fldPartnerName.TabIndex = 1
			Me.fldPartnerName.Text = "PartnerName"
			Me.fldPartnerName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
			'
			'PartnerDetails
			'
			Me.ClientSize = New System.Drawing.Size(456, 224)
			Me.Name = "PartnerDetails"
			Me.PanelContents.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
