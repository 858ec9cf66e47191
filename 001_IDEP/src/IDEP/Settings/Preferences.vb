' Typed wrappers over Configuration.UserSettings for three groups of user choices: feature
' switches, general preferences and field colours. Every property reads its value from the
' settings store on each get, falling back to a default where one is given, and writes through on
' each set, so nothing is cached in these objects. Each instance opens its store once, at
' construction, under its own key; ProxyConfiguration is the exception and opens a separate Proxy
' store on every access. FieldColours also pushes its values into Gui.Colours through Initialise.
Namespace IDEP.Settings
''' <summary>
''' Feature switches stored under the Features key; three of the four default to True when unset,
''' while AllowImportPsi relies on the store's own default.
''' </summary>
Public Class Features
    ''' <summary>
    ''' Key is a constant, so using it in this initializer ahead of its declaration is fine.
    ''' </summary>
    Private _settings As New Configuration.UserSettings(Key, True, False)

    Private Const Key As String = "Features"
    Private Const AllowImportPsiValue As String = "AllowImportPsi"
    Private Const UseSoundsValue As String = "UseSounds"
    Private Const SeparateImportMenuValue As String = "SeparateImportMenu"
    Private Const CfuDuringStartValue As String = "CfuDuringStart"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property AllowImportPsi() As Boolean
        Get
            ' No explicit default is passed here, unlike the other switches, so an unset value
            ' yields whatever the one-argument GetBoolean returns.
            Return _settings.GetBoolean(AllowImportPsiValue)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(AllowImportPsiValue, value)
        End Set
    End Property

    Public Property UseSounds() As Boolean
        Get
            Return _settings.GetBoolean(UseSoundsValue, True)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(UseSoundsValue, value)
        End Set
    End Property

    Public Property SeparateImportMenu() As Boolean
        Get
            Return _settings.GetBoolean(SeparateImportMenuValue, True)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(SeparateImportMenuValue, value)
        End Set
    End Property

    Public Property CfuDuringStart() As Boolean
        Get
            Return _settings.GetBoolean(CfuDuringStartValue, True)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(CfuDuringStartValue, value)
        End Set
    End Property
End Class

''' <summary>
''' General user preferences under the Preferences key; each property maps to one value name, except
''' ListColour, which builds its name from an index, and the two dates, which are encoded as text.
''' </summary>
Public Class Preferences
    ''' <summary>
    ''' Opened once per Preferences instance; every property below except ProxyConfiguration goes
    ''' through it.
    ''' </summary>
    Private _settings As New Configuration.UserSettings(Key, True, True)

    Private Const Key As String = "Preferences"
    Private Const StartupPsiValue As String = "StartupPsi"
    Private Const UseWorkAreaValue As String = "UseWorkArea"
    Private Const SwitchWorkAreaValue As String = "SwitchWorkArea"
    Private Const AutoCloseCn8Value As String = "AutoCloseCn8"
    Private Const CompleteCn8Value As String = "CompleteCn8"
    Private Const CenteringValue As String = "Centering"
    Private Const UseColoringValue As String = "UseColoring"
    Private Const ArchivedColorValue As String = "ArchivedColor"
    Private Const SentColorValue As String = "SentColor"
    Private Const ApprovedColorValue As String = "ApprovedColor"
    Private Const UseCurrencyCodeValue As String = "UseCurrencyCode"
    Private Const EnterAsTabValue As String = "EnterAsTab"
    Private Const AutomaticTabValue As String = "AutomaticTab"
    Private Const LocalToolBarValue As String = "LocalToolBar"

    Private Const PrinterValue As String = "Printer"
    Private Const OrientationValue As String = "Orientation"
    Private Const PortraitSettingValue As String = "Portrait"
    Private Const LandscapeSettingValue As String = "Landscape"
    Private Const SafePrintingValue As String = "SafePrinting"
    Private Const MruArchiveValue As String = "Archive"
    Private Const MruBackupValue As String = "Backup"
    Private Const MruImportPathValue As String = "ImportPath"

    Private Const ProxyKey As String = "Proxy"
    Private Const ProxyAddressValue As String = "Address"
    Private Const ProxyUsernameValue As String = "Username"
    Private Const ProxyPasswordValue As String = "Password"
    Private Const ProxyDomainValue As String = "Domain"

    Public Shared ReadOnly DefaultArchivedColor As Color = SystemColors.GrayText

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shared and rebuilt on each call from the separate Proxy store, so it can be used without a
    ''' Preferences instance.
    ''' </summary>
    Public Shared Property ProxyConfiguration() As Inet.ProxyConfiguration
        Get
            Dim settings As New Configuration.UserSettings(ProxyKey, False, False)
            Return (New Inet.ProxyConfiguration(settings.GetString(ProxyAddressValue), settings.GetString(ProxyUsernameValue), settings.GetString(ProxyPasswordValue), settings.GetString(ProxyDomainValue)))
        End Get
        Set(ByVal Value As Inet.ProxyConfiguration)
            ' Each set writes all four fields from Value, which must not be Nothing because each
            ' of its members is read.
            Dim settings As New Configuration.UserSettings(ProxyKey, False, False)
            settings.Save(ProxyAddressValue, Value.Address)
            settings.Save(ProxyUsernameValue, Value.UserName)
            settings.Save(ProxyPasswordValue, Value.Password)
            settings.Save(ProxyDomainValue, Value.Domain)
        End Set
    End Property

    ''' <summary>
    ''' No default is supplied, so an unset value returns whatever GetString gives for a missing
    ''' name.
    ''' </summary>
    Public Property StartupPsi() As String
        Get
            Return _settings.GetString(StartupPsiValue)
        End Get
        Set(ByVal Value As String)
            _settings.Save(StartupPsiValue, Value)
        End Set
    End Property

    Public Property UseWorkArea() As Boolean
        Get
            Return _settings.GetBoolean(UseWorkAreaValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(UseWorkAreaValue, Value)
        End Set
    End Property

    Public Property SwitchWorkArea() As Boolean
        Get
            Return _settings.GetBoolean(SwitchWorkAreaValue, True)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(SwitchWorkAreaValue, value)
        End Set
    End Property

    Public Property AutoCloseCn8() As Boolean
        Get
            ' The default depends on the current member state: True only when it is LU and False
            ' for every other state; a stored value always overrides it.
            Dim defaultValue As Boolean = Context.OverallContext.MemberState = Culture.EU.MemberState.LU

            Return _settings.GetBoolean(AutoCloseCn8Value, defaultValue)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(AutoCloseCn8Value, Value)
        End Set
    End Property

    Public Property CompleteCn8() As Boolean
        Get
            Return _settings.GetBoolean(CompleteCn8Value, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(CompleteCn8Value, Value)
        End Set
    End Property

    Public Property EnterAsTab() As Boolean
        Get
            ' Same pattern as AutoCloseCn8, with PT as the member state that turns the default on.
            Dim defaultValue As Boolean = Context.OverallContext.MemberState = Culture.EU.MemberState.PT

            Return _settings.GetBoolean(EnterAsTabValue, defaultValue)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save(EnterAsTabValue, value)
        End Set
    End Property

    Public Property LocalToolBar() As Boolean
        Get
            Return _settings.GetBoolean(LocalToolBarValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(LocalToolBarValue, Value)
        End Set
    End Property

    Public Property AutomaticTab() As Boolean
        Get
            Return _settings.GetBoolean(AutomaticTabValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(AutomaticTabValue, Value)
        End Set
    End Property

    ''' <summary>
    ''' Printer name kept as plain text; this code does not check it against installed printers.
    ''' </summary>
    Public Property Printer() As String
        Get
            Return _settings.GetString(PrinterValue)
        End Get
        Set(ByVal Value As String)
            _settings.Save(PrinterValue, Value)
        End Set
    End Property

    Public Property SafePrinting() As Boolean
        Get
            ' No explicit default is passed, so an unset value falls back to the one-argument
            ' GetBoolean.
            Return _settings.GetBoolean(SafePrintingValue)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(SafePrintingValue, Value)
        End Set
    End Property

    Public Property Landscape() As Boolean
        Get
            ' Orientation is stored as a word rather than a flag; unset reads as Portrait, and any
            ' stored text other than the Landscape word reads as False.
            Return _settings.GetString(OrientationValue, PortraitSettingValue) = LandscapeSettingValue
        End Get
        Set(ByVal Value As Boolean)
            ' The setter always writes one of the two known words, so values written here
            ' round-trip exactly.
            If Value Then
                _settings.Save(OrientationValue, LandscapeSettingValue)
            Else
                _settings.Save(OrientationValue, PortraitSettingValue)
            End If
        End Set
    End Property

    Public Property Centering() As Boolean
        Get
            Return _settings.GetBoolean(CenteringValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(CenteringValue, Value)
        End Set
    End Property

    Public Property UseColoring() As Boolean
        Get
            Return _settings.GetBoolean(UseColoringValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(UseColoringValue, Value)
        End Set
    End Property

    Public Property ArchivedColor() As Color
        Get
            ' Unset falls back to DefaultArchivedColor.
            Return _settings.GetColor(ArchivedColorValue, DefaultArchivedColor)
        End Get
        Set(ByVal Value As Color)
            _settings.Save(ArchivedColorValue, Value)
        End Set
    End Property

    Public Property SentColor() As Color
        Get
            ' Sent and approved colours pass no default, unlike ArchivedColor.
            Return _settings.GetColor(SentColorValue)
        End Get
        Set(ByVal Value As Color)
            _settings.Save(SentColorValue, Value)
        End Set
    End Property

    Public Property ApprovedColor() As Color
        Get
            Return _settings.GetColor(ApprovedColorValue)
        End Get
        Set(ByVal Value As Color)
            _settings.Save(ApprovedColorValue, Value)
        End Set
    End Property

    ''' <summary>
    ''' Indexed default property, so prefs(1) reads the colour saved under ListColour1.
    ''' </summary>
    Default Public Property ListColour(ByVal index As Integer) As Color
        Get
            ' Nothing for a Color gives the empty colour, which stays the default for any index
            ' outside 0 to 2.
            Dim default_ As Color = Nothing
            Select Case index
                Case 0
                    default_ = Gui.Grid.ListGrid.DefaultBackgroundColor
                Case 1
                    default_ = Gui.Grid.ListGrid.DefaultAlternatingColor
                Case 2
                    default_ = Gui.Grid.ListGrid.DefaultEmptyBackgroundColor
            End Select
            ' Example: index 2 reads ListColour2 with the grid's empty-background default, while
            ' index 5 reads ListColour5 with the empty colour.
            Return (_settings.GetColor("ListColour" & CStr(index), default_))
        End Get
        Set(ByVal Value As Color)
            _settings.Save("ListColour" & CStr(index), Value)
        End Set
    End Property

    Public Property UseCurrencyCode() As Boolean
        Get
            Return _settings.GetBoolean(UseCurrencyCodeValue, True)
        End Get
        Set(ByVal Value As Boolean)
            _settings.Save(UseCurrencyCodeValue, Value)
        End Set
    End Property

    ''' <summary>
    ''' Last-used archive path kept as plain text; nothing here checks that it still exists.
    ''' </summary>
    Public Property MruArchive() As String
        Get
            Return _settings.GetString(MruArchiveValue)
        End Get
        Set(ByVal Value As String)
            _settings.Save(MruArchiveValue, Value)
        End Set
    End Property

    Public Property MruBackup() As String
        Get
            Return _settings.GetString(MruBackupValue)
        End Get
        Set(ByVal Value As String)
            _settings.Save(MruBackupValue, Value)
        End Set
    End Property

    Public Property MruImportPath() As String
        Get
            Return _settings.GetString(MruImportPathValue)
        End Get
        Set(ByVal Value As String)
            _settings.Save(MruImportPathValue, Value)
        End Set
    End Property

    ''' <summary>
    ''' These value names are inline literals rather than constants; changing the text changes which
    ''' stored value is read.
    ''' </summary>
    Public Property DontRemindBackup() As Boolean
        Get
            Return _settings.GetBoolean("DontRemindBackup", False)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save("DontRemindBackup", value)
        End Set
    End Property

    Public Property AutomaticBackup() As Boolean
        Get
            ' Automatic backup defaults to on, while the reminder suppression above defaults to
            ' off.
            Return _settings.GetBoolean("AutomaticBackup", True)
        End Get
        Set(ByVal value As Boolean)
            _settings.Save("AutomaticBackup", value)
        End Set
    End Property

    Public Property LastBackupReminder() As Date
        Get
            ' Stored through DateSetting as XML date text, not as a native date value.
            Return (DateSetting("LastBackupReminder"))
        End Get
        Set(ByVal Value As Date)
            DateSetting("LastBackupReminder") = Value
        End Set
    End Property

    Public Property LastBackupDate() As Date
        Get
            Return (DateSetting("LastBackupDate"))
        End Get
        Set(ByVal Value As Date)
            DateSetting("LastBackupDate") = Value
        End Set
    End Property

    ''' <summary>
    ''' Converts between Date and XmlConvert text in local-time mode, so both date properties share
    ''' one encoding and one fallback.
    ''' </summary>
    Private Property DateSetting(ByVal name As String) As Date
        Get
            Dim value As String = _settings.GetString(name)
            ' A missing or empty value returns the fixed fallback date instead of throwing.
            If String.IsNullOrEmpty(value) Then
                Return #7/1/2012#
            End If
            Try
                Return Xml.XmlConvert.ToDateTime(value, Xml.XmlDateTimeSerializationMode.Local)
            Catch ex As Exception
                ' Critical exceptions propagate; any other parse failure is logged with the raw
                ' text and the fallback date is returned, so a corrupt value never stops a caller.
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
                EH.Handler.Log(ex, New Object() {value})
                Return #7/1/2012#
            End Try
        End Get
        Set(ByVal value As Date)
            ' Writing in the same local mode that the getter reads keeps the round trip
            ' consistent.
            _settings.Save(name, Xml.XmlConvert.ToString(value, Xml.XmlDateTimeSerializationMode.Local))
        End Set
    End Property
End Class

''' <summary>
''' Field background colours under the FieldColors key; each getter falls back to the Gui.Colours
''' default for its index.
''' </summary>
Public Class FieldColours
    Private _settings As New Configuration.UserSettings(Key, False, False)

    Private Const Key As String = "FieldColors"
    Private Const OptionalFieldColorValue As String = "OptionalFieldColor"
    Private Const EmptyFieldColorValue As String = "EmptyFieldColor"
    Private Const CorrectFieldColorValue As String = "CorrectFieldColor"
    Private Const InvalidFieldColorValue As String = "InvalidFieldColor"

    ''' <summary>
    ''' Read once when the type initialises, from Gui.Colours.DefaultColor for each index.
    ''' </summary>
    Public Shared ReadOnly DefaultOptionalColor As Color = Gui.Colours.DefaultColor(Gui.Colours.ColorIndex.Optional)
    Public Shared ReadOnly DefaultEmptyColor As Color = Gui.Colours.DefaultColor(Gui.Colours.ColorIndex.Empty)
    Public Shared ReadOnly DefaultCorrectColor As Color = Gui.Colours.DefaultColor(Gui.Colours.ColorIndex.Correct)
    Public Shared ReadOnly DefaultInvalidColor As Color = Gui.Colours.DefaultColor(Gui.Colours.ColorIndex.Invalid)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies the four stored colours, or their defaults, into Gui.Colours.BackgroundColor; the
    ''' setters below only save, so a change reaches Gui.Colours only when this runs again.
    ''' </summary>
    Public Sub Initialise()
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Optional) = OptionalFieldColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Empty) = EmptyFieldColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Correct) = CorrectFieldColor
        Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid) = InvalidFieldColor
    End Sub

    Public Property OptionalFieldColor() As Color
        Get
            ' Each getter reads the store afresh, so Initialise picks up the latest saved value.
            Return _settings.GetColor(OptionalFieldColorValue, DefaultOptionalColor)
        End Get
        Set(ByVal value As Color)
            _settings.Save(OptionalFieldColorValue, value)
        End Set
    End Property

    Public Property EmptyFieldColor() As Color
        Get
            Return _settings.GetColor(EmptyFieldColorValue, DefaultEmptyColor)
        End Get
        Set(ByVal value As Color)
            _settings.Save(EmptyFieldColorValue, value)
        End Set
    End Property

    Public Property CorrectFieldColor() As Color
        Get
            Return _settings.GetColor(CorrectFieldColorValue, DefaultCorrectColor)
        End Get
        Set(ByVal value As Color)
            _settings.Save(CorrectFieldColorValue, value)
        End Set
    End Property

    Public Property InvalidFieldColor() As Color
        Get
            Return _settings.GetColor(InvalidFieldColorValue, DefaultInvalidColor)
        End Get
        Set(ByVal value As Color)
            _settings.Save(InvalidFieldColorValue, value)
        End Set
    End Property
End Class

End Namespace
