Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' The radio button of the program's forms; the designers set its flat style.
  ''' </summary>
  Public Class FlatRadioButton
    Inherits System.Windows.Forms.RadioButton

  End Class

End Namespace
