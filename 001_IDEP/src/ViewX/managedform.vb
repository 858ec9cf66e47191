' Base window for the application's forms: it pairs a form with an ActorBase, joins it to an MDI
' parent, and supplies a frame of top group, content panel, OK/Cancel/Help buttons and a message
' area. The two-argument constructor first attaches the parent and then the actor, which wires the
' menu builder, the optional toolbar and the actor's view. On load, SetupForm localises the
' controls and builds the title and button captions from the actor's mode, and then the actor is
' told it is initialising. Activation, closing and help requests are routed to the actor, the menu
' builder and help support, and a form closes only after its registered child forms have closed.
' EnterAsTab and LocalToolBar are shared by all instances.
Option Explicit On

Imports HelpSupport
Imports Gui
Imports Localisation
Imports ActorX
Imports LORBENO.Interface
Imports System.ComponentModel
Imports Configuration

Namespace ViewX
	Public Class ManagedForm

		''' <summary>
		''' Called from a child's OnClosed; shrinking this list is what lets the loop in OnClosing
		''' move on to the next child.
		''' </summary>
		Private Sub UnregisterChildForm(ByVal childForm As ManagedForm)
			If Not (_childForms Is Nothing) Then
				_childForms.Remove(childForm)
			End If
		End Sub

		''' <summary>
		''' Called from a child's AssignParentView; the list is created on first use, and duplicates
		''' are not checked.
		''' </summary>
		Private Sub RegisterChildForm(ByVal childForm As ManagedForm)
			If (_childForms Is Nothing) Then
				_childForms = New ArrayList(4)
			End If
			_childForms.Add(childForm)
		End Sub

		Public Sub New()
			MyBase.New()

			'This call is required by the Windows Form Designer.
			InitializeComponent()
			' KeyPreview lets the form's OnKeyDown and OnKeyPress see keys before the focused
			' control does, which F1 help and Enter-as-Tab rely on.
			Me.KeyPreview = True

			Me.lblMessage.Top = 1
			Me.lblMessage.Left = VerticalMargin(Me.GroupButtons)
			' The warning icon shares the label's place because the Message property shows only
			' one of the two at a time.
			Me.errorIndicator.Location = Me.lblMessage.Location
		End Sub

		Public Sub New(ByVal actor As ActorBase, ByVal viewForm As System.Windows.Forms.Form)
			Me.New()

			' The parent must be attached before the actor: MakeMdiChild sets MdiParent, and
			' AssignActor creates the menu builder and toolbar only when IsMdiChild is already
			' true.
			AssignParentView(viewForm)
			AssignActor(actor)
		End Sub

#Region "Threading code"

		''' <summary>
		''' Plain counter with no lower bound; Users returns its current value.
		''' </summary>
		Public Overridable Sub IncrementUsers()
			_users += 1
		End Sub

		Public Overridable Sub DecrementUsers()
			_users -= 1
		End Sub

		Public ReadOnly Property Users() As Integer
			Get
				Return _users
			End Get
		End Property

#End Region

		''' <summary>
		''' A parent that is an MDI container becomes this form's MdiParent, and a parent that is
		''' itself an MDI child makes this form its sibling under the same container; any other
		''' parent, or none, leaves the form top-level.
		''' </summary>
		Private Sub MakeMdiChild(ByVal theParentForm As Form)
			If Not (theParentForm Is Nothing) Then
				If (theParentForm.IsMdiContainer) Then
					Me.MdiParent = theParentForm
				Else
					If theParentForm.IsMdiChild Then
						Me.MdiParent = theParentForm.MdiParent
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Takes effect only once, so later calls are ignored. The actor's name becomes the context
		''' name used for localisation, help and menus, and the id falls back to that name when the
		''' actor has none. InternalInitialise comes last so that the actor finds View, menu builder
		''' and toolbar already in place.
		''' </summary>
		Private Sub AssignActor(ByVal Value As ActorBase)
			If (_actor Is Nothing) Then
				_actor = Value

				If Not (_actor Is Nothing) Then
					_actor.View = Me
					AssignContextName(_actor.Name)

					_id = _actor.Id
					If (_id Is Nothing) Then
						_id = _contextName
					End If
					Me.Tag = _actor.Kind()
				End If

				' we are neither a modal dialog nor an externally owned dialog
				If Me.IsMdiChild Then
					_menuBuilder = New MenuHandling.MenuBuilder(Me, _contextName)

					' A toolbar named after the context and docked at the top is added only when
					' LocalToolBar was set before this form was built; SetSize then counts its 28
					' pixels.
					If (LocalToolBar) Then
						_tbContext = New ToolBar

						_tbContext.Appearance = ToolBarAppearance.Flat
						_tbContext.DropDownArrows = True
						_tbContext.Name = _contextName
						_tbContext.ShowToolTips = True
						_tbContext.TabIndex = 0
						_tbContext.TabStop = False
						_tbContext.Dock = DockStyle.Top
						_tbContext.Height = TOOLBAR_HEIGHT

						Me.Controls.Add(_tbContext)
					End If
				End If

				If Not (_actor Is Nothing) Then
					_actor.InternalInitialise()
				End If
			End If
		End Sub

		''' <summary>
		''' Takes effect only once. A ManagedForm parent records this form as its child, so closing
		''' the parent first closes this form.
		''' </summary>
		Private Sub AssignParentView(ByVal parentView As Form)
			If (Me._parentForm Is Nothing) Then
				_parentForm = TryCast(parentView, ManagedForm)
				If Not (_parentForm Is Nothing) Then
					_parentForm.RegisterChildForm(Me)
				End If

				MakeMdiChild(parentView)
			End If
		End Sub

		<Browsable(False)> _
		Protected Sub AssignContextName(ByVal name As String)
			_contextName = name
		End Sub

		''' <summary>
		''' Setting the width keeps the current client height.
		''' </summary>
		Protected Property ClientWidth() As Int32
			Get
				Return Me.ClientSize.Width
			End Get
			Set(ByVal Value As Int32)
				Me.ClientSize = New Size(Value, Me.ClientSize.Height)
			End Set
		End Property

		''' <summary>
		''' Width and height describe the content only, and the frame parts are added on top.
		''' Example: content of 300 by 200, a visible top group 40 high, the button group at its
		''' default 52 and a local toolbar give a client size of 300 by 320 (200 + 40 + 52 + 28).
		''' </summary>
		Protected Sub SetSize(ByVal width As Int32, ByVal height As Int32)
			If Me.GroupTop.Visible Then
				height += Me.GroupTop.Height
			End If

			height += Me.GroupButtons.Height

			If Not (_tbContext Is Nothing) Then
				height += TOOLBAR_HEIGHT
			End If

			Me.ClientSize = New Size(width, height)
		End Sub

		''' <summary>
		''' Takes the content size either from the layout manager's arrangement of PanelContents or
		''' from the furthest right and bottom edges of its controls, then sizes the form through
		''' SetSize.
		''' </summary>
		Protected Overloads Sub ShrinkToFit(ByVal allowResize As Boolean, ByVal layoutPanel As Boolean)
			Dim nLeft As Int32
			Dim nTop As Int32

			Me.SuspendLayout()
			If (layoutPanel) Then
				LayoutManager.LayoutContainer(Me.PanelContents)
				nLeft = PanelContents.Width + LayoutManager.HorizontalSpacing
				nTop = PanelContents.Height
			End If

			If Not layoutPanel Then
				' Example: controls whose furthest right edge is 200 and furthest bottom edge is
				' 150 give nLeft = 200 + HorizontalSpacing and nTop = 158 once 8 pixels of bottom
				' room are added.
				For Each ctl As Control In Me.PanelContents.Controls
					Dim ctlRight As Int32 = ctl.Left + ctl.Width
					Dim ctlBottom As Int32 = ctl.Top + ctl.Height

					If (ctlRight > nLeft) Then
						nLeft = ctlRight
					End If
					If (ctlBottom > nTop) Then
						nTop = ctlBottom
					End If
				Next
				nLeft += LayoutManager.HorizontalSpacing
				nTop += 8
			End If

			' A single group box overrides either result: it is moved to the panel's corner, and
			' the size becomes its own plus the form's dock padding.
			If (Me.PanelContents.Controls.Count = 1) AndAlso (TypeOf PanelContents.Controls.Item(0) Is GroupBox) Then
				With PanelContents.Controls.Item(0)
					.Left = 0
					.Top = 0
					nLeft = .Width + Me.DockPadding.Left + Me.DockPadding.Right
					nTop = .Height + Me.DockPadding.Top + Me.DockPadding.Bottom
				End With
			End If

			SetSize(nLeft, nTop)

			' When resizing is not allowed, the border is fixed to a single line; the width is
			' then kept at least MinimumSize.Width.
			If Not allowResize Then
				If (Me.FormBorderStyle <> Windows.Forms.FormBorderStyle.FixedSingle) Then
					Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
				End If
			End If

			If (Me.Width < Me.MinimumSize.Width) Then
				Me.Width = Me.MinimumSize.Width
			End If
			Me.ResumeLayout()
		End Sub

		''' <summary>
		''' The default path arranges PanelContents through the layout manager.
		''' </summary>
		Protected Overloads Sub ShrinkToFit(ByVal allowResize As Boolean)
			ShrinkToFit(allowResize, True)
		End Sub

		Protected Sub SetToolTip(ByVal control As Control, ByVal toolTipText As String)
			Localisation.Helper.SetToolTip(Me._toolTip, control, toolTipText)
		End Sub

		''' <summary>
		''' If no icon is found for the index, the current icon stays.
		''' </summary>
		Protected Sub SetIcon(ByVal index As MenuHandling.ImageIndex)
			Dim formIcon As Icon = MenuHandling.MenuHandler.GetIcon(index)

			If Not (formIcon Is Nothing) Then
				Me.Icon = formIcon
			End If
		End Sub

		''' <summary>
		''' Only ListGrid controls placed directly in PanelContents get the image, and grids nested
		''' in other containers do not. Nothing happens without a context name or an image.
		''' </summary>
		Protected Sub SetImage()
			If Not (_contextName Is Nothing) Then
				Dim bmp As Image = IDEP.Deployment.Image(_contextName)
				If Not (bmp Is Nothing) Then
					For Each ctl As Control In Me.PanelContents.Controls
						Dim listGrid As Grid.ListGrid = TryCast(ctl, Grid.ListGrid)
						If Not (listGrid Is Nothing) Then
							listGrid.BackgroundImage = bmp
						End If
					Next
				End If
			End If
		End Sub

#Region " Public/Protected Properties "

		<Browsable(False)> _
		Public ReadOnly Property ContextName() As String
			Get
				Return _contextName
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property Actor() As ActorBase
			Get
				Return _actor
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property MenuBuilder() As MenuHandling.MenuBuilder
			Get
				Return _menuBuilder
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property DefaultText() As String
			Get
				Return _defaultText
			End Get
		End Property

		<Browsable(False)> _
		Public ReadOnly Property OkButton() As Button
			Get
				Return Me.btnOk
			End Get
		End Property

		''' <summary>
		''' Returns the left edge of the first visible button, checked in the order OK, Cancel,
		''' Help. Given the right-to-left chain in LayoutControls, that is the leftmost button, so
		''' callers get the free width to the left of the buttons. With no button visible, the whole
		''' group width is returned.
		''' </summary>
		Protected ReadOnly Property ButtonAreaSpace() As Int32
			Get
				If Me.btnOk.Visible Then
					Return Me.btnOk.Left
				End If

				If Me.btnCancel.Visible Then
					Return Me.btnCancel.Left
				End If

				If Me.btnHelp.Visible Then
					Return Me.btnHelp.Left
				End If

				Return Me.GroupButtons.Width
			End Get
		End Property

		''' <summary>
		''' When True, Enter moves the focus like Tab, and OnLoad drops the AcceptButton.
		''' </summary>
		<Browsable(False)> _
		Public Shared Property EnterAsTab() As Boolean
			Get
				Return ManagedForm._enterAsTab
			End Get
			Set(ByVal Value As Boolean)
				ManagedForm._enterAsTab = Value
			End Set
		End Property

		<Browsable(False)> _
		Public Shared Property LocalToolBar() As Boolean
			Get
				Return ManagedForm._localToolBar
			End Get
			Set(ByVal Value As Boolean)
				ManagedForm._localToolBar = Value
			End Set
		End Property

		''' <summary>
		''' With an actor, the actor's mode decides and the setter does nothing; without one, the
		''' form keeps its own mode, which is Modify unless set.
		''' </summary>
		<Browsable(False)> _
		Protected Property ConsultOnly() As Boolean
			Get
				If Me._actor Is Nothing Then
					Return (Me._mode = ActorX.Mode.Consult)
				Else
					Return (Me._actor.Mode = ActorX.Mode.Consult)
				End If
			End Get
			Set(ByVal Value As Boolean)
				If Me._actor Is Nothing Then
					If Value Then
						Me._mode = ActorX.Mode.Consult
					Else
						Me._mode = ActorX.Mode.Modify
					End If
				End If
			End Set
		End Property

		''' <summary>
		''' Inverse of _cancelClose. OnClosing reads it only when the form has no actor, and both
		''' buttons set it to True before closing.
		''' </summary>
		<Browsable(False)> _
		Protected Property MayClose() As Boolean
			Get
				Return Not _cancelClose
			End Get
			Set(ByVal Value As Boolean)
				_cancelClose = Not Value
			End Set
		End Property

		<Browsable(True), _
		DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
		Public Overrides Property Text() As String
			Get
				Return MyBase.Text
			End Get
			Set(ByVal Value As String)
				' Ampersands are removed, so "&Edit" becomes "Edit"; this keeps mnemonic markers
				' out of the title.
				If (Not Value Is Nothing) Then
					MyBase.Text = Value.Replace("&", String.Empty)
				Else
					MyBase.Text = Nothing
				End If
				' Mono draws an MDI child's title bar itself and doesn't draw it again for a new text.
				If Me.IsMdiChild AndAlso Me.IsHandleCreated Then GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")?.GetMethod("InvalidateNC", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic)?.Invoke(Nothing, New Object() {Me.Handle})
			End Set
		End Property

		<Browsable(True), Category("Custom"), DefaultValue(False), _
		Description("Use visible message or warning icon (icon = default)")> _
		Public Property UseErrorMessage() As Boolean
			Get
				Return _useErrorMessage
			End Get
			Set(ByVal Value As Boolean)
				_useErrorMessage = Value
			End Set
		End Property

		Protected ReadOnly Property MessageLabel() As Label
			Get
				Return Me.lblMessage
			End Get
		End Property

		<Browsable(True), Category("Custom"), _
		Description("Text shown in message area or warning icon")> _
		Public Property Message() As String
			Get
				' In label mode the text is the label's. In icon mode it lives in the warning
				' icon's tooltip, and the icon is shown only for non-empty text. Either way the
				' other element is hidden.
				If _useErrorMessage Then
					Return Me.lblMessage.Text
				End If
				Return Me._toolTip.GetToolTip(Me.errorIndicator)
			End Get
			Set(ByVal Value As String)
				If _useErrorMessage Then
					Me.lblMessage.Text = Value
					Me.lblMessage.Visible = True
					errorIndicator.Visible = False
				Else
					SetToolTip(errorIndicator, Value)
					If Value Is Nothing OrElse Value = String.Empty Then
						errorIndicator.Visible = False
					Else
						errorIndicator.Visible = True
					End If
					Me.lblMessage.Visible = False
				End If
			End Set
		End Property

		<Browsable(False)> _
		Public Property RestoreMode() As RestoreKind
			Get
				Return _restoreMode
			End Get
			Set(ByVal Value As RestoreKind)
				' Location and SizeAndLocation switch the start position to Manual, so a location
				' set while restoring is not replaced by the default placement.
				If (Value = RestoreKind.Location) OrElse (Value = RestoreKind.SizeAndLocation) Then
					Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
				End If
				_restoreMode = Value
			End Set
		End Property

#End Region

		''' <summary>
		''' Without a menu builder, the form gets a new empty context menu on each activation; with
		''' one, the builder shows its menus together with the local toolbar, which may be Nothing.
		''' The actor then receives Activating.
		''' </summary>
		Private Sub ActivateActor()
			If _menuBuilder Is Nothing Then
				Me.ContextMenu = New ContextMenu
			Else
				_menuBuilder.ShowMenu(_tbContext)
			End If

			If Not (_actor Is Nothing) Then
				_actor.InternalUpdate(UpdateState.Activating)
			End If
		End Sub

		''' <summary>
		''' The MDI parent must implement ISupportsForceFocus, otherwise the DirectCast throws.
		''' </summary>
		Public Overloads Sub Show()
			MyBase.Show()
			If (Me.MdiParent IsNot Nothing) Then
				DirectCast(Me.MdiParent, ISupportsForceFocus).ForceFocus(Me)
			End If
		End Sub

		''' <summary>
		''' Gives the focus back to the control saved by OnDeactivate and then forgets it; errors
		''' are ignored unless the handler marks them critical.
		''' </summary>
		Private Sub RestoreFocus()
			Try
				If _focusControl IsNot Nothing Then
					Me.ActiveControl = _focusControl
					Me.ActiveControl.Focus()
				End If
				_focusControl = Nothing
			Catch ex As Exception
				EH.Handler.Ignore(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
		End Sub

		''' <summary>
		''' Actor and menus are set up before the Activated handlers run, and the focus is restored
		''' after them.
		''' </summary>
		Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
			ActivateActor()
			MyBase.OnActivated(e)
			RestoreFocus()
		End Sub

		Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
			_focusControl = Me.ActiveControl
			MyBase.OnDeactivate(e)
		End Sub

		''' <summary>
		''' Once OnClosed has set _closed, layout requests are no longer passed on.
		''' </summary>
		Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
			If Not _closed Then
				MyBase.OnLayout(levent)
			End If
		End Sub

		Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
			Try
				' The form is hidden and detached from its parent and its menus are cleared. Then
				' either the actor receives Closed or, for a form without an actor but with a
				' restore mode, the form leaves the workspace it joined in SetupForm.
				_closed = True
				Me.Visible = False
				If Not (_parentForm Is Nothing) Then
					_parentForm.UnregisterChildForm(Me)
				End If
				If Not (_menuBuilder Is Nothing) Then
					_menuBuilder.ClearMenu()
				End If
				If Not (_actor Is Nothing) Then
					_actor.InternalUpdate(UpdateState.Closed)
				ElseIf (Me._restoreMode <> RestoreKind.None) AndAlso Not (ActorBase.Workspace Is Nothing) Then
					ActorBase.Workspace.Remove(Me)
				End If
				MyBase.OnClosed(e)

				' After the base close, a different ManagedForm that is now the active MDI child
				' has its menus and actor activated again.
				If Me.IsMdiChild AndAlso (TypeOf Me.MdiParent.ActiveMdiChild Is ManagedForm) Then
					Dim child As ManagedForm = DirectCast(Me.MdiParent.ActiveMdiChild, ManagedForm)

					If child IsNot Me Then
						child.ActivateActor()
					End If
				End If
			Catch ex As Exception
				' On a non-critical error the error is reported and the base close still runs.
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				MyBase.OnClosed(e)
			End Try
		End Sub

		Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
			' Closing is refused while the MDI parent is closing. Otherwise the actor's MayClose
			' decides, or the form's own MayClose when there is no actor.
			If TypeOf Me.MdiParent Is IManagedForm AndAlso CType(Me.MdiParent, IManagedForm).ParentClosing Then
				e.Cancel = True
			End If

			If e.Cancel Then
				MyBase.OnClosing(e)
				Exit Sub
			End If

			If (_actor Is Nothing) Then
				e.Cancel = _cancelClose
			Else
				e.Cancel = Not _actor.MayClose()
			End If

			If Not e.Cancel AndAlso Not (_childForms Is Nothing) Then
				Dim childForm As Form

				' Each child is shown, and restored if minimised, before Close is called. A child
				' that closes unregisters itself in OnClosed, so index 0 moves on to the next
				' child; a child that stays open cancels this close and ends the loop.
				Do While (Not e.Cancel AndAlso (_childForms.Count > 0))
					childForm = CType(_childForms(0), Form)

					With childForm
						.Show()
						If (.WindowState = FormWindowState.Minimized) Then
							.WindowState = FormWindowState.Normal
						End If
						.Close()
					End With
					If Not childForm.IsDisposed OrElse childForm.Created Then
						e.Cancel = True
					End If
				Loop
			End If

			MyBase.OnClosing(e)
		End Sub

		''' <summary>
		''' OnKeyDown sets these for an F1 without Alt, and OnHelpRequested reads them to tell a key
		''' press from a mouse request; both are cleared after each request.
		''' </summary>
		Dim _helpRequested As Boolean
		Dim _F1KeyEventArgs As KeyEventArgs

		Protected Overridable Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)
			HelpSupport.Utility.ShowHelpTopic(Me, topic, bookmark)
		End Sub

		Private Sub ShowSpecificHelpTopic(ByVal topic As String, ByVal bookmark As String)
			ShowHelpTopic(topic, bookmark)
		End Sub

		''' <summary>
		''' Help requested with Control held is swallowed. After F1, Shift or no modifier opens the
		''' form's topic and Control opens the table of contents; Alt+F1 was already handled in
		''' OnKeyDown.
		''' </summary>
		Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
			hevent.Handled = True
			If (Control.ModifierKeys = Keys.Control) Then
				Exit Sub
			End If

			If _helpRequested Then
				If Not _F1KeyEventArgs Is Nothing Then
					If Not _F1KeyEventArgs.Alt Then
						If _F1KeyEventArgs.Shift Then
							ShowHelpTopic(Me.ContextName, Nothing)
						ElseIf _F1KeyEventArgs.Control Then
							HelpSupport.Utility.ShowTableOfContents(Me)
						Else
							ShowHelpTopic(ContextName, Nothing)
						End If
					End If
				End If

			Else
				' For a mouse request, the control tree under the pointer is walked down until
				' there is no deeper child or a DataGrid or UserControl is reached. That control's
				' name becomes the bookmark inside the form's topic.
				Dim ctrlParent As Control
				Dim ctrlCurrent As Control
				Dim pt As Point

				ctrlParent = Nothing
				pt = Me.PointToClient(hevent.MousePos)
				ctrlCurrent = Me.GetChildAtPoint(pt)
				Do While Not ctrlCurrent Is Nothing
					ctrlParent = ctrlCurrent
					If (TypeOf ctrlParent Is DataGrid) OrElse _
					   (TypeOf ctrlParent Is UserControl) Then
						Exit Do
					End If

					pt = ctrlCurrent.PointToClient(hevent.MousePos)
					ctrlCurrent = ctrlCurrent.GetChildAtPoint(pt)
				Loop

				If ctrlParent Is Nothing Then
					ShowHelpTopic(Me.ContextName, Nothing)
				Else
					ShowSpecificHelpTopic(Me.ContextName, GetControlName(ctrlParent))
				End If
			End If

			_F1KeyEventArgs = Nothing
			_helpRequested = False

			MyBase.OnHelpRequested(hevent)
		End Sub

		''' <summary>
		''' Names that start with a lower-case letter lose their first three characters, so
		''' "txtAmount" gives "Amount" while "Amount" stays as it is. An empty name gives Nothing.
		''' </summary>
		Protected Shared Function GetControlName(ByVal theControl As Control) As String
			If theControl Is Nothing Then
				Return Nothing
			End If
			If theControl.Name.Length = 0 Then
				Return Nothing
			End If
			If Char.IsLower(theControl.Name, 0) Then
				Return theControl.Name.Substring(3)
			Else
				Return theControl.Name
			End If
		End Function

		Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
			' Any key clears the pending F1 state, and Alt+F1 opens help for the focused control
			' at once.
			_helpRequested = False
			_F1KeyEventArgs = Nothing
			If (e.KeyData And Keys.KeyCode) = Keys.F1 Then
				If e.Alt Then
					ShowSpecificHelpTopic(ContextName, GetControlName(Me.ActiveControl))
				Else
					_helpRequested = True
					_F1KeyEventArgs = e
				End If
				e.Handled = True
			ElseIf ManagedForm._enterAsTab Then
				' Enter moves to the next control and Shift+Enter to the previous one.
				If e.KeyCode = Keys.Enter Then
					MyBase.ProcessTabKey(Not e.Shift)
					e.Handled = True
				Else
					MyBase.OnKeyDown(e)
				End If
			Else
				MyBase.OnKeyDown(e)
			End If
		End Sub

		' Mono's Close validates every control of the window, .NET's only the one the focus is in,
		' which a click on OK has validated already: Validated handlers would run after the save.
		Public Overrides Function ValidateChildren() As Boolean
			Return True
		End Function

		' Mono's menus take Alt with a key that has the bits of F4 (Alt+F8, Alt+F12) for Alt+F4 and
		' drop it, and leave the main menu in the keyboard mode the Alt press began (letters
		' underlined, the next key taken for a letter: F8 has the code of W, the Window menu): the
		' window's own menu item with that shortcut is clicked here, once an Escape, handed on the
		' way this key would be, has ended that mode.
		Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
			' Only the top-level items of the form's ContextMenu are searched. The first enabled
			' match is clicked, and the key counts as handled.
			If (keyData And Keys.Alt) = Keys.Alt AndAlso Not ContextMenu Is Nothing Then
				For Each item As MenuItem In ContextMenu.MenuItems
					If item.Shortcut = CType(keyData, Shortcut) AndAlso item.Enabled Then
						MyBase.ProcessCmdKey(msg, Keys.Escape)
						item.PerformClick()
						Return True
					End If
				Next
			End If
			Return MyBase.ProcessCmdKey(msg, keyData)
		End Function

		Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
			' Enter itself was handled in OnKeyDown; with EnterAsTab on, its carriage-return
			' character is marked handled here too.
			If ManagedForm._enterAsTab Then
				If e.KeyChar = ControlChars.Cr Then
					e.Handled = True
				Else
					MyBase.OnKeyPress(e)
				End If
			Else
				MyBase.OnKeyPress(e)
			End If
		End Sub

		Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
			' Nothing here runs in the designer. SetupForm localises and titles the form, the
			' buttons are placed, and then the actor, or OnUpdateView, fills the form.
			If Not Me.DesignMode Then
				If ManagedForm._enterAsTab Then
					Me.AcceptButton = Nothing
				End If
				SetupForm()

				LayoutControls()

				If (Me._actor Is Nothing) Then
					InternalUpdateView()
				Else
					Me._actor.InternalUpdate(UpdateState.Initialising)
				End If

				' Each colour channel is scaled by 0.95, so a channel of 240 becomes 228; this
				' gives the top and button groups a slightly darker shade than the control colour.
				Const FACTOR As Single = 1 / 20

				Dim tintColor As Color = Color.FromArgb(SystemColors.Control.A, _
													SystemColors.Control.R * (1 - FACTOR), SystemColors.Control.G * (1 - FACTOR), SystemColors.Control.B * (1 - FACTOR))

				Me.GroupTop.BackColor = tintColor
				Me.GroupButtons.BackColor = tintColor

				MyBase.OnLoad(e)
			End If
		End Sub

		Protected Sub SetupForm()
			' The _defaultText check stops the setup from repeating once a title is set. Without
			' an actor or a context name, the form's Name serves as the context for all resource
			' lookups.
			If (_defaultText Is Nothing) Then
				If (Me._actor Is Nothing) AndAlso (_contextName Is Nothing) Then
					AssignContextName(Me.Name)
				End If

				Me._helpProvider.HelpNamespace = HelpSupport.Utility.HelpFile

				With Me._toolTip
					.Active = True
					.AutomaticDelay = 250
				End With


				Dim localiser As Helper = New Helper(_contextName, Me._toolTip, Me._helpProvider)

				localiser.Debug = ApplicationSettings.Debug
				Localisation.Utility.LocaliseControls(Me, _contextName, AddressOf localiser.SetToolTipAndHelp)

				_defaultText = ResourceManager.GetCaption(_contextName, "Title")

				Dim cnaTitle As String = ResourceManager.GetCaptionWithoutFallback(_contextName, "CnaTitle")

				If (Not _actor Is Nothing) Then
					If TypeOf _actor Is ListActor Then
						Me.btnOk.Visible = False
						Me.btnCancel.Text = ResourceManager.GetCaptionUI("Close", _contextName)
						localiser.SetToolTip(Me.btnCancel, "Close")
						localiser.SetHelp(Me.btnCancel, "Close")
					Else
						Select Case Me._actor.Mode
							Case Mode.Consult
								Me.btnOk.Visible = False
								Me.btnCancel.Text = ResourceManager.GetCaptionUI("Close", _contextName)
								localiser.SetToolTip(Me.btnCancel, "Close")
								localiser.SetHelp(Me.btnCancel, "Close")
							Case Mode.Add
								Me.btnOk.Text = ResourceManager.GetCaptionUI("Add", _contextName)
								localiser.SetToolTip(Me.btnOk, "Add")
								localiser.SetHelp(Me.btnOk, "Add")
							Case Mode.Modify
								Me.btnOk.Text = ResourceManager.GetCaptionUI("Modify", _contextName)
								localiser.SetToolTip(Me.btnOk, "Modify")
								localiser.SetHelp(Me.btnOk, "Modify")
						End Select
					End If

					' When CnaTitle has no translation, the title becomes the mode's caption, a
					' space, the Title caption and two trailing spaces; otherwise CnaTitle
					' replaces it as it is.
					Dim modeName As String = [Enum].GetName(GetType(ActorX.Mode), _actor.Mode)

					If ResourceManager.NoTranslation(cnaTitle) Then
						_defaultText = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}  ", ResourceManager.GetCaption(modeName, _contextName), _defaultText)
					Else
						_defaultText = cnaTitle
					End If

					' A non-empty actor id becomes the form's Name.
					If Not _id Is Nothing AndAlso _id.Length <> 0 Then
						Me.Name = _id
					End If
					Me.SetIcon(_actor.IconImage)
				ElseIf _mode = ActorX.Mode.Consult Then
					Me.btnOk.Visible = False
					Me.btnCancel.Text = ResourceManager.GetCaptionUI("Close", _contextName)
					localiser.SetToolTip(Me.btnCancel, "Close")
					localiser.SetHelp(Me.btnCancel, "Close")
				End If
				localiser = Nothing

				Me.Text = _defaultText

				Me.OnSetupForm()

				' Mirrors OnClosed: a form without an actor but with a restore mode joins the
				' workspace here and leaves it when it closes.
				If (Me._actor Is Nothing) AndAlso (Me._restoreMode <> RestoreKind.None) AndAlso Not (ActorBase.Workspace Is Nothing) Then
					ActorBase.Workspace.Add(Me)
				End If

				' A form that ended up outside MDI has no use for a menu builder, so the builder
				' is disposed.
				If (Not Me.IsMdiChild) AndAlso (Not _menuBuilder Is Nothing) Then
					_menuBuilder.Dispose()
					_menuBuilder = Nothing
				End If
			End If
		End Sub

		Protected Overridable Sub OnSetupForm()

		End Sub

		''' <summary>
		''' True when the button group is taller than its default 52 pixels. Setting True adds one
		''' button height plus 8, so with 23-pixel buttons the group becomes 83 high; either way the
		''' buttons go back to top 20.
		''' </summary>
		Protected Property TwoButtonsRows() As Boolean
			Get
				Return Me.GroupButtons.Height > _defaultGroupButtonsHeight
			End Get
			Set(ByVal value As Boolean)
				If value = False Then
					Me.GroupButtons.Height = _defaultGroupButtonsHeight
				Else
					Me.GroupButtons.Height = _defaultGroupButtonsHeight + Me.btnOk.Height + 8
				End If
				Me.btnOk.Top = _defaultButtonOffset
				Me.btnCancel.Top = _defaultButtonOffset
				Me.btnHelp.Top = _defaultButtonOffset
			End Set
		End Property

		''' <summary>
		''' Chained right to left: Help at the group's right edge, Cancel to the left of Help, and
		''' OK to the left of Cancel.
		''' </summary>
		Private Sub LayoutControls()
			Position(Me.btnHelp, Me.GroupButtons, AttachPosition.Right)
			Position(Me.btnCancel, Me.btnHelp, AttachPosition.Left)
			Position(Me.btnOk, Me.btnCancel, AttachPosition.Left)
		End Sub

		Protected Overridable Sub OnOkClick()
			' A failed save keeps the form open, and without an actor OK simply closes it.
			If (_actor Is Nothing) OrElse _actor.Save() Then
				Me.Close()
			End If
		End Sub

		Protected Overridable Sub OnCancelClick()
			Me.Close()
		End Sub

		Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
			Me.MayClose = True
			OnCancelClick()
		End Sub

		Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
			Me.MayClose = True
			OnOkClick()
		End Sub

		Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click
			ShowHelpTopic(Me.ContextName, Nothing)
		End Sub

		Public Sub InternalUpdateView()
			OnUpdateView()
		End Sub

		Protected Overridable Sub OnUpdateView()

		End Sub

		''' <summary>
		''' Clicking the warning icon switches to the visible label and clicking the label switches
		''' back to the icon; the current text carries over.
		''' </summary>
		Private Sub ToggleMessage(ByVal sender As Object, ByVal e As System.EventArgs) Handles errorIndicator.Click, lblMessage.Click
			Dim msg As String = Me.Message
			Me._useErrorMessage = (sender Is errorIndicator)
			Me.Message = msg
		End Sub

#Region " Private Declarations "
		Const _defaultGroupButtonsHeight As Int32 = 52
		Const _defaultButtonOffset As Int32 = 20

		Dim _restoreMode As RestoreKind
		''' <summary>
		''' Child ManagedForms that must close before this one; created on first registration.
		''' </summary>
		Dim _childForms As ArrayList
		Dim _parentForm As ManagedForm
		Dim _menuBuilder As MenuHandling.MenuBuilder
		Dim _actor As ActorBase
		Dim _defaultText As String
		Dim _id As String
		Dim _contextName As String
		Dim _users As Int32
		Dim _cancelClose As Boolean
		Shared _enterAsTab As Boolean
		Shared _localToolBar As Boolean

		Dim _tbContext As ToolBar
		Dim _mode As ActorX.Mode = ActorX.Mode.Modify
		Dim _useErrorMessage As Boolean = True

		Const TOOLBAR_HEIGHT As Int32 = 28

		''' <summary>
		''' Set in OnClosed so that OnLayout stops passing on layout requests.
		''' </summary>
		Dim _closed As Boolean
		''' <summary>
		''' The control that had the focus when the form was deactivated; RestoreFocus clears it.
		''' </summary>
		Dim _focusControl As Control

#End Region


	End Class
End Namespace
