' Represents one declaration line, or a reusable line model, as a set of validation fields; each
' field has a nested validator whose Evaluate sets its visibility, mandatory state, validity and
' derived value. The constructors call SetupFields, which creates only the fields that the
' header's flow, return category, threshold category and member state call for, and then
' AssignInfluenceLists, which records which fields are re-evaluated when another changes.
' Validators share record state such as CurrencyValue, NetMassFactor, StatisticalFormula,
' Cn8CodeProperties and the pick-list caches they filter. OnLoadDataRow and OnSaveDataRow copy
' fields to and from DataRow columns, with different layouts for lines and models. CheckRanges
' compares value, net mass and unit ratios with the goods code's ranges and adds messages to a
' caller's list.
Imports System
Imports System.Data
Imports IDEP.Types
Imports IDEP.CacheObjects
Imports IDEP.Schemas
Imports IDEP.Context

Imports Localisation.ResourceManager
Imports IDEP.Prompting


Namespace IDEP.FieldSets
	Public Class LineRecord
        Inherits DetailsRecord


#Region "Load lookup data and fill lists"

        ''' <summary>
        ''' Shared by all instances and built once, when the class is first used; only
        ''' ConvertNumericToIso reads it, and only during import for country fields longer than two
        ''' characters.
        ''' </summary>
        Private Shared ReadOnly _numericToIso As Specialized.StringDictionary = FillNumericToIsoTable()

        ' Fills dictionary of numeric to ISO country codes
        Private Shared Function FillNumericToIsoTable() As Specialized.StringDictionary

            ' Keys are three-character zero-padded strings. The StringDictionary indexer returns
            ' Nothing for an absent key, and ConvertNumericToIso relies on that to leave unknown
            ' values alone.
            Return New Specialized.StringDictionary() From {
                {"043", "AD"}, {"647", "AE"}, {"660", "AF"}, {"459", "AG"}, {"446", "AI"}, {"070", "AL"},
                {"077", "AM"}, {"478", "AN"}, {"330", "AO"}, {"528", "AR"}, {"891", "AQ"}, {"038", "AT"},
                {"800", "AU"}, {"474", "AW"}, {"078", "AZ"}, {"093", "BA"}, {"469", "BB"}, {"666", "BD"},
                {"017", "BE"}, {"236", "BF"}, {"068", "BG"}, {"640", "BH"}, {"328", "BI"}, {"284", "BJ"},
                {"413", "BM"}, {"703", "BN"}, {"516", "BO"}, {"508", "BR"}, {"453", "BS"}, {"675", "BT"},
                {"892", "BV"}, {"391", "BW"}, {"073", "BY"}, {"421", "BZ"}, {"404", "CA"}, {"166", "CC"},
                {"322", "CD"}, {"306", "CF"}, {"318", "CG"}, {"039", "CH"}, {"272", "CI"}, {"184", "CK"},
                {"512", "CL"}, {"302", "CM"}, {"720", "CN"}, {"480", "CO"}, {"436", "CR"}, {"448", "CU"},
                {"247", "CV"}, {"162", "CX"}, {"600", "CY"}, {"061", "CZ"}, {"004", "DE"}, {"338", "DJ"},
                {"008", "DK"}, {"460", "DM"}, {"456", "DO"}, {"208", "DZ"}, {"500", "EC"}, {"053", "EE"},
                {"220", "EG"}, {"336", "ER"}, {"011", "ES"}, {"334", "ET"}, {"032", "FI"}, {"815", "FJ"},
                {"529", "FK"}, {"823", "FM"}, {"041", "FO"}, {"001", "FR"}, {"314", "GA"}, {"006", "GB"},
                {"473", "GD"}, {"076", "GE"}, {"276", "GH"}, {"044", "GI"}, {"406", "GL"}, {"252", "GM"},
                {"260", "GN"}, {"310", "GQ"}, {"009", "GR"}, {"239", "GS"}, {"416", "GT"}, {"316", "GU"},
                {"257", "GW"}, {"488", "GY"}, {"740", "HK"}, {"893", "HM"}, {"424", "HN"}, {"092", "HR"},
                {"452", "HT"}, {"064", "HU"}, {"700", "ID"}, {"007", "IE"}, {"624", "IL"}, {"664", "IN"},
                {"357", "IO"}, {"612", "IQ"}, {"616", "IR"}, {"024", "IS"}, {"005", "IT"}, {"464", "JM"},
                {"628", "JO"}, {"732", "JP"}, {"346", "KE"}, {"083", "KG"}, {"696", "KH"}, {"812", "KI"},
                {"375", "KM"}, {"449", "KN"}, {"724", "KP"}, {"728", "KR"}, {"636", "KW"}, {"463", "KY"},
                {"079", "KZ"}, {"684", "LA"}, {"604", "LB"}, {"465", "LC"}, {"037", "LI"}, {"669", "LK"},
                {"268", "LR"}, {"395", "LS"}, {"055", "LT"}, {"018", "LU"}, {"054", "LV"}, {"216", "LY"},
                {"204", "MA"}, {"074", "MD"}, {"370", "MG"}, {"824", "MH"}, {"096", "MK"}, {"232", "ML"},
                {"676", "MM"}, {"716", "MN"}, {"743", "MO"}, {"820", "MP"}, {"228", "MR"}, {"470", "MS"},
                {"046", "MT"}, {"373", "MU"}, {"667", "MV"}, {"386", "MW"}, {"412", "MX"}, {"701", "MY"},
                {"366", "MZ"}, {"389", "NA"}, {"809", "NC"}, {"240", "NE"}, {"574", "NF"}, {"288", "NG"},
                {"432", "NI"}, {"003", "NL"}, {"028", "NO"}, {"672", "NP"}, {"803", "NR"}, {"570", "NU"},
                {"804", "NZ"}, {"649", "OM"}, {"442", "PA"}, {"504", "PE"}, {"822", "PF"}, {"801", "PG"},
                {"708", "PH"}, {"662", "PK"}, {"060", "PL"}, {"408", "PM"}, {"813", "PN"}, {"275", "PS"},
                {"010", "PT"}, {"825", "PW"}, {"520", "PY"}, {"644", "QA"}, {"066", "RO"}, {"075", "RU"},
                {"324", "RW"}, {"632", "SA"}, {"806", "SB"}, {"355", "SC"}, {"224", "SD"}, {"030", "SE"},
                {"706", "SG"}, {"329", "SH"}, {"091", "SI"}, {"063", "SK"}, {"264", "SL"}, {"047", "SM"},
                {"248", "SN"}, {"342", "SO"}, {"492", "SR"}, {"311", "ST"}, {"428", "SV"}, {"608", "SY"},
                {"393", "SZ"}, {"454", "TC"}, {"244", "TD"}, {"894", "TF"}, {"280", "TG"}, {"680", "TH"},
                {"082", "TJ"}, {"772", "TK"}, {"080", "TM"}, {"212", "TN"}, {"817", "TO"}, {"626", "TP"},
                {"052", "TR"}, {"472", "TT"}, {"807", "TV"}, {"736", "TW"}, {"352", "TZ"}, {"072", "UA"},
                {"581", "UM"}, {"400", "US"}, {"524", "UY"}, {"081", "UZ"}, {"045", "VA"}, {"467", "VC"},
                {"484", "VE"}, {"468", "VG"}, {"457", "VI"}, {"690", "VN"}, {"816", "VU"}, {"811", "WF"},
                {"819", "WS"}, {"021", "XC"}, {"023", "XL"}, {"653", "YE"}, {"377", "YT"}, {"094", "YU"},
                {"388", "ZA"}, {"378", "ZM"}, {"382", "ZW"}, {"950", "QQ"}, {"951", "QR"}, {"952", "QS"},
                {"958", "QU"}, {"959", "QV"}, {"960", "QW"}, {"977", "QX"}, {"978", "QY"}, {"979", "QZ"}
              }

        End Function


        ' receives and updates value only if it is recognized
        Private Sub ConvertNumericToIso(ByRef value As String)
            ' The value is passed ByRef so the caller's field value is replaced in place; a
            ' Nothing value is left as it is.
            If value Is Nothing Then Return
            ' Left-padding makes short numeric input match the three-digit keys: "4" becomes "004"
            ' and "43" becomes "043". An alphabetic code such as "FR" pads to "0FR", matches no
            ' key and stays unchanged. Values of three or more characters are looked up as they
            ' are.
            Dim iso As String = _numericToIso(value.PadLeft(3, "0"c))
            ' The value changes only when the table has an entry, so two-letter codes already in
            ' ISO form pass through unchanged.
            If iso IsNot Nothing Then value = iso
        End Sub

        ''' <summary>
        ''' Set only by ValServiceCode from the Extra column of the chosen service code. The value
        ''' validators read it to hide the invoice or statistical fields and to decide whether they
        ''' are mandatory.
        ''' </summary>
        Private _serviceCodeState As eServiceCodeState

        Public ReadOnly Property ServiceCodeState() As eServiceCodeState
            Get
                Return _serviceCodeState
            End Get
        End Property

        ''' <summary>
        ''' ValDescription builds a value from the ChrW(8225) marker followed by an eight-digit
        ''' goods code when descriptions are copied. That exact nine-character form is swapped for
        ''' the CN8 browser description of those eight digits in the given year. Every other value,
        ''' including Nothing, comes back unchanged.
        ''' </summary>
        Private Shared Function LookupGoodsCodeDescription(ByVal value As String, ByVal year As Integer) As String
            If value Is Nothing Then Return Nothing
            If value.Length = 9 AndAlso value(0) = ChrW(8225) Then
                Return CN8.Browser.Description(value.Substring(1, 8), year, True)
            End If
            Return value
        End Function


        ''' <summary>
        ''' Pick list for transaction code A. The arrival-specific list is used when the year
        ''' provides one, otherwise the general list. valTransactionCodeB also looks up A entries in
        ''' it during import.
        ''' </summary>
        Private ccTransactionCodeA As Caching.Cache
        ''' <summary>
        ''' Full list of combined A+B keys. It is the source for filtering the B pick list and,
        ''' during import, for checking that the combination exists.
        ''' </summary>
        Private ccTransactionCodeAB As Caching.Cache
        ''' <summary>
        ''' Owned by this record and rebuilt by valTransactionCodeB each time transaction code A
        ''' changes; it holds only the B entries whose combined key starts with the current A code.
        ''' </summary>
        Private ccTransactionCodeB As Caching.Cache
        ''' <summary>
        ''' Every national port of the year. Each item's Extra holds a transport mode, and during
        ''' import the validity check looks up transport mode concatenated with port.
        ''' </summary>
        Private ccNationalPorts As Caching.Cache
        ''' <summary>
        ''' Owned by this record; ValTransportMode refills it with the national ports whose Extra
        ''' matches the current transport mode, and valPort uses it as the pick list.
        ''' </summary>
        Private ccApplicablePorts As Caching.Cache
        ''' <summary>
        ''' The year's CN8 code list. ValGoodsCode uses it to validate codes and take their
        ''' Cn8CodeCacheObject, and CheckTransposition uses it to load the properties of a
        ''' replacement code.
        ''' </summary>
        Private ccGoodsCode As Caching.Cache
        ''' <summary>
        ''' Keys are a CN8 code followed by an additional code. A key ending in "*" marks a CN8 code
        ''' for which an additional code is required.
        ''' </summary>
        Private ccAdditionalGoodsCodes As Caching.Cache ' Full list of CN8+AdditionalGoodsCode
        ''' <summary>
        ''' Owned by this record and refilled by valAdditionalCode whenever the CN8 code changes, so
        ''' the pick list offers only codes that fit the current goods code.
        ''' </summary>
        Private ccCurrentAddGoodsCodes As Caching.Cache ' List with applicable AdditionalCode for the current CnCode
        ''' <summary>
        ''' Owned by this record and filled by CreateApplicableFactorCache with only those net mass
        ''' factors whose unit qualifier equals the current CN8 code's qualifier.
        ''' </summary>
        Private ccApplicableFactors As Caching.Cache
        ''' <summary>
        ''' Client-defined goods codes. Each entry's Description is a CN8 code and its Obj carries
        ''' additional code, factor name and goods description, which several validators copy into
        ''' their own fields.
        ''' </summary>
        Private ccPsiGoodsCodes As Caching.Cache

#End Region

        ''' <summary>
        ''' Formula list from the PSI context; each entry's Extra holds the formula text that
        ''' valFormulaName copies into StatisticalFormula.
        ''' </summary>
        Private ccStatisticalFormulas As Caching.Cache
        ''' <summary>
        ''' Every net mass factor of the PSI context, unfiltered. Import validation reads it
        ''' directly, while interactive editing goes through ccApplicableFactors.
        ''' </summary>
        Private ccNetMassFactors As Caching.Cache

        ''' <summary>
        ''' Exchange rate for the current currency, set by ValCurrency. Zero hides the foreign value
        ''' fields and stops conversion. The national values are foreign times this rate: 100
        ''' foreign at a rate of 1.1 gives 110, and 110 divided by 1.1 gives 100 back.
        ''' </summary>
        Private CurrencyValue As Decimal

        ''' <summary>
        ''' Formula text of the selected statistical formula, or empty when no formula applies.
        ''' ValStatisticalValue recomputes the statistical value from it.
        ''' </summary>
        Private StatisticalFormula As String
        ''' <summary>
        ''' Net mass per supplementary unit for the selected factor. Zero switches off the automatic
        ''' conversion between net mass and supplementary units in both directions.
        ''' </summary>
        Private NetMassFactor As Double

        ''' <summary>
        ''' Raised from the Cn8CodeProperties setter with the new unit qualifier, or Nothing when
        ''' the properties are cleared.
        ''' </summary>
        Event UnitQualifierChanged(ByVal qualifier As String)

#Region "properties"

        ''' <summary>
        ''' Properties of the current goods code, set by ValGoodsCode and cleared on load and
        ''' dispose. CheckRanges returns False without checking while this is Nothing.
        ''' </summary>
        Private _cn8CodeProperties As Cn8CodeCacheObject
        ''' <summary>
        ''' Cached answers for free variable D (and, in the next field, E) of the statistical
        ''' formula. Nothing means not asked yet. valFormulaName resets both when the formula text
        ''' changes, so the question is asked again.
        ''' </summary>
        Private _freeVarValue As String
        Private _freeVarEValue As String
        ''' <summary>
        ''' Set by CheckTransposition to "ChangedQualifier", "OldCn8CodeReplaced", "ReusedCode" or
        ''' "CodeOfLastYear", or Nothing when there is nothing to report.
        ''' </summary>
        Private _transpositionStatus As String
        Private _transpositionList As ArrayList
        Private _transpositionReplacedCode As String
        ''' <summary>
        ''' Set when the user types net mass (and, in the next field, supplementary units) directly.
        ''' While a flag is set, the other field is not recomputed from it through the factor;
        ''' AllowFactorCalculation clears both.
        ''' </summary>
        Private _manualNetmass As Boolean
        Private _manualQualifier As Boolean
        Private _SupportedTypes As String ' zero based list of possible line types for a given field definition
        ''' <summary>
        ''' Decides whether the goods description is read from and written to its row column. When
        ''' False, the loaders blank it so that ValDescription derives it again from the PSI or CN8
        ''' code.
        ''' </summary>
        Private _cn8DescriptionSaved As Boolean = False

#End Region

#Region "Constructors"

        ' Loading return from xml
        Public Sub New(ByVal hc As HeaderContext, ByVal pc As PsiContext)
            ' The fourth argument is False here, where the next constructor derives it from its
            ' integer argument.
            MyBase.New("DetailedLine", hc, pc, False)

            ' SetupFields must run before AssignInfluenceLists, because the influence lists are
            ' built from the field objects that SetupFields creates.
            SetupFields(hc, pc)
            AssignInfluenceLists()
        End Sub

        ' New return, don't know if unimported details exist
        Public Sub New(ByVal hc As HeaderContext, ByVal pc As PsiContext, ByVal argument As Integer)
            ' Any nonzero argument becomes True for the base class flag; zero gives False, as in
            ' the first constructor.
            MyBase.New("DetailedLine", hc, pc, (argument <> 0))

            SetupFields(hc, pc)
            AssignInfluenceLists()
        End Sub

        Private _IsLineModel As Boolean

        Public Sub New(ByVal hc As HeaderContext, ByVal pc As PsiContext, ByVal model As Boolean)
            MyBase.New("LineModel", hc, pc, False)
            ' Must be set before SetupFields: SetupFields and SetupNumberField test _IsLineModel
            ' to skip numeric fields and the factor field, and to pick the model branches for
            ' origin country.
            _IsLineModel = True
            SetupFields(hc, pc)
            AssignInfluenceLists()
            ' Runs last, after every field exists and is linked.
            RelaxRequirements()
        End Sub

#End Region 'Constructors

#Region "Overrides"

        Public Overrides ReadOnly Property DetailsRecordType As FieldSets.DetailsRecordType
            Get
                ' Always Line for this class, whether the instance is an ordinary line or a line
                ' model.
                Return FieldSets.DetailsRecordType.Line
            End Get
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            ' Drops the goods code properties before the base class disposes the fields.
            _cn8CodeProperties = Nothing
            MyBase.Dispose(disposing)
        End Sub

#End Region 'Overrides

#Region "Exported Fields"

        ''' <summary>
        ''' Each field in this region stays Nothing when SetupFields does not create it for the
        ''' current flow, category, member state or model setting, so callers must test for Nothing
        ''' before use.
        ''' </summary>
        Private _procedure As Validation.EnumField
        Public ReadOnly Property Procedure() As Validation.EnumField
            Get
                Return _procedure
            End Get
        End Property

        Private _partnerVat As Validation.EnumField
        Public ReadOnly Property PartnerVat() As Validation.EnumField
            Get
                Return _partnerVat
            End Get
        End Property

        Private _CallOffStock As Validation.BooleanField
        Public ReadOnly Property CallOffStock() As Validation.BooleanField
            Get
                Return _CallOffStock
            End Get
        End Property

        Private _partnerCountry As Validation.EnumField
        Public ReadOnly Property PartnerCountry() As Validation.EnumField
            Get
                Return _partnerCountry
            End Get
        End Property

        Private _originCountry As Validation.EnumField
        Public ReadOnly Property OriginCountry() As Validation.EnumField
            Get
                Return _originCountry
            End Get
        End Property

        Private _transactionCodeA As Validation.EnumField
        Public ReadOnly Property TransactionCodeA() As Validation.EnumField
            Get
                Return _transactionCodeA
            End Get
        End Property

        Private _transactionCodeB As Validation.EnumField
        Public ReadOnly Property TransactionCodeB() As Validation.EnumField
            Get
                Return _transactionCodeB
            End Get
        End Property

        Private _transportMode As Validation.EnumField
        Public ReadOnly Property TransportMode() As Validation.EnumField
            Get
                Return _transportMode
            End Get
        End Property

        Private _port As Validation.EnumField
        Public ReadOnly Property Port() As Validation.EnumField
            Get
                Return _port
            End Get
        End Property

        Private _region As Validation.EnumField
        Public ReadOnly Property Region() As Validation.EnumField
            Get
                Return _region
            End Get
        End Property

        Private _deliveryTerms As Validation.EnumField
        Public ReadOnly Property DeliveryTerms() As Validation.EnumField
            Get
                Return _deliveryTerms
            End Get
        End Property

        Private _locationId As Validation.EnumField
        Public ReadOnly Property LocationId() As Validation.EnumField
            Get
                Return _locationId
            End Get
        End Property

        Private _locationDescription As Validation.TextField
        Public ReadOnly Property LocationDescription() As Validation.TextField
            Get
                Return _locationDescription
            End Get
        End Property

        Private _deliveryFreeText As Validation.TextField
        Public ReadOnly Property DeliveryFreeText() As Validation.TextField
            Get
                Return _deliveryFreeText
            End Get
        End Property

        Private _psiGoodsCode As Validation.EnumField
        Public ReadOnly Property PsiGoodsCode() As Validation.EnumField
            Get
                Return _psiGoodsCode
            End Get
        End Property

        Private _serviceCode As Validation.EnumField
        Public ReadOnly Property ServiceCode() As Validation.EnumField
            Get
                Return _serviceCode
            End Get
        End Property

        Private _cN8Code As Validation.TextField
        Public ReadOnly Property CN8Code() As Validation.TextField
            Get
                Return _cN8Code
            End Get
        End Property

        Private _additionalCode As Validation.EnumField
        Public ReadOnly Property AdditionalCode() As Validation.EnumField
            Get
                Return _additionalCode
            End Get
        End Property

        Private _goodsDescription As Validation.TextField
        Public ReadOnly Property GoodsDescription() As Validation.TextField
            Get
                Return _goodsDescription
            End Get
        End Property

        Private _formulaName As Validation.EnumField
        Public ReadOnly Property FormulaName() As Validation.EnumField
            Get
                Return _formulaName
            End Get
        End Property

        Private _factorName As Validation.EnumField
        Public ReadOnly Property FactorName() As Validation.EnumField
            Get
                Return _factorName
            End Get
        End Property

        Private _supplementaryUnits As Validation.NumberField
        Public ReadOnly Property SupplementaryUnits() As Validation.NumberField
            Get
                Return _supplementaryUnits
            End Get
        End Property

        Private _netMass As Validation.NumberField
        Public ReadOnly Property NetMass() As Validation.NumberField
            Get
                Return _netMass
            End Get
        End Property

        Private _currency As Validation.EnumField
        Public ReadOnly Property Currency() As Validation.EnumField
            Get
                Return _currency
            End Get
        End Property

        Private _invoiceValueForeign As Validation.NumberField
        Public ReadOnly Property InvoiceValueForeign() As Validation.NumberField
            Get
                Return _invoiceValueForeign
            End Get
        End Property

        Private _invoiceValue As Validation.NumberField
        Public ReadOnly Property InvoiceValue() As Validation.NumberField
            Get
                Return _invoiceValue
            End Get
        End Property

        Private _statisticalValueForeign As Validation.NumberField
        Public ReadOnly Property StatisticalValueForeign() As Validation.NumberField
            Get
                Return _statisticalValueForeign
            End Get
        End Property

        Private _statisticalValue As Validation.NumberField
        Public ReadOnly Property StatisticalValue() As Validation.NumberField
            Get
                Return _statisticalValue
            End Get
        End Property

        Private ReadOnly _serviceValueForeign As Validation.NumberField
        Public ReadOnly Property ServiceValue() As Validation.NumberField
            Get
                Return _serviceValue
            End Get
        End Property
        Private ReadOnly _serviceValue As Validation.NumberField
        Public ReadOnly Property ServiceValueForeign() As Validation.NumberField
            Get
                Return _serviceValueForeign
            End Get
        End Property

        Private _numberOfConsignments As Validation.NumberField
        Public ReadOnly Property NumberOfConsignments() As Validation.NumberField
            Get
                Return _numberOfConsignments
            End Get
        End Property

#End Region

#Region " Properties "


        ''' <summary>
        ''' Reset to Undefined at the end of every LoadLineData call.
        ''' </summary>
        Private _FirstRangeErrorProducedForThisLine As DetailsRecord.CheckType = CheckType.Undefined

        Public ReadOnly Property FirstRangeErrorProducedForThisLine() As DetailsRecord.CheckType
            Get
                Return _FirstRangeErrorProducedForThisLine
            End Get
        End Property

        ''' <summary>
        ''' Set to True at the start of CheckRanges, before any of its early returns.
        ''' </summary>
        Private _LatestRangeCheckOk As Boolean

        Public ReadOnly Property LatestRangeCheckOk() As Boolean
            Get
                Return _LatestRangeCheckOk
            End Get
        End Property


        Private _FailingCn8Code As String

        Public ReadOnly Property FailingCn8Code() As String
            Get
                Return _FailingCn8Code
            End Get
        End Property

        Private _FailingValue As Decimal

        Public ReadOnly Property FailingValue() As Decimal
            Get
                Return _FailingValue
            End Get
        End Property

        Private _FailingNetmass As Decimal

        Public ReadOnly Property FailingNetmass() As Decimal
            Get
                Return _FailingNetmass
            End Get
        End Property

        Private _FailingUnits As Decimal

        Public ReadOnly Property FailingUnits() As Decimal
            Get
                Return _FailingUnits
            End Get
        End Property

        ''' <summary>
        ''' True only for instances built through the model constructor; it selects the model column
        ''' layout and relaxes several mandatory rules in the validators.
        ''' </summary>
        Public ReadOnly Property IsLineModel() As Boolean
            Get
                Return _IsLineModel
            End Get
        End Property

        ''' <summary>
        ''' Read and written by ApplyFormula. An empty string means the question was asked and no
        ''' usable answer was given, which differs from Nothing, meaning not yet asked.
        ''' </summary>
        Public Property FreeVarValue() As String
            Get
                Return _freeVarValue
            End Get
            Set(ByVal Value As String)
                _freeVarValue = Value
            End Set
        End Property

        Public Property FreeVarEValue() As String
            Get
                Return _freeVarEValue
            End Get
            Set(ByVal Value As String)
                _freeVarEValue = Value
            End Set
        End Property

        ''' <summary>
        ''' See _transpositionStatus for the values; ValGoodsCode and CheckTransposition set it on
        ''' every evaluation of the CN8 code.
        ''' </summary>
        Public ReadOnly Property TranspositionStatus() As String
            Get
                Return _transpositionStatus
            End Get
        End Property

        Public Sub ClearTranspositionStatus()
            _transpositionStatus = Nothing
        End Sub

        ''' <summary>
        ''' Only set when the previous year's transposition list, after any addition, has other than
        ''' exactly one entry; it is not cleared when later evaluations find no list.
        ''' </summary>
        Public ReadOnly Property TranspositionList() As ArrayList
            Get
                Return _transpositionList
            End Get
        End Property

        Public Property TranspositionReplacedCode() As String
            Get
                Return _transpositionReplacedCode
            End Get
            Set(value As String)
                _transpositionReplacedCode = value
            End Set
        End Property

#End Region 'Properties

#Region "Loading / saving"

        ' load with HasChanges = false
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean

            ' A missing row fails at once and leaves the record's state untouched.
            If row Is Nothing Then Return False

            Try
                ' These flags are cleared before loading so that a warning, invalid state or goods
                ' code properties from the previous row cannot carry over to this one.
                ForcedInvalid = False
                MyBase.HasWarning = False
                _cn8CodeProperties = Nothing

                Dim ok As Boolean

                ' Lines and models use different column layouts, so each has its own loader.
                If _IsLineModel Then
                    ok = LoadModelData(row)
                Else
                    ok = LoadLineData(row)
                End If

                ' Runs after the row is loaded, so a procedure list with exactly one entry
                ' overrides whatever was stored: with a single entry keyed "1", the field becomes
                ' "1" and is hidden.
                If _procedure IsNot Nothing Then
                    If _procedure.PickList.Count = 1 Then
                        _procedure.Value = _procedure.PickList.GetByIndex(0).Key
                        _procedure.Visible = False
                    End If
                End If

                Return ok
            Catch e As Exception

                ' Errors are reported; critical ones are rethrown, and the rest make the load
                ' return False.
                EH.Handler.Report(e)
                If EH.Handler.IsCritical(e) Then Throw
                Return False
            End Try

        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean

            ' Same pattern as loading: a missing row returns False and the layout is chosen by
            ' _IsLineModel.
            If row Is Nothing Then Return False

            Try
                Dim ok As Boolean

                If _IsLineModel Then
                    ok = SaveModelData(row)
                Else
                    ok = SaveLineData(row)
                End If

                Return ok

            Catch e As Exception

                ' As in OnLoadDataRow, the error is reported, critical errors are rethrown and the
                ' save returns False.
                EH.Handler.Report(e)
                If EH.Handler.IsCritical(e) Then Throw
                Return False
            End Try
        End Function

        Private Function LoadLineData(ByVal row As DataRow) As Boolean

            'Datarows
            Const lrLineNumber As Integer = 1
            Const lrAggregatedLineNumber As Integer = 2
            Const lrDeclarantReference As Integer = 4
            Const lrProcedure As Integer = 5
            Const lrPartnerVat As Integer = 6
            Const lrPartnerCountry As Integer = 7
            Const lrOriginCountry As Integer = 8
            Const lrTransactionCodeA As Integer = 9
            Const lrTransactionCodeB As Integer = 10
            Const lrTransportMode As Integer = 11
            Const lrPort As Integer = 12
            Const lrRegion As Integer = 13
            Const lrDeliveryTerms As Integer = 14
            Const lrDeliveryFreeText As Integer = 15
            Const lrLocationId As Integer = 16
            Const lrLocationDescription As Integer = 17
            Const lrPsiGoodsCode As Integer = 18
            Const lrCN8Code As Integer = 19
            Const lrAdditionalCode As Integer = 20
            Const lrGoodsDescription As Integer = 21
            Const lrSupplementaryUnits As Integer = 23
            Const lrNetMass As Integer = 24
            Const lrFormulaName As Integer = 25
            Const lrCurrency As Integer = 26
            Const lrInvoiceValueForeign As Integer = 27
            Const lrInvoiceValue As Integer = 28
            Const lrStatisticalValueForeign As Integer = 29
            Const lrStatisticalValue As Integer = 30
            Const lrNumberOfConsignments As Integer = 31
            Const lrChangeDate As Integer = 32
            Const lrChangeUser As Integer = 33
            Const lrServiceCodeNew As Integer = 36

            ' Column indices are fixed positions in the line table. Columns 0 and 3 are written on
            ' save but not read here, and 22, 34 and 35 are not used. The model layout in
            ' LoadModelData sits one column lower from the declarant reference on: the CN8 code is
            ' column 19 here and 18 there.
            LoadField(DeclarantReference, row, lrDeclarantReference)
            LoadField(_procedure, row, lrProcedure)
            LoadField(_partnerVat, row, lrPartnerVat)
            LoadField(_partnerCountry, row, lrPartnerCountry)
            LoadField(_originCountry, row, lrOriginCountry)
            LoadField(_transactionCodeA, row, lrTransactionCodeA)
            LoadField(_transactionCodeB, row, lrTransactionCodeB)
            LoadField(_transportMode, row, lrTransportMode)
            LoadField(_port, row, lrPort)
            LoadField(_region, row, lrRegion)
            LoadField(_deliveryTerms, row, lrDeliveryTerms)
            LoadField(_locationId, row, lrLocationId)
            LoadField(_locationDescription, row, lrLocationDescription)
            LoadField(_deliveryFreeText, row, lrDeliveryFreeText)
            LoadField(_psiGoodsCode, row, lrPsiGoodsCode)
            LoadField(_cN8Code, row, lrCN8Code)
            LoadField(_additionalCode, row, lrAdditionalCode)
            LoadField(_serviceCode, row, lrServiceCodeNew)

            ' When the description is not stored, it is set to empty rather than loaded, so that
            ' ValDescription derives it again from the PSI or CN8 code.
            If _cn8DescriptionSaved Then
                LoadField(_goodsDescription, row, lrGoodsDescription)
            ElseIf _goodsDescription IsNot Nothing Then
                _goodsDescription.Value = String.Empty
            End If

            LoadField(_formulaName, row, lrFormulaName)
            LoadField(_supplementaryUnits, row, lrSupplementaryUnits)
            LoadField(_netMass, row, lrNetMass)
            LoadField(_currency, row, lrCurrency)

            ' A mandatory currency left empty in the row is filled with "EUR" in an EMU member
            ' state, otherwise with the local currency code, so that later conversion finds a
            ' rate.
            If _currency IsNot Nothing AndAlso _currency.Mandatory AndAlso String.IsNullOrEmpty(_currency.Value) Then
                If IDEP.Context.OverallContext.IsEmuCountry Then
                    _currency.Value = "EUR"
                Else
                    _currency.Value = IDEP.Context.OverallContext.LocalCurrencyCode
                End If
            End If

            LoadField(_invoiceValueForeign, row, lrInvoiceValueForeign)
            LoadField(_invoiceValue, row, lrInvoiceValue)
            LoadField(_statisticalValueForeign, row, lrStatisticalValueForeign)
            LoadField(_statisticalValue, row, lrStatisticalValue)
            LoadField(_numberOfConsignments, row, lrNumberOfConsignments)

            Dim found As Boolean
            ' Line number, aggregation number and change stamp are taken from the row only for
            ' normal loads; during import they keep the values the import sets.
            If Not ImportInProgress Then
                LineNumber = Rows.Utility.GetInteger(row, lrLineNumber)
                AggregatedLineNumber = Rows.Utility.GetInteger(row, lrAggregatedLineNumber)
                ChangeDate = Rows.Utility.GetDateTime(row, lrChangeDate)
                ChangeUser = Rows.Utility.GetString(row, lrChangeUser)
                ' An empty region or "0" is replaced by the default national region when the year
                ' uses regions, except for FR.
                If _region IsNot Nothing AndAlso (_region.Value = "" OrElse _region.Value = "0") Then
                    If HeaderContext.YearInfo.UseRegion AndAlso OverallContext.MemberState <> Culture.EU.MemberState.FR Then
                        _region.Value = PsiContext.DefaultNationalRegion
                    End If
                End If
            ElseIf IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.FR AndAlso HeaderContext.Year >= 2006 AndAlso _procedure IsNot Nothing Then

                ' During an FR import at or after the year threshold, procedures "19" and "29"
                ' keep the statistical value columns in the invoice fields. With a nonzero
                ' statistical value of 500, invoice value becomes 500 and the foreign invoice
                ' value is cleared. With only a nonzero foreign statistical value, it goes into
                ' the foreign invoice field and the invoice value is cleared.
                If (_procedure.Value = "19" OrElse _procedure.Value = "29") Then

                    If _invoiceValue IsNot Nothing Then

                        ' 0D.Equals compares the boxed cell with Decimal zero and returns True
                        ' only for a Decimal zero, so a zero stored as another numeric type counts
                        ' as nonzero here.
                        If Jalvedor.Alternative.IsNumeric(row(lrStatisticalValue)) AndAlso Not 0D.Equals(row(lrStatisticalValue)) Then
                            LoadField(_invoiceValue, row, lrStatisticalValue)
                            found = True
                            If _invoiceValueForeign IsNot Nothing Then _invoiceValueForeign.Clear()
                        End If

                        If _invoiceValueForeign IsNot Nothing AndAlso
                            Jalvedor.Alternative.IsNumeric(row(lrStatisticalValueForeign)) AndAlso Not 0D.Equals(row(lrStatisticalValueForeign)) Then

                            LoadField(_invoiceValueForeign, row, lrStatisticalValueForeign)
                            If Not found Then _invoiceValue.Clear()
                        End If
                    End If
                End If
            End If

            ' The return number always comes from the header, never from the row.
            ReturnNumber = HeaderContext.ReturnNumber

            ' Forced invalid state and the first range error are reset after the fields are
            ' loaded, so they describe only checks run from now on.
            ResetForcedInvalid()
            _FirstRangeErrorProducedForThisLine = CheckType.Undefined

            Return True
        End Function

        Private _Imported As Boolean

        Public ReadOnly Property Imported() As Boolean
            Get
                Return _Imported
            End Get
        End Property


        ''' <summary>
        ''' Writes the line layout used by LoadLineData and also fills the columns that loading
        ''' skips: 0 (return number), 3 (imported state) and the change stamp.
        ''' </summary>
        Private Function SaveLineData(ByVal row As DataRow) As Boolean

            'Datarows
            Const srReturnNumber As Integer = 0
            Const srLineNumber As Integer = 1
            Const srAggregatedLineNumber As Integer = 2
            Const srImported As Integer = 3
            Const srDeclarantReference As Integer = 4
            Const srProcedure As Integer = 5
            Const srPartnerVat As Integer = 6
            Const srPartnerCountry As Integer = 7
            Const srOriginCountry As Integer = 8
            Const srTransactionCodeA As Integer = 9
            Const srTransactionCodeB As Integer = 10
            Const srTransportMode As Integer = 11
            Const srPort As Integer = 12
            Const srRegion As Integer = 13

            Const lrDeliveryTerms As Integer = 14
            Const lrDeliveryFreeText As Integer = 15
            Const lrLocationId As Integer = 16
            Const lrLocationDescription As Integer = 17
            Const lrPsiGoodsCode As Integer = 18
            Const lrCN8Code As Integer = 19
            Const lrAdditionalCode As Integer = 20
            Const lrGoodsDescription As Integer = 21
            Const lrSupplementaryUnits As Integer = 23
            Const lrNetMass As Integer = 24
            Const lrFormulaName As Integer = 25
            Const lrCurrency As Integer = 26
            Const lrInvoiceValueForeign As Integer = 27
            Const lrInvoiceValue As Integer = 28

            Const lrStatisticalValueForeign As Integer = 29
            Const lrStatisticalValue As Integer = 30
            Const lrNumberOfConsignments As Integer = 31

            Const lrChangeDate As Integer = 32
            Const lrChangeUser As Integer = 33
            Const lrServiceCodeNew As Integer = 36

            ' Fields that SetupFields did not create are passed as Nothing, and their columns are
            ' left as they are.
            SaveField(DeclarantReference, row, srDeclarantReference)
            SaveField(_procedure, row, srProcedure)
            SaveField(_partnerVat, row, srPartnerVat)
            SaveField(_partnerCountry, row, srPartnerCountry)
            SaveField(_originCountry, row, srOriginCountry)
            SaveField(_transactionCodeA, row, srTransactionCodeA)
            SaveField(_transactionCodeB, row, srTransactionCodeB)
            SaveField(_transportMode, row, srTransportMode)
            SaveField(_port, row, srPort)
            SaveField(_region, row, srRegion)
            SaveField(_deliveryTerms, row, lrDeliveryTerms)
            SaveField(_locationId, row, lrLocationId)
            SaveField(_locationDescription, row, lrLocationDescription)
            SaveField(_deliveryFreeText, row, lrDeliveryFreeText)

            SaveField(_psiGoodsCode, row, lrPsiGoodsCode)
            SaveField(_cN8Code, row, lrCN8Code)
            SaveField(_additionalCode, row, lrAdditionalCode)
            ' The service code column is written only when ETS is enabled, the only case in which
            ' SetupFields creates the field.
            If OverallContext.EtsEnabled Then SaveField(_serviceCode, row, lrServiceCodeNew)

            ' Written only under the same flag that lets LoadLineData read it back; otherwise the
            ' description is derived each time.
            If _cn8DescriptionSaved Then SaveField(_goodsDescription, row, lrGoodsDescription)

            SaveField(_formulaName, row, lrFormulaName)
            SaveField(_supplementaryUnits, row, lrSupplementaryUnits)
            SaveField(_netMass, row, lrNetMass)
            SaveField(_currency, row, lrCurrency)

            SaveField(_invoiceValueForeign, row, lrInvoiceValueForeign)
            SaveField(_invoiceValue, row, lrInvoiceValue)
            SaveField(_statisticalValueForeign, row, lrStatisticalValueForeign)
            SaveField(_statisticalValue, row, lrStatisticalValue)

            SaveField(_numberOfConsignments, row, lrNumberOfConsignments)

            ' Column 3 takes three states: False when the line is invalid or forced invalid,
            ' DBNull when it is valid but has a warning, True otherwise. It reflects the
            ' validation state at save time, so the validators must have run before saving.
            If IsValid = False OrElse ForcedInvalid Then
                row(srImported) = False
            ElseIf MyBase.HasWarning Then
                row(srImported) = DBNull.Value
            Else
                row(srImported) = True
            End If

            ' Line number, return number, time and user are set on every save, overwriting the
            ' row's earlier values.
            row(srLineNumber) = LineNumber
            row(srReturnNumber) = ReturnNumber
            row(lrChangeDate) = System.DateTime.Now
            row(lrChangeUser) = OverallContext.User.Id

            Return True

        End Function

        ''' <summary>
        ''' Model rows have no return number, line number, imported state or change stamp, so their
        ''' columns start at 3 for the declarant reference; the service code is at column 33.
        ''' </summary>
        Private Function LoadModelData(ByVal row As DataRow) As Boolean

            'Datarows
            Const lrDeclarantReference As Integer = 3
            Const lrProcedure As Integer = 4
            Const lrPartnerVat As Integer = 5
            Const lrPartnerCountry As Integer = 6
            Const lrOriginCountry As Integer = 7
            Const lrTransactionCodeA As Integer = 8
            Const lrTransactionCodeB As Integer = 9
            Const lrTransportMode As Integer = 10
            Const lrPort As Integer = 11
            Const lrRegion As Integer = 12

            Const lrDeliveryTerms As Integer = 13
            Const lrDeliveryFreeText As Integer = 14
            Const lrLocationId As Integer = 15
            Const lrLocationDescription As Integer = 16
            Const lrPsiGoodsCode As Integer = 17
            Const lrCN8Code As Integer = 18
            Const lrAdditionalCode As Integer = 19
            Const lrGoodsDescription As Integer = 20
            Const lrSupplementaryUnits As Integer = 21
            Const lrNetMass As Integer = 22
            Const lrFormulaName As Integer = 23
            Const lrCurrency As Integer = 24
            Const lrInvoiceValueForeign As Integer = 25
            Const lrInvoiceValue As Integer = 26
            Const lrStatisticalValueForeign As Integer = 27
            Const lrStatisticalValue As Integer = 28
            Const lrNumberOfConsignments As Integer = 29

            Const lrServiceCode As Integer = 33

            LoadField(DeclarantReference, row, lrDeclarantReference)
            LoadField(_procedure, row, lrProcedure)
            LoadField(_partnerVat, row, lrPartnerVat)
            LoadField(_partnerCountry, row, lrPartnerCountry)
            LoadField(_originCountry, row, lrOriginCountry)
            LoadField(_transactionCodeA, row, lrTransactionCodeA)
            LoadField(_transactionCodeB, row, lrTransactionCodeB)
            LoadField(_transportMode, row, lrTransportMode)
            LoadField(_port, row, lrPort)
            LoadField(_region, row, lrRegion)

            LoadField(_deliveryTerms, row, lrDeliveryTerms)
            LoadField(_locationId, row, lrLocationId)
            LoadField(_locationDescription, row, lrLocationDescription)
            LoadField(_deliveryFreeText, row, lrDeliveryFreeText)
            LoadField(_psiGoodsCode, row, lrPsiGoodsCode)
            LoadField(_cN8Code, row, lrCN8Code)
            LoadField(_additionalCode, row, lrAdditionalCode)
            LoadField(_serviceCode, row, lrServiceCode)

            If _cn8DescriptionSaved Then
                LoadField(_goodsDescription, row, lrGoodsDescription)
            ElseIf _goodsDescription IsNot Nothing Then
                _goodsDescription.Value = String.Empty
            End If

            LoadField(_formulaName, row, lrFormulaName)

            LoadField(_supplementaryUnits, row, lrSupplementaryUnits)
            LoadField(_netMass, row, lrNetMass)
            LoadField(_currency, row, lrCurrency)
            LoadField(_invoiceValueForeign, row, lrInvoiceValueForeign)
            LoadField(_invoiceValue, row, lrInvoiceValue)
            LoadField(_statisticalValueForeign, row, lrStatisticalValueForeign)
            LoadField(_statisticalValue, row, lrStatisticalValue)
            LoadField(_numberOfConsignments, row, lrNumberOfConsignments)

            ' Models get the same region default as lines, but no currency default and no import
            ' remapping of values.
            If _region IsNot Nothing Then
                If _region.Value = "" OrElse _region.Value = "0" Then
                    If HeaderContext.YearInfo.UseRegion AndAlso OverallContext.MemberState <> Culture.EU.MemberState.FR Then
                        _region.Value = PsiContext.DefaultNationalRegion
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Mirrors LoadModelData's layout; the model's validity goes into column 0 instead of an
        ''' imported state.
        ''' </summary>
        Private Function SaveModelData(ByVal row As DataRow) As Boolean

            'Datarows
            Const srDeclarantReference As Integer = 3
            Const srProcedure As Integer = 4
            Const srPartnerVat As Integer = 5
            Const srPartnerCountry As Integer = 6
            Const srOriginCountry As Integer = 7
            Const srTransactionCodeA As Integer = 8
            Const srTransactionCodeB As Integer = 9
            Const srTransportMode As Integer = 10
            Const srPort As Integer = 11
            Const srRegion As Integer = 12

            Const lrDeliveryTerms As Integer = 13
            Const lrDeliveryFreeText As Integer = 14
            Const lrLocationId As Integer = 15
            Const lrLocationDescription As Integer = 16
            Const lrPsiGoodsCode As Integer = 17
            Const lrCN8Code As Integer = 18
            Const lrAdditionalCode As Integer = 19
            Const lrGoodsDescription As Integer = 20
            Const lrSupplementaryUnits As Integer = 21
            Const lrNetMass As Integer = 22
            Const lrFormulaName As Integer = 23
            Const lrCurrency As Integer = 24
            Const lrInvoiceValueForeign As Integer = 25
            Const lrInvoiceValue As Integer = 26
            Const lrStatisticalValueForeign As Integer = 27
            Const lrStatisticalValue As Integer = 28
            Const lrNumberOfConsignments As Integer = 29
            Const lrServiceCodeNew As Integer = 33

            SaveField(DeclarantReference, row, srDeclarantReference)
            SaveField(_procedure, row, srProcedure)
            SaveField(_partnerVat, row, srPartnerVat)
            SaveField(_partnerCountry, row, srPartnerCountry)
            SaveField(_originCountry, row, srOriginCountry)
            SaveField(_transactionCodeA, row, srTransactionCodeA)
            SaveField(_transactionCodeB, row, srTransactionCodeB)
            SaveField(_transportMode, row, srTransportMode)
            SaveField(_port, row, srPort)
            SaveField(_region, row, srRegion)

            SaveField(_deliveryTerms, row, lrDeliveryTerms)
            SaveField(_locationId, row, lrLocationId)
            SaveField(_locationDescription, row, lrLocationDescription)
            SaveField(_deliveryFreeText, row, lrDeliveryFreeText)
            SaveField(_psiGoodsCode, row, lrPsiGoodsCode)
            SaveField(_cN8Code, row, lrCN8Code)
            SaveField(_additionalCode, row, lrAdditionalCode)
            If OverallContext.EtsEnabled Then SaveField(_serviceCode, row, lrServiceCodeNew)

            If _cn8DescriptionSaved Then SaveField(_goodsDescription, row, lrGoodsDescription)

            SaveField(_formulaName, row, lrFormulaName)
            SaveField(_supplementaryUnits, row, lrSupplementaryUnits)
            SaveField(_netMass, row, lrNetMass)
            SaveField(_currency, row, lrCurrency)
            SaveField(_invoiceValueForeign, row, lrInvoiceValueForeign)
            SaveField(_invoiceValue, row, lrInvoiceValue)
            SaveField(_statisticalValueForeign, row, lrStatisticalValueForeign)
            SaveField(_statisticalValue, row, lrStatisticalValue)
            SaveField(_numberOfConsignments, row, lrNumberOfConsignments)
            ' Stores whether the model passed validation at the moment of saving.
            row(0) = IsValid

            Return True

        End Function

#End Region 'Loading / Saving

#Region "Public Methods"

        ''' <summary>
        ''' Called by valFactorName at the end of each interactive evaluation, so that after a
        ''' factor is chosen net mass and supplementary units may again be derived from each other.
        ''' </summary>
        Public Sub AllowFactorCalculation()
            _manualNetmass = False
            _manualQualifier = False
        End Sub

        Public Property Cn8CodeProperties() As Cn8CodeCacheObject
            Get
                Return _cn8CodeProperties
            End Get
            Set(ByVal value As Cn8CodeCacheObject)
                ' Every assignment raises UnitQualifierChanged, even when the value is unchanged;
                ' Nothing is sent when the properties are cleared.
                _cn8CodeProperties = value
                If _cn8CodeProperties Is Nothing Then RaiseEvent UnitQualifierChanged(Nothing) Else RaiseEvent UnitQualifierChanged(_cn8CodeProperties.UnitQualifier)
            End Set
        End Property

#End Region 'Public Methods

#Region " Visibility Exceptions "

        ''' <summary>
        ''' Used by validators as an early exit. Passing a field's Visible property ByRef makes VB
        ''' copy the result back, so the field is hidden when the code is 99500000 and the year
        ''' allows it, and shown otherwise. Because the else branch forces visibility on, it must
        ''' run before anything that hides the field for other reasons.
        ''' </summary>
        Private Function Test9950(ByRef visible As Boolean, ByVal hc As HeaderContext) As Boolean

            If _cN8Code IsNot Nothing AndAlso _cN8Code.Value = "99500000" AndAlso hc.YearInfo.Code9950Allowed Then

                visible = False
                Return True

            Else
                visible = True
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same contract as Test9950, for codes 99600000 and 99700000 under the year's
        ''' Code9960Allowed flag.
        ''' </summary>
        Private Function Test9960(ByRef visible As Boolean, ByVal hc As HeaderContext) As Boolean

            If _cN8Code IsNot Nothing AndAlso (_cN8Code.Value = "99600000" OrElse _cN8Code.Value = "99700000") AndAlso hc.YearInfo.Code9960Allowed Then

                visible = False
                Return True
            Else
                visible = True
                Return False
            End If
        End Function

#End Region

#Region " Setup Fields "

        Private Sub SetupFields(ByVal hc As HeaderContext, ByVal pc As PsiContext)

            ' Without both contexts no fields are created, and every field property stays Nothing.
            If hc Is Nothing OrElse pc Is Nothing Then Return

            Try
                _SupportedTypes = "CV" ' Defines the line types for which a field is supported, C=Combined, I=Import, U=Export, 1=Arrival, 2=Dispatch, 4=ETS, X=Default

                ' The declarant reference exists only for ETS returns or non-aggregated lines.
                If hc.ReturnCategory = ReturnCategory.ETS OrElse Not Aggregated Then
                    DeclarantReference = Validation.Utility.SetupTextField(hc, "DeclarantReference", Nothing, Me)
                End If

                ' The setup utility may return Nothing when the field does not apply, which is why
                ' each field is tested before its pick list is assigned.
                _procedure = Validation.Utility.SetupEnumField(hc, "Procedure", Nothing, Me)
                If _procedure IsNot Nothing Then

                    ' Arrival uses the arrival procedure list. Otherwise ExFR3 may install a list
                    ' without "29" for FR fiscal returns; only when it declines is the dispatch
                    ' list assigned.
                    If hc.ReturnFlow = ReturnFlow.Arrival Then
                        _procedure.PickList = hc.YearInfo.CcAStatisticalProcedures
                    ElseIf ExFR3_DontAllowFiscalSP29(_procedure, hc) = False Then
                        _procedure.PickList = hc.YearInfo.CcDStatisticalProcedures
                    End If
                End If

                ' Partner VAT is never created for arrivals, so the pick list assignment after
                ' this block applies only to other flows.
                If hc.ReturnFlow <> ReturnFlow.Arrival Then
                    _partnerVat = Validation.Utility.SetupEnumField(hc, "PartnerVat", New ValPartnerVat, Me)
                End If
                If _partnerVat IsNot Nothing Then _partnerVat.PickList = pc.CcPsiPartners

                _partnerCountry = Validation.Utility.SetupEnumField(hc, "PartnerCountry", New ValPartnerCountry, Me)
                If _partnerCountry IsNot Nothing Then _partnerCountry.PickList = hc.YearInfo.CcPartnerCountries

                ' Origin country comes from the field setup for arrivals, for ETS and for PT. PT
                ' dispatch keeps the field but makes it optional both by rule and by threshold.
                If hc.ReturnFlow <> ReturnFlow.Dispatch OrElse hc.ReturnCategory = ReturnCategory.ETS OrElse OverallContext.MemberState = Culture.EU.MemberState.PT Then
                    _originCountry = Validation.Utility.SetupEnumField(hc, "OriginCountry", New ValOriginCountry, Me)

                    'PT special UC
                    'PDS_1846 (merged)
                    If _originCountry IsNot Nothing AndAlso hc.ReturnFlow = ReturnFlow.Dispatch AndAlso OverallContext.MemberState = Culture.EU.MemberState.PT Then
                        _originCountry.Mandatory = False
                        _originCountry.MandatoryByThreshold = False
                    End If
                    'END PDS_1846
                End If

                ' True for dispatch returns in the simplified, detailed, very detailed and
                ' combined categories; only these may get an origin country built here when the
                ' setup utility gave none.
                Dim setupSpecialOriginCountry As Boolean = hc.ReturnFlow = ReturnFlow.Dispatch AndAlso (hc.ReturnCategory = ReturnCategory.Simplified OrElse hc.ReturnCategory = ReturnCategory.Detailed OrElse hc.ReturnCategory = ReturnCategory.VeryDetailed OrElse hc.ReturnCategory = ReturnCategory.Combined)

                ' Fallback creation of the origin country. BE uses a fixed "MandatorySent"
                ' requirement for years at or after its threshold, or for models. Other states
                ' borrow the partner VAT requirement and drop it when it does not apply, so the
                ' field exists only if that requirement is applicable.
                If _originCountry Is Nothing Then
                    If setupSpecialOriginCountry Then
                        'PDS_1015
                        Dim sourceFieldRequirement As FieldRequirement = Nothing

                        Select Case OverallContext.MemberState
                            Case Culture.EU.MemberState.BE
                                'if nothing linked to S1 should create origin, but only for the new system according to the process flow date
                                If hc.Year >= 2019 OrElse _IsLineModel Then sourceFieldRequirement = New FieldRequirement("MandatorySent")
                            Case Else
                                sourceFieldRequirement = hc.ThresholdCategory.FieldRequirement("PartnerVat")
                                'if nothing linked to S1 should create origin
                                If sourceFieldRequirement IsNot Nothing AndAlso sourceFieldRequirement.Applicable = False Then
                                    sourceFieldRequirement = Nothing
                                End If
                        End Select

                        ' The origin country built here takes its length from the year and its
                        ' mandatory state from the borrowed requirement, and that state also
                        ' serves as the threshold default the validators fall back to.
                        If sourceFieldRequirement IsNot Nothing AndAlso sourceFieldRequirement.Applicable Then
                            _originCountry = New Validation.EnumField("OriginCountry", New ValOriginCountry, Me)
                            _originCountry.MaxLength = hc.YearInfo.FieldLength("OriginCountry")
                            _originCountry.Mandatory = sourceFieldRequirement.Mandatory
                            _originCountry.MandatoryByThreshold = _originCountry.Mandatory
                        End If
                    End If
                End If

                ' With ETS enabled, ETS returns use the BOP country codes and all others the
                ' normal country list; without ETS, always the normal list.
                If _originCountry IsNot Nothing Then
                    If OverallContext.EtsEnabled Then
                        If hc.ReturnCategory = ReturnCategory.ETS Then
                            _originCountry.PickList = hc.YearInfo.CcBopCountryCodes
                        Else
                            _originCountry.PickList = hc.YearInfo.CcCountryCodes
                        End If
                    Else
                        _originCountry.PickList = hc.YearInfo.CcCountryCodes
                    End If
                End If

                _transactionCodeA = Validation.Utility.SetupEnumField(hc, "TransactionCodeA", New ValTransactionCodeA, Me)
                If _transactionCodeA IsNot Nothing Then

                    ' The arrival-specific A list is used when the year defines one, otherwise the
                    ' general A list.
                    If hc.ReturnFlow = ReturnFlow.Arrival AndAlso hc.YearInfo.CcTransactionCodeAArrival IsNot Nothing Then
                        ccTransactionCodeA = hc.YearInfo.CcTransactionCodeAArrival
                    Else
                        ccTransactionCodeA = hc.YearInfo.CcTransactionCodeA
                    End If
                    _transactionCodeA.PickList = ccTransactionCodeA
                End If

                _transactionCodeB = Validation.Utility.SetupEnumField(hc, "TransactionCodeB", New valTransactionCodeB, Me)
                If _transactionCodeB IsNot Nothing Then
                    ccTransactionCodeAB = hc.YearInfo.CcTransactionCodeAB ' Full list AB
                    ' Starts empty; valTransactionCodeB fills it from ccTransactionCodeAB once
                    ' transaction code A is known.
                    ccTransactionCodeB = New Caching.Cache("TransactionAB") ' filtered list B with key 1, ..., 4, descr is key + value
                    ccTransactionCodeB.SortingColumn = Caching.CacheColumn.Key
                    _transactionCodeB.PickList = ccTransactionCodeB
                End If

                _transportMode = Validation.Utility.SetupEnumField(hc, "TransportMode", New ValTransportMode, Me)

                If _transportMode IsNot Nothing Then _transportMode.PickList = hc.YearInfo.CcModesOfTransport

                ' The port field exists only when at least one of the airport, seaport or inland
                ' port requirements applies. Its length of 11 is a start value that valPort
                ' replaces per port type.
                If hc.ThresholdCategory IsNot Nothing AndAlso
                    (hc.ThresholdCategory.FieldRequirement("Airport").Applicable OrElse
                     hc.ThresholdCategory.FieldRequirement("Seaport").Applicable OrElse
                     hc.ThresholdCategory.FieldRequirement("InlandPort").Applicable) Then
                    _port = New Validation.EnumField("Port", New valPort, Me)
                    ccNationalPorts = hc.YearInfo.CcNationalPorts
                    ccApplicablePorts = New Caching.Cache("NationalPorts")
                    With _port
                        .Mandatory = False
                        .MaxLength = 11
                        .PickList = ccApplicablePorts
                    End With
                End If

                ' The region list comes from the year; valRegion and the loaders default empty or
                ' "0" values to the PSI context's national region.
                _region = Validation.Utility.SetupEnumField(hc, "Region", New valRegion, Me)
                If _region IsNot Nothing Then _region.PickList = hc.YearInfo.CcNationalRegions

                _deliveryTerms = Validation.Utility.SetupEnumField(hc, "DeliveryTerms", New ValDeliveryTerms, Me)
                If _deliveryTerms IsNot Nothing Then _deliveryTerms.PickList = hc.YearInfo.CcTermsOfDelivery

                _locationId = Validation.Utility.SetupEnumField(hc, "LocationId", New ValLocationId, Me)
                If _locationId IsNot Nothing Then _locationId.PickList = hc.YearInfo.CcRelatedLocations

                _locationDescription = Validation.Utility.SetupTextField(hc, "LocationDescription", New ValLocationDescription, Me)

                _deliveryFreeText = Validation.Utility.SetupTextField(hc, "DeliveryFreeText", New ValDeliveryFreeText, Me)

                ' MaxLength 24 and optional state are set after creation, so they override what
                ' the setup utility gave.
                _psiGoodsCode = Validation.Utility.SetupEnumField(hc, "PsiGoodsCode", New ValPsiGoodsCode, "CN8Code", Me)
                If _psiGoodsCode IsNot Nothing Then
                    ccPsiGoodsCodes = pc.CcPsiGoodsCodes
                    With _psiGoodsCode
                        .MaxLength = 24
                        .Mandatory = False
                        .PickList = ccPsiGoodsCodes
                    End With
                End If

                _cN8Code = Validation.Utility.SetupTextField(hc, "CN8Code", New ValGoodsCode, Me)
                If _cN8Code IsNot Nothing Then
                    ' The mask accepts eight digits, the length ValGoodsCode and the transposition
                    ' lookup expect.
                    _cN8Code.Mask = "99999999"
                    ccGoodsCode = hc.YearInfo.CcCN8GoodsCodes
                End If

                _additionalCode = Validation.Utility.SetupEnumField(hc, "AdditionalCode", New valAdditionalCode, Me)
                ' Assigned even when the additional code field is absent; valAdditionalCode and
                ' the CN8 checks read this full list directly.
                ccAdditionalGoodsCodes = hc.YearInfo.CcAdditionalGoodsCodes
                If _additionalCode IsNot Nothing Then
                    ccCurrentAddGoodsCodes = New Caching.Cache("AdditionalGoodsCodes")
                    ccCurrentAddGoodsCodes.SortingColumn = Caching.CacheColumn.Key
                    _additionalCode.PickList = ccCurrentAddGoodsCodes
                End If


                ' The service code field exists only with ETS enabled, which is also the only case
                ' in which the save routines write its column.
                If OverallContext.EtsEnabled Then
                    _serviceCode = Validation.Utility.SetupEnumField(hc, "ServiceCode", New ValServiceCode, Me)
                    If _serviceCode IsNot Nothing Then _serviceCode.PickList = hc.YearInfo.CcServiceCodes
                End If

                _goodsDescription = Validation.Utility.SetupTextField(hc, "GoodsDescription", New ValDescription, Me)

                ' The description is stored unless the year copies descriptions from the goods
                ' code; with a threshold category it is also stored when the description
                ' requirement says it is sent.
                If hc.ThresholdCategory Is Nothing Then
                    _cn8DescriptionSaved = Not hc.YearInfo.CopyGoodsDescription
                Else
                    _cn8DescriptionSaved = (Not hc.YearInfo.CopyGoodsDescription OrElse hc.ThresholdCategory.FieldRequirement("GoodsDescription").IsSent)
                End If

                ' The formula field is always optional; picking one makes ValStatisticalValue
                ' compute the statistical value.
                _formulaName = Validation.Utility.SetupEnumField(hc, "FormulaName", New valFormulaName, "StatisticalValue", Me)
                If _formulaName IsNot Nothing Then
                    ccStatisticalFormulas = pc.CcStatisticalFormulas
                    _formulaName.PickList = ccStatisticalFormulas
                    _formulaName.Mandatory = False
                End If

                ' Models get a factor field only when numeric model data is copied, matching the
                ' rule in SetupNumberField.
                If Not _IsLineModel OrElse OverallContext.CopyNumericModelData Then
                    ' factor
                    _factorName = Validation.Utility.SetupEnumField(hc, "FactorName", New valFactorName, "NetMass", Me)
                End If

                ' The applicable factor cache starts empty and is filled by
                ' CreateApplicableFactorCache from the unit qualifier of the current goods code.
                If _factorName IsNot Nothing Then
                    ccNetMassFactors = pc.CcNetMassFactors
                    ccApplicableFactors = New Caching.Cache("NetMassFactors")
                    _factorName.PickList = ccApplicableFactors
                    _factorName.Mandatory = False
                End If

                _supplementaryUnits = SetupNumberField(hc, "SupplementaryUnits", New ValSupplementaryUnits, Me)

                _netMass = SetupNumberField(hc, "NetMass", New ValNetMass, Me)

                ' Change returns always accept zero net mass. Other returns use the year's import
                ' or interactive flag, picked by ImportInProgress at construction time.
                If _netMass IsNot Nothing Then
                    If hc.ReturnType = ReturnType.Change Then
                        _netMass.ZeroAllowed = True
                    Else
                        If ImportInProgress Then
                            _netMass.ZeroAllowed = hc.YearInfo.AllowZeroNetMassImport
                        Else
                            _netMass.ZeroAllowed = hc.YearInfo.AllowZeroNetMass
                        End If
                    End If
                End If

                ' A currency field is created when any foreign value field applies. For LU ETS
                ' returns it is then replaced by a mandatory field over world currencies, which
                ' ValCurrency recognises by its pick list name and gives a rate of 1.
                If hc.ThresholdCategory IsNot Nothing Then
                    If hc.ThresholdCategory.FieldRequirement("InvoiceValueForeign").Applicable OrElse
                       hc.ThresholdCategory.FieldRequirement("ServiceValueForeign").Applicable OrElse
                       hc.ThresholdCategory.FieldRequirement("StatisticalValueForeign").Applicable Then
                        _currency = New Validation.EnumField("Currency", New ValCurrency, Me)
                        With _currency
                            .Mandatory = False
                            .MaxLength = 3
                            .PickList = OverallContext.CcExchangeRates
                        End With
                    End If

                    If hc.ReturnCategory = ReturnCategory.ETS AndAlso OverallContext.MemberState = Culture.EU.MemberState.LU Then
                        _currency = New Validation.EnumField("Currency", New ValCurrency, Me)
                        With _currency
                            .Mandatory = True
                            .MaxLength = 3
                            .PickList = LanguageContext.CcWorldCurrencies
                        End With
                    End If
                End If
                ' Through SetupNumberField, each numeric field here is Nothing for models unless
                ' numeric model data is copied.
                _invoiceValueForeign = SetupNumberField(hc, "InvoiceValueForeign", New ValInvoiceValueForeign, Me)

                ' Zero rules for invoice value follow the same three-way choice as net mass.
                _invoiceValue = SetupNumberField(hc, "InvoiceValue", New ValInvoiceValue, Me)
                If _invoiceValue IsNot Nothing Then
                    If hc.ReturnType = ReturnType.Change Then
                        _invoiceValue.ZeroAllowed = True
                    Else
                        If ImportInProgress Then
                            _invoiceValue.ZeroAllowed = hc.YearInfo.AllowZeroInvValImport
                        Else
                            _invoiceValue.ZeroAllowed = hc.YearInfo.AllowZeroInvVal
                        End If
                    End If
                End If

                _statisticalValueForeign = SetupNumberField(hc, "StatisticalValueForeign", New ValStatisticalValueForeign, Me)

                _statisticalValue = SetupNumberField(hc, "StatisticalValue", New ValStatisticalValue, Me)

                If _statisticalValue IsNot Nothing Then
                    If hc.ReturnType = ReturnType.Change Then
                        _statisticalValue.ZeroAllowed = True
                    Else
                        If ImportInProgress Then
                            _statisticalValue.ZeroAllowed = hc.YearInfo.AllowZeroStatValImport
                        Else
                            _statisticalValue.ZeroAllowed = hc.YearInfo.AllowZeroStatVal
                        End If
                    End If

                End If

                ' Number of consignments gets no zero rule; its validator only adds the maximum
                ' value check.
                _numberOfConsignments = SetupNumberField(hc, "NumberOfConsignments", New valNumberOfConsignments, Me)

            Catch e As Exception
                ' Errors are reported and only critical ones propagate, so fields created before
                ' the failure stay set and later ones stay Nothing.
                EH.Handler.Report(e)
                If EH.Handler.IsCritical(e) Then Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing for every numeric field of a model unless numeric model data is copied.
        ''' The validators that read other numeric fields therefore must cope with Nothing.
        ''' </summary>
        Private Function SetupNumberField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As Validation.NumberValidator, ByVal fieldSet As Validation.InfluenceGroup) As Validation.NumberField

            If _IsLineModel AndAlso Not OverallContext.CopyNumericModelData Then Return Nothing

            Return Validation.Utility.SetupNumberField(hc, fieldName, validator, fieldName, fieldSet)
        End Function

        Private Sub AssignInfluenceLists()

            ' Influence policy: Who could be influenced by the specified field?
            If IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                ' The first argument of each call is the source field and the rest are the fields
                ' it affects. FR links procedure to nearly every field because procedure decides
                ' which fields are hidden there.
                Validation.Utility.AssignInfluenceList(_procedure, _partnerVat, _partnerCountry, _transactionCodeA, _transactionCodeB, _transportMode, _port, _region, _deliveryTerms, _locationId, _locationDescription, _deliveryFreeText, _psiGoodsCode, _cN8Code, _additionalCode, _goodsDescription, _netMass, _supplementaryUnits, _currency, _invoiceValueForeign, _invoiceValue, _statisticalValueForeign, _statisticalValue, _formulaName, _factorName)
            ElseIf IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then
                ' AT links procedure only to transaction code A, which ExAT1_MakeInvisibleSPlist
                ' sets from certain procedure codes.
                Validation.Utility.AssignInfluenceList(_procedure, _transactionCodeA)
            ElseIf OverallContext.EtsEnabled Then
                ' ETS also links procedure to origin country and the value fields, including both
                ' service value fields.
                Validation.Utility.AssignInfluenceList(_procedure, _partnerVat, _partnerCountry, _originCountry, _transactionCodeA, _transactionCodeB, _psiGoodsCode, _cN8Code, _additionalCode, _goodsDescription, _netMass, _supplementaryUnits, _factorName, _invoiceValueForeign, _invoiceValue, _statisticalValueForeign, _statisticalValue, _serviceValueForeign, _serviceValue)
            End If

            ' When the state uses the euro or automatic euro is off, partner VAT affects only the
            ' partner country. Otherwise VAT and country also reach the currency, so ValCurrency
            ' can default to "EUR" for an EMU partner.
            If OverallContext.IsEmuCountry OrElse Not OverallContext.AutomaticEuro Then
                Validation.Utility.AssignInfluenceList(_partnerVat, _partnerCountry)
            Else
                Validation.Utility.AssignInfluenceList(_partnerVat, _partnerCountry, _currency)
                Validation.Utility.AssignInfluenceList(_partnerCountry, _currency)
            End If

            With HeaderContext.YearInfo

                ' In LU with a positive percentage, transaction code A re-evaluates invoice value;
                ' CheckRanges compares invoice and statistical value only when the percentage is
                ' positive.
                If IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso .InvStatPercentage > 0 Then
                    ' special LU
                    Validation.Utility.AssignInfluenceList(_transactionCodeA, _invoiceValue)
                ElseIf IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then

                    ' BE links transaction codes both ways with the CN8 code, since code 99450000
                    ' and transaction A "6" force each other in ExBE1_Handle9945 and
                    ' ExBE1_HandleNoTA6.
                    Validation.Utility.AssignInfluenceList(_transactionCodeA, _transactionCodeB, _cN8Code, _partnerVat)
                    Validation.Utility.AssignInfluenceList(_transactionCodeB, _cN8Code, _partnerVat)

                ElseIf IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.AT Then
                    Validation.Utility.AssignInfluenceList(_transactionCodeA, _transactionCodeB, _statisticalValue)
                Else
                    Validation.Utility.AssignInfluenceList(_transactionCodeA, _transactionCodeB)
                End If
            End With

            ' Transport mode re-evaluates the port so that the port list and requirement follow
            ' the chosen mode.
            Validation.Utility.AssignInfluenceList(_transportMode, _port)

            ' A PSI goods code fills CN8 code, additional code, description and factor, and its
            ' chain reaches net mass.
            Validation.Utility.AssignInfluenceList(_psiGoodsCode, _cN8Code, _additionalCode, _goodsDescription, _netMass, _factorName)

            ' The CN8 code decides visibility and special cases for almost every field, so a
            ' change re-evaluates all of these.
            Validation.Utility.AssignInfluenceList(_cN8Code, _
                _originCountry, _partnerCountry, _partnerVat, _goodsDescription, _netMass, _psiGoodsCode, _transactionCodeA, _
                _transactionCodeB, _transportMode, _region, _transportMode, _deliveryTerms, _locationId, _locationDescription, _deliveryFreeText, _supplementaryUnits, _additionalCode, _factorName)

            Validation.Utility.AssignInfluenceList(_additionalCode, _psiGoodsCode, _goodsDescription)

            ' Currency changes the rate, so every value pair is recalculated between its foreign
            ' and national sides.
            Validation.Utility.AssignInfluenceList(_currency, _invoiceValueForeign, _invoiceValue, _statisticalValueForeign, _statisticalValue,
                                                   _serviceValueForeign, _serviceValue)


            ' Units and net mass are converted into each other through the factor, and both can
            ' feed a formula for the statistical value.
            Validation.Utility.AssignInfluenceList(_supplementaryUnits, _netMass, _statisticalValue)
            Validation.Utility.AssignInfluenceList(_netMass, _statisticalValue)

            Validation.Utility.AssignInfluenceList(_invoiceValueForeign, _invoiceValue)
            ' Invoice value feeds its foreign counterpart, the statistical value and the service
            ' value, each of which may derive from it.
            Validation.Utility.AssignInfluenceList(_invoiceValue, _invoiceValueForeign, _statisticalValue, _serviceValue)
            Validation.Utility.AssignInfluenceList(_statisticalValueForeign, _statisticalValue)
            Validation.Utility.AssignInfluenceList(_serviceValueForeign, _serviceValue)
            Validation.Utility.AssignInfluenceList(_serviceValue, _serviceValueForeign, _invoiceValue, _statisticalValue)

            ' With ETS the statistical value also drives invoice and service values; otherwise it
            ' only updates its foreign counterpart.
            If OverallContext.EtsEnabled Then
                Validation.Utility.AssignInfluenceList(_statisticalValue, _statisticalValueForeign, _invoiceValue, _serviceValue)
            Else
                Validation.Utility.AssignInfluenceList(_statisticalValue, _statisticalValueForeign)
            End If

            ' The formula re-evaluates the statistical value, which ValStatisticalValue then
            ' computes through ApplyFormula.
            Validation.Utility.AssignInfluenceList(_formulaName, _statisticalValue)
            ' Choosing a factor re-evaluates net mass and units, so a missing one of the pair is
            ' filled from the other.
            Validation.Utility.AssignInfluenceList(_factorName, _netMass, _supplementaryUnits)

            ' The service code decides the description and which value fields are visible and
            ' mandatory.
            Validation.Utility.AssignInfluenceList(_serviceCode, _goodsDescription, _invoiceValueForeign, _invoiceValue, _statisticalValueForeign, _statisticalValue)

        End Sub

        Private Function IsNegativeServiceCodeValueNeeded() As Boolean
            ' ReturnPeriod is compared as a string, character by character, so a period sorts
            ' below the four-character threshold whenever its first four characters do. Before the
            ' threshold only "?" needs a negative value; from then on only "300.12" does.
            If HeaderContext.ReturnPeriod < "2013" Then Return _serviceCode.Value = "?"
            Return _serviceCode.Value = "300.12"

        End Function
#End Region 'Setup Field

#Region " Validators "

        ' starts with _last value and returns if any check failed
        Public Function CheckRanges(ByVal messages As ArrayList) As Boolean
            ' Includes the invoice against statistical comparison; pass True to the other overload
            ' to check only the ranges.
            Return CheckRanges(messages, False)
        End Function

        ''' <summary>
        ''' Returns True when any check reports an error and adds an ErrorInfo for each one to
        ''' messages. It returns False without checking when there are no goods code properties, no
        ''' range object or no message list.
        ''' </summary>
        Public Function CheckRanges(ByVal messages As ArrayList, ByVal onlyCheckRanges As Boolean) As Boolean

            If _cn8CodeProperties Is Nothing Then Return False

            Dim hc As HeaderContext = HeaderContext
            Dim rangeError As Boolean
            _LatestRangeCheckOk = True
            Dim ranges As MinMaxRange = _cn8CodeProperties.MinMaxRange
            If ranges Is Nothing Then Return False
            If messages Is Nothing Then Return False

            With hc.YearInfo
                ' Reset so that the field to highlight comes only from this run; NotifyUserOrNot
                ' and the comparison below set it.
                _fieldInRangeError = Nothing

                Dim value As Decimal
                ' The value under test is the absolute statistical value when that field is
                ' mandatory, otherwise the absolute invoice value. Hidden units or net mass count
                ' as zero, so a check using them fails its limit test whenever the limit is zero
                ' or more.
                If _statisticalValue IsNot Nothing AndAlso _statisticalValue.Mandatory Then
                    value = Math.Abs(_statisticalValue.Value)
                ElseIf _invoiceValue IsNot Nothing Then
                    value = Math.Abs(_invoiceValue.Value)
                End If
                Dim units As Decimal
                If _supplementaryUnits IsNot Nothing AndAlso _supplementaryUnits.Visible Then
                    units = Math.Abs(_supplementaryUnits.Value)
                End If
                Dim netMass As Decimal
                If _netMass IsNot Nothing AndAlso _netMass.Visible Then
                    netMass = Math.Abs(_netMass.Value)
                End If

                Dim aux As Decimal
                ' Value per unit is checked only when both numbers exceed the year's limits. With
                ' value 1000 and 50 units the ratio is 20; against a minimum of 25 this reports
                ' MinUnitValue. A maximum of zero means there is no upper bound.
                If .UnitsCheckLimit < units AndAlso .ValueCheckLimit < value Then

                    aux = value / units

                    If aux < ranges.MinUnitValue Then
                        If NotifyUserOrNot(CheckType.MinUnitValue, value, units, _cN8Code.Value, ranges.MinUnitValue, messages) Then
                            rangeError = True
                        End If
                    ElseIf ranges.MaxUnitValue <> 0D AndAlso aux > ranges.MaxUnitValue Then
                        If NotifyUserOrNot(CheckType.MaxUnitValue, value, units, _cN8Code.Value, ranges.MaxUnitValue, messages) Then
                            rangeError = True
                        End If
                    End If
                End If

                ' Value per kilogram of net mass, under the same limit rule: value 600 and net
                ' mass 200 gives 3, which is checked against the net mass value range.
                If .NetMassCheckLimit < netMass AndAlso .ValueCheckLimit < value Then

                    aux = value / netMass
                    If aux < ranges.MinNetMassValue Then
                        If NotifyUserOrNot(CheckType.MinNetMassValue, value, netMass, _cN8Code.Value, ranges.MinNetMassValue, messages) Then
                            rangeError = True
                        End If

                    ElseIf ranges.MaxNetMassValue <> 0D AndAlso aux > ranges.MaxNetMassValue Then
                        If NotifyUserOrNot(CheckType.MaxNetMassValue, value, netMass, _cN8Code.Value, ranges.MaxNetMassValue, messages) Then
                            rangeError = True

                        End If
                    End If
                End If

                ' Net mass per unit runs only when all three numbers pass their limits: 200 kg
                ' over 50 units gives 4, checked against the unit net mass range. Here the
                ' notification receives net mass and units rather than value.
                If .NetMassCheckLimit < netMass AndAlso .UnitsCheckLimit < units AndAlso .ValueCheckLimit < value Then

                    aux = netMass / units

                    If aux < ranges.MinUnitNetMass Then
                        If NotifyUserOrNot(CheckType.MinUnitNetMass, netMass, units, _cN8Code.Value, ranges.MinUnitNetMass, messages) Then
                            rangeError = True
                        End If

                    ElseIf ranges.MaxUnitNetMass <> 0D AndAlso aux > ranges.MaxUnitNetMass Then
                        If NotifyUserOrNot(CheckType.MaxUnitNetMass, netMass, units, _cN8Code.Value, ranges.MaxUnitNetMass, messages) Then
                            rangeError = True
                        End If
                    End If
                End If

                ' begin PDS_SV1

                Dim invStatPercentage As Single = Convert.ToSingle(.InvStatPercentage)

                ' The invoice against statistical comparison needs a positive percentage, both
                ' fields present and visible, and the AT exclusion not applying. It is skipped
                ' when the caller asked for range checks only.
                If invStatPercentage > 0.0 AndAlso _
                                    Not ExAT1_NoValueCheckNOTAnot1(_transactionCodeA) AndAlso _
                                    Not onlyCheckRanges AndAlso _
                                    Me._invoiceValue IsNot Nothing AndAlso _
                                    Me._statisticalValue IsNot Nothing AndAlso _
                                    Me._invoiceValue.Visible AndAlso _
                                    Me._statisticalValue.Visible Then

                    Dim invoiceVal As Decimal, statVal As Decimal

                    invoiceVal = Math.Abs(Me._invoiceValue.Value)
                    statVal = Math.Abs(Me._statisticalValue.Value)

                    ' Cleared before the comparison so that a forced invalid state from an earlier
                    ' run does not remain once the values agree.
                    Me.ForcedInvalid = False

                    If OverallContext.MemberState = Culture.EU.MemberState.LU Then ' "Special treatment for Luxembourg"

                        If Me._invoiceValue.IsValid AndAlso Me._statisticalValue.IsValid Then

                            ' AndAlso binds tighter than OrElse, giving two cases: arrival with
                            ' invoice above statistical value, or dispatch with invoice below it
                            ' where the transaction code gives no exemption. An arrival with
                            ' invoice 120 and statistical 100 is reported.
                            If hc.ReturnFlow = ReturnFlow.Arrival AndAlso invoiceVal > statVal OrElse _
                                hc.ReturnFlow = ReturnFlow.Dispatch AndAlso invoiceVal < statVal AndAlso Not SmallerAllowedForThisTransactionForExport() Then
                                _fieldInRangeError = "StatisticalValue"
                                Dim errInfo As New DetailsRecord.ErrorInfo
                                errInfo.ErrorType = CheckType.InvoiceVsStatistical
                                messages.Add(errInfo)
                                rangeError = True

                                ' The year's BlockIsoWarn flag makes the mismatch block the line;
                                ' otherwise it only raises the warning state that SaveLineData
                                ' writes as DBNull.
                                If .BlockIsoWarn Then
                                    ForcedInvalid = True
                                Else
                                    HasWarning = True
                                End If
                            End If
                        End If
                    Else
                        ' begin Sweden
                        Dim difference As Decimal = Decimal.Subtract(invoiceVal, statVal)
                        ' Tolerance is the percentage of the invoice value plus the offset,
                        ' computed in Single. With invoice 1000, statistical 850, 10 percent and
                        ' offset 20, the tolerance is 120; the difference of 150 exceeds it, so an
                        ' error is added when both values are above the minimum.
                        Dim invStatOffset As Decimal = .InvStatOffset
                        Dim invStatMinimum As Decimal = .InvStatMinimum

                        If invoiceVal > invStatMinimum AndAlso statVal > invStatMinimum AndAlso _
                            Math.Abs(difference) > ((Convert.ToSingle(invoiceVal) * (invStatPercentage / 100.0F)) + Convert.ToSingle(invStatOffset)) Then
                            rangeError = True

                            _fieldInRangeError = "StatisticalValue"
                            Dim errInfo As New DetailsRecord.ErrorInfo
                            errInfo.ErrorType = CheckType.InvoiceVsStatistical
                            messages.Add(errInfo)
                            rangeError = True

                            ' This branch only forces invalid; unlike the LU branch it never sets
                            ' the warning state.
                            If .BlockIsoWarn Then ForcedInvalid = True

                        End If
                        ' end Sweden
                    End If
                End If

                ' end PDS_SV1

                Return rangeError
            End With
        End Function

        ' new model PDS_PT_31 (PT_BRC (CB=2) and LU (CB=3))
        Private Function SmallerAllowedForThisTransactionForExport() As Boolean

            ' The exemption needs transaction code A present, visible, filled and valid.
            If _transactionCodeA Is Nothing Then Return False
            If Not _transactionCodeA.Visible Then Return False
            If String.IsNullOrEmpty(_transactionCodeA.Value) Then Return False
            If Not _transactionCodeA.IsValid Then Return False

            ' Exact matches against the listed two-digit codes; a single digit such as "1" never
            ' matches.
            If Array.IndexOf(("13,19,21,22,23,29,41,42,51,52,61,62,63,64,92,99").Split(","c), _transactionCodeA.Value) >= 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Decides whether a range failure is reported. Without PSI ranges every failure is
        ''' reported. With them it is reported only when PSIRangeError confirms that the ratio
        ''' mesParm1 / mesParm2 is outside the PSI-specific range. Callers reach it only after a
        ''' positive limit test on mesParm2.
        ''' </summary>
        Private Function NotifyUserOrNot(ByVal checkType As CheckType, ByVal mesParm1 As Decimal, ByVal mesParm2 As Decimal, _
                                         ByVal cn8Key As String, ByVal limit As Decimal, _
                                         ByVal messages As ArrayList) As Boolean

            Dim notifyUser As Boolean
            Try
                If OverallContext.UsePsiRanges = False Then
                    notifyUser = True
                ElseIf PSIRangeError(cn8Key, mesParm1 / mesParm2, checkType) Then
                    notifyUser = True
                End If

                If notifyUser Then
                    Dim errorInfo As New DetailsRecord.ErrorInfo
                    errorInfo.ErrorType = checkType
                    ' The message parameters are the two measured numbers and the limit that was
                    ' crossed, in that order.
                    errorInfo.Values = New Object(2) {mesParm1, mesParm2, limit}

                    If messages IsNot Nothing Then
                        messages.Add(errorInfo)
                    End If
                    ' Net mass value checks point at NetMass; every other check type, including
                    ' the unit net mass checks, points at the statistical value when it is
                    ' mandatory and at the invoice value otherwise.
                    Select Case checkType
                        Case CheckType.MinNetMassValue, CheckType.MaxNetMassValue
                            _fieldInRangeError = "NetMass"
                        Case Else

                            If _statisticalValue IsNot Nothing AndAlso _statisticalValue.Mandatory Then
                                _fieldInRangeError = "StatisticalValue"
                            Else
                                _fieldInRangeError = "InvoiceValue"
                            End If
                    End Select
                End If

                Return notifyUser
            Catch e As Exception
                ' Wraps any failure with the check type, the two numbers and the goods code.
                Throw New EH.AppException(e, checkType, mesParm1, mesParm2, cn8Key)
            End Try
        End Function

        ''' <summary>
        ''' The result starts True, so a goods code missing from the PSI range cache still counts as
        ''' an error and the user is told.
        ''' </summary>
        Private Function PSIRangeError(ByVal cn8Key As String, ByVal value As Decimal, ByVal checkType As CheckType) As Boolean

            Try
                PSIRangeError = True
                Dim cItem As Caching.CacheItem = PsiContext.CcMinMaxRanges.Item(cn8Key)

                If cItem IsNot Nothing Then
                    Dim minMax As MinMaxRangesCacheObject = CType(cItem.Obj, MinMaxRangesCacheObject)

                    Select Case checkType
                        Case CheckType.MinUnitValue
                            ' Minimum checks need the ratio to be at least 0.0001 below the limit:
                            ' against a minimum of 10, a ratio of 9.9999 is an error and 9.99995
                            ' is not. Maximum checks need it 0.0001 above the limit and a nonzero
                            ' maximum.
                            PSIRangeError = value <= CType(minMax.MinUnitValue, Double) - 0.0001
                        Case CheckType.MaxUnitValue
                            PSIRangeError = (value >= CType(minMax.MaxUnitValue, Double) + 0.0001 AndAlso minMax.MaxUnitValue <> 0D)
                        Case CheckType.MinNetMassValue
                            PSIRangeError = value <= CType(minMax.MinNetMassValue, Double) - 0.0001
                        Case CheckType.MaxNetMassValue
                            PSIRangeError = (value >= CType(minMax.MaxNetMassValue, Double) + 0.0001 AndAlso minMax.MaxNetMassValue <> 0D)
                        Case CheckType.MinUnitNetMass
                            PSIRangeError = value <= CType(minMax.MinUnitNetMass, Double) - 0.0001
                        Case CheckType.MaxUnitNetMass
                            PSIRangeError = (value >= CType(minMax.MaxUnitNetMass, Double) + 0.0001 AndAlso minMax.MaxUnitNetMass <> 0D)
                    End Select
                End If
            Catch e As Exception
                Throw New EH.AppException(e, cn8Key, value, checkType)
            End Try
        End Function

        ''' <summary>
        ''' Accepts a two-letter prefix followed by twelve nines. Longer values are cut to 14
        ''' characters and written back to the field, so "DE999999999999X" becomes "DE999999999999".
        ''' "EL" passes, "GR" fails, and any other prefix passes only when it is in the year's
        ''' partner country list.
        ''' </summary>
        Private Function IsValidXX9Vat(ByVal field As Validation.EnumField) As Boolean

            Dim vatNumber As String = field.Value

            If vatNumber = Nothing OrElse vatNumber.Length < 14 Then Return False

            If vatNumber.Substring(2, 12) <> "999999999999" Then Return False

            If vatNumber.Length > 14 Then
                vatNumber = vatNumber.Substring(0, 14)
                field.Value = vatNumber
            End If

            Dim country As String = field.Value.Substring(0, 2).ToUpperInvariant

            Select Case country
                Case "EL"
                    Return True
                Case "GR"
                    Return False
                Case Else
                    Return HeaderContext.YearInfo.CcPartnerCountries.Contains(country)
            End Select


        End Function

        Private Function NoDealBrexit() As Boolean

            ' Models never count, so a GB VAT number in a model is not rejected on this ground.
            If IsLineModel Then Return False

            Dim listPartners As Caching.Cache = HeaderContext.YearInfo.CcPartnerCountries

            ' True only when the year's partner list has neither "GB" nor "XI".
            If listPartners.Contains("GB") OrElse listPartners.Contains("XI") Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Built lazily by ValPartnerCountry for goods codes starting "9930" and "9931". They copy
        ''' the partner list once and add one extra code, and stay with this record afterwards.
        ''' </summary>
        Private alt9930Cache As Caching.Cache
        Private alt9931Cache As Caching.Cache

        ''' <summary>
        ''' Set by ValOriginCountry for AT interactive editing; during import the same condition
        ''' becomes a check type code instead.
        ''' </summary>
        Private _NotOftenUsedCountry As Boolean

        Public Property NotOftenUsedCountry() As Boolean
            Get
                Return _NotOftenUsedCountry
            End Get
            Set(ByVal value As Boolean)
                _NotOftenUsedCountry = value
            End Set
        End Property


#End Region 'Validators

#Region "Specialized Validators and consts"

        Private Class ValPartnerVat
            Inherits Validation.EnumValidator

            ''' <summary>
            ''' Steps run in a fixed order: import cleanup, early exits that hide the field,
            ''' upper-casing, then either the empty rules or the checks on a filled value. Each
            ''' special rule returns before the general VAT check.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    ' During import, dots, spaces, hyphens, underscores, commas and tabs are
                    ' removed: "DE 123.456-789" becomes "DE123456789".
                    If Not String.IsNullOrEmpty(.Value) AndAlso line.ImportInProgress Then
                        .Value = .Value.Replace(".", String.Empty).Replace(" ", String.Empty).Replace("-", String.Empty).Replace("_", String.Empty).Replace(",", String.Empty).Replace(ControlChars.Tab, String.Empty)
                    End If
                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return
                    If line.ExBE3_MakeInvisibleCn899xx(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, line._SupportedTypes) Then Return

                    .Value = .Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                    If String.IsNullOrEmpty(.Value) Then '(before BE)
                        .Mandatory = .MandatoryByThreshold

                        ' An empty VAT is mandatory by threshold, except that transaction codes A
                        ' "1" with B "2" make it optional for periods before the threshold.
                        If line.TransactionCodeA?.Value = "1" AndAlso line.TransactionCodeB?.Value = "2" AndAlso line.HeaderContext.ReturnPeriod < "2025" Then ' 4th and 5th condition
                            .Mandatory = False
                        End If
                        MyBase.Evaluate(field)
                    Else
                        ' Reads the validity left by the previous evaluation: a value that was
                        ' invalid stays mandatory. Otherwise non-model lines follow the threshold.
                        .Mandatory = Not .IsValid OrElse (Not line._IsLineModel AndAlso .MandatoryByThreshold)

                        'Task: VAT_ON
                        If field.Value.StartsWith("GB", StringComparison.OrdinalIgnoreCase) Then
                            ' A GB number becomes invalid from the Brexit period when XI numbers
                            ' are in use, or whenever NoDealBrexit reports that the partner list
                            ' has neither GB nor XI.
                            If (OverallContext.UseXiVatNumbers AndAlso OverallContext.BrexitPeriod IsNot Nothing AndAlso line.HeaderContext.ReturnPeriod >= OverallContext.BrexitPeriod) OrElse line.NoDealBrexit Then
                                field.IsValid = False
                                .IsEmpty = False
                                Return
                            End If
                        End If

                        ' An XI number is invalid unless XI numbers are enabled and the return
                        ' period has reached the XI period.
                        If field.Value.StartsWith("XI", StringComparison.OrdinalIgnoreCase) Then
                            If OverallContext.UseXiVatNumbers = False OrElse OverallContext.XIPeriod Is Nothing OrElse line.HeaderContext.ReturnPeriod < OverallContext.XIPeriod Then
                                field.IsValid = False
                                .IsEmpty = False
                                Return
                            End If
                        End If

                        ' The BE rules that follow each accept or reject one value outright and
                        ' return, so VatCheck never sees these special numbers.
                        If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso
                           "QV999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase) Then

                            .IsValid = True
                            .IsEmpty = False
                            Return
                        End If

                        If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso
                           "QN999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase) AndAlso
                            line.HeaderContext.ReturnPeriod >= "2024" Then

                            .IsValid = True
                            .IsEmpty = False
                            Return

                        End If

                        ' In BE, any value still unresolved when A is "1" and B is "2" is
                        ' rejected; special numbers accepted above never reach this rule.
                        If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso
                            line.TransactionCodeA?.Value = "1" AndAlso line.TransactionCodeB?.Value = "2" Then ' 6th condition of the same ADR

                            .IsValid = False
                            .IsEmpty = False
                            Return
                        End If

                        If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso
                            "QT999999999999".Equals(.Value, StringComparison.OrdinalIgnoreCase) AndAlso
                            line.HeaderContext.ReturnPeriod >= "2024" Then

                            .IsValid = True
                            .IsEmpty = False
                            Return

                        End If

                        ' From the threshold period, BE also accepts any valid country prefix
                        ' followed by twelve nines, as IsValidXX9Vat checks.
                        If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso
                            line.HeaderContext.ReturnPeriod >= "2024" AndAlso line.IsValidXX9Vat(field) Then

                            .IsValid = True
                            .IsEmpty = False
                            Return

                        End If

                        ' Ordinary VAT numbers fall through to the general VAT check, which
                        ' accepts any VAT type.
                        .IsValid = VatCheck.Check(.Value, VatType.AnyVat, .IsEmpty)
                    End If
                End With
            End Sub
        End Class

        Private Class ValPartnerCountry
            Inherits Validation.EnumValidator


            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CI") Then Return

                    Dim vatField As Validation.EnumField = line._partnerVat

                    ' The country is taken from the VAT number when VAT changed, or when an import
                    ' line has no country. In BE a VAT ending in twelve nines is skipped, because
                    ' its prefix need not be a country.
                    If .IsInfluencedBy(vatField) OrElse (String.IsNullOrEmpty(.Value) AndAlso line.ImportInProgress) Then
                        If vatField IsNot Nothing AndAlso vatField.IsValid AndAlso Not vatField.IsEmpty Then
                            If OverallContext.MemberState <> Culture.EU.MemberState.BE OrElse Not vatField.Value.EndsWith("999999999999", StringComparison.OrdinalIgnoreCase) Then 'new PDS_1965 item1 condition 
                                .Value = IsoOfVat(vatField.Value)
                            End If
                        End If
                    End If

                    ' Numeric country codes from import files are converted to ISO only when the
                    ' field allows more than two characters.
                    If line.ImportInProgress AndAlso field.MaxLength > 2 Then
                        line.ConvertNumericToIso(.Value)
                    End If

                    .Value = .Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                    'START PDS PDS_4096 & PDS_4110
                    Dim CN8CodeXX99 As Validation.TextField = line._cN8Code

                    ' For a valid eight-digit goods code starting "9930" or "9931" the pick list
                    ' gains "QR" or "QV"; any other code resets it to the standard partner list,
                    ' so the extra entry disappears when the goods code changes.
                    If CN8CodeXX99 IsNot Nothing AndAlso CN8CodeXX99.IsValid AndAlso CN8CodeXX99.Value IsNot Nothing AndAlso CN8CodeXX99.Value.Length = 8 Then
                        ' PDS_4096
                        If CN8CodeXX99.Value.StartsWith("9930", StringComparison.OrdinalIgnoreCase) Then
                            If line.alt9930Cache Is Nothing Then
                                line.alt9930Cache = New Caching.Cache("PartnerCountries")
                                For Each item As Caching.CacheItem In line.HeaderContext.YearInfo.CcPartnerCountries
                                    line.alt9930Cache.Add(item)
                                Next
                                line.alt9930Cache.Add("QR", Localisation.ResourceManager.GetCaption("QR", "PartnerCountries"))
                            End If
                            field.PickList = line.alt9930Cache

                        ElseIf CN8CodeXX99.Value.StartsWith("9931", StringComparison.OrdinalIgnoreCase) Then
                            If line.alt9931Cache Is Nothing Then
                                line.alt9931Cache = New Caching.Cache("PartnerCountries")
                                For Each item As Caching.CacheItem In line.HeaderContext.YearInfo.CcPartnerCountries
                                    line.alt9931Cache.Add(item)
                                Next
                                line.alt9931Cache.Add("QV", Localisation.ResourceManager.GetCaption("QV", "PartnerCountries"))
                            End If
                            field.PickList = line.alt9931Cache

                        ElseIf field.PickList IsNot line.HeaderContext.YearInfo.CcPartnerCountries Then
                            field.PickList = line.HeaderContext.YearInfo.CcPartnerCountries
                        End If
                    Else
                        field.PickList = line.HeaderContext.YearInfo.CcPartnerCountries
                    End If
                    'END PDS PDS_4096

                    MyBase.Evaluate(field)

                    ' GB becomes invalid from the Brexit period. When that first condition is
                    ' false, XI is invalid before the XI period or when no XI period is set.
                    If OverallContext.BrexitPeriod IsNot Nothing AndAlso "GB".Equals(Strings.Utility.Left(field.Value, 2)) Then
                        If line.HeaderContext.ReturnPeriod >= OverallContext.BrexitPeriod Then field.IsValid = False
                    ElseIf "XI".Equals(Strings.Utility.Left(field.Value, 2)) Then
                        If OverallContext.XIPeriod Is Nothing OrElse line.HeaderContext.ReturnPeriod < OverallContext.XIPeriod _
                        Then
                            field.IsValid = False
                        End If
                    End If
                End With
            End Sub

            ''' <summary>
            ''' "EL" prefixes map to "GR" and other values keep their first two characters:
            ''' "FR12345678901" gives "FR". Values of two characters or fewer give an empty string.
            ''' </summary>
            Private Shared Function IsoOfVat(ByVal vat As String) As String

                If vat.Length > 2 Then
                    If vat.StartsWith("EL", StringComparison.OrdinalIgnoreCase) Then Return "GR"
                    Return vat.Substring(0, 2)
                Else
                    Return ""
                End If

            End Function
        End Class

        Private Class ValOriginCountry
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field

                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExDK4_NotForThisLineType(field, "UCI") Then Return
                    ' Checked before the import conversion and upper-casing, so for code 99500000
                    ' the field is hidden and its value left as it is.
                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    If line.ImportInProgress AndAlso field.MaxLength > 2 Then
                        line.ConvertNumericToIso(.Value)
                    End If

                    .Value = .Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                    If line.ExBE3_MakeInvisibleCn899xx(field) Then Return

                    MyBase.Evaluate(field)

                    ' XI and XU codes are invalid before their periods or when no period is set.
                    ' GB is invalid from the Brexit period, but only when the pick list offers
                    ' "XU" in its place.
                    Select Case Strings.Utility.Left(field.Value, 2)
                        Case "XI"
                            If OverallContext.XIPeriod Is Nothing OrElse (line.HeaderContext.ReturnPeriod < OverallContext.XIPeriod) Then
                                field.IsValid = False
                            End If
                        Case "XU"
                            If OverallContext.XUPeriod Is Nothing OrElse (line.HeaderContext.ReturnPeriod < OverallContext.XUPeriod) Then
                                field.IsValid = False
                            End If
                        Case "GB"
                            If OverallContext.BrexitPeriod IsNot Nothing AndAlso line.HeaderContext.ReturnPeriod >= OverallContext.BrexitPeriod AndAlso field.PickList.Contains("XU") Then
                                field.IsValid = False
                            End If
                    End Select

                    ' Reset on each evaluation, so the flag reflects only the current value.
                    line.NotOftenUsedCountry = False

                    ' For AT, a valid country on the year's not-often-used list that is not on the
                    ' list of accepted exceptions is flagged with its description: during import
                    ' as a check type code, otherwise through NotOftenUsedCountry.
                    If OverallContext.MemberState = Culture.EU.MemberState.AT AndAlso .IsValid Then
                        If line.HeaderContext.YearInfo.NotOftenUsedCountries.Contains(field.Value) _
                            AndAlso Not OverallContext.NotOftenUsedButUsedCountries.Contains(field.Value) Then

                            Dim check As String = field.PickList(field.Value).Description

                            If line.ImportInProgress Then
                                line.CheckTypeCode = CheckType.NotOftenUsedCountry
                                line.CheckTypeValues = New Object(0) {check}
                            Else
                                line.NotOftenUsedCountry = True
                            End If
                        End If
                    End If
                End With
            End Sub
        End Class

        Private Class ValTransactionCodeA
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CI") Then Return
                    If line.ExAT1_MakeInvisibleSPlist(field) Then Return
                    ' Runs before the 9950 and 9960 tests, so in BE code 99450000 sets A to "6"
                    ' even when the field is then hidden.
                    line.ExBE1_Handle9945(field)


                    'PDS_1790

                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    If line.Test9960(.Visible, line.HeaderContext) Then Return

                    ' Upper-cased before the base check, so that letters in codes match the pick
                    ' list keys.
                    .Value = field.Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                    MyBase.Evaluate(field)

                End With
            End Sub
        End Class
        Private Class valTransactionCodeB
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CI") Then Return


                    'PDS_1790
                    If line.Test9950(.Visible, line.HeaderContext) Then Return
                    If line.Test9960(.Visible, line.HeaderContext) Then Return

                    ' The combined key is A followed by B, so A "1" and B "1" give "11", the form
                    ' used as keys in ccTransactionCodeAB. FR may rewrite both fields in
                    ' ExFR4_ConvertNOTCodes.
                    Dim abCode As String = String.Concat(line._transactionCodeA.Value, .Value)
                    line.ExFR4_ConvertNOTCodes(abCode)

                    ' During import only validity is decided: the combined key must exist, and the
                    ' A code must itself be valid.
                    If line.ImportInProgress Then

                        If line.TransactionCodeA.IsValid Then
                            .IsValid = line.ccTransactionCodeAB.Contains(abCode)
                            If Not .IsValid Then
                                ' When the combination is missing but the A entry carries no
                                ' associated object, B is accepted as valid and emptied.
                                Dim refContent As Caching.CacheItem = line.ccTransactionCodeA(line._transactionCodeA.Value)
                                If refContent IsNot Nothing AndAlso refContent.Obj Is Nothing Then
                                    .IsValid = True
                                    .Value = String.Empty
                                End If
                            End If
                        Else
                            .IsValid = False
                        End If
                    Else
                        ' Interactively the B list is rebuilt whenever another field caused this
                        ' evaluation; a change to B alone keeps the list.
                        If .InfluencedBy IsNot field Then
                            line.ccTransactionCodeB.Clear()

                            If line._transactionCodeA.IsValid AndAlso Not line._transactionCodeA.IsEmpty Then
                                ' Keeps the AB entries whose key starts with the A code and adds
                                ' each under its Description; LastUpdated is raised so that bound
                                ' controls see the list changed.
                                For Each item As Caching.CacheItem In line.ccTransactionCodeAB
                                    If item.Key.StartsWith(line._transactionCodeA.Value, StringComparison.OrdinalIgnoreCase) Then
                                        line.ccTransactionCodeB.Add(item.Description, New Caching.CacheItem(item.Description, item.Extra))
                                    End If
                                Next
                                line.ccTransactionCodeB.Refresh()
                                line.ccTransactionCodeB.LastUpdated += 1
                                ' A single remaining B option is chosen automatically, but only
                                ' when another field caused this evaluation.
                                If .InfluencedByOther AndAlso line.ccTransactionCodeB.Count = 1 Then
                                    .Value = line.ccTransactionCodeB.FirstItem.Key
                                End If
                            End If
                        End If

                        .PickList = line.ccTransactionCodeB
                        ' B is shown only when A leaves at least one option, so an A code without
                        ' subcodes hides it.
                        .Visible = (.PickList.Count > 0)

                        MyBase.Evaluate(field)
                    End If
                End With
            End Sub
        End Class
        Private Class ValTransportMode
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return


                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    If line.Test9960(.Visible, line.HeaderContext) Then Return

                    If line.ExBE2_MakeInvisibleCn89945(field) Then Return

                    MyBase.Evaluate(field)

                    ' Port options depend on the mode, so after the base check the port list is
                    ' rebuilt interactively. It is emptied first, so an invalid mode leaves no
                    ' ports and valPort hides the field.
                    If line._port IsNot Nothing AndAlso Not line.ImportInProgress Then
                        Dim ccPorts As Caching.Cache = line.ccApplicablePorts

                        ccPorts.Clear()

                        If field.IsValid Then
                            ' A national port belongs to a mode when its Extra equals the mode
                            ' value; the filtered list keeps key and description only.
                            For Each port As Caching.CacheItem In line.ccNationalPorts
                                If port.Extra = field.Value Then
                                    ccPorts.Add(port.Key, New Caching.CacheItem(port.Key, port.Description))
                                End If
                            Next
                            ccPorts.Refresh()
                            ccPorts.LastUpdated += 1
                        End If
                    End If
                End With
            End Sub
        End Class
        Private Class valPort
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    If line._transportMode Is Nothing Then
                        field.Visible = False
                        Return
                    End If

                    Dim id As String
                    ' Modes "1", "4" and "8" map to the seaport, airport and inland port
                    ' requirements; any other mode hides the port.
                    Select Case line._transportMode.Value
                        Case "1"
                            id = "Seaport"
                        Case "4"
                            id = "Airport"
                        Case "8"
                            id = "InlandPort"
                        Case Else
                            id = ""
                    End Select

                    If id <> "" Then
                        Dim req As FieldRequirement = line.HeaderContext.ThresholdCategory.FieldRequirement(id)
                        field.Mandatory = req.Mandatory
                        ' The port's length and caption follow the requirement of the matching
                        ' port type, with the length read from the year's field length list.
                        field.MaxLength = Convert.ToInt32(line.HeaderContext.YearInfo.CcFieldLengths.Item(id).Description, System.Globalization.CultureInfo.InvariantCulture)
                        field.Caption = Formatters.LookupFieldName(id)
                    Else
                        field.Visible = False
                    End If

                    If line.ImportInProgress Then
                        ' During import validity comes from the national list with the mode in
                        ' front, so mode "4" with port "ABC" is looked up as "4ABC". This runs
                        ' even when the field was just hidden.
                        .IsValid = line.ccNationalPorts.Contains(line._transportMode.Value & .Value)
                    Else
                        .PickList = line.ccApplicablePorts
                        .Visible = (.PickList.Count > 0)

                        MyBase.Evaluate(field)
                    End If
                End With
            End Sub
        End Class
        Private Class valRegion
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    ' PT very detailed returns and BE keep the region for code 99500000 by
                    ' skipping Test9950; BE also skips Test9960 on the next line.
                    If Not ExPT1_RequireRegionFor9950(line) AndAlso Not ExBE3_RequireRegionFor9950() AndAlso line.Test9950(.Visible, line.HeaderContext) Then Return
                    If OverallContext.MemberState <> Culture.EU.MemberState.BE AndAlso line.Test9960(.Visible, line.HeaderContext) Then Return

                    'PDS_4051 
                    If line.ImportInProgress AndAlso OverallContext.MemberState <> Culture.EU.MemberState.FR Then
                        ' Import gets the same region default that LoadLineData applies, here also
                        ' for models, and FR is again excluded.
                        If .Value = "" OrElse .Value = "0" Then
                            If line.HeaderContext.YearInfo.UseRegion Then
                                .Value = line.PsiContext.DefaultNationalRegion
                            End If
                        End If
                    End If

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class
        Private Class ValDeliveryTerms
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    ' In BE, delivery terms are hidden for code 99450000 when the year's
                    ' transaction A list offers "6"; the condition does not read the line's own A
                    ' value.
                    If line.ExBE1_MakeInvisibleCode9945(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return
                    If line.Test9960(.Visible, line.HeaderContext) Then Return

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class
        Private Class ValLocationId
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class
        Private Class ValLocationDescription
            Inherits Validation.TextValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    ' The location description only makes sense with a valid location id, so an
                    ' invalid id hides it without running the base check.
                    If line._locationId IsNot Nothing Then
                        If Not line._locationId.IsValid Then
                            .Visible = False
                            Return
                        End If
                    End If

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class



        Private Class ValDeliveryFreeText
            Inherits Validation.TextValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return

                    ' The free text is shown only for delivery terms "XXX"; for any other terms it
                    ' is hidden and not validated.
                    If line._deliveryTerms.Value = "XXX" Then
                        .Visible = True
                    Else
                        .Visible = False
                        Return
                    End If

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class

        Private Class ValPsiGoodsCode
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    ' When the user changes CN8 or the additional code, the PSI code is cleared so
                    ' that it cannot contradict the manual entry; during import it is kept.
                    If .IsInfluencedBy(line._cN8Code) OrElse .IsInfluencedBy(line._additionalCode) Then
                        If Not line.ImportInProgress Then
                            .Value = String.Empty
                        End If
                    End If

                    MyBase.Evaluate(field)
                End With
            End Sub

        End Class

        Private Class ValGoodsCode
            Inherits Validation.TextValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
                With field
                    ' Runs the base text check first; the logic below then overrides validity,
                    ' emptiness and mandatory state.
                    MyBase.Evaluate(field)
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    Dim yearContextForPrevious As MsYearContext = Nothing
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    ' When the code is skipped as unsupported for this line type, the
                    ' transposition status is cleared so that no stale notice stays.
                    If line.ExDK4_NotForThisLineType(field, "CI123") Then
                        line._transpositionStatus = Nothing
                        Return
                    End If

                    ' In BE, transaction A "6" forces code 99450000 before the code is analysed.
                    line.ExBE1_HandleNoTA6(field)

                    ' A valid PSI code supplies the CN8 code from its Description when PSI changed
                    ' or during import.
                    If .IsInfluencedBy(line._psiGoodsCode) OrElse line.ImportInProgress Then
                        Dim PsiGoodsCode As Validation.EnumField = line._psiGoodsCode

                        If PsiGoodsCode.IsValid AndAlso Not PsiGoodsCode.IsEmpty Then
                            field.Value = line.ccPsiGoodsCodes(PsiGoodsCode.Value).Description
                        End If
                    End If

                    ' An empty code is valid only when not mandatory by threshold, and the goods
                    ' code properties are cleared, which hides supplementary units.
                    If String.IsNullOrEmpty(.Value) Then
                        .Mandatory = .MandatoryByThreshold
                        .IsValid = Not .Mandatory
                        .IsEmpty = True
                        line.Cn8CodeProperties = Nothing
                    ElseIf Utility.HandleChapter98Code(field, line.HeaderContext.YearInfo.CcChapter98Codes) Then
                        If field.Value.StartsWith("993", StringComparison.OrdinalIgnoreCase) Then
                            ' For a "993" code, characters 5 and 6 decide the properties flag:
                            ' "99302799" gives "27" and so True.
                            Dim addCode As Boolean = (field.Value.Substring(4, 2) = "27")
                            line.Cn8CodeProperties = New Cn8CodeCacheObject("ZZZ", addCode, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, False, False)
                            ' Marks the partner country as influenced when the user edits this
                            ' code or during import, so ValPartnerCountry swaps in the 9930 or
                            ' 9931 list.
                            If (field.InfluencedBy Is field OrElse line.ImportInProgress) AndAlso line._partnerCountry IsNot Nothing Then line._partnerCountry.Influenced = True
                        Else
                            line.Cn8CodeProperties = New Cn8CodeCacheObject("ZZZ", False, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, False, False)
                        End If
                    Else
                        ' Unknown codes in a model are also looked up in the previous year's list,
                        ' so older model codes stay valid.
                        Dim item As Caching.CacheItem = line.ccGoodsCode(field.Value)
                        'load lookup only if nothing found in cache
                        If item Is Nothing AndAlso line.IsLineModel Then
                            'lookup previous year
                            yearContextForPrevious = OverallContext.YearContext(line.HeaderContext.Year - 1)
                            If yearContextForPrevious IsNot Nothing Then
                                item = yearContextForPrevious.CcCN8GoodsCodes(field.Value)
                            End If
                        End If
                        If item IsNot Nothing Then
                            .IsValid = True
                            .IsEmpty = False
                            line.Cn8CodeProperties = CType(item.Obj, Cn8CodeCacheObject)
                        Else
                            .IsValid = False
                            ' An unknown code shorter than eight characters counts as empty, so a
                            ' partly typed code reads as not entered rather than as an entered
                            ' wrong value.
                            .IsEmpty = (.Value.Length < 8)
                            line.Cn8CodeProperties = Nothing
                        End If
                        ' For lines the code is always mandatory; for models only while the code
                        ' is invalid.
                        .Mandatory = Not .IsValid OrElse Not line._IsLineModel
                    End If

                    ' Transposition is checked only for enabled, non-empty codes; otherwise any
                    ' earlier status is cleared.
                    If .Enabled AndAlso Not .IsEmpty Then
                        CheckTransposition(line, field)
                    Else
                        line._transpositionStatus = Nothing
                    End If
                End With
            End Sub
            '_______________________________________________________________________________
            '
            'Name:      CheckTransposition
            'Purpose:   Determines the reaction due to the Transposition status
            '_______________________________________________________________________________
            Private Shared Sub CheckTransposition(ByVal line As LineRecord, ByVal field As Validation.TextField)

                ' Works from the previous year's CN8 list. Without a previous year or an entry
                ' there, the status and replaced code stay Nothing.
                Dim yc As MsYearContext = OverallContext.YearContext(line.HeaderContext.Year - 1)
                Dim cn8Code As String = line._cN8Code.Value

                line._transpositionStatus = Nothing
                line.TranspositionReplacedCode = Nothing
                If yc Is Nothing Then Return
                Dim item As Caching.CacheItem = yc.CcCN8GoodsCodes(cn8Code)
                If item Is Nothing Then Return
                Dim o As Cn8CodeCacheObject = CType(item.Obj, Cn8CodeCacheObject)
                Dim transposition As ArrayList = o.Transposition
                If o Is Nothing Then Return
                ' With no transposition list, the code was carried over unchanged. The status only
                ' flags a changed unit qualifier and puts the previous year's qualifier in
                ' TranspositionReplacedCode.
                If transposition Is Nothing Then
                    'D) Notify user if qualifier has changed, but only once
                    Dim newQualifier As String = Nothing

                    Dim check As Boolean = True

                    newQualifier = o.UnitQualifier 'qualifier of the code in the previous year

                    If line.Cn8CodeProperties IsNot Nothing AndAlso line.Cn8CodeProperties.UnitQualifier <> newQualifier Then
                        If check Then
                            'Once only for the first record
                            line._transpositionStatus = "ChangedQualifier"
                            line._transpositionReplacedCode = newQualifier
                        End If
                    End If

                ElseIf CN8.Browser.Instance IsNot Nothing Then

                    'B) Reuse for code for 2006, for later ask replacement

                    If field.IsValid AndAlso Not transposition.Contains(field.Value) Then
                        ' For lines the current valid code is added to the list held by the
                        ' previous year's cache object, so later lines see it there. Models work
                        ' on a clone instead.
                        If Not line._IsLineModel Then

                            transposition.Add(field.Value)
                        Else
                            'Actions on Line Model records must not change other objects
                            transposition = CType(transposition.Clone(), ArrayList)
                            transposition.Add(field.Value)
                        End If
                    End If

                    ' With exactly one successor and an invalid current code, the code is replaced
                    ' by that successor. The old code is kept in TranspositionReplacedCode and the
                    ' properties are read from the current year's cache.
                    If transposition.Count = 1 Then
                        If Not field.IsValid Then
                            'A) Replace with the most recent code.
                            line.TranspositionReplacedCode = field.Value
                            'write new Code
                            field.Value = transposition(0).ToString
                            field.IsValid = True
                            line._transpositionStatus = "OldCn8CodeReplaced"
                            line.Cn8CodeProperties = CType(line.ccGoodsCode.Obj(field.Value), Cn8CodeCacheObject)
                        End If
                    Else
                        ' With several entries, a valid code is marked as reused and an invalid
                        ' one as code of last year; the list is exposed through TranspositionList
                        ' so the user can choose.
                        If field.IsValid Then
                            'No replacement for this code.
                            line._transpositionStatus = "ReusedCode"
                        Else
                            'C) Fill with the most recent code.
                            line._transpositionStatus = "CodeOfLastYear"
                        End If

                        line._transpositionList = transposition
                    End If
                End If
            End Sub

        End Class

        Private Class valAdditionalCode
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    ' A valid PSI code supplies the additional code when the PSI code changed or
                    ' during import.
                    If .IsInfluencedBy(line._psiGoodsCode) OrElse line.ImportInProgress Then
                        Dim psiCode As Validation.EnumField = line._psiGoodsCode
                        If psiCode.IsValid AndAlso Not psiCode.IsEmpty Then
                            Dim item As Caching.CacheItem = line.ccPsiGoodsCodes(psiCode.Value)
                            If item IsNot Nothing Then .Value = CType(item.Obj, PsiGoodsCodeCacheObject).AdditionalCode
                        End If
                    End If

                    ' Import validity is checked against the full list. When Partial returns an
                    ' empty string for the CN8 code, the field counts as valid and is hidden. An
                    ' empty value is valid unless a "*" entry marks the code as needing one.
                    If line.ImportInProgress Then 'important to be run like this, otherwise value of some lines will be removed
                        If line.ccAdditionalGoodsCodes.Partial(line._cN8Code.Value, True) = String.Empty Then
                            .IsValid = True
                            .Visible = False
                        ElseIf .Value Is Nothing OrElse .Value = String.Empty Then 'if cn8addcode is empty check if there is an entry based on empty addcode '*'   'FR_174
                            .IsValid = Not line.ccAdditionalGoodsCodes.Contains(String.Concat(line._cN8Code.Value, "*"))
                            .Visible = True
                        Else
                            ' A filled value must exist as goods code plus additional code, so
                            ' "12345678" with "A1" is looked up as "12345678A1".
                            .IsValid = line.ccAdditionalGoodsCodes.Contains(String.Concat(line._cN8Code.Value, .Value))
                            .Visible = True
                        End If

                    Else
                        ' Interactively the pick list is rebuilt whenever another field caused
                        ' this evaluation; a change to the additional code alone keeps it.
                        If .InfluencedBy IsNot field Then
                            line.ccCurrentAddGoodsCodes.Clear()

                            Dim AddGoodsCodeCache As Caching.Cache = line.ccAdditionalGoodsCodes ' full list: cn8Code + addcode
                            If line.CN8Code IsNot Nothing AndAlso line.CN8Code.IsValid AndAlso Not line.CN8Code.IsEmpty Then
                                ' For a model whose goods code is missing from this year's list,
                                ' the previous year's additional codes are offered when that year
                                ' exists.
                                If line.IsLineModel AndAlso line.CN8Code.IsValid AndAlso Not line.ccGoodsCode.Contains(line.CN8Code.Value) Then
                                    Dim yearContextForPrevious As MsYearContext = Nothing
                                    'load lookup only if nothing found in cache
                                    'lookup previous year
                                    yearContextForPrevious = OverallContext.YearContext(line.HeaderContext.Year - 1)
                                    If yearContextForPrevious IsNot Nothing Then
                                        AddGoodsCodeCache = yearContextForPrevious.CcAdditionalGoodsCodes
                                    End If
                                End If
                                ' Keeps entries whose key starts with the goods code, leaving out
                                ' the "*" marker; each is added under its Description.
                                For Each item As Caching.CacheItem In AddGoodsCodeCache
                                    If item.Key.StartsWith(line.CN8Code.Value) AndAlso item.Description <> "*" Then ' filtered list only consistent addcodes
                                        line.ccCurrentAddGoodsCodes.Add(item.Description, New Caching.CacheItem(item.Description, item.Extra))
                                    End If
                                Next
                            End If
                            line.ccCurrentAddGoodsCodes.Refresh()
                            line.ccCurrentAddGoodsCodes.LastUpdated += 1
                        End If

                        ' Mandatory for lines exactly when the full list holds the goods code
                        ' followed by "*"; the field is shown only when it has options.
                        .Mandatory = Not line.IsLineModel AndAlso line.ccAdditionalGoodsCodes.Contains(String.Concat(line._cN8Code.Value, "*")) ' mandatory= exist applicable add code (not null or *)
                        .PickList = line.ccCurrentAddGoodsCodes
                        .Visible = (.PickList.Count > 0)
                        MyBase.Evaluate(field)
                    End If
                End With
            End Sub
        End Class

        Private Class ValServiceCode
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                Dim line As LineRecord = CType(field.InfluenceGroup, LineRecord)
                ' Service codes apply only to line types U and 4 as passed here.
                If line.ExDK4_NotForThisLineType(field, "U4") Then Return

                MyBase.Evaluate(field)

                If field.IsValid Then
                    ' The chosen code's Extra sets the shared state: "A" expenditure only, "D"
                    ' income only, "S" stock, "T" transaction; any other or missing Extra means
                    ' both. An invalid code makes the state undefined.
                    Select Case field.PickList(field.Value)?.Extra
                        Case "A"
                            line._serviceCodeState = eServiceCodeState.eExpenditureOnly
                        Case "D"
                            line._serviceCodeState = eServiceCodeState.eIncomeOnly
                        Case "S"
                            line._serviceCodeState = eServiceCodeState.eStockCode
                        Case "T"
                            line._serviceCodeState = eServiceCodeState.eTransactionCode
                        Case Else
                            line._serviceCodeState = eServiceCodeState.eBoth
                    End Select
                Else
                    line._serviceCodeState = eServiceCodeState.eUndefined
                End If
            End Sub
        End Class


        Public ReadOnly Property ChapterNotLoaded() As Boolean

            Get
                ' Answers False during import or when there is no goods code, so chapter notices
                ' are produced only while editing.
                If _cN8Code Is Nothing OrElse ImportInProgress Then
                    Return False
                End If
                ' load chapters if needed
                Try
                    ' Only a valid code of at least eight characters is checked; chapters "98" and
                    ' above always count as loaded.
                    If (Not (_cN8Code.IsValid)) OrElse (_cN8Code.Value Is Nothing) OrElse (_cN8Code.Value.Length < 8) Then
                        Return False
                    End If

                    ' must check IsValid because PsiForm can show GoodsCodes outside selected chapters

                    If _cN8Code.Value.Substring(0, 2) >= "98" Then Return False

                    ' The selected chapters are loaded on first use. A failed load reports a
                    ' missing chapter. Afterwards the answer is whether the first two digits, for
                    ' example "01" of "01012100", are missing from the selection.
                    If CN8.XmlLoadSave.SelectedChapters Is Nothing Then
                        If Not CN8.XmlLoadSave.LoadSelectedChapters Then Return True
                        Return Not CN8.XmlLoadSave.SelectedChapters.Contains(Strings.Utility.Left(_cN8Code.Value, 2))
                    Else
                        Return Not CN8.XmlLoadSave.SelectedChapters.Contains(Strings.Utility.Left(_cN8Code.Value, 2))
                    End If
                Catch e As Exception
                    EH.Handler.Report(e)
                    If EH.Handler.IsCritical(e) Then Throw
                End Try
            End Get
        End Property

        Private Class ValDescription
            Inherits Validation.TextValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CIU") Then Return
                    ' Consultation mode disables the field before any branch can enable it again.
                    .Enabled = Not line.ConsultOnly

                    ' With a service code and no goods code the description mirrors the service
                    ' code's description, cut to 140 characters, and cannot be edited.
                    If line._serviceCode IsNot Nothing AndAlso line._cN8Code Is Nothing Then
                        'Portugal
                        .Enabled = False
                        If line._serviceCode.IsValid Then
                            .Value = Strings.Utility.Left(line._serviceCode.PickList(line._serviceCode.Value).Description, 140)
                        Else
                            .Value = String.Empty
                        End If

                    Else 'all except portugal

                        Dim genericDesc As String = String.Empty
                        Dim descFound As Boolean

                        If line._psiGoodsCode IsNot Nothing Then
                            ' The PSI code's description is taken when PSI changed, when a valid
                            ' PSI code meets an empty description, or during import.
                            If .IsInfluencedBy(line._psiGoodsCode) OrElse line._psiGoodsCode.IsValid AndAlso Not line._psiGoodsCode.IsEmpty AndAlso String.IsNullOrEmpty(.Value) OrElse line.ImportInProgress Then

                                Dim PsiGoodsCode As Validation.EnumField = line._psiGoodsCode

                                If PsiGoodsCode.IsValid AndAlso Not PsiGoodsCode.IsEmpty Then
                                    Dim descItem As PsiGoodsCodeCacheObject = CType(line.ccPsiGoodsCodes(PsiGoodsCode.Value).Obj, PsiGoodsCodeCacheObject)


                                    genericDesc = descItem.GoodsDescription


                                    ' With no stored description, a marker plus the CN8 code is
                                    ' used when descriptions are copied, which
                                    ' LookupGoodsCodeDescription turns into the browser text.
                                    ' Otherwise the PSI code itself is used when the description
                                    ' is optional.
                                    If genericDesc.Length = 0 Then

                                        If line.HeaderContext.YearInfo.CopyGoodsDescription Then
                                            genericDesc = (ChrW(8225) & descItem.CN8Code)
                                        ElseIf Not line._goodsDescription.Mandatory Then
                                            genericDesc = descItem.PsiGoodsCode
                                        End If
                                    End If

                                    ' HasChanges is kept when the description is not stored, since
                                    ' a derived value alone should not mark the line as modified.
                                    Dim tmp As Boolean = line.HasChanges
                                    .Value = LookupGoodsCodeDescription(genericDesc, line.HeaderContext.Year)
                                    descFound = True
                                    If Not line._cn8DescriptionSaved Then line.HasChanges = tmp
                                End If
                            End If
                        End If

                        ' With copied descriptions, an empty value during import or a change from
                        ' another field fills it first from a visible valid additional code, then
                        ' from the CN8 browser.
                        If line.HeaderContext.YearInfo.CopyGoodsDescription Then 'DK 2005

                            If ((.Value Is Nothing OrElse .Value.Length = 0) AndAlso line.ImportInProgress) OrElse .InfluencedByOther Then

                                If genericDesc.Length = 0 AndAlso line._additionalCode IsNot Nothing Then
                                    Dim addCode As Validation.EnumField = line._additionalCode

                                    If addCode.Visible AndAlso addCode.IsValid AndAlso Not addCode.IsEmpty Then
                                        genericDesc = line.ccCurrentAddGoodsCodes(addCode.Value).Description
                                        .Value = genericDesc
                                    End If
                                End If

                                If genericDesc.Length = 0 Then
                                    If line._cN8Code.IsValid AndAlso Not String.IsNullOrEmpty(line._cN8Code.Value) Then
                                        ' The browser is asked only when the description is stored
                                        ' or while editing. During an import with unstored
                                        ' descriptions it is not asked, and the description is
                                        ' derived later.
                                        If line._cn8DescriptionSaved OrElse (Not line.ImportInProgress) Then
                                            .Value = CN8.Browser.Description(line._cN8Code.Value, line.HeaderContext.Year, True)
                                        End If
                                        ' A missing description for a code below chapter "98" is
                                        ' recorded as chapter not loaded, unless another check
                                        ' type is already pending.
                                        If .Value Is Nothing AndAlso line.CheckTypeCode = 0 AndAlso line._cN8Code.Value.Substring(0, 2) < "98" Then
                                            line.CheckTypeCode = CheckType.Cn8ChapterNotLoaded
                                            line.CheckTypeValues = New Object(0) {line._cN8Code.Value}
                                        End If
                                    Else
                                        .Value = String.Empty 'PDS_795
                                    End If
                                End If
                            End If
                        End If

                        If line.HeaderContext.YearInfo.CopyGoodsDescription Then

                            ' With copied descriptions the field is disabled while the goods code
                            ' or additional code is valid, or when there is no additional code
                            ' field.
                            If line._cN8Code.IsValid OrElse line._additionalCode Is Nothing OrElse line._additionalCode.IsValid Then
                                .Enabled = False
                                ' A disabled empty description is filled from the browser without
                                ' changing HasChanges, so opening a line does not mark it as
                                ' edited.
                                If Not descFound AndAlso Not line._cn8DescriptionSaved AndAlso String.IsNullOrEmpty(.Value) AndAlso line._cN8Code.IsValid AndAlso Not String.IsNullOrEmpty(line._cN8Code.Value) Then
                                    Dim tmp As Boolean
                                    tmp = line.HasChanges

                                    .Value = CN8.Browser.Description(line._cN8Code.Value, line.HeaderContext.Year, True)
                                    line.HasChanges = tmp
                                End If
                            End If
                        End If

                        ' Imported descriptions are cut to 140 characters, the same limit as the
                        ' service code description.
                        If line.ImportInProgress AndAlso .Value IsNot Nothing AndAlso .Value.Length > 140 Then 'PDS11-6231
                            .Value = .Value.Substring(0, 140)
                        End If

                        'AT CODE
                        If OverallContext.MemberState = Culture.EU.MemberState.AT Then 'Code starting with 99 must not be shown as missing chapter.
                            ' AT ignores the chapter flag set above and decides again through
                            ' ChapterNotLoaded, which excludes chapters "98" and higher.
                            If line.CheckTypeCode = CheckType.Cn8ChapterNotLoaded Then line.CheckTypeCode = CheckType.Undefined
                            If line.ChapterNotLoaded Then
                                line.CheckTypeCode = CheckType.Cn8ChapterNotLoaded
                                line.CheckTypeValues = New Object(0) {line._cN8Code.Value}
                            End If
                        End If

                        ' Elsewhere the chapter notice is withdrawn once a description exists, or
                        ' for codes starting "98" or "99".
                        If OverallContext.MemberState <> Culture.EU.MemberState.AT Then
                            If line.CheckTypeCode = CheckType.Cn8ChapterNotLoaded Then
                                If .Value IsNot Nothing OrElse line._cN8Code.Value.StartsWith("98", StringComparison.OrdinalIgnoreCase) OrElse line._cN8Code.Value.StartsWith("99", StringComparison.OrdinalIgnoreCase) Then
                                    line.CheckTypeCode = CheckType.Undefined
                                End If
                            End If
                        End If

                    End If

                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class

        Private Class valFormulaName
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    ' Without formulas the field is hidden and no formula is used for the
                    ' statistical value.
                    If line.ccStatisticalFormulas.Count = 0 Then
                        .Visible = False
                        line.StatisticalFormula = ""
                    Else

                        .Visible = True
                        MyBase.Evaluate(field)

                        If .IsValid AndAlso Not .IsEmpty Then
                            Dim oldFormula As String = line.StatisticalFormula
                            line.StatisticalFormula = line.ccStatisticalFormulas(.Value).Extra
                            ' When the formula text changes, the stored answers for free variables
                            ' D and E are cleared so that ApplyFormula asks again.
                            If oldFormula <> line.StatisticalFormula Then
                                line._freeVarValue = Nothing
                                line._freeVarEValue = Nothing
                            End If
                        Else
                            line.StatisticalFormula = ""
                        End If
                    End If
                End With

            End Sub
        End Class

        Private Class valFactorName
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    ' HasChanges is recorded on entry so that derived changes to the factor can be
                    ' undone below.
                    Dim changes As Boolean = line.HasChanges
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return
                    If line.Test9960(.Visible, line.HeaderContext) Then Return
                    If line.ExBE2_MakeInvisibleCn89945(field) Then Return

                    ' A visible PSI code sets the factor name when PSI changed, during import or
                    ' on forced evaluation. Both manual flags are cleared so the factor may
                    ' convert again.
                    If line._psiGoodsCode IsNot Nothing AndAlso line._psiGoodsCode.Visible Then
                        If field.IsInfluencedBy(line._psiGoodsCode) OrElse line.ImportInProgress OrElse line.ForcedEvaluation Then
                            Dim psiCode As Validation.EnumField = line._psiGoodsCode

                            If psiCode.IsValid AndAlso Not psiCode.IsEmpty Then
                                .Value = CType(line.ccPsiGoodsCodes.Obj(psiCode.Value), PsiGoodsCodeCacheObject).FactorName
                                line._manualNetmass = False
                                line._manualQualifier = False
                                line.HasChanges = changes
                            End If
                        End If
                    End If

                    ' During import an empty factor gives a factor of 0. A named factor counts
                    ' only when it exists and its unit qualifier matches the goods code's;
                    ' otherwise the name is dropped and the field stays valid with factor 0.
                    If line.ImportInProgress Then
                        If .Value = String.Empty Then
                            .IsEmpty = True
                            .IsValid = True
                            line.NetMassFactor = 0.0#
                        Else
                            .IsEmpty = False
                            Dim item As Caching.CacheItem = line.ccNetMassFactors(.Value)
                            If item IsNot Nothing AndAlso line.Cn8CodeProperties IsNot Nothing Then
                                Dim factor As NetMassFactorCacheObject = CType(item.Obj, NetMassFactorCacheObject)
                                If factor.UnitQualifier = line.Cn8CodeProperties.UnitQualifier Then
                                    line.NetMassFactor = factor.Factor
                                    .IsValid = True
                                Else
                                    .Value = Nothing
                                    .IsEmpty = True
                                    .IsValid = True
                                    line.NetMassFactor = 0.0#
                                End If

                            Else
                                .Value = Nothing
                                .IsEmpty = True
                                .IsValid = True
                                line.NetMassFactor = 0.0#
                            End If
                        End If
                    Else
                        ' A new goods code clears the factor, since the old factor may carry a
                        ' different unit qualifier.
                        If field.IsInfluencedBy(line._cN8Code) Then .Value = ""


                        ' The applicable list is rebuilt before the base check, so validity is
                        ' judged against factors for the current unit qualifier.
                        line.CreateApplicableFactorCache()
                        MyBase.Evaluate(field)

                        ' The field is hidden when no factor fits the unit qualifier; a valid
                        ' choice copies its factor into NetMassFactor.
                        If line.ccApplicableFactors.Count = 0 Then
                            .Visible = False
                            line.NetMassFactor = 0.0#
                        Else
                            .Visible = True
                            If .IsValid AndAlso Not .IsEmpty Then
                                line.NetMassFactor = CType(line.ccApplicableFactors(.Value).Obj, NetMassFactorCacheObject).Factor
                            Else
                                ' An invalid or empty choice is dropped as valid and empty, and
                                ' HasChanges is restored, because clearing a derived value is not
                                ' a user edit.
                                .Value = Nothing
                                .IsEmpty = True
                                .IsValid = True
                                line.HasChanges = changes
                                line.NetMassFactor = 0.0#
                            End If
                        End If
                        ' Clearing both manual flags lets the next net mass or unit edit drive the
                        ' other through the new factor.
                        line.AllowFactorCalculation()
                    End If
                End With


            End Sub


        End Class

        Private Class ValSupplementaryUnits
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CI") Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return
                    If line.Test9960(.Visible, line.HeaderContext) Then Return
                    If line.ExBE2_MakeInvisibleCn89945(field) Then Return

                    'Show SupplementaryUnits only if CN8 is shown and UnitQualifier is set
                    If line.ImportInProgress AndAlso Not line._cN8Code.IsValid AndAlso .Value <> 0 Then
                        ' During import a nonzero value with an invalid goods code stays visible,
                        ' so it is still validated.
                        .Visible = True

                    ElseIf Not line._cN8Code.Visible OrElse line.Cn8CodeProperties Is Nothing Then
                        ' Units are hidden when the goods code is hidden or has no properties, or
                        ' when its qualifier is "ZZZ" or "-", and such hidden units are not
                        ' validated.
                        .Visible = False
                        Return

                    ElseIf line.Cn8CodeProperties.UnitQualifier = "ZZZ" OrElse line.Cn8CodeProperties.UnitQualifier = "-" Then
                        .Visible = False
                        Return
                    Else
                        .Visible = True
                    End If

                    ' Automatic conversion runs only with a positive factor and outside
                    ' consultation mode.
                    If line.NetMassFactor > 0 AndAlso Not line.ConsultOnly Then

                        ' A direct edit marks units as manual; when net mass was also typed by
                        ' hand, the factor is dropped because the two values no longer have to
                        ' agree.
                        If .InfluencedBy Is field Then
                            line._manualQualifier = True
                            If line._manualNetmass Then line.FactorName.Value = Nothing
                        End If

                        ' Units follow net mass unless units were entered by hand: 50 kg with a
                        ' factor of 2.5 gives 20 units.
                        If .IsInfluencedBy(line._netMass) AndAlso Not line._manualQualifier Then
                            .Value = line._netMass.Value / line.NetMassFactor
                            .Cleared = False
                        End If

                        ' A new factor, or import, fills units from net mass only when net mass is
                        ' positive and units are still zero, so existing units are kept.
                        If .IsInfluencedBy(line._factorName) OrElse line.ImportInProgress Then
                            If line._netMass.Value > 0 AndAlso line._supplementaryUnits.Value = 0 Then
                                .Value = line._netMass.Value / line.NetMassFactor
                                .Cleared = False
                            End If
                        End If
                    End If

                    MyBase.Evaluate(field)

                    ' Runs after validation, so only valid values above the field's maximum
                    ' produce the notice.
                    line.HandleMaxValue(field)
                End With
            End Sub
        End Class

        Private Class ValNetMass
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExDK4_NotForThisLineType(field, "CI") Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return
                    If line.Test9960(.Visible, line.HeaderContext) Then Return
                    If line.ExBE2_MakeInvisibleCn89945(field) Then Return

                    ' Net mass is mandatory by threshold only when the goods code requires it;
                    ' without goods code properties the threshold alone decides.
                    If line.Cn8CodeProperties Is Nothing Then
                        .Mandatory = .MandatoryByThreshold
                    Else
                        .Mandatory = .MandatoryByThreshold AndAlso line.Cn8CodeProperties.CodeRequiresNetMass
                    End If

                    If line.NetMassFactor > 0 AndAlso Not line.ConsultOnly Then

                        ' A direct edit marks net mass as manual; when units were also typed by
                        ' hand, the factor is dropped as in ValSupplementaryUnits.
                        If .InfluencedBy Is field Then

                            line._manualNetmass = True
                            If line._manualQualifier Then line.FactorName.Value = Nothing
                        End If

                        ' Net mass follows units unless net mass was entered by hand: a factor of
                        ' 2.5 and 20 units gives 50 kg.
                        If .IsInfluencedBy(line._supplementaryUnits) AndAlso Not line._manualNetmass Then
                            .Value = line.NetMassFactor * line._supplementaryUnits.Value
                            .Cleared = False
                        End If

                        If .IsInfluencedBy(line._factorName) OrElse .IsInfluencedBy(line._psiGoodsCode) OrElse line.ImportInProgress Then

                            ' A new factor, PSI code or import recomputes net mass from positive
                            ' units. On forced evaluation this happens only when net mass was
                            ' cleared.
                            If line._supplementaryUnits.Value > 0 Then
                                'Avoid reevaluation after Netmass had been manually cleared
                                If .Cleared OrElse Not line.ForcedEvaluation Then
                                    .Value = line.NetMassFactor * line._supplementaryUnits.Value
                                    .Cleared = False
                                End If
                            End If
                        End If

                        ' After a direct edit units are marked as influenced by net mass, so their
                        ' evaluation converts net mass back into units.
                        If .InfluencedBy Is field Then

                            'netmass must not already be set to influenced, as it has to be checked as target.
                            line._supplementaryUnits.InfluencedBy = field
                        End If
                    End If


                    MyBase.Evaluate(field)

                    line.HandleMaxValue(field)

                    If Not line.ImportInProgress Then

                        ' The caption switches between "NetMass" and "OptionalNetMass" depending
                        ' on whether the goods code requires net mass; import skips this.
                        line._NetMassMnemonic = Nothing

                        If line.Cn8CodeProperties Is Nothing OrElse line.Cn8CodeProperties.CodeRequiresNetMass Then
                            line._NetMassMnemonic = "NetMass"
                        Else
                            line._NetMassMnemonic = "OptionalNetMass"
                        End If

                        field.Caption = GetCaptionUI(line._NetMassMnemonic)
                    End If
                End With
            End Sub
        End Class
        Private Class ValCurrency
            Inherits Validation.EnumValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

                With field

                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return

                    ' An empty currency becomes "EUR" when a valid partner country that is an EMU
                    ' member changed, either directly or through the VAT number.
                    If String.IsNullOrEmpty(.Value) AndAlso line._partnerCountry IsNot Nothing AndAlso line._partnerCountry.IsValid Then
                        If field.IsInfluencedBy(line._partnerCountry) OrElse field.IsInfluencedBy(line._partnerVat) Then
                            If Culture.EU.IsEmuMember(Culture.EU.ConvertMemberState(line._partnerCountry.Value)) Then
                                .Value = "EUR"
                            End If
                        End If

                    End If

                    ' In an EMU member state a euro currency needs no rate. Import sets the rate
                    ' to 1 so foreign and national values match, while interactive editing uses 0,
                    ' which hides the foreign value fields. Longer values are cut, so "EURO"
                    ' becomes "EUR".
                    If OverallContext.IsEmuCountry AndAlso .Value IsNot Nothing AndAlso "EUR".Equals(Strings.Utility.Left(.Value, 3), StringComparison.OrdinalIgnoreCase) Then
                        If line.ImportInProgress Then
                            line.CurrencyValue = 1D
                        Else
                            line.CurrencyValue = 0D
                        End If
                        .IsEmpty = False
                        .IsValid = True

                        If .Value.Length > 3 Then .Value = Strings.Utility.Left(.Value, 3)
                        Return
                    End If

                    ' An empty currency is valid only when optional; its rate of 0 hides the
                    ' foreign fields and stops conversion.
                    If String.IsNullOrEmpty(.Value) Then
                        .IsValid = Not .Mandatory
                        .IsEmpty = True
                        line.CurrencyValue = 0D
                    Else

                        Dim item As Caching.CacheItem = .PickList(.Value)

                        If item IsNot Nothing Then
                            .IsValid = True
                            .IsEmpty = False
                            ' Currencies from the world list are cut to three characters and
                            ' always get a rate of 1.
                            If "WorldCurrencies".Equals(.PickList.Name, StringComparison.OrdinalIgnoreCase) Then
                                If .Value.Length > 3 Then .Value = Strings.Utility.Left(.Value, 3)
                                line.CurrencyValue = 1D
                                Return
                            End If
                            ' SE may take the rate from the rates table; otherwise the rate is the
                            ' pick list entry's Extra, parsed as a decimal in the current culture.
                            If Not ExSE3_LookupCnaExchangeRate(.Value, line) Then
                                line.CurrencyValue = Jalvedor.Alternative.ToCultureDecimal(item.Extra)
                            End If
                        Else
                            ' A currency not in the pick list is invalid and non-empty, and its
                            ' rate of 0 hides the foreign fields.
                            .IsValid = False
                            .IsEmpty = False
                            line.CurrencyValue = 0D
                        End If
                    End If
                End With
            End Sub

            Private Shared Function ExSE3_LookupCnaExchangeRate(ByVal currencyCode As String, ByVal line As LineRecord) As Boolean
                Dim shortPeriod As String = Nothing
                Try
                    ' Only SE with a non-empty rates table and a six-character return period uses
                    ' this lookup; any other case returns False and the pick list rate applies.
                    If OverallContext.MemberState <> Culture.EU.MemberState.SE Then Return False
                    If OverallContext.Rates Is Nothing OrElse OverallContext.Rates.bd.Count = 0 Then Return False
                    shortPeriod = line.HeaderContext.ReturnPeriod
                    If shortPeriod.Length <> 6 Then Return False
                    Dim month As Integer = Types.TypeConverter.MonthOfPeriod(shortPeriod)
                    Dim year As Integer = Types.TypeConverter.YearOfPeriod(shortPeriod)

                    ' The wanted date is the first day of the period's month, moved up to the
                    ' first table row's period when it is earlier, so periods before the table use
                    ' its first rates.
                    Dim reqDate As New Date(year, month, 1)
                    Dim minDate As Date = OverallContext.Rates.bd.Item(0).ReturnPeriod
                    If minDate > reqDate Then reqDate = minDate

                    Dim ratesRow As IDEP.Schemas.Rates.RatesRow = OverallContext.Rates.bd.FindByCurrencyCodeReturnPeriod(currencyCode, reqDate)

                    ' When no rate exists for that date, a currency known to the exchange rate
                    ' list falls back to that list. Others take the last table row's period, and
                    ' without a row there the lookup also returns False.
                    If ratesRow Is Nothing Then
                        If OverallContext.CcExchangeRates.Contains(currencyCode) Then Return False
                        Dim maxDate As Date = OverallContext.Rates.bd.Item(OverallContext.Rates.bd.Count - 1).ReturnPeriod
                        ratesRow = OverallContext.Rates.bd.FindByCurrencyCodeReturnPeriod(currencyCode, maxDate)
                        If ratesRow Is Nothing Then Return False
                    End If
                    line.CurrencyValue = ratesRow.ExchangeRate
                    Return True
                Catch e As Exception
                    EH.Handler.Report(e, currencyCode, shortPeriod)
                    If EH.Handler.IsCritical(e) Then Throw
                    Return False
                End Try

            End Function
        End Class


        Private Class ValInvoiceValueForeign
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return
                    ' With no rate the foreign field is hidden, yet it is still validated below.
                    If line.CurrencyValue = 0D Then
                        .Visible = False
                    Else
                        .Visible = True

                        ' With a service code, negative values are allowed only for codes needing
                        ' them, and the field is hidden for expenditure-only codes.
                        If line._serviceCode IsNot Nothing Then
                            .NegativeAllowed = line.IsNegativeServiceCodeValueNeeded
                            .Visible = (line._serviceCodeState <> eServiceCodeState.eExpenditureOnly)
                        End If

                        If .Visible AndAlso .IsInfluencedBy(line._invoiceValue) Then
                            ' Foreign invoice value is derived from invoice value: 110 at a rate
                            ' of 1.1 gives 100, since _factor is 1. During import this happens
                            ' only when no foreign value was given.
                            If Not line.ImportInProgress OrElse .Value = 0D Then
                                .Value = line._invoiceValue.Value / line.CurrencyValue * line._factor
                                .Cleared = line._invoiceValue.Cleared AndAlso .Value = 0D
                            End If
                        End If
                    End If

                    MyBase.Evaluate(field)

                    ' A positive value is invalid when the service code needs a negative one;
                    ' unlike ValInvoiceValue, its sign is not flipped.
                    If line._serviceCode IsNot Nothing AndAlso line.IsNegativeServiceCodeValueNeeded AndAlso .Value > 0D Then
                        .IsValid = False
                    End If
                End With
            End Sub
        End Class

        Private Class ValInvoiceValue
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    Dim influence As Boolean = False
                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return

                    If line._invoiceValueForeign IsNot Nothing Then

                        ' During import a zero invoice value is filled from the foreign value: 100
                        ' at a rate of 1.1 gives 110.
                        If line.ImportInProgress AndAlso .Value = 0D AndAlso line.CurrencyValue > 0D Then
                            .Value = line._invoiceValueForeign.Value * line.CurrencyValue / line._factor
                            .Cleared = line._invoiceValueForeign.Cleared AndAlso .Value = 0D
                        ElseIf line.CurrencyValue > 0D Then
                            ' Interactively the value follows a changed foreign value, or a
                            ' changed currency unless the foreign value was cleared.
                            If .IsInfluencedBy(line._invoiceValueForeign) OrElse (.IsInfluencedBy(line._currency) AndAlso Not line._invoiceValueForeign.Cleared) Then
                                .Value = line._invoiceValueForeign.Value * line.CurrencyValue / line._factor
                                influence = True
                                .Cleared = line._invoiceValueForeign.Cleared AndAlso .Value = 0D
                            End If
                        End If
                    End If

                    ' With a service code, the invoice is hidden for expenditure-only codes. It is
                    ' mandatory for income-only codes, and when the statistical value is empty or
                    ' this field is filled.
                    If line._serviceCode IsNot Nothing Then
                        .Visible = (line._serviceCodeState <> eServiceCodeState.eExpenditureOnly)

                        ' With zero allowed, "filled" is judged by the Cleared flags rather than
                        ' by a nonzero amount, so a deliberately entered 0 still counts as filled.
                        If line._invoiceValue.ZeroAllowed Then
                            .Mandatory = (line._statisticalValue.Cleared OrElse Not .Cleared) OrElse line._serviceCodeState = eServiceCodeState.eIncomeOnly
                        Else

                            .Mandatory = (line._statisticalValue.Value = 0D OrElse .Value <> 0D) OrElse line._serviceCodeState = eServiceCodeState.eIncomeOnly
                        End If
                    End If

                    MyBase.Evaluate(field)

                    If line._serviceCode IsNot Nothing Then
                        ' A positive visible value under a service code needing a negative one is
                        ' negated, 150 becoming -150, and a NegativeRequired notice is raised.
                        If line.IsNegativeServiceCodeValueNeeded AndAlso .Value > 0D AndAlso .Visible Then
                            line.CheckTypeCode = CheckType.NegativeRequired
                            .Value = -(.Value)
                        ' A leftover sign notice is withdrawn, except when the statistical value
                        ' caused this evaluation, so a notice raised in that chain survives.
                        ElseIf .InfluencedBy IsNot line._statisticalValue AndAlso (line.CheckTypeCode = CheckType.NegativeRequired OrElse line.CheckTypeCode = CheckType.PositiveRequired) Then
                            line.CheckTypeCode = CheckType.Undefined
                        End If

                    Else
                        ' Lines without a service code check the maximum invoice value instead of
                        ' the sign.
                        line.HandleMaxValue(field)
                    End If


                    ' After deriving from the foreign value, the foreign field's influence source
                    ' is cleared, so its next evaluation does not derive it back from this field.
                    If influence Then
                        line._invoiceValueForeign.InfluencedBy = Nothing
                    End If
                End With
            End Sub
        End Class

        Private Class ValStatisticalValueForeign
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return

                    If line.CurrencyValue = 0D Then
                        .Visible = False
                    Else
                        .Visible = True

                        ' With a service code, the foreign statistical value is hidden for
                        ' income-only codes, matching the statistical value field.
                        If line._serviceCode IsNot Nothing Then
                            .Visible = (line._serviceCodeState <> eServiceCodeState.eIncomeOnly)
                        End If

                        ' Derived from the statistical value in the same way as the foreign
                        ' invoice value, and during import only when no foreign value was given.
                        If .Visible AndAlso .IsInfluencedBy(line._statisticalValue) Then
                            If Not line.ImportInProgress OrElse .Value = 0D Then
                                .Value = line._statisticalValue.Value / line.CurrencyValue * line._factor
                                .Cleared = line._statisticalValue.Cleared AndAlso .Value = 0D
                            End If
                        End If
                    End If
                    MyBase.Evaluate(field)
                End With
            End Sub
        End Class

        Private Class ValStatisticalValue
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)

                    Dim influence As Boolean = False

                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return

                    If line.ExFR2_MakeInvisibleSP1929(field) Then Return

                    ' A zero statistical value in an import, or a change to the foreign value or
                    ' the currency, fills it from the foreign value at the current rate.
                    If line._statisticalValueForeign IsNot Nothing Then
                        If line.ImportInProgress AndAlso .Value = 0D AndAlso line.CurrencyValue > 0D Then
                            .Value = line._statisticalValueForeign.Value * line.CurrencyValue / line._factor
                            .Cleared = line._statisticalValueForeign.Cleared AndAlso .Value = 0D
                        ElseIf line.CurrencyValue > 0D Then
                            If .IsInfluencedBy(line._statisticalValueForeign) OrElse (.IsInfluencedBy(line._currency) AndAlso Not line._statisticalValueForeign.Cleared) Then
                                .Value = line._statisticalValueForeign.Value * line.CurrencyValue / line._factor
                                influence = True
                                .Cleared = line._statisticalValueForeign.Cleared AndAlso .Value = 0D
                            End If
                        End If
                    End If

                    ' Lines with a formula compute the statistical value from it during import or
                    ' when another field changed; models never apply formulas.
                    If Not line.IsLineModel AndAlso line.StatisticalFormula <> "" Then

                        If line.ImportInProgress OrElse .InfluencedByOther Then
                            .Value = line.ApplyFormula(line.StatisticalFormula)
                            ' The formula result -666.666 is not kept; it becomes 0 and the field
                            ' is marked cleared.
                            If .Value = -666.666D Then
                                'Special value for input from question
                                .Value = 0D
                                .Cleared = True
                            Else
                                .Cleared = False
                            End If
                        ElseIf Not line.ForcedEvaluation Then
                            'Reset
                            line._formulaName.Value = ""
                            ' A direct edit drops the formula. Marking the formula field as
                            ' influenced by this one makes it re-evaluate, which clears
                            ' StatisticalFormula.
                            line._formulaName.InfluencedBy = field
                        End If
                    End If

                    ' With a service code, the statistical value is hidden for income-only codes.
                    ' It is mandatory for expenditure-only codes, and when the invoice value is
                    ' empty or this field is filled, with "filled" judged as in ValInvoiceValue.
                    If line._serviceCode IsNot Nothing Then
                        .Visible = (line._serviceCodeState <> eServiceCodeState.eIncomeOnly)

                        If line._invoiceValue.ZeroAllowed Then
                            .Mandatory = (line._invoiceValue.Cleared OrElse Not .Cleared) OrElse line._serviceCodeState = eServiceCodeState.eExpenditureOnly
                        Else

                            .Mandatory = (line._invoiceValue.Value = 0D OrElse .Value <> 0D) OrElse line._serviceCodeState = eServiceCodeState.eExpenditureOnly
                        End If
                    End If

                    'AT special UC
                    ExAT2_StatValSometimesOptional(field, line)

                    ' The AT rule has already adjusted the mandatory state, so the base check sees
                    ' it.
                    MyBase.Evaluate(field)

                    line.HandleMaxValue(field)

                    ' The foreign field's influence source is cleared for the same reason as in
                    ' ValInvoiceValue.
                    If influence Then
                        line._statisticalValueForeign.InfluencedBy = Nothing
                    End If


                End With
            End Sub
        End Class

        Private Class valNumberOfConsignments
            Inherits Validation.NumberValidator

            Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)

                With field
                    Dim line As LineRecord = CType(.InfluenceGroup, LineRecord)
                    If line.ExFR1_MakeInvisibleSP25262731(field) Then Return
                    If line.Test9950(.Visible, line.HeaderContext) Then Return


                    MyBase.Evaluate(field)

                    ' The number of consignments only adds the maximum value notice to the base
                    ' check.
                    line.HandleMaxValue(field)

                End With
            End Sub
        End Class

        ''' <summary>
        ''' Applied in every conversion between foreign and national values; at 1 it leaves the rate
        ''' as the only scaling.
        ''' </summary>
        Private ReadOnly _factor As Decimal = 1D


#End Region 'Specialized Validators and consts

#Region "UC"

        Private Function ExBE1_MakeInvisibleCode9945(ByVal field As Validation.AnyField) As Boolean
            'REC 033 : BE spec : deliverytermscode disabled and invisible while TransactionCodeA = 6 and CN8 = 99450000
            If _cN8Code Is Nothing Then Return False
            ' Hides the field for BE code 99450000 when the year's transaction A list offers "6";
            ' the line's own A value is not read.
            If OverallContext.MemberState <> Culture.EU.MemberState.BE OrElse Not (_cN8Code.Value = "99450000") OrElse Not HeaderContext.YearInfo.CcTransactionCodeA.Contains("6") Then Return False
            field.Visible = False
            Return True
        End Function

        Private Sub ExBE1_Handle9945(ByVal field As Validation.EnumField)

            ' BE only, and only when another field changed or during import, so a direct edit of A
            ' is left alone.
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then

                With field
                    If _cN8Code Is Nothing Then Return
                    If Not .InfluencedByOther AndAlso Not ImportInProgress Then Return

                    ' Code 99450000 forces A to "6", with a warning naming the imported value when
                    ' it differed. While editing, an A of "6" with any other goods code is
                    ' cleared.
                    If _cN8Code.Value = "99450000" Then

                        If ImportInProgress AndAlso .Value <> "6" Then
                            ' 5th condition in the same ADR
                            CheckTypeCode = CheckType.Warning9945NoTA
                            CheckTypeValues = New Object(0) {.Value}

                        End If
                        .Value = "6"
                    ElseIf .Value = "6" AndAlso Not ImportInProgress Then
                        .Value = ""
                    End If
                End With
            End If
        End Sub


        Private Function ExBE2_MakeInvisibleCn89945(ByVal field As Validation.AnyField) As Boolean
            'BE only code 99450000 is UC (Delivery-Water)
            'BE spec: UQ fields should be invisible while Cn8 code = 99450000
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then

                ' With BE code 99450000 the field is hidden and True stops the caller; in all
                ' other cases the function returns its default False.
                If _cN8Code Is Nothing Then
                    Return False
                ElseIf _cN8Code.Value = "99450000" Then
                    field.Visible = False
                    Return True
                End If
            End If
        End Function

        Private Function ExBE3_MakeInvisibleCn899xx(ByVal field As Validation.AnyField) As Boolean
            'BE spec: fields should be invisible for the special 99 codes
            If OverallContext.MemberState = Culture.EU.MemberState.BE Then

                If _cN8Code Is Nothing Then
                    Return False
                Else

                    ' BE hides the field for four special codes; True stops the caller's
                    ' evaluation.
                    Select Case _cN8Code.Value
                        Case "99450000", "99500000", "99600000", "99700000"
                            field.Visible = False
                            Return True
                        Case Else
                            Return False
                    End Select

                End If

            End If
        End Function


        ' BE
        Private Sub ExBE1_HandleNoTA6(ByVal field As Validation.TextField)
            ' Mirror of ExBE1_Handle9945, run from the goods code side.
            If OverallContext.MemberState <> Culture.EU.MemberState.BE OrElse _transactionCodeA Is Nothing Then Return
            With field
                If .InfluencedByOther OrElse ImportInProgress Then
                    ' A "6" forces goods code 99450000, with a warning naming the old code during
                    ' import; while editing, a 99450000 code with any other A is cleared.
                    If _transactionCodeA.Value = "6" Then
                        If ImportInProgress AndAlso .Value <> "99450000" Then
                            CheckTypeCode = CheckType.Warning9945CN8
                            CheckTypeValues = New Object(0) {_cN8Code.Value}
                            .Value = "99450000"
                        End If

                        ' added condition after modification in the same ADR 
                        .Value = "99450000"

                    ElseIf .Value = "99450000" Then
                        .Value = ""
                    End If
                End If
            End With
        End Sub

        Private Function ExAT1_MakeInvisibleSPlist(ByVal field As Validation.EnumField) As Boolean


            ' Returns False on every path, so it only sets and locks transaction code A and never
            ' stops the caller.
            With field
                'AT UC field list
                'SP 31 mit TA 5, 51 mit TA 4, 21 und 61 mit TA 1 oder bleibt bei TA / Felder Transaction A : nur eine Auswahl  /   kann etwas eingegeben werde
                If OverallContext.MemberState <> Culture.EU.MemberState.AT Then Return False
                If _procedure Is Nothing Then Return False

                If ConsultOnly Then Return False

                ' AT procedures "22002" and "51004" force A to "4", and "31514" and "61215" force
                ' it to "5", both locked. Any other procedure unlocks the field.
                Select Case _procedure.Value

                    Case "22002", "51004"
                        .Value = "4"
                        .Enabled = False

                    Case "31514", "61215"
                        .Value = "5"
                        .Enabled = False

                    Case Else
                        .Enabled = True
                End Select

            End With
        End Function

        '"TA= 1 / Handelsverkehr /sonst keine Pflichtfelder"
        Private Shared Function ExAT1_NoValueCheckNOTAnot1(ByVal field As Validation.EnumField) As Boolean
            ' Outside AT it returns False and never blocks the comparison. In AT it blocks it
            ' unless transaction A is "1", including when the field is missing.
            If OverallContext.MemberState <> Culture.EU.MemberState.AT Then Return False
            If field IsNot Nothing AndAlso field.Value = "1" Then Return False
            Return True
        End Function

        'SP TA !=1
        Private Shared Sub ExAT2_StatValSometimesOptional(ByVal field As Validation.NumberField, ByVal line As LineRecord)
            If OverallContext.MemberState <> Culture.EU.MemberState.AT Then Return
            ' Applies to AT simplified returns after the year threshold: the statistical value is
            ' mandatory by threshold only when A is not "1".
            If line.TransactionCodeA Is Nothing OrElse line.HeaderContext.ReturnCategory <> ReturnCategory.Simplified Then Return
            If line.HeaderContext.Year <= 2009 Then Return
            field.Mandatory = (line.TransactionCodeA.Value <> "1" AndAlso field.MandatoryByThreshold)
        End Sub

        Private Function ExDK4_NotForThisLineType(ByVal field As Validation.AnyField, ByVal supportedTypes As String) As Boolean
            Return False
        End Function


        Private Function ExFR1_MakeInvisibleSP25262731(ByVal field As Validation.AnyField) As Boolean
            'FR: fields should be invisible for some procedures

            If OverallContext.MemberState <> Culture.EU.MemberState.FR Then Return False 'We are evaluating France
            ' France dispatch only; outside it the field keeps its visibility and the caller goes
            ' on.
            If _procedure Is Nothing Then Return False 'We cannot find the procedure field

            If HeaderContext.ReturnFlow <> ReturnFlow.Dispatch Then Return False 'Only for expeditions

            ' Visibility is switched on first, so fields hidden for an earlier procedure reappear
            ' when the procedure changes.
            field.Visible = True

            Select Case _procedure.Value

                ' An empty procedure hides the field on lines; models show everything. Procedures
                ' "25", "26", "27" and "31" also hide it and stop the caller.
                Case "" 'Evaluated when changing lines on the list
                    If IsLineModel Then Return False
                    field.Visible = False
                    Return True
                Case "25", "26", "27", "31"
                Case Else
                    Return False
            End Select

            field.Visible = False
            Return True

        End Function

        Private Function ExFR2_MakeInvisibleSP1929(ByVal field As Validation.AnyField) As Boolean
            'FR: fields should be invisible for some procedures
            field.Visible = True

            ' Visibility is switched on before any check, in every member state, so calling this
            ' in a validator makes the field visible before its own rules run.
            If _procedure Is Nothing Then Return False 'We cannot find the procedure field
            If OverallContext.MemberState <> Culture.EU.MemberState.FR Then Return False 'We are evaluating France

            ' Outside procedures "19" and "29", fields whose names start with "Stat" become
            ' mandatory by threshold on lines and never on models.
            Select Case _procedure.Value

                Case "" 'Evaluated when changing lines on the list
                    If IsLineModel Then Return False
                    field.Visible = False
                    Return True
                Case "19", "29"
                Case Else

                    If field.Name.Substring(0, 4).Equals("Stat") Then
                        field.Mandatory = (field.MandatoryByThreshold AndAlso Not IsLineModel)
                    End If

                    Return False
            End Select

            ' For procedures "19" and "29" partner VAT is hidden.
            If field.Name.Equals("PartnerVat") Then
                field.Visible = False
                Return True
            End If

            If field.Name.Substring(0, 4).Equals("Invo") Then
                ' Before 2006: invoice fields invisible for detailed returns

                If HeaderContext.Year >= 2006 Then Return False

                ' Before the year threshold, invoice fields are hidden for "19" and "29" in
                ' detailed and very detailed returns; at or after it they stay visible.
                If HeaderContext.ReturnCategory <> ReturnCategory.Detailed AndAlso HeaderContext.ReturnCategory <> ReturnCategory.VeryDetailed Then Return False

                field.Visible = False
                Return True
            End If

            ' For "19" and "29" in detailed returns, the statistical fields become mandatory on
            ' lines only, without stopping the caller.
            If Not field.Name.Substring(0, 4).Equals("Stat") OrElse HeaderContext.ReturnCategory <> ReturnCategory.Detailed Then Return False

            field.Mandatory = Not IsLineModel
            Return False

        End Function

        'SP29 excluded as the values are already included in the dispatch declaration
        Private Shared Function ExFR3_DontAllowFiscalSP29(ByVal field As Validation.EnumField, ByVal hc As HeaderContext) As Boolean
            ' The second comparison applies to the first's result, so the condition is True for
            ' any non-fiscal category and the function then declines.
            If OverallContext.MemberState <> Culture.EU.MemberState.FR OrElse hc.ReturnCategory = ReturnCategory.Fiscal = False Then Return False
            Dim pickList As New Caching.Cache(hc.YearInfo.CcDStatisticalProcedures.Name)

            ' Copies the dispatch procedures except "29" into a new list that has the original's
            ' name, then reports that it set the pick list.
            For Each item As Caching.CacheItem In hc.YearInfo.CcDStatisticalProcedures
                If item.Key <> "29" Then pickList.Add(item)
            Next
            field.PickList = pickList
            Return True

        End Function

        Private Sub ExFR4_ConvertNOTCodes(ByVal abCode As String)
            If OverallContext.MemberState <> Culture.EU.MemberState.FR Then Return

            ' From the later year threshold, FR combinations "31" to "34" become A with B "0", and
            ' the change is recorded with the old and new combination.
            If HeaderContext.Year >= 2010 Then
                Select Case abCode

                    Case "31", "32", "33", "34"
                        _transactionCodeB.Value = "0"
                        _transactionCodeB.InfluencedBy = _transactionCodeA
                        CheckTypeCode = CheckType.NewTransactionCodes
                        CheckTypeValues = New Object(1) {abCode, _transactionCodeA.Value + _transactionCodeB.Value}
                End Select
            ElseIf HeaderContext.Year >= 2005 Then
                ' Between the year thresholds, "41" and "51" keep A with B "0", while "42" and
                ' "43" become "63" and "52" and "53" become "64". Any other combination is left
                ' unchanged and not recorded.
                Select Case abCode

                    Case "41"
                        _transactionCodeB.Value = "0"
                    Case "42", "43"
                        _transactionCodeA.Value = "6"
                        _transactionCodeB.Value = "3"
                    Case "51"
                        _transactionCodeB.Value = "0"
                    Case "52", "53"
                        _transactionCodeA.Value = "6"
                        _transactionCodeB.Value = "4"
                    Case Else
                        Return
                End Select

                ' B is marked as influenced by A so that the rewritten pair is evaluated again as
                ' a change coming from A.
                _transactionCodeB.InfluencedBy = _transactionCodeA
                CheckTypeCode = CheckType.NewTransactionCodes
                CheckTypeValues = New Object(1) {abCode, _transactionCodeA.Value + _transactionCodeB.Value}
            End If
        End Sub


        Private Shared Function ExPT1_RequireRegionFor9950(ByVal line As LineRecord) As Boolean

            ' True only for PT very detailed returns, where valRegion keeps the region for code
            ' 99500000.
            If OverallContext.MemberState <> Culture.EU.MemberState.PT OrElse line.HeaderContext.ReturnCategory <> ReturnCategory.VeryDetailed Then Return False
            Return True
        End Function

        Private Shared Function ExBE3_RequireRegionFor9950() As Boolean
            ' True for every BE return, so BE regions are never hidden for code 99500000.
            If OverallContext.MemberState <> Culture.EU.MemberState.BE Then Return False
            Return True
        End Function
#End Region 'UC


#Region " Statistical Formulas "

        Public ReadOnly Property NetMassMnemonic() As String
            Get
                ' Set by ValNetMass while editing to "NetMass" or "OptionalNetMass", the resource
                ' key used for the net mass caption.
                Return _NetMassMnemonic
            End Get
        End Property


        Private Function ApplyFormula(ByVal formula As String) As Decimal
            ' Padding with four separators guarantees at least five parts for the pipe format.
            ' "2|0|0|5" splits into "2", "0", "0", "5" and four empty parts, so the free variable
            ' part is empty.
            Dim factors() As String = (formula + "||||").Split("|"c)

            Try
                If formula <> String.Empty AndAlso Not Jalvedor.Alternative.IsNumeric(formula) AndAlso formula.IndexOf("|") < 0 Then

                    Dim vI As Decimal = New Decimal
                    Dim vC As Decimal = New Decimal
                    Dim vN As Decimal = New Decimal
                    Dim vD As Decimal = New Decimal
                    Dim vE As Decimal = New Decimal
                    Dim reportWarning As Boolean = False

                    If _invoiceValue IsNot Nothing Then vI = _invoiceValue.Value
                    If _supplementaryUnits IsNot Nothing Then vC = _supplementaryUnits.Value
                    If _netMass IsNot Nothing Then vN = _netMass.Value

                    ' Free variables are asked only while editing; during import D and E count as
                    ' zero.
                    If Not ImportInProgress Then

                        ' Value of D is always fixed whether D or -D is used in any line
                        If formula.IndexOf("D") >= 0 Then
                            ' D is asked once and the answer cached, so every line of the formula
                            ' uses the same number. A Nothing answer is stored as empty and D
                            ' stays zero.
                            If _freeVarValue Is Nothing Then
                                Try
                                    _freeVarValue = Predefined.FreeVariable("D")
                                    reportWarning = True
                                    If _freeVarValue Is Nothing Then
                                        _freeVarValue = ""
                                    Else
                                        vD = Jalvedor.Alternative.ToCultureDecimal(_freeVarValue)
                                    End If
                                Catch e As Exception
                                    _freeVarValue = ""
                                    EH.Handler.Ignore(e)
                                    If EH.Handler.IsCritical(e) Then Throw
                                End Try
                            Else
                                vD = Jalvedor.Alternative.ToCultureDecimal(_freeVarValue)
                            End If
                        End If

                        ' E follows the same ask-once rule as D.
                        If formula.IndexOf("E") >= 0 Then
                            If _freeVarEValue Is Nothing Then
                                Try
                                    _freeVarEValue = Predefined.FreeVariable("E")
                                    reportWarning = True
                                    If _freeVarEValue Is Nothing Then
                                        _freeVarEValue = ""
                                    Else
                                        vE = Jalvedor.Alternative.ToCultureDecimal(_freeVarEValue)
                                    End If
                                Catch e As Exception
                                    _freeVarEValue = ""
                                    EH.Handler.Ignore(e)
                                    If EH.Handler.IsCritical(e) Then Throw
                                End Try
                            Else
                                vE = Jalvedor.Alternative.ToCultureDecimal(_freeVarEValue)
                            End If
                        End If

                    End If

                    Dim result As Decimal = Formulas.Evaluator.Evaluate(formula, vI, vC, vN, vD, vE)
                    ' The formula error warning is shown only when a question was asked during
                    ' this call and the evaluator reports an error position, so repeat evaluations
                    ' stay quiet.
                    If reportWarning Then
                        If Formulas.Evaluator.ErrorPosition >= 0 Then Localisation.Message.ShowWarning("FormulaError", formula)
                    End If
                    Return result
                End If


                ' Pipe format: the result is a times invoice value plus b times net mass plus c
                ' times units plus d, skipping hidden or missing fields. "2|0|0|5" with invoice
                ' 100 gives 2 times 100 plus 5, which is 205.
                If _invoiceValue IsNot Nothing AndAlso _invoiceValue.Visible Then
                    ApplyFormula = Jalvedor.Alternative.ToDecimal(factors(0)) * _invoiceValue.Value
                End If

                If _netMass IsNot Nothing AndAlso _netMass.Visible Then
                    ApplyFormula += Jalvedor.Alternative.ToDecimal(factors(1)) * _netMass.Value
                End If

                If _supplementaryUnits IsNot Nothing AndAlso _supplementaryUnits.Visible Then
                    ApplyFormula += Jalvedor.Alternative.ToDecimal(factors(2)) * _supplementaryUnits.Value
                End If
                ApplyFormula += Jalvedor.Alternative.ToDecimal(factors(3))

                ' The fifth part names an optional free variable, asked once while editing through
                ' FreeVariable and added to the result; during import it is left out.
                If factors.Length > 4 Then

                    Dim variable As String = factors(4)

                    If variable.Trim.Length > 0 AndAlso Not ImportInProgress Then
                        If _freeVarValue Is Nothing Then
                            Try
                                _freeVarValue = Predefined.FreeVariable(variable)
                                If _freeVarValue Is Nothing Then
                                    _freeVarValue = ""
                                Else
                                    ApplyFormula += Jalvedor.Alternative.ToCultureDecimal(_freeVarValue)
                                End If
                            Catch e As Exception
                                _freeVarValue = ""
                                EH.Handler.Ignore(e)
                                If EH.Handler.IsCritical(e) Then Throw
                            End Try
                        Else
                            ApplyFormula += Jalvedor.Alternative.ToCultureDecimal(_freeVarValue)
                        End If
                    End If
                End If

            Catch e As Exception
                ' Any failure is reported, critical errors are rethrown, and otherwise the formula
                ' yields 0.
                EH.Handler.Report(e)
                If EH.Handler.IsCritical(e) Then Throw
                ApplyFormula = 0D
            End Try
        End Function

        ' procedure for StatisticalValue and SupplementaryUnits only
        Private Sub HandleMaxValue(ByVal field As Validation.NumberField)
            With field
                ' Only while editing, and only for valid values above the field's maximum, is a
                ' MaxValueExceeded notice recorded with the value and the maximum.
                If Not ImportInProgress AndAlso .IsValid AndAlso .Value > .MaxValue Then
                    CheckTypeCode = CheckType.MaxValueExceeded
                    CheckTypeValues = New Object(1) {field.Value, field.MaxValue}
                End If
            End With
        End Sub

        Public Sub CreateApplicableFactorCache()
            ' Static locals in an instance method belong to that instance, so each record
            ' remembers the qualifier and source timestamp it last filtered for.
            Static knownQualifier As String
            Static knownTimestamp As Long

            ' Without goods code properties the applicable list is left as it is.
            If Cn8CodeProperties Is Nothing Then Return

            Dim uq As String = Cn8CodeProperties.UnitQualifier
            ' Rebuilt only when the unit qualifier changed or the full factor list was updated
            ' since the last build.
            If uq <> knownQualifier OrElse ccNetMassFactors.LastUpdated <> knownTimestamp Then

                knownQualifier = uq
                ccApplicableFactors.Clear()
                For Each item As Caching.CacheItem In ccNetMassFactors
                    Dim factor As NetMassFactorCacheObject = CType(item.Obj, NetMassFactorCacheObject)
                    If factor.UnitQualifier = Cn8CodeProperties.UnitQualifier Then
                        ' Each entry's description is the factor in invariant grouping format, so
                        ' 1234.5 is shown as "1,234.5", with up to eight decimals.
                        ccApplicableFactors.Add(factor.FactorName, factor.Factor.ToString("#,##0.########", System.Globalization.CultureInfo.InvariantCulture), factor)
                    End If

                Next
                ccApplicableFactors.Refresh()
                ' LastUpdated is raised so that controls bound to the factor pick list reload it.
                ccApplicableFactors.LastUpdated += 1
                knownTimestamp = ccNetMassFactors.LastUpdated
            End If
        End Sub

        Private _NetMassMnemonic As String

#End Region 'Statistic Formula

#Region " Loading / Saving "

#Region "Embedded"

        Public Enum eServiceCodeState
            ' undefined is not changed even if the servicecode changes as for some countries nothing defined will not change
            eUndefined = 0 ' invisible but not optional
            eIncomeOnly = 1
            eExpenditureOnly = 2
            eBoth = 3
            ''' <summary>
            ''' Set from service code Extra "S" and "T"; the value validators treat both like eBoth,
            ''' since they test only the income-only and expenditure-only states.
            ''' </summary>
            eStockCode = 4
            eTransactionCode = 5 ' AT UC
        End Enum

#End Region

#End Region

        ''' <summary>
        ''' Name of the field to highlight after CheckRanges: "NetMass", "StatisticalValue" or
        ''' "InvoiceValue", or Nothing when no check failed.
        ''' </summary>
        Private _fieldInRangeError As String

        Public Property FieldInRangeError() As String
            Get
                Return _fieldInRangeError
            End Get
            Set(ByVal Value As String)
                _fieldInRangeError = Value
            End Set
        End Property


    End Class
End Namespace
