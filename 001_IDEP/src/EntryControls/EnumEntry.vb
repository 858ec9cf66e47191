' Provides a combo-box entry control for a field whose value is picked from a picklist cache. The
' combo holds one blank placeholder item per picklist entry, and the owner-draw handler reads the
' real text from the picklist view by index, drawing one or two columns (key and description by
' default). Keystrokes are swallowed and collected in a typed-prefix buffer. That buffer is
' autocompleted against the picklist and written to the field, and the typed part is drawn
' highlighted. SetFromOutside is held True while the control updates itself, so selection-change
' events do not write back into the field. ReassignPickListIfNeeded rebuilds the placeholders
' whenever the picklist instance or its LastUpdated stamp changes.
#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Gui
Imports Caching
Imports Gui.Controls
Imports Validation
Imports Strings
#End Region

Namespace EntryControls
Public Class EnumEntry

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

  ''' <summary>
  ''' When set, this formatter's result replaces the raw second shown column, both when drawing and
  ''' when measuring the dropdown width.
  ''' </summary>
  Private _alt2ndColumnFormatter As LookupFunction

  Public Property Alt2ndColumnFormatter() As LookupFunction
    Get
      Return _alt2ndColumnFormatter
    End Get
    Set(Value As LookupFunction)
      _alt2ndColumnFormatter = Value
    End Set
  End Property

  ''' <summary>
  ''' When True, FillInEnteredText never moves focus to the next control, even if AutomaticTab asks
  ''' for it.
  ''' </summary>
  Private _overruleAutomaticTab As Boolean
  Public Property OverruleAutomaticTab() As Boolean
    Get
      Return _overruleAutomaticTab
    End Get
    Set(Value As Boolean)
      _overruleAutomaticTab = Value
    End Set
  End Property

  ''' <summary>
  ''' Sentinel that KeyDown passes for the Delete key; its code is 255, so it passes the at-least-32
  ''' filter in HandleAutoCompleteBuffer and then clears the value.
  ''' </summary>
  Private Const cDeleteKey As Char = ChrW(255)

  Private _field As EnumField
  ''' <summary>
  ''' Together with _lastUpdated, this lets ReassignPickListIfNeeded detect a replaced or refreshed
  ''' picklist.
  ''' </summary>
  Private _previousPicklist As Cache
  Private _freeEdit As Boolean
  ''' <summary>
  ''' Entry 0 is the first drawn column and is also the column autocompletion matches on; an
  ''' optional entry 1 is the second column.
  ''' </summary>
  Private _showFields() As CacheColumn = {CacheColumn.Key, CacheColumn.Description}

  ''' <summary>
  ''' The setter casts to EnumField, so any other field type fails the CType. With NoDropList the
  ''' items stay unfilled and rows get variable height. Otherwise the placeholders are filled, and
  ''' the picklist identity and stamp are recorded so the next ReassignPickListIfNeeded does not
  ''' rebuild at once.
  ''' </summary>
  <ComponentModel.Browsable(False)> Overrides Property Field() As AnyField
    Get
      Return _field
    End Get
    Set(Value As AnyField)
      _field = CType(Value, EnumField)
      If _field IsNot Nothing Then
        SetFromOutside = True
        With cboField
          ' A MaxLength of zero or less leaves the combo's own limit unchanged.
          If _field.MaxLength > 0 Then
            .MaxLength = _field.MaxLength
          End If
          .DrawMode = DrawMode.OwnerDrawFixed

          If cboField.NoDropList Then
            .DrawMode = DrawMode.OwnerDrawVariable

          ElseIf _field.PickList IsNot Nothing Then
            FillDropDown()
            _lastUpdated = _field.PickList.LastUpdated
            _previousPicklist = _field.PickList
            CalculateColandDropDownWidth()

          End If
        End With
        SetFromOutside = False
      End If
    End Set
  End Property

  Property CharacterCasing() As CharacterCasing
    Get
      Return cboField.CharacterCasing
    End Get
    Set(Value As CharacterCasing)
      cboField.CharacterCasing = Value
    End Set
  End Property

  Property FreeEdit() As Boolean
    Get
      Return _freeEdit
    End Get
    Set(Value As Boolean)
      _freeEdit = Value
    End Set
  End Property

  Property NoDropList() As Boolean
    Get
      Return cboField.NoDropList
    End Get
    Set(Value As Boolean)
      cboField.NoDropList = Value
    End Set
  End Property

  ''' <summary>
  ''' DrawItem and width calculation read _showFields(0), so at least one column must be passed;
  ''' widths are recalculated at once.
  ''' </summary>
  Sub AssignShowFields(ParamArray fields() As CacheColumn)
    _showFields = fields
    CalculateColandDropDownWidth()
  End Sub

  ''' <summary>
  ''' Puts the Extra column first and Description second.
  ''' </summary>
  Sub AssignAlternateShowFields()
    AssignShowFields(CacheColumn.Extra, CacheColumn.Description)
  End Sub

  ''' <summary>
  ''' With a zero caption width the combo moves below the caption label; otherwise it sits beside it
  ''' at the top and fills the remaining width.
  ''' </summary>
  Overrides Property CaptionWidth() As Integer
    Get
      Return MyBase.CaptionWidth
    End Get
    Set(Value As Integer)
      MyBase.CaptionWidth = Value

      cboField.Left = Value
      cboField.Width = Width - Value
      If Value = 0 Then
        cboField.Top = lblCaption.Height
      Else
        cboField.Top = 0
      End If
    End Set
  End Property

  ''' <summary>
  ''' Syncs the combo selection with the field value: the value's CacheItem is found, its position
  ''' in View becomes the selected index, and an unknown value clears the selection. SetFromOutside
  ''' stays True until Finally, so the selection handler does not write back. Errors are reported
  ''' and rethrown only when critical.
  ''' </summary>
  Overrides Sub UpdateDisplay()
    MyBase.UpdateDisplay()
    Try
      SetFromOutside = True
      If _field IsNot Nothing AndAlso _field.PickList IsNot Nothing Then
        ReassignPickListIfNeeded()
        Dim ci As CacheItem = _field.PickList(_field.Value)
        If ci IsNot Nothing Then
          Dim ind As Integer = _field.PickList.View.IndexOf(ci)
          ' The combo may hold fewer items than the view (e.g. none for a large NoDropList list);
          ' a value at view position 3 is selected only if there are at least 4 items.
          If cboField.Items.Count > ind Then
            cboField.SelectedIndex = ind
          End If
        Else
          cboField.SelectedIndex = -1
        End If
      End If
      cboField.Invalidate()
      If _field IsNot Nothing AndAlso _field.Visible Then
        cboField.ControlColor = ControlColor
        cboField.Enabled = _field.Enabled
      End If
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw
    Finally
      SetFromOutside = False
    End Try
  End Sub

#Region " Assignment "
  ''' <summary>
  ''' Handles only user-driven changes. The typed prefix is cleared unless the change came from
  ''' typing (_typing). The list is refreshed first so the selected index maps onto the current
  ''' View, and the key at that position is written to the field.
  ''' </summary>
  Private Sub cboField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboField.SelectedIndexChanged
    If Not SetFromOutside AndAlso _field IsNot Nothing Then
      If Not _typing Then _typed = String.Empty
      ReassignPickListIfNeeded()
      If cboField.SelectedItem IsNot Nothing Then
        _field.Value = _field.PickList.View(cboField.SelectedIndex).Key
      End If

    End If
  End Sub

  ''' <summary>
  ''' Disabled second-column text is drawn at 70% of GrayText, and the second-column backgrounds at
  ''' 85%; e.g. a window channel of 255 becomes CInt(216.75) = 217.
  ''' </summary>
  Private Shared ReadOnly _darkDisabledBrush As New SolidBrush(Color.FromArgb(SystemColors.GrayText.A, CInt(SystemColors.GrayText.R * 0.7), CInt(SystemColors.GrayText.G * 0.7), CInt(SystemColors.GrayText.B * 0.7)))
  Private Shared ReadOnly _grayTextBrush As New SolidBrush(SystemColors.GrayText)
  Private Shared ReadOnly _darkWindowBrush As New SolidBrush(Color.FromArgb(SystemColors.Window.A, CInt(SystemColors.Window.R * 0.85), CInt(SystemColors.Window.G * 0.85), CInt(SystemColors.Window.B * 0.85)))
  Private Shared _darkHighlightBrush As New SolidBrush(Color.FromArgb(SystemColors.Highlight.A, CInt(SystemColors.Highlight.R * 0.85), CInt(SystemColors.Highlight.G * 0.85), CInt(SystemColors.Highlight.B * 0.85)))

  ''' <summary>
  ''' The edit portion (or index -1) draws the field's current value in the control's colour scheme.
  ''' Dropdown rows draw View(e.Index) in window or highlight colours. The first column takes
  ''' _firstColWidth, and any second column fills the rest on a darker background.
  ''' </summary>
  Private Sub cboField_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cboField.DrawItem
    If _field IsNot Nothing Then
      Dim item As CacheItem = Nothing
      If e.Index >= 0 AndAlso e.Index < _field.PickList.Count Then
        Try
          item = CType(_field.PickList.View(e.Index), CacheItem)
        Catch icx As InvalidCastException
          EH.Handler.Report(icx)
        End Try
      End If

      Dim firstCol As String = Nothing
      Dim secondCol As String = Nothing

      Dim showSecond As Boolean = _showFields.Length > 1

      Dim textBrush As Brush, backBrush As Brush, backBrushDark As Brush

      If (e.State And DrawItemState.ComboBoxEdit) > 0 Or e.Index < 0 Then
        If (e.State And DrawItemState.Disabled) = DrawItemState.Disabled Then
          textBrush = _grayTextBrush
        Else
          textBrush = SystemBrushes.WindowText
        End If

        Static lastColorIndex As Colours.ColorIndex
        Dim thisColorIndex As Colours.ColorIndex = ControlColor
        If Not thisColorIndex.Equals(lastColorIndex) Then
          lastColorIndex = thisColorIndex
        End If

        backBrush = Colours.BackgroundBrush(thisColorIndex)
        backBrushDark = Colours.BackgroundDarkBrush(thisColorIndex)


        ' A Nothing value is looked up as an empty string.
        Dim eItemData As String = _field.Value
        If eItemData Is Nothing Then eItemData = String.Empty
        If _field.PickList IsNot Nothing Then
          If _field.PickList.Contains(eItemData) Then
            Dim pickItem As CacheItem = _field.PickList.GetByIndex(_field.PickList.IndexOfKey(eItemData))
            firstCol = pickItem(_showFields(0))
            If showSecond Then
              If _alt2ndColumnFormatter Is Nothing Then
                secondCol = pickItem(_showFields(1))
              Else
                secondCol = _alt2ndColumnFormatter.Invoke(pickItem)
              End If
            End If
          Else
            ' A value not in the picklist is drawn as plain text with no second column.
            firstCol = eItemData
            showSecond = False
          End If
        End If

      Else
        If (e.State And (DrawItemState.Selected Or DrawItemState.Focus)) = 0 Then
          textBrush = SystemBrushes.WindowText
          backBrush = SystemBrushes.Window
          backBrushDark = _darkWindowBrush
        Else
          textBrush = SystemBrushes.HighlightText
          backBrush = SystemBrushes.Highlight
          backBrushDark = _darkHighlightBrush
        End If

        firstCol = item(_showFields(0))
        If showSecond Then
          If _alt2ndColumnFormatter Is Nothing Then
            secondCol = item(_showFields(1))
          Else
            secondCol = _alt2ndColumnFormatter.Invoke(item)
          End If
        End If

      End If

      ' In the focused edit portion, the typed prefix of the first column is painted in highlight
      ' colours, or the whole column when nothing is typed. E.g. typed "AB" over "ABC12"
      ' highlights "AB" and draws "C12" normally after it. _firstField keeps the drawn text for
      ' arrows, copy and clicks.
      Dim hiliteLength As Integer = 0
      Dim hiliteWidth As Integer = 0
      If firstCol IsNot Nothing AndAlso (e.State And (DrawItemState.ComboBoxEdit Or DrawItemState.Focus)) = (DrawItemState.ComboBoxEdit Or DrawItemState.Focus) Then
        _firstField = firstCol
        If _typed.Length = 0 Then
          hiliteLength = firstCol.Length
        Else
          hiliteLength = _typed.Length
          ' Clamped so Substring never runs past the first column's text.
          If hiliteLength > firstCol.Length Then hiliteLength = firstCol.Length
        End If
        hiliteWidth = Strings.Utility.TextWidth(firstCol.Substring(0, hiliteLength), e.Font, e.Graphics)
        e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds.X, e.Bounds.Y, hiliteWidth, e.Bounds.Height)
        e.Graphics.DrawString(firstCol.Substring(0, hiliteLength), e.Font, SystemBrushes.HighlightText, CSng(e.Bounds.Left), CSng(e.Bounds.Top))
      End If

      ' The first column's background starts after the highlighted prefix and, when there are two
      ' columns, ends at _firstColWidth.
      Dim backWidth As Integer = e.Bounds.Width
      If showSecond Then backWidth = CInt(Math.Ceiling(_firstColWidth))
      Dim backStart As Integer = e.Bounds.X
      backStart += hiliteWidth
      backWidth -= hiliteWidth

      e.Graphics.FillRectangle(backBrush, backStart, e.Bounds.Y, backWidth, e.Bounds.Height)
      ' Pulls the remaining text 2 pixels left after a highlighted prefix.
      If hiliteWidth > 0 Then backStart -= 2

      If firstCol IsNot Nothing Then
        e.Graphics.DrawString(firstCol.Substring(hiliteLength), e.Font, textBrush, CSng(backStart), CSng(e.Bounds.Top))
        If showSecond Then
          e.Graphics.FillRectangle(backBrushDark, e.Bounds.X + _firstColWidth, e.Bounds.Y, e.Bounds.Width - _firstColWidth, CSng(e.Bounds.Height))
          ' Disabled text in the second column uses the 70% darkened gray instead of the plain
          ' gray brush.
          If textBrush Is _grayTextBrush Then
            e.Graphics.DrawString(secondCol, e.Font, _darkDisabledBrush, CSng(e.Bounds.Left + _firstColWidth), CSng(e.Bounds.Top))
          Else
            e.Graphics.DrawString(secondCol, e.Font, textBrush, CSng(e.Bounds.Left + _firstColWidth), CSng(e.Bounds.Top))
          End If
        End If

        If (e.State And (DrawItemState.ComboBoxEdit Or DrawItemState.Focus)) = (DrawItemState.ComboBoxEdit Or DrawItemState.Focus) Then
          e.Graphics.DrawRectangle(Pens.Gray, e.Bounds.X + 0, e.Bounds.Y, e.Bounds.Width - 1, e.Bounds.Height - 1)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' _typed is the prefix the user has entered or selected, and it drives both the highlight and
  ''' autocompletion. _typing is True only while a key press is being applied.
  ''' </summary>
  Private _typed As String = String.Empty
  Private _firstField As String
  Private _typing As Boolean

  ''' <summary>
  ''' Every character except backspace is marked handled, so the combo never edits its own text;
  ''' backspace is handled in KeyDown. When NumbersOnly is set, non-digits are dropped.
  ''' </summary>
  Private Sub cboField_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles cboField.KeyPress
    If e.KeyChar <> ChrW(8) Then
      If _field Is Nothing OrElse Not _field.NumbersOnly OrElse Char.IsNumber(e.KeyChar) Then
        _typing = True
        HandleAutoCompleteBuffer(e.KeyChar)
        _typing = False
      End If
      e.Handled = True
    End If
  End Sub

  ''' <summary>
  ''' Left and Right shrink or extend the typed prefix by one character along _firstField without
  ''' changing the value; e.g. with "ABCD" and typed "AB", Right gives "ABC" and Left gives "A". F8
  ''' clears the buffer and text, and F2 raises OnF2Pressed.
  ''' </summary>
  Private Sub cboField_KeyDown(sender As Object, e As KeyEventArgs) Handles cboField.KeyDown
    Select Case e.KeyCode
      Case Keys.Back
        HandleAutoCompleteBuffer(ChrW(8))
        e.Handled = True
      Case Keys.Delete
        HandleAutoCompleteBuffer(cDeleteKey)
        e.Handled = True
      Case Keys.F2
        OnF2Pressed(_field, e)
        e.Handled = True
      Case Keys.F8
        _typed = String.Empty
        cboField.Text = Nothing
        e.Handled = True
      Case Keys.Left
        If _typed.Length > 0 Then
          _typed = _typed.Substring(0, _typed.Length - 1)
          cboField.Invalidate()
          e.Handled = True
        End If
      Case Keys.Right
        If _firstField IsNot Nothing AndAlso _typed.Length < _firstField.Length Then
          _typed &= _firstField.Substring(_typed.Length, 1)
          cboField.Invalidate()
          e.Handled = True
        End If
      Case Keys.V
        If e.Modifiers = Keys.Control Then
          Paste()
          e.Handled = True
        End If

      Case Keys.Insert
        If e.Modifiers = Keys.Shift Then
          Paste()
          e.Handled = True
        ElseIf e.Modifiers = Keys.Control Then
          Copy()
          e.Handled = True
        End If

      Case Keys.C
        If e.Modifiers = Keys.Control Then
          Copy()
          e.Handled = True
        End If
    End Select

  End Sub

  ''' <summary>
  ''' Copies the displayed first-column text, which may be the description or extra column rather
  ''' than the key.
  ''' </summary>
  Private Sub Copy()
    System.Windows.Forms.Clipboard.SetDataObject(_firstField)
  End Sub

  ''' <summary>
  ''' Pasted text is cut to MaxLength and then autocompleted like typing, but without automatic
  ''' tabbing.
  ''' </summary>
  Private Sub Paste()

    Dim data As IDataObject = Clipboard.GetDataObject()
    If data.GetDataPresent(DataFormats.Text) Then
      Dim newText As String = data.GetData(DataFormats.Text).ToString
      'Trim to maxlength
      If Not Field Is Nothing AndAlso Field.MaxLength > 0 AndAlso newText.Length > Field.MaxLength Then
        newText = newText.Substring(0, Field.MaxLength)
      End If
      FillInEnteredText(newText, False)
    End If
  End Sub

  ''' <summary>
  ''' Ignores codes below 32 except backspace. Delete clears the value. Backspace drops the last
  ''' typed character; with an empty buffer it starts from the value minus its last character, and
  ''' with both empty it clears the value. Without FreeEdit, a buffer already at MaxLength restarts,
  ''' so with MaxLength 2 and "AB" typed, pressing C searches for "C".
  ''' </summary>
  Private Sub HandleAutoCompleteBuffer(sCharToAdd As Char)
    Dim nCharCode As Integer = Convert.ToInt32(sCharToAdd)
    If nCharCode >= 32 OrElse nCharCode = 8 Then  'exclude these keys, except delete 
      If _field IsNot Nothing AndAlso _field.PickList IsNot Nothing Then
        Dim newText As String = String.Empty
        'Escape (27) delete (46) Space bar (32), Tab (9)
        If sCharToAdd = cDeleteKey Then 'Delete key clears current
          _typed = String.Empty
          _field.Value = String.Empty
          Return
        End If
        If nCharCode = 8 Then
          'Remove letters until null
          If _typed.Length <> 0 Then
            _typed = _typed.Substring(0, _typed.Length - 1)
          ElseIf _field.Value <> String.Empty And _typed.Length = 0 Then
            _typed = _field.Value.Substring(0, _field.Value.Length - 1)
          Else
            'Else we remove everything
            _typed = String.Empty
            _field.Value = String.Empty
            Return
          End If
        Else
          newText = CStr(sCharToAdd)
        End If
        If (_typed.Length <> 0 AndAlso _typed.Length >= _field.MaxLength) And _freeEdit = False Then _typed = String.Empty
        FillInEnteredText(_typed & newText, AutomaticTab)

      End If

    End If

  End Sub

  ''' <summary>
  ''' Partial returns the picklist completion for the text, matching keys when the first shown
  ''' column is Key. On a match the buffer takes the text and the field the completion. With no
  ''' match, only FreeEdit or empty text is stored, cut to MaxLength; otherwise the keystroke is
  ''' dropped.
  ''' </summary>
  Private Sub FillInEnteredText(newText As String, AutoTab As Boolean)
    Dim autoCompleted As String = _field.PickList.Partial(newText, _showFields(0) = CacheColumn.Key)
    If autoCompleted.Length > 0 Then
      _typed = newText
      ' An unchanged value raises no field update, so only a repaint is needed to move the
      ' highlight.
      If autoCompleted = _field.Value Then 'no need for refresh 
        cboField.Invalidate()
      Else
        _field.Value = autoCompleted
      End If
    ElseIf _freeEdit Or newText = String.Empty Then
      _typed = newText
      If Not Field.MaxLength <= 0 AndAlso _typed.Length > _field.MaxLength Then _typed = _typed.Substring(0, _field.MaxLength)
      _field.Value = _typed
    End If
    If AutoTab AndAlso Not _overruleAutomaticTab AndAlso _typed.Length <> 0 Then
      'decide to autotab
      If autoCompleted <> String.Empty Then
        ' Tabs on only when the typed text is the full completion, ignoring case; e.g. typed "ab"
        ' completed to "AB" moves on, but "a" completed to "AB" does not.
        If String.Compare(_typed, autoCompleted, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
          SelectNextControlOnForm(Me, True)
        End If
      Else
        If _freeEdit AndAlso _field.IsValid Then
          SelectNextControlOnForm(Me, True)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Each new focus starts with an empty typed buffer.
  ''' </summary>
  Private Sub cboField_GotFocus(sender As Object, e As EventArgs) Handles cboField.GotFocus
    _typed = String.Empty
  End Sub

  Private _lastUpdated As Long
  ''' <summary>
  ''' Does nothing for the same picklist instance when LastUpdated is 0 or unchanged. Otherwise it
  ''' clears the selection, refills the placeholders, recalculates widths and reselects the previous
  ''' key at its new index. It restores the caller's SetFromOutside so calls from UpdateDisplay keep
  ''' it True.
  ''' </summary>
  Public Sub ReassignPickListIfNeeded()
    If _field IsNot Nothing AndAlso _field.PickList IsNot Nothing Then
      If _field.PickList Is _previousPicklist Then
        If _field.PickList.LastUpdated = 0 Then Return
        If _field.PickList.LastUpdated = _lastUpdated Then Return
      Else
        _previousPicklist = _field.PickList
      End If
      Dim wasFromOutside As Boolean = SetFromOutside
      SetFromOutside = True
      Dim current As String = String.Empty
      ' The current value is kept for reselection only when a selection exists within the picklist
      ' range.
      If cboField.SelectedItem IsNot Nothing AndAlso cboField.SelectedIndex < _field.PickList.Count Then
        current = _field.Value
        cboField.SelectedItem = Nothing
      End If
      FillDropDown()
      CalculateColandDropDownWidth()
      If current <> String.Empty Then
        Dim ind As Integer = _field.PickList.IndexOfKey(current)
        If ind >= 0 And ind < cboField.Items.Count Then
          cboField.SelectedIndex = ind
        End If
      End If
      SetFromOutside = wasFromOutside
      _lastUpdated = _field.PickList.LastUpdated
    End If
  End Sub

  ''' <summary>
  ''' Adds one empty string per picklist entry, because the text comes from DrawItem by index.
  ''' Sorting is off so item i stays View(i). Only a NoDropList list of 800 or more entries is left
  ''' empty.
  ''' </summary>
  Private Sub FillDropDown()
    cboField.Items.Clear()
    cboField.Sorted = False 'We do not expect to sort on this.
    If cboField.NoDropList = False Or _field.PickList.Count < 800 Then
      Dim blank As String = ""
      For i As Integer = 1 To _field.PickList.Count
        cboField.Items.Add(blank)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Widest first-column text plus 7 pixels of padding; it is also where the second column starts.
  ''' </summary>
  Private _firstColWidth As Single

  ''' <summary>
  ''' Measures at most the first 502 entries of each column. Dropdown width is the widest second
  ''' column plus the first column width plus the scrollbar; e.g. 120 + 60 + 17 = 197.
  ''' </summary>
  Private Sub CalculateColandDropDownWidth()
    If _field IsNot Nothing AndAlso _field.PickList IsNot Nothing Then
      Dim av As ArrayList = _field.PickList.View

      Dim g As Graphics = cboField.CreateGraphics

      Dim strLen As Single
      _firstColWidth = 0
      For i As Integer = 0 To av.Count - 1
        strLen = g.MeasureString(CType(av(i), CacheItem)(_showFields(0)), cboField.Font).Width + 7
        _firstColWidth = Math.Max(strLen, _firstColWidth)
        If i > 500 Then Exit For
      Next

      Dim overallLength As Single = 0
      If _showFields.Length > 1 Then
        For i As Integer = 0 To av.Count - 1
          Dim pc As CacheItem = CType(av(i), CacheItem)
          Dim colFill As String = pc(_showFields(1))
          If _alt2ndColumnFormatter IsNot Nothing Then
            ' Items without an Obj pass the raw column string to the formatter instead of the
            ' item.
            If pc.Obj Is Nothing Then
              colFill = _alt2ndColumnFormatter.Invoke(colFill)
            Else
              colFill = _alt2ndColumnFormatter.Invoke(pc)
            End If
          End If
          strLen = g.MeasureString(colFill, cboField.Font).Width + 7
          overallLength = Math.Max(strLen, overallLength)
          If i > 500 Then Exit For
        Next
      End If
      g.Dispose()
      overallLength += _firstColWidth
      overallLength += System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
      cboField.DropDownWidth = CInt(overallLength)
    End If
  End Sub

  ''' <summary>
  ''' A NoDropList combo routes opening to the F2 handling; otherwise the list is refreshed before
  ''' it opens.
  ''' </summary>
  Private Sub cboField_DropDown(sender As Object, e As EventArgs) Handles cboField.DropDown
    If cboField.NoDropList Then
      OnF2Pressed(_field, e)
    Else
      ReassignPickListIfNeeded()
    End If
  End Sub

  ''' <summary>
  ''' The ForceBigList event also goes to the F2 handling, with no event arguments.
  ''' </summary>
  Private Sub cboField_ForceBigList() Handles cboField.ForceBigList
    OnF2Pressed(_field, Nothing)
  End Sub

  ''' <summary>
  ''' The average "W" width is measured once with the first combo's font and shared by every
  ''' instance; -1 means not yet measured.
  ''' </summary>
  Shared _charWidth As Single = -1
  Private Shared ReadOnly Property CharWidth(combofield As FlatCombo) As Single
    Get
      If _charWidth = -1 Then
        Dim g As Graphics = combofield.CreateGraphics
        _charWidth = Strings.Utility.TextWidth("WWWWWWWWWW", combofield.Font, g) / 10.0F
        g.Dispose()
      End If
      Return _charWidth
    End Get
  End Property
  ''' <summary>
  ''' Applies only for MaxLength 1 to 29. E.g. a char width of 8.4 rounds to 9, so MaxLength 10
  ''' gives 90 + scrollbar 17 + 4 = 111 pixels. A single-column dropdown is one pixel wider than the
  ''' combo.
  ''' </summary>
  Overrides Sub AutoSizeField()
    If _field IsNot Nothing AndAlso _field.MaxLength > 0 AndAlso _field.MaxLength < 30 Then
      Dim width As Integer = CInt(CharWidth(cboField) + 0.5) * cboField.MaxLength + SystemInformation.VerticalScrollBarWidth + 4

      Me.Width = width + Me.lblCaption.Width
      cboField.Width = width
      If _showFields.Length = 1 Then
        cboField.DropDownWidth = cboField.Width + 1
      Else
        CalculateColandDropDownWidth()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Sets the typed prefix to the longest prefix of _firstField narrower than x + 4. E.g. for
  ''' "ABCD" with x = 20, widths 36 and 27 fail and "AB" at 18 is chosen. Errors are ignored unless
  ''' critical, and the graphics object is always disposed.
  ''' </summary>
  Private Sub cboField_TextClick(x As Integer) Handles cboField.TextClick
    If _firstField IsNot Nothing Then

      Dim s As String, g As Graphics = Nothing
      Try
        g = cboField.CreateGraphics
        For i As Integer = _firstField.Length To 0 Step -1
          s = _firstField.Substring(0, i)
          If Strings.Utility.TextWidth(s, cboField.Font, g) < x + 4 Then
            _typed = s
            Exit For
          Else : If i = 0 Then _typed = String.Empty
          End If
        Next
        cboField.Invalidate()

      Catch ex As Exception
        EH.Handler.Ignore(ex)
        If EH.Handler.IsCritical(ex) Then Throw
      Finally
        If g IsNot Nothing Then
          g.Dispose()
          g = Nothing
        End If
      End Try

    End If
  End Sub

#End Region

End Class
End Namespace
