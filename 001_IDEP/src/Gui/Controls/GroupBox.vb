Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' The group box of the program's forms.
  ''' </summary>
  Public Class GroupBox
    Inherits System.Windows.Forms.GroupBox

  End Class

End Namespace
