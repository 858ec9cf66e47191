' Edits one return header for a PSI through a ReturnRecord field set, which the constructor
' creates and OnLoadDataRow fills from the data row. Save does most of the work. Under the Header
' lock it runs a chain of checks: unchanged data, the PT simplified-return rule, same-month
' replacements, thresholds, modified reference returns, existing headers and old periods. Any of
' these checks can stop the save with False. It then numbers new headers, revalidates or copies
' lines, calls the base Save and, for a new header, opens its lines and can start an import.
Imports ActorX.ActorBase
Imports IDEP.Context
Imports IDEP.Types

Namespace IDEP.Actors

Public Class ReturnActor
    Inherits ActorX.ActorBase

    Public Const IdBase As String = "ReturnHeader"
    ''' <summary>
    ''' PSI context of the header; it supplies the highest return number used when adding.
    ''' </summary>
    Dim _psiContext As IDEP.Context.PsiContext
    ''' <summary>
    ''' When set, a successful add of a return whose type is not Null starts a declaration import.
    ''' </summary>
    Dim _startImportAfterCreate As Boolean

    Public Sub New(ByVal psiContext As IDEP.Context.PsiContext)
        MyBase.New(ReturnActor.IdBase)
        _psiContext = psiContext
        MyBase.Subject = New FieldSets.ReturnRecord(_psiContext)
        Me.IconImage = MenuHandling.ImageIndex.EditHeader
    End Sub

    Protected Overrides Sub Dispose( _
        ByVal disposing As Boolean)

        ' Finally disposes the base class even if disposing the field set throws.
        Try
            If disposing Then
                _psiContext = Nothing
                Me.Subject.Dispose()
                Me.Subject = Nothing
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Property StartImportAfterCreate() As Boolean
        Get
            Return _startImportAfterCreate
        End Get
        Set(ByVal Value As Boolean)
            _startImportAfterCreate = Value
        End Set
    End Property

    Public ReadOnly Property FieldSet() As FieldSets.ReturnRecord
        Get
            Return CType(Me.Subject, FieldSets.ReturnRecord)
        End Get
    End Property

    Protected Overrides Sub OnInitialise()
    End Sub

    Protected Overrides Sub OnLoadDataRow()
        With Me.FieldSet
            .Mode = Me.Mode
            .HeaderContext.LoadDataRow(Me.DataRow)
        End With
    End Sub

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Create
                Dim r As FieldSets.ReturnRecord = Me.FieldSet
                ' The window title is the view's default text followed by the formatted return
                ' number. A period mismatch also puts a message naming the year into the view.
                Me.View.Text = String.Format( _
                    System.Globalization.CultureInfo.InvariantCulture, _
                    "{0} {1}", _
                    Me.View.DefaultText, _
                    Formatters.FormatReturnNumber(r.ReturnNumber.Value) _
                )

                With r.HeaderContext
                    If .PeriodMismatch = True Then
                        Me.View.Message = Localisation.Message.GetMessage("PeriodYearNotFound", .Year)
                    End If
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Returns True, after a warning, only when all of these hold: the member state is PT, the
    ''' return category's cache entry has Extra equal to 3, and the collecting centre's object gives
    ''' SimplifiedAllowed as False. A missing category entry or centre lets the save go on.
    ''' </summary>
    Private Shared Function ExPT_DisallowSimplified(ByVal header As FieldSets.ReturnRecord) As Boolean
        If (OverallContext.MemberState <> Culture.EU.MemberState.PT) Then Return False

        Dim returnCategory As Caching.CacheItem = header.HeaderContext.YearInfo.CcReturnCategory(header.ReturnCategory.Value)
        If (returnCategory Is Nothing) Then Return False
        If (returnCategory.Extra <> "3") Then Return False

        Dim collection As IDEP.CacheObjects.CollectingCentreObject = Nothing
        Dim collectingCentre As String = Nothing
        ' With TPD active, the recipient comes from the local TpdRecipient setting; otherwise it
        ' comes from the current PSI.
        If (OverallContext.TpdActive) Then
            collectingCentre = OverallContext.LocalSetting("TpdRecipient")
        Else
            collectingCentre = PsiContext.Current.Recipient
        End If

        Dim collectingCentreItem As Caching.CacheItem = OverallContext.CcCollectionCentres.Item(collectingCentre)
        If Not (collectingCentreItem Is Nothing) Then
            collection = collectingCentreItem.Obj
        End If


        Dim allowSimplified As Boolean = True
        If Not (collection Is Nothing) Then
            allowSimplified = CBool(collection("SimplifiedAllowed", True))
        End If

        If (allowSimplified = False) Then
            Localisation.Message.ShowWarning( _
                "NoSimplifiedAllowed", _
                collection.Recipient, _
                Formatters.FormatReturnNumber(header.HeaderContext.ReturnNumber), _
                Formatters.FormatPsi(PsiContext.CurrentId))
            Return True
        End If
        Return False
    End Function

    Public Overrides Function Save() As Boolean
        ' The lock is taken before the Try. If taking it fails, the method returns False without
        ' the Finally releasing a lock this call never held.
        If (Operations.Support.AcquireLock("Header") = False) Then Return False
        Try
            With Me.FieldSet
                If (Me.Mode = ActorX.Mode.Modify) Then
                    ' A modified header with no changes counts as saved; the Finally still
                    ' releases the lock.
                    If (.HasChanges = False) Then Return True
                End If

                If ExPT_DisallowSimplified(CType(Me.Subject, FieldSets.ReturnRecord)) Then Return False

                Dim createReplacement As Boolean
                ' Change, Delete and Replace returns refer to an earlier return and are treated as
                ' replacements below.
                createReplacement = (.ReturnType.Value = TypeConverter.ToString(ReturnType.Change)) OrElse _
                    (.ReturnType.Value = TypeConverter.ToString(ReturnType.Delete)) OrElse _
                    (.ReturnType.Value = TypeConverter.ToString(ReturnType.Replace))

                If .DisplayWarning Then
                    ' While DisplayWarning is set, a replacement for the current calendar month,
                    ' compared as yyyyMM, is refused.
                    Dim thisPeriod As String = Date.Now.ToString("yyyyMM", _
                        System.Globalization.CultureInfo.InvariantCulture)

                    If (.ReturnPeriod.Value = thisPeriod) Then
                        If (createReplacement) Then
                            Localisation.Message.ShowWarning( _
                                "AddReturnWarning", Formatters.FormatReturnPeriod(.ReturnPeriod.Value))
                            Return False
                        End If
                    End If
                End If

                If OverallContext.EnforceThresholdLimits Then
                    Dim category As ReturnCategory = TypeConverter.ToReturnCategory(.ReturnCategory.Value)
                    Dim flow As ReturnFlow = TypeConverter.ToFlow(.ReturnFlow.Value)
                    Dim categoryType As ReturnCategory

                    If (flow = ReturnFlow.Arrival) Then
                        categoryType = PsiContext.Current.CategoryArrival
                    Else
                        categoryType = PsiContext.Current.CategoryDispatch
                    End If
                    ' A threshold of 0 means no limit and becomes Decimal.MaxValue, which no total
                    ' can exceed. The threshold for the year before the latest is also MaxValue
                    ' when that year has no context.
                    Dim yearThreshold As Decimal = OverallContext.LatestYearInfo.ThresholdCategory(categoryType)(flow)
                    If yearThreshold = 0 Then yearThreshold = Decimal.MaxValue
                    Dim ContextYear As MsYearContext
                    Dim PreviousYearthreshold As Decimal = Decimal.MaxValue
                    ContextYear = OverallContext.YearContext(OverallContext.LatestYearInfo.Year - 1)
                    If Not (ContextYear Is Nothing) Then
                        PreviousYearthreshold = ContextYear.ThresholdCategory(categoryType)(flow)
                        If PreviousYearthreshold = 0 Then PreviousYearthreshold = Decimal.MaxValue
                    End If

                    ' The check runs only when at least one year has a real threshold. It covers
                    ' only simplified, detailed and very detailed returns, plus fiscal returns in
                    ' FR.
                    If (yearThreshold <> Decimal.MaxValue OrElse PreviousYearthreshold <> Decimal.MaxValue) Then

                        If (category = ReturnCategory.Simplified OrElse _
                            category = ReturnCategory.Detailed OrElse _
                                category = ReturnCategory.VeryDetailed OrElse _
                                (category = ReturnCategory.Fiscal AndAlso _
                                    OverallContext.MemberState = Culture.EU.MemberState.FR)) Then

                            ' The period is in the current year when its first four characters
                            ' equal the latest year written as four digits.
                            Dim CurrentYear As Boolean = (Strings.Utility.Left(.ReturnPeriod.Value, 4) = OverallContext.LatestYearInfo.Year.ToString("0000",
                                System.Globalization.CultureInfo.InvariantCulture))

                            Dim grossTotal, netTotal As Decimal
                            Dim invTotal, statTotal As Decimal
                            Dim unitsTotal, NMTotal As Decimal

                            ' Totals are collected over the first table of the owning return
                            ' list's dataset.
                            Operations.Header.CollectTotals( _
                                CType(Me.ListActor, Actors.ReturnListActor).DataSet.Tables(0), _
                                grossTotal, netTotal, invTotal, statTotal, unitsTotal, NMTotal)

                            Dim thresholdValue As Decimal
                            Dim declaredValue As Decimal
                            ' Arrivals use the gross and net totals; dispatches use the invoice
                            ' and statistical totals.
                            If (flow = ReturnFlow.Arrival) Then
                                declaredValue = grossTotal
                                thresholdValue = netTotal
                                categoryType = PsiContext.Current.CategoryArrival
                            Else
                                declaredValue = invTotal
                                thresholdValue = statTotal
                                categoryType = PsiContext.Current.CategoryDispatch
                            End If

                            Dim isAboveThreshold As Boolean

                            ' Example: take a current-year threshold of 1,000,000 and an arrival
                            ' with gross total 900,000 and net total 1,100,000. The net total
                            ' exceeds the threshold, so the save is refused. For a period in an
                            ' earlier year, only the declared total is compared, and it is
                            ' compared against the previous year's threshold.
                            If CurrentYear Then
                                isAboveThreshold = (declaredValue > yearThreshold OrElse thresholdValue > yearThreshold)
                            Else
                                isAboveThreshold = (declaredValue > PreviousYearthreshold)

                            End If
                            If (isAboveThreshold) Then
                                Localisation.Message.ShowWarning("MaxThresholdExceeded", Formatters.FormatReturnFlow(flow))
                                Return False
                            End If
                        End If
                    End If
                End If

                If (createReplacement) Then
                    ' A reference that does not convert to an integer throws into the outer Catch,
                    ' which reports it and returns False unless the error is critical.
                    Dim referenceReturn As Integer = Convert.ToInt32(.ReferenceReturn.Value, System.Globalization.CultureInfo.InvariantCulture)
                    If (.CheckModified(referenceReturn) = True) Then
                        Dim referenceReturnText As String = Formatters.FormatReturnNumber(referenceReturn)
                        Localisation.Message.ShowWarning("ModifyReferenced", referenceReturnText)
                        Return False
                    End If
                End If

                Dim headerNotFound As Boolean
                Dim headerFound As Boolean
                ' When CheckHeaderAlreadyExists returns True, its two flags choose which messages
                ' are shown. Declining the ConfirmClose question then stops the save.
                If (.CheckHeaderAlreadyExists(headerNotFound, headerFound) = True) Then
                    If (headerNotFound = True) Then
                        Localisation.Message.ShowInformation("NoPreviousDeclaration")
                    End If

                    If (headerFound = True) Then
                        Localisation.Message.ShowInformation("HavePreviousDeclaration")
                    End If

                    If (Localisation.Message.Confirm("ConfirmClose") = False) Then Return False
                End If

                Dim confirmPreviousYear As String = Localisation.ResourceManager.GetMessage("ConfirmPrevYearDecl")
                ' The previous-year prompt is active only when the resource returns text that is
                ' neither empty nor the key itself.
                If (Not String.IsNullOrEmpty(confirmPreviousYear)) AndAlso (confirmPreviousYear <> "ConfirmPrevYearDecl") Then

                    Dim declaredMonth As Integer = TypeConverter.MonthOfPeriod(.ReturnPeriod.Value)
                    ' Month codes are normalised before the date is built. Both 0 and values above
                    ' 12 become January, and -1 to -4 become the last month of that quarter, so -2
                    ' gives 6.
                    If (declaredMonth = 0) Then
                        declaredMonth = 1
                    ElseIf (declaredMonth < 0) AndAlso (declaredMonth >= -4) Then
                        declaredMonth = (0 - declaredMonth) * 3
                    ElseIf (declaredMonth > 12) Then
                        declaredMonth = 1
                    End If

                    Dim declaredDate As DateTime = New Date(TypeConverter.YearOfPeriod(.ReturnPeriod.Value), declaredMonth, 1)

                    Dim todayDate As DateTime = DateTime.Today

                    ' The prompt appears only for a period in an earlier year whose first day is
                    ' at least two months back. Example: a December period of last year prompts
                    ' from the first of February on, but not during January.
                    If (declaredDate.Year < todayDate.Year) Then
                        If (declaredDate <= todayDate.AddMonths(-2)) Then
                            If (Localisation.Message.Confirm("ConfirmPrevYearDecl") = False) Then Return False
                        End If
                    End If
                End If

                Dim addedRetNumber As Integer
                If (Me.Mode = ActorX.Mode.Add) Then

                    ' The new number goes into the row now, but HighestReturnNumber is raised only
                    ' after the base Save succeeds.
                    addedRetNumber = _psiContext.HighestReturnNumber + 1
                    Me.DataRow(Common.FieldMaps.ReturnFields.ReturnNumber) = addedRetNumber

                End If

                If (Me.Mode = ActorX.Mode.Modify) Then

                    'If we are modifying,
                    'Ensure that the lines are re-validated
                    With Me.DataRow
                        ' Lines are revalidated only when the flow, the year of the period or the
                        ' category differs between the stored row and the edited field set. The
                        ' new values are copied into the header context first, so revalidation
                        ' uses them.
                        If ((.Item(Common.FieldMaps.ReturnFields.ReturnFlow).ToString() = Me.FieldSet.ReturnFlow.Value) And _
                            (TypeConverter.YearOfPeriod(.Item(Common.FieldMaps.ReturnFields.ReturnPeriod).ToString()) = TypeConverter.YearOfPeriod(Me.FieldSet.ReturnPeriod.Value)) And _
                            (.Item(Common.FieldMaps.ReturnFields.ReturnCategory).ToString() = Me.FieldSet.ReturnCategory.Value)) = False Then

                            Dim cx As HeaderContext = Me.FieldSet.HeaderContext
                            cx.ReturnCategory = TypeConverter.ToReturnCategory(Me.FieldSet.ReturnCategory.Value)
                            cx.ReturnFlow = TypeConverter.ToFlow(Me.FieldSet.ReturnFlow.Value)
                            cx.ReturnPeriod = Me.FieldSet.ReturnPeriod.Value

                            Operations.Header.Perform(Operations.Action.RevalidateLines, cx, Nothing)
                            Me.FieldSet.IsCorrect.Value = cx.IsCorrect
                        End If
                    End With
                ElseIf (Me.Mode = ActorX.Mode.Add AndAlso _
                    TypeConverter.ToReturnType(Me.FieldSet.ReturnType.Value) = ReturnType.Replace) Then

                    With Me.FieldSet.HeaderContext
                        .ReturnNumber = Convert.ToInt32(Me.FieldSet.ReturnNumber.Value)
                        Dim thresholdChecked As Boolean = False
                        If (Me.View IsNot Nothing) Then
                            ' A visible, checked move-threshold box switches the replacement to
                            ' the PSI's arrival or dispatch category and marks it as not correct.
                            Dim moveThreshold As System.Windows.Forms.CheckBox = CType(Me.View, IDEP.Views.ReturnDetails).chkMoveThreshold
                            If (moveThreshold.Visible = True) AndAlso (moveThreshold.Checked = True) Then
                                If (Me.FieldSet.ReturnFlow.Value = TypeConverter.ToString(ReturnFlow.Arrival)) Then
                                    .ReturnCategory = .PsiContext.CategoryArrival
                                Else
                                    .ReturnCategory = .PsiContext.CategoryDispatch
                                End If

                                thresholdChecked = True
                                .IsCorrect = False
                            End If
                        End If
                        ' IsCorrect is set in both the row and the header context. The reference
                        ' return's lines are then copied to the new number, with the threshold
                        ' flag passed along.
                        Me.DataRow.Item(Common.FieldMaps.ReturnFields.IsCorrect) = Not thresholdChecked
                        .IsCorrect = Not thresholdChecked
                        Operations.Header.CopyLines( _
                            Me.FieldSet.ReferenceReturn.Value, _
                            Me.FieldSet.ReturnNumber.Value, _
                            Me.FieldSet.HeaderContext.PsiContext.Connection.AdoConnection, _
                            thresholdChecked)

                        ' Recalculating after the copy lets the new totals go into the row before
                        ' the base Save writes it.
                        Operations.Header.Perform(Operations.Action.RecalculateHeader, Me.FieldSet.HeaderContext, Nothing)

                        Me.DataRow.Item(Common.FieldMaps.ReturnFields.NetMassTotal) = .NetMassTotal
                        Me.DataRow.Item(Common.FieldMaps.ReturnFields.UnitsTotal) = .UnitsTotal
                        Me.DataRow.Item(Common.FieldMaps.ReturnFields.InvoiceTotal) = .InvoiceTotal
                        Me.DataRow.Item(Common.FieldMaps.ReturnFields.StatisticalTotal) = .StatisticalTotal
                    End With
                End If

                ' Only after a successful add does the code record the used number, show the new
                ' header's lines and, if requested, start an import.
                Dim saved As Boolean = MyBase.Save()
                If (saved = True) AndAlso (Me.Mode = ActorX.Mode.Add) Then
                    _psiContext.HighestReturnNumber = addedRetNumber

                    'Show the lines corresponding to that header
                    CType(Me.ListActor, Actors.ReturnListActor).ShowLinesList(Me.DataRow)

                    If (_startImportAfterCreate = True) AndAlso (TypeConverter.ToReturnType(.ReturnType.Value) <> ReturnType.Null) Then
                        Main.MainWindow.ImportDeclaration()
                    End If
                End If
                ' Runs whatever the result of the save was.
                Me.ListView.MoveLast()
                Return saved
            End With
        Catch ex As System.Exception
            ' Non-critical errors are reported and give False; critical errors are wrapped and
            ' rethrown. Once the lock has been taken, the Finally releases it on every path.
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            Else
                Return False
            End If
        Finally
            Operations.Support.ReleaseLock("Header")
        End Try
    End Function

End Class
End Namespace
