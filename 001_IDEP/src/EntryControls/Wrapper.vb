Namespace EntryControls

    ''' <summary>
    ''' Binds a plain control (a check box, radio button or text box) to a field, so the field can
    ''' treat it as an entry. The wrapper itself is never shown: it puts the field's value,
    ''' visibility and enabled state on the control and hands the control's changes to the field.
    ''' A check box or radio button stands for a yes/no field.
    ''' </summary>
    Public Class Wrapper
        Inherits AnyEntry

        Private ReadOnly _control As Control

        Public Sub New(ByVal basicControl As Control)
            MyBase.New()
            _control = basicControl
            If TypeOf _control Is CheckBox Then
                AddHandler DirectCast(_control, CheckBox).CheckedChanged, AddressOf ControlChanged
            ElseIf TypeOf _control Is RadioButton Then
                AddHandler DirectCast(_control, RadioButton).CheckedChanged, AddressOf ControlChanged
            Else
                AddHandler _control.TextChanged, AddressOf ControlChanged
            End If
        End Sub

        Public Overrides Sub UpdateDisplay()
            MyBase.UpdateDisplay()
            Dim f As Validation.AnyField = Field
            If f Is Nothing Then Return

            SetFromOutside = True
            Try
                Dim value As String = Convert.ToString(f.AnyValue, Globalization.CultureInfo.InvariantCulture)
                If TypeOf _control Is CheckBox Then
                    DirectCast(_control, CheckBox).Checked = (value = Boolean.TrueString)
                ElseIf TypeOf _control Is RadioButton Then
                    DirectCast(_control, RadioButton).Checked = (value = Boolean.TrueString)
                ElseIf _control.Text <> value Then
                    _control.Text = value
                End If
                _control.Visible = f.Visible
                _control.Enabled = f.Enabled
            Finally
                SetFromOutside = False
            End Try
        End Sub

        Private Sub ControlChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim f As Validation.AnyField = Field
            If SetFromOutside OrElse f Is Nothing Then Return

            If TypeOf _control Is CheckBox Then
                f.AnyValue = DirectCast(_control, CheckBox).Checked
            ElseIf TypeOf _control Is RadioButton Then
                f.AnyValue = DirectCast(_control, RadioButton).Checked
            Else
                f.AnyValue = _control.Text
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso _control IsNot Nothing Then
                If TypeOf _control Is CheckBox Then
                    RemoveHandler DirectCast(_control, CheckBox).CheckedChanged, AddressOf ControlChanged
                ElseIf TypeOf _control Is RadioButton Then
                    RemoveHandler DirectCast(_control, RadioButton).CheckedChanged, AddressOf ControlChanged
                Else
                    RemoveHandler _control.TextChanged, AddressOf ControlChanged
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
