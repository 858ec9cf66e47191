#Region "Imports"
Imports System.ComponentModel
#End Region

Namespace EntryControls

    ''' <summary>
    ''' Entry with a text box for the field's value, and an optional drop-down button that raises
    ''' F2 like the F2 key. Every edit is handed to the field at once; the field's evaluation then
    ''' colours the box. The text box is the first child control.
    ''' </summary>
    Public Class TextEntry
        Inherits AnyEntry

        Protected WithEvents txtField As System.Windows.Forms.TextBox
        Private WithEvents btnDropDown As System.Windows.Forms.Button
        Private _dropDownButton As Boolean

        Public Sub New()
            MyBase.New()

            txtField = New System.Windows.Forms.TextBox
            btnDropDown = New System.Windows.Forms.Button
            Me.SuspendLayout()
            txtField.Name = "txtField"
            txtField.TabIndex = 1
            btnDropDown.Name = "btnDropDown"
            btnDropDown.FlatStyle = FlatStyle.Flat
            btnDropDown.TabStop = False
            btnDropDown.Text = "..."
            btnDropDown.Visible = False
            btnDropDown.Width = SystemInformation.VerticalScrollBarWidth
            Me.Controls.Add(txtField)
            Me.Controls.Add(btnDropDown)
            Me.Controls.SetChildIndex(txtField, 0)
            Me.Name = "TextEntry"
            Me.ResumeLayout(False)
            LayoutField()
        End Sub

#Region " Properties "
        Public Property CharacterCasing() As CharacterCasing
            Get
                Return txtField.CharacterCasing
            End Get
            Set(ByVal value As CharacterCasing)
                txtField.CharacterCasing = value
            End Set
        End Property

        Public Property Multiline() As Boolean
            Get
                Return txtField.Multiline
            End Get
            Set(ByVal value As Boolean)
                txtField.Multiline = value
                If value Then
                    txtField.ScrollBars = ScrollBars.Vertical
                Else
                    txtField.ScrollBars = ScrollBars.None
                End If
                LayoutField()
            End Set
        End Property

        ''' <summary>
        ''' Shows a button right of the text box that raises F2.
        ''' </summary>
        Public Property DropDownButton() As Boolean
            Get
                Return _dropDownButton
            End Get
            Set(ByVal value As Boolean)
                _dropDownButton = value
                LayoutField()
            End Set
        End Property
#End Region

#Region " Layout "
        Protected Overrides Sub LayoutField()
            ' The base constructor lays out before the text box exists.
            If txtField Is Nothing Then Return

            Dim top As Integer = 0
            If CaptionWidth = 0 Then top = CaptionHeight
            Dim buttonWidth As Integer = 0
            If _dropDownButton Then buttonWidth = btnDropDown.Width

            Dim width As Integer = Math.Max(0, Me.Width - CaptionWidth - buttonWidth)
            txtField.SetBounds(CaptionWidth, top, width, Math.Max(0, Me.Height - top))
            btnDropDown.SetBounds(CaptionWidth + width, top, buttonWidth, txtField.Height)
            btnDropDown.Visible = _dropDownButton
        End Sub

        ''' <summary>
        ''' Sizes the text box for MaxLength wide characters, for lengths from 1 to 29, and the
        ''' control to the caption plus the box and button.
        ''' </summary>
        Public Overrides Sub AutoSizeField()
            If Field Is Nothing OrElse Field.MaxLength <= 0 OrElse Field.MaxLength >= 30 Then Return

            Dim g As Graphics = txtField.CreateGraphics()
            Dim charWidth As Single
            Try
                charWidth = g.MeasureString("WWWWWWWWWW", txtField.Font).Width / 10.0F
            Finally
                g.Dispose()
            End Try

            Dim width As Integer = CInt(charWidth * Field.MaxLength) + 8
            If _dropDownButton Then width += btnDropDown.Width
            Me.Width = CaptionWidth + width
        End Sub
#End Region

#Region " Value "
        ''' <summary>
        ''' The field's value as shown in the text box.
        ''' </summary>
        Protected Overridable Function FieldText() As String
            Return Convert.ToString(Field.AnyValue, Culture.Settings.LocalCulture)
        End Function

        ''' <summary>
        ''' True when the text box already stands for the field's value, so typing is not
        ''' overwritten.
        ''' </summary>
        Protected Overridable Function TextFitsField() As Boolean
            Return txtField.Text = FieldText()
        End Function

        ''' <summary>
        ''' Hands the typed text to the field.
        ''' </summary>
        Protected Overridable Sub StoreText(ByVal text As String)
            Field.AnyValue = text
        End Sub

        ''' <summary>
        ''' The text box length limit; 0 for none.
        ''' </summary>
        Protected Overridable ReadOnly Property TextMaxLength() As Integer
            Get
                If Field Is Nothing Then Return 0
                Return Field.MaxLength
            End Get
        End Property

        Public Overrides Sub UpdateDisplay()
            MyBase.UpdateDisplay()
            If Field Is Nothing Then Return

            SetFromOutside = True
            Try
                If TextMaxLength > 0 Then
                    txtField.MaxLength = TextMaxLength
                Else
                    txtField.MaxLength = 32767
                End If

                ' While the user types, text that already means the field's value stays as typed.
                If Not (txtField.Focused AndAlso TextFitsField()) Then
                    Dim shown As String = FieldText()
                    If txtField.Text <> shown Then
                        txtField.Text = shown
                        If txtField.Focused Then txtField.SelectionStart = shown.Length
                    End If
                End If

                If Field.Visible Then
                    txtField.BackColor = Gui.Colours.BackgroundColor(ControlColor)
                    ApplyEnabled(Field.Enabled)
                End If
            Finally
                SetFromOutside = False
            End Try
        End Sub

        ''' <summary>
        ''' Enables or disables the text box and button for the field.
        ''' </summary>
        Protected Overridable Sub ApplyEnabled(ByVal enabled As Boolean)
            txtField.Enabled = enabled
            btnDropDown.Enabled = enabled
        End Sub
#End Region

#Region " Events "
        Private Sub txtField_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtField.TextChanged
            If SetFromOutside OrElse Field Is Nothing Then Return

            StoreText(txtField.Text)

            ' A box filled up to the field length by typing moves on to the next control.
            If AutomaticTab AndAlso txtField.Focused AndAlso Not txtField.Multiline AndAlso _
               TextMaxLength > 0 AndAlso txtField.TextLength >= TextMaxLength AndAlso _
               txtField.SelectionStart >= TextMaxLength Then
                SelectNextControlOnForm(Me, True)
            End If
        End Sub

        Private Sub txtField_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtField.KeyDown
            If e.KeyCode = Keys.F2 AndAlso e.Modifiers = Keys.None Then
                OnF2Pressed(Field, e)
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' On leaving, the text is rewritten from the field, e.g. a number in its display format.
        ''' </summary>
        Private Sub txtField_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtField.Leave
            If Field IsNot Nothing Then
                SetFromOutside = True
                Try
                    Dim shown As String = FieldText()
                    If txtField.Text <> shown Then txtField.Text = shown
                Finally
                    SetFromOutside = False
                End Try
            End If
        End Sub

        Private Sub btnDropDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDropDown.Click
            txtField.Focus()
            OnF2Pressed(Field, e)
        End Sub
#End Region

    End Class

End Namespace
