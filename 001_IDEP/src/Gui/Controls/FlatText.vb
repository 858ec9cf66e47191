Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' A text box with an optional caption on its left. Text is the caption and Value the text in
  ''' the box; TextChanged fires when Value changes. The box is Controls(0).
  ''' </summary>
  Public Class FlatText
    Inherits System.Windows.Forms.UserControl

    Private WithEvents _field As TextBox
    Private _caption As Label
    Private _captionWidth As Integer = 80
    Private _fieldWidth As Integer = 100
    Private _showCaption As Boolean = True
    Private _mask As String
    Private _arranging As Boolean

    Public Sub New()
      MyBase.New()
      _field = New TextBox()
      _field.BorderStyle = BorderStyle.FixedSingle
      _caption = New Label()
      _caption.TextAlign = ContentAlignment.MiddleLeft
      _caption.AutoEllipsis = True
      Me.Controls.Add(_field)
      Me.Controls.Add(_caption)
      Me.Size = New Size(_captionWidth + _fieldWidth, 21)
      Arrange()
    End Sub

    Public Property Value() As String
      Get
        Return _field.Text
      End Get
      Set(ByVal value As String)
        _field.Text = value
      End Set
    End Property

    ''' <summary>
    ''' Allowed characters by position: "9" takes a digit, "A" a letter, any other mask character
    ''' any character. No typing beyond the mask length. Nothing: no limits.
    ''' </summary>
    Public Property Mask() As String
      Get
        Return _mask
      End Get
      Set(ByVal value As String)
        _mask = value
      End Set
    End Property

    Public Property MaxLength() As Integer
      Get
        Return _field.MaxLength
      End Get
      Set(ByVal value As Integer)
        _field.MaxLength = value
      End Set
    End Property

    Public Property CaptionWidth() As Integer
      Get
        Return _captionWidth
      End Get
      Set(ByVal value As Integer)
        _captionWidth = value
        Arrange()
      End Set
    End Property

    Public Property FieldWidth() As Integer
      Get
        Return _fieldWidth
      End Get
      Set(ByVal value As Integer)
        _fieldWidth = value
        Arrange()
      End Set
    End Property

    Public Property ShowCaption() As Boolean
      Get
        Return _showCaption
      End Get
      Set(ByVal value As Boolean)
        If _showCaption <> value Then
          _showCaption = value
          Arrange()
        End If
      End Set
    End Property

    Public Property FieldColor() As Color
      Get
        Return _field.BackColor
      End Get
      Set(ByVal value As Color)
        _field.BackColor = value
      End Set
    End Property

    ''' <summary>
    ''' Width with the caption shown, whether it is shown or not.
    ''' </summary>
    Public ReadOnly Property DisplayWidth() As Integer
      Get
        Return _captionWidth + _fieldWidth
      End Get
    End Property

    Private ReadOnly Property ShownCaptionWidth() As Integer
      Get
        If _showCaption Then Return _captionWidth
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Caption at the left, box after it; the control is as wide as both.
    ''' </summary>
    Private Sub Arrange()
      If _arranging Then Return
      _arranging = True
      Dim captionPart As Integer = ShownCaptionWidth
      _caption.Visible = captionPart > 0
      _caption.SetBounds(0, 0, captionPart, Me.Height)
      _field.SetBounds(captionPart, 0, _fieldWidth, Me.Height)
      Me.Width = captionPart + _fieldWidth
      _arranging = False
    End Sub

    ''' <summary>
    ''' A new height goes to the caption and the box; a new width leaves them as they are.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
      MyBase.OnResize(e)
      If _arranging OrElse _caption Is Nothing Then Return
      _caption.Height = Me.Height
      _field.Height = Me.Height
    End Sub

    ''' <summary>
    ''' The caption follows Text; a caption change does not raise TextChanged.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
      If _caption IsNot Nothing Then _caption.Text = Me.Text
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
      MyBase.OnGotFocus(e)
      _field.Focus()
    End Sub

    Private Sub _field_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _field.TextChanged
      MyBase.OnTextChanged(e)
    End Sub

    Private Sub _field_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles _field.KeyPress
      If String.IsNullOrEmpty(_mask) OrElse Char.IsControl(e.KeyChar) Then Return
      Dim position As Integer = _field.SelectionStart
      If position >= _mask.Length Then
        e.Handled = True
      ElseIf _mask.Chars(position) = "9"c Then
        e.Handled = Not Char.IsDigit(e.KeyChar)
      ElseIf _mask.Chars(position) = "A"c Then
        e.Handled = Not Char.IsLetter(e.KeyChar)
      End If
    End Sub

  End Class

End Namespace
