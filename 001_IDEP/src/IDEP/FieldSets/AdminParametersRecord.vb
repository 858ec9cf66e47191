' Edits administration parameters held in the overall context and its local settings through a
' group of validated fields. The constructor creates only the fields that the member state and the
' enabled delivery channels call for. It then registers the telecom output path in the influence
' lists of the email, FTP and internet channel fields. OnLoadDataRow copies values from the
' context into whichever fields exist, and OnSaveDataRow writes them back, so each field access is
' guarded against Nothing. Two nested validators adjust visibility, enabled state and the
' mandatory flag of the output path and the reverse routing address.
Namespace IDEP.FieldSets

    Public Class AdminParametersRecord : Inherits Validation.InfluenceGroup

#Region " Private declarations "

        ''' <summary>
        ''' Any of these fields may stay Nothing when SetupFields skips it; only
        ''' _lastInterchangeNumber and _archiveEnabled are created in every case.
        ''' </summary>
        Private _workstation As Validation.TextField
        Private _reverseRoutingAddress As Validation.TextField
        Private _telecomOutputPath As Validation.TextField
        Private _incrementalNumber As Validation.NumberField
        Private _lastInterchangeNumber As Validation.NumberField
        Private _officialByEmail As Validation.BooleanField
        Private _officialByFtp As Validation.BooleanField
        Private _officialByTelecom As Validation.BooleanField
        Private _officialOnDiskette As Validation.BooleanField
        Private _officialByPost As Validation.BooleanField
        Private _officialByInternet As Validation.BooleanField
        Private _archiveEnabled As Validation.BooleanField
        Private _automaticEuro As Validation.BooleanField

#End Region

#Region " Constructor / Destructor "

        ''' <summary>
        ''' The fields must exist before AssignInfluenceLists links them, hence the order of these
        ''' two calls.
        ''' </summary>
        Public Sub New()
            MyBase.New("AdminParameters")
            SetupFields()
            AssignInfluenceLists()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' These accessors return the fields exactly as SetupFields created them, so callers must
        ''' expect Nothing for any conditional field.
        ''' </summary>
        Public ReadOnly Property Workstation() As Validation.TextField
            Get
                Return _workstation
            End Get
        End Property
        Public ReadOnly Property ReverseRoutingAddress() As Validation.TextField
            Get
                Return _reverseRoutingAddress
            End Get
        End Property
        Public ReadOnly Property TelecomOutputPath() As Validation.TextField
            Get
                Return _telecomOutputPath
            End Get
        End Property

        Public ReadOnly Property OfficialByEmail() As Validation.BooleanField
            Get
                Return _officialByEmail
            End Get
        End Property
        Public ReadOnly Property OfficialByFtp() As Validation.BooleanField
            Get
                Return _officialByFtp
            End Get
        End Property
        Public ReadOnly Property OfficialByTelecom() As Validation.BooleanField
            Get
                Return _officialByTelecom
            End Get
        End Property
        Public ReadOnly Property OfficialOnDiskette() As Validation.BooleanField
            Get
                Return _officialOnDiskette
            End Get
        End Property
        Public ReadOnly Property OfficialByPost() As Validation.BooleanField
            Get
                Return _officialByPost
            End Get
        End Property
        Public ReadOnly Property OfficialByInternet() As Validation.BooleanField
            Get
                Return _officialByInternet
            End Get
        End Property
        Public ReadOnly Property ArchiveEnabled() As Validation.BooleanField
            Get
                Return _archiveEnabled
            End Get
        End Property
        Public ReadOnly Property AutomaticEuro() As Validation.BooleanField
            Get
                Return _automaticEuro
            End Get
        End Property

        Public ReadOnly Property LastInterchangeNumber() As Validation.NumberField
            Get
                Return _lastInterchangeNumber
            End Get
        End Property
        Public ReadOnly Property IncrementalNumber() As Validation.NumberField
            Get
                Return _incrementalNumber
            End Get
        End Property

#End Region

#Region " Event reactors "

        ''' <summary>
        ''' Always returns True; the row argument is not read, because every value comes from
        ''' Context.OverallContext.
        ''' </summary>
        Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean

            ' ** Purpose: Refresh the settings.

            ' ** general settings
            If _reverseRoutingAddress IsNot Nothing Then _reverseRoutingAddress.Value = Context.OverallContext.LocalSetting("ReverseRoutingAddress")
            If _telecomOutputPath IsNot Nothing Then _telecomOutputPath.Value = Context.OverallContext.LocalSetting("TelecomOutputPath")
            If _incrementalNumber IsNot Nothing Then _incrementalNumber.Value = Context.OverallContext.IncrementalNumber
            If _lastInterchangeNumber IsNot Nothing Then _lastInterchangeNumber.Value = Context.OverallContext.LastInterchangeNumber
            If _officialByEmail IsNot Nothing Then _officialByEmail.Value = Context.OverallContext.OfficialByEmail
            If _officialByFtp IsNot Nothing Then _officialByFtp.Value = Context.OverallContext.OfficialByFtp
            If _officialByTelecom IsNot Nothing Then _officialByTelecom.Value = Context.OverallContext.OfficialByTelecom
            If _officialOnDiskette IsNot Nothing Then _officialOnDiskette.Value = Context.OverallContext.OfficialOnDiskette
            If _officialByPost IsNot Nothing Then _officialByPost.Value = Context.OverallContext.OfficialByPost
            If _officialByInternet IsNot Nothing Then _officialByInternet.Value = Context.OverallContext.OfficialByInternet
            If _archiveEnabled IsNot Nothing Then
                Dim value As String = Context.OverallContext.LocalSetting("ArchiveEnabled")
                ' ArchiveEnabled is three-state: an empty setting clears the field, and otherwise
                ' only a case-insensitive "true" gives True, so "TRUE" gives True and "yes" gives
                ' False.
                If value = String.Empty Then
                    _archiveEnabled.Clear()
                Else
                    _archiveEnabled.Value = "true".Equals(value, StringComparison.InvariantCultureIgnoreCase)
                End If
            End If
            ' Unlike ArchiveEnabled, AutomaticEuro is read straight from a typed context property
            ' rather than from a local setting string.
            If _automaticEuro IsNot Nothing Then _automaticEuro.Value = Context.OverallContext.AutomaticEuro

            If _workstation IsNot Nothing Then
                _workstation.Value = Context.OverallContext.LocalSetting("Workstation")
                ' A workstation code must be two characters. With default "XY", the value "A"
                ' becomes "AX", "ABC" becomes "AB", and Nothing takes the first two characters of
                ' the default.
                If _workstation.Value Is Nothing OrElse _workstation.Value.Length <> 2 Then
                    _workstation.Value = Strings.Utility.Left(String.Concat(_workstation.Value, Context.OverallContext.DefaultWorkstation), 2)
                    ' Marks the group as changed so the padded or trimmed code is written back on
                    ' the next save.
                    Me.HasChanges = True
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Mirror of OnLoadDataRow; the row argument is unused and the method always returns True.
        ''' </summary>
        Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean

            ' ** Purpose: Store the settings.

            If _workstation IsNot Nothing Then Context.OverallContext.LocalSetting("Workstation") = _workstation.Value

            ' ** general fields
            If _reverseRoutingAddress IsNot Nothing Then Context.OverallContext.LocalSetting("ReverseRoutingAddress") = _reverseRoutingAddress.Value
            ' FileSystem.Utility normalises the path before it is stored, so the stored value can
            ' differ from what was typed.
            If _telecomOutputPath IsNot Nothing Then Context.OverallContext.LocalSetting("TelecomOutputPath") = FileSystem.Utility.NormalisePath(_telecomOutputPath.Value)
            ' Parsed with the invariant culture so the result does not depend on the user's
            ' regional settings; a non-numeric value makes Convert.ToInt32 throw.
            If _incrementalNumber IsNot Nothing Then Context.OverallContext.IncrementalNumber = Convert.ToInt32(_incrementalNumber.Value, System.Globalization.CultureInfo.InvariantCulture)
            If _lastInterchangeNumber IsNot Nothing Then Context.OverallContext.LastInterchangeNumber = Convert.ToInt32(_lastInterchangeNumber.Value, System.Globalization.CultureInfo.InvariantCulture)
            If _officialByEmail IsNot Nothing Then Context.OverallContext.OfficialByEmail = _officialByEmail.Value
            If _officialByFtp IsNot Nothing Then Context.OverallContext.OfficialByFtp = _officialByFtp.Value
            If _officialByTelecom IsNot Nothing Then Context.OverallContext.OfficialByTelecom = _officialByTelecom.Value
            If _officialOnDiskette IsNot Nothing Then Context.OverallContext.OfficialOnDiskette = _officialOnDiskette.Value
            If _officialByPost IsNot Nothing Then Context.OverallContext.OfficialByPost = _officialByPost.Value
            If _officialByInternet IsNot Nothing Then Context.OverallContext.OfficialByInternet = _officialByInternet.Value
            If _archiveEnabled IsNot Nothing Then
                ' Reverse of the load mapping: an empty field stores Nothing for the setting,
                ' otherwise "True" or "False" is written, which the load reads back
                ' case-insensitively.
                If _archiveEnabled.IsEmpty Then
                    Context.OverallContext.LocalSetting("ArchiveEnabled") = Nothing
                ElseIf _archiveEnabled.Value Then
                    Context.OverallContext.LocalSetting("ArchiveEnabled") = "True"
                Else
                    Context.OverallContext.LocalSetting("ArchiveEnabled") = "False"
                End If
            End If
            ' A missing or empty AutomaticEuro field stores False, whereas the other booleans
            ' leave the context untouched when their field is missing.
            If _automaticEuro Is Nothing OrElse _automaticEuro.IsEmpty Then
                Context.OverallContext.AutomaticEuro = False
            Else
                Context.OverallContext.AutomaticEuro = _automaticEuro.Value
            End If

            ' Also clears the flag that OnLoadDataRow may have set for the workstation correction.
            Me.HasChanges = False

            Return True

        End Function

        ''' <summary>
        ''' Hides the output path unless at least one of email, FTP, telecom or internet delivery is
        ''' switched on; diskette and post delivery do not count.
        ''' </summary>
        Private Class valTelecomOutputPath
            Inherits Validation.TextValidator

#Region " Event reactors "

            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

                ' Base evaluation runs first, so the visibility reset and the directory check
                ' below override what it set.
                MyBase.Evaluate(field)

                ' ** initialise
                field.Visible = False

                ' ** element enabled ?
                Dim group As AdminParametersRecord = CType(field.InfluenceGroup, AdminParametersRecord)
                ' AndAlso binds tighter than OrElse, so each channel is tested as "exists and is
                ' True", and any single True makes the field visible.
                If group._officialByEmail IsNot Nothing AndAlso group._officialByEmail.Value OrElse
                    group._officialByFtp IsNot Nothing AndAlso group._officialByFtp.Value OrElse
                    group._officialByTelecom IsNot Nothing AndAlso group._officialByTelecom.Value OrElse
                    group._officialByInternet IsNot Nothing AndAlso group._officialByInternet.Value Then
                    field.Visible = True
                End If
                ' After visibility is decided, a mandatory field that passed base validation must
                ' also name a valid directory to stay valid.
                group = Nothing

                ' ** check if valid directory
                If field.Mandatory AndAlso field.IsValid Then field.IsValid = FileSystem.Utility.IsValidDirectory(field.Value)

            End Sub

#End Region

        End Class
        Private Class valReverseRoutingAddress
            Inherits Validation.TextValidator

#Region " Event reactors "

            ''' <summary>
            ''' Enabled and Mandatory are set before MyBase.Evaluate so base validation sees the new
            ''' flags. Under Cna routing the field is locked and optional, and under Psi it follows
            ''' the group's enabled state and is required. For any other value both flags are left
            ''' as they were.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
                Select Case Context.OverallContext.RoutingAddressUse
                    Case Types.RoutingAddressUse.Cna
                        field.Enabled = False
                        field.Mandatory = False
                    Case Types.RoutingAddressUse.Psi
                        field.Enabled = field.InfluenceGroup.Enabled
                        field.Mandatory = True
                End Select
                MyBase.Evaluate(field)
            End Sub

#End Region

        End Class
#End Region

#Region " Private functions "

        ''' <summary>
        ''' Fields are created only when relevant: the workstation outside FR, the reverse routing
        ''' address unless routing use is None, and the incremental number only for SE and FI.
        ''' Automatic euro is created only outside the EMU.
        ''' </summary>
        Private Sub SetupFields()

            ' ** Purpose: Setup the object's fields.

            Dim answers() As String = {Localisation.Constants.Yes, Localisation.Constants.No}

            If Context.OverallContext.MemberState <> Culture.EU.MemberState.FR Then
                _workstation = Validation.Utility.SetupTextField("Workstation", Me)
                _workstation.Mandatory = True
                _workstation.Mask = "NN"
            End If

            If Context.OverallContext.RoutingAddressUse <> Types.RoutingAddressUse.None Then
                _reverseRoutingAddress = Validation.Utility.SetupTextField("ReverseRoutingAddress", Me)
                _reverseRoutingAddress.Mandatory = True
                _reverseRoutingAddress.Validator = New valReverseRoutingAddress
            End If

            ' The output path exists only when email, FTP or internet delivery is enabled; telecom
            ' delivery alone does not create it, even though the validator also reads that field.
            If Context.OverallContext.OfficialByEmailEnabled OrElse Context.OverallContext.OfficialByFtpEnabled OrElse Context.OverallContext.OfficialByInternetEnabled Then
                _telecomOutputPath = Validation.Utility.SetupTextField("TelecomOutputPath", Me)
                _telecomOutputPath.Mandatory = True
                _telecomOutputPath.Validator = New valTelecomOutputPath
            End If

            If Context.OverallContext.MemberState = Culture.EU.MemberState.SE OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.FI Then
                _incrementalNumber = New Validation.NumberField("IncrementalNumber", Me)
                ' MaxLength comes from the latest year's field-length table, and the field is
                ' disabled so it is shown but not edited here.
                _incrementalNumber.MaxLength = Context.OverallContext.LatestYearInfo.FieldLength("IncrementalNumber")
                _incrementalNumber.Enabled = False
            End If
            ' Always created and always disabled; it is displayed but not editable here, yet
            ' OnSaveDataRow still writes its value back to the context.
            _lastInterchangeNumber = New Validation.NumberField("LastInterchangeNumber", Me)
            _lastInterchangeNumber.MaxLength = Context.OverallContext.LatestYearInfo.FieldLength("LastInterchangeNumber")
            _lastInterchangeNumber.Enabled = False

            If Context.OverallContext.OfficialByEmailEnabled Then
                _officialByEmail = New Validation.BooleanField("OfficialByEmail", Me, answers)
                _officialByEmail.Mandatory = True
                ' Email delivery is created but locked for SE.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
                    _officialByEmail.Enabled = False
                End If
            End If
            If Context.OverallContext.OfficialByFtpEnabled Then
                _officialByFtp = New Validation.BooleanField("OfficialByFTP", Me, answers)
                _officialByFtp.Mandatory = True
            End If
            If Context.OverallContext.OfficialByTelecomEnabled Then
                _officialByTelecom = New Validation.BooleanField("OfficialByTelecom", Me, answers)
                _officialByTelecom.Mandatory = True
            End If
            If Context.OverallContext.OfficialOnDisketteEnabled Then
                _officialOnDiskette = New Validation.BooleanField("OfficialOnDiskette", Me, answers)
                _officialOnDiskette.Mandatory = True
            End If
            If Context.OverallContext.OfficialByPostEnabled Then
                _officialByPost = New Validation.BooleanField("OfficialByPost", Me, answers)
                _officialByPost.Mandatory = True
            End If
            If Context.OverallContext.OfficialByInternetEnabled Then
                _officialByInternet = New Validation.BooleanField("OfficialByInternet", Me, answers)
                _officialByInternet.Mandatory = True
            End If
            ' ArchiveEnabled is the only optional boolean, which is what lets it stay empty and
            ' map to a missing local setting.
            _archiveEnabled = New Validation.BooleanField("ArchiveEnabled", Me, answers)
            _archiveEnabled.Mandatory = False
            If Not Context.OverallContext.IsEmuCountry Then
                _automaticEuro = New Validation.BooleanField("AutomaticEuro", Me, answers)
                _automaticEuro.Mandatory = True
            End If

        End Sub

        ''' <summary>
        ''' Registers _telecomOutputPath in the influence lists of the email, FTP and internet
        ''' fields, and any of these three may be Nothing if SetupFields skipped it.
        ''' </summary>
        Private Sub AssignInfluenceLists()

            Validation.Utility.AssignInfluenceList(_officialByEmail, New Validation.AnyField() {_telecomOutputPath})
            Validation.Utility.AssignInfluenceList(_officialByFtp, New Validation.AnyField() {_telecomOutputPath})
            Validation.Utility.AssignInfluenceList(_officialByInternet, New Validation.AnyField() {_telecomOutputPath})

        End Sub

#End Region

    End Class

End Namespace
