Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' The check box of the program's forms; the designers set its flat style.
  ''' </summary>
  Public Class FlatCheckBox
    Inherits System.Windows.Forms.CheckBox

  End Class

End Namespace
