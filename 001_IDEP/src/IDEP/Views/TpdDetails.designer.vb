Imports Validation
Imports EntryControls
Imports Gui.Controls
Imports Gui

Namespace IDEP.Views
Partial Public Class TpdDetails
    Inherits ViewX.DetailsForm

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            myFieldSet = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents fldContactPerson As TextEntry
    Private WithEvents fldContactPhone As TextEntry
    Private WithEvents fldContactFax As TextEntry
    Private WithEvents fldContactEmail As TextEntry
    Private WithEvents fldDeclarant As MaskEntry
    Private WithEvents fldOrganisation As TextEntry
    Private WithEvents fldStreetAddress As TextEntry
    Private WithEvents fldPostCode As TextEntry
    Private WithEvents fldPostalDistrict As TextEntry
    Private WithEvents fldAgreementId As TextEntry
    Private WithEvents fldAuthenticationCode As TextEntry
    Private WithEvents pnlDeclarant As System.Windows.Forms.GroupBox
    Private WithEvents pnlRecipient As System.Windows.Forms.GroupBox
    Private WithEvents pnlAddress As System.Windows.Forms.GroupBox
    Private WithEvents pnlContact As System.Windows.Forms.GroupBox
    Private WithEvents pckTpdSwitch As EntryControls.EnumEntry
    Private WithEvents btnPrint As FlatButton
    Private WithEvents pckUseColCenterPsi As EnumEntry
    Private WithEvents pckDefaultNationalRegion As EnumEntry

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.fldContactPerson = New EntryControls.TextEntry
        Me.fldContactPhone = New EntryControls.TextEntry
        Me.fldContactFax = New EntryControls.TextEntry
        Me.fldContactEmail = New EntryControls.TextEntry
        Me.fldDeclarant = New EntryControls.MaskEntry
        Me.fldOrganisation = New EntryControls.TextEntry
        Me.fldStreetAddress = New EntryControls.TextEntry
        Me.fldPostCode = New EntryControls.TextEntry
        Me.fldPostalDistrict = New EntryControls.TextEntry
        Me.fldAgreementId = New EntryControls.TextEntry
        Me.fldAuthenticationCode = New EntryControls.TextEntry
        Me.pnlDeclarant = New System.Windows.Forms.GroupBox
        Me.pnlRecipient = New System.Windows.Forms.GroupBox
        Me.pckUseColCenterPsi = New EntryControls.EnumEntry
        Me.pckDefaultNationalRegion = New EntryControls.EnumEntry
        Me.pnlAddress = New System.Windows.Forms.GroupBox
        Me.pnlContact = New System.Windows.Forms.GroupBox
        Me.pckTpdSwitch = New EntryControls.EnumEntry
        Me.btnPrint = New Gui.Controls.FlatButton
        Me.GroupButtons.SuspendLayout()
        Me.PanelContents.SuspendLayout()
        Me.pnlDeclarant.SuspendLayout()
        Me.pnlRecipient.SuspendLayout()
        Me.pnlAddress.SuspendLayout()
        Me.pnlContact.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Controls.Add(Me.btnPrint)
        Me.GroupButtons.Location = New System.Drawing.Point(1, 540)
        Me.GroupButtons.Size = New System.Drawing.Size(438, 52)
        Me.GroupButtons.Controls.SetChildIndex(Me.btnPrint, 0)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(438, 56)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.pckTpdSwitch)
        Me.PanelContents.Controls.Add(Me.pnlDeclarant)
        Me.PanelContents.Controls.Add(Me.pnlAddress)
        Me.PanelContents.Controls.Add(Me.pnlContact)
        Me.PanelContents.Controls.Add(Me.pnlRecipient)
        Me.PanelContents.Location = New System.Drawing.Point(1, 56)
        Me.PanelContents.Size = New System.Drawing.Size(438, 484)
        '
        'fldContactPerson
        '
        Me.fldContactPerson.AutoEllipsis = True
        Me.fldContactPerson.CaptionWidth = 150
        Me.fldContactPerson.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldContactPerson.DropDownButton = False
        Me.fldContactPerson.Field = Nothing
        Me.fldContactPerson.Location = New System.Drawing.Point(0, 0)
        Me.fldContactPerson.Multiline = False
        Me.fldContactPerson.Name = "fldContactPerson"
        Me.fldContactPerson.Size = New System.Drawing.Size(384, 24)
        Me.fldContactPerson.TabIndex = 0
        Me.fldContactPerson.Text = "ContactPerson"
        Me.fldContactPerson.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldContactPhone
        '
        Me.fldContactPhone.AutoEllipsis = True
        Me.fldContactPhone.CaptionWidth = 150
        Me.fldContactPhone.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldContactPhone.DropDownButton = False
        Me.fldContactPhone.Field = Nothing
        Me.fldContactPhone.Location = New System.Drawing.Point(0, 30)
        Me.fldContactPhone.Multiline = False
        Me.fldContactPhone.Name = "fldContactPhone"
        Me.fldContactPhone.Size = New System.Drawing.Size(384, 24)
        Me.fldContactPhone.TabIndex = 1
        Me.fldContactPhone.Text = "ContactPhone"
        Me.fldContactPhone.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldContactFax
        '
        Me.fldContactFax.AutoEllipsis = True
        Me.fldContactFax.CaptionWidth = 150
        Me.fldContactFax.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldContactFax.DropDownButton = False
        Me.fldContactFax.Field = Nothing
        Me.fldContactFax.Location = New System.Drawing.Point(0, 60)
        Me.fldContactFax.Multiline = False
        Me.fldContactFax.Name = "fldContactFax"
        Me.fldContactFax.Size = New System.Drawing.Size(384, 24)
        Me.fldContactFax.TabIndex = 2
        Me.fldContactFax.Text = "ContactFax"
        Me.fldContactFax.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldContactEmail
        '
        Me.fldContactEmail.AutoEllipsis = True
        Me.fldContactEmail.CaptionWidth = 150
        Me.fldContactEmail.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldContactEmail.DropDownButton = False
        Me.fldContactEmail.Field = Nothing
        Me.fldContactEmail.Location = New System.Drawing.Point(0, 90)
        Me.fldContactEmail.Multiline = False
        Me.fldContactEmail.Name = "fldContactEmail"
        Me.fldContactEmail.Size = New System.Drawing.Size(384, 24)
        Me.fldContactEmail.TabIndex = 3
        Me.fldContactEmail.Text = "ContactEmail"
        Me.fldContactEmail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldDeclarant
        '
        Me.fldDeclarant.AutoEllipsis = True
        Me.fldDeclarant.CaptionWidth = 150
        Me.fldDeclarant.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.fldDeclarant.DropDownButton = False
        Me.fldDeclarant.Field = Nothing
        Me.fldDeclarant.FixedIsoPrefix = ""
        Me.fldDeclarant.Location = New System.Drawing.Point(0, 0)
        Me.fldDeclarant.Multiline = False
        Me.fldDeclarant.Name = "fldDeclarant"
        Me.fldDeclarant.Selectable = True
        Me.fldDeclarant.Size = New System.Drawing.Size(384, 24)
        Me.fldDeclarant.TabIndex = 0
        Me.fldDeclarant.Text = "TpdId"
        Me.fldDeclarant.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldOrganisation
        '
        Me.fldOrganisation.AutoEllipsis = True
        Me.fldOrganisation.CaptionWidth = 150
        Me.fldOrganisation.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldOrganisation.DropDownButton = False
        Me.fldOrganisation.Field = Nothing
        Me.fldOrganisation.Location = New System.Drawing.Point(0, 30)
        Me.fldOrganisation.Multiline = False
        Me.fldOrganisation.Name = "fldOrganisation"
        Me.fldOrganisation.Size = New System.Drawing.Size(384, 24)
        Me.fldOrganisation.TabIndex = 1
        Me.fldOrganisation.Text = "Name"
        Me.fldOrganisation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldStreetAddress
        '
        Me.fldStreetAddress.AutoEllipsis = True
        Me.fldStreetAddress.CaptionWidth = 150
        Me.fldStreetAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldStreetAddress.DropDownButton = False
        Me.fldStreetAddress.Field = Nothing
        Me.fldStreetAddress.Location = New System.Drawing.Point(0, 0)
        Me.fldStreetAddress.Multiline = False
        Me.fldStreetAddress.Name = "fldStreetAddress"
        Me.fldStreetAddress.Size = New System.Drawing.Size(384, 24)
        Me.fldStreetAddress.TabIndex = 0
        Me.fldStreetAddress.Text = "StreetAddress"
        Me.fldStreetAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldPostCode
        '
        Me.fldPostCode.AutoEllipsis = True
        Me.fldPostCode.CaptionWidth = 150
        Me.fldPostCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldPostCode.DropDownButton = False
        Me.fldPostCode.Field = Nothing
        Me.fldPostCode.Location = New System.Drawing.Point(0, 30)
        Me.fldPostCode.Multiline = False
        Me.fldPostCode.Name = "fldPostCode"
        Me.fldPostCode.Size = New System.Drawing.Size(384, 24)
        Me.fldPostCode.TabIndex = 1
        Me.fldPostCode.Text = "PostCode"
        Me.fldPostCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldPostalDistrict
        '
        Me.fldPostalDistrict.AutoEllipsis = True
        Me.fldPostalDistrict.CaptionWidth = 150
        Me.fldPostalDistrict.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldPostalDistrict.DropDownButton = False
        Me.fldPostalDistrict.Field = Nothing
        Me.fldPostalDistrict.Location = New System.Drawing.Point(0, 60)
        Me.fldPostalDistrict.Multiline = False
        Me.fldPostalDistrict.Name = "fldPostalDistrict"
        Me.fldPostalDistrict.Size = New System.Drawing.Size(384, 24)
        Me.fldPostalDistrict.TabIndex = 2
        Me.fldPostalDistrict.Text = "PostalDistrict"
        Me.fldPostalDistrict.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldAgreementId
        '
        Me.fldAgreementId.AutoEllipsis = True
        Me.fldAgreementId.CaptionWidth = 150
        Me.fldAgreementId.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldAgreementId.DropDownButton = False
        Me.fldAgreementId.Field = Nothing
        Me.fldAgreementId.Location = New System.Drawing.Point(0, 60)
        Me.fldAgreementId.Multiline = False
        Me.fldAgreementId.Name = "fldAgreementId"
        Me.fldAgreementId.Size = New System.Drawing.Size(384, 24)
        Me.fldAgreementId.TabIndex = 3
        Me.fldAgreementId.Text = "AgreementId"
        Me.fldAgreementId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldAuthenticationCode
        '
        Me.fldAuthenticationCode.AutoEllipsis = True
        Me.fldAuthenticationCode.CaptionWidth = 150
        Me.fldAuthenticationCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldAuthenticationCode.DropDownButton = False
        Me.fldAuthenticationCode.Field = Nothing
        Me.fldAuthenticationCode.Location = New System.Drawing.Point(0, 90)
        Me.fldAuthenticationCode.Multiline = False
        Me.fldAuthenticationCode.Name = "fldAuthenticationCode"
        Me.fldAuthenticationCode.Size = New System.Drawing.Size(384, 24)
        Me.fldAuthenticationCode.TabIndex = 4
        Me.fldAuthenticationCode.Text = "AuthenticationCode"
        Me.fldAuthenticationCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlDeclarant
        '
        Me.pnlDeclarant.Controls.Add(Me.fldDeclarant)
        Me.pnlDeclarant.Controls.Add(Me.fldOrganisation)
        Me.pnlDeclarant.Location = New System.Drawing.Point(8, 40)
        Me.pnlDeclarant.Name = "pnlDeclarant"
        Me.pnlDeclarant.Size = New System.Drawing.Size(392, 64)
        Me.pnlDeclarant.TabIndex = 1
        Me.pnlDeclarant.TabStop = False
        '
        'pnlRecipient
        '
        Me.pnlRecipient.Controls.Add(Me.pckUseColCenterPsi)
        Me.pnlRecipient.Controls.Add(Me.pckDefaultNationalRegion)
        Me.pnlRecipient.Controls.Add(Me.fldAgreementId)
        Me.pnlRecipient.Controls.Add(Me.fldAuthenticationCode)
        Me.pnlRecipient.Location = New System.Drawing.Point(8, 336)
        Me.pnlRecipient.Name = "pnlRecipient"
        Me.pnlRecipient.Size = New System.Drawing.Size(392, 120)
        Me.pnlRecipient.TabIndex = 4
        Me.pnlRecipient.TabStop = False
        '
        'pckUseColCenterPsi
        '
        Me.pckUseColCenterPsi.Alt2ndColumnFormatter = Nothing
        Me.pckUseColCenterPsi.AutoEllipsis = True
        Me.pckUseColCenterPsi.CaptionWidth = 200
        Me.pckUseColCenterPsi.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckUseColCenterPsi.Field = Nothing
        Me.pckUseColCenterPsi.FreeEdit = False
        Me.pckUseColCenterPsi.Location = New System.Drawing.Point(80, 18)
        Me.pckUseColCenterPsi.Name = "pckUseColCenterPsi"
        Me.pckUseColCenterPsi.NoDropList = False
        Me.pckUseColCenterPsi.OverruleAutomaticTab = False
        Me.pckUseColCenterPsi.Size = New System.Drawing.Size(300, 24)
        Me.pckUseColCenterPsi.TabIndex = 0
        Me.pckUseColCenterPsi.Text = "UseColCenterPsi"
        Me.pckUseColCenterPsi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pckDefaultNationalRegion
        '
        Me.pckDefaultNationalRegion.Alt2ndColumnFormatter = Nothing
        Me.pckDefaultNationalRegion.AutoEllipsis = True
        Me.pckDefaultNationalRegion.CaptionWidth = 150
        Me.pckDefaultNationalRegion.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckDefaultNationalRegion.Field = Nothing
        Me.pckDefaultNationalRegion.FreeEdit = False
        Me.pckDefaultNationalRegion.Location = New System.Drawing.Point(4, 48)
        Me.pckDefaultNationalRegion.Name = "pckDefaultNationalRegion"
        Me.pckDefaultNationalRegion.NoDropList = False
        Me.pckDefaultNationalRegion.OverruleAutomaticTab = False
        Me.pckDefaultNationalRegion.Size = New System.Drawing.Size(384, 24)
        Me.pckDefaultNationalRegion.TabIndex = 5
        Me.pckDefaultNationalRegion.Text = "Region"
        Me.pckDefaultNationalRegion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlAddress
        '
        Me.pnlAddress.Controls.Add(Me.fldStreetAddress)
        Me.pnlAddress.Controls.Add(Me.fldPostCode)
        Me.pnlAddress.Controls.Add(Me.fldPostalDistrict)
        Me.pnlAddress.Location = New System.Drawing.Point(8, 112)
        Me.pnlAddress.Name = "pnlAddress"
        Me.pnlAddress.Size = New System.Drawing.Size(392, 88)
        Me.pnlAddress.TabIndex = 2
        Me.pnlAddress.TabStop = False
        '
        'pnlContact
        '
        Me.pnlContact.Controls.Add(Me.fldContactPerson)
        Me.pnlContact.Controls.Add(Me.fldContactPhone)
        Me.pnlContact.Controls.Add(Me.fldContactFax)
        Me.pnlContact.Controls.Add(Me.fldContactEmail)
        Me.pnlContact.Location = New System.Drawing.Point(8, 208)
        Me.pnlContact.Name = "pnlContact"
        Me.pnlContact.Size = New System.Drawing.Size(392, 120)
        Me.pnlContact.TabIndex = 3
        Me.pnlContact.TabStop = False
        '
        'pckTpdSwitch
        '
        Me.pckTpdSwitch.Alt2ndColumnFormatter = Nothing
        Me.pckTpdSwitch.AutoEllipsis = True
        Me.pckTpdSwitch.CaptionWidth = 200
        Me.pckTpdSwitch.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.pckTpdSwitch.Field = Nothing
        Me.pckTpdSwitch.FreeEdit = False
        Me.pckTpdSwitch.Location = New System.Drawing.Point(16, 8)
        Me.pckTpdSwitch.Name = "pckTpdSwitch"
        Me.pckTpdSwitch.NoDropList = False
        Me.pckTpdSwitch.OverruleAutomaticTab = False
        Me.pckTpdSwitch.Size = New System.Drawing.Size(300, 24)
        Me.pckTpdSwitch.TabIndex = 0
        Me.pckTpdSwitch.Text = "TPDActive"
        Me.pckTpdSwitch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnPrint
        '
        Me.btnPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPrint.Location = New System.Drawing.Point(160, 13)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(96, 26)
        Me.btnPrint.TabIndex = 5
        Me.btnPrint.Text = "Print"
        '
        'TpdDetails
        '
        Me.ClientSize = New System.Drawing.Size(440, 592)
        Me.Name = "TpdDetails"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.GroupButtons.ResumeLayout(False)
        Me.GroupButtons.PerformLayout()
        Me.PanelContents.ResumeLayout(False)
        Me.pnlDeclarant.ResumeLayout(False)
        Me.pnlRecipient.ResumeLayout(False)
        Me.pnlRecipient.PerformLayout()
        Me.pnlAddress.ResumeLayout(False)
        Me.pnlContact.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
