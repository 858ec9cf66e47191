' Holds the editable fields for one declarant (PSI) or, when built with tpd True, for the
' third-party declarant (TPD), whose values are kept in local settings instead of a data row. The
' constructor runs SetupFields, which creates only the fields that the member state and context
' flags call for, and then AssignInfluenceLists, which links fields so that a change to one
' re-evaluates its dependants. OnLoadDataRow and OnSaveDataRow move values between the fields and
' either fixed row ordinals or local settings, encrypt the Belgian authentication code at rest,
' and compute the yearly totals from stored return headers. The nested validator classes set
' Mandatory, Visible and sometimes Value on each field, reaching the owning record through
' InfluenceGroup. The shared certificate helpers check the certificate named by the recipient
' field.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Imports Jalvedor
Imports Jalvedor.Database

Imports Validation

Imports IDEP

Namespace IDEP.FieldSets

    ''' <summary>
    ''' The inherited KeyField holds the declarant's VAT identification. Many fields below stay
    ''' Nothing when SetupFields does not create them, so every caller of the public field
    ''' properties has to check for Nothing first, as the load and save methods do.
    ''' </summary>
    Public Class DeclarantRecord _
        : Inherits KeyFieldSet

#Region " Private fields "

        ''' <summary>
        ''' Serves as the TPD switch (exposed as TpdSwitch) and as the declarant's "active" flag. A
        ''' TPD record loads it from TpdActive, while a PSI record always sets it to True on load.
        ''' Most validators copy its value into field.Mandatory, so toggling it changes which fields
        ''' are required.
        ''' </summary>
        Private _mandatory As BooleanField
        ''' <summary>
        ''' Fixed at construction. It chooses local-settings storage over row storage and decides
        ''' which fields SetupFields creates, so one instance never switches between TPD and PSI
        ''' behaviour.
        ''' </summary>
        Private _isTpd As Boolean

        ' Controls the use of PSI-address as a recipient if TPD is active
        Private _usePsiRecipient As BooleanField

        ' Mandatory fields
        Private _organisation As TextField
        ''' <summary>
        ''' These text fields, together with the recipient, reference, agreement and authentication
        ''' fields, map to row ordinals 1 to 12 in both OnLoadDataRow and OnSaveDataRow, and the two
        ''' lists must stay in step.
        ''' </summary>
        Private _streetAddress As TextField
        Private _postcode As TextField
        Private _postalDistrict As TextField
        Private _contactPerson As TextField
        Private _contactPhone As TextField
        Private _contactFax As TextField
        Private _contactEmail As TextField
        ''' <summary>
        ''' Holds a certificate file path that valRecipient checks with File.Exists.
        ''' _recipientReference below holds the password that valRecipientReference uses to open
        ''' that file.
        ''' </summary>
        Private _recipient As TextField
        Private _recipientReference As TextField
        Private _agreementId As TextField
        ''' <summary>
        ''' For Belgium this value is stored encrypted, both in the row and in the
        ''' TpdAuthenticationCode local setting, and it is kept decrypted in the field while loaded.
        ''' </summary>
        Private _authenticationCode As TextField

        ' Return category arrival and dispatch (Intrastat)
        Private _categoryArrival As EnumField
        ''' <summary>
        ''' The category values are turned into Types.ReturnCategory through
        ''' TypeConverter.ToReturnCategory. When ETS is enabled and the intrastat toggles exist, the
        ''' toggles overwrite these values in valCategory and OnSaveDataRow.
        ''' </summary>
        Private _categoryDispatch As EnumField

        ' Default region.
        Private _defaultNationalRegion As EnumField

        ' Last return number.
        Private _lastReturnNumber As NumberField

        ' Total current year. 
        Private _totalArrival As NumberField
        ''' <summary>
        ''' The current-year totals are never read from the data row. OnLoadDataRow computes them
        ''' from the ReturnHeaders table whenever a PSI is loaded.
        ''' </summary>
        Private _totalDispatch As NumberField

        ' ETS total current year and previous year.
        Private _totalEts As NumberField
        Private _totalEtsPrev As NumberField

        ' Total previous year.
        Private _totalArrivalPrev As NumberField
        Private _totalDispatchPrev As NumberField

        ' Threshold previous year.
        Private _thresholdArrivalPrev As NumberField
        ''' <summary>
        ''' The threshold values are not loaded or saved. valThreshold copies them from the year
        ''' context each time it evaluates.
        ''' </summary>
        Private _thresholdDispatchPrev As NumberField

        Private _thresholdArrival As NumberField
        Private _thresholdDispatch As NumberField

        ' Intrastat flags.
        Private _intrastatArrivalEnabled As BooleanField
        ''' <summary>
        ''' These toggles exist only when ETS is enabled and exactly one Detailed, VeryDetailed or
        ''' Reduced category is present. They are derived from the categories on load and not stored
        ''' in the row.
        ''' </summary>
        Private _intrastatDispatchEnabled As BooleanField

        ' VIES flag.
        Private _viesEnabled As BooleanField

        ' ETS flag.
        Private _etsEnabled As BooleanField

        ' Indicates that the record is being added.
        Private _addMode As Boolean

        ' Indicates that the key field has been auto-completed.
        Private _autoCompleted As Boolean

#Region "Certificate related validation message"

        ''' <summary>
        ''' Status text for the certificate, shown to the user. valRecipient clears it before each
        ''' check, and valRecipientReference or valRecipient fill it on failure, or with the expiry
        ''' date when the certificate is valid.
        ''' </summary>
        Private _Message As String
        Public Property Message() As String
            Get
                Return _Message
            End Get
            Set(ByVal Value As String)
                _Message = Value
            End Set
        End Property

        ''' <summary>
        ''' Set only together with _Message: red for a failure and green when the expiry date is
        ''' shown. Clearing _Message in valRecipient leaves the previous colour in place.
        ''' </summary>
        Private _MessageColor As System.Drawing.Color
        Public ReadOnly Property MessageColor() As System.Drawing.Color
            Get
                Return _MessageColor
            End Get
        End Property

#End Region

#End Region

#Region " Constructor and Dispose "

        ''' <summary>
        ''' Create a new instance of DeclarantRecord class.
        ''' </summary>
        ''' <param name="tpd">Indicates whether the declaring party is TPD.</param>
        Public Sub New(ByVal tpd As Boolean)

            ' Init base class.
            MyBase.New(Nothing, Context.OverallContext.CcDeclarants, "Declarants", "Declarant")

            ' Set TPD flag.
            _isTpd = tpd

            ' Init field set.
            SetupFields()

            ' Assign Influence Lists.
            AssignInfluenceLists()

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Call base class.
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " SaveRow and LoadRow "

        ''' <summary>
        ''' Fills the fields from the given row for a PSI, or from local settings for a TPD, where
        ''' the row is ignored. It returns False only when the totals query raises a non-critical
        ''' exception, and True in all other cases, including when no connection could be opened.
        ''' </summary>
        Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean

            ' The counts start at zero and are copied into the total fields only after
            ' CollectTotals has run on the fetched headers.
            Dim arrivalCount As Decimal
            Dim previousArrivalCount As Decimal
            Dim dispatchCount As Decimal
            Dim previousDispatchCount As Decimal
            Dim arrivalEtsCount As Decimal
            Dim previousArrivalEtsCount As Decimal

            ' TPD values come entirely from the shared context and the Tpd* local settings. Each
            ' optional field is guarded because SetupFields may not have created it.
            If _isTpd Then
                _mandatory.Value = Context.OverallContext.TpdActive
                If Not (_usePsiRecipient Is Nothing) Then
                    _usePsiRecipient.Value = Context.OverallContext.UsePsiRecipient
                End If
                KeyField.Value = CStr(Context.OverallContext.LocalSetting("TpdDeclarant"))
                _organisation.Value = CStr(Context.OverallContext.LocalSetting("TpdOrganisation"))
                _streetAddress.Value = CStr(Context.OverallContext.LocalSetting("TpdStreetAddress"))
                _postcode.Value = CStr(Context.OverallContext.LocalSetting("TpdPostCode"))
                _postalDistrict.Value = CStr(Context.OverallContext.LocalSetting("TpdPostalDistrict"))
                _contactPerson.Value = CStr(Context.OverallContext.LocalSetting("TpdContactPerson"))
                _contactPhone.Value = CStr(Context.OverallContext.LocalSetting("TpdContactPhone"))
                _contactFax.Value = CStr(Context.OverallContext.LocalSetting("TpdContactFax"))
                _contactEmail.Value = CStr(Context.OverallContext.LocalSetting("TpdContactEmail"))

                If Not _recipient Is Nothing Then
                    _recipient.Value = CStr(Context.OverallContext.LocalSetting("TpdRecipient"))
                End If

                If Not _recipientReference Is Nothing Then
                    _recipientReference.Value = CStr(Context.OverallContext.LocalSetting("TpdRecipientReference"))
                End If

                If Not _agreementId Is Nothing Then
                    _agreementId.Value = CStr(Context.OverallContext.LocalSetting("TpdAgreementId"))
                End If

                If Not _authenticationCode Is Nothing Then
                    ' The Belgian code is decrypted here, and OnSaveDataRow encrypts it with
                    ' EncryptPassword, so a change to the storage format must be made on both
                    ' sides. Other member states keep the code as plain text.
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        _authenticationCode.Value = Encryption.Utility.DecryptPassword(CStr(Context.OverallContext.LocalSetting("TpdAuthenticationCode")))
                    Else
                        _authenticationCode.Value = CStr(Context.OverallContext.LocalSetting("TpdAuthenticationCode"))
                    End If
                End If

                ' In France, it is possible to specify default values for the
                ' points of entry and exit, grouped by national region.
                If Not _defaultNationalRegion Is Nothing Then
                    ' Restores the TPD default region saved under TpdRegion by OnSaveDataRow. The
                    ' field exists for a TPD record only in France.
                    _defaultNationalRegion.Value = CStr(Context.OverallContext.LocalSetting("TpdRegion"))
                End If
            Else
                ' Key field.
                _mandatory.Value = True

                ' Fields that are independent of the format.
                MyBase.OnLoadDataRow(row)

                ' These ordinals must match the SaveField calls in OnSaveDataRow. Ordinals 13, 14,
                ' 17 and 20 to 22 are not read by this method.
                InfluenceGroup.LoadField(_organisation, row, 1)
                InfluenceGroup.LoadField(_streetAddress, row, 2)
                InfluenceGroup.LoadField(_postcode, row, 3)
                InfluenceGroup.LoadField(_postalDistrict, row, 4)
                InfluenceGroup.LoadField(_contactPerson, row, 5)
                InfluenceGroup.LoadField(_contactPhone, row, 6)
                InfluenceGroup.LoadField(_contactFax, row, 7)
                InfluenceGroup.LoadField(_contactEmail, row, 8)
                InfluenceGroup.LoadField(_recipient, row, 9)
                InfluenceGroup.LoadField(_recipientReference, row, 10)
                InfluenceGroup.LoadField(_agreementId, row, 11)
                InfluenceGroup.LoadField(_authenticationCode, row, 12)

                ' Decrypt the authentication code if the member state
                ' is Belgium.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso _
                    Not _authenticationCode Is Nothing Then
                    ' Decryption happens in place after the raw column 12 value has been loaded,
                    ' so for Belgium the row always holds the encrypted form and the field holds
                    ' the plain text.
                    _authenticationCode.Value = Encryption.Utility.DecryptPassword(_authenticationCode.Value)
                End If

                ' Fields that have labels that depend on the format.
                InfluenceGroup.LoadField(_categoryArrival, row, 15)
                ' Column 19 (LastReturnNumber) is read here, but OnSaveDataRow writes nothing back
                ' to it.
                InfluenceGroup.LoadField(_categoryDispatch, row, 16)
                InfluenceGroup.LoadField(_defaultNationalRegion, row, 18)
                InfluenceGroup.LoadField(_lastReturnNumber, row, 19)

                ' Check whether totals of the current year should be
                ' loaded from active or archive database. Only when
                ' PSI is loaded.
                If Not Context.PsiContext.Current Is Nothing AndAlso Not _addMode Then
                    ' Special treatment for TPD+ applications.
                    If Not (_totalArrival Is Nothing) OrElse _
                        Not (_totalDispatch Is Nothing) OrElse _
                        Not (_totalEts Is Nothing) Then

                        ' Depending on the data, the count may need
                        ' to be retrieved for the declarant.
                        Dim connection As PritalorDataConnection = Nothing
                        ' The adapter, connection and dataset start as Nothing so that the Finally
                        ' block disposes only the objects that were actually created.
                        Dim adapter As PritalorDataAdapter = Nothing
                        Dim headers As DataSet = Nothing

                        ' Exclude all returns with a Return Period before the
                        ' start of the previous year.
                        Dim previousYear As String = (Context.OverallContext.LatestYearInfo.Year - 1).ToString("0000", System.Globalization.CultureInfo.InvariantCulture)
                        ' ReturnPeriod is compared as text against the four-digit previous year.
                        ' Any period that begins with those four digits and has more characters
                        ' sorts after them, so returns from the start of the previous year onwards
                        ' are kept. The same string is passed to Report if the query fails.
                        Dim selectList As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT * FROM ReturnHeaders WHERE ReturnPeriod > '{0}' ORDER BY ReturnNumber ", previousYear)

                        Try
                            ' Determine the data selector.
                            If KeyField.Value = Context.PsiContext.CurrentId Then
                                ' Use data from the currently loaded database.
                                adapter = New PritalorDataAdapter(Context.PsiContext.Current.Connection, selectList, "ReturnHeaders")
                            Else
                                ' Create a new connection to the data.
                                connection = New PritalorDataConnection("Psi", KeyField.Value)
                                ' A separate connection is opened only when this record's key
                                ' differs from the currently loaded PSI. If the connection does
                                ' not reach the Open state, the adapter stays Nothing and the
                                ' totals are left unchanged, without an error.
                                connection.Open()
                                If connection.State = ConnectionState.Open Then
                                    adapter = New PritalorDataAdapter(connection, selectList, "ReturnHeaders")
                                End If
                            End If

                            ' Was a connection obtained?
                            If Not adapter Is Nothing Then

                                ' Collect the data.
                                headers = New DataSet
                                headers.Locale = System.Globalization.CultureInfo.InvariantCulture
                                ' FillSchema runs before Fill so that the table gets its mapped
                                ' schema. Tables(0) is the ReturnHeaders table filled here.
                                adapter.FillSchema(headers, SchemaType.Mapped)
                                adapter.Fill(headers)

                                ' Evaluate results.
                                Operations.Header.CollectTotals(headers.Tables(0), arrivalCount, previousArrivalCount, dispatchCount, previousDispatchCount, arrivalEtsCount, previousArrivalEtsCount)

                                ' Show totals.
                                If Not (_totalArrival Is Nothing) Then _totalArrival.Value = arrivalCount
                                ' Each total is written only if SetupFields created its field. The
                                ' ETS totals use the arrival ETS counts.
                                If Not (_totalDispatch Is Nothing) Then _totalDispatch.Value = dispatchCount
                                If Not (_totalEts Is Nothing) Then _totalEts.Value = arrivalEtsCount
                                If Not (_totalArrivalPrev Is Nothing) Then _totalArrivalPrev.Value = previousArrivalCount
                                If Not (_totalDispatchPrev Is Nothing) Then _totalDispatchPrev.Value = previousDispatchCount
                                If Not (_totalEtsPrev Is Nothing) Then _totalEtsPrev.Value = previousArrivalEtsCount
                            End If
                        Catch ex As Exception
                            ' The exception goes to Report together with the query text. When
                            ' IsCritical returns True it is rethrown wrapped in AppException, and
                            ' otherwise the load fails by returning False after the Finally block
                            ' has run.
                            EH.Handler.Report(ex, selectList)
                            If EH.Handler.IsCritical(ex) Then
                                Throw New EH.AppException(ex)
                            End If
                            Return False
                        Finally
                            ' The shared PsiContext connection is never disposed here, because the
                            ' local connection variable is assigned only when a separate
                            ' connection was opened.
                            If Not headers Is Nothing Then
                                headers.Dispose()
                            End If
                            If Not adapter Is Nothing Then
                                adapter.Dispose()
                            End If
                            If Not connection Is Nothing Then
                                connection.Dispose()
                            End If
                        End Try
                    End If
                End If

                ' The intrastat toggles are not columns in the row. Each is True when its category
                ' converts to anything other than ReturnCategory.Null, so the category must
                ' already be loaded from column 15 or 16 above.
                If Context.OverallContext.EtsEnabled Then
                    If Not _intrastatArrivalEnabled Is Nothing Then
                        _intrastatArrivalEnabled.Value = Types.TypeConverter.ToReturnCategory(_categoryArrival.Value) <> Types.ReturnCategory.Null
                    End If

                    If Not _intrastatDispatchEnabled Is Nothing Then
                        _intrastatDispatchEnabled.Value = Types.TypeConverter.ToReturnCategory(_categoryDispatch.Value) <> Types.ReturnCategory.Null
                    End If

                    ' The VIES and ETS flags live in columns 23 and 24 and are read only when ETS
                    ' is enabled, which matches the save side.
                    InfluenceGroup.LoadField(_viesEnabled, row, 23)
                    InfluenceGroup.LoadField(_etsEnabled, row, 24)
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Writes the fields back to local settings and context flags for a TPD, or to the given
        ''' row for a PSI. It always returns True.
        ''' </summary>
        Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean

            If _isTpd Then
                ' The TPD record writes straight into the shared context and local settings, which
                ' OnLoadDataRow reads back under the same keys.
                Context.OverallContext.TpdActive = _mandatory.Value
                If Not (_usePsiRecipient Is Nothing) Then
                    Context.OverallContext.UsePsiRecipient = _usePsiRecipient.Value
                End If
                Context.OverallContext.LocalSetting("TpdDeclarant") = KeyField.Value
                Context.OverallContext.LocalSetting("TpdOrganisation") = _organisation.Value
                Context.OverallContext.LocalSetting("TpdStreetAddress") = _streetAddress.Value
                Context.OverallContext.LocalSetting("TpdPostCode") = _postcode.Value
                Context.OverallContext.LocalSetting("TpdPostalDistrict") = _postalDistrict.Value
                Context.OverallContext.LocalSetting("TpdContactPerson") = _contactPerson.Value
                Context.OverallContext.LocalSetting("TpdContactPhone") = _contactPhone.Value
                Context.OverallContext.LocalSetting("TpdContactFax") = _contactFax.Value
                Context.OverallContext.LocalSetting("TpdContactEmail") = _contactEmail.Value

                If Not _recipient Is Nothing Then
                    Context.OverallContext.LocalSetting("TpdRecipient") = _recipient.Value
                End If

                If Not _recipientReference Is Nothing Then
                    Context.OverallContext.LocalSetting("TpdRecipientReference") = _recipientReference.Value
                End If

                If Not _agreementId Is Nothing Then
                    Context.OverallContext.LocalSetting("TpdAgreementId") = _agreementId.Value
                End If

                If Not _authenticationCode Is Nothing Then
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        ' This is the counterpart of DecryptPassword in OnLoadDataRow. Belgium
                        ' stores the encrypted form, and other member states store the plain
                        ' value.
                        Context.OverallContext.LocalSetting("TpdAuthenticationCode") = Encryption.Utility.EncryptPassword(_authenticationCode.Value)
                    Else
                        Context.OverallContext.LocalSetting("TpdAuthenticationCode") = _authenticationCode.Value
                    End If
                End If

                ' In France, it is possible to specify default values for the
                ' points of entry and exit, grouped by national region.
                If Not _defaultNationalRegion Is Nothing Then
                    Context.OverallContext.LocalSetting("TpdRegion") = _defaultNationalRegion.Value
                End If

                ' The TPD values have just been persisted, so the dirty flag is cleared here. The
                ' PSI branch leaves HasChanges untouched.
                HasChanges = False
            Else
                ' Fields that are independent of the format. 
                MyBase.OnSaveDataRow(row)
                ' These ordinals must match the LoadField calls in OnLoadDataRow.
                SaveField(_organisation, row, 1)
                SaveField(_streetAddress, row, 2)
                SaveField(_postcode, row, 3)
                SaveField(_postalDistrict, row, 4)
                SaveField(_contactPerson, row, 5)
                SaveField(_contactPhone, row, 6)
                SaveField(_contactFax, row, 7)
                SaveField(_contactEmail, row, 8)
                SaveField(_recipient, row, 9)
                SaveField(_recipientReference, row, 10)
                SaveField(_agreementId, row, 11)


                ' Authentication code needs separate treatment for Belgium,
                ' for the other members the base class does the work.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso _
                    Not row Is Nothing AndAlso _
                    Not _authenticationCode Is Nothing Then
                    ' For Belgium the code is written encrypted while the field is visible or the
                    ' record is invalid. Otherwise column 12 is set to DBNull, which clears any
                    ' stored code. A Nothing row skips this block and falls through to SaveField.
                    If _authenticationCode.Visible OrElse Not IsValid Then
                        row.Item(12) = Encryption.Utility.EncryptPassword(_authenticationCode.Value)
                    Else
                        row.Item(12) = Convert.DBNull
                    End If
                Else
                    SaveField(_authenticationCode, row, 12)
                End If

                ' ETS and VIES flags.
                If Context.OverallContext.EtsEnabled Then
                    ' The ETS and VIES flags are written only when ETS is enabled, which matches
                    ' the condition under which OnLoadDataRow reads them.
                    SaveField(_etsEnabled, row, 24)
                    SaveField(_viesEnabled, row, 23)

                    If Not _intrastatArrivalEnabled Is Nothing Then
                        ' The categories are rebuilt from the toggles here, before the SaveField
                        ' calls for columns 15 and 16 below, so this block must stay ahead of
                        ' them. On reload, a toggle becomes True only if its category does not
                        ' convert to ReturnCategory.Null. The round trip therefore holds only if
                        ' the code for "disabled" converts to Null and the code for "enabled" does
                        ' not.
                        If _intrastatArrivalEnabled.Value Then
                            _categoryArrival.Value = Convert.ToChar(50)
                        Else
                            _categoryArrival.Value = Convert.ToChar(48)
                        End If
                    End If
                    If Not _intrastatDispatchEnabled Is Nothing Then
                        If _intrastatDispatchEnabled.Value Then
                            _categoryDispatch.Value = Convert.ToChar(50)
                        Else
                            _categoryDispatch.Value = Convert.ToChar(48)
                        End If
                    End If
                End If

                ' Fields that have labels that depend on the format.
                SaveField(_categoryArrival, row, 15)
                SaveField(_categoryDispatch, row, 16)
                ' The region is saved to column 18 for a PSI. The TPD region goes to the TpdRegion
                ' local setting instead.
                SaveField(_defaultNationalRegion, row, 18)
            End If

            Return True
        End Function

#End Region

#Region " Setup fields "

        ''' <summary>
        ''' Creates the fields for this record. Which fields exist depends on _isTpd, the member
        ''' state and the context flags, and fields that are not created remain Nothing. _addMode
        ''' still has its default value while the constructor runs, so the totals and threshold
        ''' fields are created whenever UseTotals allows them.
        ''' </summary>
        Private Sub SetupFields()

            ' Despite its name, this flag decides only whether the recipient field is created.
            Dim addDefaultNationalRegion As Boolean
            Dim categoriesCache As Caching.Cache

            ' Key field.
            ' When the VAT format is imported, enhance the key field
            ' with a mask. A validation and default value can be assigned,
            ' but since all documents are imported validation might not
            ' be appropriate.
            _mandatory = New BooleanField("Mandatory", Me, Localisation.Constants.Yes, Localisation.Constants.No)
            ' The switch itself always has to hold a value.
            _mandatory.Mandatory = True

            ' Setup Key Field.
            If _isTpd Then
                ' The PSI-recipient toggle is created only for a TPD record and only when the
                ' context allows it, so valRegion and the load and save methods must handle it
                ' being Nothing.
                If Context.OverallContext.AllowUsePsiRecipient Then
                    ' Use PSI identification as recipient for TPD declarations.
                    _usePsiRecipient = New BooleanField("UsePsiRecipient", Me, Localisation.Constants.Yes, Localisation.Constants.No)
                    _usePsiRecipient.Validator = New valUsePsiRecipient
                End If

                ' Setup key field.
                KeyField.Mask = Context.OverallContext.TpdVatFormat
                ' MaxLength is taken from the mask length. For example, a format mask of 11
                ' characters allows at most 11 characters of input.
                KeyField.MaxLength = Context.OverallContext.TpdVatFormat.Length
                KeyField.Validator = New valDeclarant
            Else
                ' Setup key field.
                KeyField.Mask = Context.OverallContext.PsiVatFormat
                KeyField.MaxLength = Context.OverallContext.PsiVatFormat.Length
                KeyField.Validator = New valDeclarant
            End If

            ' Fields that are independent of the format.
            _organisation = Validation.Utility.SetupTextField("Organisation", Me)
            ' Mandatory when the declarant is active, otherwise optional.
            _organisation.Validator = New valMandatoryText

            ' These fields get no custom validator beyond the one that SetupTextField sets up.
            _streetAddress = Validation.Utility.SetupTextField("StreetAddress", Me)
            _postcode = Validation.Utility.SetupTextField("PostCode", Me)
            _postalDistrict = Validation.Utility.SetupTextField("PostalDistrict", Me)
            _contactFax = Validation.Utility.SetupTextField("ContactFax", Me)
            _contactPerson = Validation.Utility.SetupTextField("ContactPerson", Me)
            ' Mandatory in Sweden, optional everywhere else.
            _contactPerson.Validator = New valContactPersonAndPhone

            _contactPhone = Validation.Utility.SetupTextField("ContactPhone", Me)
            ' Mandatory in Sweden, optional everywhere else.
            _contactPhone.Validator = New valContactPersonAndPhone

            _contactEmail = Validation.Utility.SetupTextField("ContactEmail", Me)
            ' Optional, but mandatory for Twinning.
            _contactEmail.Validator = New valContactEmail

            ' Recipient.
            ' The Recipient for the Declarant is used as a reference to the 
            ' certificate location in the filesystem. This allows overriding
            ' the recipient for a specific PSI.
            ' Recipient is always present for TPD.

            ' Other cases where Recipient field is possible:
            ' - PSI and  Declarant.TpdActive (if UsePsiRecipient not set)
            ' - TPD+ 
            ' - BE only one Collection Centre
            ' - LU only one Collection Centre

            If _isTpd Then
                ' Traced case by case, the flag ends up True for a TPD record, for a PSI when TPD
                ' is inactive, and, through the TPD+ step below, for a PSI when TPD is active. So
                ' the recipient field is created in every case, which valRecipientReference relies
                ' on when it reads rec.Recipient.Value.
                addDefaultNationalRegion = True
            Else
                If Not Context.OverallContext.TpdActive Then
                    addDefaultNationalRegion = True
                Else ' Context.OverallContext.TpdActive
                    If Context.OverallContext.UsePsiRecipient Then
                        addDefaultNationalRegion = True
                    End If
                End If
            End If
            
            ' For TPD+
            If Not _isTpd AndAlso Context.OverallContext.TpdActive Then
                addDefaultNationalRegion = True
            End If

            ' Belgium and Luxembourg set the flag when there is exactly one collection centre, in
            ' addition to the cases above.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.BE OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                ' Recipient allowed only for 1 Collection Centre
                If Context.OverallContext.CcCollectionCentres.Count = 1 Then
                    addDefaultNationalRegion = True
                End If
            End If

            If addDefaultNationalRegion Then
                _recipient = Validation.Utility.SetupTextField("Recipient", Me)
                ' The recipient path is limited to 128 characters and checked by valRecipient.
                _recipient.MaxLength = 128
                _recipient.Validator = New valRecipient
            End If

            ' Recipient reference.
            If _isTpd OrElse Not Context.OverallContext.TpdActive OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                _recipientReference = Validation.Utility.SetupTextField("RecipientReference", Me)
                _recipientReference.MaxLength = 35
                ' The "*" mask is set here with a maximum of 35 characters.
                _recipientReference.Mask = "*"
                _recipientReference.Validator = New valRecipientReference

                ' Agreement identifier.
                If Context.OverallContext.SendAgreementId Then
                    _agreementId = Validation.Utility.SetupTextField("AgreementId", Me)
                    ' The agreement identifier takes both its mask and its MaxLength from
                    ' AgreementIdFormat.
                    _agreementId.Mask = Context.OverallContext.AgreementIdFormat
                    _agreementId.MaxLength = Context.OverallContext.AgreementIdFormat.Length
                    _agreementId.Validator = New valAgreementId
                End If

                ' Authentication code.
                If Context.OverallContext.SendAuthentication Then
                    _authenticationCode = Validation.Utility.SetupTextField("AuthenticationCode", Me)
                    ' Austria gets an eight-character "A" mask and Belgium a "*" mask of up to 20
                    ' characters. Other member states keep whatever SetupTextField sets up.
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then
                        _authenticationCode.Mask = "AAAAAAAA"
                        _authenticationCode.MaxLength = 8
                    ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        _authenticationCode.Mask = "*"
                        _authenticationCode.MaxLength = 20
                    End If
                    _authenticationCode.Validator = New valAuthenticationCode
                End If
            End If

            ' In France, mandatory for internet declarations.
            ' It is not possible to add/edit the declarant if TPD is active.
            ' The list shall only contend regions with sub regions defined.
            ' The list of all national codes for TPD is used as pick-list.
            If _isTpd Then
                ' Only a French TPD record has a default region. A PSI record gets one instead
                ' when UseRegion is set, further below.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                    _defaultNationalRegion = New EnumField("Region", Me)
                    _defaultNationalRegion.MaxLength = Context.OverallContext.FieldLength("Region")
                    _defaultNationalRegion.Validator = New valRegion
                    Dim i As Integer
                    ' The loop walks from MaxYear down to MinYear and takes the first year with a
                    ' non-empty CcNationalRegions list. For example, if the newest year has no
                    ' regions and the one before has five, those five become the pick list. If no
                    ' year has any, the PickList is left unset.
                    For i = Context.OverallContext.MaxYear To Context.OverallContext.MinYear Step -1
                        If Context.OverallContext.YearContext(i).CcNationalRegions.Count <> 0 Then
                            _defaultNationalRegion.PickList = Context.OverallContext.YearContext(i).CcNationalRegions
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Return category arrival and dispatch (Intrastat)
                _categoryArrival = New EnumField("CategoryArrival", Me)
                ' Both category fields use valCategory, which makes them mandatory and applies the
                ' ETS toggles.
                _categoryArrival.Validator = New valCategory

                ' Arrival.

                ' If ETS is Enabled the make a caching subset that is
                ' necessary to control the use of _intrastatArrivalEnabled 
                ' and _intrastatDispatchEnabled. Categories G, F, and ETS
                ' have special threatments with Intrastat flag.

                categoriesCache = Nothing
                ' When ETS is enabled, a reduced category cache is built for the pick lists, and
                ' the ETS and Fiscal entries are turned into separate toggle fields instead of
                ' categories.
                If Context.OverallContext.EtsEnabled Then
                    categoriesCache = New Caching.Cache("IW_Categories")

                    Dim categoryCount As Integer = 0
                    ' Detailed, VeryDetailed and Reduced entries are kept and counted. ETS and
                    ' Fiscal entries are left out of the cache. Any other entry is kept but not
                    ' counted. For example, a cache holding Detailed, Fiscal, ETS and one other
                    ' entry gives categoryCount 1 and a pick list of two entries, and it creates
                    ' the ETS and VIES fields.
                    For Each item As Caching.CacheItem In Context.OverallContext.CategoriesCache
                        Select Case Types.TypeConverter.ToReturnCategory(item.Key)
                            Case Types.ReturnCategory.Detailed, _
                                Types.ReturnCategory.VeryDetailed, _
                                Types.ReturnCategory.Reduced

                                categoriesCache.Add(item)
                                categoryCount += 1

                            Case Types.ReturnCategory.ETS
                                ' Add ETS toggle.
                                _etsEnabled = New BooleanField("EtsEnabled", Me, Localisation.Constants.Yes, Localisation.Constants.No)

                                ' Add ETS counter fields.
                                _totalEts = New NumberField("TotalEts", New valTotalEts, Me)
                                ' The previous-year ETS total is created only when a year context
                                ' exists for the year before the latest one.
                                If Not Context.OverallContext.YearContext(Context.OverallContext.LatestYearInfo.Year - 1) Is Nothing Then
                                    ' Total previous year.
                                    _totalEtsPrev = New NumberField("TotalEtsPrev", New valTotalEts, Me)
                                End If

                            Case Types.ReturnCategory.Fiscal
                                _viesEnabled = New BooleanField("ViesEnabled", Me, Localisation.Constants.Yes, Localisation.Constants.No)

                            Case Else
                                categoriesCache.Add(item)

                        End Select
                    Next

                    ' Check whether the two intrastat fields are needed.
                    If categoryCount = 1 Then
                        ' The toggles are created only when exactly one countable category exists.
                        ' With two or more, the user picks the category directly from the list.
                        _intrastatArrivalEnabled = New BooleanField("IntrastatArrivalEnabled", Me, Localisation.Constants.Yes, Localisation.Constants.No)
                        _intrastatDispatchEnabled = New BooleanField("IntrastatDispatchEnabled", Me, Localisation.Constants.Yes, Localisation.Constants.No)
                    End If

                End If

                ' France always builds its own arrival list from the latest year's categories
                ' without "F", sorted by the Extra column, even when ETS is enabled. The dispatch
                ' list below does use the ETS cache when ETS is enabled, and otherwise the full
                ' French list including "F".
                If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                    Dim cache As New Caching.Cache("FR_Categories")

                    ' Exclude internet virtual category.
                    For Each item As Caching.CacheItem In Context.OverallContext.LatestYearInfo.CcReturnCategory
                        If item.Key <> "F" Then
                            cache.Add(item)
                        End If
                    Next

                    cache.SortingColumn = Caching.CacheColumn.Extra
                    _categoryArrival.PickList = cache

                ElseIf Context.OverallContext.EtsEnabled Then
                    _categoryArrival.PickList = categoriesCache
                Else
                    _categoryArrival.PickList = Context.OverallContext.CategoriesCache
                End If

                ' Dispatch.
                _categoryDispatch = New EnumField("CategoryDispatch", Me)
                _categoryDispatch.Validator = New valCategory

                If Context.OverallContext.EtsEnabled Then
                    _categoryDispatch.PickList = categoriesCache
                Else
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                        _categoryDispatch.PickList = Context.OverallContext.LatestYearInfo.CcReturnCategory
                    Else
                        _categoryDispatch.PickList = Context.OverallContext.CategoriesCache
                    End If
                End If

                ' If regions are used, the national region is always used as
                ' default national region.
                If Context.OverallContext.UseRegion Then
                    ' The same newest-year-first search as in the TPD branch fills the region pick
                    ' list for a PSI.
                    _defaultNationalRegion = New EnumField("Region", Me)
                    _defaultNationalRegion.MaxLength = Context.OverallContext.FieldLength("Region")
                    _defaultNationalRegion.Validator = New valRegion
                    Dim i As Integer
                    For i = Context.OverallContext.MaxYear To Context.OverallContext.MinYear Step -1
                        If Context.OverallContext.YearContext(i).CcNationalRegions.Count <> 0 Then
                            _defaultNationalRegion.PickList = Context.OverallContext.YearContext(i).CcNationalRegions
                            Exit For
                        End If
                    Next
                End If

                ' Last return number.
                _lastReturnNumber = New NumberField("LastReturnNumber", Me)

                ' Totals & thresholds.
                If Not _addMode Then
                    ' UseTotals decides per flow whether the total and threshold fields exist, so
                    ' an arrival-only setup leaves every dispatch total and threshold field as
                    ' Nothing.
                    Dim arrival As Boolean = Context.OverallContext.LatestYearInfo.UseTotals(Types.ReturnFlow.Arrival)
                    Dim dispatch As Boolean = Context.OverallContext.LatestYearInfo.UseTotals(Types.ReturnFlow.Dispatch)
                    If arrival Then

                        ' Add total and threshold current year.
                        _totalArrival = New NumberField("TotalArrival", Me)
                        _totalArrival.Validator = New valTotal

                        _thresholdArrival = New NumberField("ThresholdArrival", Me)
                        _thresholdArrival.Validator = New valThreshold
                    End If

                    If dispatch Then

                        ' Add total and threshold current year.
                        _totalDispatch = New NumberField("TotalDispatch", Me)
                        _totalDispatch.Validator = New valTotal

                        _thresholdDispatch = New NumberField("ThresholdDispatch", Me)
                        _thresholdDispatch.Validator = New valThreshold
                    End If

                    ' The previous-year fields need a year context for the year before the latest
                    ' one. valThreshold reads its thresholds from that context.
                    If Not Context.OverallContext.YearContext(Context.OverallContext.LatestYearInfo.Year - 1) Is Nothing Then
                        If arrival Then
                            ' Total and threshold previous year.
                            _totalArrivalPrev = New NumberField("TotalArrivalPrev", Me)
                            _totalArrivalPrev.Validator = New valTotal

                            _thresholdArrivalPrev = New NumberField("ThresholdArrivalPrev", Me)
                            _thresholdArrivalPrev.Validator = New valThreshold
                        End If

                        If dispatch Then
                            ' Total and threshold previous year.
                            _totalDispatchPrev = New NumberField("TotalDispatchPrev", Me)
                            _totalDispatchPrev.Validator = New valTotal

                            _thresholdDispatchPrev = New NumberField("ThresholdDispatchPrev", Me)
                            _thresholdDispatchPrev.Validator = New valThreshold
                        End If
                    End If
                End If
            End If

        End Sub
#End Region

#Region " Public properties "

        ''' <summary>
        ''' Read by ExLU_Autocomplete00, by valCategory and by the totals query in OnLoadDataRow.
        ''' Set it before loading or validating a new record, because the constructor has already
        ''' finished by the time this setter can run.
        ''' </summary>
        Public Property AddMode() As Boolean
            Get
                Return _addMode
            End Get
            Set(ByVal Value As Boolean)
                _addMode = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the same field that the validators read as _mandatory, so a caller toggling it
        ''' changes the mandatory state of most other fields.
        ''' </summary>
        Public ReadOnly Property TpdSwitch() As BooleanField
            Get
                Return _mandatory
            End Get
        End Property

        ' Indicates whether it is possible to use the PSI identification as a
        ' recipient for TPD declarations.
        Public ReadOnly Property UsePsiRecipient() As BooleanField
            Get
                Return _usePsiRecipient
            End Get
        End Property

        Public ReadOnly Property Organisation() As TextField
            Get
                Return _organisation
            End Get
        End Property

        Public ReadOnly Property StreetAddress() As TextField
            Get
                Return _streetAddress
            End Get
        End Property

        Public ReadOnly Property Postcode() As TextField
            Get
                Return _postcode
            End Get
        End Property

        Public ReadOnly Property PostalDistrict() As TextField
            Get
                Return _postalDistrict
            End Get
        End Property

        Public ReadOnly Property ContactPerson() As TextField
            Get
                Return _contactPerson
            End Get
        End Property

        Public ReadOnly Property ContactPhone() As TextField
            Get
                Return _contactPhone
            End Get
        End Property

        Public ReadOnly Property ContactFax() As TextField
            Get
                Return _contactFax
            End Get
        End Property

        Public ReadOnly Property ContactEmail() As TextField
            Get
                Return _contactEmail
            End Get
        End Property

        ''' <summary>
        ''' Always created by SetupFields. RecipientReference depends on it through the influence
        ''' list, and valRegion reads its Mandatory value.
        ''' </summary>
        Public ReadOnly Property Recipient() As TextField
            Get
                Return _recipient
            End Get
        End Property

        Public ReadOnly Property RecipientReference() As TextField
            Get
                Return _recipientReference
            End Get
        End Property

        Public ReadOnly Property AgreementId() As TextField
            Get
                Return _agreementId
            End Get
        End Property

        Public ReadOnly Property AuthenticationCode() As TextField
            Get
                Return _authenticationCode
            End Get
        End Property

        Public ReadOnly Property CategoryArrival() As EnumField
            Get
                Return _categoryArrival
            End Get
        End Property

        Public ReadOnly Property CategoryDispatch() As EnumField
            Get
                Return _categoryDispatch
            End Get
        End Property

        Public ReadOnly Property DefaultNationalRegion() As EnumField
            Get
                Return _defaultNationalRegion
            End Get
        End Property

        Public ReadOnly Property LastReturnNumber() As NumberField
            Get
                Return _lastReturnNumber
            End Get
        End Property

        Public ReadOnly Property TotalArrival() As NumberField
            Get
                Return _totalArrival
            End Get
        End Property

        Public ReadOnly Property TotalDispatch() As NumberField
            Get
                Return _totalDispatch
            End Get
        End Property

        Public ReadOnly Property TotalEts() As NumberField
            Get
                Return _totalEts
            End Get
        End Property

        Public ReadOnly Property TotalEtsPrev() As NumberField
            Get
                Return _totalEtsPrev
            End Get
        End Property

        Public ReadOnly Property TotalArrivalPrev() As NumberField
            Get
                Return _totalArrivalPrev
            End Get
        End Property

        Public ReadOnly Property TotalDispatchPrev() As NumberField
            Get
                Return _totalDispatchPrev
            End Get
        End Property

        Public ReadOnly Property ThresholdArrivalPrev() As NumberField
            Get
                Return _thresholdArrivalPrev
            End Get
        End Property

        Public ReadOnly Property ThresholdDispatchPrev() As NumberField
            Get
                Return _thresholdDispatchPrev
            End Get
        End Property

        Public ReadOnly Property ThresholdArrival() As NumberField
            Get
                Return _thresholdArrival
            End Get
        End Property

        Public ReadOnly Property ThresholdDispatch() As NumberField
            Get
                Return _thresholdDispatch
            End Get
        End Property

        Public ReadOnly Property IntrastatArrivalEnabled() As BooleanField
            Get
                Return _intrastatArrivalEnabled
            End Get
        End Property

        Public ReadOnly Property IntrastatDispatchEnabled() As BooleanField
            Get
                Return _intrastatDispatchEnabled
            End Get
        End Property

        Public ReadOnly Property ViesEnabled() As BooleanField
            Get
                Return _viesEnabled
            End Get
        End Property

        Public ReadOnly Property EtsEnabled() As BooleanField
            Get
                Return _etsEnabled
            End Get
        End Property

#End Region

#Region " Field Validators "

        ' Validate the declarant (PSI).
        Private Class valDeclarant _
            : Inherits KeyFieldValidator

            ' <summary>
            ' Evaluate the declarant (PSI).
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)

                ' Runs in this order: it sets Mandatory from the switch, forces the mask's country
                ' prefix, tries the Luxembourg auto-completion, runs the base text check, and
                ' finally upper-cases the value and checks it with VatCheck.
                Dim tpd As Boolean

                ' The field's InfluenceGroup is always the owning DeclarantRecord, because the key
                ' field belongs to this set.
                With CType(field.InfluenceGroup, DeclarantRecord)
                    field.Mandatory = ._mandatory.Value
                    tpd = ._isTpd
                End With

                ' In case the member state is determined by the format
                ' the first two characters are present and fixed for the
                ' member state.
                If Not (field.Mask Is Nothing) AndAlso field.Mask.Length >= 2 AndAlso _
                    field.Mask.Substring(0, 1) >= "a" AndAlso field.Mask.Substring(0, 1) <= "z" AndAlso _
                    field.Mask.Substring(1, 1) >= "a" AndAlso field.Mask.Substring(1, 1) <= "z" Then

                    ' A mask whose first two characters are lowercase letters fixes the prefix.
                    ' For example, a mask starting "ab" gives the prefix "AB". A value of "XY123"
                    ' becomes "AB123", and Nothing or "X" becomes "AB". HasChanges is saved and
                    ' restored so that this automatic edit does not mark the record dirty.
                    Dim currentDirty As Boolean = field.InfluenceGroup.HasChanges
                    Dim prefix As String = field.Mask.Substring(0, 2).ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    If field.Value Is Nothing Then
                        field.Value = prefix
                    ElseIf Not field.Value.StartsWith(prefix) Then
                        If field.Value.Length < 2 Then
                            field.Value = prefix
                        Else
                            field.Value = prefix & field.Value.Substring(2)
                        End If
                    End If

                    field.InfluenceGroup.HasChanges = currentDirty
                End If

                ' Auto-completion runs before the base evaluation so that the completed value is
                ' the one that gets validated.
                CType(field.InfluenceGroup, DeclarantRecord).ExLU_Autocomplete00(field)

                If tpd Then
                    ' A TPD key goes through the plain TextValidator instance instead of the
                    ' KeyFieldValidator base.
                    TextValidator.Instance.Evaluate(field)
                Else
                    MyBase.Evaluate(field)
                End If

                ' The value is upper-cased without changing the dirty state, and IsValid is then
                ' replaced by the VatCheck result for a PsiId.
                If field.IsValid And field.Mandatory Then
                    With field
                        Dim currentDirty As Boolean = field.InfluenceGroup.HasChanges
                        If Not .Value Is Nothing Then
                            .Value = .Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                        End If

                        field.InfluenceGroup.HasChanges = currentDirty
                        If tpd Then
                            .IsValid = VatCheck.Check(.Value, Types.VatType.PsiId, .IsEmpty)
                        Else
                            ' For a PSI the Swedish appendix-number prompt runs after the VAT
                            ' check, so it sees the updated IsValid.
                            .IsValid = VatCheck.Check(.Value, Types.VatType.PsiId, .IsEmpty)
                            ' Workaround.
                            ExSE1_AskAppendixNumbers(field)
                        End If
                    End With
                End If

            End Sub

        End Class

        ' Validate mandatory or optional text fields.
        Private Class valMandatoryText _
            : Inherits Validation.TextValidator

            ' <summary>
            ' Evaluate a text field.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                ' The organisation field is required exactly when the TPD switch or active flag is
                ' on.
                field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value

                ' Call base class.
                MyBase.Evaluate(field)
            End Sub

        End Class

        ' Validate the contact e-mail address.
        Private Class valContactEmail _
            : Inherits TextValidator

            ' <summary>
            ' Evaluate the e-mail address.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                ' The e-mail follows the switch when official output is by e-mail with automatic
                ' e-mail enabled, when output is by e-mail in France or Sweden, or when output is
                ' by post. In every other case it is optional.
                If Context.OverallContext.OfficialOutputBitmap = Types.OutputBitmap.Email AndAlso _
                     Context.EdiSettings.AutomaticEmail = True Then
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value
                ElseIf (Context.OverallContext.OfficialByEmail AndAlso _
                     (Context.OverallContext.MemberState = Culture.EU.MemberState.FR OrElse _
                     Context.OverallContext.MemberState = Culture.EU.MemberState.SE)) Then
                    ' It is allways a good idea to define an e-mail address for
                    ' the declarer in France or Sweden.
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value
                ElseIf Context.OverallContext.OfficialByPost Then
                    ' In other cases, the e-mail address is optional unless
                    ' it is the routing address (which is shown as a separate
                    ' parameter).
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value
                Else
                    field.Mandatory = False
                End If

                MyBase.Evaluate(field)

                ' Validate email syntax.
                If Not field.IsEmpty Then
                    ' A non-empty value is also checked for e-mail syntax. When the field is
                    ' mandatory and the syntax fails, IsEmpty is set as well, so it is treated
                    ' like a missing mandatory value.
                    field.IsValid = Strings.Utility.IsValidEmail(field.Value)
                    If field.Mandatory And Not field.IsValid Then
                        field.IsEmpty = True
                    End If
                End If
            End Sub

        End Class

        ' Validate contact person and phone number. They are mandatory
        ' for Swedish declarations and optional for other member states.
        Private Class valContactPersonAndPhone _
            : Inherits TextValidator

            ' <summary>
            ' Evaluate the contact person and phone.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                ' Sweden ties the contact person and phone to the switch. In every other member
                ' state they are optional.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value
                Else
                    field.Mandatory = False
                End If

                MyBase.Evaluate(field)
            End Sub

        End Class

        ' Validate the Agreement id field (BE and SE).
        Private Class valAgreementId _
            : Inherits TextValidator

            ' <summary>
            ' Evaluate the agreement identifier.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)

                ' In Sweden, mandatory if the RoutingAddress is an agreement id.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.SE AndAlso _
                    Context.OverallContext.RoutingAddressUse = Types.RoutingAddressUse.Cna Then

                    ' In Sweden with a Cna routing address, the identifier is filled from
                    ' ReverseRoutingAddress and disabled, and the dirty flag is restored so that
                    ' this does not count as a user change.
                    field.Mandatory = True
                    Dim dirty As Boolean = field.InfluenceGroup.HasChanges
                    field.Value = Context.OverallContext.ReverseRoutingAddress
                    field.InfluenceGroup.HasChanges = dirty
                    field.Enabled = False

                ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                    field.Mandatory = False
                    ' In every other case the field follows the enabled state of the record.
                    field.Enabled = field.InfluenceGroup.Enabled
                Else
                    ' Optional for other member states.
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value
                    field.Enabled = field.InfluenceGroup.Enabled
                End If

                MyBase.Evaluate(field)
            End Sub

        End Class

        ' Validate the Authentication code (AT, BE and SE).
        Private Class valAuthenticationCode _
            : Inherits TextValidator

            ' <summary>
            ' Evaluate the authentication code.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                ' Always mandatory in Austria, never mandatory for Belgium.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then
                    ' Austria always requires the code, Belgium never does, and other member
                    ' states follow the switch.
                    field.Mandatory = True
                ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                    field.Mandatory = False
                Else
                    ' Optional for other member states.
                    field.Mandatory = CType(field.InfluenceGroup, DeclarantRecord)._mandatory.Value

                End If
                MyBase.Evaluate(field)
            End Sub

        End Class

        ' Validate the switch to use PSI recipient.
        Private Class valUsePsiRecipient _
            : Inherits EnumValidator

            ' <summary>
            ' Evaluate the switch to use PSI recipient.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                ' The PSI-recipient toggle is required when the switch is on.
                Dim rec As DeclarantRecord = CType(field.InfluenceGroup, DeclarantRecord)
                field.Mandatory = rec._mandatory.Value
                rec = Nothing
                MyBase.Evaluate(field)
            End Sub

        End Class

        ' Validate the default region field.
        Private Class valRegion _
            : Inherits EnumValidator

            ' <summary>
            ' Evaluate the default region.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                ' In France the region is required to the same degree as the recipient, or as the
                ' switch when there is no recipient field. In every other member state it is
                ' optional.
                Dim rec As DeclarantRecord = CType(field.InfluenceGroup, DeclarantRecord)

                ' The region field is only mandatory in France.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then

                    If rec.Recipient Is Nothing Then
                        field.Mandatory = rec._mandatory.Value
                    Else
                        field.Mandatory = rec.Recipient.Mandatory
                    End If

                Else
                    field.Mandatory = False
                End If

                ' Hide field in case TPD contains a recipient.
                If rec._isTpd Then
                    ' For a TPD record with the PSI-recipient toggle, the region is hidden while
                    ' the toggle is on, and it is never mandatory, even in France.
                    If Not (rec.UsePsiRecipient Is Nothing) Then
                        field.Visible = Not rec.UsePsiRecipient.Value
                        field.Mandatory = False
                    End If
                End If

                rec = Nothing

                MyBase.Evaluate(field)
            End Sub

        End Class

        ''' <summary>
        ''' Validates the certificate password by opening the recipient's file with it, then checks
        ''' the certificate and reports the outcome through the record's Message and MessageColor.
        ''' </summary>
        Private Class valRecipientReference _
            : Inherits TextValidator

            ''' <summary>
            ''' The reference becomes mandatory as soon as a recipient path is entered. An empty
            ''' reference skips the certificate check.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
                Dim rec As DeclarantRecord = CType(field.InfluenceGroup, DeclarantRecord)

                ' Recipient reference is mandatory if Recipient is present.
                field.Mandatory = Not String.IsNullOrEmpty(rec.Recipient.Value)

                MyBase.Evaluate(field)

                If Not String.IsNullOrEmpty(field.Value) Then
                    ' Get certificate, validate, and return expiry date

                    Dim cert As X509Certificate2 = Nothing

                    ' Any exception from opening or checking the certificate, such as a wrong
                    ' password or an unreadable file, marks the field invalid and shows the
                    ' CertPasswordIncorrect caption.
                    Try
                        ' The private key is loaded into a temporary key set, which is released
                        ' again when the certificate is reset below.
                        cert = New X509Certificate2(rec.Recipient.Value, _
                                field.Value, _
                                X509KeyStorageFlags.DefaultKeySet)

                        ' verify the validity of the certificate
                        If Not ValidateCertificate(cert) Then
                            ' A failed expiry, date or chain check gives the
                            ' UnableRetrieveCertValidity caption in red.
                            field.IsValid = False
                            rec._Message = Localisation.ResourceManager.GetCaption("UnableRetrieveCertValidity")
                            rec._MessageColor = System.Drawing.Color.Red
                        Else
                            ' Get Expiry date, and post it to the message label.
                            Dim ValidityDate As Date = GetCertificateExpiryDate(cert)
                            ' Date.MinValue is the failure value of GetCertificateExpiryDate. Any
                            ' other date is appended to the CertValidity caption and shown in
                            ' green.
                            If ValidityDate <> Date.MinValue Then
                                rec._Message = Localisation.ResourceManager.GetCaption("CertValidity") & String.Format(" {0}", ValidityDate)
                                rec._MessageColor = System.Drawing.Color.Green
                            Else
                                rec.RecipientReference.IsValid = False
                                rec._Message = Localisation.ResourceManager.GetCaption("UnableRetrieveCertValidity")
                                rec._MessageColor = System.Drawing.Color.Red
                            End If
                        End If

                    Catch ex As Exception
                        field.IsValid = False
                        rec._Message = Localisation.ResourceManager.GetCaption("CertPasswordIncorrect")
                        rec._MessageColor = System.Drawing.Color.Red
                    Finally
                        If Not cert Is Nothing Then
                            ' Reset runs even after a failure, so the certificate and its key are
                            ' released at the end of every check.
                            cert.Reset()
                        End If
                    End Try

                End If

                rec = Nothing
            End Sub

        End Class

        ''' <summary>
        ''' Checks that the recipient path names an existing file. It never makes the field
        ''' mandatory.
        ''' </summary>
        Private Class valRecipient _
             : Inherits TextValidator

            ''' <summary>
            ''' The message is cleared first so that an earlier certificate result does not stay on
            ''' screen. valRecipientReference refills it when the reference is evaluated.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
                Dim rec As DeclarantRecord = CType(field.InfluenceGroup, DeclarantRecord)

                rec._Message = String.Empty
                field.Mandatory = False

                MyBase.Evaluate(field)   ' check for blank

                If Not String.IsNullOrEmpty(field.Value) Then
                    ' Only the existence of the file is checked here. Opening and validating the
                    ' certificate is left to valRecipientReference.
                    If IO.File.Exists(field.Value) Then
                        ' File exists
                        field.IsValid = True
                    Else
                        Trace.WriteLine("Certificate does not exist at specified location")
                        field.IsValid = False
                        rec._Message = Localisation.ResourceManager.GetCaption("CertLocationIncorrect")
                        rec._MessageColor = System.Drawing.Color.Red
                    End If

                End If

                rec = Nothing
            End Sub

        End Class

        ''' <summary>
        ''' Makes the category mandatory, picks the only entry automatically in add mode, and in ETS
        ''' mode derives the category from its intrastat toggle.
        ''' </summary>
        Private Class valCategory _
             : Inherits EnumValidator

            Public Overrides Sub Evaluate(ByVal Field As Validation.EnumField)
                ' Perform the standard check procedure.
                Field.Mandatory = True

                If CType(Field.InfluenceGroup, DeclarantRecord)._addMode Then
                    ' A pick list with exactly one entry is selected automatically for a new
                    ' record, without marking the record dirty.
                    If Field.PickList.Count = 1 Then
                        Dim dirty As Boolean = Field.InfluenceGroup.HasChanges
                        Field.Value = Field.PickList.GetByIndex(0).Key
                        Field.InfluenceGroup.HasChanges = dirty
                    End If
                End If

                If Context.OverallContext.EtsEnabled Then
                    Dim rec As DeclarantRecord = CType(Field.InfluenceGroup, DeclarantRecord)
                    ' The toggle rule applies to the arrival category only when its toggle exists
                    ' and either this evaluation was triggered by the toggle or the record is in
                    ' add mode. The dispatch branch below works the same way. The two codes
                    ' written here match those in OnSaveDataRow.
                    If Field Is rec._categoryArrival AndAlso _
                        Not rec._intrastatArrivalEnabled Is Nothing AndAlso _
                        (Field.IsInfluencedBy(rec._intrastatArrivalEnabled) _
                            OrElse rec._addMode) Then

                        If rec._intrastatArrivalEnabled.Value Then
                            Field.Value = Convert.ToChar(50)
                        Else
                            Field.Value = Convert.ToChar(48)
                        End If

                    ElseIf Field Is rec._categoryDispatch AndAlso _
                        Not rec._intrastatDispatchEnabled Is Nothing AndAlso _
                        (Field.IsInfluencedBy(rec._intrastatDispatchEnabled) _
                            OrElse rec._addMode) Then

                        If rec._intrastatDispatchEnabled.Value Then
                            Field.Value = Convert.ToChar(50)
                        Else
                            Field.Value = Convert.ToChar(48)
                        End If

                    End If
                    rec = Nothing

                End If

                ' Evaluate base class.
                MyBase.Evaluate(Field)
            End Sub

        End Class

        ' Validate the ETS total.
        Private Class valTotalEts _
            : Inherits NumberValidator

            ' <summary>
            ' Evaluates the ETS total.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As NumberField)

                ' Only visibility is set: the ETS totals are shown while the ETS toggle exists and
                ' is on.
                With CType(field.InfluenceGroup, DeclarantRecord)
                    If Not ._etsEnabled Is Nothing AndAlso ._etsEnabled.Value Then
                        field.Visible = True
                    Else
                        field.Visible = False
                    End If
                End With

            End Sub

        End Class

        ' Validate the totals.
        Private Class valTotal _
            : Inherits NumberValidator

            ' <summary>
            ' Evaluates the total.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As NumberField)

                ' The flow is chosen from the field name, so "TotalArrivalPrev" counts as arrival
                ' because it also starts with "TotalArrival". Both the current and the
                ' previous-year totals take their caption and MaxValue from the latest year's
                ' threshold.
                Dim category As EnumField
                Dim flow As Types.ReturnFlow

                ' Determine category, threshold and flow.
                If field.Name.StartsWith("TotalArrival", System.StringComparison.InvariantCultureIgnoreCase) Then
                    category = CType(field.InfluenceGroup, DeclarantRecord).CategoryArrival
                    flow = Types.ReturnFlow.Arrival
                Else
                    category = CType(field.InfluenceGroup, DeclarantRecord).CategoryDispatch
                    flow = Types.ReturnFlow.Dispatch
                End If

                If category.IsValid Then
                    Try
                        Dim categoryCode As Types.ReturnCategory
                        Dim threshold As Context.ThresholdCategory
                        Dim statistical As Boolean
                        Dim caption As String

                        categoryCode = Types.TypeConverter.ToReturnCategory(category.Value)
                        threshold = Context.OverallContext.LatestYearInfo.ThresholdCategory(categoryCode)

                        statistical = threshold.UseStatisticalValue
                        If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                            ' In France the caption switches from statistical to invoice value
                            ' once the current calendar year reaches the year in this condition.
                            If Date.Now.Year >= 2006 Then
                                statistical = False
                            End If
                        End If

                        If statistical Then
                            caption = Localisation.ResourceManager.GetCaption("SumTotalStatistical", "PSIDetails")
                        Else
                            caption = Localisation.ResourceManager.GetCaption("SumTotalInvoice", "PSIDetails")
                        End If

                        field.Caption = caption & " " & Context.OverallContext.LatestYearInfo.CcReturnFlow(Types.TypeConverter.ToString(flow)).Description
                        ' The threshold value for the flow becomes the field's upper limit, so a
                        ' total above the threshold is flagged by the base NumberValidator.
                        field.MaxValue = threshold.ThresholdValue(flow)
                        field.Visible = True

                        ' A Null category hides the total while ETS is on, because then only the
                        ' ETS total applies.
                        If categoryCode = Types.ReturnCategory.Null Then
                            Dim etsEnabled As BooleanField = CType(field.InfluenceGroup, DeclarantRecord)._etsEnabled
                            If Not (etsEnabled Is Nothing) AndAlso etsEnabled.Value Then
                                field.Visible = False
                            End If
                        End If

                    Catch ex As Exception
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then
                            Throw New EH.AppException(ex)
                        End If

                        field.Visible = False

                    End Try
                Else
                    field.Visible = False
                End If

                ' The base evaluation runs with the dirty flag saved and restored, so the caption
                ' and limit changes above do not mark the record dirty.
                Dim dirty As Boolean = field.InfluenceGroup.HasChanges
                MyBase.Evaluate(field)
                field.InfluenceGroup.HasChanges = dirty

            End Sub

        End Class

        ' Validate the thresholds.
        Private Class valThreshold _
            : Inherits NumberValidator

            ' <summary>
            ' Evaluate a threshold.
            ' </summary>
            ' <param name="field">Field to evaluate.</param>
            Public Overrides Sub Evaluate(ByVal field As NumberField)

                ' The threshold is visible if the declaration has a valid category.
                Dim category As EnumField
                ' As in valTotal, the flow comes from the name prefix. Fields ending in "Prev"
                ' read the previous year's threshold, and the others read the latest year's.
                Dim flow As Types.ReturnFlow

                ' Determine category, threshold and flow.
                If field.Name.StartsWith("ThresholdArrival", System.StringComparison.InvariantCultureIgnoreCase) Then
                    category = CType(field.InfluenceGroup, DeclarantRecord).CategoryArrival
                    flow = Types.ReturnFlow.Arrival
                Else
                    category = CType(field.InfluenceGroup, DeclarantRecord).CategoryDispatch
                    flow = Types.ReturnFlow.Dispatch
                End If

                If category.IsValid Then
                    Try
                        Dim categoryCode As Types.ReturnCategory
                        Dim threshold As Context.ThresholdCategory
                        categoryCode = Types.TypeConverter.ToReturnCategory(category.Value)
                        If field.Name.EndsWith("Prev", System.StringComparison.InvariantCultureIgnoreCase) Then
                            threshold = Context.OverallContext.YearContext(Context.OverallContext.LatestYearInfo.Year - 1).ThresholdCategory(categoryCode)
                        Else
                            threshold = Context.OverallContext.LatestYearInfo.ThresholdCategory(categoryCode)
                        End If

                        ' Show the threshold when...
                        '   - the threshold is not 0
                        '   - the threshold is not 99999999999999
                        '   - it is not special category 'Very detailed'
                        Dim value As Decimal = threshold.ThresholdValue(flow)
                        ' The threshold is hidden when it is 0 or the value 99999999999999, or
                        ' when the category is VeryDetailed. Otherwise it is shown and filled with
                        ' the threshold value without marking the record dirty.
                        If value = 0 OrElse value = 99999999999999D Then
                            field.Visible = False
                        ElseIf categoryCode = Types.ReturnCategory.VeryDetailed Then
                            field.Visible = False
                        Else
                            field.Visible = True

                            ' Assign threshold.
                            Dim dirty As Boolean = field.InfluenceGroup.HasChanges
                            field.Value = value
                            field.InfluenceGroup.HasChanges = dirty
                        End If

                    Catch ex As Exception
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then
                            Throw New EH.AppException(ex)
                        End If

                        field.Visible = False

                    End Try
                Else
                    field.Visible = False
                End If

                MyBase.Evaluate(field)

            End Sub

        End Class

#End Region

#Region "PSI Certificate related handling"

        ''' <summary>
        ''' Validates the certificate.
        ''' </summary>
        ''' <param name="cert">The cert.</param>
        ''' <returns></returns>
        Public Shared Function ValidateCertificate(ByVal cert As X509Certificate2) As Boolean

            ' Validate the certificate chain.
            ' This code assumes that you trust your trusted root authority certificate and
            ' storage location permissions, ie you are not using a self-signed certificate.
            ' If using self-signed certificates, any user of the certificate attaches or
            ' creates a trusted store in their own certificate store.  This code does not
            ' allow for such certificate usage.

            If cert Is Nothing Then Return False

            ' Returns False when the current local time is outside NotBefore to NotAfter, or when
            ' the chain does not build. The chain build checks revocation online for the whole
            ' chain, with a one-minute timeout for URL retrieval. Exceptions are passed to Report
            ' and also give False.
            Dim chn As X509Chain = Nothing
            Try
                If Now > cert.NotAfter OrElse Now < cert.NotBefore Then
                    Trace.WriteLine("Certificate is expired or not yet valid.")
                    Return False
                End If

                chn = New X509Chain()
                chn.ChainPolicy.RevocationMode = X509RevocationMode.Online
                chn.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
                chn.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 1, 0)
                chn.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag
                If Not chn.Build(cert) Then
                    Trace.WriteLine("Certificate chain validation failed.")

                    ' List the chain status.
                    Dim chainStatus As X509ChainStatus
                    ' Each chain status is written to the trace before returning, to show why the
                    ' build failed.
                    For Each chainStatus In chn.ChainStatus
                        Trace.WriteLine(String.Format("Status: {0}", chainStatus.StatusInformation))
                    Next
                    Return False
                End If

                Return True
            Catch ex As Exception
                EH.Handler.Report(ex, "An error occurred during certificate validation.")

                Return False
            Finally
                chn = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets the certificate expiry date to be displayed in the GUI.
        ''' </summary>
        ''' <param name="cert">The cert.</param>
        ''' <returns></returns>
        Public Shared Function GetCertificateExpiryDate(ByVal cert As X509Certificate2) As Date
            ' Extract the certificate expiry date

            Try
                ' Returns NotAfter, or Date.MinValue for a Nothing certificate or an exception.
                ' valRecipientReference treats MinValue as a failure.
                If cert Is Nothing Then Return Date.MinValue

                Return cert.NotAfter
            Catch ex As Exception
                EH.Handler.Report(ex, "An error occurred during certificate loading.")
                Return Date.MinValue
            End Try
        End Function
#End Region


#Region " Utility routines "

        ' Assigns the influence lists to fields belonging to the group.
        Private Sub AssignInfluenceLists()
            ' Links the switch to the key field and to every field whose validator reads
            ' _mandatory, so toggling it re-evaluates them. Some entries may be Nothing, depending
            ' on SetupFields.
            Validation.Utility.AssignInfluenceList(_mandatory, KeyField, _organisation, _usePsiRecipient, _recipient, _recipientReference, _agreementId, _authenticationCode, _contactPerson, _contactPhone, _contactEmail, _defaultNationalRegion)

            ' The PSI-recipient toggle drives the recipient and the region, which valRegion hides
            ' while the toggle is on.
            Validation.Utility.AssignInfluenceList(_usePsiRecipient, _recipient, _defaultNationalRegion)

            ' A category change re-evaluates its totals and thresholds, whose visibility, caption
            ' and limits depend on the category.
            Validation.Utility.AssignInfluenceList(_categoryArrival, _totalArrival, _thresholdArrival, _totalArrivalPrev, _thresholdArrivalPrev)
            Validation.Utility.AssignInfluenceList(_categoryDispatch, _totalDispatch, _thresholdDispatch, _totalDispatchPrev, _thresholdDispatchPrev)
            If Context.OverallContext.EtsEnabled Then
                Validation.Utility.AssignInfluenceList(_etsEnabled, _totalEts, _totalEtsPrev)
            End If

            ' In France, if default national region is set then recipient
            ' is hidden. 
            If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                Validation.Utility.AssignInfluenceList(_defaultNationalRegion, _recipient)
            End If

            If Context.OverallContext.EtsEnabled Then
                ' These links let valCategory see, through IsInfluencedBy, that a toggle triggered
                ' the evaluation and should rewrite the category.
                Validation.Utility.AssignInfluenceList(_intrastatArrivalEnabled, _categoryArrival)
                Validation.Utility.AssignInfluenceList(_intrastatDispatchEnabled, _categoryDispatch)
            End If

            ' A change of recipient path re-evaluates the reference, whose Mandatory depends on
            ' the path and whose certificate check opens that file.
            Validation.Utility.AssignInfluenceList(Me.Recipient, _
                                        Me.RecipientReference)

        End Sub

        ' <summary>
        ' The Luxembourg format allows in the PSI Registration number an 8 digit symbol as
        ' a shortcut for the number followed by '00'.
        '
        ' This procedure auto-completes the value when the field is validated.
        '
        ' This is implemented for the TPD declarant and the PSI Registration number
        ' since both allow such input in the LU version.
        ' </summary>
        ' <param name="field">Field to process.</param>
        Private Sub ExLU_Autocomplete00(ByVal [field] As TextField)
            ' Applies at most once per record, and only in add mode or for a TPD record in
            ' Luxembourg. An eight-character value that passes VatCheck with "00" appended is
            ' completed, for example "12345678" becomes "1234567800". For a PSI this happens only
            ' if that completed key is not already in CcDeclarants.
            If _autoCompleted Then Exit Sub

            If _addMode OrElse Me._isTpd = True Then
                With [field]
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
                        If Not .Value Is Nothing AndAlso .Value.Length = 8 AndAlso VatCheck.Check(.Value & "00", Types.VatType.PsiId) Then
                            If Me._isTpd OrElse Not Context.OverallContext.CcDeclarants.Contains(.Value & "00") Then
                                .Value &= "00"
                                .IsValid = True
                                .IsEmpty = False
                                _autoCompleted = True
                            End If
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' In Sweden, when a valid key that does not end in "0" differs from the original key, the
        ''' user is asked to confirm. If the user declines, the last character is removed, for
        ''' example "AB1231" becomes "AB123", and the field is marked invalid and empty.
        ''' </summary>
        Private Shared Sub ExSE1_AskAppendixNumbers(ByVal field As TextField)
            With field
                If Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
                    If .IsValid AndAlso Not .Value.EndsWith("0") AndAlso _
                        CType(.InfluenceGroup, DeclarantRecord).OriginalKeyFieldValue <> .Value Then

                        If Not Localisation.Message.Confirm("MoreThanOnePsiAllowed") Then
                            field.Value = field.Value.Substring(0, field.Value.Length - 1)
                            field.IsValid = False
                            field.IsEmpty = True
                        End If
                    End If
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
