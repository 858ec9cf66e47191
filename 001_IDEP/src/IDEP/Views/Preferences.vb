' Preferences dialog that loads stored settings and field colours into checkboxes and
' colour-preview labels, lets the user pick colours through one shared colour dialog, and on OK
' writes everything back to the settings and to the grid and field colour tables. OnSetupForm must
' run first, because it creates the settings objects and the three runtime background labels that
' HasChanges, OnOkClick and the click handlers read. HasChanges compares the stored values with
' the controls and records in _listsAffected whether list display is affected. OnOkClick calls it
' before overwriting the stored values so that the flag reflects the user's edits. Closing with
' Cancel asks for confirmation while differences remain.
Option Strict On
Option Explicit On

Imports IDEP.Settings
Imports System.ComponentModel

Namespace IDEP.Views
Public Class Preferences
    Inherits ViewX.ManagedForm

    ''' <summary>
    ''' The icon and fixed border are set after InitializeComponent, so they take precedence over
    ''' any designer values.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        SetIcon(MenuHandling.ImageIndex.Settings)
        MyBase.FormBorderStyle = FormBorderStyle.FixedSingle
    End Sub

#Region "Properties"

    ''' <summary>
    ''' True once HasChanges or OnOkClick has found a difference that affects list display: currency
    ''' code, centering, colouring, the text or background colours, or the local toolbar. Nothing in
    ''' this form sets it back to False.
    ''' </summary>
    Public ReadOnly Property ListsAffected() As Boolean
        Get
            Return _listsAffected
        End Get
    End Property

    ''' <summary>
    ''' These Setting properties read the checkbox state directly, so they return the user's choice
    ''' whether or not OK was pressed.
    ''' </summary>
    Public ReadOnly Property AutomaticTabSetting() As Boolean
        Get
            Return chkAutoTab.Checked
        End Get
    End Property

    Public ReadOnly Property EnterAsTabSetting() As Boolean
        Get
            Return chkEnterAsTab.Checked
        End Get
    End Property

    Public ReadOnly Property SwitchWorkAreaSetting() As Boolean
        Get
            Return chkSwitchWorkspace.Checked
        End Get
    End Property

    Public ReadOnly Property LocalToolBarSetting() As Boolean
        Get
            Return chkLocalToolBar.Checked
        End Get
    End Property

    Public ReadOnly Property CenteringSetting() As Boolean
        Get
            Return chkCentering.Checked
        End Get
    End Property

    Public ReadOnly Property AutoCloseCn8Setting() As Boolean
        Get
            Return chkAutoCloseCn8.Checked
        End Get
    End Property

    Public ReadOnly Property CompleteCn8Setting() As Boolean
        Get
            Return chkCompleteCn8.Checked
        End Get
    End Property

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Packs a colour as R + G*256 + B*65536, the blue-green-red integer layout that
    ''' ColorDialog.CustomColors expects, and drops alpha. For example, R=255, G=128, B=0 gives 255
    ''' + 32768 + 0 = 33023.
    ''' </summary>
    Private Shared Function ToInt32(ByVal clr As Color) As Integer
        Return clr.R + CInt(clr.G * 256.0) + CInt(clr.B * 65536.0)
    End Function

    Protected Overrides Sub OnSetupForm()
        ViewX.Manager.CenterForm(Me)

        ' A new settings object is created on each setup, and HasChanges and OnOkClick both
        ' compare against and write to this instance.
        _preferences = New Settings.Preferences()

        chkUseCurrencyCode.Checked = _preferences.UseCurrencyCode

        chkUseColoring.Checked = _preferences.UseColoring
        chkCentering.Checked = _preferences.Centering

        ' The three status labels preview the list text colours through ForeColor. Their BackColor
        ' is replaced at the end of setup with the list background colours.
        lblApprovedColor.ForeColor = _preferences.ApprovedColor
        lblSentColor.ForeColor = _preferences.SentColor
        lblArchivedColor.ForeColor = _preferences.ArchivedColor

        lblApprovedColor.BackColor = Gui.Grid.ListGrid.DefaultBackgroundColor
        lblSentColor.BackColor = Gui.Grid.ListGrid.DefaultBackgroundColor
        lblArchivedColor.BackColor = Gui.Grid.ListGrid.DefaultBackgroundColor

        ' Field colours are previewed through BackColor, unlike the status labels.
        _colours = New FieldColours()
        lblOptionalFieldColor.BackColor = _colours.OptionalFieldColor
        lblEmptyFieldColor.BackColor = _colours.EmptyFieldColor
        lblCorrectFieldColor.BackColor = _colours.CorrectFieldColor
        lblInvalidFieldColor.BackColor = _colours.InvalidFieldColor

        dlgColor.AnyColor = True
        dlgColor.AllowFullOpen = True
        dlgColor.FullOpen = True

        ' Seeds the dialog's custom palette with the default colours so the user can pick them
        ' again, each converted with ToInt32.
        dlgColor.CustomColors = New Integer() { _
            ToInt32(FieldColours.DefaultOptionalColor), _
            ToInt32(FieldColours.DefaultEmptyColor), _
            ToInt32(FieldColours.DefaultCorrectColor), _
            ToInt32(FieldColours.DefaultInvalidColor), _
            ToInt32(Gui.Grid.ListGrid.DefaultTextColor), _
            ToInt32(Settings.Preferences.DefaultArchivedColor), _
            ToInt32(Gui.Grid.ListGrid.DefaultBackgroundColor), _
            ToInt32(Gui.Grid.ListGrid.DefaultAlternatingColor), _
            ToInt32(Gui.Grid.ListGrid.DefaultEmptyBackgroundColor)}

        ' Removes the info label when its text is marked as not applicable.
        If Localisation.ResourceManager.NotApplicable(lblColorsInfo.Text) Then
            tpgColors.Controls.Remove(lblColorsInfo)
        End If

        chkUseWorkArea.Checked = _preferences.UseWorkArea
        chkSwitchWorkspace.Checked = _preferences.SwitchWorkArea
        chkAutoCloseCn8.Checked = _preferences.AutoCloseCn8
        ' When the caption is the literal marker $OMIT$, the checkbox is removed from the form and
        ' both it and the stored value are forced to False. HasChanges then finds no difference
        ' for this setting.
        If chkCompleteCn8.Text = "$OMIT$" Then
            chkCompleteCn8.Visible = False
            chkCompleteCn8.Parent.Controls.Remove(chkCompleteCn8)
            chkCompleteCn8.Checked = False
            _preferences.CompleteCn8 = False
        Else
            chkCompleteCn8.Checked = _preferences.CompleteCn8
        End If

        If Localisation.ResourceManager.NotApplicable(lblWorkareaInfo.Text) Then
            tpgColors.Controls.Remove(lblWorkareaInfo)
        End If

        chkEnterAsTab.Checked = _preferences.EnterAsTab
        chkLocalToolBar.Checked = _preferences.LocalToolBar
        chkAutomaticBackup.Checked = _preferences.AutomaticBackup
        chkDontRemindBackup.Checked = _preferences.DontRemindBackup
        Dim messageRemindBackup As String = Localisation.ResourceManager.GetMessage("RemindBackup")
        ' Hides the checkbox when the reminder message lookup comes back empty or as its own key.
        If String.IsNullOrEmpty(messageRemindBackup) OrElse messageRemindBackup = "RemindBackup" Then
            chkDontRemindBackup.Visible = False
        End If

        Dim msgBackupSize As String = Localisation.ResourceManager.GetCaption("BackupSize")
        ' The default of 1 keeps automatic backup visible when no BackupSize caption is
        ' translated. A configured value of zero or less hides the checkbox.
        Dim nBackupSize As Integer = 1
        If Not Localisation.ResourceManager.NoTranslation(msgBackupSize) AndAlso msgBackupSize.Length > 0 Then
            nBackupSize = Jalvedor.Alternative.ToInt32(msgBackupSize)
        End If

        If nBackupSize <= 0 Then
            chkAutomaticBackup.Visible = False
        End If

        chkAutoTab.Checked = _preferences.AutomaticTab

        ' Each button is shrunk to its text and then given 10 extra pixels.
        btnColorDefaults.ShrinkToFit() : With btnColorDefaults : .Width += 10 : End With
        btnFieldColorDefaults.ShrinkToFit() : With btnFieldColorDefaults : .Width += 10 : End With

        ' The Tag is set before the layout pass, which runs first on the tab control and then on
        ' the whole form.
        tpgWorkarea.Tag = "^"
        Gui.LayoutManager.ShrinkToFit(tabPreferences)
        ShrinkToFit(False)
        tabPreferences.Dock = DockStyle.Fill

        ' Stacks the status labels, placing each one label height below the previous one.
        lblSentColor.Top = lblApprovedColor.Top + lblSentColor.Height
        lblArchivedColor.Top = lblSentColor.Top + lblArchivedColor.Height
        ' The status labels keep the left half for text-colour previews. For example, a width of
        ' 200 gives halfWidth 100, so the background labels start 100 pixels further right.
        Dim halfWidth As Integer = lblApprovedColor.Width \ 2
        lblApprovedColor.Width = halfWidth : lblSentColor.Width = halfWidth : lblArchivedColor.Width = halfWidth

        Dim colourLeft As Integer = lblApprovedColor.Left + halfWidth
        Dim i As Integer
        Dim msgColour As String
        ' Builds three background-colour labels beside the status labels, one row each at Top + i
        ' * Height.
        For i = 0 To 2
            lblListColour(i) = New Label()
            lblListColour(i).Size = New Size(halfWidth, lblApprovedColor.Height)
            lblListColour(i).Location = New Point(colourLeft, lblApprovedColor.Top + i * lblApprovedColor.Height)
            lblListColour(i).Name = "BackgroundColour" & CStr(i + 1)
            msgColour = Localisation.ResourceManager.GetCaption(lblListColour(i).Name, MyBase.ContextName)
            If Localisation.ResourceManager.NoTranslation(msgColour) Then
                ' Fallback caption used when no translation exists for the label name.
                msgColour = "Hintergrund " & CStr(i + 1)
            End If
            lblListColour(i).Text = msgColour
            lblListColour(i).TextAlign = ContentAlignment.MiddleRight
            tpgColors.Controls.Add(lblListColour(i))
            lblListColour(i).ForeColor = Gui.Grid.ListGrid.DefaultTextColor
            ' The initial background comes from the indexed stored list colour i.
            ' ListColorLabelClicked is attached here because these labels exist only at runtime.
            lblListColour(i).BackColor = _preferences(i)
            AddHandler lblListColour(i).Click, AddressOf Me.ListColorLabelClicked
        Next i

        ' Shows the text colours on list backgrounds: approved and archived on background 1, sent
        ' on background 2. ListColorLabelClicked and btnColorDefaults repeat the same mapping.
        lblApprovedColor.BackColor = lblListColour(0).BackColor
        lblSentColor.BackColor = lblListColour(1).BackColor
        lblArchivedColor.BackColor = lblListColour(0).BackColor
    End Sub

    ''' <summary>
    ''' Checks the list-affecting settings first and the rest afterwards, returning at the first
    ''' difference. Because every list-affecting check comes before the others, _listsAffected is
    ''' set whenever any of them differs. Color.Equals also compares how a colour was created, named
    ''' or ARGB, so colours that look identical can still count as different.
    ''' </summary>
    Private Function HasChanges() As Boolean
        If _preferences.UseCurrencyCode <> chkUseCurrencyCode.Checked Then
            _listsAffected = True
            Return True
        End If

        If _preferences.Centering <> chkCentering.Checked Then
            _listsAffected = True
            Return True
        End If

        If _preferences.UseColoring <> chkUseColoring.Checked Then
            _listsAffected = True
            Return True
        End If
        If Not _preferences.ApprovedColor.Equals(lblApprovedColor.ForeColor) Then
            _listsAffected = True
            Return True
        End If
        If Not _preferences.SentColor.Equals(lblSentColor.ForeColor) Then
            _listsAffected = True
            Return True
        End If
        If Not _preferences.ArchivedColor.Equals(lblArchivedColor.ForeColor) Then
            _listsAffected = True
            Return True
        End If
        Dim i As Integer
        For i = 0 To 2
            If Not _preferences(i).Equals(lblListColour(i).BackColor) Then
                _listsAffected = True
                Return True
            End If
        Next i

        If _preferences.LocalToolBar <> chkLocalToolBar.Checked Then
            _listsAffected = True
            Return True
        End If
        ' From here on, a difference only marks the form as changed and leaves _listsAffected
        ' alone.
        If _preferences.UseWorkArea <> chkUseWorkArea.Checked Then
            Return True
        End If

        If _preferences.SwitchWorkArea <> chkSwitchWorkspace.Checked Then
            Return True
        End If

        If _preferences.AutoCloseCn8 <> chkAutoCloseCn8.Checked Then
            Return True
        End If

        If _preferences.CompleteCn8 <> chkCompleteCn8.Checked Then
            Return True
        End If

        If _preferences.AutomaticTab <> chkAutoTab.Checked Then
            Return True
        End If

        If _preferences.EnterAsTab <> chkEnterAsTab.Checked Then
            Return True
        End If

        If _preferences.AutomaticBackup <> chkAutomaticBackup.Checked Then
            Return True
        End If

        If _preferences.DontRemindBackup <> chkDontRemindBackup.Checked Then
            Return True
        End If

        If Not _colours.OptionalFieldColor.Equals(lblOptionalFieldColor.BackColor) Then
            Return True
        End If
        If Not _colours.EmptyFieldColor.Equals(lblEmptyFieldColor.BackColor) Then
            Return True
        End If
        If Not _colours.CorrectFieldColor.Equals(lblCorrectFieldColor.BackColor) Then
            Return True
        End If
        If Not _colours.InvalidFieldColor.Equals(lblInvalidFieldColor.BackColor) Then
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnOkClick()
        ' Called for its side effect on _listsAffected. It must run before the assignments below,
        ' because after them the stored values match the controls and no difference would be
        ' found.
        HasChanges()
        'Colours
        _preferences.UseCurrencyCode = chkUseCurrencyCode.Checked
        _preferences.Centering = chkCentering.Checked

        _preferences.UseColoring = chkUseColoring.Checked
        _preferences.Centering = chkCentering.Checked

        _preferences.ApprovedColor = lblApprovedColor.ForeColor
        _preferences.SentColor = lblSentColor.ForeColor
        _preferences.ArchivedColor = lblArchivedColor.ForeColor

        Dim colourIndex As Integer
        ' Writes each list background both to the settings and to ListGrid.ListColour. The
        ' comparison repeats the HasChanges check for these three colours.
        For colourIndex = 0 To 2
            If Not _preferences(colourIndex).Equals(lblListColour(colourIndex).BackColor) Then
                _listsAffected = True
            End If
            _preferences(colourIndex) = lblListColour(colourIndex).BackColor
            Gui.Grid.ListGrid.ListColour(colourIndex) = lblListColour(colourIndex).BackColor
        Next

        _preferences.UseWorkArea = chkUseWorkArea.Checked
        _preferences.SwitchWorkArea = chkSwitchWorkspace.Checked
        _preferences.AutoCloseCn8 = chkAutoCloseCn8.Checked
        _preferences.CompleteCn8 = chkCompleteCn8.Checked

        'Key preferences
        _preferences.EnterAsTab = chkEnterAsTab.Checked
        _preferences.AutomaticTab = chkAutoTab.Checked
        _preferences.LocalToolBar = chkLocalToolBar.Checked

        'Field colours
        _colours.OptionalFieldColor = lblOptionalFieldColor.BackColor
        _colours.EmptyFieldColor = lblEmptyFieldColor.BackColor
        _colours.CorrectFieldColor = lblCorrectFieldColor.BackColor
        _colours.InvalidFieldColor = lblInvalidFieldColor.BackColor

        ' Pushes the field colours into the shared Gui.Colours table as well as into the stored
        ' field colours.
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional) = lblOptionalFieldColor.BackColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Empty) = lblEmptyFieldColor.BackColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct) = lblCorrectFieldColor.BackColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid) = lblInvalidFieldColor.BackColor

        'Backup preferences
        _preferences.AutomaticBackup = chkAutomaticBackup.Checked
        _preferences.DontRemindBackup = chkDontRemindBackup.Checked

    End Sub

#End Region

#Region "Tabs Support"

    Private Sub Preferences_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        ' Only a Cancel close with unsaved differences prompts the user. If they do not confirm,
        ' e.Cancel keeps the form open, while an OK close skips the check.
        If DialogResult = DialogResult.Cancel AndAlso HasChanges() Then
            e.Cancel = Not Localisation.Message.Confirm("ConfirmCancel", Text)
        End If
    End Sub

#Region "Layout"
    ''' <summary>
    ''' Field colour labels are edited through BackColor. The dialog opens at the current colour,
    ''' and cancelling it leaves the label unchanged.
    ''' </summary>
    Private Sub FieldColorLabelClicked(ByVal sender As Object, ByVal e As EventArgs) Handles lblOptionalFieldColor.Click, lblEmptyFieldColor.Click, lblCorrectFieldColor.Click, lblInvalidFieldColor.Click
        Dim labelText As Label = CType(sender, Label)
        dlgColor.Color = labelText.BackColor
        If dlgColor.ShowDialog(Me) = DialogResult.OK Then
            labelText.BackColor = dlgColor.Color
        End If
    End Sub

    ''' <summary>
    ''' Resets only the preview labels; the stored field colours change only on OK.
    ''' </summary>
    Private Sub btnFieldColorDefaults_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFieldColorDefaults.Click
        lblOptionalFieldColor.BackColor = FieldColours.DefaultOptionalColor
        lblEmptyFieldColor.BackColor = FieldColours.DefaultEmptyColor
        lblCorrectFieldColor.BackColor = FieldColours.DefaultCorrectColor
        lblInvalidFieldColor.BackColor = FieldColours.DefaultInvalidColor
    End Sub

    ''' <summary>
    ''' Status labels are edited through ForeColor, which is their text colour.
    ''' </summary>
    Private Sub ColorLabelClicked(ByVal sender As Object, ByVal e As EventArgs) Handles lblApprovedColor.Click, lblSentColor.Click, lblArchivedColor.Click
        Dim labelText As Label = CType(sender, Label)
        dlgColor.Color = labelText.ForeColor
        If dlgColor.ShowDialog(Me) = DialogResult.OK Then
            labelText.ForeColor = dlgColor.Color
        End If
    End Sub

    ''' <summary>
    ''' Attached at runtime in OnSetupForm. After a change it re-syncs the status label backgrounds
    ''' to the new list backgrounds.
    ''' </summary>
    Private Sub ListColorLabelClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim labelText As Label = CType(sender, Label)
        dlgColor.Color = labelText.BackColor
        If dlgColor.ShowDialog(Me) = DialogResult.OK Then
            labelText.BackColor = dlgColor.Color
            lblApprovedColor.BackColor = lblListColour(0).BackColor
            lblSentColor.BackColor = lblListColour(1).BackColor
            lblArchivedColor.BackColor = lblListColour(0).BackColor
        End If
    End Sub

    ''' <summary>
    ''' Restores the list defaults in the previews only and also ticks the currency code checkbox;
    ''' nothing is stored until OK.
    ''' </summary>
    Private Sub btnColorDefaults_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnColorDefaults.Click
        lblListColour(0).BackColor = Gui.Grid.ListGrid.DefaultBackgroundColor
        lblListColour(1).BackColor = Gui.Grid.ListGrid.DefaultAlternatingColor
        lblListColour(2).BackColor = Gui.Grid.ListGrid.DefaultEmptyBackgroundColor
        lblApprovedColor.BackColor = lblListColour(0).BackColor
        lblSentColor.BackColor = lblListColour(1).BackColor
        lblArchivedColor.BackColor = lblListColour(0).BackColor
        lblApprovedColor.ForeColor = Gui.Grid.ListGrid.DefaultTextColor
        lblSentColor.ForeColor = Gui.Grid.ListGrid.DefaultTextColor
        lblArchivedColor.ForeColor = Settings.Preferences.DefaultArchivedColor
        chkUseCurrencyCode.Checked = True
    End Sub
#End Region

    ''' <summary>
    ''' Uses the selected tab's control name as the help topic when such a topic exists, and
    ''' otherwise the topic passed in.
    ''' </summary>
    Protected Overrides Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)
        'If selected tab has own topic, display it
        Dim currentTab As String = GetControlName(tabPreferences.SelectedTab)

        If HelpSupport.Utility.TopicExists(currentTab) Then
            MyBase.ShowHelpTopic(currentTab, bookmark)
        Else
            MyBase.ShowHelpTopic(topic, bookmark)
        End If
    End Sub
#End Region

#Region " Fields "
    ''' <summary>
    ''' Created in OnSetupForm, with an index of 0 to 2 giving the list background colours.
    ''' </summary>
    Private _preferences As Settings.Preferences
    Private _colours As FieldColours
    Private _listsAffected As Boolean
    ''' <summary>
    ''' The upper bound 3 gives four slots, of which indices 0 to 2 are filled in OnSetupForm and
    ''' read elsewhere.
    ''' </summary>
    Private lblListColour(3) As Label
#End Region
End Class
End Namespace
