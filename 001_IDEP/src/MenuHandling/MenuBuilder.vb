' Collects the commands of one named screen into a disabled top-level menu item and a list of tool
' bar buttons, then hands them to MenuHandler for display. Add and Separator must come before the
' first ShowMenu, which freezes the buttons into an array, attaches them to a given tool bar and
' clones the menu into the form's context menu. Afterwards the Enabled, Visible and Checked
' indexers keep the menu, its context-menu clones and the buttons in step by key. Tool bar clicks
' reach MenuHandler.DispatchButton with the EventHandler stored in the button Tag.
Option Explicit On 
Imports System.Windows.Forms


Namespace MenuHandling
Public Class MenuBuilder
  Implements IDisposable

  Private _name As String
  Private _menu As MenuItem
  Private _contextMenu As ContextMenu
  ''' <summary>
  ''' This is Nothing until the first ShowMenu; from then on it is the fixed set of buttons searched
  ''' by key.
  ''' </summary>
  Private _toolBarButtons() As ToolBarButton
  Private _tbLocal As ToolBar
  ''' <summary>
  ''' Add and Separator gather buttons here. The first ShowMenu sets it to Nothing, so Separator, or
  ''' Add with an image, throws after that call.
  ''' </summary>
  Private _tempButtons As ArrayList
  Private _form As Form

  Public Sub New(ByVal form As Form, ByVal name As String)
    _form = form
    _name = name
    ' The title is the "Context" caption in the builder's own context, and the item starts
    ' disabled.
    _menu = New MenuItem(Localisation.ResourceManager.GetCaptionUI("Context", _name))
    _menu.Enabled = False
    _tempButtons = New ArrayList
  End Sub

  ''' <summary>
  ''' A separator button is always added, even though Add makes buttons only for items that have an
  ''' image.
  ''' </summary>
  Public Sub Separator()
    Dim item As New MenuItem("-")
    _menu.MenuItems.Add(item)
    Dim btnItem As New ToolBarButton
    btnItem.Style = ToolBarButtonStyle.Separator
    _tempButtons.Add(btnItem)
  End Sub

  Public Sub Add(ByVal key As String, ByVal callback As EventHandler)
    Add(key, callback, ImageIndex.Undefined, Shortcut.None, True)
  End Sub

  Public Sub Add(ByVal key As String, ByVal callback As EventHandler, ByVal shortcut As Shortcut)
    Add(key, callback, ImageIndex.Undefined, shortcut, True)
  End Sub

  Public Sub Add(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex)
    Add(key, callback, imageIndex, Shortcut.None, True)
  End Sub

  Public Sub Add(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex, ByVal enabled As Boolean)
    Add(key, callback, imageIndex, Shortcut.None, enabled)
  End Sub

  Public Sub AddToToolBar(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex)
    AddToToolBar(key, callback, imageIndex, Shortcut.None, True)
  End Sub

  ''' <summary>
  ''' Without an image index no button is made. Otherwise the button carries the key as its text,
  ''' the callback in Tag, and a tool tip built from the key, the builder name and the shortcut.
  ''' </summary>
  Private Sub AddToToolBar(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex, ByVal shortcut As Shortcut, ByVal enabled As Boolean)
    If shortcut = Shortcut.None Then shortcut = GetDefaultShortCut(key)
    If imageIndex <> ImageIndex.Undefined Then
      Dim btnItem As New ToolBarButton(key)
      btnItem.Style = ToolBarButtonStyle.PushButton
      btnItem.ImageIndex = imageIndex
      btnItem.ToolTipText = ToolBarHandler.RenderOption(key, _name, shortcut)
      btnItem.Tag = callback
      btnItem.Enabled = enabled
      _tempButtons.Add(btnItem)
    End If
  End Sub

  Public Sub Add(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex, ByVal shortcut As Shortcut)
    Add(key, callback, imageIndex, shortcut, True)
  End Sub

  ''' <summary>
  ''' Standard keys without an explicit shortcut get F4 to F8; e.g. "Delete" gets F7. The menu text
  ''' keeps ampersands, and the tool tip falls back to the caption or is Nothing when neither
  ''' exists.
  ''' </summary>
  Public Sub Add(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex, ByVal shortcut As Shortcut, ByVal enabled As Boolean)
    If shortcut = Shortcut.None Then shortcut = GetDefaultShortCut(key)

    Dim item As New MenuItem(key)
    item.Callback = callback
    item.Text = Localisation.ResourceManager.GetCaptionUI(key, _name)
    item.ToolTipText = Localisation.ResourceManager.GetToolTip(key, _name)
    item.ImageIndex = imageIndex
    item.Shortcut = shortcut
    item.Enabled = enabled
    _menu.MenuItems.Add(item)

    AddToToolBar(key, callback, imageIndex, shortcut, enabled)
  End Sub

  Private Shared Function GetDefaultShortCut(ByVal key As String) As Shortcut
    Select Case key
      Case "Add" : Return Shortcut.F4
      Case "Modify" : Return Shortcut.F5
      Case "Consult" : Return Shortcut.F6
      Case "Delete" : Return Shortcut.F7
      Case "Print" : Return Shortcut.F8
      Case Else : Return Shortcut.None
    End Select
  End Function

#Region "Helpers"

  Private Enum ItemProperty
    Enabled
    Visible
    Checked
  End Enum

  Private Shared Sub ToggleProperty(ByVal item As MenuItem, ByVal valueType As ItemProperty, ByVal value As Boolean)
    If item Is Nothing Then Exit Sub
    Select Case valueType
      Case ItemProperty.Checked : item.Checked = value
      Case ItemProperty.Enabled : item.Enabled = value
      Case ItemProperty.Visible : item.Visible = value
    End Select
  End Sub

  Private Shared Sub ToggleProperty(ByVal item As ToolBarButton, ByVal valueType As ItemProperty, ByVal value As Boolean)
    If item Is Nothing Then Exit Sub
    Select Case valueType
      Case ItemProperty.Checked : item.Pushed = value
      Case ItemProperty.Enabled : item.Enabled = value
      Case ItemProperty.Visible : item.Visible = value
    End Select
  End Sub

  ''' <summary>
  ''' The context menu holds clones, so each of the three places must be updated separately.
  ''' </summary>
  Private Sub ToggleProperty(ByVal key As String, ByVal valueType As ItemProperty, ByVal value As Boolean)
    ToggleProperty(MenuHandler.FindMenuItem(key, _menu), valueType, value)
    ToggleProperty(MenuHandler.FindMenuItem(key, _contextMenu), valueType, value)
    ToggleProperty(MenuHandler.FindToolBarButton(key, _toolBarButtons), valueType, value)
  End Sub

  ''' <summary>
  ''' The main menu is read first, and the tool bar button is consulted only when no menu item has
  ''' the key; when neither is found, the result is False.
  ''' </summary>
  Private Function GetProperty(ByVal key As String, ByVal valueType As ItemProperty) As Boolean

    Dim menuItem As MenuItem = MenuHandler.FindMenuItem(key, _menu)

    If menuItem Is Nothing Then

      Dim buttonItem As ToolBarButton = MenuHandler.FindToolBarButton(key, _toolBarButtons)

      If buttonItem Is Nothing Then
        Return False
      Else
        Select Case valueType
          Case ItemProperty.Checked : Return buttonItem.Pushed
          Case ItemProperty.Enabled : Return buttonItem.Enabled
          Case ItemProperty.Visible : Return buttonItem.Visible
        End Select
      End If
    Else
      Select Case valueType
        Case ItemProperty.Checked : Return menuItem.Checked
        Case ItemProperty.Enabled : Return menuItem.Enabled
        Case ItemProperty.Visible : Return menuItem.Visible
      End Select
    End If
  End Function
#End Region

  Default Public Property Enabled(ByVal key As String) As Boolean
    Get
      Return GetProperty(key, ItemProperty.Enabled)
    End Get
    Set(ByVal Value As Boolean)
      ToggleProperty(key, ItemProperty.Enabled, Value)
    End Set
  End Property

  Public Property Visible(ByVal key As String) As Boolean
    Get
      Return GetProperty(key, ItemProperty.Visible)
    End Get
    Set(ByVal Value As Boolean)
      ToggleProperty(key, ItemProperty.Visible, Value)
    End Set
  End Property

  Public Property Checked(ByVal key As String) As Boolean
    Get
      Return GetProperty(key, ItemProperty.Checked)
    End Get
    Set(ByVal Value As Boolean)
      ToggleProperty(key, ItemProperty.Checked, Value)
    End Set
  End Property

  ''' <summary>
  ''' The freeze runs once. A given tool bar gets the shared image list and the buttons, or is
  ''' removed from its parent when there are none, and its clicks are hooked; MenuHandler then gets
  ''' no buttons. Without a tool bar, MenuHandler receives the button array.
  ''' </summary>
  Public Sub ShowMenu(ByVal tb As ToolBar)
    If _toolBarButtons Is Nothing Then
      _toolBarButtons = CType(Array.CreateInstance(GetType(ToolBarButton), _tempButtons.Count), ToolBarButton())
      _tempButtons.CopyTo(_toolBarButtons)
      _tempButtons.Clear()
      _tempButtons = Nothing
      _tbLocal = tb
      If Not _tbLocal Is Nothing Then
        If _toolBarButtons.Length <> 0 Then
          _tbLocal.ImageList = MenuHandler.ImageList
          _tbLocal.Buttons.Clear()
          _tbLocal.Buttons.AddRange(_toolBarButtons)
        Else
          _tbLocal.Parent.Controls.Remove(_tbLocal)
        End If
        _tbLocal.Name = _name
        AddHandler _tbLocal.ButtonClick, AddressOf ButtonClick
      End If
    End If

    If _tbLocal Is Nothing Then
      MenuHandler.ShowMenu(_menu, _toolBarButtons, _name)
    Else
      MenuHandler.ShowMenu(_menu, Nothing, _name)
    End If

    ' The clones are made once, from the menu as it stands now; later state changes reach them
    ' through ToggleProperty.
    If Not _form Is Nothing AndAlso _contextMenu Is Nothing Then
      _contextMenu = New ContextMenu
      Dim item As MenuItem
      For Each item In _menu.MenuItems
        _contextMenu.MenuItems.Add(item.CloneMenu)
      Next
      _form.ContextMenu = _contextMenu
    End If
  End Sub

  ''' <summary>
  ''' Only the local tool bar is disposed and the button array stays, so a later ShowMenu passes the
  ''' buttons to MenuHandler instead.
  ''' </summary>
  Public Sub ClearMenu()
    If Not _tbLocal Is Nothing Then
      RemoveHandler _tbLocal.ButtonClick, AddressOf ButtonClick
      _tbLocal.Buttons.Clear()
      _tbLocal.Dispose()
      _tbLocal = Nothing
    End If
    MenuHandler.ClearMenu()
  End Sub

  Private Sub ButtonClick(ByVal sender As Object, ByVal e As ToolBarButtonClickEventArgs)
    If Not e.Button Is Nothing Then MenuHandler.DispatchButton(e.Button, e.Button.Tag)
  End Sub

#Region " IDisposable Support "

  ''' <summary>
  ''' Tags are cleared so the buttons no longer hold the callbacks; nothing is released when
  ''' disposing is False.
  ''' </summary>
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    If disposing Then

      If Not _contextMenu Is Nothing Then
        _contextMenu.Dispose()
        _contextMenu = Nothing
      End If

      _form = Nothing

      If Not _menu Is Nothing Then
        _menu.Dispose()
        _menu = Nothing
      End If

      If Not _tempButtons Is Nothing Then
        _tempButtons.Clear()
        _tempButtons = Nothing
      End If

      If Not _tbLocal Is Nothing Then
        RemoveHandler _tbLocal.ButtonClick, AddressOf ButtonClick
        _tbLocal.Buttons.Clear()
        _tbLocal.Dispose()
        _tbLocal = Nothing
      End If

      If Not _toolBarButtons Is Nothing Then
        Dim button As ToolBarButton
        For Each button In _toolBarButtons
          button.Tag = Nothing
          button.Dispose()
        Next
        Array.Clear(_toolBarButtons, 0, _toolBarButtons.Length)
        _toolBarButtons = Nothing
      End If

    End If
  End Sub

  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region
End Class
End Namespace
