' Applies ResourceManager captions to WinForms control trees and menu trees, and renders keyboard
' shortcuts with translated modifier names. Initialise should run after the captions are loaded,
' because it caches the Control, Alt and Shift prefixes that RenderShortcut uses.
Option Explicit On 

Imports System.Windows.Forms

Namespace Localisation
Public NotInheritable Class Utility

  Private Sub New()

  End Sub

  Private Shared _controlModifier As String
  Private Shared _altModifier As String
  Private Shared _shiftModifier As String

  Private Const SKIP_CALLBACK As String = "@"

  Public Shared Sub Initialise()
    ' If captions are not loaded, GetCaption returns Nothing and each prefix becomes just "+".
    _controlModifier = ResourceManager.GetCaption("Control", "Modifier") & "+"
    _altModifier = ResourceManager.GetCaption("Alt", "Modifier") & "+"
    _shiftModifier = ResourceManager.GetCaption("Shift", "Modifier") & "+"
  End Sub

  ''' <summary>
  ''' Modifier bits are taken out in Control, Alt, Shift order and the remaining key is named by
  ''' Keys.ToString; e.g. Shortcut.CtrlS with a "Ctrl" caption gives "Ctrl+S".
  ''' </summary>
  Public Shared Function RenderShortcut(ByVal shortcut As Shortcut) As String
    Dim key As Keys = CType(shortcut, Keys)
    Dim result As String = String.Empty

    If (key And Keys.Control) = Keys.Control Then
      key = key Xor Keys.Control
      result = result + _controlModifier
    End If

    If (key And Keys.Alt) = Keys.Alt Then
      key = key Xor Keys.Alt
      result = result + _altModifier
    End If

    If (key And Keys.Shift) = Keys.Shift Then
      key = key Xor Keys.Shift
      result = result + _shiftModifier
    End If

    Return result + key.ToString
  End Function

  Public Shared Sub LocaliseMenu(ByVal menu As Menu, ByVal contextName As String)
    If menu Is Nothing Then Exit Sub

    Dim menuItem As Global.MenuHandling.MenuItem
    For Each menuItem In menu.MenuItems
      LocaliseMenuItem(menuItem, contextName)
    Next
  End Sub

  ''' <summary>
  ''' A missing Key is seeded from the current Text, so later runs still translate from the original
  ''' mnemonic. Keys starting with "-" and DontTranslate items are skipped along with all their
  ''' sub-items. GetCaptionUI keeps ampersand access keys.
  ''' </summary>
  Private Shared Sub LocaliseMenuItem(ByVal item As Global.MenuHandling.MenuItem, ByVal contextName As String)
    If item Is Nothing Then Exit Sub
    If item.Key Is Nothing Then item.Key = item.Text
    If item.Key.StartsWith("-") Then Exit Sub
    If item.DontTranslate Then Exit Sub

    item.Text = ResourceManager.GetCaptionUI(item.Key, contextName)

    Dim subItem As Global.MenuHandling.MenuItem
    For Each subItem In item.MenuItems
      LocaliseMenuItem(subItem, contextName)
    Next
  End Sub

  Private Shared Sub LocaliseControls( _
      ByVal controls As Control.ControlCollection, _
      ByVal contextName As String, _
      ByVal callback As LocalisationCallback)

    ' recurse decides whether children are visited, and handled decides whether the callback sees
    ' the control.
    Dim recurse As Boolean
    Dim handled As Boolean

    If controls Is Nothing Then Exit Sub
    If controls.Count = 0 Then Exit Sub

    Dim control As Control
    For Each control In controls
      'WORKAROUND FOR UserControl.Text Error 

      If TypeOf control Is UserControl OrElse TypeOf control Is DataGrid Then
        recurse = False
        handled = Not control.Tag Is SKIP_CALLBACK
      Else
        recurse = control.Controls.Count > 0 And Not TypeOf control Is NumericUpDown
        If TypeOf control Is GroupBox _
            OrElse TypeOf control Is ScrollBar _
            OrElse TypeOf control Is ToolBar Then
          handled = False
        ElseIf control.Tag Is SKIP_CALLBACK Then
          handled = False
        Else
          handled = control.Controls.Count = 0
        End If
      End If

      'END WORKAROUND
      If handled AndAlso Not callback Is Nothing Then
        ' The callback receives the text before translation.
        callback(control, control.Text)
      End If

      ' Translation is independent of the callback, and any Tag, SKIP_CALLBACK included, blocks
      ' it. Tab pages lose their ampersands, while other controls keep them.
      If (control.Tag Is Nothing) AndAlso (control.Text.Length <> 0) Then
        If RemoveAmpersands(control) Then
          control.Text = ResourceManager.GetCaption(control.Text, contextName)
        Else
          control.Text = ResourceManager.GetCaptionUI(control.Text, contextName)
        End If
      End If

      If recurse AndAlso control.Controls.Count <> 0 Then
        LocaliseControls(control.Controls, contextName, callback)
      End If
    Next
  End Sub

  Private Shared Function RemoveAmpersands(ByVal control As Control) As Boolean
    If TypeOf control Is TabPage Then Return True
    Return False
  End Function

  Public Shared Sub LocaliseControls( _
      ByVal form As Control, _
      ByVal contextName As String, _
      ByVal callback As LocalisationCallback)

    If form Is Nothing Then Exit Sub
    LocaliseControls(form.Controls, contextName, callback)
  End Sub

  Public Shared Sub LocaliseControls(ByVal form As Control, ByVal contextName As String)
    If form Is Nothing Then Exit Sub
    LocaliseControls(form.Controls, contextName, Nothing)
  End Sub
End Class
End Namespace
