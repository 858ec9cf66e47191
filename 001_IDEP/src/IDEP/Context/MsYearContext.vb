' Holds the settings, field lengths, threshold categories and code lists for one reference year.
' It reads them from deployed XML files into lookup caches, which callers query through read-only
' properties. Load must run first: it parses the year's settings file, checks the year and member
' state stored in it, adds fixed field lengths and then calls LoadRefly, which fills the code-list
' caches from a second file. LoadCN8GoodsCodes is separate and parses the goods-code tables on a
' worker thread, so callers poll Ready before relying on CcCN8GoodsCodes. Most load failures
' switch on safe mode, in which further goods-code loading is skipped and Ready reports True.
Imports System.Xml

Imports Jalvedor.Xml

Namespace IDEP.Context
    ''' <summary>
    ''' One instance serves one year. Every cache it exposes is created by a load method, so each Cc
    ''' property returns Nothing until the matching load has reached it.
    ''' </summary>
    Public Class MsYearContext
        Implements IDisposable

#Region "Declarations"

        ''' <summary>
        ''' Set once by the constructor. It is used to pick the deployed files, checked against the
        ''' year stored in the settings file, and it gates two of the extra goods codes added after
        ''' the CN8 load.
        ''' </summary>
        Private _year As Integer
        ''' <summary>
        ''' Set True by any failing load step; nothing in this class sets it back. While it is True,
        ''' LoadCN8GoodsCodes and DoLoadCN8GoodsCodes return at once and Ready reports True.
        ''' </summary>
        Private _safeMode As Boolean
        ''' <summary>
        ''' Only assigned in the Finally block of DoLoadCN8GoodsCodes, so it turns True when the
        ''' goods-code load ends, whether that load succeeded or failed.
        ''' </summary>
        Private _ready As Boolean
        ''' <summary>
        ''' Starts True and Load replaces it with the setting value, so a goods-code load that runs
        ''' before Load sees True for both code flags.
        ''' </summary>
        Private _code9950Allowed As Boolean = True
        Private _code9960Allowed As Boolean = True
        Private _allowZeroInvVal As Boolean
        Private _allowZeroInvValImport As Boolean
        Private _allowZeroNetMass As Boolean
        Private _allowZeroNetMassImport As Boolean
        Private _allowZeroStatVal As Boolean
        Private _allowZeroStatValImport As Boolean
        Private _copyNumericData As Boolean
        Private _copyGoodsDescription As Boolean
        Private _subtractTransaction21 As Boolean
        Private _useAggregation As Boolean
        ''' <summary>
        ''' Starts True until Load overwrites it with the UseChangeReturnAggregation setting.
        ''' </summary>
        Private _useChangeReturnAggregation As Boolean = True
        Private _userReferenceCurrency As Boolean
        ''' <summary>
        ''' These decimal limits and invoice/statistical factors stay zero until Load reads them
        ''' from the settings table.
        ''' </summary>
        Private _netMassCheckLimit As Decimal
        Private _unitsCheckLimit As Decimal
        Private _valueCheckLimit As Decimal
        Private _invStatPercentage As Decimal
        Private _invStatOffSet As Decimal
        Private _invStatMinimum As Decimal

        ''' <summary>
        ''' Keyed by ReturnCategory with ThresholdCategory values. Load builds it from the FR and TV
        ''' tables, and the threshold-based properties and methods below iterate over it.
        ''' </summary>
        Private _thresholdCategories As Hashtable

        ''' <summary>
        ''' Each item's Description holds the length text in "length.decimals" form, for example
        ''' "12.2", and its Extra holds the maximum value; FieldLength, DecimalDigits and MaxValue
        ''' parse these.
        ''' </summary>
        Private _ccFieldLengths As Caching.Cache
        Private _ccCN8GoodsCodes As Caching.Cache
        Private _ccChapter98Codes As Caching.Cache
        Private _ccDeadLines As Caching.Cache
        Private _ccAdditionalGoodsCodes As Caching.Cache
        Private _ccCountryCodes As Caching.Cache
        ''' <summary>
        ''' Filled by StoreCountryCodes with the codes that were marked by a trailing "~" in the
        ''' country table, without the marker.
        ''' </summary>
        Private _notOftenUsedCountries As Specialized.StringCollection
        Private _ccBopCountryCodes As Caching.Cache
        Private _ccModesOfTransport As Caching.Cache
        Private _ccNationalPorts As Caching.Cache
        Private _ccNationalRegions As Caching.Cache
        Private _ccPartnerCountries As Caching.Cache
        Private _ccRelatedLocations As Caching.Cache
        Private _ccAStatisticalProcedures As Caching.Cache
        Private _ccDStatisticalProcedures As Caching.Cache
        Private _ccTermsOfDelivery As Caching.Cache
        Private _ccTransactionCodeA As Caching.Cache
        Private _ccTransactionCodeAArrival As Caching.Cache
        Private _ccTransactionCodeAB As Caching.Cache
        Private _ccReturnCategory As Caching.Cache
        Private _ccReturnType As Caching.Cache
        Private _ccReturnFlow As Caching.Cache
        Private _ccServiceCodes As Caching.Cache
        ''' <summary>
        ''' Nothing in this class sets it to False, so LoadCN8GoodsCodes starts a worker thread and
        ''' DoLoadCN8GoodsCodes pauses before parsing.
        ''' </summary>
        Private _threadedLoadCn8 As Boolean = True
        ''' <summary>
        ''' Codes whose transposition entry maps a code to itself. It is Nothing until
        ''' DoLoadCN8GoodsCodes reaches the transposition step, and CodeIsReused treats that as "not
        ''' reused".
        ''' </summary>
        Private _reusedCodes As ArrayList

        ''' <summary>
        ''' Collects the name/value pairs of the MS table only while Load runs. A successful Load
        ''' disposes it and sets it to Nothing; on the other exits it stays until Dispose.
        ''' </summary>
        Private myTempSettings As TypedCache

        Private _useMinMaxRanges As Boolean
        Private _blockIsoWarn As Boolean

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Only records the year; nothing is read until Load, LoadRefly or LoadCN8GoodsCodes is
        ''' called.
        ''' </summary>
        Public Sub New(ByVal year As Integer)
            MyBase.New()
            _year = year
        End Sub

#End Region

        ''' <summary>
        ''' Only the temporary settings cache is released here. The code-list caches and collections
        ''' are left to the garbage collector.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Release our managed resources
                If myTempSettings IsNot Nothing Then myTempSettings.Dispose()
                myTempSettings = Nothing
            End If
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#Region "Properties"

        ''' <summary>
        ''' In safe mode this reports True, so code waiting on the goods-code load stops waiting
        ''' even though that load was skipped or failed.
        ''' </summary>
        Public ReadOnly Property Ready() As Boolean
            Get
                If _safeMode Then Return True Else Return _ready
            End Get
        End Property

        Public ReadOnly Property SafeMode() As Boolean
            Get
                Return _safeMode
            End Get
        End Property

        Public ReadOnly Property Year() As Integer
            Get
                Return _year
            End Get
        End Property

        Public ReadOnly Property Code9950Allowed() As Boolean
            Get
                Return _code9950Allowed
            End Get
        End Property

        Public ReadOnly Property Code9960Allowed() As Boolean
            Get
                Return _code9960Allowed
            End Get
        End Property

        Public ReadOnly Property UseAggregation() As Boolean
            Get
                Return _useAggregation
            End Get
        End Property

        Public ReadOnly Property AllowZeroInvVal() As Boolean
            Get
                Return _allowZeroInvVal
            End Get
        End Property

        Public ReadOnly Property AllowZeroInvValImport() As Boolean
            Get
                Return _allowZeroInvValImport
            End Get
        End Property

        Public ReadOnly Property AllowZeroNetMass() As Boolean
            Get
                Return _allowZeroNetMass
            End Get
        End Property

        Public ReadOnly Property AllowZeroNetMassImport() As Boolean
            Get
                Return _allowZeroNetMassImport
            End Get
        End Property

        Public ReadOnly Property AllowZeroStatVal() As Boolean
            Get
                Return _allowZeroStatVal
            End Get
        End Property

        Public ReadOnly Property AllowZeroStatValImport() As Boolean
            Get
                Return _allowZeroStatValImport
            End Get
        End Property

        Public ReadOnly Property CopyGoodsDescription() As Boolean
            Get
                Return _copyGoodsDescription
            End Get
        End Property

        ''' <summary>
        ''' This is the only setting with a setter. A later call to Load overwrites a value assigned
        ''' by a caller with the file's setting.
        ''' </summary>
        Public Property CopyNumericData() As Boolean
            Get
                Return _copyNumericData
            End Get
            Set(ByVal Value As Boolean)
                _copyNumericData = Value
            End Set
        End Property

        Public ReadOnly Property InvStatMinimum() As Decimal
            Get
                Return _invStatMinimum
            End Get
        End Property

        Public ReadOnly Property InvStatOffset() As Decimal
            Get
                Return _invStatOffSet
            End Get
        End Property

        Public ReadOnly Property InvStatPercentage() As Decimal
            Get
                Return _invStatPercentage
            End Get
        End Property

        Public ReadOnly Property NetMassCheckLimit() As Decimal
            Get
                Return _netMassCheckLimit
            End Get
        End Property

        Public ReadOnly Property UnitsCheckLimit() As Decimal
            Get
                Return _unitsCheckLimit
            End Get
        End Property

        Public ReadOnly Property ValueCheckLimit() As Decimal
            Get
                Return _valueCheckLimit
            End Get
        End Property

        Public ReadOnly Property SubtractTransaction21() As Boolean
            Get
                Return _subtractTransaction21
            End Get
        End Property

        Public ReadOnly Property UserReferenceCurrency() As Boolean
            Get
                Return _userReferenceCurrency
            End Get
        End Property

        Public ReadOnly Property UseChangeReturnAggregation() As Boolean
            Get
                Return _useChangeReturnAggregation
            End Get
        End Property

        ''' <summary>
        ''' Like the three properties after it, this is True when at least one threshold category
        ''' marks the named field as applicable. It needs Load to have created the threshold table
        ''' first.
        ''' </summary>
        Public ReadOnly Property UsePsiPartners() As Boolean
            Get
                Return ApplicableInThresholds("PartnerVat")
            End Get
        End Property

        Public ReadOnly Property UseStatisticalFormulas() As Boolean
            Get
                Return ApplicableInThresholds("StatisticalValue")
            End Get
        End Property

        Public ReadOnly Property UseRegion() As Boolean
            Get
                Return ApplicableInThresholds("Region")
            End Get
        End Property

        Public ReadOnly Property UseAdditionalGoodsCode() As Boolean
            Get
                Return ApplicableInThresholds("AdditionalCode")
            End Get
        End Property

        ''' <summary>
        ''' True when the return-type cache holds any of the Delete, Change or Replace codes.
        ''' Because that cache is only created in LoadRefly, this property needs LoadRefly to have
        ''' run.
        ''' </summary>
        Public ReadOnly Property AllowCorrectionReturns() As Boolean
            Get
                If _ccReturnType.Contains(IDEP.Types.TypeConverter.ToString(IDEP.Types.ReturnType.Delete)) Then Return True
                If _ccReturnType.Contains(IDEP.Types.TypeConverter.ToString(IDEP.Types.ReturnType.Change)) Then Return True
                If _ccReturnType.Contains(IDEP.Types.TypeConverter.ToString(IDEP.Types.ReturnType.Replace)) Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reads the digits after the first point of the length text. For example, "6.6" gives 6
        ''' and "14.4" gives 4; text without a point, or a field not in the cache, gives 0.
        ''' </summary>
        Public Default ReadOnly Property DecimalDigits(ByVal fieldName As String) As Integer
            Get
                Dim cacheItem As Caching.CacheItem = _ccFieldLengths.Item(fieldName)
                If cacheItem Is Nothing Then Return 0
                If cacheItem.Description.IndexOf(".") >= 0 Then
                    Return Convert.ToInt32(Strings.Utility.AfterFirst(cacheItem.Description, "."), Globalization.CultureInfo.InvariantCulture)
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the number before the first point of the length text, so "14.4" gives 14 and
        ''' "12.2" gives 12. A field missing from the cache gives 0.
        ''' </summary>
        Public ReadOnly Property FieldLength(ByVal fieldName As String) As Integer
            Get
                Dim cacheItem As Caching.CacheItem = _ccFieldLengths.Item(fieldName)
                If cacheItem Is Nothing Then Return 0
                Return Convert.ToInt32(Strings.Utility.BeforeFirst(cacheItem.Description, "."), Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>
        ''' For a missing field, Nothing converts to a Decimal zero. Otherwise the Extra value (the
        ''' M column for entries from the file) is parsed with the invariant culture, so a point is
        ''' the decimal separator.
        ''' </summary>
        Public ReadOnly Property MaxValue(ByVal fieldName As String) As Decimal
            Get
                Dim cacheItem As Caching.CacheItem = _ccFieldLengths.Item(fieldName)
                If cacheItem Is Nothing Then Return Nothing
                Return Convert.ToDecimal(cacheItem.Extra, Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property CcFieldLengths() As Caching.Cache
            Get
                Return _ccFieldLengths
            End Get
        End Property

        ''' <summary>
        ''' LoadCN8GoodsCodes assigns this cache as soon as it is called, while the worker thread is
        ''' still filling it. Contents are only complete once Ready is True.
        ''' </summary>
        Public ReadOnly Property CcCN8GoodsCodes() As Caching.Cache
            Get
                Return _ccCN8GoodsCodes
            End Get
        End Property

        ''' <summary>
        ''' Replaced with a new cache each time DoLoadCN8GoodsCodes runs; Nothing before that.
        ''' </summary>
        Public ReadOnly Property CcChapter98Codes() As Caching.Cache
            Get
                Return _ccChapter98Codes
            End Get
        End Property

        ''' <summary>
        ''' Keyed by the M column. Each item keeps the raw date text as its description and the
        ''' parsed DateTime as its object.
        ''' </summary>
        Public ReadOnly Property CcDeadlines() As Caching.Cache
            Get
                Return _ccDeadLines
            End Get
        End Property

        Public ReadOnly Property CcAdditionalGoodsCodes() As Caching.Cache
            Get
                Return _ccAdditionalGoodsCodes
            End Get
        End Property

        Public ReadOnly Property CcCountryCodes() As Caching.Cache
            Get
                Return _ccCountryCodes
            End Get
        End Property

        Public ReadOnly Property NotOftenUsedCountries() As Specialized.StringCollection
            Get
                Return _notOftenUsedCountries
            End Get
        End Property

        Public ReadOnly Property CcBopCountryCodes() As Caching.Cache
            Get
                Return _ccBopCountryCodes
            End Get
        End Property

        Public ReadOnly Property CcModesOfTransport() As Caching.Cache
            Get
                Return _ccModesOfTransport
            End Get
        End Property

        Public ReadOnly Property CcNationalPorts() As Caching.Cache
            Get
                Return _ccNationalPorts
            End Get
        End Property

        Public ReadOnly Property CcNationalRegions() As Caching.Cache
            Get
                Return _ccNationalRegions
            End Get
        End Property

        Public ReadOnly Property CcPartnerCountries() As Caching.Cache
            Get
                Return _ccPartnerCountries
            End Get
        End Property

        Public ReadOnly Property CcRelatedLocations() As Caching.Cache
            Get
                Return _ccRelatedLocations
            End Get
        End Property

        Public ReadOnly Property CcAStatisticalProcedures() As Caching.Cache
            Get
                Return _ccAStatisticalProcedures
            End Get
        End Property

        Public ReadOnly Property CcDStatisticalProcedures() As Caching.Cache
            Get
                Return _ccDStatisticalProcedures
            End Get
        End Property

        Public ReadOnly Property CcTermsOfDelivery() As Caching.Cache
            Get
                Return _ccTermsOfDelivery
            End Get
        End Property

        Public ReadOnly Property CcTransactionCodeA() As Caching.Cache
            Get
                Return _ccTransactionCodeA
            End Get
        End Property

        ''' <summary>
        ''' Only created when the member state is DK, so it is Nothing for every other member state.
        ''' It holds the same entries as CcTransactionCodeA except code "16".
        ''' </summary>
        Public ReadOnly Property CcTransactionCodeAArrival() As Caching.Cache
            Get
                Return _ccTransactionCodeAArrival
            End Get
        End Property

        ''' <summary>
        ''' Keys join the T and B columns, for example T "1" and B "2" give "12".
        ''' </summary>
        Public ReadOnly Property CcTransactionCodeAB() As Caching.Cache
            Get
                Return _ccTransactionCodeAB
            End Get
        End Property

        Public ReadOnly Property CcReturnCategory() As Caching.Cache
            Get
                Return _ccReturnCategory
            End Get
        End Property

        Public ReadOnly Property CcReturnType() As Caching.Cache
            Get
                Return _ccReturnType
            End Get
        End Property

        Public ReadOnly Property CcReturnFlow() As Caching.Cache
            Get
                Return _ccReturnFlow
            End Get
        End Property

        Public ReadOnly Property CcServiceCodes() As Caching.Cache
            Get
                Return _ccServiceCodes
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for a category that appeared in neither the FR nor the TV table.
        ''' </summary>
        Public ReadOnly Property ThresholdCategory(ByVal idepCode As IDEP.Types.ReturnCategory) As ThresholdCategory
            Get
                Return DirectCast(_thresholdCategories.Item(idepCode), ThresholdCategory)
            End Get
        End Property

        ''' <summary>
        ''' True as soon as any threshold category accepts the flow; with no categories loaded it is
        ''' False.
        ''' </summary>
        Public ReadOnly Property UseTotals(ByVal flow As IDEP.Types.ReturnFlow) As Boolean
            Get
                For Each info As ThresholdCategory In _thresholdCategories.Values
                    If info.ReturnFlowIsPossible(flow) Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property UseMinMaxRanges() As Boolean
            Get
                Return _useMinMaxRanges
            End Get
        End Property

        Public ReadOnly Property BlockIsoWarn() As Boolean
            Get
                Return _blockIsoWarn
            End Get
        End Property

#End Region

#Region "Methods - Public"

        ''' <summary>
        ''' Starts the goods-code load at most once per instance; later calls return without doing
        ''' anything.
        ''' </summary>
        Public Sub LoadCN8GoodsCodes()
            If _safeMode Then Return
            ' CompareExchange stores an empty cache only if the field is still Nothing and returns
            ' the previous value. A non-Nothing result means an earlier call, possibly on another
            ' thread, has already claimed the load, so this call returns, even if that earlier
            ' load failed.
            If Threading.Interlocked.CompareExchange(_ccCN8GoodsCodes, New Caching.Cache("CN8GoodsCodes"), Nothing) IsNot Nothing Then Return
            Try
                If _threadedLoadCn8 Then
                    ' The worker thread is named after the year, for example "Load_2010", and the
                    ' caller returns without waiting for it.
                    Dim workThread As Threading.Thread = New Threading.Thread(AddressOf DoLoadCN8GoodsCodes)
                    workThread.Name = "Load_" + _year.ToString(Globalization.CultureInfo.InvariantCulture)
                    workThread.Start()
                Else
                    DoLoadCN8GoodsCodes()
                End If

            Catch e As Exception
                ' Covers failures while starting the thread. Critical exceptions are rethrown; any
                ' other exception switches on safe mode.
                EH.Handler.Report(e)
                If EH.Handler.IsCritical(e) Then Throw
                _safeMode = True
            End Try
        End Sub

        ''' <summary>
        ''' Parses the goods-code and chapter-98 tables, adds the extra codes the settings allow,
        ''' then attaches next-year transpositions. Ready only turns True at the end.
        ''' </summary>
        Private Sub DoLoadCN8GoodsCodes()
            If _safeMode Then Return

            Dim fileName As String = Nothing
            Try
                fileName = Deployment.Deploy("MS", _year)
                ' When running on the worker thread, it pauses half a second before parsing.
                If _threadedLoadCn8 Then Threading.Thread.Sleep(500)
                Dim xmlProc As New XmlProcessor(2)

                If _ccCN8GoodsCodes Is Nothing Then _ccCN8GoodsCodes = New Caching.Cache("CN8GoodsCodes")
                ' Each AddTable call names a table and the columns handed to its Store method for
                ' every row, so a column missing from these lists never reaches the handler.
                xmlProc.AddTable("CG", AddressOf StoreCN8GoodsCodes, "C", "Q", "R", "U", "V", "W", "X", "Y", "Z", "I", "N")
                _ccChapter98Codes = New Caching.Cache("Chapter98Codes")
                xmlProc.AddTable("CN", AddressOf StoreChapter98Codes, "S", "E")
                ' A file that cannot be processed raises a warning, switches on safe mode and
                ' skips the extra codes and transpositions; the Finally block still sets _ready.
                If Not xmlProc.Read(fileName) Then
                    Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", fileName)
                    EH.Handler.Log(Nothing, "Failed to process", fileName)
                    _safeMode = True
                    Return
                End If
                ' The extra codes are added only when allowed and not already in the file. They
                ' get description "ZZZ" and zero numeric values. For example, with year 2005 only
                ' the first two can be added, and with 2006 all four can be when both flags are
                ' True.
                If _code9950Allowed And Not _ccCN8GoodsCodes.Contains("99500000") Then
                    _ccCN8GoodsCodes.Add("99500000", "ZZZ", New CacheObjects.Cn8CodeCacheObject("ZZZ", False, 0, 0, 0, 0, 0, 0, False, False))
                End If
                If _code9960Allowed And Not _ccCN8GoodsCodes.Contains("99600000") Then
                    _ccCN8GoodsCodes.Add("99600000", "ZZZ", New CacheObjects.Cn8CodeCacheObject("ZZZ", False, 0, 0, 0, 0, 0, 0, False, False))
                End If
                If _code9960Allowed And Not _ccCN8GoodsCodes.Contains("99700000") And _year > 2005 Then
                    _ccCN8GoodsCodes.Add("99700000", "ZZZ", New CacheObjects.Cn8CodeCacheObject("ZZZ", False, 0, 0, 0, 0, 0, 0, False, False))
                End If
                If _code9960Allowed And Not _ccCN8GoodsCodes.Contains("99450000") And _year > 2005 Then
                    _ccCN8GoodsCodes.Add("99450000", "ZZZ", New CacheObjects.Cn8CodeCacheObject("ZZZ", False, 0, 0, 0, 0, 0, 0, False, False))
                End If

                ' The reuse list is recreated before the transposition table is read, because
                ' StoreTransposition adds to it.
                _reusedCodes = New ArrayList
                ' Transpositions come from the file deployed for the following year; if that file
                ' does not exist, this step is skipped without any message.
                fileName = Deployment.Deploy("Trans", _year + 1)
                If IO.File.Exists(fileName) Then
                    xmlProc = New XmlProcessor(1)
                    xmlProc.AddTable("Transposition", AddressOf StoreTransposition, "OldCode", "NewCode")
                    ' Unlike the main file, a transposition file that fails to process only
                    ' produces a warning; safe mode is not set.
                    If Not xmlProc.Read(fileName) Then
                        Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", fileName)
                        EH.Handler.Log(Nothing, "Failed to process", fileName)
                    End If
                End If
            Catch e As Exception
                EH.Handler.Report(e, fileName)
                If EH.Handler.IsCritical(e) Then Throw
                _safeMode = True
            Finally
                ' Runs on success, failure and early return alike, so Ready never stays False once
                ' this method has been entered.
                _ready = True
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the settings file was read, its stored year and member state matched,
        ''' and the fixed lengths were added. The return value of the final LoadRefly call is not
        ''' passed on.
        ''' </summary>
        Public Function Load() As Boolean
            Dim fileName As String = Nothing
            Try
                fileName = Deployment.Deploy("MS", _year)
                Dim xmlProc As New XmlProcessor(5)

                ' Created before Read because StoreMsSetting adds every MS row to it while the
                ' file is parsed.
                myTempSettings = New TypedCache

                xmlProc.AddTable("MS", AddressOf StoreMsSetting, "N", "V")
                ' The threshold table and the field-length and deadline caches are created before
                ' their tables are registered, because the Store handlers add to them during Read.
                _thresholdCategories = New Hashtable
                xmlProc.AddTable("FR", AddressOf StoreRequirementsAndThresholds, "C", "F", "R")
                xmlProc.AddTable("TV", AddressOf StoreRequirementsAndThresholds, "C", "A", "D", "U")
                _ccFieldLengths = New Caching.Cache("FieldLengths")
                xmlProc.AddTable("FL", AddressOf StoreFieldLengths, "F", "M", "L")
                _ccDeadLines = New Caching.Cache("Deadlines")
                xmlProc.AddTable("DL", AddressOf StorDeadLineDates, "M", "D")
                ' On a failed read, the settings and integrity checks are skipped, safe mode is
                ' set and False is returned.
                If Not xmlProc.Read(fileName) Then
                    Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", fileName)
                    EH.Handler.Log(Nothing, "Failed to process", fileName)
                    _safeMode = True
                    Return False
                End If

                ' These fields can only be taken after Read has run, because myTempSettings is
                ' empty until then.
                With myTempSettings

                    _code9950Allowed = .GetBoolean("99500000Allowed")
                    _code9960Allowed = .GetBoolean("99600000Allowed")
                    _allowZeroInvVal = .GetBoolean("AllowZeroInvVal")
                    _allowZeroInvValImport = .GetBoolean("AllowZeroInvValImport")
                    _allowZeroNetMass = .GetBoolean("AllowZeroNetMass")
                    _allowZeroNetMassImport = .GetBoolean("AllowZeroNetMassImport")
                    _allowZeroStatVal = .GetBoolean("AllowZeroStatVal")
                    _allowZeroStatValImport = .GetBoolean("AllowZeroStatValImport")
                    _copyNumericData = .GetBoolean("CopyNumericData")
                    _copyGoodsDescription = .GetBoolean("CopyGoodsDescription")
                    _invStatPercentage = .GetDecimal("InvStatPercentage")
                    _invStatOffSet = .GetDecimal("InvStatOffSet")
                    _invStatMinimum = .GetDecimal("InvStatMinimum")
                    _netMassCheckLimit = .GetDecimal("NetMassCheckLimit")
                    _subtractTransaction21 = .GetBoolean("SubtractTransaction21")
                    _unitsCheckLimit = .GetDecimal("UnitsCheckLimit")
                    _useAggregation = .GetBoolean("UseAggregation")
                    _useChangeReturnAggregation = .GetBoolean("UseChangeReturnAggregation")
                    _userReferenceCurrency = .GetBoolean("UserReferenceCurrency")
                    _valueCheckLimit = .GetDecimal("ValueCheckLimit")

                    ' These two reads pass an explicit default (True for ranges, False for the ISO
                    ' warning) for settings that the file may not contain.
                    _useMinMaxRanges = .GetBoolean("NetUseRanges", True)
                    _blockIsoWarn = .GetBoolean("BlockIsoWarn", False)

                    ' The year and member state stored in the file are compared with this context
                    ' and with OverallContext.MemberState.
                    Dim storedYear As Integer = .GetInteger("Year")
                    Dim storedMemberstate As String = .GetString("MemberState")

                    ' A file lacking either value only raises an integrity warning, and loading
                    ' carries on.
                    If storedYear = 0 OrElse storedMemberstate Is Nothing Then
                        Localisation.Message.ShowWarning("ErrorAction", "[INTEGRITY]", fileName)
                    ElseIf storedYear <> _year OrElse storedMemberstate <> OverallContext.MemberState.ToString Then
                        Localisation.Message.ShowError("ErrorAction", "[TAMPER]", _
                            storedYear & " .. " & _year, _
                            storedMemberstate & " .. " & OverallContext.MemberState.ToString, _
                            fileName)
                        _safeMode = True
                        Return False
                    End If
                End With

                ' Fixed field lengths that are not taken from the file, in the same
                ' "length.decimals" form read by FieldLength and DecimalDigits.
                _ccFieldLengths.Add("CurrencyCodeForeign", "3", "0")
                _ccFieldLengths.Add("CurrencyCode", "3", "0")
                _ccFieldLengths.Add("PsiGoodsCode", "25", "0")
                _ccFieldLengths.Add("LineNumber", "5", "0")
                ' The declarant length follows the VAT format in use, for example an 11-character
                ' format gives "11".
                _ccFieldLengths.Add("Declarant", OverallContext.PsiVatFormat.Length.ToString(Globalization.CultureInfo.InvariantCulture), "0")
                _ccFieldLengths.Add("ReturnPeriod", "6", "0")
                _ccFieldLengths.Add("ReturnFlow", "1", "0")
                _ccFieldLengths.Add("Description", "50", "0")
                _ccFieldLengths.Add("ExchangeRate", "6.6", "0")
                _ccFieldLengths.Add("EuroRate", "6.6", "0")

                _ccFieldLengths.Add("PartnerName", "35", "0")
                _ccFieldLengths.Add("Organisation", "35")
                _ccFieldLengths.Add("StreetAddress", "35")
                _ccFieldLengths.Add("PostCode", "35")
                _ccFieldLengths.Add("PostalDistrict", "35")
                _ccFieldLengths.Add("ContactPerson", "35")
                _ccFieldLengths.Add("ContactPhone", "35")
                _ccFieldLengths.Add("ContactFax", "35")
                _ccFieldLengths.Add("ContactEmail", "70")

                _ccFieldLengths.Add("Recipient", "255")
                _ccFieldLengths.Add("RecipientReference", "35")
                _ccFieldLengths.Add("AgreementId", "35")
                _ccFieldLengths.Add("AuthenticationCode", "35")

                _ccFieldLengths.Add("ModelName", "20")
                _ccFieldLengths.Add("FreeVariable", "6.6")

                _ccFieldLengths.Add("Factor", "6.8")
                _ccFieldLengths.Add("FactorName", "20")
                ' If the file gives no Port length, the longest of the Seaport, Airport and
                ' InlandPort lengths is used. Missing entries count as 0, so with none of them
                ' present Port gets "0".
                If _ccFieldLengths.Item("Port") Is Nothing Then
                    Dim portLength As Integer = FieldLength("Seaport")
                    portLength = Math.Max(portLength, FieldLength("Airport"))
                    portLength = Math.Max(portLength, FieldLength("InlandPort"))
                    _ccFieldLengths.Add("Port", portLength.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
                _ccFieldLengths.Add("FormulaName", "20")
                _ccFieldLengths.Add("MultVariable", "20")
                _ccFieldLengths.Add("MultInvoice", "6.6")
                _ccFieldLengths.Add("MultNetMass", "6.6")
                _ccFieldLengths.Add("MultUnits", "6.6")
                _ccFieldLengths.Add("MultConstant", "6.6")
                _ccFieldLengths.Add("MinMax", "14.4")
                _ccFieldLengths.Add("TelecomInputPath", "70")
                _ccFieldLengths.Add("TelecomOutputPath", "70")
                _ccFieldLengths.Add("ReverseRoutingAddress", "14")
                _ccFieldLengths.Add("Workstation", "2")
                _ccFieldLengths.Add("IncrementalNumber", "3")
                _ccFieldLengths.Add("LastInterchangeNumber", "3")
                _ccFieldLengths.Add("Price1", "12.2")
                _ccFieldLengths.Add("Price2", "12.2")
                _ccFieldLengths.Add("IsValid", "1")
                _ccFieldLengths.Add("PathName", "126")

                ' Only reached on success; the settings have all been copied into fields by now.
                myTempSettings.Dispose()
                myTempSettings = Nothing
                ' LoadRefly runs last. Its failure sets safe mode, but Load still returns True.
                LoadRefly()
                Return True
            Catch e As Exception
                EH.Handler.Report(e, fileName)
                If EH.Handler.IsCritical(e) Then Throw
                _safeMode = True
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Can be called again after Load. Existing caches are cleared rather than replaced, so
        ''' references already handed out through the Cc properties keep pointing at the refreshed
        ''' contents. It returns False and sets safe mode if the file cannot be processed.
        ''' </summary>
        Public Function LoadRefly() As Boolean
            Dim xmlProc As XmlProcessor = Nothing
            Dim fileName As String = Nothing
            Try
                fileName = Deployment.Deploy("Refly", _year)
                xmlProc = New XmlProcessor(14)
                If _ccReturnCategory Is Nothing Then
                    _ccReturnCategory = New Caching.Cache("ReturnCategory")
                Else
                    _ccReturnCategory.Clear()
                End If
                ' Each cache is readied before its table is registered, because the handlers add
                ' rows during the single Read call below.
                xmlProc.AddTable("C", AddressOf StoreReturnCategory, "I", "C", "D")
                If _ccReturnType Is Nothing Then
                    _ccReturnType = New Caching.Cache("ReturnType")
                Else
                    _ccReturnType.Clear()
                End If
                xmlProc.AddTable("RT", AddressOf StoreReturnType, "I", "C", "D")
                If _ccReturnFlow Is Nothing Then
                    _ccReturnFlow = New Caching.Cache("ReturnFlow")
                Else
                    _ccReturnFlow.Clear()
                End If
                xmlProc.AddTable("RF", AddressOf StoreReturnFlow, "I", "C", "D")

                If _ccAdditionalGoodsCodes Is Nothing Then
                    _ccAdditionalGoodsCodes = New Caching.Cache("AdditionalGoodsCodes")
                Else
                    _ccAdditionalGoodsCodes.Clear()
                End If
                xmlProc.AddTable("AG", AddressOf StoreAdditionalGoodsCodes, "C", "A", "G")

                If _ccCountryCodes Is Nothing Then
                    _ccCountryCodes = New Caching.Cache("CountryCodes")
                Else
                    _ccCountryCodes.Clear()
                End If
                If _notOftenUsedCountries Is Nothing Then
                    _notOftenUsedCountries = New Specialized.StringCollection
                Else
                    _notOftenUsedCountries.Clear()
                End If
                If _ccBopCountryCodes Is Nothing Then
                    _ccBopCountryCodes = New Caching.Cache("BopCountryCodes")
                Else
                    _ccBopCountryCodes.Clear()
                End If
                ' The CY and BC tables share this setup block: country codes, the not-often-used
                ' list and the BOP codes are all reset together.
                xmlProc.AddTable("CY", AddressOf StoreCountryCodes, "C", "D")
                xmlProc.AddTable("BC", AddressOf StoreBopCountries, "C", "D")
                If _ccModesOfTransport Is Nothing Then
                    _ccModesOfTransport = New Caching.Cache("ModesOfTransport")
                Else
                    _ccModesOfTransport.Clear()
                End If
                xmlProc.AddTable("MT", AddressOf StoreModesOfTransport, "T", "D")
                If _ccNationalPorts Is Nothing Then
                    _ccNationalPorts = New Caching.Cache("NationalPorts")
                Else
                    _ccNationalPorts.Clear()
                End If
                xmlProc.AddTable("NP", AddressOf StoreNationalPorts, "P", "T", "D")
                If _ccNationalRegions Is Nothing Then
                    _ccNationalRegions = New Caching.Cache("NationalRegions")
                Else
                    _ccNationalRegions.Clear()
                End If
                xmlProc.AddTable("NR", AddressOf StoreNationalRegions, "R", "D")
                If _ccServiceCodes Is Nothing Then
                    _ccServiceCodes = New Caching.Cache("ServiceCodes")
                Else
                    _ccServiceCodes.Clear()
                End If
                xmlProc.AddTable("SC", AddressOf StoreServiceCodes, "S", "RF", "D")
                If _ccPartnerCountries Is Nothing Then
                    _ccPartnerCountries = New Caching.Cache("PartnerCountries")
                Else
                    _ccPartnerCountries.Clear()
                End If
                xmlProc.AddTable("PC", AddressOf StorePartnerCountries, "C", "D")
                If _ccRelatedLocations Is Nothing Then
                    _ccRelatedLocations = New Caching.Cache("RelatedLocations")
                Else
                    _ccRelatedLocations.Clear()
                End If
                xmlProc.AddTable("RL", AddressOf StoreRelatedLocations, "L", "D")
                If _ccAStatisticalProcedures Is Nothing Then
                    _ccAStatisticalProcedures = New Caching.Cache("StatisticalProceduresArrival")
                Else
                    _ccAStatisticalProcedures.Clear()
                End If
                If _ccDStatisticalProcedures Is Nothing Then
                    _ccDStatisticalProcedures = New Caching.Cache("StatisticalProceduresDispatch")
                Else
                    _ccDStatisticalProcedures.Clear()
                End If
                xmlProc.AddTable("SP", AddressOf StoreStatisticalProcedures, "P", "RF", "D")
                If _ccTermsOfDelivery Is Nothing Then
                    _ccTermsOfDelivery = New Caching.Cache("TermsOfDelivery")
                Else
                    _ccTermsOfDelivery.Clear()
                End If
                xmlProc.AddTable("TD", AddressOf StoreTermsOfDelivery, "T", "D")
                If _ccTransactionCodeA Is Nothing Then
                    _ccTransactionCodeA = New Caching.Cache("TransactionA")
                Else
                    _ccTransactionCodeA.Clear()
                End If

                ' The arrival-only transaction cache exists only for DK. For other member states
                ' it stays Nothing, which StoreTransactionCodeA checks before adding.
                If OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    If _ccTransactionCodeAArrival Is Nothing Then
                        _ccTransactionCodeAArrival = New Caching.Cache("TransactionAArrival")
                    Else
                        _ccTransactionCodeAArrival.Clear()
                    End If
                End If

                xmlProc.AddTable("TA", AddressOf StoreTransactionCodeA, "T", "D")
                If _ccTransactionCodeAB Is Nothing Then
                    _ccTransactionCodeAB = New Caching.Cache("TransactionAB")
                Else
                    _ccTransactionCodeAB.Clear()
                End If
                xmlProc.AddTable("AB", AddressOf StoreTransactionCodeAB, "T", "B", "D")

                ' A failed read leaves the caches partly filled or empty, sets safe mode and skips
                ' marking and sorting.
                If Not xmlProc.Read(fileName) Then
                    Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", fileName)
                    EH.Handler.Log(Nothing, "Failed to process", fileName)
                    _safeMode = True
                    Return False
                End If
                ' This needs both transaction caches to be complete, so it runs only after Read
                ' has returned successfully.
                MarkTransActionAOnly()
                ' The three return caches are sorted by their Extra value. For categories and
                ' types that is the C column; for flows it is the translated first letter chosen
                ' in StoreReturnFlow.
                _ccReturnCategory.SortingColumn = Caching.CacheColumn.Extra
                _ccReturnType.SortingColumn = Caching.CacheColumn.Extra
                _ccReturnFlow.SortingColumn = Caching.CacheColumn.Extra

                Return True
            Catch e As Exception
                EH.Handler.Report(e, fileName)
                If EH.Handler.IsCritical(e) Then Throw
                _safeMode = True
                Return False
            Finally
                ' The processor is disposed on every exit, including the early return and a
                ' rethrown exception.
                If xmlProc IsNot Nothing Then xmlProc.Dispose()
            End Try
        End Function

#End Region

#Region "Methods - Load - Private"

        ''' <summary>
        ''' Stores the raw text of each setting; Load converts it later with the typed getters.
        ''' </summary>
        Private Sub StoreMsSetting(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            myTempSettings.Add(stringDictionary.Item("N"), stringDictionary.Item("V"))
        End Sub

        Private Sub StoreFieldLengths(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' The cache key and the item key are both the F column. Description takes the length
            ' text L, and Extra takes the maximum value M.
            _ccFieldLengths.Add(stringDictionary.Item("F"), New Caching.CacheItem(stringDictionary.Item("F"), stringDictionary.Item("L"), stringDictionary.Item("M")))
        End Sub

        Private Sub StoreCN8GoodsCodes(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            Dim item As CacheObjects.Cn8CodeCacheObject = New CacheObjects.Cn8CodeCacheObject( _
                stringDictionary.Item("Q"), _
                String.Compare(stringDictionary.Item("R"), Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0, _
                Convert.ToDecimal(stringDictionary.Item("U"), Globalization.CultureInfo.InvariantCulture), _
                Convert.ToDecimal(stringDictionary.Item("V"), Globalization.CultureInfo.InvariantCulture), _
                Convert.ToDecimal(stringDictionary.Item("W"), Globalization.CultureInfo.InvariantCulture), _
                Convert.ToDecimal(stringDictionary.Item("X"), Globalization.CultureInfo.InvariantCulture), _
                Convert.ToDecimal(stringDictionary.Item("Y"), Globalization.CultureInfo.InvariantCulture), _
                Convert.ToDecimal(stringDictionary.Item("Z"), Globalization.CultureInfo.InvariantCulture), _
                String.Compare(stringDictionary.Item("I"), Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0, _
                String.Compare(stringDictionary.Item("N"), Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0)
            ' Keyed by the code in column C, with column Q as the description.
            _ccCN8GoodsCodes.Add(stringDictionary.Item("C"), stringDictionary.Item("Q"), item)
        End Sub

        Private Sub StoreTransposition(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Spaces are removed from both codes before the lookup, so "1234 56 78" and "12345678"
            ' match the same cache key.
            Dim oldCode As String = stringDictionary.Item("OldCode").Replace(" ", String.Empty)
            Dim newCode As String = stringDictionary.Item("NewCode").Replace(" ", String.Empty)
            Dim cacheItem As Caching.CacheItem = _ccCN8GoodsCodes.Item(oldCode)
            ' A new code is appended to the old code's Transposition list, which is created on
            ' first use, so one old code can map to several new ones. Old codes not in the cache
            ' are ignored here but still checked for reuse.
            If cacheItem IsNot Nothing Then
                With DirectCast(cacheItem.Obj, CacheObjects.Cn8CodeCacheObject)
                    If .Transposition Is Nothing Then .Transposition = New ArrayList
                    .Transposition.Add(newCode)
                End With
            End If
            If oldCode = newCode Then _reusedCodes.Add(oldCode)
        End Sub

        ''' <summary>
        ''' Returns False before the transposition step has run, as well as for codes that are not
        ''' reused.
        ''' </summary>
        Public Function CodeIsReused(ByVal cn8Code As String) As Boolean
            If _reusedCodes Is Nothing Then Return False
            Return _reusedCodes.Contains(cn8Code)
        End Function

        Private Sub StoreChapter98Codes(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Keyed by column S, with column E as the description.
            _ccChapter98Codes.Add(stringDictionary.Item("S"), New Caching.CacheItem(stringDictionary.Item("S"), stringDictionary.Item("E")))
        End Sub

        Private Sub StorDeadLineDates(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            Dim dateText As String = stringDictionary.Item("D")
            ' The date is parsed with XmlConvert in Unspecified mode, so no time-zone conversion
            ' is applied; text that is not an XML date makes the parse throw.
            _ccDeadLines.Add(stringDictionary.Item("M"), New Caching.CacheItem(stringDictionary.Item("M"), dateText, XmlConvert.ToDateTime(dateText, XmlDateTimeSerializationMode.Unspecified)))
        End Sub

        ''' <summary>
        ''' FR and TV rows share this handler. The first row for a return category, from either
        ''' table, creates its ThresholdCategory, and later rows for the same category update that
        ''' same object.
        ''' </summary>
        Private Sub StoreRequirementsAndThresholds(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            Dim key As IDEP.Types.ReturnCategory = IDEP.Types.TypeConverter.ToReturnCategory(stringDictionary.Item("C"))
            Dim thresholdCategory As ThresholdCategory

            Dim currentObject As Object = _thresholdCategories.Item(key)
            If currentObject Is Nothing Then
                thresholdCategory = New ThresholdCategory
                _thresholdCategories.Add(key, thresholdCategory)
            Else
                thresholdCategory = DirectCast(currentObject, ThresholdCategory)
            End If

            ' FR rows add one field requirement; every other table, here TV, initialises the
            ' category with the A, D and U columns.
            If tableName = "FR" Then
                thresholdCategory.AddRequirement(stringDictionary.Item("F"), stringDictionary.Item("R"))
            Else
                thresholdCategory.Initialise(stringDictionary.Item("A"), stringDictionary.Item("D"), stringDictionary.Item("U"))
            End If
        End Sub

        Private Sub StoreReturnCategory(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Without ETS, categories "E" and "C" are skipped, and "F" is kept only for member
            ' state FR. With ETS every row is kept.
            If Not OverallContext.EtsEnabled Then
                Select Case stringDictionary.Item("I")
                    Case "F"
                        If OverallContext.MemberState <> Culture.EU.MemberState.FR Then Return
                    Case "E", "C"
                        Return
                End Select
            End If
            _ccReturnCategory.Add(stringDictionary.Item("I"), New Caching.CacheItem(stringDictionary.Item("I"), stringDictionary.Item("D"), stringDictionary.Item("C")))
        End Sub

        Private Sub StoreReturnType(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Without ETS, return types "E" and "V" are left out, which also affects
            ' AllowCorrectionReturns.
            If Not OverallContext.EtsEnabled Then
                Select Case stringDictionary.Item("I")
                    Case "E", "V"
                        Return
                End Select
            End If
            _ccReturnType.Add(stringDictionary.Item("I"), New Caching.CacheItem(stringDictionary.Item("I"), stringDictionary.Item("D"), stringDictionary.Item("C")))
        End Sub

        Private Sub StoreReturnFlow(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            Dim extra As String = stringDictionary.Item("C")
            ' If a caption exists for the C column, the flow's Extra becomes that caption's first
            ' character, for example a caption "Arrival" gives "A". Otherwise the raw C text is
            ' kept.
            Dim translated As String = Localisation.ResourceManager.GetCaption(extra, "ReturnFlow")
            If Not Localisation.ResourceManager.NoTranslation(translated) Then extra = translated.Substring(0, 1)
            _ccReturnFlow.Add(stringDictionary.Item("I"), New Caching.CacheItem(stringDictionary.Item("I"), stringDictionary.Item("D"), extra))

        End Sub

        Private Sub StoreAdditionalGoodsCodes(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' The key joins code and additional code, for example C "12345678" and A "01" give
            ' "1234567801", while the item itself keeps C as its key, A as its description and G
            ' as its extra.
            _ccAdditionalGoodsCodes.Add(stringDictionary.Item("C") + stringDictionary.Item("A"), New Caching.CacheItem(stringDictionary.Item("C"), stringDictionary.Item("A"), stringDictionary.Item("G")))
        End Sub

        Private Sub StoreCountryCodes(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            Dim countryCode As String = stringDictionary.Item("C")
            ' A trailing "~" marks a rarely used country: "AB~" is stored under "AB" and added to
            ' NotOftenUsedCountries. The Extra still takes the first two characters of the
            ' unstripped column.
            If countryCode IsNot Nothing AndAlso countryCode.EndsWith("~", StringComparison.OrdinalIgnoreCase) Then
                countryCode = countryCode.Substring(0, countryCode.Length - 1)
                Me.NotOftenUsedCountries.Add(countryCode)
            End If
            _ccCountryCodes.Add(countryCode, New Caching.CacheItem(countryCode, stringDictionary.Item("D"), stringDictionary.Item("C").Substring(0, 2)))
        End Sub

        Private Sub StoreBopCountries(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Keyed by column C, with the first two characters of that code as Extra.
            _ccBopCountryCodes.Add(stringDictionary.Item("C"), New Caching.CacheItem(stringDictionary.Item("C"), stringDictionary.Item("D"), stringDictionary.Item("C").Substring(0, 2)))
        End Sub

        Private Sub StoreModesOfTransport(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccModesOfTransport.Add(stringDictionary.Item("T"), New Caching.CacheItem(stringDictionary.Item("T"), stringDictionary.Item("D")))
        End Sub

        Private Sub StoreNationalPorts(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' The key puts the port type before the port code, so the same port code under two
            ' types gives two entries. The item keeps the bare port code and the type as Extra.
            _ccNationalPorts.Add(stringDictionary.Item("T") + stringDictionary.Item("P"), New Caching.CacheItem(stringDictionary.Item("P"), stringDictionary.Item("D"), stringDictionary.Item("T")))
        End Sub

        Private Sub StoreNationalRegions(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccNationalRegions.Add(stringDictionary.Item("R"), New Caching.CacheItem(stringDictionary.Item("R"), stringDictionary.Item("D")))
        End Sub

        Private Sub StorePartnerCountries(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccPartnerCountries.Add(stringDictionary.Item("C"), New Caching.CacheItem(stringDictionary.Item("C"), stringDictionary.Item("D")))
        End Sub

        Private Sub StoreRelatedLocations(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccRelatedLocations.Add(stringDictionary.Item("L"), New Caching.CacheItem(stringDictionary.Item("L"), stringDictionary.Item("D")))
        End Sub

        Private Sub StoreStatisticalProcedures(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Only "A" in the RF column goes to the arrival cache; any other value, including a
            ' missing one, goes to the dispatch cache.
            If stringDictionary.Item("RF") = "A" Then
                _ccAStatisticalProcedures.Add(stringDictionary.Item("P"), New Caching.CacheItem(stringDictionary.Item("P"), stringDictionary.Item("D")))
            Else
                _ccDStatisticalProcedures.Add(stringDictionary.Item("P"), New Caching.CacheItem(stringDictionary.Item("P"), stringDictionary.Item("D")))
            End If
        End Sub

        Private Sub StoreServiceCodes(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' The RF column is kept as Extra, so the flow of each service code stays with it.
            _ccServiceCodes.Add(stringDictionary.Item("S"), New Caching.CacheItem(stringDictionary.Item("S"), stringDictionary.Item("D"), stringDictionary.Item("RF")))
        End Sub

        Private Sub StoreTermsOfDelivery(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccTermsOfDelivery.Add(stringDictionary.Item("T"), New Caching.CacheItem(stringDictionary.Item("T"), stringDictionary.Item("D")))
        End Sub

        Private Sub StoreTransactionCodeA(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            _ccTransactionCodeA.Add(stringDictionary.Item("T"), New Caching.CacheItem(stringDictionary.Item("T"), stringDictionary.Item("D")))
            ' For DK, every transaction code except "16" is copied into the arrival cache as well.
            If _ccTransactionCodeAArrival IsNot Nothing AndAlso stringDictionary.Item("T") <> "16" Then
                _ccTransactionCodeAArrival.Add(stringDictionary.Item("T"), New Caching.CacheItem(stringDictionary.Item("T"), stringDictionary.Item("D")))
            End If
        End Sub

        Private Sub StoreTransactionCodeAB(ByVal tableName As String, ByVal stringDictionary As Specialized.StringDictionary)
            ' Unlike the other caches, the item's description is the B column and its Extra is the
            ' D text.
            Dim key As String = stringDictionary.Item("T") & stringDictionary.Item("B")
            _ccTransactionCodeAB.Add(key, New Caching.CacheItem(key, stringDictionary.Item("B"), stringDictionary.Item("D")))
        End Sub

        ''' <summary>
        ''' Sets the object of each A code to True when at least one AB entry's key starts with that
        ''' code. For example, AB key "12" marks A code "1". A codes with no AB entry keep their
        ''' object untouched.
        ''' </summary>
        Private Sub MarkTransActionAOnly()
            Dim tacKey As String
            Dim tac As Caching.CacheItem
            For Each tabTrans As Caching.CacheItem In _ccTransactionCodeAB
                tacKey = Strings.Utility.Left(tabTrans.Key, 1)
                tac = _ccTransactionCodeA.Item(tacKey)
                If tac IsNot Nothing Then
                    tac.Obj = True
                End If
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Asks each threshold category for the field's requirement and stops at the first one
        ''' marked applicable. It returns False when there are no categories, and it needs Load to
        ''' have created the table.
        ''' </summary>
        Public Function ApplicableInThresholds(ByVal fieldName As String) As Boolean
            For Each info As ThresholdCategory In _thresholdCategories.Values
                If info.FieldRequirement(fieldName).Applicable Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Passes the same table to every threshold category in turn, so each category's own
        ''' FindApplicableFields works on the shared table.
        ''' </summary>
        Public Sub FindApplicableFields(ByVal allFields As Hashtable)
            For Each info As ThresholdCategory In _thresholdCategories.Values
                info.FindApplicableFields(allFields)
            Next
        End Sub
    End Class
End Namespace
