' Maps one ReturnHeaders row onto a set of validated fields and back again. On the first
' OnLoadDataRow call it creates the fields (SetupFields, SetupReturnTypeCache,
' AssignInfluenceLists) and then fills them from fixed row columns. The nested validators then
' re-evaluate visibility, values and picklists in a cascade that starts at ReturnType and runs
' through ReferenceReturn, ReturnFlow, ReturnCategory and ReturnPeriod. OnSaveDataRow writes the
' values back, translating the picker-only ETS type codes and copying counts and totals from a
' referenced header. The shared state is _mode and _referenceReturnsCache:
' CreateReferenceReturnsCache fills the cache, and both the validators and the save step read it,
' while CheckModified and CheckHeaderAlreadyExists query ReturnHeaders through the PSI connection.
Imports Jalvedor.Database
Imports Jalvedor.Alternative
Imports IDEP.CacheObjects
Imports IDEP.Types
Imports System.Globalization
Imports Localisation
Imports Jalvedor
Imports Caching
Imports IDEP.Context
Imports Validation
Imports Rows.Utility
Imports Culture.EU
Imports ActorX

Namespace IDEP.FieldSets
Public Class ReturnRecord
    Inherits Validation.InfluenceGroup


    ''' <summary>
    ''' Built from the PsiContext in the constructor; it supplies YearInfo, PsiContext,
    ''' PeriodMismatch, ReturnCategory and ReturnPeriod to the load, the save and the validators.
    ''' </summary>
    Private _headerContext As HeaderContext
    ''' <summary>
    ''' Every field object stays Nothing until SetupFields runs on the first load. Several exist
    ''' only under conditions (first/last indicator, correction returns, a mode other than Add,
    ''' approved or sent headers), so the code tests them for Nothing before use.
    ''' </summary>
    Private _valuesInEuro As BooleanField
    Private _isFirstReturn As BooleanField
    Private _isLastReturn As BooleanField
    Private _returnType As EnumField
    Private _referenceReturn As EnumField
    Private _returnFlow As EnumField
    Private _returnPeriod As EnumField
    Private _returnNumber As NumberField
    Private _returnCategory As EnumField

    Private _isCorrect As BooleanField
    Private _isApproved As BooleanField
    Private _isArchived As BooleanField
    Private _isSent As BooleanField
    Private _sendDate As TextField
    Private _sendUser As TextField
    Private _sendMedium As EnumField
    Private _lineCount As NumberField
    Private _aggregatedLineCount As NumberField
    Private _unitsTotal As NumberField
    Private _netMassTotal As Validation.NumberField
    Private _invoiceTotal As Validation.NumberField
    Private _statisticalTotal As Validation.NumberField

    ''' <summary>
    ''' These are read from the row before SetupFields runs, because that method uses them to decide
    ''' whether the aggregated line count and the send date, user and medium fields are created at
    ''' all.
    ''' </summary>
    Private _approved As Boolean
    Private _sent As Boolean

    ''' <summary>
    ''' SetupFields, SetupReturnTypeCache and the validators branch on this value, so it must be set
    ''' before the first OnLoadDataRow. During load, a Modify on a mismatched period is lowered to
    ''' Consult.
    ''' </summary>
    Private _mode As Mode

    Private _displayWarning As Boolean

    ''' <summary>
    ''' Picklist behind ReferenceReturn, created only when the year allows correction returns. Its
    ''' keys are looked up by the validators and by OnSaveDataRow to reach the ReturnsCacheObject of
    ''' the referenced header.
    ''' </summary>
    Private _referenceReturnsCache As Caching.Cache

    ''' <summary>
    ''' Set by valReferenceReturn when CheckModified finds another header that already references
    ''' the chosen one; it is reset at the start of every evaluation of that field.
    ''' </summary>
    Private _modifyReferenced As Boolean

    ''' <summary>
    ''' These return type codes exist only in the picklist. SetupReturnTypeCache offers them,
    ''' OnLoadDataRow maps the stored category and type onto them, and OnSaveDataRow maps them back
    ''' to stored ReturnType codes.
    ''' </summary>
    Private Const ETScnaType As String = "E"
    Private Const NullETScnaType As String = "N"
    Private Const VIEScnaType As String = "V"
    Private Const CombinedcnaType As String = "C"

#Region " INTERFACE "

    Public ReadOnly Property HeaderContext() As HeaderContext
        Get
            Return _headerContext
        End Get
    End Property

    Public ReadOnly Property ReturnNumber() As NumberField
        Get
            Return _returnNumber
        End Get
    End Property

    Public ReadOnly Property ValuesInEuro() As BooleanField
        Get
            Return _valuesInEuro
        End Get
    End Property

    Public ReadOnly Property IsFirstReturn() As BooleanField
        Get
            Return _isFirstReturn
        End Get
    End Property

    Public ReadOnly Property IsLastReturn() As BooleanField
        Get
            Return _isLastReturn
        End Get
    End Property

    Public ReadOnly Property ReturnType() As EnumField
        Get
            Return _returnType
        End Get
    End Property

    Public ReadOnly Property ReferenceReturn() As EnumField
        Get
            Return _referenceReturn
        End Get
    End Property

    Public ReadOnly Property ReturnFlow() As EnumField
        Get
            Return _returnFlow
        End Get
    End Property

    Public ReadOnly Property ReturnPeriod() As EnumField
        Get
            Return _returnPeriod
        End Get
    End Property

    Public ReadOnly Property ReturnCategory() As EnumField
        Get
            Return _returnCategory
        End Get
    End Property

    Public ReadOnly Property IsCorrect() As BooleanField
        Get
            Return _isCorrect
        End Get
    End Property

    Public ReadOnly Property IsApproved() As BooleanField
        Get
            Return _isApproved
        End Get
    End Property

    Public ReadOnly Property IsArchived() As BooleanField
        Get
            Return _isArchived
        End Get
    End Property

    Public ReadOnly Property IsSent() As BooleanField
        Get
            Return _isSent
        End Get
    End Property

    Public ReadOnly Property SendDate() As TextField
        Get
            Return _sendDate
        End Get
    End Property

    Public ReadOnly Property SendUser() As TextField
        Get
            Return _sendUser
        End Get
    End Property

    Public ReadOnly Property SendMedium() As EnumField
        Get
            Return _sendMedium
        End Get
    End Property

    Public ReadOnly Property LineCount() As NumberField
        Get
            Return _lineCount
        End Get
    End Property

    Public ReadOnly Property AggregatedLineCount() As NumberField
        Get
            Return _aggregatedLineCount
        End Get
    End Property

    Public ReadOnly Property UnitsTotal() As NumberField
        Get
            Return _unitsTotal
        End Get
    End Property

    Public ReadOnly Property NetMassTotal() As NumberField
        Get
            Return _netMassTotal
        End Get
    End Property

    Public ReadOnly Property InvoiceTotal() As NumberField
        Get
            Return _invoiceTotal
        End Get
    End Property

    Public ReadOnly Property StatisticalTotal() As NumberField
        Get
            Return _statisticalTotal
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing unless the year info allows correction returns.
    ''' </summary>
    Public ReadOnly Property ReferenceReturnsCache() As Cache
        Get
            Return _referenceReturnsCache
        End Get
    End Property

#End Region

    ''' <summary>
    ''' No fields are created here; SetupFields runs on the first OnLoadDataRow, once Mode has been
    ''' assigned.
    ''' </summary>
    Public Sub New(ByVal psiContext As PsiContext)

        MyBase.New("ReturnHeader")

        Me._headerContext = New HeaderContext(psiContext)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Only the references are dropped here; the header context and the cache are not disposed
        ' by this method.
        If disposing Then
            _headerContext = Nothing
            _referenceReturnsCache = Nothing
        End If
        MyBase.Dispose(disposing)

    End Sub

    Public Property DisplayWarning() As Boolean

        Get
            Return _displayWarning
        End Get
        Set(ByVal value As Boolean)
            _displayWarning = value
        End Set

    End Property

    Public Property Mode() As Mode

        Get
            Return _mode
        End Get
        Set(ByVal value As Mode)
            _mode = value
        End Set
    End Property

    ''' <summary>
    ''' True after the latest ReferenceReturn evaluation found that the chosen header is already
    ''' referenced by another header.
    ''' </summary>
    Public ReadOnly Property ModifyReferenced() As Boolean
        Get
            Return _modifyReferenced
        End Get
    End Property

    ''' <summary>
    ''' Fills the fields from a ReturnHeaders row; later calls reuse the fields created on the first
    ''' call and only reload their values. Column positions are fixed: 0 number, 1 period, 2 flow, 3
    ''' type, 4 category, 5 reference, 7 correct, 8 approved, 9 archived, 10 sent, 11 to 13 send
    ''' date, user and medium, 15 and 16 first and last, 17 euro flag, 19 and 20 line counts, 21 to
    ''' 24 totals.
    ''' </summary>
    Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean

        ' check if fields already have been created (when a new record is loaded they don't...)
        If _returnFlow Is Nothing Then

            _approved = GetBoolean(row, 8)
            _sent = GetBoolean(row, 10)

            ' SetupFields must run before AssignInfluenceLists, which takes the field objects that
            ' SetupFields creates.
            SetupFields()
            AssignInfluenceLists()

        End If

        ' In Add mode the number and type come from configuration rather than the row; for
        ' example, with a highest return number of 41 the new header gets 42.
        If _mode = ActorX.Mode.Add Then

            ' get the next return number
            ReturnNumber.Value = _headerContext.PsiContext.HighestReturnNumber + 1

            ' vanaf versie 5.0.4.8n zijn er psi's die verschillende types mogen hebben in hetzelfde jaar
            ' deze op dataniveau bijhouden. daarom wordt returntype niet ingelezen uit psirec. In de plaats
            ' hiervan wordt het aantal mogelijke returntypes geteld. Er zijn 3 opties
            ' - 0  : dit mag gebeuren indien de overweg enkel de E-dichted aanbied (o.a. Ireland)
            ' - 1  : dan wordt dit type automatisch gekozen
            ' - >1: de gebruiker wordt gevraagd een keuze te maken
            If (_headerContext.YearInfo.CcReturnType.Count = 1) Then
                ' When exactly one type is allowed, its key is taken without asking the user.
                ReturnType.Value = _headerContext.YearInfo.CcReturnType.GetByIndex(0).Key

                ' see bug # 2410
                ' we only pre-fill normal for the nice users
            ElseIf OverallContext.AddedDeclarationIsNew Then

                ' When both ETS switches are on, a PSI whose arrival and dispatch categories are
                ' both Null is preselected to ETScnaType; otherwise the type is left empty for the
                ' user to pick. Without ETS, the plain Normal code is used.
                If OverallContext.EtsEnabled AndAlso _headerContext.PsiContext.EtsEnabled Then

                    If _headerContext.PsiContext.CategoryArrival = Types.ReturnCategory.Null AndAlso _
                       _headerContext.PsiContext.CategoryDispatch = Types.ReturnCategory.Null Then

                        ReturnType.Value = ReturnRecord.ETScnaType

                    Else

                        ReturnType.Value = String.Empty

                    End If
                Else

                    ReturnType.Value = TypeConverter.ToString(Types.ReturnType.Normal)

                End If


            End If

            ' The default currency flag follows IsEmuCountry; valValuesInEuro may overwrite it
            ' later.
            ValuesInEuro.Value = OverallContext.IsEmuCountry

        Else

            ' get header id
            ReturnNumber.Value = GetInteger(row, 0)

            ReturnPeriod.Value = GetString(row, 1)

            ' This is the stored type code; with ETS enabled it can be replaced below, based on
            ' the category.
            ReturnType.Value = GetString(row, 3)

            ValuesInEuro.Value = GetBoolean(row, 17)

        End If

        ' This runs after SetupFields, so a header lowered to Consult keeps the disabled
        ' ReturnType that was set up for Modify.
        If Mode = Mode.Modify AndAlso _headerContext.PeriodMismatch Then
            Mode = Mode.Consult
        End If

        ReturnFlow.Value = GetString(row, 2)

        ReturnCategory.Value = GetString(row, 4)

        If OverallContext.EtsEnabled Then

            ' For an ETS category, a stored Null type becomes NullETScnaType and any other stored
            ' type takes the category code. Fiscal and Combined categories also copy the category
            ' code into ReturnType, and all other categories keep the stored type.
            Select Case TypeConverter.ToReturnCategory(ReturnCategory.Value)

                Case Types.ReturnCategory.ETS ' see 2798
                    If TypeConverter.ToReturnType(ReturnType.Value) = Types.ReturnType.Null Then
                        ReturnType.Value = NullETScnaType
                    Else
                        ReturnType.Value = ReturnCategory.Value
                    End If
                Case Types.ReturnCategory.Fiscal, Types.ReturnCategory.Combined
                    ReturnType.Value = ReturnCategory.Value
            End Select
        End If

        ' Each optional field is filled only if SetupFields created it; columns of fields that do
        ' not exist are never read.
        If Not _isFirstReturn Is Nothing Then
            IsFirstReturn.Value = GetBoolean(row, 15)
        End If

        If Not _isLastReturn Is Nothing Then
            IsLastReturn.Value = GetBoolean(row, 16)
        End If
        If (Not _referenceReturn Is Nothing) Then
            ReferenceReturn.Value = GetString(row, 5)
        End If
        If (Not _invoiceTotal Is Nothing) Then
            InvoiceTotal.Value = GetDecimal(row, 23)
        End If
        If (Not _statisticalTotal Is Nothing) Then
            StatisticalTotal.Value = GetDecimal(row, 24)
        End If

        If (Not _netMassTotal Is Nothing) Then
            NetMassTotal.Value = GetDecimal(row, 22)
        End If

        If (Not _unitsTotal Is Nothing) Then
            UnitsTotal.Value = GetDecimal(row, 21)
        End If

        If (Not _isApproved Is Nothing) Then
            ' Approved and sent come from the flags cached before setup rather than from a second
            ' read of columns 8 and 10.
            IsApproved.Value = _approved
        End If

        If (Not _isCorrect Is Nothing) Then
            IsCorrect.Value = GetBoolean(row, 7)

        End If
        If (Not _isArchived Is Nothing) Then
            IsArchived.Value = GetBoolean(row, 9)

        End If
        If (Not _isSent Is Nothing) Then
            IsSent.Value = _sent
        End If

        If (Not _sendDate Is Nothing) Then
            ' The send time is shown as day/month/year hour:minute text in the local culture. It
            ' is a TextField, and OnSaveDataRow never writes column 11 back.
            SendDate.Value = String.Format(Culture.Settings.LocalCulture, "{0:dd/MM/yyyy HH:mm}", _
                                                              GetDateTime(row, 11))
        End If
        If (Not _sendUser Is Nothing) Then
            SendUser.Value = GetString(row, 12)
        End If
        If (Not _sendMedium Is Nothing) Then
            SendMedium.Value = GetString(row, 13)
        End If

        If (Not _lineCount Is Nothing) Then
            LineCount.Value = GetInteger(row, 19)
        End If
        If (Not _aggregatedLineCount Is Nothing) Then
            AggregatedLineCount.Value = GetInteger(row, 20)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Writes the header fields into the row. Columns 7 and 19 to 24 are written only by the
    ''' return-type branch at the end, and columns 8 to 13 are never written, so they keep whatever
    ''' the row held.
    ''' </summary>
    Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean

        ' The number is taken again from the current highest return number at save time rather
        ' than kept from load.
        If Mode = ActorX.Mode.Add Then ' get the next return number
            ReturnNumber.Value = _headerContext.PsiContext.HighestReturnNumber + 1
        End If

        row(0) = ReturnNumber.Value

        ' The flow is written before the ETS mapping so that the "-" flow set for the ETS codes
        ' overrides it.
        row(2) = ReturnFlow.Value

        If OverallContext.EtsEnabled Then
            ' ETScnaType is stored as the Normal type with flow "-" and NullETScnaType as Null
            ' with flow "-". The Combined and VIES codes are stored as Normal and keep the chosen
            ' flow, and all other codes are stored unchanged.
            Select Case ReturnType.Value
                Case ETScnaType
                    row(3) = TypeConverter.ToString(Types.ReturnType.Normal)
                    row(2) = "-"
                Case NullETScnaType
                    row(3) = TypeConverter.ToString(Types.ReturnType.Null)
                    row(2) = "-"
                Case CombinedcnaType, VIEScnaType
                    row(3) = TypeConverter.ToString(Types.ReturnType.Normal)
                Case Else
                    row(3) = ReturnType.Value
            End Select
        Else
            row(3) = ReturnType.Value
        End If

        row(1) = ReturnPeriod.Value

        row(4) = ReturnCategory.Value

        If Not _valuesInEuro Is Nothing Then
            row(17) = _valuesInEuro.Value
        End If

        If Not _isFirstReturn Is Nothing Then
            row(15) = _isFirstReturn.Value
        End If

        If Not _isLastReturn Is Nothing Then
            row(16) = _isLastReturn.Value
        End If

        ' A non-numeric reference, such as the empty value of a hidden field, leaves column 5 as
        ' it was.
        If Not _referenceReturn Is Nothing AndAlso Jalvedor.Alternative.IsNumeric(_referenceReturn.Value) Then
            row(5) = _referenceReturn.Value
        End If

        ' This switch tests the field value, not the translated column 3, so NullETScnaType is the
        ' only picker-only code it names explicitly.
        Select Case _returnType.Value

            Case TypeConverter.ToString(Types.ReturnType.Delete)

                ' Delete and Replace read the referenced return from _referenceReturnsCache. A
                ' delete copies all totals and line counts from it when the entry holds the
                ' referenced return, otherwise the loaded values stay; it marks the header correct.
                Dim head As ReturnsCacheObject = CType(_referenceReturnsCache(_referenceReturn.Value).Obj, ReturnsCacheObject)
                If head IsNot Nothing Then
                    row(23) = head.InvoiceTotal
                    row(24) = head.StatisticalTotal
                    row(22) = head.NetMassTotal
                    row(21) = head.UnitsTotal
                End If
                row(7) = True
                If head IsNot Nothing Then
                    row(19) = head.LineCount
                    row(20) = head.AggregatedLineCount
                End If

            ' A replacement copies only the line counts from the referenced header, and totals
            ' stay as loaded. The category column is overwritten from the header context unless
            ' that is Undefined.
            Case TypeConverter.ToString(Types.ReturnType.Replace)

                Dim head As ReturnsCacheObject = CType(_referenceReturnsCache(_referenceReturn.Value).Obj, ReturnsCacheObject)
                If head IsNot Nothing Then
                    row(19) = head.LineCount
                    row(20) = head.AggregatedLineCount
                End If

                If Not _headerContext.ReturnCategory = Types.ReturnCategory.Undefined Then
                    row(4) = TypeConverter.ToString(_headerContext.ReturnCategory)
                End If

            ' Null returns, stored or ETS, are always flagged correct in column 7.
            Case TypeConverter.ToString(Types.ReturnType.Null), NullETScnaType

                row(7) = True

            Case TypeConverter.ToString(Types.ReturnType.Normal)

                ' For a new Normal header, column 7 becomes True only when the year offers no Null
                ' return type. For example, if CcReturnType contains the Null code, the header
                ' starts as not correct.
                If _mode = Mode.Add Then
                    row(7) = Not _headerContext.YearInfo.CcReturnType.Contains(TypeConverter.ToString(Types.ReturnType.Null))
                End If

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Creates the field objects once, on the first load. Which fields exist depends on
    ''' configuration, on _mode and on the cached approved and sent flags, so the rest of the class
    ''' must cope with Nothing for the optional ones.
    ''' </summary>
    Private Sub SetupFields()

        Dim boolYesNoCache As String() = {Localisation.Constants.Yes, Localisation.Constants.No}
        _returnNumber = New NumberField("ReturnNumber", Me)
        _valuesInEuro = New BooleanField("ValuesInEuro", New valValuesInEuro(), Me, boolYesNoCache)
        _valuesInEuro.Mandatory = True

        ' The first and last indicators exist only when the overall context sends them.
        If OverallContext.SendFirstLastIndicator Then

            _isFirstReturn = New BooleanField("IsFirstReturn", Me, boolYesNoCache)
            _isFirstReturn.Mandatory = True

            _isLastReturn = New BooleanField("IsLastReturn", Me, boolYesNoCache)
            _isLastReturn.Mandatory = True

        End If

        _returnType = New EnumField("ReturnType", Me)
        _returnType.Mandatory = True

        ' Needs _returnType to exist and _mode to be set, because the list it builds differs for
        ' Add.
        SetupReturnTypeCache()

        If _mode = Mode.Modify Then
            _returnType.Enabled = False
        End If

        ' Without correction returns, both _referenceReturn and its cache stay Nothing.
        If _headerContext.YearInfo.AllowCorrectionReturns Then
            _referenceReturn = New EnumField("ReferenceReturn", New valReferenceReturn(), Me)
            _referenceReturn.Mandatory = True

            _referenceReturnsCache = New Cache("ReferenceReturns")
            _referenceReturnsCache.SortingColumn = CacheColumn.Key

            _referenceReturn.PickList = _referenceReturnsCache

        End If

        _returnFlow = New EnumField("ReturnFlow", New valReturnFlow(), Me)
        _returnFlow.Mandatory = True
        _returnFlow.PickList = _headerContext.YearInfo.CcReturnFlow

        _returnCategory = New EnumField("ReturnCategory", New valReturnCategory(), Me)
        _returnCategory.PickList = _headerContext.YearInfo.CcReturnCategory
        _returnCategory.Mandatory = True

        _returnPeriod = New EnumField("ReturnPeriod", New valReturnPeriod(), Me)
        _returnPeriod.Mandatory = True
        ' The period picklist assigned here is replaced per category by valReturnPeriod.
        _returnPeriod.MaxLength = 20
        _returnPeriod.PickList = OverallContext.PeriodCache

        ' Totals and status fields are created only for existing headers; in Add mode they stay
        ' Nothing.
        If _mode <> ActorX.Mode.Add Then

            ' SetupNumberField may return Nothing, hence each check. All four totals accept
            ' negative values.
            _invoiceTotal = Validation.Utility.SetupNumberField(_headerContext, "InvoiceTotal", Nothing, "InvoiceValue", Me)
            If (Not _invoiceTotal Is Nothing) Then
                _invoiceTotal.Mandatory = False
                _invoiceTotal.NegativeAllowed = True
            End If

            _statisticalTotal = Validation.Utility.SetupNumberField(_headerContext, "StatisticalTotal", Nothing, "StatisticalValue", Me)
            If (Not _statisticalTotal Is Nothing) Then
                _statisticalTotal.Mandatory = False
                _statisticalTotal.NegativeAllowed = True
            End If

            _unitsTotal = Validation.Utility.SetupNumberField(_headerContext, "UnitsTotal", Nothing, Me)
            If (Not _unitsTotal Is Nothing) Then
                _unitsTotal.Mandatory = False
                _unitsTotal.NegativeAllowed = True
            End If

            _netMassTotal = Validation.Utility.SetupNumberField(_headerContext, "NetMassTotal", Nothing, "NetMass", Me)
            If (Not _netMassTotal Is Nothing) Then
                _netMassTotal.Mandatory = False
                _netMassTotal.NegativeAllowed = True
            End If

            _lineCount = New NumberField("LineCount", Me)
            _lineCount.Mandatory = False

            _isApproved = New BooleanField("IsApproved", Me, boolYesNoCache)
            _isApproved.Mandatory = False
            ' The aggregated count exists only for approved headers, and the send details only for
            ' sent ones.
            If _approved Then
                _aggregatedLineCount = New NumberField("AggregatedLineCount", Me)
                If (Not _aggregatedLineCount Is Nothing) Then
                    _aggregatedLineCount.Mandatory = False
                End If

            End If

            _isSent = New BooleanField("IsSent", Me, boolYesNoCache)
            _isSent.Mandatory = False
            If _sent Then
                _sendDate = New TextField("SendDate", Me)
                _sendDate.Mandatory = False

                _sendUser = New TextField("SendUsed", Me)
                _sendUser.Mandatory = False

                _sendMedium = New EnumField("SendMedium", Me)
                _sendMedium.Mandatory = False

                ' A fixed list of send medium codes, each with a caption looked up in the EdiLog
                ' resources.
                _sendMedium.PickList = New Cache("SendMedia")
                With _sendMedium.PickList
                    .Add("D", Localisation.ResourceManager.GetCaption("Diskette", "EdiLog"))
                    .Add("T", Localisation.ResourceManager.GetCaption("Telecom", "EdiLog"))
                    .Add("F", Localisation.ResourceManager.GetCaption("Ftp", "EdiLog"))
                    .Add("E", Localisation.ResourceManager.GetCaption("NAEmail", "EdiLog"))
                    .Add("M", Localisation.ResourceManager.GetCaption("Mapi", "EdiLog"))
                    .Add("I", Localisation.ResourceManager.GetCaption("Smtp", "EdiLog"))
                    .Add("O", "OneGate")
                End With
            End If

            _isArchived = New BooleanField("IsArchived", Me, boolYesNoCache)
            _isArchived.Mandatory = False
            _isCorrect = New BooleanField("IsCorrect", Me, boolYesNoCache)
            _isCorrect.Mandatory = False


        End If

    End Sub

    ''' <summary>
    ''' Builds the ReturnType picklist; without ETS the year's list is used directly. With ETS a new
    ''' cache is built: for a year offering Normal, Null and Delete, a PSI with ETS enabled in Add
    ''' mode whose two categories are both Null gets ETScnaType, NullETScnaType and the Delete
    ''' entry. If either category is not Null, the plain Normal and Null entries with the Intrastat
    ''' caption are added as well.
    ''' </summary>
    Private Sub SetupReturnTypeCache()

        If OverallContext.EtsEnabled Then
            _returnType.PickList = New Cache("ReturnTypePlus")
            For Each item As CacheItem In _headerContext.YearInfo.CcReturnType
                If OverallContext.EtsEnabled Then

                    ' The ETS variants are offered when the PSI has ETS enabled or when an
                    ' existing header is shown, so a loaded ETS code still finds its entry in the
                    ' list.
                    If _headerContext.PsiContext.EtsEnabled OrElse _mode <> ActorX.Mode.Add Then

                        Select Case item.Key
                            Case TypeConverter.ToString(Types.ReturnType.Normal)
                                _returnType.PickList.Add(ETScnaType, item.Description & " " & Localisation.ResourceManager.GetCaption("ETS", "ReturnType"), "B")

                                If HeaderContext.PsiContext.CategoryArrival = Types.ReturnCategory.Null AndAlso _
                                   HeaderContext.PsiContext.CategoryDispatch = Types.ReturnCategory.Null AndAlso Mode = ActorX.Mode.Add Then

                                Else
                                    _returnType.PickList.Add(TypeConverter.ToString(Types.ReturnType.Normal), item.Description & " " & Localisation.ResourceManager.GetCaption("Intrastat", "ReturnType"), item.Extra)
                                End If

                            Case TypeConverter.ToString(Types.ReturnType.Null)
                                _returnType.PickList.Add(NullETScnaType, item.Description & " " & Localisation.ResourceManager.GetCaption("ETS", "ReturnType"), "N")

                                If HeaderContext.PsiContext.CategoryArrival = Types.ReturnCategory.Null AndAlso _
                                   HeaderContext.PsiContext.CategoryDispatch = Types.ReturnCategory.Null AndAlso Mode = ActorX.Mode.Add Then

                                Else
                                    _returnType.PickList.Add(TypeConverter.ToString(Types.ReturnType.Null), item.Description & " " & Localisation.ResourceManager.GetCaption("Intrastat", "ReturnType"), item.Extra)
                                End If

                            Case Else
                                ' Types other than Normal and Null, such as the correction types,
                                ' are copied unchanged.
                                _returnType.PickList.Add(item)
                        End Select

                    Else
                        _returnType.PickList.Add(item)
                    End If
                Else
                    _returnType.PickList.Add(item)
                End If
            Next
        Else
            _returnType.PickList = _headerContext.YearInfo.CcReturnType

        End If


    End Sub

    ''' <summary>
    ''' Declares, for each field, the fields that depend on it; the validators call IsInfluencedBy
    ''' to learn which change triggered them. _referenceReturn may be Nothing here when correction
    ''' returns are off.
    ''' </summary>
    Private Sub AssignInfluenceLists()

        Validation.Utility.AssignInfluenceList(_returnType, New AnyField() {_referenceReturn, _returnFlow, _returnCategory, _returnPeriod})
        Validation.Utility.AssignInfluenceList(_referenceReturn, New AnyField() {_returnFlow, _returnCategory, _returnPeriod})
        Validation.Utility.AssignInfluenceList(_returnFlow, New AnyField() {_returnCategory, _returnPeriod})

        ' In FR and PT, a change of period also re-evaluates ReturnFlow, which depends on the
        ' period year there.
        If OverallContext.MemberState = MemberState.FR OrElse OverallContext.MemberState = MemberState.PT Then
            Validation.Utility.AssignInfluenceList(_returnPeriod, New AnyField() {_returnType, _returnCategory, _returnFlow})
        Else
            Validation.Utility.AssignInfluenceList(_returnPeriod, New AnyField() {_returnType, _returnCategory})
        End If

    End Sub

    ''' <summary>
    ''' Validator for ReferenceReturn. It shows the field only for the Change, Delete and Replace
    ''' types, fills its picklist and, in Add mode, rejects a reference that another header already
    ''' uses.
    ''' </summary>
    Private Class valReferenceReturn
        Inherits EnumValidator
        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

            With CType(field.InfluenceGroup, ReturnRecord)

                ' Reset on every pass so that ModifyReferenced reflects only the current value.
                ._modifyReferenced = False

                If Not .ReturnType.IsValid Then
                    field.Visible = False
                Else

                    Dim referenceType As Types.ReturnType = TypeConverter.ToReturnType(._returnType.Value)

                    Select Case referenceType

                        Case Types.ReturnType.Change, Types.ReturnType.Delete, Types.ReturnType.Replace

                            ' When ReturnType triggered the evaluation, all candidate headers for
                            ' that type are reloaded.
                            If field.IsInfluencedBy(._returnType) Then

                                .CreateReferenceReturnsCache(referenceType)
                            ElseIf field.Value <> String.Empty And Not ._mode = ActorX.Mode.Add Then

                                ' in case of consult, price change, add reference to previous return
                                ._referenceReturnsCache.Clear()
                                ' For an existing header, only its own reference is listed, with
                                ' the formatted number as its description, and the field is
                                ' locked.
                                ._referenceReturnsCache.Add(field.Value, Formatters.FormatReturnNumber(field.Value))
                                ._referenceReturnsCache.LastUpdated += 1
                                ._referenceReturnsCache.Refresh()
                                field.Enabled = False

                            End If

                            ' Switching from a non-correction type starts with an empty reference
                            ' instead of a leftover value.
                            If Not field.Visible Then
                                field.Value = ""
                                field.Visible = True
                            End If

                        Case Else

                            field.Visible = False

                    End Select
                End If

            End With

            MyBase.Evaluate(field)

            ' Only new headers are checked. An existing header that holds a reference would itself
            ' be counted by CheckModified.
            If field.Value <> String.Empty And CType(field.InfluenceGroup, ReturnRecord)._mode = ActorX.Mode.Add Then

                ' The reference number is read as a 32-bit integer.
                Dim refReturn As Integer = Convert.ToInt32(field.Value, CultureInfo.InvariantCulture)
                If CType(field.InfluenceGroup, ReturnRecord).CheckModified(refReturn) Then

                    field.IsValid = False
                    CType(field.InfluenceGroup, ReturnRecord)._modifyReferenced = True

                End If

            End If
        End Sub

    End Class

    ''' <summary>
    ''' Validator for ReturnFlow. It copies and locks the flow from a referenced header, hides it
    ''' for the ETS type codes, and otherwise pins it when the PSI has only one usable category.
    ''' </summary>
    Private Class valReturnFlow
        Inherits EnumValidator
        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

            With CType(field.InfluenceGroup, ReturnRecord)

                Dim returnFlow As EnumField = field

                If Not ._returnType.IsValid Then

                    field.Visible = False

                Else

                    field.Visible = True

                    If Not ._referenceReturn Is Nothing AndAlso ._referenceReturn.Visible Then

                        If (._referenceReturn.IsValid) Then

                            If Not ._mode = ActorX.Mode.Add Then

                                Select Case ._returnType.Value

                                    ' "E" and "N" are the values of ETScnaType and NullETScnaType.
                                    Case "E", "N"

                                        returnFlow.Visible = False

                                    Case Else

                                        returnFlow.PickList = ._headerContext.YearInfo.CcReturnFlow

                                End Select

                            Else

                                ' In Add mode the referenced header is read from the cache: an ETS
                                ' category there hides the flow, and its flow is copied in either
                                ' case.
                                If TypeConverter.ToReturnCategory( _
                                        CType(._referenceReturnsCache(._referenceReturn.Value).Obj, ReturnsCacheObject).ReturnCategory) = Types.ReturnCategory.ETS Then

                                    returnFlow.Visible = False

                                Else

                                    returnFlow.PickList = ._headerContext.YearInfo.CcReturnFlow

                                End If
                                returnFlow.Value = CType(._referenceReturnsCache(._referenceReturn.Value).Obj, ReturnsCacheObject).ReturnFlow
                            End If
                            ' A valid reference fixes the flow, so the field is locked and marked
                            ' valid whatever its value.
                            returnFlow.Enabled = False
                            returnFlow.IsValid = True
                        Else
                            returnFlow.Visible = False
                        End If

                    Else

                        returnFlow.Enabled = Not .ConsultOnly
                        returnFlow.PickList = ._headerContext.YearInfo.CcReturnFlow

                        Select Case ._returnType.Value
                            Case "E", "N"
                                returnFlow.Visible = False
                        End Select
                        ' The VIES and Combined codes pin the flow to "D" and lock it, while
                        ' ETScnaType leaves it alone. FR and PT periods with the year prefixes
                        ' listed below keep the flow editable.
                        If Not .ConsultOnly Then
                            If ._returnType.Value = "V" Then
                                returnFlow.Value = "D"
                                returnFlow.Enabled = False
                            ElseIf ._returnType.Value = "E" Then
                            ElseIf ._returnType.Value = "C" Then
                                returnFlow.Value = "D"
                                returnFlow.Enabled = False
                            ElseIf OverallContext.MemberState = MemberState.FR AndAlso _
                               Not (._returnPeriod Is Nothing) AndAlso Not (._returnPeriod.Value Is Nothing) AndAlso (._returnPeriod.Value.StartsWith("2010") OrElse ._returnPeriod.Value.StartsWith("2009")) Then
                                ' fix for bug 4123
                                ' in FR the cat setting should be changeable till end 2010
                            ElseIf OverallContext.MemberState = MemberState.PT AndAlso _
                               Not (._returnPeriod Is Nothing) AndAlso Not (._returnPeriod.Value Is Nothing) AndAlso (._returnPeriod.Value.StartsWith("2011") OrElse ._returnPeriod.Value.StartsWith("2010")) Then
                                ' fix for bug 9464
                            ElseIf PsiContext.Current.CategoryArrival = Types.ReturnCategory.Null Then
                                ' A Null CategoryArrival pins the flow to "D", for which
                                ' valReturnCategory takes CategoryDispatch; a Null
                                ' CategoryDispatch pins "A". The value is written only in Add, so
                                ' existing headers keep their stored flow, but the field is locked
                                ' either way.
                                If ._mode = ActorX.Mode.Add Then returnFlow.Value = "D"
                                returnFlow.Enabled = False
                            ElseIf PsiContext.Current.CategoryDispatch = Types.ReturnCategory.Null Then
                                If ._mode = ActorX.Mode.Add Then returnFlow.Value = "A"
                                returnFlow.Enabled = False
                            End If
                        End If
                    End If

                End If
            End With

            MyBase.Evaluate(field)

        End Sub

    End Class

    ''' <summary>
    ''' Validator for ReturnCategory. It derives the category from the reference, from the ETS type
    ''' codes or from the PSI category of the flow, and in FR and PT offers a per-year list while
    ''' the period year is within the cutoff.
    ''' </summary>
    Private Class valReturnCategory
        Inherits EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

            With field

                Dim record As ReturnRecord = CType(.InfluenceGroup, ReturnRecord)

                ' In FR and PT the field stays editable only when the user changed it, or when a
                ' flow change triggered it and it was already editable. Everywhere else it is
                ' always locked.
                If OverallContext.MemberState = MemberState.FR OrElse OverallContext.MemberState = MemberState.PT Then

                    .Enabled = .IsInfluencedBy(field) _
                            OrElse (.IsInfluencedBy(record._returnFlow) AndAlso field.Enabled)

                Else

                    .Enabled = False

                End If

                ' Hidden until the return type is valid.
                If Not record._returnType.IsValid Then

                    field.Visible = False

                Else

                    ' svn 566
                    field.Visible = True

                    If Not record._referenceReturn Is Nothing AndAlso record._referenceReturn.Visible Then

                        If (record._referenceReturn.IsValid) Then

                            If (record._mode = ActorX.Mode.Add) Then

                                ' A new correction header inherits the referenced header's
                                ' category.
                                .Value = CType(record._referenceReturnsCache(record._referenceReturn.Value).Obj, ReturnsCacheObject).ReturnCategory

                            End If

                            .IsValid = True
                            .Visible = True

                            If OverallContext.MemberState = MemberState.FR OrElse OverallContext.MemberState = MemberState.PT Then
                                .PickList = OverallContext.CategoriesCache
                            End If
                        Else

                            .Visible = False

                        End If
                    Else

                        ' svn 566
                        If Not record.ConsultOnly AndAlso (.IsInfluencedBy(record._returnFlow) OrElse _
                                                           field.IsInfluencedBy(record._returnPeriod) OrElse _
                                                           field.IsInfluencedBy(record._returnType) OrElse _
                                                           field.Value = String.Empty) Then

                            ' Reached only when not consult-only and the flow, period or type
                            ' changed, or the value is still empty, so a loaded value survives
                            ' unrelated re-evaluations. The ETS type codes fix the category
                            ' outright.
                            Select Case record._returnType.Value
                                Case NullETScnaType, ETScnaType
                                    field.Value = TypeConverter.ToString(Types.ReturnCategory.ETS)
                                    field.Visible = True

                                Case VIEScnaType
                                    field.Value = TypeConverter.ToString(Types.ReturnCategory.Fiscal)
                                    field.Visible = True

                                Case CombinedcnaType
                                    field.Value = TypeConverter.ToString(Types.ReturnCategory.Combined)
                                    field.Visible = True

                                Case Else

                                    ' An existing header keeps its category unless the flow itself
                                    ' changed. Flow "A" takes PsiContext.Current.CategoryArrival,
                                    ' "D" takes CategoryDispatch, and any other flow hides the
                                    ' field.
                                    If record._mode <> ActorX.Mode.Modify OrElse field.InfluencedBy Is record._returnFlow Then

                                        If record._returnFlow.Value = "A" Then
                                            field.Value = TypeConverter.ToString(PsiContext.Current.CategoryArrival)
                                            field.Visible = True
                                        ElseIf record._returnFlow.Value = "D" Then
                                            field.Value = TypeConverter.ToString(PsiContext.Current.CategoryDispatch)
                                            field.Visible = True
                                        Else
                                            field.Visible = False
                                        End If
                                    End If

                                    If record._mode = ActorX.Mode.Add AndAlso _
                                       field.Value = TypeConverter.ToString(Types.ReturnCategory.Null) AndAlso _
                                       Not OverallContext.MemberState = MemberState.FR Then
                                        ' 2906 : 
                                        '   in case of add, if ReturnCategory = Null then clear ReturnType/ReturnCateory to avoid
                                        '   system atomatically selecting 'ETS Null return on '0' category
                                        record.SetupReturnTypeCache()
                                        record._returnType.Value = Nothing
                                        field.Value = Nothing
                                    End If

                                    If OverallContext.MemberState = MemberState.FR OrElse OverallContext.MemberState = MemberState.PT Then

                                        ' The year comes from the period, so the field is locked
                                        ' when there is no period or when the flow is anything but
                                        ' "A" or "D".
                                        If Not (String.IsNullOrEmpty(record._returnPeriod.Value)) Then

                                            If ("A".Equals(record._returnFlow.Value) OrElse "D".Equals(record._returnFlow.Value)) Then


                                                Dim flow As Types.ReturnFlow = TypeConverter.ToFlow(record._returnFlow.Value)
                                                Dim headerYear As Integer = TypeConverter.YearOfPeriod(record._returnPeriod.Value)
                                                If OverallContext.MemberState = MemberState.PT Then
                                                    ' PT allows the choice for years before its cutoff,
                                                    ' FR up to and including its cutoff year.
                                                    .Enabled = headerYear < 2012
                                                Else
                                                    ' create dropdown list from the year info corresponding to the return period.
                                                    .Enabled = headerYear <= 2010
                                                End If

                                                If .Enabled Then

                                                    .PickList = GetReturnCategoryForFlowAndYear(flow, headerYear)

                                                    ' A value that is missing from the new list is
                                                    ' cleared, so the user must pick again.
                                                    If (.PickList.Contains(field.Value)) Then
                                                        ' no need to rest von default value
                                                    Else
                                                        field.Value = String.Empty
                                                    End If

                                                Else

                                                    ' Locked years take their list from the latest year
                                                    ' info rather than from the period's year.
                                                    .PickList = OverallContext.LatestYearInfo.CcReturnCategory

                                                End If

                                            Else

                                                .Enabled = False

                                            End If
                                        Else

                                            .Enabled = False

                                        End If

                                    End If

                            End Select

                            ' Validity is checked against the categories of the header context's
                            ' year info. For example, a PSI category that is missing from that
                            ' list makes the field invalid.
                            .IsValid = record._headerContext.YearInfo.CcReturnCategory.Contains(.Value)
                        Else
                            .IsValid = True
                        End If
                    End If
                End If
                MyBase.Evaluate(field)
            End With

        End Sub

        ''' <summary>
        ''' Builds the FR and PT category list for one flow and year; a year outside
        ''' MinYear..MaxYear falls back to MaxYear. Key "0" is always dropped and "F" is dropped for
        ''' Arrival, so a year list of "0", "F", "1" gives only "1" for Arrival and "F", "1" for
        ''' Dispatch. The result is sorted on the Extra column.
        ''' </summary>
        Private Shared Function GetReturnCategoryForFlowAndYear(ByVal flow As Types.ReturnFlow, ByVal year As Integer) As Cache

            Dim yearlyCache As Cache
            If OverallContext.MinYear <= year AndAlso year <= OverallContext.MaxYear Then
                yearlyCache = OverallContext.YearContext(year).CcReturnCategory
            Else
                yearlyCache = OverallContext.YearContext(OverallContext.MaxYear).CcReturnCategory
            End If

            Dim result As New Cache("FR_Categories")
            For Each cacheitem As Caching.CacheItem In yearlyCache
                If cacheitem.Key <> "0" Then
                    If (flow = Types.ReturnFlow.Arrival) Then
                        If cacheitem.Key <> "F" Then
                            result.Add(cacheitem)
                        End If
                    Else
                        result.Add(cacheitem)
                    End If
                End If
            Next
            result.SortingColumn = Caching.CacheColumn.Extra
            Return result

        End Function

    End Class

    ''' <summary>
    ''' Validator for ReturnPeriod. It hides the field until the type and any visible flow are set,
    ''' copies the period from a reference, chooses the period list by category and passes a valid
    ''' period to the header context.
    ''' </summary>
    Private Class valReturnPeriod
        Inherits EnumValidator
        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

            With field

                Dim record As ReturnRecord = CType(.InfluenceGroup, ReturnRecord)

                ' AndAlso binds tighter than OrElse: the field hides when the type is invalid, or
                ' when the flow exists, is shown and is still empty.
                If Not record._returnType.IsValid OrElse (Not record._returnFlow Is Nothing) AndAlso record._returnFlow.Visible AndAlso record._returnFlow.IsEmpty Then

                    .Visible = False

                Else

                    .Visible = True

                    If Not record._referenceReturn Is Nothing AndAlso _
                       record._referenceReturn.Visible Then
                        If (record._referenceReturn.IsValid) Then

                            ' fix svn 327
                            ' set value when adding number based on choosen referenced number
                            If record._mode = ActorX.Mode.Add Then
                                ' A new correction header takes the referenced header's period,
                                ' and the field is locked.
                                .Value = CType(record._referenceReturnsCache(record._referenceReturn.Value).Obj, ReturnsCacheObject).ReturnPeriod
                            End If

                            .IsValid = True
                            .Visible = True
                            .Enabled = False
                        Else
                            .Visible = False
                        End If
                    Else
                        .Visible = True
                        ' Editable in Add and Modify, read-only in Consult.
                        .Enabled = record._mode <> ActorX.Mode.Consult

                    End If
                End If

                ' Fiscal takes the quarter list, ETS takes quarters in LU and years elsewhere, and
                ' every other case uses the normal period list.
                If OverallContext.EtsEnabled AndAlso record._returnCategory.IsValid Then

                    Select Case TypeConverter.ToReturnCategory(record._returnCategory.Value)

                        Case Types.ReturnCategory.Fiscal
                            field.PickList = OverallContext.PeriodQuarterCache

                        Case Types.ReturnCategory.ETS
                            If OverallContext.MemberState = MemberState.LU Then
                                field.PickList = OverallContext.PeriodQuarterCache
                            Else
                                field.PickList = OverallContext.PeriodYearCache
                            End If

                        Case Else
                            field.PickList = OverallContext.PeriodCache

                    End Select

                Else
                    field.PickList = OverallContext.PeriodCache
                End If

                MyBase.Evaluate(field)

                ' The period is handed to the header context only once it is valid. The category
                ' must then appear in YearInfo.CcReturnCategory, or a period the base check
                ' accepted becomes invalid.
                If (.IsValid AndAlso record._returnCategory.IsValid) Then
                    record._headerContext.ReturnPeriod = field.Value
                    .IsValid = record._headerContext.YearInfo.CcReturnCategory.Contains(record._returnCategory.Value)
                End If
            End With
            ' Runs last, on the final validity of the field.
            ExBE7_DontAllow2006ReturnsForIllegalPsis(field)
        End Sub

        ''' <summary>
        ''' For MemberState.BE, a PSI whose current id is longer than 12 characters may not use
        ''' periods with the year prefix named in the condition. This check can only turn a valid
        ''' field invalid, never the reverse.
        ''' </summary>
        Private Shared Sub ExBE7_DontAllow2006ReturnsForIllegalPsis( _
         ByVal field As Validation.EnumField)

            If OverallContext.MemberState = MemberState.BE _
                AndAlso field.IsValid _
                AndAlso PsiContext.CurrentId.Length > 12 _
                AndAlso field.Value.StartsWith("2006") Then
                ' svn 5448:
                field.IsValid = False
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Validator for ValuesInEuro. When the year does not let the user choose the reference
    ''' currency, the value is fixed from IsEmuCountry and hidden; otherwise it follows the
    ''' referenced header or stays editable.
    ''' </summary>
    Private Class valValuesInEuro
        Inherits EnumValidator
        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)

            With field

                Dim record As ReturnRecord = CType(.InfluenceGroup, ReturnRecord)

                If (Not record._headerContext.YearInfo.UserReferenceCurrency) Then

                    ' svn 3778, Czech wants ValuesInEuro, user doesn't get to choose, based on year default.
                    If OverallContext.IsEmuCountry Then
                        .Value = Boolean.TrueString
                    Else
                        .Value = Boolean.FalseString
                    End If
                    .Visible = False

                Else

                    If (Not record._returnType.IsValid) Then
                        .Visible = False
                    Else
                        .Visible = True

                        If (Not record._referenceReturn Is Nothing AndAlso record._referenceReturn.Visible) Then
                            If (record._referenceReturn.IsValid) Then
                                If record._mode = ActorX.Mode.Add Then

                                    ' A new correction header copies the referenced header's euro
                                    ' flag, and the field is locked.
                                    If CType(record._referenceReturnsCache(record._referenceReturn.Value).Obj, ReturnsCacheObject).ValuesInEuro Then
                                        .Value = Boolean.TrueString
                                    Else
                                        .Value = Boolean.FalseString
                                    End If

                                End If
                                .IsValid = True
                                .Visible = True
                                .Enabled = False
                            Else
                                .Visible = False
                            End If
                        Else
                            .Visible = True
                            .Enabled = True
                        End If
                    End If
                End If
            End With

            MyBase.Evaluate(field)

        End Sub

    End Class

    ''' <summary>
    ''' Returns True when at least one header already has this number as its ReferenceReturn. A
    ''' reply of Nothing, DBNull or integer 0 counts as none; the Integer argument is formatted into
    ''' the SQL as plain digits with the invariant culture.
    ''' </summary>
    Public Function CheckModified(ByVal referenceNumber As Integer) As Boolean

        ' svn 1732 - verify if referenced header hasn't already been modified
        Dim command As String = _
            String.Format(CultureInfo.InvariantCulture, _
                          "SELECT COUNT(*) FROM ReturnHeaders WHERE ReferenceReturn={0}", referenceNumber)
        Dim reply As Object = _headerContext.PsiContext.Connection.Execute(command)

        If (reply Is Nothing OrElse reply Is Convert.DBNull _
           OrElse 0.Equals(reply)) Then

            'geen return gevonden dus in ieder geval geen reference return
            Return False

        End If
        Return True

    End Function

    ''' <summary>
    ''' Looks for a clashing header with the same flow: one in the same period and, except for ETS
    ''' and Fiscal categories under ETS, an unsent one in the previous month. Both results come out
    ''' through the ByRef flags and are combined with Or for the return value. Delete, Change and
    ''' Replace return False at once and leave the flags as the caller passed them.
    ''' </summary>
    Public Function CheckHeaderAlreadyExists(ByRef unsentPreviousHeader As Boolean, _
                            ByRef samePeriodHeader As Boolean) As Boolean

        Dim returnType As Types.ReturnType = TypeConverter.ToReturnType(_returnType.Value)

        Select Case returnType

            ' Return type delete niet controleren
            Case Types.ReturnType.Delete, Types.ReturnType.Change, Types.ReturnType.Replace

                Return False

            Case Else
        End Select

        ' check presence of similar header for current or previous period
        ' bug 2007
        Dim command As New PritalorCommand
        command.Connection = _headerContext.PsiContext.Connection

        Dim where As String = String.Empty
        Dim category As Types.ReturnCategory = TypeConverter.ToReturnCategory(_returnCategory.Value)

        ' Under ETS, other categories are compared only with headers of the same category. ETS and
        ' Fiscal categories are compared with headers whose category is neither 'F' nor 'E'.
        If OverallContext.EtsEnabled Then

            ' bug 3106, when declaring ETS no need to check if previous return in times has been done
            If Not category = Types.ReturnCategory.ETS _
            AndAlso Not category = Types.ReturnCategory.Fiscal Then

                where = String.Concat(" AND ReturnCategory = '", EscapeSqlText(_returnCategory.Value), "'")

            Else

                where = " AND ReturnCategory <> 'F' AND ReturnCategory <> 'E' "
            End If

        End If

        ' The {0} slot is filled twice below: first with PreviousPeriod() plus an IsSent = 0
        ' filter, then with the header's own period.
        Dim baseCommand As String = _
            String.Concat("SELECT Count(*) ", _
                          "FROM   ReturnHeaders ", _
                          "WHERE      ReturnPeriod = '{0}' ", _
                          " AND ReturnFlow = '", EscapeSqlText(_returnFlow.Value), "'", _
                          where)

        If OverallContext.EtsEnabled Then

            If category = Types.ReturnCategory.ETS OrElse category = Types.ReturnCategory.Fiscal Then

                unsentPreviousHeader = False
                ' Skips the previous-period query for ETS and Fiscal categories.
                GoTo samePeriodCheck

            End If
        End If

        command.CommandText = _
            String.Concat(String.Format(CultureInfo.InvariantCulture, _
                                        baseCommand, _
                                        PreviousPeriod()), _
                          " AND IsSent = 0")

        ' Any unsent header with the same flow and filter in the previous month sets the flag.
        unsentPreviousHeader = CInt(command.ExecuteScalar()) > 0

samePeriodCheck:

        command.CommandText = _
            String.Format(CultureInfo.InvariantCulture, _
                          baseCommand, _
                          EscapeSqlText(_returnPeriod.Value))
        ' The same-period count includes headers whatever their IsSent state.
        samePeriodHeader = CInt(command.ExecuteScalar()) > 0

        command.Dispose()

        Return unsentPreviousHeader Or samePeriodHeader

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String

        If value Is Nothing Then
            Return String.Empty
        End If
        Return value.Replace("'", "''")

    End Function

    ''' <summary>
    ''' Steps a period of four year digits followed by two month digits back one month; it needs at
    ''' least six characters. A period ending in 05 gives the same year ending in 04, while one
    ''' ending in 01 gives 12 with the year lowered by one.
    ''' </summary>
    Private Function PreviousPeriod() As String

        Dim previousMonth As String = _returnPeriod.Value.Substring(4, 2)
        Dim previousYear As String

        If previousMonth = "01" Then
            previousMonth = "12"
            previousYear = (ToDecimal(_returnPeriod.Value.Substring(0, 4)) - Decimal.One).ToString(CultureInfo.InvariantCulture)
        Else
            previousYear = _returnPeriod.Value.Substring(0, 4)
            ' The "00" format keeps two digits, so month 10 minus one gives "09".
            previousMonth = (ToDecimal(previousMonth) - Decimal.One).ToString("00", CultureInfo.InvariantCulture)
        End If
        Return String.Concat(previousYear, previousMonth)

    End Function

    ''' <summary>
    ''' Fills _referenceReturnsCache with the sent headers that a correction of the given type may
    ''' reference, together with the fields the validators copy. Each entry carries a display number
    ''' made of the workstation text and the return number padded to six digits, so workstation W
    ''' and number 42 give W000042.
    ''' </summary>
    Public Sub CreateReferenceReturnsCache(ByVal returnType As Types.ReturnType)

        Dim psiContext As PsiContext = _headerContext.PsiContext
        Dim formattedNumber As String = String.Format(CultureInfo.InvariantCulture, _
                                                      "'{0}'+ FORMAT(ReturnNumber, '000000') AS FormattedNumber", OverallContext.Workstation)
        Dim columns As String = String.Format(CultureInfo.InvariantCulture, _
                                              " ReturnNumber, {0}, ReturnPeriod, ReturnFlow, ReturnCategory, ValuesInEuro, UnitsTotal, NetMassTotal, InvoiceTotal, StatisticalTotal, LineCount, AggregatedLineCount, ReturnType", _
                                              formattedNumber)

        ' don't exclude the year we are adding the returns in this cache, 
        ' irregularities will be caught by using the 'AsHeaderCommand' option when syncing records
        ' see bugs 2%5, 3%7, 4%1, 4%7(ExBE124 obsolete?), 5%1, 5%6
        ' In reality, there will however be many ill cases that will be lost for validation during add
        Dim command As String = String.Format(CultureInfo.InvariantCulture, _
                                              "SELECT {0} FROM ReturnHeaders WHERE IsSent = -1 ", columns)
        If returnType = Types.ReturnType.Replace And _mode = Mode.Add Then
            ' only allow the previous add of a replacement return only when un-archived  
            command &= " AND IsArchived = 0 "
            If OverallContext.MemberState = MemberState.FR Then
                ' we don't allow replacement of returns only containing null lines                      
                command &= " AND ReturnType <> '0' "
            End If
        End If

        Dim years As String = String.Empty
        ' If only the first and third configured years list the type, the filter becomes two
        ' LEFT(returnperiod,4) comparisons joined by OR. If no year lists it, the cache is emptied
        ' instead of queried.
        For i As Integer = OverallContext.MinYear To OverallContext.MaxYear
            If OverallContext.YearContext(i).CcReturnType.Contains(TypeConverter.ToString(returnType)) Then
                If Not years = "" Then
                    years &= " OR "
                End If
                years &= "LEFT(returnperiod,4) = " & i.ToString(CultureInfo.InvariantCulture)
            End If
        Next

        If Not years = "" Then

            command &= "AND (" & years & " )"

            Dim tempCmd As New PritalorCommand
            tempCmd.Connection = psiContext.Connection

            ' ReferenceReturnFactory turns each row into a ReturnsCacheObject; the validators and
            ' OnSaveDataRow cast each entry's Obj back to that type.
            CacheManager.FillCache(_referenceReturnsCache, command, tempCmd, False, AddressOf ReturnsCacheObject.ReferenceReturnFactory)

        Else

            _referenceReturnsCache.Clear()

        End If

    End Sub


End Class
End Namespace
