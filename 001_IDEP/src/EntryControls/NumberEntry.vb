#Region "Imports"
Imports System.Globalization
#End Region

Namespace EntryControls

    ''' <summary>
    ''' Entry for a NumberField. Numbers are typed and shown in the local culture, with the field's
    ''' number of decimals; an empty box clears the field. Only digits, the separators and a minus
    ''' sign can be typed, and the decimal separator only when the field has decimals: otherwise
    ''' IllegalDecimalChar is raised.
    ''' </summary>
    Public Class NumberEntry
        Inherits TextEntry

        Public Event IllegalDecimalChar(ByVal sender As Object, ByVal e As System.EventArgs)

        Public Sub New()
            MyBase.New()
            Me.Name = "NumberEntry"
            txtField.TextAlign = HorizontalAlignment.Right
        End Sub

        Private ReadOnly Property NumberField() As Validation.NumberField
            Get
                Return TryCast(Field, Validation.NumberField)
            End Get
        End Property

        Private Shared ReadOnly Property NumberCulture() As CultureInfo
            Get
                Return Culture.Settings.LocalCulture
            End Get
        End Property

        Private Shared Function TryParse(ByVal text As String, ByRef value As Decimal) As Boolean
            Return Decimal.TryParse(text, NumberStyles.Number, NumberCulture, value)
        End Function

        ''' <summary>
        ''' A cleared field shows an empty box.
        ''' </summary>
        Protected Overrides Function FieldText() As String
            Dim nf As Validation.NumberField = NumberField
            If nf Is Nothing Then Return MyBase.FieldText()
            If nf.Cleared Then Return String.Empty
            Return nf.Value.ToString("N" & Math.Max(0, nf.DecimalDigits).ToString(CultureInfo.InvariantCulture), NumberCulture)
        End Function

        Protected Overrides Function TextFitsField() As Boolean
            Dim nf As Validation.NumberField = NumberField
            If nf Is Nothing Then Return MyBase.TextFitsField()
            Dim value As Decimal
            If TryParse(txtField.Text, value) Then
                Return Not nf.Cleared AndAlso value = nf.Value
            End If
            Return nf.Cleared
        End Function

        ''' <summary>
        ''' An empty box clears the number; text that is no number is passed on as it is, which
        ''' the field takes as cleared.
        ''' </summary>
        Protected Overrides Sub StoreText(ByVal text As String)
            Dim nf As Validation.NumberField = NumberField
            If nf Is Nothing Then
                MyBase.StoreText(text)
                Return
            End If
            Dim value As Decimal
            If text.Trim.Length = 0 Then
                nf.ObjectValue = Convert.DBNull
            ElseIf TryParse(text, value) Then
                nf.ObjectValue = value
            Else
                nf.ObjectValue = text
            End If
        End Sub

        ''' <summary>
        ''' The field's length counts digits, not the separators of the shown text, so the box
        ''' has no length limit.
        ''' </summary>
        Protected Overrides ReadOnly Property TextMaxLength() As Integer
            Get
                Return 0
            End Get
        End Property

        Private Sub txtField_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtField.KeyPress
            If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then Return

            Dim format As NumberFormatInfo = NumberCulture.NumberFormat
            Dim typed As String = e.KeyChar.ToString
            If typed = format.NumberDecimalSeparator Then
                Dim nf As Validation.NumberField = NumberField
                If nf IsNot Nothing AndAlso nf.DecimalDigits <= 0 Then
                    e.Handled = True
                    RaiseEvent IllegalDecimalChar(Me, System.EventArgs.Empty)
                End If
            ElseIf typed = format.NegativeSign OrElse typed = format.NumberGroupSeparator Then
                Return
            Else
                e.Handled = True
            End If
        End Sub

    End Class

End Namespace
