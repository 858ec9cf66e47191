Namespace IDEP.Views
Partial Class ExchangeRateDetails
    Inherits ViewX.DetailsForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' our reference goes out of scope
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If

            myFieldSet = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' control references
    Private WithEvents fldCurrencyCode As EntryControls.TextEntry
    Private WithEvents fldDescription As EntryControls.TextEntry
    Private WithEvents fldExchangeRate As EntryControls.NumberEntry
    Private WithEvents fldEuroRate As EntryControls.NumberEntry
    Private WithEvents lblChangeDate As EntryControls.LabelEntry
    Private WithEvents btnBrowseCurrency As Gui.Controls.FlatButton

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fldCurrencyCode = New EntryControls.TextEntry
        Me.fldDescription = New EntryControls.TextEntry
        Me.fldExchangeRate = New EntryControls.NumberEntry
        Me.fldEuroRate = New EntryControls.NumberEntry
        Me.lblChangeDate = New EntryControls.LabelEntry
        Me.btnBrowseCurrency = New Gui.Controls.FlatButton
        Me.PanelContents.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Size = New System.Drawing.Size(446, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Size = New System.Drawing.Size(446, 57)
        '
        'PanelContents
        '
        Me.PanelContents.Controls.Add(Me.fldCurrencyCode)
        Me.PanelContents.Controls.Add(Me.btnBrowseCurrency)
        Me.PanelContents.Controls.Add(Me.fldDescription)
        Me.PanelContents.Controls.Add(Me.fldExchangeRate)
        Me.PanelContents.Controls.Add(Me.fldEuroRate)
        Me.PanelContents.Controls.Add(Me.lblChangeDate)
        Me.PanelContents.Location = New System.Drawing.Point(1, 57)
        Me.PanelContents.Size = New System.Drawing.Size(446, 171)
        '
        'fldCurrencyCode
        '
        Me.fldCurrencyCode.CaptionWidth = 150
        Me.fldCurrencyCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldCurrencyCode.DropDownButton = False
        Me.fldCurrencyCode.Field = Nothing
        Me.fldCurrencyCode.Location = New System.Drawing.Point(19, 8)
        Me.fldCurrencyCode.Multiline = False
        Me.fldCurrencyCode.Name = "fldCurrencyCode"
        Me.fldCurrencyCode.Size = New System.Drawing.Size(231, 24)
        Me.fldCurrencyCode.TabIndex = 0
        Me.fldCurrencyCode.Text = "CurrencyCode"
        Me.fldCurrencyCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldDescription
        '
        Me.fldDescription.CaptionWidth = 150
        Me.fldDescription.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.fldDescription.DropDownButton = False
        Me.fldDescription.Field = Nothing
        Me.fldDescription.Location = New System.Drawing.Point(19, 37)
        Me.fldDescription.Multiline = False
        Me.fldDescription.Name = "fldDescription"
        Me.fldDescription.Size = New System.Drawing.Size(375, 24)
        Me.fldDescription.TabIndex = 0
        Me.fldDescription.Text = "Description"
        Me.fldDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldExchangeRate
        '
        Me.fldExchangeRate.CaptionWidth = 150
        Me.fldExchangeRate.DropDownButton = False
        Me.fldExchangeRate.Field = Nothing
        Me.fldExchangeRate.Location = New System.Drawing.Point(19, 74)
        Me.fldExchangeRate.Name = "fldExchangeRate"
        Me.fldExchangeRate.Size = New System.Drawing.Size(300, 24)
        Me.fldExchangeRate.TabIndex = 9
        Me.fldExchangeRate.Text = "ExchangeRate"
        Me.fldExchangeRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fldEuroRate
        '
        Me.fldEuroRate.CaptionWidth = 150
        Me.fldEuroRate.DropDownButton = False
        Me.fldEuroRate.Field = Nothing
        Me.fldEuroRate.Location = New System.Drawing.Point(19, 111)
        Me.fldEuroRate.Name = "fldEuroRate"
        Me.fldEuroRate.Size = New System.Drawing.Size(300, 24)
        Me.fldEuroRate.TabIndex = 10
        Me.fldEuroRate.Text = "EuroRate"
        Me.fldEuroRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblChangeDate
        '
        Me.lblChangeDate.CaptionWidth = 100
        Me.lblChangeDate.Field = Nothing
        Me.lblChangeDate.Format = Nothing
        Me.lblChangeDate.Location = New System.Drawing.Point(24, 136)
        Me.lblChangeDate.Name = "lblChangeDate"
        Me.lblChangeDate.Size = New System.Drawing.Size(288, 24)
        Me.lblChangeDate.TabIndex = 11
        Me.lblChangeDate.TabStop = False
        Me.lblChangeDate.Text = "ChangeDate"
        Me.lblChangeDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChangeDate.TextValue = ""
        Me.lblChangeDate.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChangeDate.ValueFormatter = Nothing
        '
        'btnBrowseCurrency
        '
        Me.btnBrowseCurrency.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBrowseCurrency.Location = New System.Drawing.Point(248, 2)
        Me.btnBrowseCurrency.Name = "btnBrowseCurrency"
        Me.btnBrowseCurrency.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCurrency.TabIndex = 12
        Me.btnBrowseCurrency.TabStop = False
        Me.btnBrowseCurrency.Tag = "$skip"
        Me.btnBrowseCurrency.Text = "..."
        Me.btnBrowseCurrency.Visible = False
        '
        'ExchangeRateDetails
        '
        Me.ClientSize = New System.Drawing.Size(448, 280)
        Me.MinimumSize = New System.Drawing.Size(330, 248)
        Me.Name = "ExchangeRateDetails"
        Me.PanelContents.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
