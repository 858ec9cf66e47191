' Builds the option record behind the official-output report screen: a set of report-kind
' checkboxes, a return flow, a from/to period range, an optional draft return number and a
' selection field whose pick list depends on the checked option. The constructor creates every
' field, then wires influence lists so that changing one field re-runs the nested validators of
' the fields it lists. Those validators read sibling fields through the owning record to enable,
' hide, fill or clear their field. ReportKind turns the checked option into a report type, and the
' load/save overrides carry all choices through per-user settings under the "Report" context.
Imports IDEP.Context
Imports Validation
Imports Jalvedor.Database
Imports System.Globalization

Namespace IDEP.FieldSets.Gui
Public Class ReportRecord
    Inherits Validation.InfluenceGroup

    ''' <summary>
    ''' Settings context and caption context shared by the load/save overrides and by valSelection
    ''' when it looks up captions.
    ''' </summary>
    Private Const CONTEXT_NAME As String = "Report"

    ''' <summary>
    ''' The report options are mutually interpreted by priority in ReportKind and valSelection;
    ''' PartnerCountry, OriginCountry, PartnerVat, Procedure and SpecialTotal are only created when
    ''' OverallContext allows them, so they may be Nothing and every reader null-checks them.
    ''' </summary>
    Private _partnerCountry As BooleanField
    Private _originCountry As BooleanField
    Private _partnerVat As BooleanField
    Private _totalsByPsi As BooleanField
    Private _cn8Code As BooleanField
    Private _transactionsByPartner As BooleanField
    Private _procedure As BooleanField
    Private _specialTotal As BooleanField
    Private _returnFlow As EnumField
    Private _fromPeriod As EnumField
    Private _toPeriod As EnumField
    Private _returnNumber As EnumField
    Private _selection As EnumField
    Private _settings As New Configuration.UserSettings(CONTEXT_NAME, True, False)
    Private _usePsiGoodsCode As BooleanField
    Private _showUnitQualifier As BooleanField
    Private _landscape As BooleanField
    Private _portrait As BooleanField
    ''' <summary>
    ''' Set only by valSelection when the CN8 option is evaluated, and read by ReportKind to choose
    ''' between PsiGoodsCode and Cn8Code; it keeps whatever the last selection evaluation left.
    ''' </summary>
    Private _psiGoodsCodeMode As Boolean

    ' To avoid loading the draftheaders, maintain a cache
    Private _returnNumbersCache As Caching.Cache


    ''' <summary>
    ''' Fields must exist before AssignInfluenceLists runs, since the influence lists are built from
    ''' the field references.
    ''' </summary>
    Public Sub New()
        MyBase.New("OfficialOutput")
        SetupFields()
        AssignInfluenceLists()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Creates every field, with its validator and pick list, that AssignInfluenceLists and the
    ''' validators later rely on.
    ''' </summary>
    Private Sub SetupFields()
        ' Setup partner country
        If OverallContext.ApplicableInThresholds("PartnerCountry") Then
            _partnerCountry = New BooleanField("PartnerCountry", Me, Nothing, Nothing)
        End If

        ' Setup origin country
        If OverallContext.ApplicableInThresholds("OriginCountry") Then
            _originCountry = New BooleanField("OriginCountry", Me, Nothing, Nothing)
        End If

        ' Setup partner vat
        If OverallContext.UsePsiPartners Then
            _partnerVat = New BooleanField("PartnerVat", Me, Nothing, Nothing)
        End If

        ' Setup procedure
        If OverallContext.ApplicableInThresholds("Procedure") Then
            _procedure = New BooleanField("Procedure", Me, Nothing, Nothing)
        End If

        ' Setup supplementary field for "transactions by partner"
        _transactionsByPartner = New BooleanField("TransactionsByPartner", Me, Nothing, Nothing)

        ' Setup supplementary field for "totals by partner"
        _totalsByPsi = New BooleanField("TotalsByPsi", Me, Nothing, Nothing)

        ' Setup special totals for France only
        If OverallContext.MemberState = Culture.EU.MemberState.FR Then
            _specialTotal = New BooleanField("Total", Me, Nothing, Nothing)
        End If

        ' Setup Cn code
        _cn8Code = New BooleanField("Cn8Code", Me, Nothing, Nothing)

        ' Setup return numbers
        _returnNumbersCache = New Caching.Cache("DraftReturnNumbers")

        ' Go to the database to get this information
        Dim pattern As String = String.Format(CultureInfo.InvariantCulture, "'{0}'+FORMAT(ReturnNumber, '000000') AS FormattedNumber", Replace(OverallContext.Workstation, "'", "''"))
        Dim select_stmt As String
        ' Both queries read only non-archived headers; for LU, returns whose ReturnCategory is 'E'
        ' are also left out of the pick list.
        If OverallContext.MemberState = Culture.EU.MemberState.LU Then
            select_stmt = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, {0}, ReturnType, ReturnFlow, ReturnPeriod, IsCorrect, IsApproved, IsSent, SendDate, LineCount FROM ReturnHeaders WHERE IsArchived=0 AND ReturnCategory <> 'E' ORDER BY ReturnNumber", pattern)
        Else
            select_stmt = String.Format(CultureInfo.InvariantCulture, "SELECT ReturnNumber, {0}, ReturnType, ReturnFlow, ReturnPeriod, IsCorrect, IsApproved, IsSent, SendDate, LineCount FROM ReturnHeaders WHERE IsArchived=0 ORDER BY ReturnNumber", pattern)
        End If
        Dim cmd As New PritalorCommand
        cmd.Connection = PsiContext.Current.Connection
        ' Loads the draft headers once into the cache; valReturnFlow and valPeriod later look up
        ' the chosen return here by its number instead of querying again.
        Caching.CacheManager.FillCache(_returnNumbersCache, select_stmt, cmd, False, New Caching.FillCacheObj(AddressOf CacheObjects.ReturnsCacheObject.DraftReturnFactory))
        _returnNumbersCache.SortingColumn = Caching.CacheColumn.Description

        ' Setup Return number
        _returnNumber = New EnumField("ReturnNumber", Nothing, Me)
        _returnNumber.Mandatory = False
        _returnNumber.PickList = _returnNumbersCache
        ' Six characters matches the zero-padded return number width used in the query.
        _returnNumber.MaxLength = 6

        ' Setup flows
        _returnFlow = New EnumField("ReturnFlow", New valReturnFlow, Me)
        _returnFlow.Mandatory = True
        _returnFlow.PickList = OverallContext.LatestYearInfo.CcReturnFlow


        ' ==== Setup the period pick list ========
        Dim period_cache As New Caching.Cache("ReturnPeriod")
        Dim is_set As Boolean = False
        ' Descending sort key for the period cache: each entry added takes one less than the
        ' previous one, so newer periods get smaller keys and sort first.
        Dim sort_as As Integer = 900
        Dim last_year As Integer = OverallContext.MaxYear

        ' is_set starts False and nothing in this loop sets it, so only monthly entries are added
        ' to the cache here.
        For y As Integer = 1996 To last_year
            If is_set Then
                Dim year_extended_id As String = y.ToString(CultureInfo.InvariantCulture)
                period_cache.Add(year_extended_id, year_extended_id, sort_as.ToString("000", CultureInfo.InvariantCulture))
            End If

            Dim months As Integer
            ' Years before the current year contribute all twelve months; the current year and any
            ' later one up to MaxYear only contribute months up to today's month.
            If y < Configuration.ApplicationSettings.CurrentYear Then ' Before the current year, return for 12 months
                months = 12
            Else ' In the current year, only the months up to the current one
                months = System.DateTime.Today.Month
            End If

            For m As Integer = 1 To months
                If is_set AndAlso (m Mod 3) = 1 Then
                    sort_as -= 1
                    ' Integer division maps months 1, 4, 7, 10 to quarters 1, 2, 3, 4 (e.g. 7 \ 3
                    ' + 1 = 3).
                    Dim q As Integer = m \ 3 + 1
                    Dim semi_annual_id As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:0}", y, q)
                    Dim header As String = Localisation.ResourceManager.GetCaption(q.ToString("0", CultureInfo.InvariantCulture), "Quarter")
                    Dim semi_annual As String
                    ' A caption containing a placeholder is used as a format string with year and
                    ' quarter; otherwise the year is appended after the caption.
                    If header.IndexOf("{", StringComparison.Ordinal) >= 0 Then
                        semi_annual = String.Format(CultureInfo.InvariantCulture, header, y, q)
                    Else
                        semi_annual = String.Format(CultureInfo.InvariantCulture, "{0} {1}", header, y)
                    End If
                    period_cache.Add(semi_annual_id, semi_annual, sort_as.ToString("000", CultureInfo.InvariantCulture))
                End If

                ' The id is year then two-digit month, e.g. March 2021 gives "202103"; fixed width
                ' means comparing ids as strings gives chronological order, which valPeriod relies
                ' on.
                Dim id As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}{1:00}", y, m)
                Dim month As String = Localisation.ResourceManager.MonthName(m)
                Dim description As String = String.Format(CultureInfo.InvariantCulture, "{1} {0}", y, month)
                ' The first month of 1996 gets key "899", the next "898", and so on; the keys stay
                ' three-digit strings, so sorting on Extra puts the latest month at the top.
                sort_as -= 1

                period_cache.Add(id, description, sort_as.ToString("000", CultureInfo.InvariantCulture))
            Next
        Next
        period_cache.SortingColumn = Caching.CacheColumn.Extra

        _fromPeriod = New EnumField("FromPeriod", New valPeriod, Me)
        _fromPeriod.Mandatory = True
        ' From and To share one cache instance, so both lists offer the same periods in the same
        ' order.
        _fromPeriod.PickList = period_cache
        _fromPeriod.MaxLength = 20

        _toPeriod = New EnumField("ToPeriod", New valPeriod, Me)
        _toPeriod.Mandatory = True
        _toPeriod.PickList = period_cache
        _toPeriod.MaxLength = 20

        ' Setup the selection pick list -- involves nothing control table
        _selection = New EnumField("Selection", New valSelection, Me)
        _selection.Mandatory = True

        _usePsiGoodsCode = New BooleanField("UsePsiGoodsCode", New ValUsePsiGoodsCode, Me, Nothing, Nothing)


        _showUnitQualifier = New BooleanField("ShowUnitQualifier", Me, Nothing, Nothing)
        ' The unit qualifier option gets its own validator, which shows it only for the partner
        ' country, origin country and partner VAT reports.
        CType(_showUnitQualifier, EnumField).Validator = New valShowUnitQualifier()
        _landscape = New BooleanField("Landscape", Me, Nothing, Nothing)
        _portrait = New BooleanField("Portrait", Me, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each call names a field and then the fields that are re-evaluated when it changes;
    ''' validators test IsInfluencedBy or InfluencedBy to learn which field started the evaluation.
    ''' </summary>
    Private Sub AssignInfluenceLists()
        Validation.Utility.AssignInfluenceList(_partnerCountry, _returnFlow, _selection, _showUnitQualifier) ' The selection list must be refreshed AFTER the ReturnFlow field is validated
        Validation.Utility.AssignInfluenceList(_originCountry, _returnFlow, _selection, _showUnitQualifier) ' Refresh after validating the ReturnFlow
        Validation.Utility.AssignInfluenceList(_partnerVat, _returnFlow, _selection, _showUnitQualifier)
        Validation.Utility.AssignInfluenceList(_totalsByPsi, _returnFlow, _selection, _showUnitQualifier)
        ' CN8 additionally refreshes UsePsiGoodsCode, whose visibility follows the CN8 checkbox.
        Validation.Utility.AssignInfluenceList(_cn8Code, _returnFlow, _selection, _usePsiGoodsCode, _showUnitQualifier)
        Validation.Utility.AssignInfluenceList(_transactionsByPartner, _returnFlow, _selection, _showUnitQualifier)
        Validation.Utility.AssignInfluenceList(_procedure, _returnFlow, _selection, _showUnitQualifier)
        Validation.Utility.AssignInfluenceList(_specialTotal, _returnFlow, _selection, _showUnitQualifier)
        Validation.Utility.AssignInfluenceList(_returnFlow, _selection) ' The selection list must be refreshed AFTER the ReturnFlow field is validated
        ' From and To influence each other so the range check in valPeriod runs again whichever
        ' end is edited.
        Validation.Utility.AssignInfluenceList(_fromPeriod, _toPeriod)
        Validation.Utility.AssignInfluenceList(_toPeriod, _fromPeriod)
        ' Toggling UsePsiGoodsCode makes valSelection switch between the PSI goods code list and
        ' the CN8 list.
        Validation.Utility.AssignInfluenceList(_usePsiGoodsCode, _selection)
        ' Choosing a return number re-evaluates flow and both periods so they can be locked and
        ' filled from the cached return.
        Validation.Utility.AssignInfluenceList(_returnNumber, _returnFlow, _fromPeriod, _toPeriod)
    End Sub

    ''' <summary>
    ''' Returns the kind of the first checked option in a fixed priority order, skipping options
    ''' that were not created; with nothing checked the result is Unknown.
    ''' </summary>
    Public ReadOnly Property ReportKind() As Output.ReportType
        Get
            If _partnerCountry IsNot Nothing AndAlso _partnerCountry.Value Then
                Return Output.ReportType.PartnerCountry
            ElseIf _originCountry IsNot Nothing AndAlso _originCountry.Value Then
                Return Output.ReportType.OriginCountry
            ElseIf _partnerVat IsNot Nothing AndAlso _partnerVat.Value Then
                Return Output.ReportType.PartnerVat
            ElseIf _totalsByPsi IsNot Nothing AndAlso _totalsByPsi.Value Then
                Return Output.ReportType.TotalsByPsi
            ElseIf _cn8Code IsNot Nothing AndAlso _cn8Code.Value Then
                ' The CN8 option maps to two report types depending on the mode last set by
                ' valSelection.
                If _psiGoodsCodeMode Then
                    Return Output.ReportType.PsiGoodsCode
                Else
                    Return Output.ReportType.Cn8Code
                End If
            ElseIf _transactionsByPartner IsNot Nothing AndAlso _transactionsByPartner.Value Then
                Return Output.ReportType.TransactionsByPartner
            ElseIf _procedure IsNot Nothing AndAlso _procedure.Value Then
                Return Output.ReportType.Procedure
            ElseIf _specialTotal IsNot Nothing AndAlso _specialTotal.Value Then
                Return Output.ReportType.SpecialTotal
            Else
                Return Output.ReportType.Unknown
            End If
        End Get
    End Property

    Private Class valShowUnitQualifier
        Inherits EnumValidator

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Shows the field only while partner country, origin country or partner VAT is checked;
        ''' every other report hides it.
        ''' </summary>
        Public Overrides Sub Evaluate(ByVal [field] As EnumField)
            If [field] Is Nothing Then Return

            Dim record As ReportRecord = CType([field].InfluenceGroup, ReportRecord)

            If record.PartnerCountry IsNot Nothing AndAlso record.PartnerCountry.Value Then
                [field].Visible = True
            ElseIf record.OriginCountry IsNot Nothing AndAlso record.OriginCountry.Value Then
                [field].Visible = True
            ElseIf record.PartnerVat IsNot Nothing AndAlso record.PartnerVat.Value Then
                [field].Visible = True
            Else
                [field].Visible = False
            End If
        End Sub
    End Class

    Private Class valReturnFlow
        Inherits EnumValidator
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' With a return number chosen, the flow is locked to that return's flow; otherwise it is
        ''' editable unless the evaluation was started by checking partner VAT.
        ''' </summary>
        Public Overrides Sub Evaluate(ByVal [field] As EnumField)
            If [field] Is Nothing Then Return

            Dim record As ReportRecord = CType([field].InfluenceGroup, ReportRecord)
            ' Setup the validation process
            [field].Enabled = record.ReturnNumber.IsEmpty

            If Not [field].Enabled Then
                ' A number not found in the cache yields Nothing, which clears the flow before the
                ' base checks run.
                Dim ret As CacheObjects.ReturnsCacheObject = CType(record._returnNumbersCache.Obj(record.ReturnNumber.Value), CacheObjects.ReturnsCacheObject)
                If ret Is Nothing Then
                    [field].Value = Nothing
                Else
                    [field].Value = ret.ReturnFlow
                End If

                MyBase.Evaluate([field])
                Return
            End If

            ' Normal handling

            If record.PartnerVat IsNot Nothing AndAlso [field].IsInfluencedBy(record.PartnerVat) AndAlso record.PartnerVat.Value Then
                [field].Value = "D"
                [field].Enabled = False
            Else
                [field].Enabled = True
            End If

            MyBase.Evaluate([field])
        End Sub

    End Class

    Private Class valSelection
        Inherits EnumValidator
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Repopulates or hides the selection according to the checked report option, clears a
        ''' stale value when the option or flow changes, and runs the base checks only while the
        ''' field is visible.
        ''' </summary>
        Public Overrides Sub Evaluate(ByVal [field] As EnumField)
            Dim clear_on_influence As Boolean = False
            If [field] Is Nothing Then Return

            Dim record As ReportRecord = CType([field].InfluenceGroup, ReportRecord)

            [field].Visible = True
            [field].Mandatory = True

            Dim influence As AnyField = [field].InfluencedBy
            Dim entry As EntryControls.EnumEntry = CType([field].Control, EntryControls.EnumEntry)

            ' A report checkbox other than UsePsiGoodsCode started this evaluation: unchecking it
            ' hides the field and stops, and checking it marks the value for clearing, since the
            ' old value belonged to another list.
            If influence IsNot Nothing AndAlso (TypeOf influence Is BooleanField And influence IsNot record.UsePsiGoodsCode) Then
                If Not CType(influence, BooleanField).Value Then
                    [field].Visible = False
                    Return
                End If
                clear_on_influence = True ' Clear when influenced by another field, but not by usepsigoodscode.
            End If

            ' When the user edits the selection itself, the list is left as is and only the
            ' mandatory flag is relaxed for transactions by partner.
            If [field].IsInfluencedBy([field]) Then
                ' Transactions by partner doesn't require a value
                If record.TransactionsByPartner IsNot Nothing AndAlso record.TransactionsByPartner.Value Then
                    [field].Mandatory = False
                End If
            Else
                ' Resets the entry mode each time, because only the CN8 branch turns on free edit
                ' and hides the drop list.
                entry.FreeEdit = False
                entry.NoDropList = False

                ' The field needs to be (re-)populated
                If record.PartnerCountry IsNot Nothing AndAlso record.PartnerCountry.Value Then ' Selecting partner country
                    [field].PickList = OverallContext.LatestYearInfo.CcPartnerCountries
                    [field].Caption = Localisation.ResourceManager.GetCaptionUI(record.PartnerCountry.Name, CONTEXT_NAME)
                    [field].MaxLength = 2
                    entry.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                ElseIf record.OriginCountry IsNot Nothing AndAlso record.OriginCountry.Value Then  ' Selecting origin country
                    [field].PickList = OverallContext.LatestYearInfo.CcCountryCodes
                    [field].Caption = Localisation.ResourceManager.GetCaptionUI(record.OriginCountry.Name, CONTEXT_NAME)
                    [field].MaxLength = 2
                    entry.AssignShowFields(Caching.CacheColumn.Extra, Caching.CacheColumn.Description)
                ElseIf record.PartnerVat IsNot Nothing AndAlso record.PartnerVat.Value Then ' Partner plus VAT Id
                    [field].PickList = PsiContext.Current.CcPsiPartners
                    [field].Caption = Localisation.ResourceManager.GetCaptionUI(record.PartnerVat.Name, CONTEXT_NAME)
                    [field].MaxLength = OverallContext.FieldLength("PartnerVat")
                    entry.AssignShowFields(New Caching.CacheColumn(0) {})
                ElseIf record.TotalsByPsi IsNot Nothing AndAlso record.TotalsByPsi.Value Then ' SInce we removed our 'sender' option in the psi export plug-in
                    [field].PickList = OverallContext.CcDeclarants
                    [field].Caption = Localisation.ResourceManager.GetCaptionUI(record.TotalsByPsi.Name, CONTEXT_NAME)
                    [field].MaxLength = OverallContext.PsiVatFormat.Length
                    entry.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                ElseIf record.Cn8Code IsNot Nothing AndAlso record.Cn8Code.Value Then  ' CN8 code selected
                    ' UsePsiGoodsCode chooses between the PSI goods code list and the CN8 list,
                    ' and records the choice in _psiGoodsCodeMode for ReportKind.
                    If record._usePsiGoodsCode.Value Then
                        [field].PickList = PsiContext.Current.CcPsiGoodsCodes
                        [field].Caption = Localisation.ResourceManager.GetCaptionUI("PsiGoodsCode", CONTEXT_NAME)
                        [field].MaxLength = OverallContext.FieldLength("PsiGoodsCode")
                        entry.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                        record._psiGoodsCodeMode = True
                    Else
                        [field].PickList = OverallContext.LatestYearInfo.CcCN8GoodsCodes
                        [field].Caption = Localisation.ResourceManager.GetCaptionUI("Cn8Code", CONTEXT_NAME)
                        [field].MaxLength = 8
                        entry.NoDropList = True
                        entry.AssignShowFields(New Caching.CacheColumn(0) {})
                        ' Free edit lets a code not in the CN8 list be typed, which the Chapter 98
                        ' handling at the end may then accept.
                        entry.FreeEdit = True ' Chapter 98 codes
                        record._psiGoodsCodeMode = False
                    End If
                    ' A value from one goods code list is meaningless in the other, so switching
                    ' lists empties it.
                    If [field].IsInfluencedBy(record._usePsiGoodsCode) Then ' It changed!
                        [field].Clear()
                    End If
                    If Not record._psiGoodsCodeMode Then entry.AssignShowFields(New Caching.CacheColumn(0) {})
                ElseIf record.TransactionsByPartner IsNot Nothing AndAlso record.TransactionsByPartner.Value Then
                    ' Only make visible for the 'D' flow
                    If OverallContext.UsePsiPartners AndAlso record.ReturnFlow.Value = "D" Then
                        [field].PickList = PsiContext.Current.CcPsiPartners
                        [field].Caption = Localisation.ResourceManager.GetCaptionUI("TransactionsByPartner", CONTEXT_NAME)
                        [field].MaxLength = OverallContext.FieldLength("PartnerVat")
                        entry.AssignShowFields(New Caching.CacheColumn(0) {})
                        [field].Mandatory = False
                    Else
                        [field].Visible = False
                        [field].Value = String.Empty
                    End If
                ElseIf record.Procedure IsNot Nothing AndAlso record.Procedure.Value Then
                    ' Procedure lists differ per flow, so a flow change also empties the previous
                    ' value.
                    If [field].IsInfluencedBy(record.ReturnFlow) Then clear_on_influence = True
                    If record.Procedure IsNot Nothing Then

                        [field].Caption = Localisation.ResourceManager.GetCaptionUI(record.Procedure.Name, CONTEXT_NAME)
                    End If
                    ' Flow "A" and "D" each have their own procedure list; any other flow,
                    ' including an empty one, hides the field.
                    Select Case record.ReturnFlow.Value
                        Case "A"
                            [field].PickList = OverallContext.LatestYearInfo.CcAStatisticalProcedures
                            entry.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                        Case "D"
                            [field].PickList = OverallContext.LatestYearInfo.CcDStatisticalProcedures
                            entry.AssignShowFields(Caching.CacheColumn.Key, Caching.CacheColumn.Description)
                        Case Else
                            ' Hide
                            [field].Visible = False
                    End Select
                Else
                    [field].Visible = False
                End If
            End If

            ' Hidden fields skip both clearing and validation.
            If [field].Visible Then
                If (clear_on_influence) Then [field].Value = String.Empty
                ' On the CN8 list, HandleChapter98Code gets the value first and the base checks
                ' run only when it returns False; on any other list the base checks always run.
                If [field].PickList IsNot OverallContext.LatestYearInfo.CcCN8GoodsCodes OrElse Not Utility.HandleChapter98Code([field], OverallContext.LatestYearInfo.CcChapter98Codes) Then
                    MyBase.Evaluate([field])
                End If
            End If
        End Sub
    End Class

    Private Class valPeriod
        Inherits EnumValidator
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' With a return number chosen, the period is locked to that return's period; otherwise the
        ''' base checks run and then From must not be after To.
        ''' </summary>
        Public Overrides Sub Evaluate(ByVal [field] As EnumField)
            If [field] Is Nothing Then Return

            ' Setup the validation process
            Dim record As ReportRecord = CType([field].InfluenceGroup, ReportRecord)
            [field].Enabled = record.ReturnNumber.IsEmpty

            If Not [field].Enabled Then
                ' As in valReturnFlow, a number missing from the cache clears the period.
                Dim ret As CacheObjects.ReturnsCacheObject = CType(record._returnNumbersCache.Obj(record.ReturnNumber.Value), CacheObjects.ReturnsCacheObject)
                If ret Is Nothing Then
                    [field].Value = Nothing
                Else
                    [field].Value = ret.ReturnPeriod
                End If

                MyBase.Evaluate([field])
                Return
            End If

            ' Normal handling, it is enabled
            MyBase.Evaluate([field]) ' Evaluate the field's checks
            With [field] ' Evaluate the value bounds
                ' The range check runs only when the base checks passed and InfluencedByOther is
                ' False.
                If .IsValid And Not .InfluencedByOther Then
                    ' Ids compare chronologically as strings, e.g. From "202105" with To "202103"
                    ' marks From invalid; From is only checked when To has a value.
                    If [field] Is record.FromPeriod Then
                        If Not record.ToPeriod.IsEmpty Then
                            If .Value > record.ToPeriod.Value Then
                                .IsValid = False
                            End If
                        End If
                    Else ' Must be greater than from
                        If .Value < record.FromPeriod.Value Then
                            .IsValid = False
                        End If
                    End If
                End If
            End With
        End Sub
    End Class

    Private Class ValUsePsiGoodsCode
        Inherits EnumValidator
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Runs the base checks, then shows the option only while the CN8 checkbox is checked.
        ''' </summary>
        Public Overrides Sub Evaluate(field As EnumField)
            If field Is Nothing Then Return
            Dim rec As ReportRecord = DirectCast(field.InfluenceGroup, ReportRecord)
            MyBase.Evaluate(field)
            ' Same cases as for CN8
            field.Visible = rec._cn8Code.Value

        End Sub
    End Class

    Public ReadOnly Property PartnerCountry() As BooleanField
        Get
            Return _partnerCountry
        End Get
    End Property
    Public ReadOnly Property OriginCountry() As BooleanField
        Get
            Return _originCountry
        End Get
    End Property
    Public ReadOnly Property PartnerVat() As BooleanField
        Get
            Return _partnerVat
        End Get
    End Property
    Public ReadOnly Property TotalsByPsi() As BooleanField
        Get
            Return _totalsByPsi
        End Get
    End Property
    Public ReadOnly Property SpecialTotal() As BooleanField
        Get
            Return _specialTotal
        End Get
    End Property
    Public ReadOnly Property Cn8Code() As BooleanField
        Get
            Return _cn8Code
        End Get
    End Property
    Public ReadOnly Property TransactionsByPartner() As BooleanField
        Get
            Return _transactionsByPartner
        End Get
    End Property
    Public ReadOnly Property Procedure() As BooleanField
        Get
            Return _procedure
        End Get
    End Property

    Public ReadOnly Property ReturnFlow() As EnumField
        Get
            Return _returnFlow
        End Get
    End Property
    Public ReadOnly Property FromPeriod() As EnumField
        Get
            Return _fromPeriod
        End Get
    End Property
    Public ReadOnly Property ToPeriod() As EnumField
        Get
            Return _toPeriod
        End Get
    End Property
    Public ReadOnly Property ReturnNumber() As EnumField
        Get
            Return _returnNumber
        End Get
    End Property
    Public ReadOnly Property Selection() As EnumField
        Get
            Return _selection
        End Get
    End Property
    Public ReadOnly Property UsePsiGoodsCode() As BooleanField
        Get
            Return _usePsiGoodsCode
        End Get
    End Property
    Public ReadOnly Property ShowUnitQualifier() As BooleanField
        Get
            Return _showUnitQualifier
        End Get
    End Property
    Public ReadOnly Property Portrait() As BooleanField
        Get
            Return _portrait
        End Get
    End Property
    Public ReadOnly Property Landscape() As BooleanField
        Get
            Return _landscape
        End Get
    End Property

    ''' <summary>
    ''' Restores a checkbox from the user settings under its own field name; options that were not
    ''' created are skipped.
    ''' </summary>
    Private Sub AssignSettingValue(ByVal field As BooleanField)
        If field IsNot Nothing Then
            field.Value = _settings.GetBoolean(field.Name)
        End If
    End Sub

    ''' <summary>
    ''' Restores an enum field under its own name, leaving it untouched when no setting is stored.
    ''' </summary>
    Private Sub AssignSettingValue(ByVal field As EnumField)
        If field IsNot Nothing Then
            ' Null testing needed to avoid re-triggering actions
            Dim value As String = _settings.GetString(field.Name)
            If value IsNot Nothing Then field.Value = value
        End If
    End Sub

    ''' <summary>
    ''' The data row is not read; every value comes from the user settings, options and flow first,
    ''' then periods, return number and selection.
    ''' </summary>
    Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean
        AssignSettingValue(_partnerCountry)
        AssignSettingValue(_originCountry)
        AssignSettingValue(_partnerVat)
        AssignSettingValue(_totalsByPsi)
        AssignSettingValue(_cn8Code)
        AssignSettingValue(_procedure)
        AssignSettingValue(_transactionsByPartner)
        AssignSettingValue(_specialTotal)
        AssignSettingValue(_usePsiGoodsCode)
        ' Unlike the other checkboxes, the unit qualifier defaults to True when no setting exists.
        _showUnitQualifier.Value = _settings.GetBoolean(_showUnitQualifier.Name, True)
        _returnFlow.Value = _settings.GetString("ReturnFlow")
        _fromPeriod.Value = _settings.GetString("FromPeriod")
        _toPeriod.Value = _settings.GetString("ToPeriod")

        Dim number As String = _settings.GetString("ReturnNumber")
        ' A saved return number is restored only if the cache still holds it; since the cache
        ' query skips archived headers, a return archived since the last save is dropped.
        If _returnNumbersCache IsNot Nothing AndAlso _returnNumbersCache.Contains(number) Then
            _returnNumber.Value = _settings.GetString("ReturnNumber")
        End If
        ' Selection is restored after the options and flow whose validators set its list and
        ' visibility.
        AssignSettingValue(_selection)

        ' Any stored value other than "Landscape" selects portrait; with no stored value the
        ' default is landscape. The "Orientiation" key must match the one written by
        ' OnSaveDataRow.
        Dim orientiation As String = _settings.GetString("Orientiation", "Landscape")
        If "Landscape".Equals(orientiation) Then
            _landscape.Value = True
            _portrait.Value = False
        Else
            _landscape.Value = False
            _portrait.Value = True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes every choice back to the user settings under the same keys OnLoadDataRow reads; the
    ''' data row is not used.
    ''' </summary>
    Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean
        ' Options that were not created for this context are not saved, so their settings keep any
        ' earlier value.
        If _partnerCountry IsNot Nothing Then _settings.Save(_partnerCountry.Name, _partnerCountry.Value)
        If _originCountry IsNot Nothing Then _settings.Save(_originCountry.Name, _originCountry.Value)
        If _partnerVat IsNot Nothing Then _settings.Save(_partnerVat.Name, _partnerVat.Value)
        If _totalsByPsi IsNot Nothing Then _settings.Save(_totalsByPsi.Name, _totalsByPsi.Value)
        If _cn8Code IsNot Nothing Then _settings.Save(_cn8Code.Name, _cn8Code.Value)
        If _transactionsByPartner IsNot Nothing Then _settings.Save(_transactionsByPartner.Name, _transactionsByPartner.Value)
        If _procedure IsNot Nothing Then _settings.Save(_procedure.Name, _procedure.Value)
        If _specialTotal IsNot Nothing Then _settings.Save(_specialTotal.Name, _specialTotal.Value)
        If _usePsiGoodsCode IsNot Nothing Then _settings.Save(_usePsiGoodsCode.Name, _usePsiGoodsCode.Value)

        _settings.Save(_showUnitQualifier.Name, _showUnitQualifier.Value)
        _settings.Save("ReturnFlow", _returnFlow.Value)
        _settings.Save("FromPeriod", _fromPeriod.Value)
        _settings.Save("ToPeriod", _toPeriod.Value)
        _settings.Save("Selection", _selection.Value)
        _settings.Save("ReturnNumber", _returnNumber.Value)

        ' Only the landscape flag is saved, as a string; portrait is derived from it on load.
        If _landscape.Value Then
            _settings.Save("Orientiation", "Landscape")
        Else
            _settings.Save("Orientiation", "Portrait")
        End If
        Return True
    End Function
End Class
End Namespace
