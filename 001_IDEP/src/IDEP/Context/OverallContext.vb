Imports System.Xml
Imports System.Globalization
Imports Jalvedor
Imports Jalvedor.Database
Imports Jalvedor.Xml
Imports IDEP.Schemas
Imports IDEP.Types
Imports Configuration
Imports IDEP.CacheObjects
Imports System.Collections.Specialized

Namespace IDEP.Context
''' <summary>
''' Holds the application-wide configuration and runtime state as shared members of a class that
''' cannot be instantiated. Initialise reads the member-state settings file into fields and caches,
''' builds one MsYearContext per yearly settings file, checks registration and payment, and reads
''' the downloaded extra-info text. LoadAfterUpgradeData then opens the local database and registers
''' dynamic caches for import definitions, exchange rates, declarants and local settings. Most
''' properties return values captured in those two steps; some combine results across all year
''' contexts, and some prefer a LocalSettings value over the member-state default. Any load failure
''' sets the shared safe-mode flag, which later steps check so they skip work. CloseConnections,
''' FullClosedown, RestartAfterClosedown and Clear close and rebuild this state.
''' </summary>
Public NotInheritable Class OverallContext
  Private Sub New()
  End Sub
  ''' <summary>
  ''' Fallback packed period, four-digit year then two-digit month. The Brexit, XI and XU start
  ''' periods use it whenever the extra-info text lacks a tag or holds an invalid value for it.
  ''' </summary>
  Private Const DEFAULT_PERIOD As String = "202101"
  ''' <summary>
  ''' Startup messages keyed by two-letter language code. CheckExtraInfo rebuilds it and
  ''' GetExtraInfo reads it; it stays Nothing until CheckExtraInfo has run once.
  ''' </summary>
  Private Shared _extraInfos As SortedList
  ''' <summary>
  ''' Markers searched for in the extra-info text. Each period marker is followed on the same line
  ''' by a packed period, such as the marker and then 202101.
  ''' </summary>
  Public Const BREXIT_START_PERIOD As String = "BREXIT_START_PERIOD:"
  Public Const XI_START_PERIOD As String = "XI_START_PERIOD:"
  Public Const XU_START_PERIOD As String = "XU_START_PERIOD:"
  ''' <summary>
  ''' In the text this marker is followed directly by a two-letter language code and one separator
  ''' character before the message itself. Several such blocks may appear, one per language.
  ''' </summary>
  Public Const STARTUP_MESSAGE As String = "STARTUP_MESSAGE_"
  ''' <summary>
  ''' Followed in the text by TRUE or FALSE, in any letter case; other text leaves the current flag
  ''' unchanged.
  ''' </summary>
  Public Const USE_XI_VATNUMBERS As String = "USE_XI_VATNUMBERS:"
  ''' <summary>
  ''' Declarant id saved by FullClosedown and restored by RestartAfterClosedown, but only if that
  ''' declarant still exists after the reload.
  ''' </summary>
  Private Shared _previousPsiId As String
  ''' <summary>
  ''' Captions that only DoLocalisations fills, and only for LU. LookupReturnCategoryShort returns
  ''' them, so for other member states it yields Nothing for category codes B, 1, 2 and 3.
  ''' </summary>
  Private Shared _bop As String
  Private Shared _intrastat As String

  ''' <summary>
  ''' Highest year for which a yearly settings file was found. Together with _minYear it bounds the
  ''' period caches, IsPeriodInRange and the period check on extra-info values.
  ''' </summary>
  Private Shared _maxYear As Integer

  ''' <summary>
  ''' Registration year read during LoadYearDependentData. The MaxRegistrationYear getter never
  ''' reports it below a floor that depends on the member state.
  ''' </summary>
  Private Shared _maxRegistrationYear As Integer
  Private Shared _minYear As Integer
  Private Shared _memberState As Culture.EU.MemberState
  Private Shared _user As User
  Private Shared _workstation As String
  ''' <summary>
  ''' Two-character code used to complete a missing or malformed workstation code.
  ''' LoadYearIndependentData forces it to "AA" when the settings give no value of exactly two
  ''' characters.
  ''' </summary>
  Private Shared _defaultWorkstation As String
  Private Shared _ccCollectionCentres As Caching.Cache
  Private Shared _ccDepartmentMapping As Caching.Cache
  Private Shared _ccUnitQualifiers As Caching.Cache
  ''' <summary>
  ''' Owns every dynamic database cache that LoadAfterUpgradeData adds. ForceRefresh,
  ''' StartRefreshment and StopRefreshment for those caches all go through it.
  ''' </summary>
  Private Shared _cacheManager As Caching.CacheManager
  Private Shared _dbIdep As PritalorDataConnection
  ''' <summary>
  ''' Local database connection that LoadAfterUpgradeData opens and the Connection property exposes.
  ''' Until then it is Nothing, and after FullClosedown it is Nothing again.
  ''' </summary>
  Private Shared _dbLocal As PritalorDataConnection
  Private Shared _ccExchangeRates As Caching.Cache
  Private Shared _ccImportDefinitions As Caching.Cache
  Private Shared _ccDeclarants As Caching.Cache
  ''' <summary>
  ''' Typed view over the LocalSettings table cache. It is Nothing before LoadAfterUpgradeData, and
  ''' the getters of TpdActive, UsePsiRecipient and the Official* properties read it directly.
  ''' </summary>
  Private Shared _localSettings As TypedCache
  ''' <summary>
  ''' Set by Initialise. When True, LoadYearDependentData and LoadAfterUpgradeData return without
  ''' loading anything.
  ''' </summary>
  Private Shared _noFullLoad As Boolean
  ''' <summary>
  ''' ETS is only read from the settings for DK and LU; for every other member state it is forced
  ''' off during load.
  ''' </summary>
  Private Shared _etsEnabled As Boolean
  Private Shared _deleteWithoutArchive As Boolean
  Private Shared _preselectCN8 As Boolean
  Private Shared _agreementIdFormat As String
  Private Shared _applicationReference As String
  Private Shared _associationAssignedCode As String
  Private Shared _defaultAutoEmail As Boolean
  Private Shared _copyNumericModelData As Boolean
  Private Shared _draftOnDisk As Boolean
  Private Shared _edifactDirectory As String
  Private Shared _edifactSyntax As String
  Private Shared _extraOutput As Boolean
  Private Shared _psiVatFormat As String
  Private Shared _routingAddressUse As RoutingAddressUse
  Private Shared _sendAgreementId As Boolean
  Private Shared _sendApplicationReference As Boolean
  Private Shared _sendAuthentication As Boolean
  Private Shared _sendFirstLastIndicator As Boolean
  Private Shared _sendCnaInfo As Boolean
  Private Shared _sendDeclarantInfo As Boolean
  Private Shared _sendNilIndicator As Boolean
  Private Shared _sendRecipientReference As Boolean
  Private Shared _sendThresholdCategory As Boolean

  Private Shared _tpdIsInternational As Boolean
  Private Shared _tpdVatFormat As String
  Private Shared _url As System.Uri
  Private Shared _useCompression As OutputBitmap
  Private Shared _useEncryption As OutputBitmap
  Private Shared _version As String
  Private Shared _release As String
  Private Shared _xmlOutput As Boolean
  Private Shared _yearWithCentury As Boolean
  Private Shared _messageEnabled As Boolean
  Private Shared _subjectEnabled As Boolean
  Private Shared _deadline As Boolean
  ''' <summary>
  ''' Exchange rate used for euro conversion. It is one for EMU members and zero when no usable EUR
  ''' rate is cached; see FetchEuroRate.
  ''' </summary>
  Private Shared _euroRate As Decimal
  Private Shared _addedDeclarationIsNew As Boolean
  Private Shared _disketteOutputExtension As String
  Private Shared _psiRangesApplicable As Boolean
  Private Shared _messageSendEmail As Boolean
  Private Shared _allowUsePsiRecipient As Boolean
  Private Shared _archiveEnabled As Boolean
  Private Shared _noUpgradeMessJanuary As Boolean
  Private Shared _noImportFilePreview As Boolean
  Private Shared _noImportAutoMapping As Boolean
  Private Shared _automaticEuro As Boolean

  Public Shared ReadOnly Property DeleteWithoutArchive() As Boolean
    Get
      ' A direct delete is allowed when it is configured explicitly or when archiving is off, so
      ' switching off the archive always permits deleting without an archive copy.
      Return _deleteWithoutArchive OrElse Not ArchiveEnabled
    End Get
  End Property


  Public Shared ReadOnly Property NoUpgradeMessJanuary() As Boolean
    Get
      Return _noUpgradeMessJanuary

    End Get
  End Property

  Public Shared ReadOnly Property NoImportFilePreview() As Boolean
    Get
      Return _noImportFilePreview
    End Get
  End Property
  Public Shared ReadOnly Property NoImportAutoMapping() As Boolean
    Get
      Return _noImportAutoMapping
    End Get
  End Property

  Public Shared ReadOnly Property PreselectCN8() As Boolean
    Get
      Return _preselectCN8
    End Get
  End Property

  Public Shared ReadOnly Property MessageSendEmail() As Boolean
    Get
      Return _messageSendEmail
    End Get
  End Property


  Public Shared ReadOnly Property DefaultAutoEmail() As Boolean
    Get
      Return _defaultAutoEmail
    End Get
  End Property

  Public Shared ReadOnly Property MessageEnabled() As Boolean
    Get
      Return _messageEnabled
    End Get
  End Property

  Public Shared ReadOnly Property SubjectEnabled() As Boolean
    Get
      Return _subjectEnabled
    End Get
  End Property

  ''' <summary>
  ''' True as soon as any loaded year allows correction returns. The year-context table must already
  ''' exist, so read this only after Initialise.
  ''' </summary>
  Public Shared ReadOnly Property AllowCorrectionReturns() As Boolean
    Get
      Dim yc As MsYearContext

      For Each yc In _allMsYearContext.Values
        If yc.AllowCorrectionReturns Then Return True
      Next
      Return False
    End Get
  End Property

  Private Shared _warnZeroLineReturn As Boolean
  Public Shared ReadOnly Property WarnZeroLineReturn() As Boolean
    Get
      Return _warnZeroLineReturn
    End Get
  End Property

  Private Shared _zeroVATAllowed As Boolean
  Public Shared ReadOnly Property ZeroVATAllowed() As Boolean
    Get
      Return _zeroVATAllowed
    End Get
  End Property

  ' -------- Runtime state -------- '
  Public Shared ReadOnly Property Ready() As Boolean
    Get
      Dim yc As MsYearContext
      ' Safe mode or a missing year-context table both count as ready, so callers do not wait on
      ' contexts that will never load. Otherwise every year context must report ready.
      If _safeMode = True Then
        Return True   ' If true, we don't care!
      End If

      If _allMsYearContext Is Nothing Then
        Return True
      Else
        For Each yc In _allMsYearContext.Values
          If yc.Ready = False Then Return False
        Next
      End If
      Return True
    End Get
  End Property

  Private Shared _safeMode As Boolean

  Public Shared Property SafeMode() As Boolean
    Get
      Dim yc As MsYearContext

      If _safeMode = True Then
        Return True   ' If true, we don't care!
      End If

      If _allMsYearContext Is Nothing Then
        Return True
      End If

      ' The first year context found in safe mode latches the shared flag. From then on the getter
      ' answers True at once, until the setter or Clear resets the flag.
      For Each yc In _allMsYearContext.Values
        If yc.SafeMode Then
          _safeMode = True
          Return True
        End If
      Next
      Return _safeMode
    End Get
    Set(ByVal Value As Boolean)
      ' Setting False only clears the shared flag. If a year context still reports safe mode, the
      ' next read of the getter latches the flag again.
      _safeMode = Value
    End Set
  End Property

  Public Shared ReadOnly Property User() As User
    Get
      Return _user
    End Get
  End Property

  Public Shared ReadOnly Property MemberState() As Culture.EU.MemberState
    Get
      Return _memberState
    End Get
  End Property

  Private Shared _latestYearInfo As MsYearContext
  Public Shared ReadOnly Property LatestYearInfo() As MsYearContext
    Get
      Return _latestYearInfo
    End Get
  End Property

  Public Shared ReadOnly Property UseDeadlines() As Boolean
    Get
      Return _deadline
    End Get
  End Property

  Public Shared ReadOnly Property ApplicableInThresholds(ByVal fieldName As String) As Boolean
    Get
      Dim yc As MsYearContext

      ' True if the named field applies to thresholds in any loaded year, not only the latest one.
      For Each yc In _allMsYearContext.Values
        If yc.ApplicableInThresholds(fieldName) Then Return True
      Next
      Return False
    End Get
  End Property

  Public Shared ReadOnly Property UseStatisticalFormulas() As Boolean
    Get
      Dim yc As MsYearContext

      ' FR is excluded once the clock year is 2006 or later, and DK is always excluded. For other
      ' member states, one year context that enables the formulas is enough.
      If _memberState = Culture.EU.MemberState.FR Then
        If System.DateTime.Now.Year >= 2006 Then Return False
      End If
      If _memberState = Culture.EU.MemberState.DK Then Return False

      For Each yc In _allMsYearContext.Values
        If yc.UseStatisticalFormulas Then Return True
      Next
      Return False
    End Get
  End Property

  Public Shared ReadOnly Property UsePsiPartners() As Boolean
    Get
      Dim yc As MsYearContext

      For Each yc In _allMsYearContext.Values
        If yc.UsePsiPartners Then Return True
      Next
      Return False
    End Get
  End Property

  Public Shared ReadOnly Property UseRegion() As Boolean
    Get
      Dim yc As MsYearContext

      For Each yc In _allMsYearContext.Values
        If yc.UseRegion Then Return True
      Next
      Return False
    End Get
  End Property

  Public Shared ReadOnly Property UsePsiRanges() As Boolean
    Get
      Return _psiRangesApplicable
    End Get
  End Property


  Public Shared ReadOnly Property ArchiveEnabled() As Boolean
    Get
      ' A stored LocalSettings value overrides the member-state default. VB string equality treats
      ' Nothing as empty, so before the local settings are loaded the default applies. Any stored
      ' text other than "True", in any letter case, turns the archive off.
      Dim autoMode As String = LocalSetting("ArchiveEnabled")
      If autoMode = String.Empty Then
        Return _archiveEnabled
      Else
        Return autoMode.Equals(Boolean.TrueString, StringComparison.InvariantCultureIgnoreCase)
      End If
    End Get
  End Property

  Public Shared Property AutomaticEuro() As Boolean
    Get
      Return _automaticEuro
    End Get
    Set(value As Boolean)
      ' The new value is written to the LocalSettings table straight away, so the local database
      ' must be open when this setter runs.
      _automaticEuro = value
      If value Then
        LocalSetting("AutomaticEuro") = Boolean.TrueString
      Else
        LocalSetting("AutomaticEuro") = Boolean.FalseString
      End If
    End Set
  End Property

  Public Shared ReadOnly Property BaseUrl() As System.Uri
    Get
      Return _baseUrl
    End Get
  End Property

  ''' <summary>
  ''' Defaults to True. LoadYearIndependentData overwrites it from the member-state settings, again
  ''' with True as the default.
  ''' </summary>
  Private Shared _EnableDownloadCacheBuster As Boolean = True
  Public Shared ReadOnly Property EnableDownloadCacheBuster As Boolean
    Get
      Return _EnableDownloadCacheBuster
    End Get
  End Property

  ''' <summary>
  ''' Second download location. CheckExtraInfo tries it only when the download from BaseUrl fails.
  ''' </summary>
  Private Shared _AlternateDownloadUrl As Uri = Nothing
  Public Shared ReadOnly Property AlternateDownloadUrl() As System.Uri
    Get
      Return _AlternateDownloadUrl
    End Get
  End Property

  Private Shared _baseUrl As System.Uri
  Private Shared _postUrl As System.Uri
  Public Shared ReadOnly Property PostUrl() As Uri
    Get
      Return _postUrl
    End Get
  End Property

  ''' <summary>
  ''' Filled from user info embedded in POST_URL when present; otherwise LoadYearIndependentData
  ''' assigns fixed defaults.
  ''' </summary>
  Private Shared _postUrlUserName As String
  Public Shared ReadOnly Property PostUrlUserName() As String
    Get
      Return _postUrlUserName
    End Get
  End Property

  Private Shared _postUrlPassword As String
  Public Shared ReadOnly Property PostUrlPassword() As String
    Get
      Return _postUrlPassword
    End Get
  End Property

  ''' <summary>
  ''' Read from the settings with True as its default.
  ''' </summary>
  Private Shared _allowCfuDuringStart As Boolean
  Public Shared ReadOnly Property AllowCfuDuringStart() As Boolean
    Get
      Return _allowCfuDuringStart
    End Get
  End Property


  Public Shared ReadOnly Property Url() As System.Uri
    Get
      Return _url
    End Get
  End Property

  Private Shared _keyId As String
  Public Shared ReadOnly Property KeyId() As String
    Get
      Return _keyId
    End Get
  End Property

  Private Shared _pubRing As String
  Public Shared ReadOnly Property PubRing() As String
    Get
      Return _pubRing
    End Get
  End Property

  ' -------- Confirmation -------- '
  Public Shared ReadOnly Property OfficialByPostEnabled() As Boolean
    Get
      Return _officialByPostEnabled
    End Get
  End Property
  Public Shared ReadOnly Property OfficialByFtpEnabled() As Boolean
    Get
      Return _officialByFtpEnabled
    End Get
  End Property
  Public Shared ReadOnly Property OfficialByTelecomEnabled() As Boolean
    Get
      Return _officialByTelecomEnabled
    End Get
  End Property
  Public Shared ReadOnly Property OfficialOnDisketteEnabled() As Boolean
    Get
      Return _officialOnDisketteEnabled
    End Get
  End Property
  Public Shared ReadOnly Property OfficialByEmailEnabled() As Boolean
    Get
      Return _officialByEmailEnabled
    End Get
  End Property
  Public Shared ReadOnly Property OfficialByInternetEnabled() As Boolean
    Get
      Return _officialByInternetEnabled
    End Get
  End Property

  Private Shared _officialByPostEnabled As Boolean
  Private Shared _officialByEmailEnabled As Boolean
  Private Shared _officialByFtpEnabled As Boolean
  Private Shared _officialByTelecomEnabled As Boolean
  Private Shared _officialOnDisketteEnabled As Boolean
  Private Shared _officialByInternetEnabled As Boolean

  ' -------- MS Year info -------- '
  Private Shared _allMsYearContext As Hashtable
  Public Shared ReadOnly Property YearContext(ByVal year As Integer) As MsYearContext
    Get
      ' Keys are Integer years as added by LoadYearDependentData. A year without a yearly settings
      ' file gives Nothing rather than an exception.
      If Not _allMsYearContext.Contains(year) Then
        Return Nothing
      Else
        Return CType(_allMsYearContext(year), MsYearContext)
      End If
    End Get
  End Property

  Public Shared ReadOnly Property Connection() As PritalorDataConnection
    Get
      Return _dbLocal
    End Get
  End Property

  ' -------- Output -------- '
  Public Shared ReadOnly Property XmlOutput() As Boolean
    Get
      Return _xmlOutput
    End Get
  End Property

  Public Shared ReadOnly Property ExtraOutput() As Boolean
    Get
      Return _extraOutput
    End Get
  End Property

  Public Shared ReadOnly Property DraftOnDisk() As Boolean
    Get
      Return _draftOnDisk
    End Get
  End Property

  Public Shared ReadOnly Property YearWithCentury() As Boolean
    Get
      Return _yearWithCentury
    End Get
  End Property

  Public Shared ReadOnly Property SendRecipientReference() As Boolean
    Get
      Return _sendRecipientReference
    End Get
  End Property

  Public Shared ReadOnly Property RecipientReference() As String
    Get

      Dim recipientReferenceValue As String = Nothing
      ' When TpdActive is set the value comes from local settings; otherwise it comes from the
      ' current PSI context if one is selected. An empty result becomes Nothing, so callers only
      ' need to test for one case.
      If TpdActive Then
        recipientReferenceValue = LocalSetting("TpdRecipientReference")
      Else
        If PsiContext.IsPresent Then
          recipientReferenceValue = PsiContext.Current.RecipientReference
        End If
      End If

      If recipientReferenceValue Is Nothing OrElse recipientReferenceValue.Length = 0 Then
        Return Nothing
      Else
        Return recipientReferenceValue
      End If
    End Get
  End Property

  Private Shared _Recipient As String

  Public Shared ReadOnly Property Recipient As String
    Get
      Return _Recipient
    End Get
  End Property

  Public Shared ReadOnly Property ApplicationReference() As String
    Get
      Return _applicationReference
    End Get
  End Property

  Public Shared ReadOnly Property AssociationAssignedCode() As String
    Get
      Return _associationAssignedCode
    End Get
  End Property


  Public Shared ReadOnly Property AgreementIdFormat() As String
    Get
      Return _agreementIdFormat
    End Get
  End Property

  Public Shared ReadOnly Property SendNilIndicator() As Boolean
    Get
      Return _sendNilIndicator
    End Get
  End Property

  Public Shared ReadOnly Property SendThresholdCategory() As Boolean
    Get
      Return _sendThresholdCategory
    End Get
  End Property

  Public Shared ReadOnly Property SendAgreementId() As Boolean
    Get
      Return _sendAgreementId
    End Get
  End Property

  Public Shared ReadOnly Property AgreementId() As String
    Get
      Dim id As String = Nothing

      ' The id comes from local settings or from the PSI context in the same way as
      ' RecipientReference.
      If TpdActive Then
        id = LocalSetting("TpdAgreementId")
      Else
        If PsiContext.IsPresent Then
          id = PsiContext.Current.AgreementId
        End If
      End If
      ' For SE with Cna routing, the reverse routing address replaces whatever id was found above,
      ' even a non-empty one.
      If MemberState = Culture.EU.MemberState.SE AndAlso RoutingAddressUse = RoutingAddressUse.Cna Then
        id = ReverseRoutingAddress
      End If

      If id Is Nothing OrElse id.Length = 0 Then
        Return Nothing
      Else
        Return id
      End If
    End Get
  End Property

  Public Shared ReadOnly Property SendApplicationReference() As Boolean
    Get
      Return _sendApplicationReference
    End Get
  End Property

  Public Shared ReadOnly Property SendAuthentication() As Boolean
    Get
      Return _sendAuthentication
    End Get
  End Property

  Public Shared ReadOnly Property AuthenticationCode() As String
    Get
      Dim id As String = Nothing

      If TpdActive Then
        ' For BE the local setting holds the code in encrypted form, so it is decrypted here;
        ' other member states store and return it as entered.
        If MemberState = Culture.EU.MemberState.BE Then
          id = Encryption.Utility.DecryptPassword(LocalSetting("TpdAuthenticationCode"))
        Else
          id = LocalSetting("TpdAuthenticationCode")
        End If
      Else
        If PsiContext.IsPresent Then
          id = PsiContext.Current.AuthenticationCode
        End If
      End If

      If id Is Nothing OrElse id.Length = 0 Then
        Return Nothing
      Else
        Return id
      End If
    End Get
  End Property

  Public Shared ReadOnly Property SendDeclarantInfo() As Boolean
    Get
      Return _sendDeclarantInfo
    End Get
  End Property

  Public Shared ReadOnly Property SendCnaInfo() As Boolean
    Get
      Return _sendCnaInfo
    End Get
  End Property

  Public Shared ReadOnly Property DisketteOutputExtension() As String
    Get
      ' An empty or missing configured extension falls back to EDI.
      If String.IsNullOrEmpty(_disketteOutputExtension) Then Return "EDI"
      Return _disketteOutputExtension
    End Get
  End Property


  Public Shared ReadOnly Property SendFirstLastIndicator() As Boolean
    Get
      Return _sendFirstLastIndicator
    End Get
  End Property

  Public Shared ReadOnly Property EdifactDirectory() As String
    Get
      Return _edifactDirectory
    End Get
  End Property

  Public Shared ReadOnly Property EdifactSyntax() As String
    Get
      Return _edifactSyntax
    End Get
  End Property

  Public Shared ReadOnly Property AddedDeclarationIsNew() As Boolean
    Get
      Return _addedDeclarationIsNew
    End Get
  End Property

  Public Shared ReadOnly Property CopyNumericModelData() As Boolean
    Get
      Return _copyNumericModelData
    End Get
  End Property

  Public Shared ReadOnly Property MinYear() As Integer
    Get
      Return _minYear
    End Get
  End Property

  Public Shared ReadOnly Property MaxYear() As Integer
    Get
      Return _maxYear
    End Get
  End Property


  Public Shared Property MaxRegistrationYear() As Integer
    Get
      ' The stored year is raised to a floor. For example, a stored 0 reads back as 2015 for BE
      ' and 2012 elsewhere, while a stored 2020 reads back unchanged.
      If MemberState = Culture.EU.MemberState.BE Then
        Return System.Math.Max(2015, _maxRegistrationYear)
      End If
      Return System.Math.Max(2012, _maxRegistrationYear)
    End Get
    Set(ByVal value As Integer)
      _maxRegistrationYear = value
    End Set
  End Property

  Public Shared ReadOnly Property CurrentPaymentStatus() As PaymentStatus
    Get
      Return _CurrentPaymentStatus
    End Get
  End Property

  Private Shared _CurrentPaymentStatus As PaymentStatus

  ''' <summary>
  ''' GetPaymentStatus parses these by name from the registration response. Only InvoicePaid
  ''' suppresses the payment warning in LoadYearDependentData.
  ''' </summary>
  Public Enum PaymentStatus
    Unknown = 0
    InvoiceNotYetPaid = 1
    InvoicePaid = 2
    ReminderSent = 3
    BlockUser = 4
  End Enum


  Public Shared Function RegistrationRequired() As Boolean
    ' AndAlso binds tighter than OrElse, so this reads as (FR or PT) with MaxYear above 2012, or
    ' BE with MaxYear above 2015. For example, PT with MaxYear 2012 needs no registration, while
    ' BE with MaxYear 2016 does.
    Return ((_memberState = Culture.EU.MemberState.FR) OrElse (_memberState = Culture.EU.MemberState.PT)) AndAlso (_maxYear > 2012) _
        OrElse ((_memberState = Culture.EU.MemberState.BE) AndAlso (_maxYear > 2015))
  End Function

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property Version() As String
    Get
      Return _version
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property Release() As String
    Get
      Return _release
    End Get
  End Property

  ' ------------------------------------------------ FIELD INFORMATION -------------------------------------------------------------

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property FieldWidth(ByVal fieldName As String) As Integer
    Get
      ' The default member of the latest year context gives the mantissa length of the field. With
      ' none, the width is just the field length. Otherwise the width adds the mantissa and one
      ' more position: length 10 with mantissa 2 gives 13.
      Dim mantissaLength As Integer = _latestYearInfo(fieldName)
      If mantissaLength = 0 Then
        Return _latestYearInfo.FieldLength(fieldName)
      Else
        Return _latestYearInfo.FieldLength(fieldName) + mantissaLength + 1
      End If
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property FieldLength(ByVal fieldName As String) As Integer
    Get
      ' Always read from the latest year's definitions, not from the year of any particular
      ' return.
      Return _latestYearInfo.FieldLength(fieldName)
    End Get
  End Property


  ' -------------------------------------------------- CACHES -----------------------------------------------------------------

  ' -------------------------------------------------------------------------
  Private Shared _categoriesCache As Caching.Cache
  ' ----------- Return categories cache -------------

  Public Shared ReadOnly Property CategoriesCache() As Caching.Cache
    Get
      ' Built on first use as the union of the return categories of every loaded year.
      ' DoLocalisations and Clear reset it to Nothing so that it is rebuilt.
      If _categoriesCache Is Nothing Then
        _categoriesCache = New Caching.Cache("AllCategories")

        ' Years are walked from newest to oldest, so the newest year's entries are added first. A
        ' context must exist for every year in the range.
        For year As Integer = _maxYear To _minYear Step -1
          For Each entry As Caching.CacheItem In YearContext(year).CcReturnCategory
            _categoriesCache.Add(entry)
          Next
        Next
        ' Orders the combined list by the Extra column of each category.
        _categoriesCache.SortingColumn = Caching.CacheColumn.Extra
      End If

      Return _categoriesCache
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Private Shared _periodCache As Caching.Cache
  ' ----------- Return period caches --------------
  Public Shared ReadOnly Property PeriodCache() As Caching.Cache
    Get
      ' With ETS, all three period caches are built together, so the monthly list shares its
      ' numbering with the quarter and year lists.
      If _periodCache Is Nothing Then
        If _etsEnabled Then
          CreateThreePeriodCaches()
        Else
          CreatePeriodCache()
        End If
      End If
      Return _periodCache
    End Get
  End Property

  Private Shared Sub CreatePeriodCache()
    Dim month As Integer

    _periodCache = New Caching.Cache("ReturnPeriod")
    ' Sequence numbers start at 200 and fall by one per month, so later periods get smaller
    ' values. With MinYear 2021: January 2021 gets 199, December 2021 gets 188 and January 2022
    ' gets 187. These three-digit strings sort the list by time.
    Dim seqnr As Integer = 200

    ' Years run from MinYear to the smaller of MaxYear and the configured current year. Only the
    ' configured current year is cut off at today's month, so its future months never appear.
    For year As Integer = _minYear To System.Math.Min(_maxYear, Configuration.ApplicationSettings.CurrentYear)
      Dim endMonth As Integer
      If year < Configuration.ApplicationSettings.CurrentYear Then
        endMonth = 12
      Else
        endMonth = System.DateTime.Today.Month
      End If

      For month = 1 To endMonth
        seqnr -= 1
        ' A packed key such as 202103 pairs with a label made of the localised month name followed
        ' by the year.
        Dim packedPeriod As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}{1:00}", year, month)
        Dim longMonth As String = Localisation.ResourceManager.MonthName(month)
        Dim longPeriod As String = String.Format(CultureInfo.InvariantCulture, "{1} {0}", year, longMonth)
        _periodCache.Add(packedPeriod, longPeriod, seqnr.ToString("000", CultureInfo.InvariantCulture))
      Next
    Next
    _periodCache.SortingColumn = Caching.CacheColumn.Extra
  End Sub

  ''' <summary>
  ''' Builds the monthly, quarterly and yearly period lists in one pass over the years, numbering
  ''' all entries from one counter that keeps falling.
  ''' </summary>
  Private Shared Sub CreateThreePeriodCaches()
    Dim month As Integer

    _periodCache = New Caching.Cache("ReturnPeriod")
    _periodQuarterCache = New Caching.Cache("ReturnPeriodQuarter")
    _periodYearCache = New Caching.Cache("ReturnPeriodYear")
    Dim seqnr As Integer = 200

    For year As Integer = _minYear To System.Math.Min(_maxYear, Configuration.ApplicationSettings.CurrentYear)
      Dim endMonth As Integer
      If year < Configuration.ApplicationSettings.CurrentYear Then
        endMonth = 12
      Else
        endMonth = System.DateTime.Today.Month
      End If

      Dim longYear As String = year.ToString(CultureInfo.InvariantCulture)
      ' Each year heading takes the current counter value before the counter drops. For example,
      ' 2021 gets 200 and the counter moves on to 199.
      _periodYearCache.Add(longYear, longYear, seqnr.ToString("000", CultureInfo.InvariantCulture))
      ' For LU the quarter list also carries year headings, numbered the same way as in the year
      ' list.
      If MemberState = Culture.EU.MemberState.LU Then
        _periodQuarterCache.Add(longYear, longYear, seqnr.ToString("000", CultureInfo.InvariantCulture))
      End If

      seqnr -= 1
      For month = 1 To endMonth
        ' Months 1, 4, 7 and 10 open a quarter, and month \ 3 + 1 gives 1, 2, 3 and 4. Continuing
        ' the example, quarter 2021-1 gets 198 and January 197; quarter 2021-2 gets 194 and April
        ' 193.
        If (month Mod 3) = 1 Then
          seqnr -= 1
          Dim quarter As Integer = (month \ 3) + 1
          Dim packedQuarter As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:0}", year, quarter)
          Dim longQuarter As String = Localisation.ResourceManager.GetCaption(quarter.ToString("0", CultureInfo.InvariantCulture), "Quarter")

          Dim displayValue As String
          ' A localised quarter caption that contains a placeholder is used as the format, with
          ' the year as {0} and the quarter as {1}. Otherwise the caption is followed by a space
          ' and the year.
          If longQuarter.IndexOf("{", StringComparison.Ordinal) >= 0 Then
            displayValue = String.Format(CultureInfo.InvariantCulture, longQuarter, year, quarter)
          Else
            displayValue = String.Format(CultureInfo.InvariantCulture, "{0} {1}", longQuarter, year)
          End If
          _periodQuarterCache.Add(packedQuarter, displayValue, seqnr.ToString("000", CultureInfo.InvariantCulture))
        End If
        seqnr -= 1

        Dim packedPeriod As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}{1:00}", year, month)
        Dim longMonth As String = Localisation.ResourceManager.MonthName(month)
        Dim longPeriod As String = String.Format(CultureInfo.InvariantCulture, "{1} {0}", year, longMonth)

        ' Every month goes into all three lists with the same number, so each year or quarter
        ' heading sits just before its months.
        _periodCache.Add(packedPeriod, longPeriod, seqnr.ToString("000", CultureInfo.InvariantCulture))
        _periodYearCache.Add(packedPeriod, longPeriod, seqnr.ToString("000", CultureInfo.InvariantCulture))
        _periodQuarterCache.Add(packedPeriod, longPeriod, seqnr.ToString("000", CultureInfo.InvariantCulture))
      Next
    Next
    _periodCache.SortingColumn = Caching.CacheColumn.Extra
    _periodQuarterCache.SortingColumn = Caching.CacheColumn.Extra
    _periodYearCache.SortingColumn = Caching.CacheColumn.Extra
  End Sub

  ' -------------------------------------------------------------------------
  Private Shared _periodYearCache As Caching.Cache
  ' ----------- Return year period caches --------------
  Public Shared ReadOnly Property PeriodYearCache() As Caching.Cache
    Get
      ' CreateThreePeriodCaches also replaces _periodCache, so reading this after PeriodCache
      ' discards any monthly list built without ETS.
      If _periodYearCache Is Nothing Then
        CreateThreePeriodCaches()
      End If
      Return _periodYearCache
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Private Shared _periodQuarterCache As Caching.Cache
  ' ----------- Return quarter period caches --------------
  Public Shared ReadOnly Property PeriodQuarterCache() As Caching.Cache
    Get
      ' This also rebuilds the monthly and year lists for the same reason.
      If _periodQuarterCache Is Nothing Then
        CreateThreePeriodCaches()
      End If
      Return _periodQuarterCache
    End Get
  End Property

  Public Shared Sub RefreshCaches()
    ' Does nothing before LoadAfterUpgradeData has created the cache manager.
    If Not (_cacheManager Is Nothing) Then
      _cacheManager.ForceRefresh()
    End If
  End Sub

  '---------------------------------------------------------------------------
  'Return true if country is an EMU country
  Public Shared ReadOnly Property IsEmuCountry() As Boolean
    Get
      Return Culture.EU.IsEmuMember(_memberState)
    End Get
  End Property

  Public Shared ReadOnly Property AllowUsePsiRecipient() As Boolean
    Get
      Return _allowUsePsiRecipient
    End Get
  End Property

  Public Shared ReadOnly Property RoutingAddressUse() As RoutingAddressUse
    Get
      Return _routingAddressUse
    End Get
  End Property

  Public Shared ReadOnly Property ReverseRoutingAddress() As String
    Get
      ' With the declarant's own routing address (Psi), it is the one saved in Administrative
      ' parameters (LocalSettings); ms.xml's stays the fallback.
      If _routingAddressUse = Types.RoutingAddressUse.Psi AndAlso Not String.IsNullOrEmpty(LocalSetting("ReverseRoutingAddress")) Then Return LocalSetting("ReverseRoutingAddress")
      Return _reverseRoutingAddress
    End Get
  End Property

  Private Shared _reverseRoutingAddress As String

  ''' <summary>
  ''' Maps ImportType names to their prototype field lists, as built by SetupImportPrototypes.
  ''' </summary>
  Private Shared _importPrototypes As Hashtable

  ' -------------------------------------------------------------------------
  Public Shared Function ImportPrototype(ByVal index As ImportType) As ArrayList
    ' The lookup uses the enum member's name, not its number. A type without prototypes gives
    ' Nothing.
    Return CType(_importPrototypes(System.Enum.GetName(GetType(ImportType), index)), ArrayList)
  End Function

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property PsiVatFormat() As String
    Get
      Return _psiVatFormat
    End Get
  End Property

  Public Shared ReadOnly Property TpdVatFormat() As String
    Get
      Return _tpdVatFormat
    End Get
  End Property


  ' ---------------------- CACHE HANDLING MEMBERS -------------- '
  Public Shared ReadOnly Property CcCollectionCentres() As Caching.Cache
    Get
      Return _ccCollectionCentres
    End Get
  End Property

  Public Shared ReadOnly Property CcDepartmentMapping() As Caching.Cache
    Get
      Return _ccDepartmentMapping
    End Get
  End Property

  Public Shared ReadOnly Property CcUnitQualifiers() As Caching.Cache
    Get
      Return _ccUnitQualifiers
    End Get
  End Property

  Public Shared ReadOnly Property CcExchangeRates() As Caching.Cache
    Get
      Return _ccExchangeRates
    End Get
  End Property

  Public Shared ReadOnly Property CcImportDefinitions() As Caching.Cache
    Get
      Return _ccImportDefinitions
    End Get
  End Property

  Public Shared ReadOnly Property CcDeclarants() As Caching.Cache
    Get
      Return _ccDeclarants
    End Get
  End Property

  Public Shared ReadOnly Property UserDefaultPsi() As String
    Get
      ' Each user has a separate default declarant, stored under DefPSI_ followed by the user id.
      Return LocalSetting("DefPSI_" + _user.Id)
    End Get
  End Property

  Private Shared _rates As Rates
  Public Shared ReadOnly Property Rates As Rates
    Get
      Return _rates
    End Get
  End Property

  Private Shared _enforceThresholdLimits As Boolean
  Public Shared ReadOnly Property EnforceThresholdLimits As Boolean
    Get
      Return _enforceThresholdLimits
    End Get
  End Property

  Public Shared ReadOnly Property EtsEnabled() As Boolean
    Get
      Return _etsEnabled
    End Get
  End Property

  ''' <summary>
  ''' Created or emptied in LoadYearIndependentData, so a reload starts with an empty collection.
  ''' </summary>
  Private Shared _notOftenUsedButUsedCountries As StringCollection
  ' If a country otherwise invisible in the menus/UI should be visible, add it here. 
  Public Shared ReadOnly Property NotOftenUsedButUsedCountries() As StringCollection
    Get
      Return _notOftenUsedButUsedCountries
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Property EuroRate() As Decimal
    Get
      Return _euroRate
    End Get
    Set(ByVal value As Decimal)
      _euroRate = value
    End Set
  End Property

  Public Enum LoadExchangeRatesResult
    RatesUpdated
    NothingToDo
    Failed
  End Enum

  ' -------------------------------------------------------------------------
  Private Shared Sub FetchEuroRate()
    Dim entry As Caching.CacheItem


    ' EMU members keep their accounts in euro, so the rate is exactly one and no lookup is needed.
    If IsEmuCountry() Then
      _euroRate = Decimal.One
      Return
    End If


    ' Requires the exchange-rate cache from LoadAfterUpgradeData; no EUR entry sets the rate to
    ' zero.
    entry = _ccExchangeRates.Item("EUR")

    If entry Is Nothing Then
      _euroRate = Decimal.Zero
      Return
    End If


    Dim doubleRate As Double
    ' The rate text is parsed with the local culture's number format. Text that cannot be parsed
    ' also gives zero.
    If Double.TryParse(entry.Extra, Globalization.NumberStyles.Number, Culture.Settings.LocalCulture, doubleRate) = False Then
      _euroRate = Decimal.Zero
    Else
      ' A parsed zero keeps the previous rate instead of overwriting it.
      If doubleRate <> 0.0R Then ' since eur may not be present
        _euroRate = System.Convert.ToDecimal(doubleRate, CultureInfo.InvariantCulture)
      End If
    End If
  End Sub


  Private Shared Function ExFR_LoadDepartmentMapping() As Boolean

    ' Only FR uses department mapping, so every other member state reports success at once.
    If _memberState <> Culture.EU.MemberState.FR Then Return True
    ' Department mapping... 
    Dim info_file_name As String = Deployment.Deploy("CISD")
    ' A missing mapping file is not an error; the cache then stays unset.
    If System.IO.File.Exists(info_file_name) = False Then Return True
    Try
      _ccDepartmentMapping = New Caching.Cache("DepartmentMapping")

      Dim process As New Jalvedor.Xml.XmlProcessor(1)
      ' Each DM row passes columns D and C to StoreDepartmentMapping. The result of Read decides
      ' whether Initialise continues.
      process.AddTable("DM", AddressOf StoreDepartmentMapping, "D", "C")
      Return process.Read(info_file_name)
    Catch ex As Exception
      EH.Handler.Report(ex) : If EH.Handler.IsCritical(ex) Then Throw
      Return False
    End Try
  End Function


  '-------------------------------------------------------------------------
  Public Shared Sub Initialise(ByVal memberState As Culture.EU.MemberState, ByVal id As String, ByVal superUser As Boolean, ByVal consultOnly As Boolean, ByVal noFullLoad As Boolean)
    Dim usrKind As User.Kind

    ' SuperUser wins over read-only, so a caller that passes both flags gets a superuser.
    If superUser Then
      usrKind = User.Kind.SuperUser
    ElseIf consultOnly Then
      usrKind = User.Kind.ReadOnlyUser
    Else
      usrKind = User.Kind.NormalUser
    End If
    _user = New User(id, usrKind)
    _noFullLoad = noFullLoad
    _memberState = memberState
    ' The database layer resolves file locations through this deployer, so it must be set before
    ' any settings file or database is opened.
    Jalvedor.Database.PritalorDataConnection.Deployer = Deployment.Instance

    ' Order matters: later steps read fields that this step sets. If it fails, Initialise stops in
    ' safe mode without loading any year data.
    If LoadYearIndependentData() = False Then
      _safeMode = True
      Exit Sub
    End If

    ' Depends on _tpdIsInternational and _zeroVATAllowed, which the previous step loaded.
    VatCheck.Initialise(_memberState, _tpdIsInternational, _zeroVATAllowed)

    If ExFR_LoadDepartmentMapping() = False Then
      _safeMode = True
      Exit Sub
    End If

    ' EMU members show the euro sign; all others show their local currency code.
    If IsEmuCountry Then
      Culture.Settings.CurrencySymbol = "€" 'charEur
    Else
      Culture.Settings.CurrencySymbol = LocalCurrencyCode
    End If


    ' Builds the year contexts, sets MinYear and MaxYear, and runs the registration check. It
    ' returns at once in safe mode or when full load is off.
    LoadYearDependentData()


    ' The temporary settings are compared with the years and member state actually found on disk.
    ' A missing value raises an integrity warning; a mismatch raises an error and safe mode. For
    ' example, FromYear 2020 against a found MinYear of 2021 is a mismatch.
    If Not _tempMsSettings Is Nothing Then
      If Not _noFullLoad Then
        Dim testFromYear As Integer = _tempMsSettings.GetInteger("FromYear")
        Dim testToYear As Integer = _tempMsSettings.GetInteger("ToYear")
        Dim testMemberState As String = _tempMsSettings.GetString("MemberState")
        If testFromYear = 0 OrElse testToYear = 0 OrElse testMemberState Is Nothing Then
          Localisation.Message.ShowWarning("ErrorAction", "[INTEGRITY]")
        Else
          If testFromYear <> _minYear OrElse testToYear <> _maxYear OrElse testMemberState <> _memberState.ToString Then
            Localisation.Message.ShowError("ErrorAction", "[TAMPER]", testFromYear & " .. " & _minYear, testToYear & " .. " & _maxYear, testMemberState & " .. " & _memberState.ToString)
            _safeMode = True
          End If
        End If
      End If
      ' The temporary settings are only needed during start-up and are released here in every
      ' case.
      _tempMsSettings.Dispose()
      _tempMsSettings = Nothing
    End If
    ' Runs last because it needs BaseUrl and the year range found above to accept period values.
    CheckExtraInfo()
  End Sub
  Public Shared ReadOnly Property BrexitPeriod As String
    Get
      Return _BrexitPeriod
    End Get
  End Property

  Public Shared ReadOnly Property XIPeriod As String
    Get
      Return _XIPeriod
    End Get
  End Property

  Public Shared ReadOnly Property XUPeriod As String
    Get
      Return _XUPeriod
    End Get
  End Property
  ''' <summary>
  ''' These keep their defaults until CheckExtraInfo finds valid values. CheckExtraInfo resets the
  ''' three periods to the default before each read.
  ''' </summary>
  Private Shared _BrexitPeriod As String = DEFAULT_PERIOD
  Private Shared _XIPeriod As String = DEFAULT_PERIOD
  Private Shared _XUPeriod As String = DEFAULT_PERIOD
  ''' <summary>
  ''' Stays True unless the extra-info text says FALSE.
  ''' </summary>
  Private Shared _UseXiVatNumbers As Boolean = True

  Public Shared ReadOnly Property UseXiVatNumbers As Boolean
    Get
      Return _UseXiVatNumbers
    End Get
  End Property
  Public Shared Function GetExtraInfo() As String
    If _extraInfos Is Nothing Then Return Nothing
    ' Returns the message for the current UI language, or Nothing when no message was given for
    ' that language.
    Return CStr(_extraInfos.Item(Culture.EU.LanguageCode(Deployment.Language)))
  End Function

  Private Shared _InvoiceStatusMessage As String = String.Empty
  Public Shared ReadOnly Property InvoiceStatusMessage As String
    Get
      Return _InvoiceStatusMessage
    End Get
  End Property
  ''' <summary>
  ''' Returns True only for a period found after the tag and within range. The ByRef result is
  ''' always reset to DEFAULT_PERIOD first, so a shared field passed in falls back to the default on
  ''' any failure.
  ''' </summary>
  Private Shared Function ExtractPeriod(ByVal logger As Inet.Logger, ByVal contents As String, ByVal tag As String, ByRef result As String) As Boolean
    result = DEFAULT_PERIOD
    If String.IsNullOrEmpty(contents) Then Return False
    If String.IsNullOrEmpty(tag) Then Return False
    ' Takes the text after the first occurrence of the tag, up to the next carriage return. For
    ' example, the tag followed by " 202103 x" gives "202103 x", which the next steps trim and cut
    ' to "202103".
    Dim candidate As String = Strings.Utility.BeforeFirst(Strings.Utility.AfterFirst(contents, tag), vbCr)
    If String.IsNullOrEmpty(candidate) Then Return False
    candidate = candidate.Trim()
    If String.IsNullOrEmpty(candidate) Then Return False
    candidate = Strings.Utility.Left(candidate, 6)
    Dim curYear As Int32 = Types.TypeConverter.YearOfPeriod(candidate)
    Dim curMonth As Int32 = Types.TypeConverter.MonthOfPeriod(candidate)
    ' The year bounds come from LoadYearDependentData. When no years were loaded, both are zero
    ' and every candidate is rejected.
    If curYear < _minYear OrElse curYear > _maxYear OrElse curMonth < 1 OrElse curMonth > 12 Then   ' unlikely to be out of range...
      logger.Log("NOK", tag & " out of range:" & candidate)
      Return False
    End If
    logger.Log("OK", tag & " " & candidate)
    result = candidate
    Return True
  End Function


  ''' <summary>
  ''' Reads the whole file and returns True when any recognised setting or message was found. An
  ''' exception is logged and gives False unless it is rethrown.
  ''' </summary>
  Private Shared Function ProcessInfoFile(ByVal logger As Inet.Logger, ByVal fileName As String) As Boolean

    If String.IsNullOrEmpty(fileName) Then Return False
    Try
      If Not System.IO.File.Exists(fileName) Then Return False
      Dim contents As String = System.IO.File.ReadAllText(fileName)
      If String.IsNullOrEmpty(contents) Then Return False
      Dim res As Boolean = False
      ' All three periods are tried even when one fails. Each failure leaves its field at
      ' DEFAULT_PERIOD.
      If ExtractPeriod(logger, contents, BREXIT_START_PERIOD, _BrexitPeriod) Then res = True
      If ExtractPeriod(logger, contents, XI_START_PERIOD, _XIPeriod) Then res = True
      If ExtractPeriod(logger, contents, XU_START_PERIOD, _XUPeriod) Then res = True

      Dim pos As Int32 = contents.IndexOf(USE_XI_VATNUMBERS)
      If pos >= 0 Then
        res = True
        ' The text after the marker is trimmed and only its start is checked, so "true" or "FALSE
        ' rest" are both accepted.
        Dim candidate As String = contents.Substring(pos + USE_XI_VATNUMBERS.Length).Trim()
        If candidate.StartsWith("FALSE", StringComparison.OrdinalIgnoreCase) Then
          _UseXiVatNumbers = False
        ElseIf candidate.StartsWith("TRUE", StringComparison.OrdinalIgnoreCase) Then
          _UseXiVatNumbers = True
        End If
      End If

      ' Handles every message block. Each search restarts one character after the previous match,
      ' so blocks are found in order.
      Dim infoPos As Int32 = contents.IndexOf(STARTUP_MESSAGE)
      While infoPos >= 0
        Dim part As String = contents.Substring(infoPos + STARTUP_MESSAGE.Length)
        ' A block must have at least a two-letter code and one separator character. Only EN, DE,
        ' NL and FR are accepted; other codes are logged and skipped.
        If part.Length >= 3 Then
          Dim language As String = part.Substring(0, 2)
          If language = "EN" OrElse language = "DE" OrElse language = "NL" OrElse language = "FR" Then
            ' The message runs from after the separator up to the next message block or Brexit
            ' marker, with line breaks and spaces trimmed from both ends.
            part = part.Substring(3)
            part = part.TrimStart(vbCrLf.ToCharArray)
            part = Strings.Utility.BeforeFirst(part, STARTUP_MESSAGE)
            part = Strings.Utility.BeforeFirst(part, BREXIT_START_PERIOD)
            part = part.Trim(vbCrLf.ToCharArray.Concat(" ").ToArray)
            ' SortedList.Add throws on a repeated language code. The catch below then makes the
            ' whole file count as not processed.
            _extraInfos.Add(language, part)
            res = True
          Else
            logger.Log("NOK", "Illegal message language" & language)
          End If
        End If
        infoPos = contents.IndexOf(STARTUP_MESSAGE, infoPos + 1)
      End While
      Return res

    Catch ex As Exception
      EH.Handler.Log(ex) : If EH.Handler.IsCritical(ex) Then Throw
      Return False
    End Try
  End Function

  Private Shared Sub CheckExtraInfo()
    ' Every run starts from defaults, so values from an earlier read never survive when neither
    ' file can be used.
    _extraInfos = New SortedList()
    _BrexitPeriod = DEFAULT_PERIOD
    _XIPeriod = DEFAULT_PERIOD
    _XUPeriod = DEFAULT_PERIOD
    Dim conn As Inet.Connector = Nothing
    Dim logger As Inet.Logger = Nothing
    Try
      Dim extraInfoFile As String = Deployment.Deploy("ExtraInfo.txt")
      logger = New Inet.Logger(Deployment.Deploy("Inet.txt"), True)
      conn = New Inet.Connector(logger, Settings.Preferences.ProxyConfiguration)
      If Not (Main.ProgressBar Is Nothing) Then
        conn.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)
      End If
      Dim tempPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ExtraInfo.txt")
      ' The download goes to the temp folder first. The alternate URL is tried only if BaseUrl
      ' gives nothing.
      Dim access As Boolean = conn.DownloadFile(New System.Uri(BaseUrl, "ExtraInfo.txt"), tempPath, True)
      If Not access AndAlso Not AlternateDownloadUrl Is Nothing Then
        access = conn.DownloadFile(New System.Uri(AlternateDownloadUrl, "ExtraInfo.txt"), tempPath, True)
      End If
      If Not access Then
        logger.Log("Could Not download file", "ExtraInfo")
      Else
        logger.Log("Downloaded file", "ExtraInfo")
        ' Only a downloaded file that yields at least one value replaces the deployed copy. A
        ' download that yields nothing falls through to the deployed copy from an earlier run.
        If ProcessInfoFile(logger, tempPath) Then
          FileSystem.Utility.CopyFile(tempPath, extraInfoFile)
          logger.Log("OK", "ExtraInfo")
          Return
        End If
        logger.Log("Not OK", "ExtraInfo")
      End If
      ' The same fallback applies when the download failed.
      If System.IO.File.Exists(extraInfoFile) Then
        ProcessInfoFile(logger, extraInfoFile)
      End If
    Catch ex As Exception
      EH.Handler.Log(ex) : If EH.Handler.IsCritical(ex) Then Throw
    Finally
      ' The logger and connector are disposed on every path, including the early return after
      ' success.
      If Not logger Is Nothing Then logger.Dispose()
      If Not conn Is Nothing Then conn.Dispose()
    End Try
  End Sub
  '-------------------------------------------------------------------------
  Private Shared _tempMsSettings As TypedCache

  ''' <summary>
  ''' Fills the shared settings from the member-state settings file. Returns False and sets safe
  ''' mode on a read failure or an exception, unless the exception is rethrown.
  ''' </summary>
  Private Shared Function LoadYearIndependentData() As Boolean
    Dim msInfoFile As String

    ' Refuses to load once safe mode is set, so a failed earlier step is never overwritten by
    ' partial data.
    If _safeMode Then Return False
    msInfoFile = Nothing
    Try
      _tempMsSettings = New TypedCache
      _allMsYearContext = New Hashtable
      msInfoFile = Deployment.Deploy("MS")
      Dim process As New Jalvedor.Xml.XmlProcessor(3)

      ' Temporary read into a specialized cache. It will be cleared at the end of this procedure
      process.AddTable("MS", AddressOf StoreMsSetting, "N", "V")

      ' Keep it in cache. It can be read directly by the PSI screen etc
      _ccCollectionCentres = New Caching.Cache("CollectionCentres")
      ' Collection centres are keyed by column R, with column A as the description and all twelve
      ' columns kept in the cache object.
      process.AddTable("CC", AddressOf StoreCollectionCentres, "R", "A", "O", "S", "C", "D", "P", "H", "E", "F", "X", "G")

      _ccUnitQualifiers = New Caching.Cache("UnitQualifiers")
      process.AddTable("UQ", AddressOf StoreUnitQualifiers, "Q", "S")

      ' A read failure warns the user, logs the file name and enters safe mode before any field is
      ' assigned.
      If Not process.Read(msInfoFile) Then
        Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", msInfoFile)
        EH.Handler.Log(Nothing, "Failed to process", msInfoFile)
        _safeMode = True
        Return False
      End If

      ' Runs right after the read so that unit-qualifier captions are translated before first use,
      ' and so that stale period and category caches are dropped.
      DoLocalisations()


      Dim msCache As TypedCache = _tempMsSettings

      ' ETS is honoured only for DK and LU; for others it is forced off whatever the file says.
      If _memberState = Culture.EU.MemberState.DK OrElse _memberState = Culture.EU.MemberState.LU Then
        _etsEnabled = msCache.GetBoolean("EtsEnabled")
      Else
        _etsEnabled = False
      End If
      _archiveEnabled = msCache.GetBoolean("EnableArchive", False)
      _noUpgradeMessJanuary = msCache.GetBoolean("NoUpgradeMessJanuary", False)
      _noImportFilePreview = msCache.GetBoolean("NoImportFilePreview", False)
      _noImportAutoMapping = msCache.GetBoolean("NoImportAutoMapping", False)
      _automaticEuro = msCache.GetBoolean("AutomaticEuro", False)
      _deleteWithoutArchive = msCache.GetBoolean("DeleteWithoutArchive")
      _preselectCN8 = msCache.GetBoolean("PreSelectCN8")
      _defaultAutoEmail = msCache.GetBoolean("AutoEmail")
      _copyNumericModelData = msCache.GetBoolean("CopyNumericModelData")
      _draftOnDisk = msCache.GetBoolean("DraftOnDisk")
      _extraOutput = msCache.GetBoolean("ExtraOutput")
      _sendApplicationReference = msCache.GetBoolean("SendApplicationRef")
      _sendAuthentication = msCache.GetBoolean("SendAuthentication")
      _sendAgreementId = msCache.GetBoolean("SendAgreementID")
      _sendDeclarantInfo = msCache.GetBoolean("SendDeclarantNAD")
      _sendFirstLastIndicator = msCache.GetBoolean("SendFirstLastIndicator")
      _sendNilIndicator = msCache.GetBoolean("SendNilIndicator")
      _sendCnaInfo = msCache.GetBoolean("SendMSNAD")
      _sendRecipientReference = msCache.GetBoolean("SendRecipientReference")
      _sendThresholdCategory = msCache.GetBoolean("SendThresholdCategory")
      _tpdIsInternational = msCache.GetBoolean("TPDIsInternational")
      _xmlOutput = msCache.GetBoolean("XMLOutput")
      _yearWithCentury = msCache.GetBoolean("YearWithCentury")
      _zeroVATAllowed = msCache.GetBoolean("ZeroVATAllowed")
      _messageEnabled = msCache.GetBoolean("MessageEnabled")
      _subjectEnabled = msCache.GetBoolean("SubjectEnabled")
      _addedDeclarationIsNew = msCache.GetBoolean("AddedDeclarationIsNew")
      _psiRangesApplicable = msCache.GetBoolean("PSIRangesApplicable")
      _messageSendEmail = msCache.GetBoolean("MessageSendEmail")
      _allowUsePsiRecipient = msCache.GetBoolean("AllowUseColCenterPSI")
      _warnZeroLineReturn = msCache.GetBoolean("WarnZeroLineReturn")
      _agreementIdFormat = msCache.GetString("AgreementIdFormat")
      _applicationReference = msCache.GetString("ApplicationReference")
      _associationAssignedCode = msCache.GetString("AssociationAssignedCode")
      _edifactDirectory = msCache.GetString("EdifactDirectory")
      _edifactSyntax = msCache.GetString("EdifactSyntax")
      _psiVatFormat = msCache.GetString("PSIVATFormat")
      _defaultTelecomOutputPath = msCache.GetString("TelecomOutputPath")
      ' Defaults to OUT and drops leading and trailing backslashes, so a value such as \OUT\ is
      ' stored as OUT.
      If _defaultTelecomOutputPath Is Nothing Then _defaultTelecomOutputPath = "OUT"
      _defaultTelecomOutputPath = _defaultTelecomOutputPath.Trim("\"c)

      _deadline = msCache.GetBoolean("DeadLine")
      Formatters.PsiFormat = _psiVatFormat

      ' Only C, P and N are known; any other code leaves the previous routing choice unchanged.
      Select Case msCache.GetString("RoutingAddressUse")
        Case "C" : _routingAddressUse = Types.RoutingAddressUse.Cna
        Case "P" : _routingAddressUse = Types.RoutingAddressUse.Psi
        Case "N" : _routingAddressUse = Types.RoutingAddressUse.None
      End Select

      _tpdVatFormat = msCache.GetString("TPDVATFormat")
      _url = msCache.GetUrl("URL")
      _release = msCache.GetString("Release")
      _version = msCache.GetString("Version")
      _disketteOutputExtension = msCache.GetString("DiskOutExt")
      _reverseRoutingAddress = msCache.GetString("ReverseRoutingAddress")

      ' NET_URL takes priority over BASE_URL. If both are missing, the upgrade manager's fixed URL
      ' is used, so BaseUrl is never Nothing after a successful load.
      Dim netUrl As Uri = msCache.GetUrl("NET_URL")
      If netUrl IsNot Nothing Then
        _baseUrl = netUrl
      Else
        _baseUrl = msCache.GetUrl("BASE_URL")
      End If

      If _baseUrl Is Nothing Then _baseUrl = New Uri(Maintenance.UpgradeManager.SafetyUrl)

      _AlternateDownloadUrl = msCache.GetUrl("ALT_URL")
      _EnableDownloadCacheBuster = msCache.GetBoolean("EnableDownloadCacheBuster", True)

      ' Was: Some MS may be shared with other VPN-connected applications. E.g. ES with Netbios...
      ' Now: always use _url. Especially if IDEP-Log is active 
      _postUrl = msCache.GetUrl("POST_URL")
      ' POST_URL defaults to the general URL, which may itself be Nothing.
      If _postUrl Is Nothing Then _postUrl = _url

      ' AT has encoded user/password in the postUrl. Maybe more MS later...
      If Not (_postUrl Is Nothing) AndAlso _postUrl.AbsoluteUri.IndexOf("@") > 0 Then
        Dim userInfo As String = Strings.Utility.BeforeFirst(_postUrl.AbsoluteUri, "@")
        Dim service As String = Strings.Utility.BeforeFirst(userInfo, "//")
        If service <> String.Empty Then
          userInfo = Strings.Utility.AfterFirst(userInfo, "//")
          service = service & "//"
        End If
        _postUrl = New System.Uri(service & Strings.Utility.AfterFirst(_postUrl.AbsoluteUri, "@"))
        _postUrlUserName = Strings.Utility.BeforeFirst(userInfo, ":")
        _postUrlPassword = Strings.Utility.AfterFirst(userInfo, ":")
      Else
        _postUrlUserName = "IDEP"
        _postUrlPassword = "POST_PASSWORD_PLACEHOLDER"
      End If
      ' End of _postUrl settings


      _allowCfuDuringStart = msCache.GetBoolean("AllowCfuDuringStart", True)
      _pubRing = msCache.GetString("PubRing")
      _keyId = msCache.GetString("KeyID")
      _useCompression = msCache.GetOutputBitmap("UseCompression")
      _useEncryption = msCache.GetOutputBitmap("UseEncryption")
      _officialByPostEnabled = msCache.GetBoolean("OfficialByPost")
      ' Official posting is disabled whenever there is no post URL, whatever the file says.
      If _postUrl Is Nothing Then _officialByPostEnabled = False
      _officialByEmailEnabled = msCache.GetBoolean("OfficialByEmail")
      _officialByFtpEnabled = msCache.GetBoolean("OfficialByFTP")
      _officialByTelecomEnabled = msCache.GetBoolean("OfficialByTelecom")
      _officialOnDisketteEnabled = msCache.GetBoolean("OfficialOnDiskette")
      _officialByInternetEnabled = msCache.GetBoolean("OfficialByInternet")
      _defaultWorkstation = msCache.GetString("DefaultWorkstation")
      ' Anything other than exactly two characters is replaced by AA.
      If _defaultWorkstation Is Nothing OrElse _defaultWorkstation.Length <> 2 Then _defaultWorkstation = "AA"
      _enforceThresholdLimits = msCache.GetBoolean("EnforceThresholdLimits")

      msCache = Nothing

      ' The collection object is reused between loads and emptied here, so code holding a
      ' reference to it sees the empty list.
      If _notOftenUsedButUsedCountries Is Nothing Then
        _notOftenUsedButUsedCountries = New StringCollection
      Else
        _notOftenUsedButUsedCountries.Clear()
      End If

      Return True

    Catch ex As Exception
      ' On an exception, safe mode is set and False returned, unless the exception is rethrown.
      EH.Handler.Report(ex, msInfoFile) : If EH.Handler.IsCritical(ex) Then Throw
      _safeMode = True
      Return False
    End Try
  End Function

  '-------------------------------------------------------------------------
  Public Shared Sub DoLocalisations()
    ' Keeps the settings-file description when no translation exists for a qualifier's caption.
    For Each item As Caching.CacheItem In _ccUnitQualifiers
      Dim caption As String = Localisation.ResourceManager.GetCaption(item.Key, "UnitQualifier")
      If Not Localisation.ResourceManager.NoTranslation(caption) Then
        item(Caching.CacheColumn.Description) = caption
      End If
    Next

    ' Adjusts the mnemonics of import-type and other captions through TweakMnemonic.
    Localisation.ResourceManager.TweakMnemonic("P", "ImportType", "TradePartner")
    Localisation.ResourceManager.TweakMnemonic("G", "ImportType", "PsiGoodsCode")
    Localisation.ResourceManager.TweakMnemonic("E", "ImportType", "ExchangeRate")
    Localisation.ResourceManager.TweakMnemonic("Line", "ImportType", "Line")
    Localisation.ResourceManager.TweakMnemonic("M", "ImportType", "MultiPsi")
    Localisation.ResourceManager.TweakMnemonic("*", "ImportType", "Draft")
    Localisation.ResourceManager.TweakMnemonic("MinMaxRanges", Nothing, "MinMaxRange")
    Localisation.ResourceManager.TweakMnemonic("PSIs", Nothing, "Declarants")
    Localisation.ResourceManager.TweakMnemonic("CurrencyCodeForeign", Nothing, "Currency")

    ' Only LU gets captions for BoP and Intrastat; elsewhere these stay Nothing.
    If _memberState = Culture.EU.MemberState.LU Then
      _bop = Localisation.ResourceManager.GetCaptionUI("BoP", "ReturnHeaders")
      _intrastat = Localisation.ResourceManager.GetCaptionUI("Intrastat", "ReturnHeaders")
    End If

    ' AT adds three mail service captions to EdiLog, but only where the resources do not already
    ' have them.
    If _memberState = Culture.EU.MemberState.AT Then
      Localisation.ResourceManager.AddIfMissing("OFFICE365", "EdiLog", "Office 365")
      Localisation.ResourceManager.AddIfMissing("OUTLOOK", "EdiLog", "Outlook")
      Localisation.ResourceManager.AddIfMissing("GMAIL", "EdiLog", "Gmail")
    End If

    ' The period and category caches hold localised labels, so they are dropped here and rebuilt
    ' on next use in the current language.
    If Not _periodCache Is Nothing Then
      _periodCache.Clear()
      _periodCache = Nothing
    End If

    If Not _periodYearCache Is Nothing Then
      _periodYearCache.Clear()
      _periodYearCache = Nothing
    End If

    If Not _periodQuarterCache Is Nothing Then
      _periodQuarterCache.Clear()
      _periodQuarterCache = Nothing
    End If

    If Not _categoriesCache Is Nothing Then
      _categoriesCache.Clear()
      _categoriesCache = Nothing
    End If
  End Sub

  '-------------------------------------------------------------------------
  Public Shared Function ReloadRefly() As Boolean
    ' Every year context is reloaded even after one fails. Any failure sets safe mode and makes
    ' the result False.
    Dim result As Boolean = True

    For Each yc As MsYearContext In _allMsYearContext.Values
      If Not yc.LoadRefly() Then
        _safeMode = True
        result = False
      End If
    Next
    Return result
  End Function

  '-------------------------------------------------------------------------
  Public Shared Function ExSE2_LoadCnaExchangeRates(ByVal forced As Boolean) As LoadExchangeRatesResult
    Dim result As LoadExchangeRatesResult

    ' Only SE loads exchange rates this way; all other member states report nothing to do.
    If _memberState <> Culture.EU.MemberState.SE Then Return LoadExchangeRatesResult.NothingToDo

    Main.MainWindow.ProgressBar.Configure(0, 100, 1, Localisation.ResourceManager.GetCaption("ExchangeRates"))
    Main.MainWindow.ProgressBar.Show(5, Localisation.ResourceManager.GetCaption("ExchangeRates"))
    Try
      ' Downloads first, then always reads the deployed rates file, so rates from an earlier
      ' download are still processed when this download fails.
      Dim downloadResult As Maintenance.RatesDownloader.DownloadRatesResult = Maintenance.RatesDownloader.DownloadRates(forced, RatesUrl())
      If ReadRatesFile() Then
        result = ProcessRates()
      Else
        result = LoadExchangeRatesResult.Failed
      End If

      ' A forced load that could not connect, or hit another error, reports Failed even if the
      ' local file was processed. A load that was not forced and found nothing new reports
      ' NothingToDo.
      If (downloadResult = Maintenance.RatesDownloader.DownloadRatesResult.FailedConnection Or downloadResult = Maintenance.RatesDownloader.DownloadRatesResult.OtherError) And forced Then
        result = LoadExchangeRatesResult.Failed
      ElseIf Not forced AndAlso downloadResult = Maintenance.RatesDownloader.DownloadRatesResult.NothingToDo Then
        result = LoadExchangeRatesResult.NothingToDo
      End If
    Catch ex As Exception
      result = LoadExchangeRatesResult.Failed
      Localisation.Message.ShowWarning("ErrorAction", forced)
      EH.Handler.Log(ex, forced)
      If EH.Handler.IsCritical(ex) Then Throw
    Finally
      ' The progress bar is reset on every path, including after an exception.
      Main.MainWindow.ProgressBar.Reset()
    End Try
    Return result
  End Function

  '-------------------------------------------------------------------------
  Private Shared Function ReadRatesFile() As Boolean
    Dim ratesFile As String = Deployment.Deploy("Rates")
    Try
      ' Any earlier rates data set is disposed before the file check, so a missing file also
      ' discards the previous rates.
      If Not _rates Is Nothing Then _rates.Dispose()
      If Not System.IO.File.Exists(ratesFile) Then Return False

      _rates = New Rates
      ' Invariant culture keeps the numbers and dates in the XML independent of the user's
      ' regional settings.
      _rates.Locale = CultureInfo.InvariantCulture
      _rates.ReadXml(Deployment.Deploy("Rates"))
      Return True
    Catch ex As Exception
      Localisation.Message.ShowWarning("ErrorAction", ratesFile)
      EH.Handler.Log(ex, ratesFile)
      If EH.Handler.IsCritical(ex) Then Throw
      Return False
    End Try
  End Function

  '-------------------------------------------------------------------------
  Private Shared Function ProcessRates() As LoadExchangeRatesResult
    Try
      ' The cache is refreshed before the euro rate is read again, so FetchEuroRate sees the rows
      ' just written.
      If UpdateExchangeRateCache() Then
        RefreshCaches()
        FetchEuroRate()
        Return LoadExchangeRatesResult.RatesUpdated
      End If
      Return LoadExchangeRatesResult.NothingToDo
    Catch ex As Exception
      Localisation.Message.ShowWarning("ErrorAction", "Rates")
      EH.Handler.Log(ex, "Rates")
      If EH.Handler.IsCritical(ex) Then Throw
      Return LoadExchangeRatesResult.Failed
    End Try
  End Function

  '-------------------------------------------------------------------------
  Private Shared Function UpdateExchangeRateCache() As Boolean
    Dim updated As Boolean
    Dim sqlCommand As String
    Dim seqNr As Long
    Dim latestPeriod As Date
    Dim timeStamp As Integer

    ' Returns False without touching the database when no rates are loaded or the rates table is
    ' empty.
    If _rates Is Nothing OrElse _rates.bd.Count = 0 Then Return False

    sqlCommand = Nothing
    Try
      seqNr = _ccExchangeRates.LastUpdated
      ' The last row's period is taken as the newest. Only rows with exactly that period are
      ' applied; older rows in the file are ignored.
      latestPeriod = _rates.bd(_rates.bd.Count - 1).ReturnPeriod
      timeStamp = Jalvedor.Alternative.DateTimeToInteger(latestPeriod)

      For Each row As IDEP.Schemas.Rates.RatesRow In _rates.bd
        If Date.Compare(row.ReturnPeriod, latestPeriod) = 0 Then
          ' A known currency is updated only when its cached timestamp is older than the new
          ' period. A currency not in the cache is inserted as valid and unlocked.
          If _ccExchangeRates.Contains(row.CurrencyCode) Then
            ' This cast expects the SE cache, which LoadAfterUpgradeData creates with
            ' exchange-rate cache objects that carry a timestamp.
            If Date.Compare(Jalvedor.Alternative.IntegerToDateTime(CType(_ccExchangeRates.Item(row.CurrencyCode).Obj, CacheObjects.ExchangeRateCacheObject).Timestamp), latestPeriod) < 0 Then
              sqlCommand = "UPDATE ExchangeRates SET ExchangeRate = {0} , SequenceNumber = {2}, [TimeStamp] = {3} WHERE CurrencyCode = '{1}' AND IsValid = -1"
            Else
              sqlCommand = Nothing
            End If
          Else
            sqlCommand = "INSERT INTO ExchangeRates(CurrencyCode,ExchangeRate,Description,Sequencenumber, [TimeStamp], IsValid, IsLocked) VALUES ( '{1}', {0},'{1}',{2},{3},-1, 0)"
          End If

          If sqlCommand IsNot Nothing Then
            ' Each statement gets a sequence number 100 above the previous one, counting from the
            ' cache's LastUpdated. For example, 5000 with two changes gives 5100 and 5200.
            seqNr += 100
            ' Invariant formatting writes the rate with a period as decimal separator. Doubling
            ' single quotes keeps the currency code inside its string literal.
            sqlCommand = String.Format(CultureInfo.InvariantCulture, sqlCommand, row.ExchangeRate, row.CurrencyCode.Replace("'", "''"), seqNr, timeStamp)
            Connection.Execute(sqlCommand)
            updated = True
          End If
        End If
      Next
    Catch ex As Exception
      EH.Handler.Report(ex, sqlCommand) : If EH.Handler.IsCritical(ex) Then Throw
      ' A failure part-way enters safe mode, but the result still reports whether any earlier
      ' statement ran.
      _safeMode = True
    End Try
    Return updated
  End Function

  '-------------------------------------------------------------------------
  Private Shared Function RatesUrl() As System.Uri
    Dim inetSettings As New Configuration.XmlSettings("Inet", Deployment.MemberStateFile("inet.xml"))
    Dim ratesUrlText As String = inetSettings.GetString("Rates", "Url")
    ' A missing or empty URL gives Nothing, which is passed on to the downloader as is.
    If ratesUrlText Is Nothing OrElse ratesUrlText.Length = 0 Then Return Nothing
    Return New System.Uri(ratesUrlText)
  End Function

  Private Shared _defaultTelecomOutputPath As String

  '-------------------------------------------------------------------------
  Private Shared Sub BackgroundLoadData()

    ' Loads the CN8 goods codes of every year unless safe mode is set.
    If Not _safeMode Then
      For Each yc As MsYearContext In _allMsYearContext.Values
        yc.LoadCN8GoodsCodes()
      Next
    End If
  End Sub

  Private Shared Sub LoadYearDependentData()
    ' Both flags skip the load entirely; MinYear and MaxYear then keep their previous values, zero
    ' at first start.
    If _noFullLoad OrElse _safeMode Then Exit Sub
    Try
      Dim filePattern As String = Deployment.Deploy("MS", "*")
      ' Lists the yearly settings files that match the deployed MS pattern with a wildcard.
      Dim filelist() As String = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(filePattern), System.IO.Path.GetFileName(filePattern))
      ' Start values that any real year replaces: the first file found sets both bounds.
      _minYear = 9999
      _maxYear = 0
      Dim yc As MsYearContext
      Dim year As Integer
      For Each msInfoFile As String In filelist
        ' The year is read from the four characters at positions 3 to 6 of the file name. A name
        ' that has no number there throws, and the catch below then enters safe mode.
        year = Convert.ToInt32(System.IO.Path.GetFileName(msInfoFile).Substring(3, 4), CultureInfo.InvariantCulture)
        yc = New MsYearContext(year)
        _allMsYearContext.Add(year, yc)
        _minYear = System.Math.Min(_minYear, year)
        _maxYear = System.Math.Max(_maxYear, year)
        ' The first year that fails to load stops the loop in safe mode. Contexts already added
        ' stay in the table.
        If Not yc.Load() Then
          _safeMode = True
          Exit Sub
        End If
      Next
      If _safeMode Then Exit Sub
      ' The latest year supplies field lengths and the return flow, type and category lookups.
      _latestYearInfo = CType(_allMsYearContext(_maxYear), MsYearContext)

      _importPrototypes = SetupImportPrototypes()


      If RegistrationRequired() Then
        ' The registration year comes from VatCheck.GetScreenColor, called with the member state
        ' code.
        _maxRegistrationYear = VatCheck.GetScreenColor(_memberState.ToString)
        ' Zero or less means not registered. A year below MaxYear means a renewal is needed. Only
        ' a registration that covers MaxYear leads on to the payment check.
        If _maxRegistrationYear <= 0 Then
          Localisation.Message.ShowWarning("MustRegister", _maxRegistrationYear)
        Else
          If _maxRegistrationYear < _maxYear Then
            Localisation.Message.ShowWarning("MustReRegister", _maxRegistrationYear)
          Else
            _CurrentPaymentStatus = GetPaymentStatus()
            If _CurrentPaymentStatus <> PaymentStatus.InvoicePaid AndAlso InvoiceStatusMessage <> String.Empty AndAlso InvoiceStatusMessage <> "????" Then
              ' Any payment status other than paid, with a real message, is shown. Each ". " in
              ' the message becomes ".##", and the whole message is wrapped in #.
              Localisation.Message.ShowWarning("#" + InvoiceStatusMessage.Replace(". ", ".##") + "#")
            End If
          End If
        End If
      End If

    Catch ex As Exception
      EH.Handler.Report(ex) : If EH.Handler.IsCritical(ex) Then Throw
      _safeMode = True
    End Try
  End Sub

  Public Shared Function GetPaymentStatus() As PaymentStatus

    Dim currentInvoiceStatus As Integer = 0
    Integer.TryParse(VatCheck.GetRegistrySetting("InvStat", _memberState.ToString), currentInvoiceStatus)
    ' A cached paid status is stored as the registration year squared plus 1234, so this inverts
    ' it. For 2020 the stored 4081634 gives sqrt(4080400) = 2020, which matches, and no network
    ' call is made.
    If System.Math.Sqrt(System.Math.Abs(currentInvoiceStatus - (1234))) = _maxRegistrationYear Then
      Return PaymentStatus.InvoicePaid
    End If
    ' read status from internet in case this isn't already checked
    Dim productCode As String = VatCheck.GetRegistrySetting("ProductCode", _memberState.ToString)
    Dim ert As String = VatCheck.GetRegistrySetting("Erts", _memberState.ToString)
    Dim usId As String = VatCheck.GetRegistrySetting("Usid", _memberState.ToString)
    ' The server check is built from the product code, user id and the value stored under Erts in
    ' the registry, joined with hyphens.
    Dim check As String = productCode + "-" + usId + "-" + ert
    Dim registerResponse As String = Screens.Register.CallPritalorServer("https://register.example/registration/register.aspx?Check=" & check _
                                                     & "&Lang=" & Culture.EU.ConvertLanguage(Deployment.Language) + Screens.Register.RegistrationInfo())
    ' An empty response, or one without the expected payment-details marker, gives Unknown.
    If registerResponse = String.Empty Then
      Return PaymentStatus.Unknown
    End If
    registerResponse = Strings.Utility.BeforeFirst(Strings.Utility.AfterFirst(registerResponse, "PDV PaymentDetails returned {"), "}")
    If registerResponse = String.Empty Then
      Return PaymentStatus.Unknown
    End If
    ' The response holds a status name and a message separated by a bar. The message is stored for
    ' LoadYearDependentData even when the status name is not recognised.
    _InvoiceStatusMessage = Strings.Utility.AfterFirst(registerResponse, "|") & String.Empty
    Dim contents As String = Strings.Utility.BeforeFirst(registerResponse, "|")
    Dim status As PaymentStatus = PaymentStatus.Unknown
    ' IsDefined with a string only matches enum member names. For example, "InvoicePaid" parses,
    ' while "2" stays Unknown.
    If [Enum].IsDefined(GetType(PaymentStatus), contents) Then
      status = CType([Enum].Parse(GetType(PaymentStatus), contents), PaymentStatus)
      If status = PaymentStatus.InvoicePaid Then
        ' A paid status is cached in the registry in the form described above, so the next start
        ' skips the server.
        VatCheck.SaveRegistrySetting("InvStat", ((_maxRegistrationYear * _maxRegistrationYear) + (1234)).ToString(CultureInfo.InvariantCulture), _memberState.ToString)
      End If
    End If

    Return status

  End Function
  '-------------------------------------------------------------------------
  Private Shared Function SetupImportPrototypes() As Hashtable
    Dim prototypes As New Hashtable

    For Each yc As MsYearContext In _allMsYearContext.Values
      ' Each year context adds its applicable fields to the shared table, which OrganisePrototypes
      ' then arranges for the member state.
      yc.FindApplicableFields(prototypes)
    Next
    Return Upgrade.Utility.OrganisePrototypes(prototypes, _memberState)
  End Function

  '-------------------------------------------------------------------------
  Public Shared Function LoadAfterUpgradeData() As Boolean

    ' Without full load there is nothing to open, which counts as success. Safe mode counts as
    ' failure.
    If _noFullLoad Then Return True
    If _safeMode Then Return False
    BackgroundLoadData()

    Dim localPath As String = Nothing
    Try
      localPath = Deployment.Deploy("Local")
      ' A missing local database file, or one whose read-only flag cannot be cleared, enters safe
      ' mode before any connection is attempted.
      If Not System.IO.File.Exists(localPath) Then
        Localisation.Message.ShowWarning("FileDoesNotExist", localPath)
        EH.Handler.Log(Nothing, "File does not exist", localPath)
        _safeMode = True : Return False
      End If

      If Not FileSystem.Utility.ClearAttribute(localPath, System.IO.FileAttributes.ReadOnly) Then
        Localisation.Message.ShowWarning("ErrorAction", "R/O => R/W", localPath)
        EH.Handler.Log(Nothing, "Cannot clear readonly", localPath)
        _safeMode = True : Return False
      End If

      _dbLocal = New PritalorDataConnection("Local")
      _dbLocal.Open()

      ' A connection that does not reach the Open state is treated as a permission problem.
      If _dbLocal.State <> ConnectionState.Open Then
        Localisation.Message.ShowWarning("NoPermission", localPath)
        EH.Handler.Log(Nothing, "Could not open database", localPath)
        _safeMode = True : Return False
      End If

      _cacheManager = New Caching.CacheManager("OC")

      Dim sqlCommand As String = "SELECT ImportName, ImportType, IsTemplate, ContainsPsiGC, FileType, TableName, PathName, Description, Delimiter, RowsToSkip, ReplaceCorrectDuplicates, Declarant, ReturnPeriod, ReturnPeriodFormat, ReturnFlow, ReturnFlowFormat, SequenceNumber FROM ImportDefinitions"

      _ccImportDefinitions = _cacheManager.AddCache(_dbLocal, _
                                                    sqlCommand, _
                                                    AddressOf CacheObjects.ImportDefinitionCacheObject.CreateImportDefinitionCacheObject, _
                                                    Caching.CacheType.Dynamic)

      ' The SE cache also selects TimeStamp and builds exchange-rate cache objects, which
      ' UpdateExchangeRateCache needs to compare periods. Other member states get plain rows.
      If _memberState = Culture.EU.MemberState.SE Then
        sqlCommand = "SELECT CurrencyCode, Description, ExchangeRate, TimeStamp, SequenceNumber FROM ExchangeRates WHERE IsValid = -1"
        _ccExchangeRates = _cacheManager.AddCache(_dbLocal, _
                                               sqlCommand, _
                                               AddressOf CacheObjects.ExchangeRateCacheObject.CreateExchangeRateCacheObject, _
                                               Caching.CacheType.Dynamic)
      Else

        sqlCommand = "SELECT CurrencyCode, Description, ExchangeRate, SequenceNumber FROM ExchangeRates WHERE IsValid = -1"

        _ccExchangeRates = _cacheManager.AddCache(_dbLocal, _
                                               sqlCommand, _
                                               Caching.CacheType.Dynamic)
      End If
      ' Runs only after the exchange-rate cache exists, because FetchEuroRate reads the EUR entry
      ' from it.
      FetchEuroRate()
      Dim viesEtsColumns As String = String.Empty
      ' Without ETS, the Checked column is selected twice under placeholder names. The query then
      ' returns the same number of columns as with ETS.
      If _etsEnabled Then
        viesEtsColumns = ", ViesEnabled, EtsEnabled "
      Else
        viesEtsColumns = ", checked as [dummy1], checked as [dummy2] "
      End If
      sqlCommand = "SELECT Declarant, Organisation,  StreetAddress, PostCode, PostalDistrict, ContactPerson, " _
              & "ContactPhone, ContactFax, ContactEmail, Recipient, RecipientReference, AgreementId, AuthenticationCode, " _
              & "CategoryArrival, CategoryDispatch, Checked, DefaultNationalRegion, LastReturnNumber, QuarterlyDeclarations, " _
              & "TotalArrival, TotalDispatch, SequenceNumber " _
              & viesEtsColumns _
              & "FROM   Declarants"

      _ccDeclarants = _cacheManager.AddCache(_dbLocal, _
                                              sqlCommand, _
                                              AddressOf CacheObjects.DeclarantsCacheObject.CreateDeclarantsCacheObject, _
                                              Caching.CacheType.Dynamic)

      _localSettings = New TypedCache(True)
      sqlCommand = "SELECT SettingName, SettingValue, SequenceNumber FROM LocalSettings"
      _localSettings.Cache = _cacheManager.AddCache(_dbLocal, sqlCommand, Caching.CacheType.Dynamic)
      ' Refreshment starts only after every cache is registered.
      _cacheManager.StartRefreshment()

      _workstation = _localSettings.GetString("Workstation")

      ' FR always uses workstation 00. Others pad or cut the stored code with the default: Nothing
      ' with default BC gives BC, and XYZ gives XY.
      If _memberState = Culture.EU.MemberState.FR Then
        _workstation = "00"
      Else
        If _workstation Is Nothing OrElse _workstation.Length <> 2 Then
          _workstation = Strings.Utility.Left(_workstation & _defaultWorkstation, 2)
        End If
      End If

      Return True

    Catch ex As Exception
      EH.Handler.Report(ex, localPath) : If EH.Handler.IsCritical(ex) Then Throw
      _safeMode = True
      Return False
    End Try
  End Function

  Public Shared Function CloseConnections() As Boolean
    ' The overload without arguments shows the warning when the local database cannot be released.
    Return CloseConnections(True)
  End Function
  Public Shared Function CloseConnections(ByVal verbose As Boolean) As Boolean

    Try
      ' In safe mode nothing was opened, so there is nothing to close and success is reported.
      If _safeMode Then Return True
      _cacheManager.StopRefreshment()

      If PsiContext.IsPresent Then
        PsiContext.Current.CacheManager.StopRefreshment()
        PsiContext.Current.Connection.Close()
      End If

      If Not _dbLocal Is Nothing Then _dbLocal.Close()

      Jalvedor.Database.Utility.WaitForClosed()

      ' The lock file next to the local database is deleted once every connection is closed. If
      ' another process still holds it, the delete fails.
      Dim localLdbFile As String = System.IO.Path.ChangeExtension(Deployment.Deploy("Local"), "ldb")

      If System.IO.File.Exists(localLdbFile) Then
        Try
          System.IO.File.Delete(localLdbFile)
        Catch ex As Exception
          ' When the lock file cannot be deleted, the connections are reopened so the application
          ' keeps working, and False tells the caller the database is still shared.
          ReopenConnections()
          If verbose Then
            Localisation.Message.ShowWarning("NotExclusive")
          End If
          If EH.Handler.IsCritical(ex) Then Throw
          Return False
        End Try
      End If

    Catch ex As Exception
      EH.Handler.Report(ex) : If EH.Handler.IsCritical(ex) Then Throw
      Return False
    End Try
    Return True
  End Function

  Public Shared Function FullClosedown() As Boolean
    If Not CloseConnections() Then
      Return False
    End If
    ' The current declarant is remembered and cleared before the caches and connection are
    ' disposed, so RestartAfterClosedown can select it again.
    _previousPsiId = PsiContext.CurrentId
    PsiContext.SetCurrentId(Nothing)
    If _cacheManager IsNot Nothing Then
      _cacheManager.Dispose()
      _cacheManager = Nothing
    End If
    If _localSettings IsNot Nothing Then
      _localSettings.Dispose()
      _localSettings = Nothing
    End If
    If _dbLocal IsNot Nothing Then
      _dbLocal.Dispose()
      _dbLocal = Nothing
    End If
    Jalvedor.Database.Utility.WaitForClosed()
    Return True

  End Function

  Public Shared Sub RestartAfterClosedown()
    ' Does nothing while the cache manager, local settings and local connection all still exist,
    ' so calling it without a closedown is harmless.
    If _cacheManager IsNot Nothing AndAlso _localSettings IsNot Nothing AndAlso _dbLocal IsNot Nothing Then Exit Sub
    _safeMode = False
    If LoadAfterUpgradeData() Then
      ' The remembered declarant is only restored if it is still in the reloaded declarant cache.
      If Not _previousPsiId Is Nothing AndAlso Not _ccDeclarants.Contains(_previousPsiId) Then
        _previousPsiId = Nothing
      End If
      PsiContext.SetCurrentId(_previousPsiId)
    End If
    ' The SE rate check runs even when the reload failed; other member states get NothingToDo.
    If ExSE2_LoadCnaExchangeRates(False) = LoadExchangeRatesResult.RatesUpdated Then
      Localisation.Message.ShowInformation("DownloadNewRatesOk")
    End If
  End Sub

  Public Shared Sub ReopenConnections()
    ' The PSI connection is only reopened when it is closed, and its cache refreshment is
    ' restarted with it.
    If PsiContext.IsPresent AndAlso PsiContext.Current.Connection.State = ConnectionState.Closed Then
      PsiContext.Current.Connection.Open()
      PsiContext.Current.CacheManager.StartRefreshment()
    End If
    If Not _dbLocal Is Nothing Then
      _dbLocal.Open()
      _cacheManager.StartRefreshment()
    End If
  End Sub

  ' -------------------------------------------------------------------------
  Public Shared Sub PutPsiSetting(ByVal declarant As String, ByVal settingName As String, ByVal settingValue As String)
    ' The new sequence number is one above the declarant cache's LastUpdated.
    Dim seqNr As Long = _ccDeclarants.LastUpdated + 1
    If declarant IsNot Nothing Then declarant = declarant.Replace("'", "''")
    ' Only the declarant is quote-escaped. The column name and value are inserted as given, so a
    ' text value must already be a valid SQL literal.
    Dim sqlCommand As String = String.Format(CultureInfo.InvariantCulture, _
                                             "UPDATE Declarants SET {0}={1}, SequenceNumber={2} WHERE Declarant='{3}'", _
                                             settingName, _
                                             settingValue, _
                                             seqNr, _
                                             declarant)
    _dbLocal.ExecuteSimple(sqlCommand)
    _cacheManager.ForceRefresh()
  End Sub

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property Workstation() As String
    Get
      Return _workstation
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property DefaultWorkstation() As String
    Get
      Return _defaultWorkstation
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Property LocalSetting(ByVal name As String) As String
    Get
      ' Before LoadAfterUpgradeData, or after FullClosedown, every setting reads as Nothing.
      If _localSettings Is Nothing Then
        Return Nothing
      Else
        If _localSettings.Cache.Contains(name) Then
          Return _localSettings.GetString(name)
        Else
          ' Two telecom paths have defaults when they are not stored: IN\ for input, and the
          ' output path from the member-state settings.
          Select Case name
            Case "TelecomInputPath"
              Return "IN\"
            Case "TelecomOutputPath"
              Return _defaultTelecomOutputPath
            Case Else
              Return _localSettings.GetString(name)
          End Select
        End If
      End If

    End Get
    Set(ByVal Value As String)
      ' Nothing is stored as an empty string.
      If Value Is Nothing Then Value = String.Empty

      ' The row's sequence number is one above the cache's LastUpdated.
      Dim seqNr As Long = _localSettings.Cache.LastUpdated + 1
      Dim command As PritalorCommand = Nothing
      Dim sqlCommand As String = Nothing
      Try

        command = New PritalorCommand
        command.Connection = _dbLocal.Connection

        ' The main concern with this block is the preparation of and
        ' use of the command object. Remember that it is usually better  
        ' to use a prepared command that may be executed multiple times


        ' NB: No need for a try block here since .Item() may only 
        ' throw ArgumentOutOfRange if parameters are given 
        ' Also we know index to be > 0 and =< Count SO no exception may be thrown
        If _localSettings.Cache.Item(name) Is Nothing Then

          ' Create prepared command to commit snapshot 
          ' 1. Define the parameters exactly as in the table
          command.AddParameter("Name", GetType(String), 35)
          command.AddParameter("Value", GetType(String), 255) ' Changed length of this one
          command.AddParameter("SequenceNumber", GetType(Integer))

          ' 2. Used prepared sql command 
          sqlCommand = "INSERT INTO LocalSettings (SettingName, SettingValue,SequenceNumber) VALUES (?, ?, ?)"

        Else
          ' The ? placeholders are positional, so parameters are added in the order the UPDATE
          ' uses them: value, sequence number, then name. The INSERT branch adds name, value,
          ' sequence number.
          command.AddParameter("Value", GetType(String), 255) ' Changed length of this one
          command.AddParameter("SequenceNumber", GetType(Integer))
          command.AddParameter("Name", GetType(String), 35)
          sqlCommand = "UPDATE LocalSettings SET SettingValue=?, SequenceNumber=? WHERE SettingName=?"
        End If
        ' Values are assigned by name after the order is fixed, so the same three assignments
        ' serve both statements.
        command.Item("Name") = name
        command.Item("SequenceNumber") = seqNr
        command.Item("Value") = Value
        command.CommandText = sqlCommand

        ' 3. Lock the parameters etc
        command.ExecuteNonQuery()

        ' The workstation code is recomputed after every setting write, except for FR, which keeps
        ' 00. This keeps it current when the Workstation setting itself changes.
        If MemberState <> Culture.EU.MemberState.FR Then
          _workstation = _localSettings.GetString("Workstation")

          If _workstation Is Nothing OrElse _workstation.Length <> 2 Then
            _workstation = Strings.Utility.Left(_workstation & _defaultWorkstation, 2)
          End If
        End If
        ' Forces the caches to reload so later reads see the new value.
        _cacheManager.ForceRefresh()

      Catch ex As Exception
        ' A failed write warns the user with the setting name and logs the SQL used. Unless the
        ' exception is rethrown, the setter returns with the old value kept.
        Localisation.Message.ShowWarning("ErrorAction", name)
        EH.Handler.Log(ex, "Could not update setting using command", sqlCommand)
        If EH.Handler.IsCritical(ex) Then Throw
      Finally
        If Not command Is Nothing Then
          command.Dispose()
          command = Nothing
        End If
      End Try
    End Set
  End Property


  '-------------------------------------------------------------------------
  Private Shared Function BooleanString(ByVal b As Boolean) As String
    If b Then Return Boolean.TrueString
    Return Boolean.FalseString
  End Function

  '-------------------------------------------------------------------------
  Public Shared Property TpdActive() As Boolean
    Get
      ' An unset TpdActive reads as the typed cache's default.
      Return _localSettings.GetBoolean("TpdActive")
    End Get
    Set(ByVal value As Boolean)
      LocalSetting("TpdActive") = BooleanString(value)
    End Set
  End Property

  '-------------------------------------------------------------------------
  Public Shared Property UsePsiRecipient() As Boolean
    Get
      Return _localSettings.GetBoolean("UsePsiRecipient")
    End Get
    Set(ByVal value As Boolean)
      LocalSetting("UsePsiRecipient") = BooleanString(value)
    End Set
  End Property

  '-------------------------------------------------------------------------
  Public Shared ReadOnly Property UseCompression() As OutputBitmap
    Get
      Return _useCompression
    End Get
  End Property

  Public Shared ReadOnly Property UseEncryption() As OutputBitmap
    Get
      Return _useEncryption
    End Get
  End Property

  '-------------------------------------------------------------------------
  Public Shared Property OfficialByPost() As Boolean
    Get
      If OfficialByPostEnabled Then
        ' SE or BE XML is personalized, if the LocalSetting is not set, it follows the default for the MS.
        ' It is when the user sets this, that it becomes attached to the Declacant
        If _localSettings.Cache.Contains("OfficialByPost") = False Then
          If MemberState = Culture.EU.MemberState.SE OrElse MemberState = Culture.EU.MemberState.BE Then
            Return True
          Else
            Return False
          End If
        Else
          Return _localSettings.GetBoolean("OfficialByPost")
        End If
      Else
        ' Official posting is off whenever it is not enabled, whatever is stored.
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      ' Writes are ignored while posting is not enabled, so no stored value appears for a disabled
      ' channel.
      If OfficialByPostEnabled Then
        LocalSetting("OfficialByPost") = BooleanString(value)
      End If
    End Set
  End Property

  '-------------------------------------------------------------------------
  Public Shared Property OfficialByFtp() As Boolean
    Get
      ' An enabled channel with no stored choice counts as on. Only a stored value can turn it
      ' off.
      If OfficialByFtpEnabled Then
        If _localSettings.Cache.Contains("OfficialByFtp") = False Then
          Return True
        Else
          Return _localSettings.GetBoolean("OfficialByFtp")
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      If OfficialByFtpEnabled Then
        LocalSetting("OfficialByFtp") = BooleanString(value)
      End If
    End Set
  End Property

  '-------------------------------------------------------------------------
  Public Shared Property OfficialByTelecom() As Boolean
    Get
      If OfficialByTelecomEnabled Then
        If _localSettings.Cache.Contains("OfficialByTelecom") = False Then
          Return True
        Else
          Return _localSettings.GetBoolean("OfficialByTelecom")
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      If OfficialByTelecomEnabled Then
        LocalSetting("OfficialByTelecom") = BooleanString(value)
      End If
    End Set
  End Property

  '-------------------------------------------------------------------------
  Public Shared Property OfficialByEmail() As Boolean
    Get
      If OfficialByEmailEnabled Then
        If _localSettings.Cache.Contains("OfficialByEmail") = False Then
          Return True
        Else
          Return _localSettings.GetBoolean("OfficialByEmail")
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      If OfficialByEmailEnabled Then
        LocalSetting("OfficialByEmail") = BooleanString(value)
      End If
    End Set
  End Property


  ' -------------------------------------------------------------------------
  Public Shared Property OfficialByInternet() As Boolean
    Get
      If OfficialByInternetEnabled Then
        If _localSettings.Cache.Contains("OfficialByInternet") = False Then
          Return True
        Else
          Return _localSettings.GetBoolean("OfficialByInternet")
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      If OfficialByInternetEnabled Then
        LocalSetting("OfficialByInternet") = BooleanString(value)
      End If
    End Set
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Property OfficialOnDiskette() As Boolean
    Get
      If OfficialOnDisketteEnabled Then
        If _localSettings.Cache.Contains("OfficialOnDiskette") = False Then
          Return True
        Else
          Return _localSettings.GetBoolean("OfficialOnDiskette")
        End If
      Else
        Return False
      End If
    End Get
    Set(ByVal value As Boolean)
      If OfficialOnDisketteEnabled Then
        LocalSetting("OfficialOnDiskette") = BooleanString(value)
      End If
    End Set
  End Property

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property OfficialOutputBitmap() As OutputBitmap
    Get
      Dim bitmap As OutputBitmap

      ' Starts from the empty bitmap and adds one flag per channel that is both enabled and
      ' chosen.
      If OfficialByEmail Then bitmap = bitmap Or OutputBitmap.Email
      If OfficialByFtp Then bitmap = bitmap Or OutputBitmap.Ftp
      If OfficialByTelecom Then bitmap = bitmap Or OutputBitmap.Telecom
      If OfficialOnDiskette Then bitmap = bitmap Or OutputBitmap.Diskette
      If OfficialByPost Then bitmap = bitmap Or OutputBitmap.Post
      If OfficialByInternet Then bitmap = bitmap Or OutputBitmap.Internet

      Return bitmap
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Property LastLogin() As Date
    Get
      Return _localSettings.GetDate("LastLogin")
    End Get
    Set(ByVal value As Date)
      ' Stored as an XML date-time string in local-time form.
      LocalSetting("LastLogin") = System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.Local)
    End Set
  End Property

  ' -------------------------------------------------------------------------

  Public Shared Property IncrementalNumber() As Integer
    Get
      Return _localSettings.GetInteger("IncrementalNumber")
    End Get
    Set(ByVal value As Integer)
      LocalSetting("IncrementalNumber") = value.ToString(CultureInfo.InvariantCulture)
    End Set
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Property LastInterchangeNumber() As Integer
    Get
      Return _localSettings.GetInteger("LastInterchangeNumber")
    End Get
    Set(ByVal value As Integer)
      ' Zero is stored as 1.
      If value = 0 Then value = 1
      LocalSetting("LastInterchangeNumber") = value.ToString(CultureInfo.InvariantCulture)
    End Set
  End Property


  '=========================================================================

  '   Callbacks from XmlProsessor..
  '   Store Ms.xml Settings and  

  '-------------------------------------------------------------------------
  Private Shared Sub StoreMsSetting(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
    ' Adds each settings-file row to the temporary typed settings, name from column N and value
    ' from column V.
    _tempMsSettings.Add(stringDictionary("N"), stringDictionary("V"))
  End Sub

  '-------------------------------------------------------------------------
  Private Shared Sub StoreCollectionCentres(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
    ' The cache key is column R and the description is column A. The cache object keeps all twelve
    ' columns.
    Dim obj As New CacheObjects.CollectingCentreObject(stringDictionary("R"), stringDictionary("A"), stringDictionary("O"), stringDictionary("S"), stringDictionary("C"), stringDictionary("D"), stringDictionary("P"), stringDictionary("H"), stringDictionary("E"), stringDictionary("F"), stringDictionary("X"), stringDictionary("G"))
    _ccCollectionCentres.Add(stringDictionary("R"), stringDictionary("A"), obj)
  End Sub

  '-------------------------------------------------------------------------
  Private Shared Sub StoreUnitQualifiers(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
    ' The symbol is the key, and the settings-file text fills both description and extra until
    ' DoLocalisations may translate the description.
    _ccUnitQualifiers.Add(stringDictionary("Q"), New Caching.CacheItem(stringDictionary("Q"), stringDictionary("S"), stringDictionary("S")))
  End Sub

  '-------------------------------------------------------------------------
  Private Shared Sub StoreDepartmentMapping(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
    ' Maps column D to column C in the department-mapping cache.
    _ccDepartmentMapping.Add(stringDictionary("D"), New Caching.CacheItem(stringDictionary("D"), stringDictionary("C")))
  End Sub


  ' -------------------------------------------------------------------------
  Public Shared Sub Clear()

    ' Returns everything to the state before Initialise, so Initialise can run again: caches are
    ' emptied and released, year contexts and connections are disposed, and safe mode is cleared
    ' at the end.
    _noFullLoad = False

    If Not _rates Is Nothing Then
      _rates.Dispose()
      _rates = Nothing
    End If

    If Not _localSettings Is Nothing Then
      _localSettings.Dispose()
      _localSettings = Nothing
    End If

    If Not _cacheManager Is Nothing Then
      _cacheManager.Dispose()
      _cacheManager = Nothing
    End If

    If Not _tempMsSettings Is Nothing Then
      _tempMsSettings.Dispose()
      _tempMsSettings = Nothing
    End If

    If Not _ccCollectionCentres Is Nothing Then
      _ccCollectionCentres.Clear()
      _ccCollectionCentres = Nothing
    End If

    If Not _ccDeclarants Is Nothing Then
      _ccDeclarants.Clear()
      _ccDeclarants = Nothing
    End If

    If Not _ccExchangeRates Is Nothing Then
      _ccExchangeRates.Clear()
      _ccExchangeRates = Nothing
    End If

    If Not _ccImportDefinitions Is Nothing Then
      _ccImportDefinitions.Clear()
      _ccImportDefinitions = Nothing
    End If


    If Not _ccUnitQualifiers Is Nothing Then
      _ccUnitQualifiers.Clear()
      _ccUnitQualifiers = Nothing
    End If

    If Not _periodCache Is Nothing Then
      _periodCache.Clear()
      _periodCache = Nothing
    End If

    If Not _periodYearCache Is Nothing Then
      _periodYearCache.Clear()
      _periodYearCache = Nothing
    End If

    If Not _periodQuarterCache Is Nothing Then
      _periodQuarterCache.Clear()
      _periodQuarterCache = Nothing
    End If

    If Not _categoriesCache Is Nothing Then
      _categoriesCache.Clear()
      _categoriesCache = Nothing
    End If

    _user = Nothing
    _baseUrl = Nothing
    _postUrl = Nothing
    _latestYearInfo = Nothing

    ' Each year context is disposed before the table itself is dropped.
    If Not _allMsYearContext Is Nothing Then
      'Added Dispose() to all year contexts
      Dim yc As MsYearContext
      For Each yc In _allMsYearContext.Values
        yc.Dispose()
      Next

      _allMsYearContext.Clear()
      _allMsYearContext = Nothing
    End If

    If Not _dbIdep Is Nothing Then
      _dbIdep.Dispose()
      _dbIdep = Nothing
    End If

    If Not _dbLocal Is Nothing Then
      _dbLocal.Dispose()
      _dbLocal = Nothing
    End If

    If Not _categoriesCache Is Nothing Then
      _categoriesCache.Clear()
      _categoriesCache = Nothing
    End If

    If Not _importPrototypes Is Nothing Then
      _importPrototypes.Clear()
      _importPrototypes = Nothing
    End If

    If Not _tempMsSettings Is Nothing Then
      _tempMsSettings.Dispose()
      _tempMsSettings = Nothing
    End If

    ' Cleared last so that the next Initialise starts outside safe mode.
    _safeMode = False

  End Sub

  ' -------------------------------------------------------------------------
  Public Shared ReadOnly Property LocalCurrencyCode() As String
    Get
      Return Culture.EU.CurrencyCode(_memberState)
    End Get
  End Property

  ' -------------------------------------------------------------------------
  Public Shared Function IsPeriodInRange(ByVal period As String) As Boolean

    ' For example, with years 2021 to 2023 and today in March 2022, 202203 is in range but 202204
    ' is not, because the year limit is 2022 and the month limit is March.
    Dim periodYear As Integer = Types.TypeConverter.YearOfPeriod(period)

    If periodYear < _minYear Then Return False
    If periodYear > _maxYear Then Return False

    Dim periodMonth As Integer = Types.TypeConverter.MonthOfPeriod(period)

    ' A month of 0 or above 12 is never in range.
    If periodMonth = 0 OrElse periodMonth > 12 Then Return False

    ' The year limit is the later of the clock year and the configured current year. A period in
    ' an earlier year passes without a month check.
    Dim upperYear As Integer = System.Math.Max(System.DateTime.Now.Year, Configuration.ApplicationSettings.CurrentYear)

    If upperYear < periodYear Then Return False
    If upperYear > periodYear Then Return True

    If System.DateTime.Now.Month < periodMonth Then Return False
    Return True
  End Function


  Public Shared Function LookupQualifier(ByVal qualifierSymbol As Object) As String
    ' A missing symbol gives Nothing without a cache lookup. An unknown symbol also gives Nothing.
    If qualifierSymbol Is Nothing Then Return Nothing
    Dim cacheItem As Caching.CacheItem = _ccUnitQualifiers.Item(qualifierSymbol)
    If cacheItem Is Nothing Then
      Return Nothing
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared Function LookupReturnFlow(ByVal idepCode As Object) As String
    ' Return flows, return types and return categories are looked up in the latest year only. The
    ' flow and type lookups return the Extra column.
    Dim cacheItem As Caching.CacheItem = _latestYearInfo.CcReturnFlow.Item(idepCode)
    If cacheItem Is Nothing Then
      Return Nothing
    Else
      Return cacheItem.Extra
    End If
  End Function

  Public Shared Function LookupReturnType(ByVal idepCode As Object) As String
    Dim cacheItem As Caching.CacheItem = _latestYearInfo.CcReturnType.Item(idepCode)
    If cacheItem Is Nothing Then
      Return Nothing
    Else
      Return cacheItem.Extra
    End If
  End Function

  Public Shared Function LookupReturnCategory(ByVal idepCode As Object) As String
    Dim cacheItem As Caching.CacheItem = _latestYearInfo.CcReturnCategory.Item(idepCode)
    If cacheItem Is Nothing Then
      Return Nothing
    Else
      Return cacheItem.Description
    End If
  End Function

  Public Shared ReadOnly Property Bop() As String
    Get
      Return _bop
    End Get
  End Property

  Public Shared ReadOnly Property Intrastat() As String
    Get
      Return _intrastat
    End Get
  End Property


  Public Shared Function LookupReturnCategoryShort(ByVal idepCode As Object) As String
    Dim cacheItem As Caching.CacheItem = _latestYearInfo.CcReturnCategory.Item(idepCode)
    If cacheItem Is Nothing Then
      Return Nothing
    End If

    ' Category code B maps to the BoP caption, and codes 1 to 3 map to the Intrastat caption. Any
    ' other code returns its own Extra value unchanged.
    Select Case cacheItem.Extra
      Case "B" : Return _bop
      Case "1", "2", "3" : Return _intrastat
      Case Else : Return cacheItem.Extra
    End Select
  End Function

End Class

End Namespace
