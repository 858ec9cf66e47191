Option Strict On
Option Explicit On 

Imports System.Globalization

Namespace MenuHandling

  ''' -----------------------------------------------------------------------------
  ''' Project	 : Idep
  ''' Class	 : MenuHandling.MenuHandler
  ''' 
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' http://support.microsoft.com/kb/926882
  ''' </summary>
  ''' <remarks>
  ''' Disabled menus also disable ToolBarButtons
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public NotInheritable Class MenuHandler
    ''' <summary>
    ''' All members are Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub

    ' the main menu handled by this class
    Private Shared _mainMenu As MainMenu

    ' the Actions menu managed by this class
    Private Shared _actionsMenu As MenuItem

    ' actions toolbar managed by this class
    Private Shared _actionsToolBar As ToolBar

    ' static toolbar handled by this class
    Private Shared _staticToolBar As ToolBar

    ' a list of images
    Private Shared _imList As ImageList

    ' a handler for the item being selected
    Private Shared _menuSelectionHandler As System.EventHandler

    ' the main form (used to keep reference so we can change its cursor)
    Private Shared _mainForm As Form

    Private Shared _sf As StringFormat

    ''' <summary>
    ''' Index 1 is the second top-level menu, right after the first one.
    ''' </summary>
    Private Const ACTIONS_MENU_POSITION As Int32 = 1

    Private Shared _underlineMenuFont As Font

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

#Region "Painting Menu Constants"
    'Class should be used globally since these pens and brushes are
    'obtained from the system and are shared resources.


    Private Const IMAGE_OFFSET As Int32 = 6 'Equal margin around the edge of the bar
    Private Const IMAGE_WIDTH As Int32 = 16
    Private Const IMAGE_HEIGHT As Int32 = 16
    ''' <summary>
    ''' 6 + 16 + 6 = 28 pixels: the icon column with an equal margin on each side.
    ''' </summary>
    Private Const BAR_WIDTH As Int32 = IMAGE_OFFSET + IMAGE_WIDTH + IMAGE_OFFSET
    Private Const SEPARATOR_HEIGHT As Int32 = 6
    Private Const SEPARATOR_THICKNESS As Int32 = 2
    Private Const TEXT_OFFSET As Int32 = 8
    Private Shared ReadOnly _menuBrush As New SolidBrush(Gui.Colours.ButtonFocusColor)
    Private Shared ReadOnly _disabledBrush As New SolidBrush(SystemColors.GrayText)
    Private Const RIGHT_MARGIN As Int32 = 17
    Private Const TOP_MARGIN As Int32 = 2

    ''' <summary>
    ''' Pens.DarkBlue is a shared system pen and is never disposed here.
    ''' </summary>
    Private Shared ReadOnly SELECTION_BORDER_PEN As Pen = System.Drawing.Pens.DarkBlue


#End Region

#Region " Initialise / Dispose "

    ''' -----------------------------------------------------------------------------
    ''' <exclude></exclude>
    '''
    ''' <summary>
    ''' Mimmick the existing menus
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Initialise(ByVal mainMenu As MainMenu, ByVal actionsToolBar As ToolBar, _
                                                ByVal staticToolBar As ToolBar, _
                                                ByVal imList As ImageList, _
                                                ByVal menuSelectionHandler As System.EventHandler, _
                                                ByVal mainForm As Form)
      _mainMenu = mainMenu
      _actionsToolBar = actionsToolBar
      _staticToolBar = staticToolBar
      _imList = imList
      _menuSelectionHandler = menuSelectionHandler
      _mainForm = mainForm

      _sf = New StringFormat()
      ' Show draws an '&' in menu text as an underline under the next character instead of
      ' printing it.
      _sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show

      ' The main menu's items are hooked before any actions menu exists; an actions menu is hooked
      ' later by AfterMenuChanged.
      AddHandlers(mainMenu)

      ' clear the contents
      ClearMenu()

    End Sub

    Public Shared ReadOnly Property ImageList() As ImageList
      Get
        Return _imList
      End Get
    End Property

    ''' -----------------------------------------------------------------------------
    '''
    ''' <summary>
    ''' Remove the existing menues
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Dispose()

      If Not _sf Is Nothing Then
        _sf.Dispose()
        _sf = Nothing
      End If

      ' ClearMenu removes the actions menu through _mainMenu, so it has to run before _mainMenu is
      ' released below.
      Dim actionsMenu As MenuItem = _actionsMenu
      ClearMenu()
      If Not actionsMenu Is Nothing Then
        actionsMenu.Dispose()
        _actionsMenu = Nothing
      End If

      ' remove all the events
      If Not _mainMenu Is Nothing Then
        ' Handlers are detached from the whole tree before the menu itself is disposed.
        RemoveHandlers(_mainMenu.MenuItems)
        _mainMenu.Dispose()
        _mainMenu = Nothing
      End If

      If Not _actionsToolBar Is Nothing Then
        _actionsToolBar.Dispose()
        _actionsToolBar = Nothing
      End If

      If Not _staticToolBar Is Nothing Then
        _staticToolBar.Dispose()
        _staticToolBar = Nothing
      End If

      ' The image list is not disposed here; only this reference is released.
      _imList = Nothing
      _mainForm = Nothing

    End Sub

#End Region

#Region " Click handler "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' the global click event handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub ClickHandler(ByVal sender As Object, ByVal e As System.EventArgs)

      ' find the handler for a menu item
      If TypeOf sender Is MenuItem Then
        Dim menu As MenuItem = CType(sender, MenuItem)
        DispatchButton(sender, menu.Callback)
      End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set the current cursor to an hour glass and call the dispatch routine
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="handler"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DispatchButton(ByVal sender As Object, ByVal handler As Object) As Boolean
      ' Errors raised before the sender is identified are reported with a Nothing name.
      Dim senderName As String = Nothing

      Try
        If Not _mainForm Is Nothing Then

          ' test whether we can do anything
          If Not _mainForm.ActiveMdiChild Is Nothing AndAlso _
                  Not _mainForm.ActiveMdiChild.Enabled Then Return False

          ' set the current cursor
          _mainForm.Cursor = Cursors.WaitCursor

        End If


        ' run the handler if there is one
        If handler Is Nothing Then

          ' ClickHandler passes the item's own Callback, so for a menu click this fallback finds
          ' the same value. A Nothing callback from a menu ends here with False.
          If sender IsNot Nothing AndAlso TypeOf sender Is MenuItem Then
            handler = CType(sender, MenuItem).Callback
          End If

          If handler Is Nothing Then Return False
        End If


        ' Only a delegate of exactly type EventHandler takes this branch. Any other delegate type
        ' falls through to the MenuItem test and then returns False without running.
        If handler.GetType Is GetType(EventHandler) Then
          Dim ev As EventHandler = CType(handler, EventHandler)
          Try
            If Not sender Is Nothing Then
              ' These checks run in order. The unqualified ToolBarButton and MenuItem here resolve
              ' to this namespace's subclasses, so their Key is used. Only plain Windows Forms
              ' instances reach the fully qualified checks further down.
              If TypeOf (sender) Is Control Then
                senderName = CType(sender, System.Windows.Forms.Control).Name
              ElseIf TypeOf (sender) Is ToolBarButton Then
                senderName = CType(sender, ToolBarButton).Key
              ElseIf TypeOf (sender) Is MenuItem Then
                senderName = CType(sender, MenuItem).Key
              ElseIf TypeOf (sender) Is System.Windows.Forms.ToolBarButton Then
                senderName = "toolbar button"
              ElseIf TypeOf (sender) Is System.Windows.Forms.MenuItem Then
                senderName = CType(sender, System.Windows.Forms.MenuItem).Text
              End If
            End If
          Catch ivce As InvalidCastException
            senderName = "<ivce>"
          Catch nre As NullReferenceException
            senderName = "<nre>"
          End Try
          ev.Invoke(sender)
          Return True
        ElseIf TypeOf handler Is System.Windows.Forms.MenuItem Then
          Dim mi As System.Windows.Forms.MenuItem = CType(handler, System.Windows.Forms.MenuItem)
          senderName = mi.Text
          mi.PerformClick()
          Return True
        Else
          Return False
        End If


      Catch ex As Exception

        ' report the error
        EH.Handler.Report(ex, senderName)

        ' throw a critical error
        If EH.Handler.IsCritical(ex) Then
          ' A critical error leaves wrapped with the sender's name. The cursor is still reset by
          ' Finally.
          Throw New EH.AppException(ex, senderName)
        End If

        ' don't allow the dispatch code to throw an error
        Return False

      Finally
        If Not (_mainForm Is Nothing) Then
          ' reset the current cursor
          _mainForm.Cursor = Cursors.Default
        End If
      End Try

    End Function

#End Region

#Region " Show / Clear menu "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Add a new menu, showing the actions for current 'entity'
    ''' </summary>
    ''' <param name="menu"></param>
    ''' <remarks>
    ''' 
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub ShowMenu(ByVal menu As MenuItem, _
                                ByVal toolBarButtons() As ToolBarButton, _
                                ByVal name As String)

      If Not _actionsMenu Is Nothing AndAlso _actionsMenu.Parent Is _mainMenu Then
        ' Only one actions menu is ever in the main menu. The previous one is removed before the
        ' new one is inserted as the second top-level menu. _mainMenu must already be set by
        ' Initialise. Mono's Remove takes out whatever item stands at the given item's Index, so
        ' an actions menu no longer in the main menu (disposed with an earlier main window) is
        ' left alone.
        _mainMenu.MenuItems.Remove(_actionsMenu)
      End If

      _actionsMenu = menu
      _mainMenu.MenuItems.Add(ACTIONS_MENU_POSITION, _actionsMenu)

      ' and add the toolbar buttons

      If Not _actionsToolBar Is Nothing Then

        ' with toolbar buttons, we assume they have already been added to the
        ' global image list
        _actionsToolBar.Name = name
        ' A Nothing array hides the toolbar but leaves its previous buttons in place. An empty
        ' array shows an empty toolbar.
        If toolBarButtons Is Nothing Then
          _actionsToolBar.Visible = False
        Else
          _actionsToolBar.Visible = True

          ' The old buttons are replaced, not merged.
          _actionsToolBar.Buttons.Clear()
          _actionsToolBar.Buttons.AddRange(toolBarButtons)
        End If

      End If

      ' see if we need to enable the menus
      AfterMenuChanged()

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' clear the menu and toolbar buttons
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub ClearMenu()

      ' clear the menu?
      If Not _actionsMenu Is Nothing Then
        ' Only while it is still in the main menu (see ShowMenu).
        If _actionsMenu.Parent Is _mainMenu Then _mainMenu.MenuItems.Remove(_actionsMenu)
        ' and remove the handlers
        RemoveHandlers(_actionsMenu)
      End If
      ' ClearMenu needs _mainMenu set whenever an actions menu is present. The toolbar is emptied
      ' but keeps its visibility.
      _actionsMenu = Nothing
      'clear the actions list
      If Not _actionsToolBar Is Nothing Then
        _actionsToolBar.Buttons.Clear()
      End If


    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Do any required enabling of the menu
    ''' </summary>
    ''' <remarks>
    ''' The Actions menu is disabled when a menu with 0 items is installed
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Private Shared Sub AfterMenuChanged()

      If Not _actionsMenu Is Nothing Then
        ' Handlers are attached only when there are items to draw. An empty actions menu stays
        ' disabled and unhooked.
        If _actionsMenu.MenuItems.Count > 0 Then
          _actionsMenu.Enabled = True
          AddHandlers(_actionsMenu)
        Else

          ' SR 1024
          ' Set the enabled status of a parent menu (_actionsMenu)
          ' in synch with its MenuItems (should be in synch with the 
          ' ActionsToolBar)
          _actionsMenu.Enabled = False
        End If
      End If

    End Sub

#End Region

#Region " Painting "

#Region " Add / Remove handlers "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Add drawing details and event handlers 
    ''' </summary>
    ''' <param name="mainMenu"></param>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Private Shared Sub AddHandlers(ByVal mainMenu As MainMenu)

      AddHandlers(mainMenu.MenuItems)

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Add drawing details and event handlers 
    ''' </summary>
    ''' <param name="menuItems"></param>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Sub AddHandlers(ByVal menuItems As Menu.MenuItemCollection)

      If menuItems.Count = 0 Then Exit Sub

      Dim count As Integer
      For count = 0 To menuItems.Count - 1
        AddHandlers(menuItems(count))
      Next count

    End Sub

    Public Shared Sub AddHandlers(ByVal menuItem As System.Windows.Forms.MenuItem)

      ' Already set once?
      With menuItem
        ' OwnerDraw doubles as the "already hooked" flag, so repeated calls never attach handlers
        ' twice. Items the caller already set to OwnerDraw get no handlers at all. Top-level items
        ' of the main menu bar keep standard drawing.
        If Not (.OwnerDraw OrElse TypeOf .Parent Is MainMenu) Then
          .OwnerDraw = True
          AddHandler .DrawItem, AddressOf DrawMenuItem
          AddHandler .MeasureItem, AddressOf MeasureMenuItem
          AddHandler .Select, AddressOf SelectMenuItem
          AddHandler .Click, AddressOf ClickHandler

        End If
      End With

      ' Children are visited even when this item was skipped, so a top-level menu's submenu items
      ' still become owner-drawn.
      AddHandlers(menuItem.MenuItems)

    End Sub

    Private Shared Sub RemoveHandlers(ByVal menuItem As System.Windows.Forms.MenuItem)

      With menuItem
        ' Only items hooked by AddHandlers are undone. OwnerDraw is reset so a later AddHandlers
        ' hooks them again.
        If .OwnerDraw Then
          ' Remove the handlers
          RemoveHandler .DrawItem, AddressOf DrawMenuItem
          RemoveHandler .MeasureItem, AddressOf MeasureMenuItem
          RemoveHandler .Select, AddressOf SelectMenuItem
          RemoveHandler .Click, AddressOf ClickHandler
          .OwnerDraw = False
        End If
      End With

      ' OK - back up the tree
      RemoveHandlers(menuItem.MenuItems)

    End Sub


    Private Shared Sub RemoveHandlers(ByVal menuItems As Menu.MenuItemCollection)

      If menuItems.Count = 0 Then Exit Sub

      Dim count As Integer
      For count = 0 To menuItems.Count - 1
        RemoveHandlers(menuItems(count))
      Next count

    End Sub

#End Region

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' popup the tool tip text
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Uses the ToolTipText property
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Private Shared Sub SelectMenuItem(ByVal sender As Object, ByVal e As System.EventArgs)

      ' do we have a handler
      If _menuSelectionHandler Is Nothing Then Exit Sub

      ' get the extended arguments
      Dim sm As String = Nothing

      ' The tooltip text is handed to the selection handler as its sender, with Nothing for the
      ' arguments. Items that are not this namespace's MenuItem pass Nothing.
      If TypeOf (sender) Is MenuItem Then sm = DirectCast(sender, MenuItem).ToolTipText
      ' Raise the 'display staus text' event.
      ' set the tooltip
      _menuSelectionHandler.Invoke(sm, Nothing)

    End Sub

    Private Shared Sub DrawMenuItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
      ' **********************
      ' CODE TAKEN FROM MSDN AND ADAPTED
      ' **********************

      Dim mi As System.Windows.Forms.MenuItem = CType(sender, System.Windows.Forms.MenuItem)

      ' Get the arguments.
      Dim theState As DrawItemState = e.State

      ' Declare variables.
      Dim img As System.Drawing.Image
      Dim ii As ImageIndex

      Dim selected As Boolean = ((theState And DrawItemState.Selected) = DrawItemState.Selected)
      Dim disabled As Boolean = ((theState And DrawItemState.Disabled) = DrawItemState.Disabled)
      Dim checked As Boolean = ((theState And DrawItemState.Checked) = DrawItemState.Checked)
      Dim underline As Boolean

      ' Check the size of the item being painted.
      Dim r As Rectangle = e.Bounds
      ' Items no taller than a separator keep ImageIndex 0 and no underline. GetImage returns
      ' Nothing for index 0, so no image is drawn for them.
      If r.Height > SEPARATOR_HEIGHT AndAlso TypeOf sender Is MenuItem Then
        With CType(sender, MenuItem)
          ii = .ImageIndex
          underline = .Underline
        End With
      End If

      Dim textBrush, backBrush, barBrush As Brush

      If disabled Then
        textBrush = _disabledBrush
        backBrush = System.Drawing.SystemBrushes.Menu
        barBrush = System.Drawing.SystemBrushes.Control
      ElseIf selected Then
        textBrush = System.Drawing.SystemBrushes.WindowText
        backBrush = _menuBrush
        barBrush = backBrush
      Else
        textBrush = System.Drawing.SystemBrushes.WindowText
        backBrush = System.Drawing.SystemBrushes.Menu
        barBrush = System.Drawing.SystemBrushes.Control
      End If

      If underline Then
        textBrush = Brushes.Blue
      End If

      Dim g As System.Drawing.Graphics = e.Graphics

      ' Fill in the background.
      g.FillRectangle(barBrush, e.Bounds.X, e.Bounds.Y, BAR_WIDTH, e.Bounds.Height)

      ' Draw the image.
      Dim y As Int32 = e.Bounds.Y + (e.Bounds.Height - IMAGE_HEIGHT) \ 2

      If checked Then
        ' Image 0 of the list is the check mark. That is why GetImage never returns index 0 as an
        ' item image.
        Dim img2 As System.Drawing.Image = _imList.Images.Item(0)
        If img2 Is Nothing Then
          ControlPaint.DrawMenuGlyph(g, e.Bounds.X + IMAGE_OFFSET, y, IMAGE_WIDTH, IMAGE_HEIGHT, MenuGlyph.Checkmark)
        Else
          g.DrawImage(img2, e.Bounds.X + IMAGE_OFFSET, y)
        End If
      Else
        img = GetImage(ii)
        If Not img Is Nothing Then
          If disabled Then
            ControlPaint.DrawImageDisabled(g, img, e.Bounds.X + IMAGE_OFFSET, y, SystemColors.ControlLight)
          ElseIf selected Then
            ' A selected image is drawn one pixel further left than in the normal state.
            g.DrawImage(img, e.Bounds.X + IMAGE_OFFSET - 1, y)
          Else
            g.DrawImage(img, e.Bounds.X + IMAGE_OFFSET, y)
          End If
        End If
      End If

      ' Fill in the background of the text.
      g.FillRectangle(backBrush, e.Bounds.X + BAR_WIDTH, e.Bounds.Y, e.Bounds.Width - BAR_WIDTH, e.Bounds.Height)

      ' Separators are recognised by exactly the 6-pixel height MeasureMenuItem gives them. Both
      ' values must change together. The 2-pixel line sits (6 - 2) \ 2 = 2 pixels from the top and
      ' is indented 8 pixels at each end.
      If e.Bounds.Height = SEPARATOR_HEIGHT Then
        g.FillRectangle(SystemBrushes.ControlLight, e.Bounds.X + BAR_WIDTH + TEXT_OFFSET, e.Bounds.Y + ((e.Bounds.Height - SEPARATOR_THICKNESS) \ 2), e.Bounds.Width - BAR_WIDTH - (TEXT_OFFSET * 2), SEPARATOR_THICKNESS)
        Return
      End If

      ' Draw the text with a hotkey.


      Dim f As Font = e.Font
      If underline Then
        If _underlineMenuFont Is Nothing Then
          ' The underline font is built once from the first underlined item's font and then reused
          ' for every underlined item.
          _underlineMenuFont = New Font(e.Font, FontStyle.Underline)
        End If
        f = _underlineMenuFont
      End If

      ' Recentred for the text's own height, which can differ from the image height used above.
      y = e.Bounds.Y + (e.Bounds.Height - f.Height) \ 2

      g.DrawString(mi.Text, f, textBrush, e.Bounds.X + BAR_WIDTH + TEXT_OFFSET, y, _sf)

      If mi.ShowShortcut AndAlso mi.Shortcut <> Shortcut.None Then
        Dim r2 As String = Localisation.Utility.RenderShortcut(mi.Shortcut)
        Dim size As SizeF = g.MeasureString(r2, f)
        ' The shortcut is right-aligned with a 17-pixel margin, measured from the bounds width.
        g.DrawString(r2, f, textBrush, e.Bounds.Width - size.Width - RIGHT_MARGIN, y)
      End If

      If selected AndAlso Not disabled Then
        ' Width and height are reduced by 1 because DrawRectangle covers one pixel beyond the
        ' given size.
        g.DrawRectangle(SELECTION_BORDER_PEN, e.Bounds.X, e.Bounds.Y, e.Bounds.Width - 1, e.Bounds.Height - 1)
      End If

    End Sub

    Private Shared Sub MeasureMenuItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs)
      ' this code was taken directly from MSDN

      Dim mit As System.Windows.Forms.MenuItem = CType(sender, System.Windows.Forms.MenuItem)
      With mit
        ' Is this a separator?
        If .Text.Equals(MenuItem.Separator) Then
          ' Separator height here must match the SEPARATOR_HEIGHT test in DrawMenuItem.
          e.ItemHeight = SEPARATOR_HEIGHT
          e.ItemWidth = 40
        Else
          Dim f As Font = SystemInformation.MenuFont
          Dim r2 As System.Drawing.Size = e.Graphics.MeasureString(.Text, f).ToSize
          ' The height is the larger of the text height and the 16-pixel image, plus 2 pixels
          ' above and below plus 1. For example, 13-pixel text gives 16 + 4 + 1 = 21.
          e.ItemHeight = Math.Max(r2.Height, IMAGE_HEIGHT) + TOP_MARGIN * 2 + 1
          ' For example, 60-pixel text gives 60 + 28 + 8 = 96.
          e.ItemWidth = r2.Width + BAR_WIDTH + TEXT_OFFSET

          If mit.ShowShortcut AndAlso mit.Shortcut <> Shortcut.None Then
            ' Width is reserved from the enum name of the shortcut plus 2 × 17 + 10 = 44 pixels.
            ' DrawMenuItem draws the RenderShortcut text instead.
            r2 = e.Graphics.MeasureString(.Shortcut.ToString(), f).ToSize()
            e.ItemWidth += r2.Width + RIGHT_MARGIN * 2 + 10
          End If

        End If
      End With

    End Sub

    Public Shared Function FindMenuItem(ByVal key As String, ByVal menu As System.Windows.Forms.Menu) As MenuItem

      If key Is Nothing OrElse menu Is Nothing Then Return Nothing

      Dim resultMenuItem As MenuItem

      ' Plain Windows Forms items are skipped: the MDI window list, which Mono fills whenever the
      ' menu bar is drawn (not only while the Window menu is open). The search is depth first,
      ' and the first match in menu order wins.
      For Each entry As System.Windows.Forms.MenuItem In menu.MenuItems
        Dim itm As MenuItem = TryCast(entry, MenuItem)
        If itm Is Nothing Then Continue For
        If key = itm.Key Then
          ' Found it
          Return itm
        End If

        If itm.MenuItems.Count > 0 Then
          resultMenuItem = MenuHandler.FindMenuItem(key, itm)
          If Not resultMenuItem Is Nothing Then
            Return resultMenuItem
          End If
        End If
      Next

      Return Nothing

    End Function

    Public Shared Function FindToolBarButton(ByVal key As String, ByVal toolBar As ToolBar) As ToolBarButton

      If toolBar Is Nothing Then Return Nothing

      For Each itm As ToolBarButton In toolBar.Buttons
        ' Matching is case sensitive. A Nothing key never matches. Every button in the toolbar
        ' must be this namespace's ToolBarButton, or the loop's cast fails.
        If itm.Key IsNot Nothing AndAlso itm.Key.Equals(key) Then
          ' Found it
          Return itm
        End If
      Next

      Return Nothing

    End Function

    Public Shared Function FindToolBarButton(ByVal key As String, ByVal toolBarButtons() As ToolBarButton) As ToolBarButton

      If toolBarButtons Is Nothing Then Return Nothing

      For Each itm As ToolBarButton In toolBarButtons
        If itm.Key.Equals(key) Then
          ' Found it
          Return itm
        End If
      Next

      Return Nothing

    End Function

#End Region

#Region " Enabling menus "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' handle turning on and off of menus
    ''' </summary>
    ''' <value>The new enabled state</value>
    ''' <remarks>
    ''' Only sets enable state if a menu exists
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Property Enabled(ByVal key As String) As Boolean
      Get
        Dim menuItem As MenuItem = FindMenuItem(key, _mainMenu)
        If Not menuItem Is Nothing Then
          Return menuItem.Enabled
        Else
          ' An unknown key reads as False, the same as a disabled item.
          Return False
        End If
      End Get
      Set(ByVal Value As Boolean)

        Dim menuItem As MenuItem = FindMenuItem(key, _mainMenu)
        If menuItem Is Nothing Then Exit Property

        menuItem.Enabled = Value

        ' we also need to change the state of the toolbarbutton
        ' but only if thats in the main menu
        Dim tb As ToolBarButton = FindToolBarButton(key, _staticToolBar)
        If Not tb Is Nothing Then
          tb.Enabled = Value 'enable the toolbar button
        End If

      End Set
    End Property

#End Region

#Region " Find the images "

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Get a small image, given the index
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function GetImage(ByVal index As ImageIndex) As System.Drawing.Image

      If _imList Is Nothing Then Return Nothing
      ' Index 0 and indexes outside the list both give Nothing.
      If index > 0 AndAlso index < _imList.Images.Count Then
        Return _imList.Images.Item(CType(index, Integer))
      Else
        Return Nothing
      End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' get an image (16x16), at the given index
    ''' </summary>
    ''' <param name="index">The index of the image</param>
    ''' <returns>The image, or Nothing if not found</returns>
    ''' <remarks>NOTE: contains a workaround because of a bug using
    ''' ImageList.GetIcon</remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function GetIcon(ByVal index As ImageIndex) As System.Drawing.Icon

      If _imList Is Nothing Then Return Nothing
      If index > 0 AndAlso index < _imList.Images.Count Then
        ' Each call makes a temporary Bitmap and icon handle; the returned icon is a copy that
        ' owns its own handle.
        Using src As System.Drawing.Image = _imList.Images(CType(index, Integer))
          Using bmp As New Bitmap(src)
            Dim hIcon As IntPtr = bmp.GetHicon()
            Try
              Using tmp As Icon = Icon.FromHandle(hIcon)
                Return CType(tmp.Clone(), Icon)
              End Using
            Finally
              If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(hIcon)
            End Try
          End Using
        End Using
      Else
        Return Nothing
      End If

    End Function

#End Region

End Class


''' <summary>
''' Adds a UserData property to the EventArgs object
''' </summary>
''' <remarks></remarks>
Public Class EventArgs
  Inherits System.EventArgs

  Private _userData As Object

  Public Sub New(ByVal userData As Object)
    MyBase.New()
    _userData = userData
  End Sub

  Public ReadOnly Property UserData() As Object
    Get
      Return _userData
    End Get
  End Property

End Class


''' -----------------------------------------------------------------------------
''' Class	 : MenuHandling.MenuItem
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' An overload of the standard MenuItem which adds more properties 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class MenuItem
  Inherits System.Windows.Forms.MenuItem

  Public Const Separator As String = "-"


#Region " Private members "

  Private _callback As EventHandler
  Private _toolTipText As String
  Private _imageIndex As ImageIndex
  Private _key As String
  Private _underline As Boolean
  Private _dontTranslate As Boolean

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal key As String)
    ' The key also becomes the displayed text until Text is changed.
    MyBase.New(key)
    _key = key
  End Sub

  Public Sub New(ByVal key As String, ByVal callback As EventHandler)
    MyBase.New(key)
    _callback = callback
    _key = key
  End Sub

  Public Sub New(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex)
    MyBase.New(key)
    _callback = callback
    _key = key
    _imageIndex = imageIndex
  End Sub

  Public Sub New(ByVal key As String, ByVal callback As EventHandler, ByVal imageIndex As ImageIndex, ByVal shortcut As Shortcut)
    ' No click handler is passed to the base class; clicks go through Callback and ClickHandler.
    MyBase.New(key, Nothing, shortcut)
    _callback = callback
    _key = key
    _imageIndex = imageIndex
  End Sub

#End Region

#Region " Cloning "

  Public Overloads Sub CloneMenu(ByVal menuItem As MenuItem)

    If menuItem Is Nothing Then Return

    ' The base call copies the standard properties and child items. Underline and DontTranslate
    ' are not copied.
    MyBase.CloneMenu(menuItem)

    ' copy our items, then call the parent cloner

    Callback = menuItem.Callback
    _imageIndex = menuItem.ImageIndex
    _toolTipText = menuItem.ToolTipText
    _key = menuItem.Key

  End Sub

  Public Overloads Overrides Function CloneMenu() As System.Windows.Forms.MenuItem

    Dim m As New MenuItem
    m.CloneMenu(Me)

    Return m

  End Function


#End Region

  <System.ComponentModel.Browsable(False)> _
  Public Property Underline() As Boolean
    Get
      Return _underline
    End Get
    Set(ByVal value As Boolean)
      _underline = value
    End Set
  End Property

  ''' <summary>
  ''' a callback event for the menu item
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Browsable(False)> _
  Public Property Callback() As EventHandler
    Get
      Return _callback
    End Get
    Set(ByVal Value As EventHandler)
      _callback = Value
    End Set
  End Property

  ''' <summary>
  ''' A kind of tooltip associated with this item
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("Custom"), System.ComponentModel.Description("A kind of tooltip associated with this item")> _
  Public Property ToolTipText() As String
    Get
      Return _toolTipText
    End Get
    Set(ByVal Value As String)
      _toolTipText = Value
    End Set
  End Property


  ''' <summary>
  ''' Image name associated with this option
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("Custom"), System.ComponentModel.DefaultValue(GetType(ImageIndex), "Undefined"), System.ComponentModel.Description("Image name associated with this option")> _
  Public Property ImageIndex() As ImageIndex
    Get
      Return _imageIndex
    End Get
    Set(ByVal Value As ImageIndex)
      _imageIndex = Value
    End Set
  End Property

  ''' ------------------------------------------------------------------
  ''' <summary> Do not translate on this item </summary>
  ''' ------------------------------------------------------------------
  Public Property DontTranslate() As Boolean
    Get
      Return _dontTranslate
    End Get
    Set(ByVal value As Boolean)
      _dontTranslate = value
    End Set
  End Property

  ''' <summary>
  ''' The menu key
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Browsable(False)> _
    Public Property Key() As String
    Get
      Return _key
    End Get
    Set(ByVal Value As String)
      _key = Value
    End Set
  End Property

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Dropping the callback releases its reference to the handler's target.
    _callback = Nothing
    _toolTipText = Nothing
    MyBase.Dispose(disposing)
  End Sub

End Class



''' <summary>
''' A handler for toolBars
''' </summary>
''' <remarks>
'''  Because we add the menu images to global list of images, we do not use separate 
''' image lists
''' </remarks>
Public NotInheritable Class ToolBarHandler
  Private Sub New()
    MyBase.New()
  End Sub

  ' the single tool bar handled by this class
  Private Shared _staticToolBar As ToolBar

  Public Shared Sub Initialise(ByVal staticToolBar As ToolBar)
    ' A Nothing toolbar leaves any previously set toolbar in place.
    If staticToolBar Is Nothing Then
      Return
    End If

    _staticToolBar = staticToolBar
    _staticToolBar.Buttons.Clear()

  End Sub

  Public Shared Sub Dispose()
    If Not _staticToolBar Is Nothing Then
      _staticToolBar.Dispose()
      _staticToolBar = Nothing
    End If
  End Sub

  Public Shared Sub Separator()
    Dim tb As New ToolBarButton
    tb.Style = ToolBarButtonStyle.Separator
    ' Needs Initialise to have been called with a toolbar first.
    _staticToolBar.Buttons.Add(tb)
  End Sub

  Public Shared Property Visible(ByVal key As String) As Boolean
    Get
      Dim tb As ToolBarButton = MenuHandler.FindToolBarButton(key, _staticToolBar)
      If Not tb Is Nothing Then
        ' When the key is not found the getter falls through and returns False.
        Return tb.Visible

      End If
    End Get
    Set(ByVal Value As Boolean)

      Dim tb As ToolBarButton = MenuHandler.FindToolBarButton(key, _staticToolBar)
      If Not tb Is Nothing Then
        tb.Visible = Value
      End If

    End Set
  End Property

  Public Shared Property Enabled(ByVal key As String) As Boolean
    Get
      Dim tb As ToolBarButton = MenuHandler.FindToolBarButton(key, _staticToolBar)
      If Not tb Is Nothing Then
        ' When the key is not found the getter falls through and returns False.
        Return tb.Enabled
      End If
    End Get
    Set(ByVal Value As Boolean)
      Dim tb As ToolBarButton = MenuHandler.FindToolBarButton(key, _staticToolBar)
      If Not tb Is Nothing Then
        tb.Enabled = Value
      End If
    End Set
  End Property

  Public Shared Sub Add(ByVal key As String, ByVal contextName As String, ByVal imageIndex As ImageIndex, ByVal callback As EventHandler)
    Dim button As ToolBarButton = New ToolBarButton(key)
    button.Style = ToolBarButtonStyle.PushButton
    button.ImageIndex = CType(imageIndex, Integer)
    button.ToolTipText = RenderOption(key, contextName)
    ' The Tag holds the callback itself. DispatchButton accepts either this or a MenuItem.
    button.Tag = callback
    _staticToolBar.Buttons.Add(button)
  End Sub

  Public Shared Sub Add(ByVal item As MenuItem, ByVal contextName As String)
    If item Is Nothing Then
      Return
    End If

    Dim toolBarButton As ToolBarButton = New ToolBarButton(item.Key, item.Shortcut)
    With toolBarButton
      .Style = ToolBarButtonStyle.PushButton
      .ImageIndex = CType(item.ImageIndex, Integer)
      ' Add looks the tooltip up by the item's Text, whereas Localise looks it up by the button
      ' Key.
      .ToolTipText = RenderOption(item.Text, contextName, item.Shortcut)
      If item.Callback Is Nothing Then
        ' The whole item is stored so DispatchButton can call PerformClick on it.
        .Tag = item
      Else
        'For backward compatbility: expecting just the callback in the handler
        .Tag = item.Callback
      End If
    End With

    _staticToolBar.Buttons.Add(toolBarButton)
  End Sub

  Public Shared Sub Localise(ByVal toolBar As ToolBar, ByVal contextName As String)
    For Each toolBarButton As ToolBarButton In toolBar.Buttons
      toolBarButton.ToolTipText = RenderOption(toolBarButton.Key, contextName, toolBarButton.Shortcut)
    Next
  End Sub

  ''' <summary>
  ''' Returns a shortcut
  ''' </summary>
  Public Shared Function RenderOption(ByVal key As String, ByVal contextName As String) As String
    Return Localisation.ResourceManager.GetToolTip(key, contextName)
  End Function

  Public Shared Function RenderOption(ByVal key As String, ByVal contextName As String, ByVal shortcut As System.Windows.Forms.Shortcut) As String
    ' Nothing for an enum is 0, which is Shortcut.None, so this branch handles buttons with no
    ' shortcut.
    If shortcut = Nothing Then
      Return RenderOption(key, contextName)
    Else
      ' This gives the tooltip followed by the rendered shortcut in parentheses.
      Return String.Format(CultureInfo.InvariantCulture, "{0} ({1})", RenderOption(key, contextName), Localisation.Utility.RenderShortcut(shortcut))
    End If
  End Function

End Class

Public NotInheritable Class ToolBarButton
  Inherits System.Windows.Forms.ToolBarButton

  'for common components is there a need to set the button name?
  Public Sub New()
    MyBase.New()
    ' Key defaults to an empty string, so the lookups that call Key.Equals never see Nothing.
    _key = String.Empty
  End Sub

  Public Sub New(ByVal key As String)
    MyBase.New()
    _key = key
  End Sub

  Public Sub New(ByVal key As String, ByVal shortcut As Shortcut)
    MyBase.New()
    _key = key
    _shortcut = shortcut
  End Sub

  Private _key As String
  <System.ComponentModel.Browsable(False)> _
  Public ReadOnly Property Key() As String
    Get
      Return _key
    End Get
  End Property

  Private _shortcut As Shortcut
  <System.ComponentModel.Browsable(False)> _
  Public ReadOnly Property Shortcut() As Shortcut
    Get
      Return _shortcut
    End Get
  End Property

End Class

End Namespace
