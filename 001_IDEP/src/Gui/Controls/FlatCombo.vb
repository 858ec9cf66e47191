Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' The combo box of EntryControls.EnumEntry. It adds character casing of typed keys, a
  ''' background from the field colours, a mode without drop list (the entry shows its big pick
  ''' list instead) and two events: ForceBigList on a double click and TextClick with the x
  ''' position of a click on the text part.
  ''' </summary>
  Public Class FlatCombo
    Inherits System.Windows.Forms.ComboBox

    Public Event ForceBigList()
    Public Event TextClick(ByVal x As Integer)

    Private _characterCasing As CharacterCasing = CharacterCasing.Normal
    Private _controlColor As Colours.ColorIndex = Colours.ColorIndex.Optional
    Private _noDropList As Boolean

    Public Property CharacterCasing() As CharacterCasing
      Get
        Return _characterCasing
      End Get
      Set(ByVal value As CharacterCasing)
        _characterCasing = value
      End Set
    End Property

    Public Property ControlColor() As Colours.ColorIndex
      Get
        Return _controlColor
      End Get
      Set(ByVal value As Colours.ColorIndex)
        _controlColor = value
        Me.BackColor = Colours.BackgroundColor(value)
        Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' True: the drop list does not open; the DropDown event still fires so the owner can show
    ''' its own list.
    ''' </summary>
    Public Property NoDropList() As Boolean
      Get
        Return _noDropList
      End Get
      Set(ByVal value As Boolean)
        _noDropList = value
      End Set
    End Property

    ''' <summary>
    ''' Typed letters are cased before the KeyPress handlers see them.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
      Select Case _characterCasing
        Case CharacterCasing.Upper
          e.KeyChar = Char.ToUpper(e.KeyChar)
        Case CharacterCasing.Lower
          e.KeyChar = Char.ToLower(e.KeyChar)
      End Select
      MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
      MyBase.OnDropDown(e)
      If _noDropList Then Me.DroppedDown = False
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
      MyBase.OnDoubleClick(e)
      RaiseEvent ForceBigList()
    End Sub

    ''' <summary>
    ''' A left click left of the drop button reports its x position.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      If e.Button = MouseButtons.Left AndAlso e.X < Me.Width - SystemInformation.VerticalScrollBarWidth Then
        RaiseEvent TextClick(e.X)
      End If
    End Sub

  End Class

End Namespace
