Imports System.ComponentModel

Namespace IDEP.Views
Partial Public Class ExchangeRateDetails

    ' our private reference
    Private WithEvents myFieldSet As FieldSets.ExchangeRateRecord

    ' create us for the designer
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ' create us
    Public Sub New(ByVal actor As Actors.ExchangeRateActor, ByVal listActor As ActorX.ListActor)
        MyBase.New(actor, listActor)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        '-- the fieldset
        If actor IsNot Nothing Then
            ' borrow the reference
            myFieldSet = actor.FieldSet

            ' connect to the controls
            ConnectControls(myFieldSet)

            '-- other form preps
            fldCurrencyCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        End If
    End Sub

    ' layout, validate etc
    Protected Overrides Sub OnUpdateView()

        ' force evaluation
        myFieldSet.EvaluateAll(True)
    End Sub

    ' hook-up to controls
    Private Sub ConnectControls(ByVal record As FieldSets.ExchangeRateRecord)
        ' hook-up
        If record IsNot Nothing Then
            ' KeyField holds the currency code, which the constructor forces to upper case.
            With record
                Validation.Utility.ConnectControl(.KeyField, fldCurrencyCode)
                Validation.Utility.ConnectControl(.Description, fldDescription)
                Validation.Utility.ConnectControl(.ExchangeRate, fldExchangeRate)
                Validation.Utility.ConnectControl(.EuroRate, fldEuroRate)
            End With
        End If
    End Sub

    ' layout, validate etc
    Protected Overrides Sub OnSetupForm()

        ' any change dates?
        If myFieldSet.Timestamp = String.Empty Then
            ' remove change date from the form and diminish the size
            lblChangeDate.Parent.Controls.Remove(lblChangeDate)
            ' The label is removed from the panel before AlignCaptions and ShrinkToFit run, so
            ' neither of them takes it into account.
            lblChangeDate.Visible = False
        Else
            ' make visible and feed value
            lblChangeDate.Visible = True
            ' The timestamp is shown as given, with no date formatting.
            lblChangeDate.TextValue = myFieldSet.Timestamp
        End If

        ' some special control alignment
        Gui.LayoutManager.AlignCaptions(PanelContents)

        ' let's have the field rise to its intended width
        fldCurrencyCode.AutoSizeField()
        ' The fields resize before ShrinkToFit, so the form size follows their final widths.
        fldDescription.AutoSizeField()
        fldExchangeRate.AutoSizeField()
        fldEuroRate.AutoSizeField()

        ' recalculate the form size
        ShrinkToFit(False)

        ' any browse buttons?
        btnBrowseCurrency.Left = fldCurrencyCode.Left + fldCurrencyCode.Width
        ' Placed after AutoSizeField and ShrinkToFit, so the button follows the field's final
        ' width and is centred on it; a 24-high field and a 20-high button give (24 - 20) \ 2 = 2.
        btnBrowseCurrency.Top = fldCurrencyCode.Top + (fldCurrencyCode.Height - btnBrowseCurrency.Height) \ 2
        ' This only holds until the next evaluation, where the button also needs an editable key
        ' field.
        btnBrowseCurrency.Visible = (Context.LanguageContext.CcWorldCurrencies.Count > 0)

        ' handle F2 press
        AddHandler fldCurrencyCode.F2, AddressOf btnBrowseCurrency_Click
    End Sub

    ' validation handling
    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        ' feedback some info
        Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)

        ' enable the OK button
        OkButton.Enabled = isValid

        ' browse button only visible in a context when cmbcurrencycode is editable
        btnBrowseCurrency.Visible = myFieldSet.KeyField.Enabled AndAlso Context.LanguageContext.CcWorldCurrencies.Count > 0
    End Sub

    ' handle F2 key
    Private Sub btnBrowseCurrency_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseCurrency.Click
        ' select directly using dbaList
        With myFieldSet.KeyField

            ' get code based on current value
            Dim key As String = Prompting.ListPicker.PickValue(Context.LanguageContext.CcWorldCurrencies, .Value, "AllRates")
            ' Nothing means the picker gave no key, so the code, description and validation state
            ' stay as they were.
            If key IsNot Nothing Then
                ' from the key, get the first 3 characters
                .Value = Strings.Utility.Left(key, 3)

                ' also load the description
                myFieldSet.Description.Value = Context.LanguageContext.CcWorldCurrencies(key).Description

                ' force evaluation
                myFieldSet.EvaluateAll()
            End If
        End With
    End Sub
End Class
End Namespace
