Imports Gui.Grid
Imports ViewX
Imports CN8.Schemas
Imports Configuration

Namespace CN8.Views


Public Class Keywords
  Inherits DetailsForm

  ' These private instance variables refer to the actor object, the grid's column styles object and the data view object.
  Private _actor As CN8Actor
  Private _styles As ColumnStyles
  Private _dataView As DataView

  Private _dataTable As Cn8Data.SelfExpTextDataTable
  Private _keywords As Cn8Data.KeywordsDataTable

  ''' <summary>
  ''' Stays Nothing unless OK is pressed with a row selected.
  ''' </summary>
  Private _selectedCode As String

  ''' <summary>
  ''' Holds one entry per selected keyword during a search and is empty otherwise.
  ''' </summary>
  Private _words As List(Of SearchInfo)

  Private _qualifierWidth As Integer
  Private _cn8Width As Integer

  'True when acting on words to be added
  Private _addingWords As Boolean

  Private Const SP As Integer = 32

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  'Replaces "Œ" with "Oe" and "œ" with "oe"
  Private Shared Function ReplaceSpecials(v As String) As String

    If String.IsNullOrEmpty(v) Then
      Return v
    End If

    'first replace upper case
    Return v.Replace(ChrW(&H152), "Oe").Replace(ChrW(&H153), "oe")

  End Function

  ' Description:
  '   Constructs a new instance of the Keywords class. It presents a Keywords dialog screen divided in a top and a bottom part, separated by a splitter.
  '   Top part contains 2 list boxes where keywords can be added by clicking on Insert button and removed by clicking on Delete button, together with
  '    a text box where keywords can be typed in.
  '   Bottom part contains a data grid with the CN8 codes whose description matches the selected keywords, together with their qualifier. Selecting a
  '    record from the grid displays its full description in the text box below the grid. Double clicking on a selected record returns its code.
  Public Sub New(ByVal theActor As CN8Actor, ByVal keywords As DataTable)
    Me.New()

    RestoreMode = RestoreKind.SizeAndLocation
    AssignContextName("Keywords")

    If Not theActor Is Nothing Then
      _actor = theActor
      _dataTable = _actor.SelfExplanatoryData

      'change Maximum Size to be more of the screen
      Dim rect As Rectangle = SystemInformation.WorkingArea
      ' For a working area 1920 wide this gives 1824.
      Dim nMaxWidth As Integer = rect.Width * 95 \ 100
      rect = SystemInformation.WorkingArea
      Dim nMaxDepth As Integer = rect.Height * 95 \ 100
      MaximumSize = New System.Drawing.Size(nMaxWidth, nMaxDepth)

      SetIcon(MenuHandling.ImageIndex.Keywords)
      _keywords = keywords

      ' Sorting is off while items are added and switched on afterwards, so the list is sorted
      ' once.
      lstAvailableKeywords.Sorted = False
      lstSelectedKeywords.Sorted = False

      For Each kw As Cn8Data.KeywordsRow In _keywords
        lstAvailableKeywords.Items.Add(kw.KeyWord)
      Next

      lstAvailableKeywords.Sorted = True
      lstSelectedKeywords.Sorted = True

      ' Throws if the keyword table is empty. At least one keyword is required.
      lstAvailableKeywords.SelectedIndex = 0
      If lstSelectedKeywords.Items.Count > 0 Then lstSelectedKeywords.SelectedIndex = 0

      XmlLoadSave.ConfigureLanguageFeatures(Browser.Instance.Language)

      _words = New List(Of SearchInfo)
    End If
  End Sub

    ' Read-Only Property: SelectedCode
    '   The selected code member variable
    Public ReadOnly Property SelectedCode() As String
        Get
            Return _selectedCode
        End Get
    End Property

  ' Description:
  '   Creates the data view which filters the records of the dataTable that are selected, and displays them in the bottom grid of the screen.
  Private Sub AssignDataView()
    _dataView = New DataView(_dataTable, "Selected = 'True'", Nothing, DataViewRowState.CurrentRows)

    With _dataView
      .AllowEdit = False
      .AllowDelete = False
      .AllowNew = False
    End With

    grdList.AllowSorting = False
    grdList.DataSource = _dataView
    grdList.TableStyles(0).AllowSorting = False
  End Sub

  Private Sub grdList_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.SizeChanged
    ' Columns do not exist until OnSetupForm applies the styles, and the size may change before
    ' then.
    If grdList.TableStyles.Count = 0 Then Return

    ' The description column takes the width left after the other columns. With client width 600,
    ' code 80, qualifier 40, row header 12 and scroll bar 17, it gets 600 - 155 + 3 = 448.
    Dim newWidth As Integer = ClientWidth - (_cn8Width + _qualifierWidth + grdList.RowHeaderWidth + SystemInformation.VerticalScrollBarWidth + 6)
    grdList.Column("Description").Width = newWidth + 3

  End Sub

  Protected Overrides Sub OnSetupForm()
    splHorizontal.BackColor = Gui.Colours.ButtonFocusColor

    grdList.SingleSelectionMode = True
    OkButton.Text = Localisation.ResourceManager.GetCaptionUI("Goto", ContextName)
    btnInsert.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonRight), False)
    btnDelete.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonLeft), False)
    btnDeleteAll.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.ButtonAllLeft), False)

    _styles = New ColumnStyles("SelfExpText", "CN8")

    _styles.CenterColumns = "|SUqualifier|"

    With _styles
      .Add("CN8Code", ColumnType.Text)
      .Add("Description", ColumnType.Text)
      .AddL("SUqualifier", New LookupFunction(AddressOf CN8Actor.LookupQualifier))
    End With

    grdList.UseColumnStyles(_styles)

    ' Set column widths
    Dim gr As Graphics = CreateGraphics()
    Dim cn8Width As Integer = gr.MeasureString(_styles.Column("CN8Code").HeaderText, grdList.HeaderFont).ToSize.Width
    ' The code column is as wide as its header or the sample "9999 99 99", whichever is wider,
    ' plus 16.
    cn8Width = Math.Max(gr.MeasureString("9999 99 99", grdList.Font).ToSize.Width, cn8Width)
    _cn8Width = cn8Width + 16
    _styles.Column("CN8Code").Width = _cn8Width

    _qualifierWidth = IDEP.Views.Utility.CacheWidth(CN8Actor.Qualifiers, gr, grdList.Font) + 8
    ' in case field name wider than cache (e.g. FRA)
    Dim sColTitle As String = Localisation.ResourceManager.GetCaption("SUqualifier", "FitCN8")
    If Localisation.ResourceManager.NoTranslation(sColTitle) Then
      sColTitle = Localisation.ResourceManager.GetCaption("SUqualifier", "CN8")
    End If
    cn8Width = gr.MeasureString(sColTitle, grdList.HeaderFont).ToSize.Width + 8
    _qualifierWidth = Math.Max(_qualifierWidth, cn8Width)

    _styles.Column("SUqualifier").Width = _qualifierWidth

    gr.Dispose()

    ' Called once by hand now that the widths are known.
    grdList_SizeChanged(Nothing, Nothing)
    txtKeyword.Left = lblKeywords.Left + lblKeywords.Width + 20
    AssignDataView()
    Dim settings As New UserSettings("CN8", True, True)
    splHorizontal.SplitPosition = settings.GetInteger("KeywordSplitter", splHorizontal.SplitPosition)

    DoSearch()

    ActiveControl = lstAvailableKeywords

  End Sub

  Protected Overrides Sub OnOkClick()
    If grdList.HasSelection Then
      ' The view is read by grid row index. Sorting is disabled in AssignDataView so the view and
      ' grid orders stay the same. Column 0 holds the code.
      _selectedCode = Browser.NormaliseCn8Code(Rows.Utility.GetString(_dataView(grdList.CurrentRowIndex).Row, 0))
      MayClose = True
    Else
      ' Keeps the dialog open when no row is chosen.
      MayClose = False
    End If
  End Sub

  'Sub Keywords_Closed
  'Save the splitter positions
  Private Sub Keywords_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
    Dim wSettings As New UserSettings("CN8", True, True)
    wSettings.Save("KeywordSplitter", splHorizontal.SplitPosition)

    grdList.DataSource = Nothing
  End Sub

  ' Description:
  '   Performs a search procedure, that displays only the records in the bottom grid whose description contains the selected Keywords
  ' Called by:
  '   OnSetupForm() to display the bottom grid records when opening the dialog, MoveItem() and btnDeleteAll_Click() when a word is added
  '     or deleted from the list of keywords.
  ' Calls:
  '   FindWord, NormaliseString, Browser.FormatCn8Code, AssignDataView

  Private Sub DoSearch(addMode As Boolean, selectedWordCount As Integer, addToDirectSearch As Boolean)
    Dim found As Boolean
    For Each dtrRow As DataRow In _dataTable.Rows
      ' In add mode only rows already matched are rechecked, since adding a word can only narrow
      ' the result.
      If Not addMode OrElse CBool(dtrRow(2)) Then
        found = False
        Dim i As Integer = 0
        Dim description As String = ReplaceSpecials(dtrRow(1).ToString)
        Dim ndesc As String = NormaliseString(description)
        ' Runs at least once, so _words must hold selectedWordCount entries and at least one.
        ' Stops at the first word not found, because every word must match.
        Do
          found = FindWord(_words(i), description, ndesc)
          i += 1
        Loop While found AndAlso i < selectedWordCount
        ' Direct search only sets Selected and never clears it, so several "#" entries add up. The
        ' caller clears all rows first.
        If addToDirectSearch Then
          If found Then dtrRow(2) = True
        ElseIf CBool(dtrRow(2)) <> found Then
          dtrRow(2) = found
        End If
      End If
    Next
  End Sub

  Private Sub DoSearch()
    txtDescription.Text = Nothing

    ' The grid is unbound and the filtered view disposed before rows change. This stops each
    ' Selected change from updating a live view and grid row by row.
    grdList.DataSource = Nothing
    ' _dataView must already exist here, which is why OnSetupForm calls AssignDataView before the
    ' first DoSearch.
    _dataView.Dispose() : _dataView = Nothing
    If _actor.View IsNot Nothing Then CType(_actor.View, List).Grid.SuspendUpdating()

    Dim selectionCount As Integer = lstSelectedKeywords.Items.Count
    ' With a single word there is no earlier result to narrow, since all rows were cleared when
    ' nothing was selected. So the first word scans every row.
    Dim addMode As Boolean = _addingWords AndAlso selectionCount > 1
    Dim restInSearch As String = Nothing
    Dim bHasExplicitCN8 As Boolean = False

    _words.Clear()
    ' Handling of direct CN8 codes starts here
    For Each sSelWord As String In lstSelectedKeywords.Items
      Dim keywordRow As Cn8Data.KeywordsRow = _keywords.FindByKeyWord(sSelWord)
      ' A keyword without a description is searched by its own text.
      If keywordRow.IsDescriptionNull Then _words.Add(New SearchInfo(sSelWord)) : Continue For
      ' A description that starts with a number before the first "|", or contains "#", is an
      ' explicit code list. The first such keyword wins and the remaining selected keywords are
      ' ignored.
      If Jalvedor.Alternative.IsNumeric(Strings.Utility.BeforeFirst(keywordRow.Description, "|")) OrElse keywordRow.Description.Contains("#") Then bHasExplicitCN8 = True : restInSearch = keywordRow.Description : Exit For
      _words.Add(New SearchInfo(keywordRow.Description))
    Next

    If selectionCount = 0 OrElse bHasExplicitCN8 Then
      'set these here as we will not do full search
      For Each dtrRow As DataRow In _dataTable.Rows
        If CBool(dtrRow(2)) Then dtrRow(2) = False
      Next
      If bHasExplicitCN8 Then
        ' Entries are "|"-separated. A "#word" entry runs a text search for that word. Any other
        ' entry is a code, and codes not in the table are skipped.
        For Each sCode As String In restInSearch.Split("|"c)
          If sCode.StartsWith("#", StringComparison.Ordinal) Then
            _words.Clear()
            _words.Add(New SearchInfo(sCode.Substring(1)))
            DoSearch(False, 1, True)
            Continue For
          End If
          Dim dtrNewCN8 As Cn8Data.SelfExpTextRow = _dataTable.FindByCN8Code(Browser.FormatCn8Code(sCode))
          If dtrNewCN8 IsNot Nothing Then dtrNewCN8.Selected = True
        Next
      End If
    Else
      DoSearch(addMode, selectionCount, False)
    End If
    If _actor.View IsNot Nothing Then
      Dim vl As Gui.Grid.ListGrid = CType(_actor.View, List).Grid
      vl.ResumeUpdating()
      If vl.CurrentRowIndex >= 0 Then vl.ScrollToRow(vl.CurrentRowIndex, False)
    End If

    AssignDataView()
    ' _words is only filled during a search.
    _words.Clear()

  End Sub


  Private Shared Function NormaliseString(s As String) As String
    If String.IsNullOrEmpty(s) Then Return s
    ' UNOB is indexed by every byte, so it must hold an entry for each value 0 to 255. Under
    ' UTF-16 each char becomes two bytes mapped on their own, and each pair still decodes to
    ' exactly one char.
    Dim b As Byte() = _codec.GetBytes(ReplaceSpecials(s))
    For i As Integer = 0 To b.Length - 1
      b(i) = UNOB(b(i))
    Next
    Return _codec.GetString(b).Replace(Convert.ToChar(&H2020), " "c)
  End Function

  ''' <summary>
  ''' Does this word appear in the description?
  ''' Checks first char before and after: we do not check the rest of string
  ''' The after char checks an entire word is needed
  ''' The before char check is needed to make "rap*" and "arap*" no overlap
  ''' </summary>
  Private Function FindWord(searchItem As SearchInfo, description As String, ndesc As String) As Boolean
    ' Matches are looked for in the normalised text, but the word at that position is cut from the
    ' original description. The match must start at a separator and run to the next separator.
    ' That whole word is then accepted if it equals the search word or has the same stem.
    Dim cp As String = searchItem.CommonPart
    If String.IsNullOrEmpty(cp) Then Return False
    Dim pos As Integer
    Do
      pos = ndesc.IndexOf(cp, pos, StringComparison.InvariantCultureIgnoreCase)
      ' A hit inside the excluded phrase ends the search for this word rather than moving on to a
      ' later occurrence.
      If pos = -1 OrElse FoundInExcludedPhase(description, pos) Then Return False
      ' Rejects a hit in the middle of a word, so "rap" is not found inside "arap".
      If pos <> 0 AndAlso _separator.IndexOf(ndesc(pos - 1)) < 0 Then pos += 1 : Continue Do
      Dim wordEnd As Integer = ndesc.IndexOfAny(_separatorChars, pos + cp.Length)
      Dim inDesc As String
      If wordEnd >= 0 Then
        inDesc = description.Substring(pos, wordEnd - pos)
      Else
        inDesc = description.Substring(pos)
      End If
      inDesc = ReplaceSpecials(inDesc).Trim
      If String.Compare(searchItem.Word, inDesc, StringComparison.InvariantCultureIgnoreCase) = 0 Then Return True
      If XmlLoadSave.Stemmer.Stem(inDesc) = searchItem.Stem Then Return True
      pos += 1
    Loop
  End Function

  Private Shared Function FoundInExcludedPhase(description As String, pos As Integer) As Boolean
    Dim excludeStart As Integer = -1
    Dim excludeEnd As Integer = -1

    If XmlLoadSave.FindExcludedParts(description, excludeStart, excludeEnd) Then
      If excludeEnd < 0 Then excludeEnd = description.Length
      ' Both bounds are exclusive, so a match exactly at excludeStart is not excluded.
      Return pos > excludeStart AndAlso pos < excludeEnd
    Else
      Return False
    End If
  End Function

  ' Description:
  '   This procedure moves selected items from one list to another. It calls a search procedure matching rows in the full dataTable to the existing list of
  '    Keywords, the results are displayed in the bottom grid.
  ' Called by:
  '   ButtonClick() and ListDoubleClick()
  ' Calls:
  '   DoSearch, ScrollIntoView
  Private Sub MoveItem(ByVal fromList As ListBox, ByVal toList As ListBox)
    If fromList.SelectedItems.Count = 0 Then Return

    Dim listIndex As Integer = fromList.SelectedIndex
    ' Must be set before DoSearch, which uses it to decide whether to narrow.
    _addingWords = (toList Is lstSelectedKeywords)
    For i As Integer = 0 To fromList.SelectedItems.Count - 1
      Dim item As Object = fromList.SelectedItems(i)
      fromList.Items.Remove(item)
      toList.Items.Add(item)
      toList.SelectedItem = item
    Next

    DoSearch()

    ' Keeps the selection at the same position, or the first item if the list got shorter.
    If listIndex < fromList.Items.Count Then
      fromList.SelectedIndex = listIndex
    ElseIf fromList.Items.Count > 0 Then
      fromList.SelectedIndex = 0
    End If

    If toList Is lstAvailableKeywords Then
      ScrollIntoView(toList.SelectedIndex)
    End If
  End Sub

  Private Sub ScrollIntoView(ByVal index As Integer)
    ' Centres the item. A 147-pixel list with 13-pixel items shows 11, so index 20 gets TopIndex
    ' 15.
    Dim visibleItems As Integer = lstAvailableKeywords.Height \ lstAvailableKeywords.ItemHeight
    lstAvailableKeywords.TopIndex = Math.Max(0, index - visibleItems \ 2)
  End Sub

  Private Sub ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click, btnInsert.Click
    If sender Is btnInsert Then
      MoveItem(lstAvailableKeywords, lstSelectedKeywords)
    ElseIf sender Is btnDelete Then
      MoveItem(lstSelectedKeywords, lstAvailableKeywords)
    End If

  End Sub

  Private Sub ListDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSelectedKeywords.DoubleClick, lstAvailableKeywords.DoubleClick
    If sender Is Me.lstAvailableKeywords Then
      MoveItem(lstAvailableKeywords, lstSelectedKeywords)
    ElseIf sender Is Me.lstSelectedKeywords Then
      MoveItem(lstSelectedKeywords, lstAvailableKeywords)
    End If
  End Sub

  Private Sub btnDeleteAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteAll.Click
    _addingWords = False
    lstAvailableKeywords.Sorted = False
    lstAvailableKeywords.Items.AddRange(lstSelectedKeywords.Items)
    lstAvailableKeywords.Sorted = True
    lstSelectedKeywords.Items.Clear()
    txtKeyword.Text = Nothing
    ' Requires at least one keyword across both lists.
    lstAvailableKeywords.SelectedIndex = 0
    DoSearch()
  End Sub


  ' Description:
  '   If the current selected item is one of the '(additional) synonym terms' then the page message displays a warning message. But the item is treated
  '     just like any one of the keywords.

  ' Called by:
  '  Self by SelectedIndexChanged event
  ' Calls:
  '   Message accessor
  '   ContextName
  Private Sub lstAvailableKeywords_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAvailableKeywords.SelectedIndexChanged
    If lstAvailableKeywords.SelectedItem Is Nothing Then
      Message = Nothing
    ElseIf lstAvailableKeywords.SelectedItem.ToString.EndsWith("*") Then
      Message = Localisation.ResourceManager.GetCaption("SynonymDisclaim", ContextName)
    Else
      Message = Nothing
    End If
  End Sub

  ' Description:
  '   Finds the first item in the list box matching the letters or digits entered in the txtKeyword box.
  '
  ' Called by:
  '   Self by TextChanged event of the txtKeyword
  '
  ' Calls:
  '   ScrollIntoView
  Private Sub txtKeyword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtKeyword.TextChanged
    If txtKeyword.Value.Length = 0 Then Return

    Dim index As Integer = lstAvailableKeywords.FindString(txtKeyword.Value)
        If index < 0 Then
            ' Without a prefix match, selects the first item not sorting before the text, ignoring
            ' case. "-" and "_" are treated alike.
            Dim _originalText As String = txtKeyword.Value.Replace("-", "_")
            ' first time the result is greater (or equal in case the text entered matches) keep pointer
            For i As Integer = 0 To lstAvailableKeywords.Items.Count - 1
                Dim result As Integer = _
                  String.Compare(lstAvailableKeywords.Items(i).ToString.Replace("-", "_"), _originalText, True, System.Globalization.CultureInfo.CurrentCulture)
                If result > 0 OrElse result = 0 Then
                    index = i
                    Exit For
                End If
            Next
        End If
    ' there might be no more item greater (e.g. the text entered is "ZZZ")
    ' no selection happens then (previous remains selected)
    If index >= 0 Then
      lstAvailableKeywords.SelectedIndex = index
      ScrollIntoView(index)
    End If
  End Sub

  'Sub grdList_DoubleClick
  'If there is a current row, performs the click of the Goto button.
  Private Sub grdList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.DoubleClick
    If grdList.HasSelection Then OkButton.PerformClick()
  End Sub

  Private Sub Keywords_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyData
            Case Keys.Insert
                btnInsert.PerformClick()
                lstAvailableKeywords.Focus()
            Case Keys.Delete
                ' Delete inside the keyword box edits the text instead of removing a keyword.
                If txtKeyword.Controls(0).Focused Then Return

                btnDelete.PerformClick()
                lstSelectedKeywords.Focus()

            Case Keys.F8
                txtKeyword.Value = Nothing

        End Select
  End Sub

    Private Sub lstAvailableKeywords_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles lstAvailableKeywords.KeyPress

        ' Typing in the list is redirected to the keyword box, and control keys such as backspace
        ' drop its last char. Handled stops the list's own type-ahead.
        If Char.IsControl(e.KeyChar) Then
            If txtKeyword.Value.Length > 0 Then
                txtKeyword.Value = txtKeyword.Value.Substring(0, txtKeyword.Value.Length - 1)
            End If
        Else
            txtKeyword.Value = txtKeyword.Value & e.KeyChar
        End If

        e.Handled = True
    End Sub

    ' Description:
    '   This method handles the SelectionChanged event of the grid (ListGrid.SelectionChanged). It populates the textbox below the grid with
    '    the selected record's description.
    ' Handles:
    '   grdList.SelectionChanged event.
    ' Calls:
    '  (grid's GetRow function)
    ' <param name="sender">Caller. </param>
    ' <param name="e">EventArgs.</param>
    Private Sub Keywords_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.SelectionChanged
        Try
            Dim dr As DataRow = ListGrid.GetRow(sender)
            If dr IsNot Nothing Then txtDescription.Text = dr(1).ToString

        Catch ex As System.Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
        End Try

    End Sub

  ''' <summary>
  ''' This will draw dialog in the middle of screen
  ''' if there is no position yet
  ''' </summary>
  Protected Overrides Sub OnLoad(e As EventArgs)
    MyBase.OnLoad(e)
    ' Point.Empty means no saved position.
    If Location.Equals(Point.Empty) Then
      ViewX.Manager.CenterForm(Me)
    Else
      'set on screen if it has fallen off the map
      If Manager.IsOffScreen(Me) Then Manager.CenterForm(Me)
    End If
  End Sub

  Private Structure SearchInfo

    Public Sub New(word As String)
      _word = ReplaceSpecials(word)
      _stem = XmlLoadSave.Stemmer.Stem(_word)
      If _stem Is Nothing Then
        _commonPart = "AUTO-DROP"
      Else
        _commonPart = NormaliseString(ComputeCommonPart(_word, _stem.Trim("*"c)))
      End If
      ' An empty common part falls back to the whole normalised word. If that is empty too,
      ' FindWord returns False.
      If String.IsNullOrEmpty(_commonPart) Then _commonPart = NormaliseString(_word)
    End Sub

    ''' <summary>
    ''' Returns the stem's prefix shared with the word, but never compares the stem's last char. For
    ''' word "mice" and stem "mous", i stops at 1 and "m" is returned. If every char but the last
    ''' matches, the whole stem is returned.
    ''' </summary>
    Private Shared Function ComputeCommonPart(word As String, stem As String) As String
      Dim w As String = word.ToLowerInvariant
      Dim s As String = stem.ToLowerInvariant
      Dim i As Integer
      While i < s.Length - 1 AndAlso i < w.Length AndAlso w(i) = s(i)
        i += 1
      End While
        If i >= s.Length - 1 Then
            Return s
        End If
        Return s.Substring(0, i)
    End Function

    Private _stem As String
    Private _commonPart As String
    Private _word As String

    Public ReadOnly Property Stem() As String
            Get
                Return _stem
            End Get
    End Property

    Public ReadOnly Property CommonPart() As String
            Get
                Return _commonPart
            End Get
    End Property

    Public ReadOnly Property Word() As String
            Get
                Return _word
            End Get
    End Property


  End Structure

  ''' <summary>
  ''' The string form is used for single-char lookups and the array for IndexOfAny, so both hold the
  ''' same chars.
  ''' </summary>
  Private _separator As String = New String(XmlLoadSave.SeparationChars) & New String(XmlLoadSave.MukChars) & vbTab & Environment.NewLine
  Private ReadOnly _separatorChars() As Char = _separator.ToCharArray

  Private Shared ReadOnly UNOB As Byte() = {0, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, &H21, &H22, SP, SP, &H25, &H26, &H27, &H28, &H29, &H2A, &H2B, _
    &H2C, &H2D, &H2E, &H2F, &H30, &H31, &H32, &H33, &H34, &H35, &H36, &H37, &H38, &H39, &H3A, &H3B, &H3C, &H3D, &H3E, &H3F, _
    SP, &H41, &H42, &H43, &H44, &H45, &H46, &H47, &H48, &H49, &H4A, &H4B, &H4C, &H4D, &H4E, &H4F, &H50, &H51, &H52, &H53, _
    &H54, &H55, &H56, &H57, &H58, &H59, &H5A, &H28, SP, &H29, SP, &H2D, SP, _
    &H61, &H62, &H63, &H64, &H65, &H66, &H67, &H68, &H69, &H6A, &H6B, &H6C, &H6D, &H6E, &H6F, &H70, &H71, &H72, &H73, &H74, _
    &H75, &H76, &H77, &H78, &H79, &H7A, &H28, SP, &H29, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, SP, SP, SP, SP, SP, SP, SP, SP, _
    SP, SP, SP, &H59, SP, &H21, SP, SP, SP, SP, SP, SP, &H22, SP, SP, &H3C, SP, &H2D, SP, _
    &H2D, SP, SP, &H32, &H33, SP, SP, SP, &H2E, SP, &H31, SP, &H3E, SP, SP, SP, &H3F, _
    &H41, &H41, &H41, &H41, &H41, &H41, &H41, &H43, &H45, &H45, &H45, &H45, &H49, &H49, &H49, &H49, _
    &H44, &H4E, &H4F, &H4F, &H4F, &H4F, &H4F, &H2A, &H30, &H55, &H55, &H55, &H55, &H59, SP, SP, _
    &H61, &H61, &H61, &H61, &H61, &H61, &H61, &H63, &H65, &H65, &H65, &H65, &H69, &H69, &H69, &H69, _
    &H64, &H6E, &H6F, &H6F, &H6F, &H6F, &H6F, &H2F, &H30, &H75, &H75, &H75, &H75, &H79, SP, &H79}

    Private Shared ReadOnly _codec As System.Text.Encoding = System.Text.Encoding.Unicode

End Class

End Namespace
