Option Explicit On

Namespace Gui

  ''' <summary>
  ''' Background colours of the entry fields, one per field state. The current colours start as
  ''' the defaults; IDEP.Settings.FieldColours.Initialise replaces them with the user's choice.
  ''' </summary>
  Public NotInheritable Class Colours

    ''' <summary>
    ''' Optional: no value needed (or none given where none is needed). Empty: a value is needed
    ''' but missing. Correct: a valid value. Invalid: a value that fails validation.
    ''' </summary>
    Public Enum ColorIndex
      [Optional] = 0
      Empty = 1
      Correct = 2
      Invalid = 3
    End Enum

    Private Shared ReadOnly _colors() As Color = {DefaultColor(ColorIndex.Optional), DefaultColor(ColorIndex.Empty), DefaultColor(ColorIndex.Correct), DefaultColor(ColorIndex.Invalid)}
    Private Shared ReadOnly _brushes(3) As SolidBrush
    Private Shared ReadOnly _darkBrushes(3) As SolidBrush

    Private Sub New()
    End Sub

    ''' <summary>
    ''' White for optional fields, light yellow for missing values, light green for valid and
    ''' light red for invalid values.
    ''' </summary>
    Public Shared ReadOnly Property DefaultColor(ByVal index As ColorIndex) As Color
      Get
        Select Case index
          Case ColorIndex.Empty
            Return Color.FromArgb(255, 255, 192)
          Case ColorIndex.Correct
            Return Color.FromArgb(208, 255, 208)
          Case ColorIndex.Invalid
            Return Color.FromArgb(255, 192, 192)
          Case Else
            Return SystemColors.Window
        End Select
      End Get
    End Property

    Public Shared Property BackgroundColor(ByVal index As ColorIndex) As Color
      Get
        Return _colors(index)
      End Get
      Set(ByVal value As Color)
        _colors(index) = value
        ' The brushes follow the colour; they are made again on their next use.
        If _brushes(index) IsNot Nothing Then
          _brushes(index).Dispose()
          _brushes(index) = Nothing
        End If
        If _darkBrushes(index) IsNot Nothing Then
          _darkBrushes(index).Dispose()
          _darkBrushes(index) = Nothing
        End If
      End Set
    End Property

    Public Shared ReadOnly Property BackgroundBrush(ByVal index As ColorIndex) As Brush
      Get
        If _brushes(index) Is Nothing Then _brushes(index) = New SolidBrush(_colors(index))
        Return _brushes(index)
      End Get
    End Property

    ''' <summary>
    ''' The background colour 10% darker, for a second column next to the value.
    ''' </summary>
    Public Shared ReadOnly Property BackgroundDarkBrush(ByVal index As ColorIndex) As Brush
      Get
        If _darkBrushes(index) Is Nothing Then
          Dim c As Color = _colors(index)
          _darkBrushes(index) = New SolidBrush(Color.FromArgb(c.R * 9 \ 10, c.G * 9 \ 10, c.B * 9 \ 10))
        End If
        Return _darkBrushes(index)
      End Get
    End Property

    ''' <summary>
    ''' Light blue of a button or menu item under the mouse or with the focus.
    ''' </summary>
    Public Shared ReadOnly Property ButtonFocusColor() As Color
      Get
        Return Color.FromArgb(193, 210, 238)
      End Get
    End Property

  End Class

End Namespace
