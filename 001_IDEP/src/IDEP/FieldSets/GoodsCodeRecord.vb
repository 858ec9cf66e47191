' Edits one goods-code record, which links a record key to a CN8 goods code, an optional
' additional code, a net mass factor name, a goods description and a "needs validation" flag. Four
' nested validators run through the field framework's influence lists: validating the CN8 code
' sets the flag and transposition state, raises UnitQualifierChanged and rebuilds the pick lists
' for factors and additional codes that the other validators then read. SetupFields must create
' the fields before AssignInfluenceLists links them. OnLoadDataRow and OnSaveDataRow map the
' fields to row columns 2 to 6, and may store the description as a marker derived from the CN8
' code instead of its text.
Imports System.Collections
Imports System.Data
Imports System.Globalization

Imports EH
Imports IDEP.CacheObjects
Imports IDEP.Context
Imports CN8
Imports Localisation
Imports Utility
Imports Validation

Namespace IDEP.FieldSets
    ''' <summary>
    ''' The record's state lives in its private fields, and the nested validators change that state
    ''' directly through the field's InfluenceGroup.
    ''' </summary>
    Public Class GoodsCodeRecord
        Inherits KeyFieldSet

        ''' <summary>
        ''' Validates the CN8 code, sets NeedsValidation and the transposition state, and rebuilds
        ''' the factor and additional-code pick lists that the other validators read.
        ''' </summary>
        Private Class ValCN8Code
            Inherits EnumValidator
            Public Sub New()
                MyBase.New()
            End Sub

            Public Overrides Sub Evaluate(ByVal [field] As EnumField)
                With [field]
                    Dim goodsRec As GoodsCodeRecord = CType(.InfluenceGroup, GoodsCodeRecord)
                    Dim newCode As Cn8CodeCacheObject = Nothing
                    Dim oldCode As Cn8CodeCacheObject = Nothing

                    ' When the chapter 98 helper returns True, the lookups are skipped and both
                    ' cache objects stay Nothing, so the qualifier below ends up Nothing.
                    If Not Utility.HandleChapter98Code([field], OverallContext.LatestYearInfo.CcChapter98Codes) Then
                        ' An empty code also falls into the "both Nothing" branch below, so it
                        ' ends up invalid with NeedsValidation cleared.
                        If .Value Is Nothing OrElse .Value.Length = 0 Then
                            .IsValid = False


                            .IsEmpty = True
                        Else
                            .IsEmpty = False

                            newCode = CType(OverallContext.LatestYearInfo.CcCN8GoodsCodes.Obj(.Value), Cn8CodeCacheObject)

                            ' The previous year is only consulted when the code is unknown this
                            ' year, is flagged as changed or new during PSI operations, or was
                            ' already marked as needing validation.
                            If newCode Is Nothing OrElse (goodsRec.DuringPsiOperations AndAlso _
                                                        (newCode.CodeIsChanged OrElse newCode.CodeIsNew)) OrElse _
                                                        goodsRec.NeedsValidation.Value Then

                                If goodsRec._previousYearContext IsNot Nothing Then
                                    oldCode = CType(goodsRec.PreviousYearContext.CcCN8GoodsCodes.Obj(.Value), Cn8CodeCacheObject)
                                End If

                            End If
                        End If

                        ' Outcomes: known in neither year gives invalid; only last year gives
                        ' valid with "CodeOfLastYear"; this year only gives valid; both years with
                        ' more than one last-year transposition gives "ReusedCode". In every other
                        ' case the status is cleared.
                        If newCode Is Nothing Then
                            If oldCode Is Nothing Then
                                .IsValid = False

                                goodsRec.NeedsValidation.Value = False
                                goodsRec._transpositionStatus = Nothing
                            Else
                                .IsValid = True

                                goodsRec.NeedsValidation.Value = True
                                goodsRec._transpositionStatus = "CodeOfLastYear"
                                goodsRec._transpositionList = oldCode.Transposition
                            End If
                        Else
                            .IsValid = True
                            If oldCode Is Nothing Then
                                goodsRec.NeedsValidation.Value = False
                                goodsRec._transpositionStatus = Nothing
                            Else
                                If Not oldCode.Transposition Is Nothing AndAlso oldCode.Transposition.Count > 1 Then
                                    goodsRec.NeedsValidation.Value = True
                                    goodsRec._transpositionStatus = "ReusedCode"
                                    goodsRec._transpositionList = oldCode.Transposition
                                Else
                                    goodsRec._transpositionStatus = Nothing
                                    goodsRec.NeedsValidation.Value = False
                                End If
                            End If
                        End If
                    End If

                    ' While importing, the qualifier, event and pick lists are left untouched, so
                    ' _curQualifier keeps the value from the last non-import evaluation.
                    If goodsRec.ImportInProgress Then
                        Return
                    End If

                    Dim newQualifier As String
                    If .IsValid Then
                        ' The unit qualifier of this year's code wins, then last year's code; an
                        ' invalid code has no qualifier.
                        newQualifier = If(newCode Is Nothing, If(oldCode Is Nothing, Nothing, oldCode.UnitQualifier), newCode.UnitQualifier)
                    Else
                        newQualifier = Nothing
                    End If

                    ' VB string comparison treats Nothing and "" as equal, so switching between
                    ' those two raises no event.
                    If newQualifier <> goodsRec._curQualifier Then
                        goodsRec.RaiseUnitQualifierChanged(newQualifier)
                        goodsRec._curQualifier = newQualifier

                        If goodsRec.FactorName IsNot Nothing Then
                            ' The factor list is only rebuilt when the qualifier actually changes,
                            ' not on every evaluation.
                            goodsRec._ccApplicableFactors.Clear()
                            Dim nmfCacheObject As NetMassFactorCacheObject
                            For Each factorCI As Caching.CacheItem In goodsRec.PsiContext.CcNetMassFactors
                                nmfCacheObject = CType(factorCI.Obj, NetMassFactorCacheObject)
                                If nmfCacheObject.UnitQualifier = newQualifier Then
                                    ' Keyed by factor name, with the factor formatted invariantly
                                    ' as the description, e.g. 1234.5 gives "1,234.5".
                                    goodsRec._ccApplicableFactors.Add(nmfCacheObject.FactorName, nmfCacheObject.Factor.ToString("#,##0.########", CultureInfo.InvariantCulture), nmfCacheObject)
                                End If
                            Next
                            goodsRec._ccApplicableFactors.Refresh()
                            ' Increments LastUpdated so that the rebuilt list is marked as
                            ' changed.
                            goodsRec._ccApplicableFactors.LastUpdated += 1
                        End If
                    End If

                    If goodsRec.AdditionalCode IsNot Nothing Then
                        ' Cleared on every evaluation, and refilled only when the code is valid
                        ' and non-empty; otherwise it stays empty and valAdditionalCode hides the
                        ' field.
                        goodsRec._ccApplicableAddGoodsCodes.Clear()

                        If .IsValid AndAlso Not .IsEmpty Then
                            For Each additionalCodeCI As Caching.CacheItem In OverallContext.LatestYearInfo.CcAdditionalGoodsCodes
                                ' Picks the entries whose key starts with the CN8 code, leaving
                                ' out any whose description is "*"; each one is re-keyed by its
                                ' description.
                                If additionalCodeCI.Key.StartsWith(.Value) AndAlso additionalCodeCI.Description <> "*" Then
                                    goodsRec._ccApplicableAddGoodsCodes.Add(additionalCodeCI.Description, New Caching.CacheItem(additionalCodeCI.Description, additionalCodeCI.Extra))
                                End If
                            Next
                            goodsRec._ccApplicableAddGoodsCodes.Refresh()
                            goodsRec._ccApplicableAddGoodsCodes.LastUpdated += 1
                        End If
                    End If
                End With
            End Sub
        End Class

        ''' <summary>
        ''' During import it checks the value against the full additional-code cache; in interactive
        ''' use it relies on the pick list that ValCN8Code filled.
        ''' </summary>
        Private Class valAdditionalCode
            Inherits EnumValidator
            Public Sub New()
                MyBase.New()
            End Sub

            Public Overrides Sub Evaluate(ByVal [field] As EnumField)
                With [field]
                    Dim goodsRec As GoodsCodeRecord = CType(.InfluenceGroup, GoodsCodeRecord)
                    Dim cc As Caching.Cache = OverallContext.LatestYearInfo.CcAdditionalGoodsCodes

                    If goodsRec.ImportInProgress Then
                        If .Value Is Nothing Or .Value = String.Empty Then
                            ' Keys are the CN8 code followed by the additional code; an empty
                            ' value is rejected only when a key of the CN8 code plus "*" exists.
                            .IsValid = Not cc.Contains(goodsRec.Cn8Code.Value & "*")
                        Else
                            .IsValid = cc.Contains(goodsRec.Cn8Code.Value & .Value)
                        End If
                    Else
                        ' The field is shown only when the current CN8 code has applicable
                        ' additional codes.
                        .Mandatory = False
                        .Visible = (.PickList.Count > 0)
                        MyBase.Evaluate([field])
                    End If
                End With
            End Sub
        End Class

        ''' <summary>
        ''' Validates the net mass factor name against the factors that fit the current unit
        ''' qualifier.
        ''' </summary>
        Private Class valFactorName
            Inherits EnumValidator
            Public Sub New()
                MyBase.New()
            End Sub

            Public Overrides Sub Evaluate(ByVal [field] As EnumField)
                With [field]
                    Dim goodsRec As GoodsCodeRecord = CType(.InfluenceGroup, GoodsCodeRecord)

                    ' During import an empty name is accepted, and a given name must exist among
                    ' the PSI factors.
                    If goodsRec.ImportInProgress Then
                        If .Value = String.Empty Then
                            .IsEmpty = True
                            .IsValid = True
                        Else
                            .IsEmpty = False
                            Dim ci As Caching.CacheItem = goodsRec.PsiContext.CcNetMassFactors(.Value)

                            If ci Is Nothing Then
                                .IsValid = False
                            Else
                                ' Compares the factor item's Description with _curQualifier.
                                .IsValid = (ci.Description = goodsRec._curQualifier)
                            End If
                        End If
                    Else
                        ' With no factor for the current qualifier the field is hidden and the
                        ' base validation is skipped.
                        If goodsRec._ccApplicableFactors.Count = 0 Then
                            .Visible = False
                            Return
                        End If
                        .Visible = True
                        MyBase.Evaluate([field])
                    End If
                End With
            End Sub
        End Class

        ''' <summary>
        ''' Checks the mandatory rule and, when copying is enabled, fills the description from the
        ''' additional code or the CN8 catalogue whenever one of the fields that influence it
        ''' changes.
        ''' </summary>
        Private Class ValGoodsDescription
            Inherits TextValidator
            Public Sub New()
                MyBase.New()
            End Sub

            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                With [field]
                    Dim goodsRec As GoodsCodeRecord = CType(.InfluenceGroup, GoodsCodeRecord)

                    ' Mandatory is only set for the AT member state in SetupFields; an empty value
                    ' then stops the evaluation here.
                    If .Mandatory Then
                        .IsEmpty = String.IsNullOrEmpty(.Value)
                        .IsValid = Not .IsEmpty
                        If Not .IsValid Then Return
                    End If

                    ' Only overwrites the text when re-evaluation comes from the code fields or
                    ' the copy flag, so a user's own edits survive other triggers.
                    If Not goodsRec._copyGoodsDescription Is Nothing AndAlso (.IsInfluencedBy(goodsRec.Cn8Code) OrElse _
                        .IsInfluencedBy(goodsRec.AdditionalCode) OrElse _
                        .IsInfluencedBy(goodsRec.CopyGoodsDescription)) Then

                        If goodsRec._copyGoodsDescription.Value Then
                            'when adding a new code.

                            If Not goodsRec.AdditionalCode Is Nothing AndAlso goodsRec.AdditionalCode.IsValid AndAlso Not goodsRec.AdditionalCode.IsEmpty Then
                                ' The description of the additional code takes precedence over the
                                ' CN8 catalogue text.
                                .Value = goodsRec._ccApplicableAddGoodsCodes(goodsRec.AdditionalCode.Value).Description
                                ' Remembered so that OnSaveDataRow can tell whether the user has
                                ' edited the generated text.
                                goodsRec._originalDescription = .Value
                            ElseIf goodsRec.Cn8Code.IsValid Then
                                .Value = Browser.Description(goodsRec.Cn8Code.Value, OverallContext.LatestYearInfo.Year, goodsRec.ImportInProgress, True)
                                goodsRec._originalDescription = .Value
                            End If
                        End If
                    End If
                End With
            End Sub
        End Class

        ''' <summary>
        ''' Raised from ValCN8Code only when the derived unit qualifier differs from the last one.
        ''' </summary>
        Public Event UnitQualifierChanged(ByVal qualifier As String)

        ''' <summary>
        ''' Marks the record as used during PSI operations, which makes ValCN8Code also check
        ''' changed or new codes against last year.
        ''' </summary>
        Public Sub New(ByVal psiContext As Context.PsiContext, ByVal duringPsiOperations As Boolean)
            Me.New(psiContext)
            _duringPsiOperations = duringPsiOperations
        End Sub

        Public Sub New(ByVal psiContext As Context.PsiContext)
            MyBase.New(psiContext, psiContext.CcPsiGoodsCodes, "PsiGoodsCodes", "PsiGoodsCode")
            ' SetupFields must run first because AssignInfluenceLists links the field instances it
            ' creates.
            SetupFields()
            AssignInfluenceLists()
        End Sub

        ''' <summary>
        ''' True when a valid CN8 code below chapter 98 belongs to a chapter missing from the
        ''' selected chapter list, e.g. "85176200" is checked as chapter "85".
        ''' </summary>
        Public ReadOnly Property ChapterNotLoaded() As Boolean
            Get
                Try
                    If Not _cn8Code.IsValid Then
                        Return False
                    End If

                    ' Ordinal string comparison, so "98" and "99" prefixes count as not missing.
                    If Not _cn8Code.Value Is Nothing AndAlso _cn8Code.Value.Substring(0, 2) >= "98" Then
                        Return False
                    End If

                    ' The selected chapters are loaded lazily on first use; if loading fails, the
                    ' chapter is reported as not loaded.
                    If CN8.XmlLoadSave.SelectedChapters Is Nothing Then
                        If Not CN8.XmlLoadSave.LoadSelectedChapters() Then Return True
                        Return Not CN8.XmlLoadSave.SelectedChapters.Contains(Strings.Utility.Left(_cn8Code.Value, 2))
                    End If

                    Return Not CN8.XmlLoadSave.SelectedChapters.Contains(Strings.Utility.Left(_cn8Code.Value, 2))
                Catch exc As Exception
                    Handler.Report(exc)
                    If Handler.IsCritical(exc) Then Throw New AppException(exc)
                End Try
            End Get
        End Property

        Public ReadOnly Property Cn8Code() As EnumField
            Get
                Return _cn8Code
            End Get
        End Property

        Public ReadOnly Property AdditionalCode() As EnumField
            Get
                Return _additionalCode
            End Get
        End Property

        Public ReadOnly Property FactorName() As EnumField
            Get
                Return _factorName
            End Get
        End Property

        Public ReadOnly Property CopyGoodsDescription() As BooleanField
            Get
                Return _copyGoodsDescription
            End Get
        End Property

        Public ReadOnly Property NeedsValidation() As BooleanField
            Get
                Return _needsValidation
            End Get
        End Property

        Public ReadOnly Property GoodsDescription() As TextField
            Get
                Return _goodsDescription
            End Get
        End Property

        Public ReadOnly Property PreviousYearContext() As Context.MsYearContext
            Get
                Return _previousYearContext
            End Get
        End Property

        Public ReadOnly Property DuringPsiOperations() As Boolean
            Get
                Return _duringPsiOperations
            End Get
        End Property

        Public Property TranspositionStatus() As String
            Get
                Return _transpositionStatus
            End Get
            Set(ByVal Value As String)
                _transpositionStatus = Value
            End Set
        End Property

        Public ReadOnly Property TranspositionList() As ArrayList
            Get
                Return _transpositionList
            End Get
        End Property

        ''' <summary>
        ''' True only when the copy-description feature exists for this year and its flag is set.
        ''' </summary>
        Private Function DoCopyGoodsDescription() As Boolean
            If Not _copyGoodsDescription Is Nothing AndAlso _copyGoodsDescription.Value Then

                Return True
            End If

            Return False
        End Function

        Private _cn8Code As EnumField
        Private _additionalCode As EnumField
        Private _factorName As EnumField
        Private _ccApplicableAddGoodsCodes As Caching.Cache
        Private _ccApplicableFactors As Caching.Cache
        Private _copyGoodsDescription As BooleanField
        Private _goodsDescription As TextField
        ''' <summary>
        ''' The description generated for the current code, used on save to detect unedited text.
        ''' </summary>
        Private _originalDescription As String
        Private _needsValidation As BooleanField
        ''' <summary>
        ''' Also used by valFactorName to match a factor's description.
        ''' </summary>
        Private _curQualifier As String 'the status of the current cn8-code (& additionalCode). 

        Private ReadOnly _duringPsiOperations As Boolean

        ''' <summary>
        ''' The copy flag is taken from the year settings rather than from the row.
        ''' </summary>
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnLoadDataRow(row)

            InfluenceGroup.LoadField(_cn8Code, row, 2)
            InfluenceGroup.LoadField(_additionalCode, row, 3)
            InfluenceGroup.LoadField(_factorName, row, 4)
            If Not _copyGoodsDescription Is Nothing Then
                _copyGoodsDescription.Value = OverallContext.LatestYearInfo.CopyGoodsDescription
            End If
            InfluenceGroup.LoadField(_needsValidation, row, 6)
            InfluenceGroup.LoadField(_goodsDescription, row, 5)

            ' When copying, a stored marker or an empty value is turned back into the catalogue
            ' description.
            If DoCopyGoodsDescription() Then
                _originalDescription = Browser.Description(_cn8Code.Value, OverallContext.LatestYearInfo.Year, True, True)
                If String.IsNullOrEmpty(_goodsDescription.Value) Then
                    _goodsDescription.Value = _originalDescription
                ElseIf _goodsDescription.Value.Length = 9 AndAlso AscW(_goodsDescription.Value(0)) = 8225 Then
                    Dim s As String = _goodsDescription.Value.Substring(1, 8)
                    If s.Equals(_cn8Code.Value, StringComparison.Ordinal) Then
                        _goodsDescription.Value = _originalDescription
                    Else
                        ' The marker names a different code than the current one, so that code's
                        ' own description is looked up.
                        _goodsDescription.Value = Browser.Description(s, OverallContext.LatestYearInfo.Year, True)
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Writes columns 2 to 6; when copying is on, an unedited description is saved as a marker
        ''' rather than as text.
        ''' </summary>
        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnSaveDataRow(row)

            SaveField(_cn8Code, row, 2)
            SaveField(_additionalCode, row, 3)
            SaveField(_factorName, row, 4)
            SaveField(_needsValidation, row, 6)
            ' Empty text, or text equal to the original apart from case and leading or trailing
            ' spaces and dots (e.g. "Laptops." against "laptops"), is stored as "‡" plus the code.
            If DoCopyGoodsDescription() Then
                If String.IsNullOrEmpty(_goodsDescription.Value) Then
                    row.Item(5) = "‡" & _cn8Code.Value
                ElseIf _cn8Code.IsValid AndAlso Not _originalDescription Is Nothing AndAlso _
                    _originalDescription.Trim(" "c, "."c).Equals(_goodsDescription.Value.Trim(" "c, "."c), _
                    StringComparison.OrdinalIgnoreCase) Then

                    row.Item(5) = "‡" & _cn8Code.Value
                Else
                    ' Edited text longer than 140 characters is cut to 137 plus "...", e.g. 150
                    ' characters become exactly 140.
                    If Not _goodsDescription Is Nothing AndAlso Not _goodsDescription.Value Is Nothing AndAlso _goodsDescription.Value.Length > 140 Then
                        _goodsDescription.Value = _goodsDescription.Value.Substring(0, 137) & "..."
                    End If
                    SaveField(_goodsDescription, row, 5)
                End If
            Else
                SaveField(_goodsDescription, row, 5)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Which fields exist depends on the latest year settings: the copy flag and the additional
        ''' code may stay Nothing, and code throughout the class checks for that.
        ''' </summary>
        Private Sub SetupFields()
            _needsValidation = New BooleanField("NeedsValidation", Me, Localisation.Constants.Yes, Localisation.Constants.No)

            If OverallContext.LatestYearInfo.CopyGoodsDescription Then
                _copyGoodsDescription = New BooleanField("CopyGoodsDescription", Me, Localisation.Constants.Yes, Localisation.Constants.No)
            End If
            KeyField.MaxLength = OverallContext.FieldLength("PsiGoodsCode")

            ' The pick list is the latest year's full CN8 cache, and codes are limited to 8
            ' digits.
            _cn8Code = New EnumField("CN8Code", New ValCN8Code(), Me)
            _cn8Code.NumbersOnly = True
            _cn8Code.PickList = OverallContext.LatestYearInfo.CcCN8GoodsCodes
            _cn8Code.Mandatory = True
            _cn8Code.MaxLength = 8
            ' The previous year is taken as MaxYear - 1; ValCN8Code checks it for Nothing before
            ' using it.
            _previousYearContext = OverallContext.YearContext(OverallContext.MaxYear - 1)

            If OverallContext.LatestYearInfo.UseAdditionalGoodsCode Then
                _additionalCode = New EnumField("AdditionalCode", New valAdditionalCode(), Me)
                _additionalCode.Mandatory = False
                ' Starts empty and is filled by ValCN8Code for the current CN8 code.
                _ccApplicableAddGoodsCodes = New Caching.Cache("AdditionalGoodsCodes")
                _additionalCode.PickList = _ccApplicableAddGoodsCodes
                _additionalCode.MaxLength = 1
            End If

            _factorName = New EnumField("FactorName", New valFactorName(), Me)
            ' Starts empty and is filled by ValCN8Code when the unit qualifier changes.
            _ccApplicableFactors = New Caching.Cache("NetMassFactors")
            _factorName.PickList = _ccApplicableFactors

            _goodsDescription = New TextField("GoodsDescription", New ValGoodsDescription(), Me)
            _goodsDescription.MaxLength = OverallContext.FieldLength("GoodsDescription")
            If OverallContext.MemberState = Culture.EU.MemberState.AT Then _goodsDescription.Mandatory = True
        End Sub

        ''' <summary>
        ''' A change to the CN8 code re-evaluates the additional code, factor name and description;
        ''' the additional code and copy flag re-evaluate the description.
        ''' </summary>
        Private Sub AssignInfluenceLists()
            Validation.Utility.AssignInfluenceList(_cn8Code, New AnyField() {_additionalCode, _factorName, _goodsDescription})
            Validation.Utility.AssignInfluenceList(_additionalCode, New AnyField() {_goodsDescription})
            Validation.Utility.AssignInfluenceList(_copyGoodsDescription, New AnyField() {_goodsDescription})
        End Sub


        ''' <summary>
        ''' Set by ValCN8Code to "CodeOfLastYear", "ReusedCode" or Nothing; the list holds the
        ''' last-year transpositions for the first two states.
        ''' </summary>
        Private _transpositionStatus As String
        Private _transpositionList As ArrayList
        Private _previousYearContext As Context.MsYearContext

        ''' <summary>
        ''' Lets the nested validator raise the record's event.
        ''' </summary>
        Private Sub RaiseUnitQualifierChanged(ByVal qualifier As String)
            RaiseEvent UnitQualifierChanged(qualifier)
        End Sub
    End Class
End Namespace
