Namespace EntryControls

    ''' <summary>
    ''' Text entry that only takes characters fitting the field's mask at the typed position (see
    ''' Strings.Utility.FitsTheMaskChar; "." and "~" are left out of the mask, and "*" or no mask
    ''' takes anything). A fixed ISO prefix, such as a member state code, always stays in front of
    ''' the text. A Selectable entry keeps its text selectable when the field is disabled.
    ''' </summary>
    Public Class MaskEntry
        Inherits TextEntry

        Private _fixedIsoPrefix As String = String.Empty
        Private _selectable As Boolean

        Public Sub New()
            MyBase.New()
            Me.Name = "MaskEntry"
        End Sub

        Public Property FixedIsoPrefix() As String
            Get
                Return _fixedIsoPrefix
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _fixedIsoPrefix = value
            End Set
        End Property

        Public Property Selectable() As Boolean
            Get
                Return _selectable
            End Get
            Set(ByVal value As Boolean)
                _selectable = value
            End Set
        End Property

        ''' <summary>
        ''' A disabled selectable field gets a read-only box instead of a disabled one, so its text
        ''' can still be selected and copied.
        ''' </summary>
        Protected Overrides Sub ApplyEnabled(ByVal enabled As Boolean)
            If _selectable Then
                MyBase.ApplyEnabled(True)
                txtField.ReadOnly = Not enabled
            Else
                MyBase.ApplyEnabled(enabled)
                txtField.ReadOnly = False
            End If
        End Sub

        ''' <summary>
        ''' Text without the prefix, e.g. pasted or typed into an empty box, gets it put in front.
        ''' </summary>
        Protected Overrides Sub StoreText(ByVal text As String)
            If _fixedIsoPrefix.Length > 0 AndAlso Not text.StartsWith(_fixedIsoPrefix, StringComparison.OrdinalIgnoreCase) Then
                text = _fixedIsoPrefix & text
            End If
            MyBase.StoreText(text)
        End Sub

        ''' <summary>
        ''' True when the caret or selection would change the prefix already in the box.
        ''' </summary>
        Private Function TouchesPrefix(ByVal backward As Boolean) As Boolean
            If _fixedIsoPrefix.Length = 0 Then Return False
            If Not txtField.Text.StartsWith(_fixedIsoPrefix, StringComparison.OrdinalIgnoreCase) Then Return False
            Dim start As Integer = txtField.SelectionStart
            If backward AndAlso txtField.SelectionLength = 0 Then start -= 1
            Return start < _fixedIsoPrefix.Length
        End Function

        Private ReadOnly Property Mask() As String
            Get
                Dim tf As Validation.TextField = TryCast(Field, Validation.TextField)
                If tf Is Nothing OrElse tf.Mask Is Nothing Then Return String.Empty
                Return tf.Mask.Replace(".", "").Replace("~", "")
            End Get
        End Property

        Private Sub txtField_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtField.KeyPress
            ' The prefix itself cannot be typed over or deleted.
            If e.KeyChar = ControlChars.Back Then
                If TouchesPrefix(True) Then e.Handled = True
                Return
            End If
            If Char.IsControl(e.KeyChar) Then Return
            If TouchesPrefix(False) Then
                e.Handled = True
                Return
            End If

            Dim m As String = Mask
            If m.Length = 0 OrElse m = "*" Then Return
            Dim position As Integer = txtField.SelectionStart
            If position >= m.Length Then Return

            Dim typed As Char = e.KeyChar
            If CharacterCasing = CharacterCasing.Upper Then typed = Char.ToUpperInvariant(typed)
            If CharacterCasing = CharacterCasing.Lower Then typed = Char.ToLowerInvariant(typed)
            If Not Strings.Utility.FitsTheMaskChar(typed, m.Chars(position)) Then e.Handled = True
        End Sub

        Private Sub txtField_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtField.KeyDown
            If e.KeyCode = Keys.Delete AndAlso TouchesPrefix(False) Then e.SuppressKeyPress = True
        End Sub

        Private Sub txtField_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtField.Enter
            ' The caret starts after the prefix.
            If _fixedIsoPrefix.Length > 0 AndAlso txtField.SelectionStart < _fixedIsoPrefix.Length Then
                txtField.SelectionStart = Math.Min(_fixedIsoPrefix.Length, txtField.TextLength)
            End If
        End Sub

    End Class

End Namespace
