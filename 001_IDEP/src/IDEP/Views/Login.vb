Imports Gui
Imports Culture

Namespace IDEP.Views
Public Class Login
    ''' <summary>
    ''' Backs Passed and drives btnOk.Enabled; CheckIfAllIsOk resets it to False before each check.
    ''' </summary>
    Private _passed As Boolean
    ''' <summary>
    ''' Member-state folder key (an EU.MemberState name) of the checked member-state button; set by
    ''' MemberStateChanged.
    ''' </summary>
    Private _selectedMemberState As String
    Private _selectedLanguage As String
    Private _selectedUserName As String
    Private _selectedPassword As String
    ''' <summary>
    ''' Language code to preselect the first time a language list is built; once matched it is
    ''' replaced by the code for Undefined, so later rebuilds keep the user's choice instead.
    ''' </summary>
    Private _defaultLanguage As String
    Private _loginHandler As LoginHandler
    ''' <summary>
    ''' Maps a member-state name to a SortedList of native language name to language code; a state
    ''' is added only when it has at least one language.
    ''' </summary>
    Private _memberStatesFound As Hashtable
    ''' <summary>
    ''' CN8 language codes found under Cn8Data, stored with the code as both key and value.
    ''' </summary>
    Private _cn8LanguagesFound As SortedList
    ''' <summary>
    ''' Chosen CN8 language; EU.Language.Undefined when no CN8 box is ticked.
    ''' </summary>
    Private _cn8Language As EU.Language
    Private _hasCn8Languages As Boolean
    ''' <summary>
    ''' Created on first use by AddCn8Languages, nested inside grpLanguages, and reused across
    ''' member-state changes rather than disposed.
    ''' </summary>
    Private _grpCn8Languages As Gui.Controls.GroupBox
    Private _fontCn8Languages As Font
    ''' <summary>
    ''' When True the CN8 group lists every CN8 language in two columns; AddMemberStatesAndLanguages
    ''' clears it when at most one CN8 language exists, and then only CN8 languages missing from the
    ''' member state's own list are shown, in one column.
    ''' </summary>
    Private _bAddAllCn8Languages As Boolean = True
    ''' <summary>
    ''' Set by CheckIfAllIsOk from the mode and the login state; hides the password box and label
    ''' when True.
    ''' </summary>
    Private _hidePassword As Boolean
    ''' <summary>
    ''' Pipe-separated record such as "AT_new|" or "AT_old|" appended by DeleteFailedUpgrade; stays
    ''' Nothing until something is recovered.
    ''' </summary>
    Private _recovered As String
    ''' <summary>
    ''' Layout sizes in pixels used to stack the generated buttons.
    ''' </summary>
    Private Const GroupMargin As Integer = 5
    Private Const ItemSpacing As Integer = 25
    Private Const ItemMargin As Integer = 10

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reports what DeleteFailedUpgrade did for a member state by a case-insensitive search of
    ''' _recovered: "old" when the old folder was restored, "new" when a failed new folder was
    ''' removed, otherwise Nothing. "old" is tested first, so it wins when both are recorded; for
    ''' example, with _recovered = "AT_new|" and memberState "AT" the result is "new".
    ''' </summary>
    Public Function Recovered(ByVal memberState As String) As String
        If _recovered Is Nothing Then Return Nothing

        If _recovered.IndexOf(memberState + "_old", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "old"
        End If

        If _recovered.IndexOf(memberState + "_new", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "new"
        End If

        Return Nothing
    End Function

#Region " Public Properties "

    ''' <summary>
    ''' The order of steps matters: captions must exist and _loginHandler and _defaultLanguage must
    ''' be set before AddMemberStatesAndLanguages checks a button, because that fires
    ''' MemberStateChanged and LanguageChanged, which read the captions, the default language and
    ''' the login handler.
    ''' </summary>
    Public Sub New(ByVal defaultMemberState As EU.MemberState, ByVal defaultLanguage As EU.Language, ByVal defaultUserName As String, ByVal logOnChecker As LoginHandler)
        Me.New()
        _fontCn8Languages = New Font("Microsoft Sans Serif", 7.0F, FontStyle.Regular, GraphicsUnit.Point, 0)
        GetMemberStatesAndLanguages()

        _loginHandler = logOnChecker
        ' Stays disabled until CheckIfAllIsOk accepts a selection.
        btnOk.Enabled = False

        InitialiseFixedCaption()
        _defaultLanguage = EU.ConvertLanguage(defaultLanguage)
        ' Assigning Text raises txtUsername_TextChanged, which copies the name into
        ' _selectedUserName and rechecks.
        txtUsername.Text = defaultUserName
        AddMemberStatesAndLanguages(EU.ConvertMemberState(defaultMemberState))
        txtPassword.PasswordChar = "o"c

        ' Focus is set only when a member state and a language were selected: the password box
        ' gets it when a user name is already filled in and the password is shown, otherwise the
        ' user name box does.
        If _selectedLanguage <> String.Empty AndAlso _selectedMemberState <> String.Empty Then
            If Not _hidePassword AndAlso _selectedUserName <> String.Empty Then
                ActiveControl = txtPassword
            Else
                ActiveControl = txtUsername
            End If
        End If

        ' With no data folders there is nothing to log into, so every input is hidden, Cancel
        ' takes the OK button's place and a centred message is shown instead.
        If _memberStatesFound Is Nothing OrElse _memberStatesFound.Count = 0 Then
            grpMemberStates.Visible = False
            grpLanguages.Visible = False

            grpLogo.Visible = False
            optCn8.Visible = False
            optIdep.Visible = False
            txtUsername.Visible = False
            txtPassword.Visible = False
            lblUserName.Visible = False
            lblPassword.Visible = False
            btnOk.Visible = False

            btnCancel.Left = btnOk.Left

            grpUserPas.Width = pnlMain.Width - grpUserPas.Left

            Dim lblNoData As New Label
            lblNoData.AutoSize = True
            lblNoData.Font = txtUsername.Font
            lblNoData.Size = New Size(144, 24)
            lblNoData.Text = Configuration.ResourceSettings.GetMessage1("NoData", "No data found. Please re-install.")
            ' Centres the label horizontally in pnlMain from its width, 20 pixels from the top.
            lblNoData.Location = New Point((pnlMain.Width - lblNoData.Width) \ 2, 20)
            lblNoData.Visible = True
            pnlMain.Controls.Add(lblNoData)
        End If
    End Sub

    ''' <summary>
    ''' Converts the stored folder key back to the enum; it yields whatever EU.ConvertMemberState
    ''' returns for an unset key.
    ''' </summary>
    Public ReadOnly Property SelectedMemberState() As EU.MemberState
        Get
            Return EU.ConvertMemberState(_selectedMemberState)
        End Get
    End Property

    Public ReadOnly Property SelectedLanguage() As EU.Language
        Get
            Return EU.ConvertLanguage(_selectedLanguage)
        End Get
    End Property

    Public ReadOnly Property SelectedUserName() As String
        Get
            Return _selectedUserName
        End Get
    End Property

    Public ReadOnly Property SelectedPassword() As String
        Get
            Return _selectedPassword
        End Get
    End Property

    Public ReadOnly Property Passed() As Boolean
        Get
            Return _passed
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the CN8/IDEP option pair; each change raises optCheckedChanged, which
    ''' re-runs CheckIfAllIsOk.
    ''' </summary>
    Public Property Cn8Mode() As Boolean
        Get
            Return optCn8.Checked
        End Get
        Set(ByVal value As Boolean)
            optIdep.Checked = Not value
            optCn8.Checked = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' For each EU.MemberState name it tries the folders "&lt;name&gt;_new", "&lt;name&gt;" and
    ''' "&lt;name&gt;_old" in that order, relative to the current directory, and keeps the first
    ''' that yields any languages. For example, if "AT_new" exists but has no language folders, "AT"
    ''' is tried next.
    ''' </summary>
    Private Sub GetMemberStatesAndLanguages()
        _memberStatesFound = New Hashtable

        For Each memberState As String In [Enum].GetNames(GetType(EU.MemberState))
            Dim languages As SortedList = Nothing
            For Each memberStateSuffix As String In New String() {memberState + "_new", memberState, memberState + "_old"}
                If IO.Directory.Exists(memberStateSuffix) Then
                    languages = GetLanguages(memberStateSuffix)
                    If languages IsNot Nothing AndAlso languages.Count > 0 Then
                        _memberStatesFound.Add(memberState, languages)
                        Exit For
                    End If
                End If
            Next
        Next

        _cn8LanguagesFound = New SortedList
        ' A CN8 language counts only if Cn8Data\<code> contains a file matching "Cn8*.xml*".
        For Each language As String In New String() {"DA", "DE", "EN", "FR", "LU", "NL", "PT", "SV"}
            Dim path As String = IO.Path.Combine("Cn8Data", language)
            If IO.Directory.Exists(path) AndAlso IO.Directory.GetFiles(path, "Cn8*.xml*").Length > 0 Then
                _cn8LanguagesFound.Add(language, language)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a native language name to language code list for one root folder, walking language
    ''' indices 1 to LanguageCount - 1 and skipping index 0. A language counts when its subfolder
    ''' holds Gui.xml.zip, Gui.xml, gui.mdb, gui.mdb.zsi or gui.isi. Keying by native name makes the
    ''' list sort by the text shown, and a repeated native name would make SortedList.Add throw.
    ''' </summary>
    Private Shared Function GetLanguages(ByVal root As String) As SortedList
        ' True only for a plain two-character root such as "AT" that has an "AT_old" sibling;
        ' "AT_new" is six characters long, so it never borrows files this way.
        Dim isPreviousFolder As Boolean = root.Length = 2 AndAlso IO.Directory.Exists(root + "_old")
        Dim sl As New SortedList
        For languageNum As Integer = 1 To EU.LanguageCount - 1
            Dim language As String = EU.LanguageCode(languageNum)
            Dim path As String = IO.Path.Combine(root, language)
            If IO.Directory.Exists(path) Then
                Dim zipFile As String = IO.Path.Combine(path, "Gui.xml.zip")
                If IO.File.Exists(zipFile) Then
                    ' Stripping the last four characters turns "Gui.xml.zip" into "Gui.xml". The
                    ' zip is deleted only after it inflates successfully, but the language is
                    ' listed either way.
                    If Compression.Utility.Inflate(zipFile, zipFile.Substring(0, zipFile.Length - 4)) Then
                        FileSystem.Utility.DeleteFile(zipFile)
                    End If
                    sl.Add(EU.NativeLanguageName(EU.ConvertLanguage(language)), language)
                Else
                    If IO.File.Exists(IO.Path.Combine(path, "Gui.xml")) Then
                        sl.Add(EU.NativeLanguageName(EU.ConvertLanguage(language)), language)
                    ElseIf IO.File.Exists(IO.Path.Combine(path, "gui.mdb")) OrElse IO.File.Exists(IO.Path.Combine(path, "gui.mdb.zsi")) OrElse IO.File.Exists(IO.Path.Combine(path, "gui.isi")) Then
                        sl.Add(EU.NativeLanguageName(EU.ConvertLanguage(language)), language)
                    ElseIf isPreviousFolder Then
                        ' When the current folder lacks every GUI file, Gui.xml is copied from the
                        ' same language under the "_old" root, and the language is listed only if
                        ' that copy succeeds.
                        Dim previousFolder As String = IO.Path.Combine(root + "_old", language)
                        If IO.File.Exists(IO.Path.Combine(previousFolder, "Gui.xml")) _
                        AndAlso FileSystem.Utility.CopyFile("Gui.xml", previousFolder, path) Then
                            sl.Add(EU.NativeLanguageName(EU.ConvertLanguage(language)), language)
                        End If
                    End If
                End If
            End If
        Next
        Return sl
    End Function

    ''' <summary>
    ''' Re-sorts the found member states by native name and stacks one radio button per state,
    ''' ItemSpacing apart. y2 tracks the tallest language column, counting the CN8 group when it can
    ''' show more than one language. For example, 5 CN8 languages give count = (5 + 1) \ 2 = 3, so a
    ''' state with 4 languages needs 4 + 3 + 1 = 8 rows.
    ''' </summary>
    Private Sub AddMemberStatesAndLanguages(ByVal defaultMemberState As String)
        Dim sl As New SortedList
        For Each de As DictionaryEntry In _memberStatesFound
            sl.Add(EU.NativeMemberStateName(EU.ConvertMemberState(de.Key.ToString)), de.Key)
        Next

        Dim y As Integer, y2 As Integer
        Dim theOne As Gui.Controls.FlatRadioButton = Nothing
        For Each de As DictionaryEntry In sl
            Dim value As String = de.Value.ToString
            Dim chkMemberState As Gui.Controls.FlatRadioButton = New Gui.Controls.FlatRadioButton() With {.Location = New Point(ItemMargin, y * ItemSpacing + ItemMargin), .Name = "chk" + value, .Width = grpMemberStates.Width - 20, .Font = txtUsername.Font}
            chkMemberState.Height = chkMemberState.Font.Height + 6
            With chkMemberState
                ' Tab order follows the vertical order of the buttons.
                .TabIndex = y : y += 1
                .Tag = value
                .Text = de.Key.ToString
                AddHandler .CheckedChanged, AddressOf MemberStateChanged
            End With

            ' Remembers the button for the caller's default member state so it can be checked once
            ' all buttons exist.
            If value = defaultMemberState Then theOne = chkMemberState
            grpMemberStates.Controls.Add(chkMemberState)

            y2 = Math.Max(y2, CType(_memberStatesFound(value), SortedList).Count)

            If _cn8LanguagesFound.Count <= 1 Then
                _bAddAllCn8Languages = False
            Else
                Dim count As Integer = (_cn8LanguagesFound.Count + 1) \ 2
                y2 = Math.Max(y2, CType(_memberStatesFound(value), SortedList).Count + count + 1)
            End If
        Next

        ' Checking a button fires MemberStateChanged, which builds the language list; when the
        ' default state is not installed, the first button in sorted order is checked instead.
        If theOne Is Nothing Then
            SelectFirstIfNonSelected(grpMemberStates.Controls)
        Else
            theOne.Checked = True
            theOne = Nothing
        End If

        ' The form height fits the longer of the language rows and the member-state rows; for
        ' example, y2 = 8 with 6 states gives grpLogo.Height + 8 * 25 + 20 + 10.
        ClientSize = New Size(ClientSize.Width, grpLogo.Height + Math.Max(y2, _memberStatesFound.Count) * ItemSpacing + 20 + ItemMargin)
        If _grpCn8Languages IsNot Nothing Then _grpCn8Languages.Height = grpLanguages.Height - _grpCn8Languages.Top
    End Sub

    ''' <summary>
    ''' Repairs a member state left half-upgraded, based on Main.IsComplete and the wasUpgrading
    ''' flag it reports. An incomplete "_new" folder that is not mid-upgrade is deleted. If the live
    ''' folder is incomplete and an "_old" folder exists, the live folder is renamed to "_tmp",
    ''' "_old" takes its name, and "_tmp" is deleted. Each completed step is recorded in _recovered
    ''' for Recovered.
    ''' </summary>
    Private Sub DeleteFailedUpgrade(ByVal theMemberState As String)
        Dim wasUpgrading As Boolean

        If EU.ConvertMemberState(theMemberState) = EU.MemberState.Undefined Then Return

        Dim thePath As String = theMemberState + "_new"
        If IO.Directory.Exists(thePath) Then
            If Not Main.IsComplete(thePath, True, wasUpgrading) AndAlso Not wasUpgrading Then
                FileSystem.Utility.DeleteDirectory(thePath, True)
                _recovered += theMemberState + "_new|"
            End If
        End If
        thePath = theMemberState + "_old"
        If IO.Directory.Exists(thePath) Then
            Dim rootName As String = theMemberState

            If Not Main.IsComplete(rootName, True, wasUpgrading) AndAlso Not wasUpgrading Then
                If FileSystem.Utility.RenameDirectory(rootName, theMemberState + "_tmp") Then
                    If FileSystem.Utility.RenameDirectory(thePath, rootName) Then
                        FileSystem.Utility.DeleteDirectory(rootName + "_tmp", True)
                        _recovered += theMemberState + "_old|"
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only for the button that became checked. It records the state, repairs its folders and
    ''' tears down the previous language and CN8 controls. It then reads Color.ini, creates one
    ''' language button per installed language and re-adds the CN8 group below the last of them.
    ''' </summary>
    Private Sub MemberStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim y As Integer
        Dim yMax As Integer
        Dim chkMemberState As Gui.Controls.FlatRadioButton = CType(sender, Gui.Controls.FlatRadioButton)

        If chkMemberState.Checked Then
            _selectedMemberState = chkMemberState.Tag.ToString
            DeleteFailedUpgrade(_selectedMemberState)
            chkMemberState = Nothing

            ' Handlers are detached before disposal so the old buttons cannot call LanguageChanged
            ' or Cn8LanguageChecked while being torn down.
            For Each ctl As Control In grpLanguages.Controls
                Dim radioButton As Gui.Controls.FlatRadioButton = TryCast(ctl, Gui.Controls.FlatRadioButton)
                If radioButton IsNot Nothing Then RemoveHandler radioButton.CheckedChanged, AddressOf LanguageChanged
            Next
            If _grpCn8Languages IsNot Nothing Then
                For Each ctl As Control In _grpCn8Languages.Controls
                    Dim radioButton As Gui.Controls.FlatRadioButton = TryCast(ctl, Gui.Controls.FlatRadioButton)
                    If radioButton Is Nothing Then
                        Dim checkBox As Gui.Controls.FlatCheckBox = TryCast(ctl, Gui.Controls.FlatCheckBox)
                        If checkBox IsNot Nothing Then RemoveHandler checkBox.CheckedChanged, AddressOf Cn8LanguageChecked
                    Else
                        RemoveHandler radioButton.CheckedChanged, AddressOf Cn8LanguageChecked
                    End If
                Next
                ' Disposing a control removes it from its parent's collection, so the loop runs
                ' backwards to avoid skipping items.
                For i As Integer = _grpCn8Languages.Controls.Count - 1 To 0 Step -1
                    _grpCn8Languages.Controls(i).Dispose()
                Next
                _grpCn8Languages.Controls.Clear()
            End If
            ' The CN8 group itself is kept for reuse; it is only removed from grpLanguages here
            ' and added back by AddCn8Languages.
            For i As Integer = grpLanguages.Controls.Count - 1 To 0 Step -1
                If grpLanguages.Controls(i) IsNot _grpCn8Languages Then grpLanguages.Controls(i).Dispose()
            Next
            grpLanguages.Controls.Clear()

            y = 0

            ' Must run before the buttons are built, because it loads this state's captions and
            ' sets lblPassword.ForeColor, which each new language button copies.
            GetColorIni()
            For Each de As DictionaryEntry In CType(_memberStatesFound(_selectedMemberState), SortedList)
                Dim value As String = de.Value.ToString
                Dim chkLanguage As New Gui.Controls.FlatRadioButton
                With chkLanguage
                    .Location = New Point(ItemMargin, y * ItemSpacing + ItemMargin)
                    .Width = grpLanguages.Width - 20
                    .Font = txtUsername.Font
                    .Height = .Font.Height + 6
                    .Name = "chk" + value
                    .ForeColor = lblPassword.ForeColor
                    .TabIndex = y + 50 : y += 1
                    .Tag = value
                    .Text = de.Key.ToString
                    AddHandler .CheckedChanged, AddressOf LanguageChanged

                    ' And binds tighter than OrElse: the button is checked when it matches the
                    ' pending default language, or when no default is pending and it matches the
                    ' language selected under the previous member state. For example, the first
                    ' build with default "EN" checks EN and clears the default, and a later switch
                    ' to another state re-checks EN if that state has it.
                    If value = _defaultLanguage OrElse _defaultLanguage = EU.ConvertLanguage(EU.Language.Undefined) AndAlso value = _selectedLanguage Then
                        .Checked = True 'LanguageChanged will also be called
                        _selectedLanguage = value
                        _defaultLanguage = EU.ConvertLanguage(EU.Language.Undefined)

                    End If
                    ' Bottom edge of the latest button, passed to AddCn8Languages as the top of
                    ' the CN8 group.
                    yMax = .Location.Y + .Height
                End With
                grpLanguages.Controls.Add(chkLanguage)
            Next

            ' Falls back to the first language when neither rule above matched, which fires
            ' LanguageChanged.
            SelectFirstIfNonSelected(grpLanguages.Controls)
            CheckIfAllIsOk()

            AddCn8Languages(yMax)
            ShowCn8Language()

        End If
    End Sub

    ''' <summary>
    ''' Ticks the CN8 box whose Tag matches the current CN8 language code and clears the rest.
    ''' </summary>
    Private Sub ShowCn8Language()
        If _grpCn8Languages IsNot Nothing Then
            Dim language As String = EU.ConvertLanguage(_cn8Language)
            For Each chkLanguage As Gui.Controls.FlatCheckBox In _grpCn8Languages.Controls
                chkLanguage.Checked = language.Equals(chkLanguage.Tag)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hides the CN8 group first, then rebuilds it only for the LU member state. The group is added
    ''' to grpLanguages and shown only when at least one CN8 box was created, and _hasCn8Languages
    ''' records that for the Cn8Language setter.
    ''' </summary>
    Private Sub AddCn8Languages(ByVal topPos As Integer)
        _hasCn8Languages = False
        If _grpCn8Languages IsNot Nothing Then _grpCn8Languages.Visible = False

        If _selectedMemberState = EU.MemberState.LU.ToString Then
            If _selectedMemberState <> EU.MemberState.ES.ToString Then

                Dim sl As SortedList = CType(_memberStatesFound(_selectedMemberState), SortedList)
                Dim y As Integer
                topPos += 4
                If _grpCn8Languages Is Nothing Then
                    _grpCn8Languages = New Gui.Controls.GroupBox
                End If
                With _grpCn8Languages
                    .SuspendLayout()
                    .Width = grpLanguages.Width - 20
                    .Location = New Point(ItemMargin, topPos)
                    ' Top was set by the Location line just above, so the group stretches to the
                    ' bottom of grpLanguages.
                    .Height = grpLanguages.Height - _grpCn8Languages.Top
                    .Name = "grpCn8Languages"
                    .TabIndex = TabIndex + 50
                    TabIndex += 1
                    .TabStop = True
                    ' An empty default keeps the group title blank when no caption exists for this
                    ' state and language.
                    .Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Cn8Language", String.Empty)
                    .Font = _fontCn8Languages
                End With
                For Each language As String In _cn8LanguagesFound.Values
                    Dim languageName As String = EU.NativeLanguageName(EU.ConvertLanguage(language))
                    ' The member state's list is keyed by native name, so the CN8 code is compared
                    ' through its native name as well.
                    If _bAddAllCn8Languages OrElse Not sl.Contains(languageName) Then
                        AddCn8LanguageButton(_grpCn8Languages, language, languageName, y)
                        y += 1
                    End If
                Next
                If y > 0 Then
                    _hasCn8Languages = True
                    _grpCn8Languages.ResumeLayout(True)
                    grpLanguages.Controls.Add(_grpCn8Languages)
                End If
                _grpCn8Languages.Visible = _hasCn8Languages
            End If
        End If
    End Sub

    ''' <summary>
    ''' The setter falls back to the selected interface language when the requested code is not
    ''' among the found CN8 languages, and it refreshes the boxes only when the group has content.
    ''' </summary>
    Public Property Cn8Language() As EU.Language
        Get
            Return _cn8Language
        End Get
        Set(ByVal value As EU.Language)
            _cn8Language = value
            If Not _cn8LanguagesFound.Contains(EU.ConvertLanguage(_cn8Language)) Then _cn8Language = EU.ConvertLanguage(_selectedLanguage)
            If _hasCn8Languages AndAlso _grpCn8Languages IsNot Nothing Then ShowCn8Language()
        End Set
    End Property

    ''' <summary>
    ''' Places CN8 box number count in a two-column layout: the first (n + 1) \ 2 boxes go in the
    ''' left column at x = 30, and the rest go in the right column from its top. For example, with 8
    ''' CN8 languages y = 4, so count 5 lands in the right column, second row, at (5 - 4) * 25 + 10
    ''' + vMargin. Setting y to 1000 keeps every box in the left column.
    ''' </summary>
    Private Sub AddCn8LanguageButton(ByVal grp As Gui.Controls.GroupBox, ByVal languageCode As String, ByVal languageText As String, ByVal count As Integer)
        If grp Is Nothing Then Return
        Dim language As String = EU.ConvertLanguage(_cn8Language)
        Dim vMargin As Integer = LayoutManager.VerticalMargin(grp) + 2
        Dim y As Integer = (_cn8LanguagesFound.Count + 1) \ 2
        If Not _bAddAllCn8Languages Then y = 1000
        Dim chkLanguage As Gui.Controls.FlatCheckBox = New Gui.Controls.FlatCheckBox
        With chkLanguage
            .Width = grp.Width \ 2 - 20 - 40
            If count >= y Then
                .Location = New Point(ItemMargin + grp.Width \ 2 + 20, (count - y) * ItemSpacing + ItemMargin + vMargin)
            Else
                .Location = New Point(30, count * ItemSpacing + ItemMargin + vMargin)
            End If
            .Font = txtUsername.Font
            .Font = _fontCn8Languages
            .Height = .Font.Height + 6
            .Name = "chk" + languageCode
            .ForeColor = lblPassword.ForeColor
            .TabIndex = count
            .Tag = languageCode
            .Text = languageText
            ' Checked is set before the handler is attached, so building the box does not run
            ' Cn8LanguageChecked.
            .Checked = languageCode.Equals(language)
            AddHandler .CheckedChanged, AddressOf Cn8LanguageChecked
        End With
        grp.Controls.Add(chkLanguage)
    End Sub

    ''' <summary>
    ''' Makes the check boxes act as a single choice. Ticking one stores its language and unticks
    ''' its siblings, and those re-enter this handler in the unchecked branch without clearing
    ''' _cn8Language, because their tags differ. Unticking the current choice sets it to Undefined.
    ''' </summary>
    Private Sub Cn8LanguageChecked(ByVal sender As Object, ByVal e As EventArgs)
        Dim chkLanguage As Gui.Controls.FlatCheckBox = CType(sender, Gui.Controls.FlatCheckBox)
        If chkLanguage.Checked Then
            _cn8Language = EU.ConvertLanguage(chkLanguage.Tag.ToString)
            For Each ctl As Gui.Controls.FlatCheckBox In chkLanguage.Parent.Controls
                If ctl IsNot chkLanguage Then
                    ctl.Checked = False
                End If
            Next
        Else
            If EU.ConvertLanguage(chkLanguage.Tag.ToString) = _cn8Language Then
                _cn8Language = EU.Language.Undefined
            End If
        End If
    End Sub

    ''' <summary>
    ''' When no radio button in the collection is checked, it checks the first, which fires that
    ''' button's CheckedChanged handler. A child of another type makes the For Each cast throw, and
    ''' the exception is passed to EH.Handler.Ignore and rethrown only when IsCritical says so.
    ''' </summary>
    Private Shared Sub SelectFirstIfNonSelected(ByVal controls As Control.ControlCollection)
        Try
            For Each ctrl As Gui.Controls.FlatRadioButton In controls
                If ctrl.Checked Then Return
            Next
            For Each ctrl As Gui.Controls.FlatRadioButton In controls
                ctrl.Checked = True
                Return
            Next
        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
    End Sub

    Private Sub LanguageChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim chkLanguage As Gui.Controls.FlatRadioButton = CType(sender, Gui.Controls.FlatRadioButton)

        If chkLanguage.Checked Then
            _selectedLanguage = chkLanguage.Tag.ToString
            chkLanguage = Nothing

            Dim copyRightFile As String

            Dim newcopyright As String = IO.Path.Combine(_selectedMemberState + "_NEW", _selectedLanguage)
            Dim newcopyrightFile As String = IO.Path.Combine(newcopyright, "Copyright.gif")

            If IO.Directory.Exists(newcopyright) AndAlso IO.File.Exists(newcopyrightFile) Then
                copyRightFile = newcopyrightFile
            Else
                copyRightFile = IO.Path.Combine(IO.Path.Combine(_selectedMemberState, _selectedLanguage), "Copyright.gif")
            End If

            ' A missing or unreadable image is replaced by a 470 x 250 bitmap showing the file
            ' path, so the dialog still opens.
            If Not IO.File.Exists(copyRightFile) Then
                Dim message As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Copyright file '{0}' is missing;" + ControlChars.CrLf + "installation may be incomplete.", copyRightFile)
                Dim bmp As Bitmap = New Bitmap(470, 250)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.DrawString(message, txtUsername.Font, SystemBrushes.WindowText, 10, 10)
                End Using
                imgCopyRight.Image = bmp
            Else
                imgCopyRight.Image = Resource.Utility.ImageFromFile(copyRightFile)
                If imgCopyRight.Image Is Nothing Then

                    Dim message As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Error loading Copyright file '{0}'!", copyRightFile)
                    Dim bmp As Bitmap = New Bitmap(470, 250)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.DrawString(message, txtUsername.Font, SystemBrushes.WindowText, 10, 10)
                    End Using
                    imgCopyRight.Image = bmp

                End If

            End If

            ' With no default given, GetFixedCaption returns the mnemonic itself, such as
            ' "UserName".
            lblUserName.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "UserName")
            lblPassword.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Password")
            btnOk.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "OK", "&OK")
            btnCancel.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Cancel", "&Cancel")
            optCn8.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Cn8", "&CN8")
            optIdep.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Idep", "&IDEP")

            Dim url As String = GetFixedCaption(_selectedMemberState, _selectedLanguage, "URL", "www.vendor.example/idepcn8.htm")
            Dim urlText As String = GetFixedCaption(_selectedMemberState, _selectedLanguage, "URLText", "IDEP at Vendor")
            lnkCnaUrl.Visible = (url IsNot Nothing)
            ' The single link spans the whole text and carries the URL as LinkData, which
            ' lnkCnaUrl_LinkClicked reads back.
            lnkCnaUrl.Links.Clear()
            lnkCnaUrl.Text = urlText
            lnkCnaUrl.Links.Add(0, lnkCnaUrl.Text.Length, url)
            _toolTip.SetToolTip(lnkCnaUrl, url)

            CheckIfAllIsOk()

            If _cn8Language = EU.Language.Undefined AndAlso _selectedMemberState = EU.MemberState.LU.ToString Then
                _cn8Language = EU.ConvertLanguage(_selectedLanguage)
            End If
            If _grpCn8Languages IsNot Nothing Then
                _grpCn8Languages.Text = GetFixedCaption(_selectedMemberState, _selectedLanguage, "Cn8Language", String.Empty)
                ShowCn8Language()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The member state's list is keyed by native name, so the selected code is converted to that
    ''' name before the lookup.
    ''' </summary>
    Private Function MemberStateLanguageOk() As Boolean
        Dim sl As SortedList = (CType(_memberStatesFound(_selectedMemberState), SortedList))
        Return sl.Contains(EU.NativeLanguageName(EU.ConvertLanguage(_selectedLanguage)))
    End Function

    ''' <summary>
    ''' Recomputes Passed from scratch. With no data found it stops after resetting. In CN8 mode no
    ''' credentials are needed, so the user name and password are hidden and the check passes. In
    ''' IDEP mode LoginHandler decides, and the fields are coloured to show which part is wrong.
    ''' IncorrectUser and any unlisted state leave _hidePassword unchanged and Passed False.
    ''' </summary>
    Private Sub CheckIfAllIsOk()
        _passed = False
        If _memberStatesFound IsNot Nothing AndAlso _memberStatesFound.Count <> 0 Then
            If Not _selectedMemberState Is Nothing AndAlso MemberStateLanguageOk() Then
                If optCn8.Checked Then
                    txtUsername.Visible = False
                    lblUserName.Visible = False
                    _hidePassword = True
                    _passed = True
                Else
                    txtUsername.Visible = True
                    lblUserName.Visible = True
                    Dim state As LoginHandler.State = _loginHandler.UserPassIsCorrect(_selectedUserName, _selectedPassword)
                    Select Case state
                        Case LoginHandler.State.Correct, LoginHandler.State.CorrectNoPasswordRequired
                            _passed = True
                            txtUsername.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
                            txtPassword.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
                            ' A user that needs no password passes with the password box hidden.
                            _hidePassword = (state = LoginHandler.State.CorrectNoPasswordRequired)
                        Case LoginHandler.State.IncorrectUser
                            _passed = False
                            txtUsername.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional)
                            txtPassword.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional)
                        Case LoginHandler.State.IncorrectPassword
                            _hidePassword = False
                            _passed = False
                            txtUsername.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
                            txtPassword.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid)
                        Case LoginHandler.State.PasswordHasLeadingApostrophe, LoginHandler.State.PasswordTooShort
                            _hidePassword = False
                            _passed = False
                            txtUsername.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct)
                            txtPassword.BackColor = Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional)
                    End Select
                End If
            End If
            ' Visibility and the OK button are updated only when data exists, after every branch
            ' above.
            txtPassword.Visible = Not _hidePassword
            lblPassword.Visible = Not _hidePassword
            btnOk.Enabled = _passed
        End If
    End Sub

    ''' <summary>
    ''' Copies the text so CheckIfAllIsOk validates the current name.
    ''' </summary>
    Private Sub txtUsername_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtUsername.TextChanged
        _selectedUserName = txtUsername.Text
        CheckIfAllIsOk()
    End Sub

    ''' <summary>
    ''' Each password keystroke counts towards MaxRetriesExceeded; when the limit trips, the dialog
    ''' closes with Passed False. The password is stored in invariant upper case, so LoginHandler
    ''' receives it in that form.
    ''' </summary>
    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtPassword.TextChanged
        If MaxRetriesExceeded() Then
            _passed = False
            Close()
            Return
        End If
        _selectedPassword = txtPassword.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        CheckIfAllIsOk()
    End Sub

    ''' <summary>
    ''' Opens the link only when its data starts with "www" or contains "://" after the first
    ''' character.
    ''' </summary>
    Private Sub lnkCnaUrl_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkCnaUrl.LinkClicked
        lnkCnaUrl.Links(0).Visited = True
        Dim url As String = lnkCnaUrl.Links(0).LinkData.ToString
        If Not url Is Nothing And (url.StartsWith("www") Or url.IndexOf("://") > 0) Then
            SystemSupport.Utility.Open(url)
        End If
    End Sub

    Private Sub GetColorIni()
        Dim newMemberState As String = _selectedMemberState + "_NEW"
        Dim colorIni As String
        Dim colorIniNew As String = IO.Path.Combine(newMemberState, "Color.ini")
        If IO.Directory.Exists(newMemberState) AndAlso IO.File.Exists(colorIniNew) Then
            colorIni = colorIniNew
        Else
            colorIni = IO.Path.Combine(_selectedMemberState, "Color.ini")
        End If
        Dim sr As IO.StreamReader = Nothing
        Dim formBackColor As Color = SystemColors.Control
        Dim textForeColor As Color = SystemColors.WindowText
        Dim backGndColor As Color = SystemColors.Window
        Try
            If IO.File.Exists(colorIni) Then
                sr = New IO.StreamReader(colorIni, System.Text.Encoding.Default)
                Dim line, key, value, mnemonic As String
                Dim count As Integer
                Do
                    line = sr.ReadLine
                    If line Is Nothing Then Exit Do
                    count += 1
                    If line.Trim.StartsWith(";") Then Continue Do
                    If count <= 4 Then
                        line = Strings.Utility.BeforeFirst(line, " as").TrimStart
                        If Not (line.Length > 10 Or count = 4) Then
                            Continue Do
                        End If
                        Select Case count
                            Case 1
                                formBackColor = ToColor(line)
                            Case 2
                                textForeColor = ToColor(line)
                            Case 3
                                backGndColor = ToColor(line)
                            Case 4
                                Me.Text = line
                        End Select
                        Continue Do
                    End If
                    line = line.TrimStart
                    key = Strings.Utility.AfterFirst(line, "=")
                    ' Lines with no value after "=" and comment lines add no caption.
                    If key = String.Empty OrElse line.Trim.StartsWith(";") Then Continue Do
                    If line.Substring(2, 1) = "_" Then
                        ' dealing with some captions
                        mnemonic = Strings.Utility.AfterFirst(Strings.Utility.BeforeFirst(line, "="), "_")
                        AddFixedCaption(_selectedMemberState, line.Substring(0, 2).ToUpper(System.Globalization.CultureInfo.InvariantCulture), mnemonic, key)
                    Else
                        Dim caption As String = Strings.Utility.BeforeFirst(line, "=")
                        AddFixedCaption(_selectedMemberState, "*", caption, key)
                    End If
                Loop
            End If
            Me.BackColor = formBackColor
            imgCopyRight.BackColor = formBackColor
            txtUsername.ForeColor = textForeColor
            txtPassword.ForeColor = textForeColor
            lblUserName.ForeColor = textForeColor
            lblPassword.ForeColor = textForeColor
            optCn8.ForeColor = textForeColor
            optIdep.ForeColor = textForeColor
            txtUsername.BackColor = backGndColor
            txtPassword.BackColor = backGndColor
            For Each ctrl As Gui.Controls.FlatRadioButton In grpMemberStates.Controls
                ctrl.ForeColor = textForeColor
            Next
        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        Finally
            ' Closing in Finally releases the file even when parsing fails part way.
            If sr IsNot Nothing Then sr.Close() : sr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Turns a Color.ini value into a colour. "&amp;&amp;" collapses to "&amp;"; a value starting
    ''' "&amp;H" is read as hexadecimal, otherwise as octal with any "F" removed; the "&amp;" and
    ''' "H" marks are stripped before parsing. FromWin32 reads the integer as 0x00BBGGRR, so
    ''' "&amp;H000000FF&amp;" becomes 0xFF, which is red. An unparsable value gives a fixed fallback
    ''' colour.
    ''' </summary>
    Private Shared Function ToColor(ByVal value As String) As Color
        Try
            value = value.Replace("&&", "&")
            Dim radix As Integer
            If value.StartsWith("&H") Then
                radix = 16
            Else
                radix = 8
                value = value.Replace("F", String.Empty)
            End If
            value = value.Replace("&", String.Empty)
            value = value.Replace("H", String.Empty)
            Return System.Drawing.ColorTranslator.FromWin32(Convert.ToInt32(value, radix))

        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw
            Return ColorTranslator.FromHtml("#EAA98D")

        End Try
    End Function

    ''' <summary>
    ''' The Static locals keep their values between calls on this form. A call more than a minute
    ''' after lastRun starts a new window with failCount = 1 and returns False, and calls inside the
    ''' window add one each. lastRun moves only when a window starts, so after the first keystroke,
    ''' 41 more within that minute return True.
    ''' </summary>
    Private Function MaxRetriesExceeded() As Boolean
        Static lastRun As New DateTime
        Static failCount As Integer
        Dim thisRun As DateTime = DateTime.Now
        If thisRun > lastRun.AddMinutes(1) Then
            failCount = 1
            lastRun = thisRun
            Return False
        End If

        failCount += 1
        Return failCount >= 42
    End Function

    ''' <summary>
    ''' Caption table keyed by mnemonic + member state + language code, for example "UserNameATDE";
    ''' "*" as the language marks a caption for any language of that state.
    ''' </summary>
    Private _fixedCaptions As Hashtable
    ''' <summary>
    ''' Built-in captions; they must be loaded before GetColorIni runs, because AddFixedCaption
    ''' keeps entries already present.
    ''' </summary>
    Private Sub InitialiseFixedCaption()
        _fixedCaptions = New Hashtable
        With _fixedCaptions
            .Add("UserNameATDE", "Benutzername")
            .Add("UserNameATEN", "User Name")
            .Add("UserNameBEDE", "Benutzername")
            .Add("UserNameBEEN", "User Name")
            .Add("UserNameBEFR", "Nom de l'utilisateur")
            .Add("UserNameBENL", "Naam Gebruiker")
            .Add("UserNameDKDA", "Bruger-ID")
            .Add("UserNameDKEN", "User Name")
            .Add("UserNameFIEN", "User Name")
            .Add("UserNameFIFI", "Käyttäjä")
            .Add("UserNameFREN", "User Name")
            .Add("UserNameFRFR", "Nom Utilisateur")
            .Add("UserNameIEEN", "User Name")
            .Add("UserNameLUDE", "Benutzer-Name")
            .Add("UserNameLUEN", "User name")
            .Add("UserNameLUFR", "Nom de l'utilisateur")
            .Add("UserNameLULU", "Numm")
            .Add("UserNamePTEN", "User Name")
            .Add("UserNamePTPT", "Nome do utilizador")
            .Add("UserNameSEEN", "User Name")
            .Add("UserNameSESV", "Användarnamn")

            .Add("PasswordATDE", "Schlüsselwort")
            .Add("PasswordATEN", "Password")
            .Add("PasswordBEDE", "Schlüsselwort")
            .Add("PasswordBEEN", "Password")
            .Add("PasswordBEFR", "Mot de passe")
            .Add("PasswordBENL", "Wachtwoord")
            .Add("PasswordDKDA", "Passwordet")
            .Add("PasswordDKEN", "Password")
            .Add("PasswordFIEN", "Password")
            .Add("PasswordFIFI", "Salasana")
            .Add("PasswordFREN", "Password")
            .Add("PasswordFRFR", "Mot De Passe")
            .Add("PasswordIEEN", "Password")
            .Add("PasswordLUDE", "Schlüsselwort")
            .Add("PasswordLUEN", "Password")
            .Add("PasswordLUFR", "Mot de passe")
            .Add("PasswordLULU", "Passwuert")
            .Add("PasswordPTEN", "Password")
            .Add("PasswordPTPT", "Senha")
            .Add("PasswordSEEN", "Password")
            .Add("PasswordSESV", "Lösenord")

            .Add("CancelATDE", "&Abbrechen")
            .Add("CancelATEN", "&Cancel")
            .Add("CancelBEDE", "&Abbrechen")
            .Add("CancelBEEN", "&Cancel")
            .Add("CancelBEFR", "Annuler")
            .Add("CancelBENL", "&Annuleer")
            .Add("CancelDKDA", "&Annuller")
            .Add("CancelDKEN", "&Cancel")
            .Add("CancelFIEN", "&Cancel")
            .Add("CancelFIFI", "&Peruuta")
            .Add("CancelFREN", "&Cancel")
            .Add("CancelFRFR", "&Annulation")
            .Add("CancelIEEN", "&Cancel")
            .Add("CancelLUDE", "&Abbrechen")
            .Add("CancelLUEN", "&Cancel ")
            .Add("CancelLUFR", "A&nnuler")
            .Add("CancelLULU", "&Annuléieren")
            .Add("CancelPTEN", "&Cancel")
            .Add("CancelPTPT", "&Cancelar")
            .Add("CancelSEEN", "&Cancel")
            .Add("CancelSESV", "&Avbryt")

            .Add("Cn8ATDE", "KN&8")
            .Add("Cn8ATEN", "CN&8")
            .Add("Cn8BEDE", "KN&8")
            .Add("Cn8BEEN", "CN&8")
            .Add("Cn8BEFR", "NC&8")
            .Add("Cn8BENL", "GN&8")
            .Add("Cn8DKDA", "KN&8")
            .Add("Cn8DKEN", "CN&8")
            .Add("Cn8FIEN", "CN&8")
            .Add("Cn8FIFI", "CN&8")
            .Add("Cn8FREN", "CN&8")
            .Add("Cn8FRFR", "NC&8")
            .Add("Cn8IEEN", "CN&8")
            .Add("Cn8LUDE", "KN&8")
            .Add("Cn8LUEN", "CN&8")
            .Add("Cn8LUFR", "NC&8")
            .Add("Cn8LULU", "KN&8")
            .Add("Cn8PTEN", "CN&8")
            .Add("Cn8PTPT", "NC&8")
            .Add("Cn8SEEN", "CN&8")
            .Add("Cn8SESV", "CN&8")

            .Add("Cn8LanguageLUDE", "KN8 Sprache")
            .Add("Cn8LanguageLUFR", "Langue NC8")
            .Add("Cn8LanguageLUEN", "CN8 Language")
            .Add("Cn8LanguageLULU", "KN8 Sprooch")
        End With
    End Sub
    ''' <summary>
    ''' Existing keys are kept, so built-in captions take precedence over Color.ini, and the first
    ''' Color.ini line for a key wins over later ones.
    ''' </summary>
    Private Sub AddFixedCaption(ByVal MemberState As String, ByVal Language As String, ByVal Mnemonic As String, ByVal Value As String)
        If Not _fixedCaptions.Contains(Mnemonic + MemberState + Language) Then
            _fixedCaptions(Mnemonic + MemberState + Language) = Value
        End If
    End Sub
    Private Function GetFixedCaption(ByVal MemberState As String, ByVal Language As String, ByVal Mnemonic As String) As String
        Return GetFixedCaption(MemberState, Language, Mnemonic, Nothing)
    End Function
    ''' <summary>
    ''' Looks up the exact language first, then the "*" entry for the member state, then the
    ''' default, and finally the mnemonic itself. For example, ("LU", "EN", "Cn8Language",
    ''' String.Empty) returns "CN8 Language", while "AT" with no Color.ini entry returns
    ''' String.Empty.
    ''' </summary>
    Private Function GetFixedCaption(ByVal MemberState As String, ByVal Language As String, ByVal Mnemonic As String, ByVal defaultValue As String) As String
        If _fixedCaptions.Contains(Mnemonic + MemberState + Language) Then
            Return _fixedCaptions(Mnemonic + MemberState + Language).ToString
        ElseIf _fixedCaptions.Contains(Mnemonic + MemberState + "*") Then
            Return _fixedCaptions(Mnemonic + MemberState + "*").ToString
        Else
            If defaultValue Is Nothing Then
                Return Mnemonic
            Else
                Return defaultValue
            End If
        End If
    End Function

    ''' <summary>
    ''' Ensures Passed reads False after the user cancels.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        _passed = False
    End Sub

    ''' <summary>
    ''' Both options share this handler, so switching between CN8 and IDEP re-validates the login.
    ''' </summary>
    Private Sub optCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optIdep.CheckedChanged, optCn8.CheckedChanged
        CheckIfAllIsOk()
    End Sub

End Class
End Namespace
