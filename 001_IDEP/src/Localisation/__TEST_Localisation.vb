Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Localisation
''' <summary>Basic Constants</summary>
Public NotInheritable Class Constants
    ''' <summary>Default Yes</summary>
    Private Shared _yes As String

    ''' <summary>Default No</summary>
    Private Shared _no As String

    ''' <summary>Default Yes</summary>
    Public Shared ReadOnly Property Yes As String
        Get
            ' Nothing until Initialise has run.
            Return _yes
        End Get
    End Property

    ''' <summary>Default No</summary>
    Public Shared ReadOnly Property No As String
        Get
            Return _no
        End Get
    End Property

    ''' <summary>Tabular yes/no</summary>
    ''' <param name="value">Boolean value</param>
    ''' <returns>Yes/No</returns>
    Public Shared Function YesNo(value As Boolean) As String

        If value Then
            Return _yes

        Else
            Return _no

        End If

    End Function

    ''' <summary>Init</summary>
    Public Shared Sub Initialise()
        ' Both captions are looked up in the YesNo context. YesNo returns Nothing for either value
        ' until this has run.
        _yes = ResourceManager.GetCaptionUI(Localisation.Mnemonics.Yes, Localisation.Mnemonics.YesNoContext)
        _no = ResourceManager.GetCaptionUI(Localisation.Mnemonics.No, Localisation.Mnemonics.YesNoContext)

    End Sub

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
        ' Constants
    End Sub
End Class

''' <summary>
''' Binds one dialog's mnemonic context to its ToolTip and HelpProvider. Either component may be
''' Nothing; the matching setter then does nothing.
''' </summary>
Public NotInheritable Class Helper
    ''' <summary>Help Provider</summary>
    Private _helpProvider As HelpProvider
    ''' <summary>Tooltip</summary>
    Private _toolTip As ToolTip
    ''' <summary>Dialog name</summary>
    Private _contextName As String

    ''' <summary>Default constructor</summary>
    ''' <param name="contextName">Context name for mnemonics in the configuration file</param>
    ''' <param name="toolTip">ToolTip component</param>
    ''' <param name="helpProvider">Help provider component</param>
    Public Sub New(contextName As String, toolTip As ToolTip, helpProvider As HelpProvider)
        _contextName = contextName
        _toolTip = toolTip
        _helpProvider = helpProvider

    End Sub

#Region "Properties"

    ''' <summary>Debug mode</summary>
    Private _debug As Boolean

    ''' <summary>Debug mode</summary>
    ''' <value>Debug switch</value>
    Public Property Debug As Boolean
        Get
            Return _debug
        End Get
        Set(value As Boolean)
            _debug = value
        End Set
    End Property

#End Region

    ''' <summary>Set initialise the HelpProvider using keys form the resource file</summary>
    ''' <param name="control">Control to be assigned</param>
    ''' <param name="mnemonic">Help mnemonic</param>
    Public Sub SetHelp(control As Control, mnemonic As String)
        ' Dependend on the definitions in the app.config every one has to be called diffently:
        If _helpProvider IsNot Nothing Then

            ' The first two characters choose the kind: "@T" topic keyword, "@K" index keyword,
            ' "@P" plain popup text. The rest is the value, e.g. "@Kprinting" gives keyword
            ' "printing". Strings of two characters or fewer, or with any other prefix, leave the
            ' control without help.
            Dim helpString As String = ResourceManager.GetHelpString(mnemonic, _contextName)

            With _helpProvider
                If helpString IsNot Nothing AndAlso
                   helpString.Length > 2 Then

                    Select Case helpString.Substring(0, 2)
                        Case "@T"
                            ' Topic
                            .SetHelpKeyword(control, helpString.Substring(2))
                            .SetHelpNavigator(control, HelpNavigator.Topic)
                            .SetShowHelp(control, True)

                        Case "@K"
                            .SetHelpKeyword(control, helpString.Substring(2))
                            .SetHelpNavigator(control, HelpNavigator.KeywordIndex)
                            .SetShowHelp(control, True)

                        Case "@P"
                            ' P for Plain
                            .SetHelpString(control, helpString.Substring(2))
                            .SetShowHelp(control, True)

                    End Select

                End If

            End With

        End If

    End Sub

    ''' <summary>Set initialise the Tooltip using keys form the resource file</summary>
    ''' <param name="control">Control to be assigned</param>
    ''' <param name="mnemonic">ToolTip mnemonic</param>
    Public Sub SetToolTip(control As Control, mnemonic As String)

        ' Nothing happens when no ToolTip was given.
        If _toolTip IsNot Nothing Then
            Dim toolTipText As String = ResourceManager.GetToolTip(mnemonic, _contextName)

            ' In debug mode the lookup key is always shown, even when the text is missing.
            ' Example: text "Save file", mnemonic "Save" and context "Main" give "Save
            ' file<Save-Main>"; a missing text gives "<Save-Main>".
            If _debug Then
                SetToolTip(_toolTip, control, String.Format(CultureInfo.InvariantCulture, "{2}<{0}-{1}>", mnemonic, _contextName, toolTipText))

            ElseIf toolTipText IsNot Nothing Then
                SetToolTip(_toolTip, control, toolTipText)

            End If
        End If

    End Sub

    ''' <summary>Set tooltip on any control</summary>
    ''' <param name="toolTip">ToolTip container</param>
    ''' <param name="control">Control to be set</param>
    ''' <param name="toolTipText">Text to be eb displayed</param>
    Public Shared Sub SetToolTip(toolTip As ToolTip, control As Control, toolTipText As String)

        ' The direct children of a UserControl get the same text, so hovering any inner part shows
        ' it. Deeper descendants are not set.
        If toolTip IsNot Nothing AndAlso control IsNot Nothing Then
            toolTip.SetToolTip(control, toolTipText)

            If TypeOf control Is UserControl Then
                For Each c As Control In control.Controls
                    toolTip.SetToolTip(c, toolTipText)

                Next

            End If
        End If

    End Sub

    ''' <summary>Set ToolTip and HelpProvider</summary>
    ''' <param name="control">Control to be assigned</param>
    ''' <param name="mnemonic">ToolTip mnemonic</param>
    Public Sub SetToolTipAndHelp(control As Control, mnemonic As String)

        If control IsNot Nothing Then
            ' A VB string compared to Nothing is also True when empty, so the length test only
            ' repeats that check.
            If mnemonic = Nothing OrElse
               mnemonic.Length = 0 Then
                If TypeOf control Is DataGrid Then
                    mnemonic = _contextName

                Else
                    ' Control names are expected to start with a three-letter prefix, e.g.
                    ' "btnSave" gives "Save". Names shorter than three characters make Substring
                    ' throw.
                    mnemonic = control.Name.Substring(3)

                End If
            End If

            SetToolTip(control, mnemonic)
            SetHelp(control, mnemonic)
        End If
    End Sub
End Class

''' <summary><para>Messaging Facility</para></summary>
Public NotInheritable Class Message
    ' Strings
    Private Const DEFAULT_CAPTION As String = "IDEP.NET #{0}"

    ''' <summary>Default caption when the calling prog didn't set the message caption</summary>
    Private Shared _messageCaption As String = DEFAULT_CAPTION

    Private Shared _topMost As Boolean

    ''' <summary>
    ''' Nothing until Initialise has run.
    ''' </summary>
    Private Shared _confirmButtons As String()
    Private Shared _okButtons As String()

    ''' <summary>Newline indicator</summary>
    Private Const NEWLINE_MARKER As Char = "#"c

    ''' <summary>Initialise</summary>
    ''' <param name="messageCaption">MessageBox's caption. Use {0} to indicate the current messagenumber</param>
    Public Shared Sub Initialise(messageCaption As String)
        ' The "@" prefix makes Show resolve these to captions in the Button context. Show
        ' overwrites the array entries in place, so after first use these shared arrays hold the
        ' resolved captions.
        _confirmButtons = New String() {Mnemonics.DialogYes, Mnemonics.DialogNo}
        _okButtons = New String() {Mnemonics.DialogOk}

        ' The caption must contain {0} for the message number. If it is missing, "  #{0}" is
        ' appended; the doubled braces keep it literal. Example: "Survey" becomes "Survey  #{0}",
        ' shown as "Survey  #42".
        If messageCaption Is Nothing Then
            _messageCaption = DEFAULT_CAPTION

        ElseIf messageCaption.IndexOf("{0}") < 0 Then
            _messageCaption = String.Format(CultureInfo.InvariantCulture, "{0}  #{{0}}", messageCaption)

        Else
            _messageCaption = messageCaption

        End If

    End Sub

#Region "Properties"

    ''' <summary>TopMost</summary>
    Public Shared Property TopMost As Boolean
        Get
            Return _topMost
        End Get
        Set(value As Boolean)
            _topMost = value
        End Set
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>Formatted message</summary>
    Private Shared Function FormatMessage(mnemonic As String, ByRef number As Integer,
                                          withNewLine As Boolean,
                                          ParamArray parameters() As Object) As String
        ' number is passed by reference so that Show can put the message number into the title.
        Dim basicMessage As String = ResourceManager.GetMessage(mnemonic, number)

        If basicMessage Is Nothing Then

            ' An unknown mnemonic is shown as its own text.
            basicMessage = mnemonic
            ' Default to given mnemonic
        End If

        Dim message As New StringBuilder
        ' Each appended parameter is preceded by the marker. With withNewLine the marker, and any
        ' "#" in the resource text, later become Environment.NewLine, so dialog texts cannot show
        ' a literal "#".
        Dim newLineMarker As Char
        If withNewLine Then
            newLineMarker = NEWLINE_MARKER

        Else
            newLineMarker = " "c

        End If

        ' Formatting is used only when the text has a "{0" placeholder and parameters were passed.
        ' Otherwise the parameters are appended after the text, one per separator, skipping
        ' Nothing values.
        If basicMessage.IndexOf("{0") >= 0 AndAlso
           parameters.Length > 0 Then
            ' Format => All parameters are significant
            message.Append(String.Format(Culture.Settings.LocalCulture, basicMessage, parameters))

            ' Fix some odd ones
            Select Case mnemonic
                ' For these mnemonics, parameters from index 1 that the text does not reference
                ' are appended after a blank line, one per line. Parameter 0 is never appended.
                ' Example: "{0} ready" with ("A", "B") gives "A ready", a blank line, then "B".
                Case "UpgradeAvailable",
                     "InstallUpgrade"
                    Dim firstFlag As Boolean
                    For i As Integer = 1 To parameters.Length - 1
                        If basicMessage.IndexOf("{" & i, StringComparison.Ordinal) = -1 Then
                            If Not firstFlag Then
                                message.Append(newLineMarker)
                                firstFlag = True
                            End If
                            If parameters(i) IsNot Nothing Then
                                message.Append(newLineMarker)
                                message.Append(parameters(i).ToString)
                            End If
                        End If

                    Next

            End Select

        Else
            message.Append(basicMessage)
            If parameters IsNot Nothing AndAlso
               parameters.Length > 0 Then
                For Each value As Object In parameters
                    If value IsNot Nothing Then
                        message.Append(newLineMarker)
                        message.Append(value.ToString)
                    End If

                Next

            End If
        End If

        If withNewLine Then
            message.Replace(NEWLINE_MARKER, Environment.NewLine)
        End If

        ' Remove double ampersand for shortcut
        message.Replace("&&", "/\")
        message.Replace("&", String.Empty)
        message.Replace("/\", "&")

        Return message.ToString

    End Function

    ''' <summary>Retrieve a message from the messagefile</summary>
    ''' <param name="mnemonic">Unique mnemonic</param>
    ''' <param name="parameters">Optional parameter. See formats</param>
    ''' <returns>Translated message with format</returns>
    Public Overloads Shared Function GetMessage(mnemonic As String, ParamArray parameters() As Object) As String
        Dim messageNumber As Integer

        ' The message number is discarded.
        Return FormatMessage(mnemonic, messageNumber, False, parameters)

    End Function

    ''' <summary>Display a message in the messagefile</summary>
    ''' <param name="mnemonic">Unique mnemonic</param>
    ''' <returns>Success status</returns>
    Public Overloads Shared Function Confirm(mnemonic As String, ParamArray parameters() As Object) As Boolean

        ' No is the default button. DialogResult.None counts as True, like Yes; any other result
        ' gives False.
        Select Case Show(mnemonic, Nothing, MessageBoxIcon.Question,
                         MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2,
                         _confirmButtons, parameters)

            Case Windows.Forms.DialogResult.Yes
                Return True

            Case Windows.Forms.DialogResult.No
                Return False

            Case Windows.Forms.DialogResult.None
                ' Classic No ?
                Return True

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>Display a message in the messagefile</summary>
    ''' <param name="mnemonic">Unique mnemonic</param>
    ''' <returns>Success status</returns>
    Public Shared Function ConfirmYes(mnemonic As String, ParamArray parameters() As Object) As Boolean

        ' Same as Confirm, but Yes is the default button.
        Select Case Show(mnemonic, Nothing, MessageBoxIcon.Question,
                         MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button1,
                         _confirmButtons, parameters)

            Case Windows.Forms.DialogResult.Yes
                Return True

            Case Windows.Forms.DialogResult.No
                Return False

            Case Windows.Forms.DialogResult.None
                ' Classic No ?
                Return True

            Case Else
                Return False

        End Select

    End Function


    ''' <summary>Display a message in the messagefile</summary>
    ''' <param name="mnemonic">Unique mnemonic</param>
    ''' <param name="title">Dialog title</param>
    ''' <param name="buttonMnemonics">Button captions</param>
    ''' <returns>Success status</returns>
    Public Overloads Shared Function Confirm(mnemonic As String, title As String,
                                             buttonMnemonics() As String, ParamArray parameters As Object()) As Boolean

        ' The caller's buttonMnemonics entries that start with "@" are overwritten with captions.
        Select Case Show(mnemonic, title, MessageBoxIcon.Question,
                         MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2,
                         buttonMnemonics, parameters)

            Case Windows.Forms.DialogResult.Yes
                Return True

            Case Windows.Forms.DialogResult.No
                Return False

            Case Windows.Forms.DialogResult.None
                Return True

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>Display a info-dialog to the user</summary>
    ''' <param name="mnemonic">MessageNumber</param>
    ''' <param name="parameters">Optional parameter. See formats</param>
    Public Shared Sub ShowWarning(mnemonic As String, ParamArray parameters() As Object)
        ' Warning, error and information share the single OK caption array.
        Show(mnemonic, Nothing, MessageBoxIcon.Exclamation, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, _okButtons, parameters)

    End Sub

    ''' <summary>Display a info-dialog to the user</summary>
    ''' <param name="mnemonic">MessageNumber</param>
    ''' <param name="parameters">Optional parameter. See formats</param>
    Public Shared Sub ShowError(mnemonic As String, ParamArray parameters() As Object)
        Show(mnemonic, Nothing, MessageBoxIcon.Error, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, _okButtons, parameters)

    End Sub

    ''' <summary>Display a info-dialog to the user</summary>
    ''' <param name="mnemonic">Mnemonic</param>
    ''' <param name="parameters">Optional parameter. See formats</param>
    Public Shared Sub ShowInformation(mnemonic As String, ParamArray parameters() As Object)
        Show(mnemonic, Nothing, MessageBoxIcon.Information, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, _okButtons, parameters)

    End Sub


    ''' <summary>Display any message</summary>
    ''' <param name="mnemonic">Message mnemonic</param>
    ''' <param name="title">MessageBox title</param>
    ''' <param name="icon">MessageBox icon</param>
    ''' <param name="buttons">MessageBox buttons</param>
    ''' <param name="defaultButton">DefaultButton</param>
    ''' <param name="buttonMnemonics">Optional custom button caption - use "@" tag to refer to a custom mnemonic (rather than a message)</param>
    ''' <param name="parameters">Optional parameter. See formats</param>
    Public Shared Function Show(mnemonic As String, title As String, icon As MessageBoxIcon, buttons As MessageBoxButtons,
                                defaultButton As MessageBoxDefaultButton, buttonMnemonics As String(),
                                ParamArray parameters() As Object) As DialogResult
        If buttonMnemonics IsNot Nothing Then
            For b As Integer = 0 To buttonMnemonics.Length - 1
                ' Every entry must be non-Nothing, or StartsWith throws.
                If buttonMnemonics(b).StartsWith("@") Then
                    Dim caption As String = ResourceManager.GetCaptionUI(buttonMnemonics(b).Substring(1), Mnemonics.ButtonContext)
                    ' An unknown caption leaves the "@" text as the button label.
                    If caption IsNot Nothing Then buttonMnemonics(b) = caption

                End If
            Next

        End If

        ' "*NOASYNC*" before a text (the start-up thread's ExtraInfo message) asks for a box shown
        ' at once, as every box here is: the marker is not part of the text.
        If mnemonic.StartsWith("*NOASYNC*", StringComparison.Ordinal) Then mnemonic = mnemonic.Substring(9)
        Dim nr As Integer
        Dim message As String = FormatMessage(mnemonic, nr, True, parameters)

        If title Is Nothing Then
            ' Message number 0 means no number: {0} becomes empty and every "#" in the caption is
            ' removed. Example: "Survey  #{0}" gives "Survey  ".
            If nr = 0 Then

                title = String.Format(CultureInfo.InvariantCulture, _messageCaption, String.Empty).Replace("#", String.Empty)
            Else

                title = String.Format(CultureInfo.InvariantCulture, _messageCaption, nr)
            End If

        Else

            ' A caller's title is also passed through String.Format, so literal braces in it must
            ' be doubled. A title without {0} comes out unchanged.
            title = String.Format(CultureInfo.InvariantCulture, title, nr)
        End If
        ' Remove double ampersand for shortcut
        title = title.Replace("&&", "/\").Replace("&", String.Empty).Replace("/\", "&")

        Return Gui.MessageBox.Utility.Show(message, title, icon, buttons, buttonMnemonics, defaultButton)

    End Function

#End Region       'Public Methods

#Region "Private Methods"

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

#End Region       'Private Methods

End Class

''' <summary>Mnemonics constants</summary>
Public NotInheritable Class Mnemonics
    ''' <summary>Context for modifiers</summary>
    Public Const ModifierContext As String = "Modifier"

    ''' <summary>Context for button captions</summary>
    Public Const ButtonContext As String = "Button"

    ''' <summary>Context for Yes/No</summary>
    Public Const YesNoContext As String = "YesNo"

    ''' <summary>Context for titles</summary>
    Public Const TitleContext As String = "Title"

    ''' <summary>Context for titles</summary>
    Public Const CnaTitleContext As String = "CnaTitle"

    ''' <summary>Language</summary>
    Public Const LanguageContext As String = "Language"

    ''' <summary>Literal values, indepedf of the user's language</summary>
    Public Const LiteralContext As String = "Literal"

    ''' <summary>Print</summary>
    Public Const PrintContext As String = "Print"

    ''' <summary>About</summary>
    Public Const AboutContext As String = "About"

    ''' <summary>Message number facility</summary>
    Public Const MessageNumber As String = "MessageNumber"

    ''' <summary>File exists, overwrite?</summary>
    Public Const FileExistsOverwrite As String = "FileExistsOverwrite"

    ''' <summary>Can't create a file.</summary>
    Public Const CantCreateFile As String = "CantCreateFile"

    ''' <summary>Can't create a directory.</summary>
    Public Const CantCreateDirectory As String = "CantCreateDirectory"

    ''' <summary>General error dialog</summary>
    Public Const ErrorAction As String = "ErrorAction"

    ''' <summary>Operation completed</summary>
    Public Const OperationComplete As String = "OperationComplete"

    ''' <summary>Operation aborted</summary>
    Public Const OperationAborted As String = "OperationAborted"

    ''' <summary>Really Cancel?</summary>
    Public Const ConfirmCancel As String = "ConfirmCancel"

    ''' <summary>Delete?</summary>
    Public Const ConfirmDelete As String = "ConfirmDelete"

    ''' <summary>Already in use ?</summary>
    Public Const AlreadyLocked As String = "AlreadyInUse"

    ''' <summary>Value missing</summary>
    Public Const ValueMissing As String = "ValueMissing"

    ''' <summary>Invalid form</summary>
    Public Const InvalidForm As String = "InvalidForm"

    ''' <summary>Invalid Field</summary>
    Public Const InvalidField As String = "InvalidValue"

    ''' <summary>Proceed ?</summary>
    Public Const Proceed As String = "Proceed"

    ''' <summary>No printer</summary>
    Public Const NoPrinter As String = "NoPrinter"

    ''' <summary>Invalid value</summary>
    Public Const InvalidValue As String = "InvalidValue"

    ''' <summary>Yes</summary>
    Public Const Yes As String = "Yes"

    ''' <summary>No</summary>
    Public Const No As String = "No"

    ''' <summary>Button Yes</summary>
    Public Const DialogYes As String = "@Yes"

    ''' <summary>Button No</summary>
    Public Const DialogNo As String = "@No"

    ''' <summary>Button Ok</summary>
    Public Const DialogOk As String = "@OK"

    ''' <summary>Button Cancel</summary>
    Public Const DialogCancel As String = "@Cancel"

    ''' <summary>Button YesToAll</summary>
    Public Const DialogYesToAll As String = "@YesToAll"

    ''' <summary>Button Ignore</summary>
    Public Const DialogIgnore As String = "@Ignore"

    ''' <summary>Button Retry</summary>
    Public Const DialogRetry As String = "@Retry"

    ''' <summary>Button No but save (no message)</summary>
    Public Const DialogNoButSave As String = "@LimNoButSave"

#Region "Reserved Mnemonics"

    ''' <summary>Close</summary>
    Public Const Close As String = "Close"

    ''' <summary>Print</summary>
    Public Const Print As String = "Print"

    ''' <summary>Add</summary>
    Public Const Add As String = "Add"

    ''' <summary>Modify</summary>
    Public Const Modify As String = "Modify"

    ''' <summary>Delete</summary>
    Public Const Delete As String = "Delete"

    ''' <summary>Consult</summary>
    Public Const Consult As String = "Consult"


    ''' <summary>Refresh</summary>
    Public Const Refresh As String = "Refresh"


    ''' <summary>Control</summary>
    Public Const Control As String = "Control"

    ''' <summary>Alt</summary>
    Public Const Alt As String = "Alt"

    ''' <summary>Shift</summary>
    Public Const Shift As String = "Shift"

    ''' <summary>No help keyword</summary>
    Public Const NoHelp As String = "NoHelp"

    ''' <summary>Context</summary>
    Public Const Action As String = "Context"

#End Region

    ''' <summary>ContextMenu for multiple selection</summary>
    Public Const MultipleSelection As String = "MultipleSelection"

    ''' <summary>Single selection variant of multiple selection?</summary>
    Public Const SingleSelection As String = "SingleSelection"

    ''' <summary>Setup the printer</summary>
    Public Const PrinterSetup As String = "SelectPrinter"

    ''' <summary>Setup the printer</summary>
    Public Const Printing As String = "Printing"

    ''' <summary>Branding</summary>
    Public Const Branding As String = "Branding"

    ''' <summary>About info</summary>
    Public Const AboutInfo As String = "AboutInfo"

    Private Sub New()
        'class can't be instantiated
    End Sub

End Class

End Namespace
