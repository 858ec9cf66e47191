' Approves, disapproves, unlocks, totals and revalidates return headers held in a HeaderContext,
' working directly on the ReturnLines, AggregatedLines and ReturnHeaders tables through ADO.
' Perform is the entry point: it sends an Action to a private step and then saves the context in
' its Finally block. Approval runs a chain of checks and may rebuild AggregatedLines from sorted
' detail lines through NewAggLine, AddDetLineToAggLine and SavePendingEdits. It then recalculates
' the header totals with RecalculateHeader and asks the user whether the return duplicates an
' approved one. RecalculateHeaderPerLine keeps the totals current one line at a time, while
' CollectTotals sums approved headers per year and flow so that CheckThcExceeded can compare those
' sums against threshold values.
Imports ADODB
Imports EH
Imports System.Text
Imports IDEP.FieldSets
Imports System.Windows.Forms
Imports IDEP.Types

Namespace IDEP.Operations

    ''' <summary>
    ''' Contains operations on <c>ReturnHeader</c>s.
    ''' </summary>
    Public NotInheritable Class Header

        ''' <summary>
        ''' Performs an <c>Action</c> on a <c>ReturnHeader</c>.
        ''' </summary>
        ''' <param name="theOperation">The action to perform.</param>
        ''' <param name="hc">The header context on which to perform the action.</param>
        ''' <param name="row">An optional <c>DataRow</c> to load the record from.</param>
        ''' <returns><c>True</c> if successful, <c>false</c> if not successful or user declined.</returns>
        ''' <remarks>If a <c>DataRow</c> is supplied, it will be loaded into the provided
        ''' <c>HeaderContext</c> and saved after performing the action.</remarks>
        Public Shared Function Perform(ByVal theOperation As Action, ByVal hc As Context.HeaderContext, ByVal row As DataRow) As Boolean

            ' Any exception from the chosen step lands in the Catch below, and the Finally still
            ' saves a context that is not Nothing.
            Try
                ' Loads the provided row of data into the header context ready for the action,
                ' and saves it when done (in the "Finally" clause).
                ' This is an optional shortcut.
                If Not hc Is Nothing Then hc.LoadDataRow(row)

                ' Each case maps one Action to a private step. Approve, Disapprove and Unlock pass
                ' their own result through, while the two recalculation actions report True
                ' whenever they return without throwing.
                Select Case theOperation

                    Case Action.Approve
                        Return Approve(hc)

                    Case Action.Disapprove
                        Return Disapprove(hc)

                    ' ApproveAll is not handled here and always yields False, as does any Action
                    ' without a case.
                    Case Action.ApproveAll
                        Return False

                    Case Action.Unlock
                        Return Unlock(hc)

                    Case Action.RecalculateHeader
                        ' duringApproval is False, so the year's transaction-21 or the FR
                        ' procedure-25 subtraction in RecalculateHeader is applied, and the totals
                        ' come from detail lines rather than aggregated ones.
                        RecalculateHeader(hc, False, "ReturnLines")
                        Return True

                    Case Action.RevalidateLines
                        ' Revalidation uses the current PsiContext rather than hc.PsiContext.
                        RevalidateLines(hc, Context.PsiContext.Current)
                        Return True

                    Case Else
                        Return False

                End Select

            Catch e As Exception
                ' The exception is reported first. Only errors that Handler.IsCritical flags are
                ' rethrown, wrapped in AppException; all others turn into a False result.
                EH.Handler.Report(e)
                If Handler.IsCritical(e) Then Throw New AppException(e)
                Return False

            Finally
                ' Save runs after every action and on every outcome, a declined approval or an
                ' exception included, as long as hc is not Nothing. The Return values above are
                ' computed before this runs.
                If Not hc Is Nothing Then hc.Save()

            End Try

        End Function

        ''' <summary>
        ''' Overload receiving no datarow to be loaded into the headercontext between steps.
        ''' </summary>
        ''' <param name="operation">The action to perform.</param>
        ''' <param name="hc">The header to perform the action on.</param>
        ''' <returns><c>True</c> if successful, <c>false</c> if the action could not be performed or user declined.</returns>
        ''' <remarks>Using this overload saves a call to <c>HeaderContext.Save()</c> so while reloading or regaining focus
        ''' unnecessary database actions are prevented. But use is restricted to where not only the context but also the original
        ''' datarow have been modified simultaneously.</remarks>
        Public Shared Function Perform(ByVal operation As Action, ByVal hc As Context.HeaderContext) As Boolean

            ' Passing Nothing as the row still goes through the three-argument Perform, so its
            ' Finally saves the context in the same way.
            Return Perform(operation, hc, Nothing)

        End Function

        ''' <summary>
        ''' Approves a <c>ReturnHeader</c>.
        ''' </summary>
        ''' <param name="hc">The header to approve.</param>
        ''' <returns><c>True</c> if successful, <c>False</c> if not successful or user declined.</returns>
        Private Shared Function Approve(ByVal hc As Context.HeaderContext) As Boolean

            ' Holds the header totals from before recalculation so they can be put back if the
            ' duplicate check blocks approval.
            Dim invoiceTotal, statisticalTotal, unitsTotal, netMassTotal As Decimal

            ' A header with the Null category reports success at once: no checks run and
            ' IsApproved is left as it was.
            If hc.ReturnCategory = ReturnCategory.Null Then Return True

            ' RFC 07670
            If Context.OverallContext.WarnZeroLineReturn _
              AndAlso hc.LineCount = 0 _
              AndAlso hc.ReturnType <> ReturnType.Null _
              AndAlso hc.ReturnType <> ReturnType.Delete Then
                ' With the overall zero-line warning switched on, a header that has no lines and
                ' is neither a Null nor a Delete return is refused with an information message.
                Localisation.Message.ShowInformation("ZeroLineReturn", Formatters.FormatReturnNumber(hc.ReturnNumber))
                Return False
            End If

            ' RFC 09701 ZeroReturn
            If hc.LineCount = 0 _
              AndAlso hc.YearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Null)) _
              AndAlso hc.ReturnType <> ReturnType.Delete _
              AndAlso hc.ReturnType <> ReturnType.Null Then
                ' Whatever that setting says, a header without lines is refused when the year's
                ' CcReturnType list contains the string form of the Null return type.
                Localisation.Message.ShowInformation("NoLinesIsNullReturn", Formatters.FormatReturnNumber(hc.ReturnNumber))
                Return False
            End If

            ' Checks run in a fixed order: invalid lines, aggregation, the line limit, the 1500
            ' check, recalculation and then the duplicate test. Any refusal returns before
            ' IsApproved is set.
            If hc.HasIncorrectLines Then
                Localisation.Message.ShowInformation("ApproveInvalidHeader", Formatters.FormatReturnNumber(hc.ReturnNumber))
                Return False

            ElseIf hc.ReturnType <> ReturnType.Delete _
              AndAlso hc.ReturnType <> ReturnType.Null _
              AndAlso UseAggregation(hc) _
              AndAlso (hc.ReturnType <> ReturnType.Change Or hc.YearInfo.UseChangeReturnAggregation) _
              AndAlso Not Aggregate(hc) Then
                ' Aggregate runs while the ElseIf is being evaluated. This happens only for
                ' non-Delete, non-Null returns where aggregation applies, and for Change returns
                ' only if the year aggregates them. Because Aggregate returns True whenever it
                ' completes, control normally continues into the Else with AggregatedLines
                ' rebuilt. An exception inside it goes up to Perform's Catch.
                Return False

            Else
                Dim sqlString As String
                Dim lineCount As Integer
                ' The line count used for the size limits comes from AggregatedLines when
                ' aggregation applies to this return, and otherwise from hc.LineCount.
                If UseAggregation(hc) AndAlso (hc.ReturnType <> ReturnType.Null) _
                  AndAlso (hc.ReturnType <> ReturnType.Change Or hc.YearInfo.UseChangeReturnAggregation) Then
                    sqlString = String.Format(Globalization.CultureInfo.InvariantCulture, _
                        "SELECT COUNT(*) FROM AggregatedLines WHERE ReturnNumber={0}", _
                        hc.ReturnNumber)
                    ' COUNT(*) yields one row, but an absent or empty recordset is still treated
                    ' as zero lines.
                    Dim rs As Recordset = hc.PsiContext.Connection.AdoConnection.Execute(sqlString)
                    If rs Is Nothing OrElse rs.EOF Then
                        lineCount = 0
                    Else
                        lineCount = CInt(rs.Fields(0).Value)
                    End If
                    ' Closes the count recordset; rs is not used again.
                    If Not rs Is Nothing Then rs.Close() : rs = Nothing
                Else
                    lineCount = hc.LineCount
                End If

                ' AndAlso binds tighter than OrElse, so the test reads as (AT and more than 49,999
                ' lines) or more than 3,000,000 lines. An AT return with 50,000 lines is refused,
                ' while other states pass up to 3,000,000.
                If (Context.OverallContext.MemberState = Culture.EU.MemberState.AT) AndAlso (lineCount > 49999) OrElse _
                    (lineCount > 3000000) Then
                    ' Sets the year's CopyNumericData flag before the warning, and approval is
                    ' then refused.
                    hc.YearInfo.CopyNumericData = True
                    Localisation.Message.ShowWarning("TooManyLines", Formatters.FormatReturnNumber(hc.ReturnNumber))
                    Return False
                End If

                ' This check only runs when the resources hold an "Exceeded1500" message and the
                ' return is not a Null return.
                If Localisation.ResourceManager.MessageExists("Exceeded1500") AndAlso _
                    hc.ReturnType <> ReturnType.Null Then
                    Dim statvar As String
                    ' The statistical value is summed if the threshold category sends or applies
                    ' the StatisticalValue field; otherwise the invoice value is summed.
                    If hc.ThresholdCategory.FieldRequirement("StatisticalValue").IsSent OrElse _
                        hc.ThresholdCategory.FieldRequirement("StatisticalValue").Applicable Then
                        statvar = "StatisticalValue"
                    Else
                        statvar = "InvoiceValue"
                    End If
                    Dim currentTable As String
                    ' Reads AggregatedLines under the same aggregation rule as the count above;
                    ' the Null case is already excluded by the enclosing If.
                    If UseAggregation(hc) AndAlso _
                      (hc.ReturnType <> ReturnType.Change Or hc.YearInfo.UseChangeReturnAggregation) Then
                        currentTable = "AggregatedLines"
                    Else
                        currentTable = "ReturnLines"
                    End If
                    ' Each value is rounded half up before summing, as Int(x+0.5). For example,
                    ' lines of 700.4 and 800.6 give 700 + 801 = 1501, which exceeds 1500 and
                    ' blocks approval.
                    sqlString = String.Format(Globalization.CultureInfo.InvariantCulture, _
                        "SELECT SUM(Int({1}+0.5)) FROM {2} WHERE ReturnNumber={0} AND Cn8Code='99500000'", _
                        hc.ReturnNumber, statvar, currentTable)
                    ' The result of the wrapper's Execute is handled as a single scalar. A DBNull
                    ' sum, as SQL gives when no line has that code, skips the check.
                    Dim re As Object = hc.PsiContext.Connection.Execute(sqlString)
                    If Not re Is Nothing AndAlso (re IsNot DBNull.Value) Then
                        Dim re1 As Decimal = CType(re, Decimal)
                        If re1 > 1500 Then
                            ' The warning shows the rounded sum followed by " €".
                            Localisation.Message.ShowWarning("Exceeded1500", CStr(re1) & " €")
                            Return False
                        End If
                    End If
                End If

                ' Save original totals
                invoiceTotal = hc.InvoiceTotal
                statisticalTotal = hc.StatisticalTotal
                unitsTotal = hc.UnitsTotal
                netMassTotal = hc.NetMassTotal

                ' Totals are recomputed from the same table the line count used, with
                ' duringApproval True so that no transaction-21 or procedure-25 subtraction is
                ' applied. The duplicate test below compares these new totals, so the
                ' recalculation must come first.
                If hc.ReturnType <> ReturnType.Delete AndAlso hc.ReturnType <> ReturnType.Null Then
                    If UseAggregation(hc) AndAlso _
                      (hc.ReturnType <> ReturnType.Change Or hc.YearInfo.UseChangeReturnAggregation) Then
                        RecalculateHeader(hc, True, "AggregatedLines")
                    Else
                        RecalculateHeader(hc, True, "ReturnLines")
                    End If
                End If

                ' When the user declines to submit a duplicate, the totals saved above are
                ' restored, and Perform's Finally then saves the context with those values.
                If TestAndBlockDupicateReturn(hc) Then
                    ' Restore original values if action denied
                    hc.InvoiceTotal = invoiceTotal
                    hc.StatisticalTotal = statisticalTotal
                    hc.UnitsTotal = unitsTotal
                    hc.NetMassTotal = netMassTotal
                    Return False
                End If

                ' Reached only after every check has passed; Perform calls hc.Save after this
                ' returns.
                hc.IsApproved = True
                Return True

            End If

        End Function

        ''' <summary>
        ''' Disapproves a <c>ReturnHeader</c>.
        ''' </summary>
        ''' <param name="hc">The header to disapprove.</param>
        ''' <returns><c>True</c>.</returns>
        Private Shared Function Disapprove(ByVal hc As Context.HeaderContext) As Boolean

            ' Disapproval always succeeds: it clears approval, drops the aggregated line count to
            ' zero and deletes this return's AggregatedLines rows.
            hc.IsApproved = False
            hc.AggregatedLineCount = 0
            RemoveAggregatedLines(hc.PsiContext.Connection.AdoConnection, hc.ReturnNumber)

            ' Totals are rebuilt from ReturnLines with duringApproval False, so the year's
            ' subtraction rules apply again. Delete and Null returns keep their totals.
            If hc.ReturnType <> ReturnType.Delete AndAlso hc.ReturnType <> ReturnType.Null Then
                RecalculateHeader(hc, False, "ReturnLines")
            End If

            Return True

        End Function

        ''' <summary>
        ''' Unlocks a <c>ReturnHeader</c>.
        ''' </summary>
        ''' <param name="hc">The header to unlock.</param>
        ''' <returns><c>True</c>.</returns>
        Private Shared Function Unlock(ByVal hc As Context.HeaderContext) As Boolean

            ' Clears only the sent flag and the record of who sent the return, how and when.
            ' Approval and totals are untouched.
            hc.IsSent = False
            hc.SendUser = Nothing
            hc.SendMedium = Nothing
            hc.SendDate = Nothing
            Return True

        End Function

        ''' <summary>
        ''' Creates an <c>AggregatedLines</c> table from detail <c>ReturnLines</c>.
        ''' </summary>
        ''' <param name="hc">The header to aggregate.</param>
        ''' <returns><c>True</c>.</returns>
        Private Shared Function Aggregate(ByVal hc As Context.HeaderContext) As Boolean

            ' ProgressBar not shown if already been run in this session, for one lines
            Dim supressProgressBar As Boolean = Not Main.ProgressBar.Value = 0
            ' When the bar already shows progress, this method neither configures, increments nor
            ' resets it. Otherwise the bar runs from 0 to hc.LineCount in steps of 1.
            If Not supressProgressBar Then
                Main.ProgressBar.Configure(0, _
                    hc.LineCount, 1, Localisation.ResourceManager.GetCaption("Approve"))
            End If

            ' All recordsets and the delete run on this one ADO connection.
            Dim db As Connection = hc.PsiContext.Connection.AdoConnection

            ' Before rebuilding, remove any existing AggregatedLines records
            RemoveAggregatedLines(db, hc.ReturnNumber)

            ' These fields aren't aggregated...
            Dim groupFields As ArrayList
            ' The grouping list depends on whether ETS is enabled, which adds ServiceCode.
            ' RemoveUnsent then keeps only the fields the threshold category sends, in the listed
            ' order.
            If Context.OverallContext.EtsEnabled Then
                groupFields = RemoveUnsent(hc, New String() {"AdditionalCode", "CN8Code", _
                  "LocationDescription", "LocationId", "DeliveryTerms", "OriginCountry", _
                  "PartnerCountry", "PartnerVAT", "Port", "Procedure", "Region", _
                  "TransactionCodeA", "TransactionCodeB", "TransportMode", "ServiceCode"})
            Else
                groupFields = RemoveUnsent(hc, New String() {"AdditionalCode", "CN8Code", _
                  "LocationDescription", "LocationId", "DeliveryTerms", "OriginCountry", _
                  "PartnerCountry", "PartnerVAT", "Port", "Procedure", "Region", _
                  "TransactionCodeA", "TransactionCodeB", "TransportMode"})
            End If

            ' These fields are summed...
            Dim sumFields As ArrayList = RemoveUnsent(hc, _
              New String() {"InvoiceValueForeign", "NetMass", _
              "StatisticalValueForeign", "SupplementaryUnits"})

            ' These fields are rounded...
            Dim roundFields As ArrayList = RemoveUnsent(hc, _
              New String() {"InvoiceValue", "NumberOfConsignments", _
              "StatisticalValue"})

            ' Build the sql statements
            Dim sortString As String = String.Join(",", DirectCast(groupFields.ToArray(GetType(String)), String()))
            ' Detail lines are sorted by the grouping fields so that lines which aggregate
            ' together are adjacent, because the loop below only compares each line with the
            ' current pending aggregated row. For example, grouping by CN8Code with codes A, A, B
            ' gives two aggregated rows.
            Dim selectSql As String = String.Format(Globalization.CultureInfo.InvariantCulture, _
              "SELECT *  FROM ReturnLines WHERE ReturnNumber = {0} ORDER BY {1};", _
              hc.ReturnNumber, sortString)

            ' ReSharper disable RedundantAssignment
            Dim rsDet As New Recordset() With {
                .ActiveConnection = db,
                .CursorType = CursorTypeEnum.adOpenKeyset,
                .LockType = LockTypeEnum.adLockOptimistic
            }
            ' A keyset cursor with optimistic locking is used because each detail row is written
            ' back with its AggregatedLineNumber.
            rsDet.Open(selectSql, , , , CommandTypeEnum.adCmdText)

            Dim rsAgg As New Recordset() With {
                .ActiveConnection = db,
                .CursorType = CursorTypeEnum.adOpenKeyset,
                .LockType = LockTypeEnum.adLockOptimistic
            }
            ' Numbering starts at 1 and is raised only when an aggregated row is actually stored.
            Dim aggLineCount As Integer = 1
            Try
            ' AggregatedLines is opened directly as a table so that AddNew can append rows to it.
            rsAgg.Open("AggregatedLines", , , , CommandTypeEnum.adCmdTableDirect)
            ' ReSharper restore RedundantAssignment

            Do Until rsDet.EOF
                If Not supressProgressBar Then Main.ProgressBar.Increment()
                ' An aggregated row still in AddNew mode is the pending group. Otherwise, as on
                ' the first pass or after a row was stored early, a new group must start.
                If Not rsAgg.EOF AndAlso rsAgg.EditMode = EditModeEnum.adEditAdd Then
                    ' A line that differs in any grouping field closes the pending group. That
                    ' group is stored, which may raise the counter, and a new row is started with
                    ' the next number.
                    If AggregatedFieldsAreNotTheSame(rsDet, rsAgg, groupFields) Then
                        aggLineCount = SavePendingEdits(rsAgg, sumFields, roundFields, _
                          hc.ReturnCategory, aggLineCount, hc.Year)
                        NewAggLine(rsDet, rsAgg, groupFields, hc, aggLineCount)
                    End If
                Else
                    ' Starts a group when there is no pending row.
                    NewAggLine(rsDet, rsAgg, groupFields, hc, aggLineCount)
                End If
                ' Every detail line is added to whichever row is pending after the branches above,
                ' and is then stamped with that row's number.
                AddDetLineToAggLine(rsDet, rsAgg, sumFields, roundFields, hc, aggLineCount)
                rsDet.MoveNext()
            Loop

            ' Any pending edits?
            If Not rsAgg.EOF AndAlso rsAgg.EditMode = EditModeEnum.adEditAdd Then
                ' The loop leaves the last group pending; it is stored here so that the Finally
                ' does not cancel it.
                aggLineCount = SavePendingEdits(rsAgg, sumFields, roundFields, _
                  hc.ReturnCategory, aggLineCount, hc.Year)
            End If

            Finally
                ' Whether the loop finished or threw, any row still being edited is cancelled and
                ' both recordsets are closed.
                If rsAgg.State <> ObjectStateEnum.adStateClosed Then
                    If Not rsAgg.EOF AndAlso rsAgg.EditMode <> EditModeEnum.adEditNone Then rsAgg.CancelUpdate()
                    rsAgg.Close()
                End If
                If Not rsDet.EOF AndAlso rsDet.EditMode <> EditModeEnum.adEditNone Then rsDet.CancelUpdate()
                rsDet.Close() : rsDet = Nothing : rsAgg = Nothing
            End Try
            ' The counter is one past the last stored number: three stored rows leave it at 4 and
            ' give an AggregatedLineCount of 3, while no rows give 0.
            hc.AggregatedLineCount = Math.Max(aggLineCount - 1, 0)

            ' Resets the bar only when this call configured it.
            If Not supressProgressBar Then Main.ProgressBar.Reset()

            Return True

        End Function

        ''' <summary>
        ''' Runs "DELETE * FROM AggregatedLines WHERE ReturnNumber = n" for the given return, so
        ''' that aggregation starts from scratch and disapproval leaves no aggregated rows behind.
        ''' </summary>
        Private Shared Sub RemoveAggregatedLines(ByVal db As Connection, ByVal returnNumber As Integer)

            ' Build the sql statements
            Dim deleteSql As String = String.Format(Globalization.CultureInfo.InvariantCulture, _
              "DELETE {1} FROM AggregatedLines WHERE ReturnNumber = {0};", _
              returnNumber, " * ")
            db.Execute(deleteSql)

        End Sub

        ''' <summary>
        ''' Returns True as soon as one grouping field differs between the detail row and the
        ''' pending aggregated row, and False when there are no grouping fields. groupFields is not
        ''' changed even though it is passed ByRef.
        ''' </summary>
        Private Shared Function AggregatedFieldsAreNotTheSame(ByVal rsDet As Recordset, _
            ByVal rsAgg As Recordset, ByRef groupFields As ArrayList) As Boolean

            Dim fieldName As String
            For Each fieldName In groupFields
                ' Compares the field values with Object.Equals, so two DBNull values count as
                ' equal while a DBNull and a value differ.
                If Not rsDet.Fields(fieldName).Value.Equals(rsAgg.Fields(fieldName).Value) Then
                    Return True
                End If
            Next
            Return False

        End Function

        ''' <summary>
        ''' Returns the fields that are kept: those the header's threshold category sends, plus
        ''' OriginCountry for dispatch returns from year 2019 on even when it is not sent.
        ''' </summary>
        Private Shared Function RemoveUnsent(ByVal hc As Context.HeaderContext, ByVal allFields As String()) As ArrayList

            Dim unsentFields As New ArrayList(allFields.Length)
            For Each field As String In allFields
                ' AndAlso binds tighter than OrElse, so the OriginCountry exception needs all
                ' three of its conditions.
                If hc.ThresholdCategory.IsSent(field) OrElse _
                   field = "OriginCountry" AndAlso hc.Year >= 2019 _
                   AndAlso hc.ReturnFlow = ReturnFlow.Dispatch Then
                    unsentFields.Add(field)
                End If
            Next

            Return unsentFields

        End Function

        ''' <summary>
        ''' Starts a pending aggregated row with AddNew. The row is numbered aggLineCount in both
        ''' its aggregated and its line number, marked unlocked and valid, and given the grouping
        ''' fields of the group's first detail line.
        ''' </summary>
        Private Shared Sub NewAggLine(ByVal rsDet As Recordset, ByVal rsAgg As Recordset, ByVal groupFields As ArrayList, _
          ByVal hc As Context.HeaderContext, ByVal aggLineCount As Integer)

            rsAgg.AddNew()
            rsAgg.Fields(Common.FieldMaps.LineFields.AggregatedLineNumber).Value = aggLineCount
            rsAgg.Fields(Common.FieldMaps.LineFields.LineNumber).Value = aggLineCount
            rsAgg.Fields(Common.FieldMaps.LineFields.ReturnNumber).Value = hc.ReturnNumber
            rsAgg.Fields(Common.FieldMaps.LineFields.IsLocked).Value = False
            rsAgg.Fields(Common.FieldMaps.LineFields.IsValid).Value = True

            Dim fieldName As String
            ' Only grouping fields are copied here. Summed and rounded fields start empty and are
            ' filled by AddDetLineToAggLine through NullToZero.
            For Each fieldName In groupFields
                rsAgg.Fields(fieldName).Value = rsDet.Fields(fieldName).Value
            Next

        End Sub

        ''' <summary>
        ''' Adds one detail line into the pending aggregated row and records that row's number on
        ''' the detail line. aggLineCount is ByRef because an early save below can advance it.
        ''' </summary>
        Private Shared Sub AddDetLineToAggLine(ByVal rsDet As Recordset, ByVal rsAgg As Recordset, _
          ByVal sumFields As ArrayList, ByVal roundFields As ArrayList, ByVal hc As Context.HeaderContext, _
          ByRef aggLineCount As Integer)

            Dim fieldName As String
            ' Summed fields are added as they are; they are rounded once per group in
            ' SavePendingEdits.
            For Each fieldName In sumFields
                rsAgg.Fields(fieldName).Value = NullToZero(rsAgg.Fields(fieldName).Value) + _
                  NullToZero(rsDet.Fields(fieldName).Value)
            Next
            ' Each detail line's rounded fields are rounded to the year's precision for that field
            ' before being added, so the group total is a sum of rounded values.
            For Each fieldName In roundFields
                rsAgg.Fields(fieldName).Value = NullToZero(rsAgg.Fields(fieldName).Value) + _
                  Jalvedor.Alternative.Round(NullToZero(rsDet.Fields(fieldName).Value), hc.YearInfo(fieldName))
            Next

            ' Let's not lose the line number we set in the first detail record...
            rsDet.Fields(Common.FieldMaps.LineFields.AggregatedLineNumber).Value = aggLineCount

            ' Writes the detail row's aggregated number back to ReturnLines at once.
            rsDet.Update()

            ' When the pending row's DeliveryTerms is "XXX" and this line has free text, the text
            ' is copied and the row is stored at once, so the next detail line always starts a new
            ' aggregated row.
            If rsAgg.Fields(Common.FieldMaps.LineFields.DeliveryTerms).Value.ToString() = "XXX" AndAlso _
               rsDet.Fields(Common.FieldMaps.LineFields.DeliveryFreeText).Value.ToString().Length > 0 Then

                  rsAgg.Fields(Common.FieldMaps.LineFields.DeliveryFreeText).Value = rsDet.Fields(Common.FieldMaps.LineFields.DeliveryFreeText).Value
                  aggLineCount = SavePendingEdits(rsAgg, sumFields, roundFields, _
                  hc.ReturnCategory, aggLineCount, hc.Year)
            End If

        End Sub

        ''' <summary>
        ''' Finishes a pending aggregated row by rounding its summed and rounded fields under member
        ''' state rules and then storing it. It returns the next number to use, which stays the same
        ''' when the FR rules drop the row.
        ''' </summary>
        Private Shared Function SavePendingEdits(ByVal rsAgg As Recordset, ByVal sumFields As ArrayList, _
            ByVal roundFields As ArrayList, ByVal tc As ReturnCategory, _
            ByVal aggLineCount As Integer, ByVal year As Integer) As Integer

            Dim fieldName As String
            For Each fieldName In sumFields

                ' For PT and LU the summed net mass is left unrounded.
                If ((Context.OverallContext.MemberState = Culture.EU.MemberState.PT) _
                    OrElse (Context.OverallContext.MemberState = Culture.EU.MemberState.LU)) _
                    AndAlso (fieldName = "NetMass") Then
                    Continue For
                ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                    ' For BE, net mass and supplementary units are kept at two decimals, and the
                    ' other summed fields are also rounded to two places.
                    If (fieldName = "NetMass") OrElse (fieldName = "SupplementaryUnits") Then
                        Dim rValue As Decimal = CDec(rsAgg.Fields(fieldName).Value)
                        ' A positive value below 0.01 could vanish in two-place rounding, so it is
                        ' raised to exactly 0.01 when the goods code calls for that measure. For
                        ' example, 0.004 of a code that requires net mass becomes 0.01.
                        If rValue > 0D AndAlso rValue < 0.01 Then
                            Dim cn8Code As String = Nothing
                            Dim isValidToModify As Boolean
                            If rsAgg.Fields(Common.FieldMaps.LineFields.CN8Code).Value IsNot DBNull.Value Then
                                cn8Code = CStr(rsAgg.Fields(Common.FieldMaps.LineFields.CN8Code).Value)
                                ' The CN8 code is looked up in the year's goods code cache. A
                                ' missing code, cache entry or cache object leaves isValidToModify
                                ' False, and the value goes to rounding unchanged.
                                Dim cc As Caching.CacheItem = Context.OverallContext.YearContext(year).CcCN8GoodsCodes.Item(cn8Code)
                                If cc IsNot Nothing Then
                                    Dim gcco As CacheObjects.Cn8CodeCacheObject = TryCast(cc.Obj, CacheObjects.Cn8CodeCacheObject)
                                    If gcco IsNot Nothing Then
                                        If fieldName = "NetMass" Then
                                            isValidToModify = gcco.CodeRequiresNetMass
                                        Else
                                            ' For supplementary units the raise applies unless the
                                            ' code's unit qualifier is "ZZZ".
                                            isValidToModify = Not "ZZZ".Equals(gcco.UnitQualifier)
                                        End If
                                    End If
                                End If
                            End If
                            'End if value of the field is samller than 0.01 and there are netmass or unit in the aggregated cn8 code
                            If isValidToModify Then

                                rValue = 0.01D
                            End If
                        End If
                        rsAgg.Fields(fieldName).Value = Jalvedor.Alternative.Round(rValue, 2)
                    Else
                        rsAgg.Fields(fieldName).Value = Jalvedor.Alternative.Round(CDec(rsAgg.Fields(fieldName).Value), 2)
                    End If
                Else
                    ' Other member states round every summed field with the Round overload that
                    ' takes no digits.
                    rsAgg.Fields(fieldName).Value = Jalvedor.Alternative.Round(CDec(rsAgg.Fields(fieldName).Value))
                End If
            Next

            ' Rounded fields were already rounded per line and are rounded again here as a whole.
            For Each fieldName In roundFields
                rsAgg.Fields(fieldName).Value = Jalvedor.Alternative.Round(CDec(rsAgg.Fields(fieldName).Value))
            Next

            ' For FR, UpdateButNotForZeroValues decides whether the row is stored or cancelled.
            ' The counter only advances for a stored row, so the number of a cancelled row is
            ' taken by the next aggregated row.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
                If UpdateButNotForZeroValues(rsAgg, tc, year) Then
                    Return aggLineCount + 1
                Else
                    Return aggLineCount
                End If
            Else
                ' All other member states always store the row.
                rsAgg.Update()
                Return aggLineCount + 1
            End If

        End Function

        ''' <summary>
        ''' Stores or cancels a pending aggregated row according to its Procedure value, and returns
        ''' True only when the row was stored.
        ''' </summary>
        Private Shared Function UpdateButNotForZeroValues(ByVal rsAgg As Recordset, ByVal category As ReturnCategory, ByVal year As Integer) As Boolean

            ' Both flags treat DBNull as zero.
            Dim statValueZero As Boolean = (NullToZero(rsAgg.Fields(Common.FieldMaps.LineFields.StatisticalValue).Value) = 0)
            Dim invoiceValueZero As Boolean = (NullToZero(rsAgg.Fields(Common.FieldMaps.LineFields.InvoiceValue).Value) = 0)

            ' When the value is Nothing the row is neither stored nor cancelled and stays pending.
            If rsAgg.Fields(Common.FieldMaps.LineFields.Procedure).Value Is Nothing Then Return False
            ' A row without a procedure is always stored.
            If rsAgg.Fields(Common.FieldMaps.LineFields.Procedure).Value Is DBNull.Value Then
                rsAgg.Update()
                Return True
            End If

            Dim updateAggline As Boolean

            ' Procedure is converted to an integer. A non-numeric value throws, and the exception
            ' passes through Aggregate's Finally up to Perform.
            Select Case Convert.ToInt32(rsAgg.Fields(Common.FieldMaps.LineFields.Procedure).Value, _
              Globalization.CultureInfo.InvariantCulture)
                ' For 11 and 21 the row is dropped when its invoice value is zero. Very detailed
                ' returns before 2006 also drop it when the statistical value is zero.
                Case 11, 21
                    updateAggline = invoiceValueZero
                    If category = ReturnCategory.VeryDetailed AndAlso year < 2006 AndAlso statValueZero Then
                        updateAggline = True
                    End If

                ' For 19 and 29 the invoice value decides for simplified returns and for years
                ' from 2006 on; the statistical value decides otherwise.
                Case 19, 29
                    If category = ReturnCategory.Simplified OrElse (year >= 2006) Then
                        updateAggline = invoiceValueZero
                    Else
                        updateAggline = statValueZero
                    End If

                ' For 25, 26 and 31 a zero invoice value drops the row. Any other procedure leaves
                ' updateAggline False, and the row is stored.
                Case 25, 26, 31
                    updateAggline = invoiceValueZero

            End Select

            ' updateAggline True means the row is cancelled, not updated.
            If updateAggline Then
                rsAgg.CancelUpdate()
                Return False
            Else
                rsAgg.Update()
                Return True
            End If

        End Function

        ''' <summary>
        ''' Turns DBNull into zero and converts other values with CDec. Values above about 7.92E+28,
        ''' the size of Decimal.MaxValue, are clamped to that maximum instead of overflowing.
        ''' </summary>
        Private Shared Function NullToZero(ByVal value As Object) As Decimal

            ' DBNull has to be caught before CDbl, which cannot convert it.
            If value Is DBNull.Value Then Return Decimal.Zero
            If CDbl(value) > 7.922816251426434E+28 Then Return Decimal.MaxValue
            Return CDec(value)

        End Function

        ''' <summary>
        ''' Recalculates total values for a <c>ReturnHeader</c> and optionally saves it.
        ''' </summary>
        ''' <param name="hc">The header to recalculate.</param>
        ''' <param name="duringApproval">If <c>True</c>, actions will be hidden and saving handled by the caller.</param>
        ''' <param name="tableToAddUp">Name of the table (vat/det) to add the detail lines up in.</param>
        Public Shared Sub RecalculateHeader(ByVal hc As Context.HeaderContext, ByVal duringApproval As Boolean, ByVal tableToAddUp As String)

            ' Computes the four header totals with one aggregate query over the given table.
            ' Outside approval, a second query then takes the year's excluded lines off.
            Dim db As Connection = hc.PsiContext.Connection.AdoConnection

            Dim sql As String
            sql = "SELECT "
            ' Each total is SUM(ROUND(table.field, digits)) from RoundSql, so every line is
            ' rounded to the year's precision before summing.
            sql &= RoundSql(hc, tableToAddUp, "InvoiceValue") & ","
            If (Context.OverallContext.MemberState = Culture.EU.MemberState.FR) AndAlso (hc.ReturnFlow = ReturnFlow.Dispatch) Then
                ' For FR dispatch, the statistical total is the rounded invoice value of lines
                ' with procedure 21 or 29 only, plus 0.0001.
                sql &= String.Format(Globalization.CultureInfo.InvariantCulture, "SUM( IIF ( Procedure='21' or  Procedure='29',   ROUND({0}.InvoiceValue ,{1}), 0 ))+0.0001 AS StatisticalValue , ", _
                tableToAddUp, hc.YearInfo("InvoiceValue"))
            Else
                sql &= RoundSql(hc, tableToAddUp, "StatisticalValue") & ","
            End If
            ' The net mass term below carries no trailing comma because the FROM clause follows
            ' it.
            sql &= RoundSql(hc, tableToAddUp, "SupplementaryUnits") & ","
            sql &= RoundSql(hc, tableToAddUp, "NetMass")

            ' The WHERE clause ends the statement so that the second query can append AND
            ' conditions to it.
            sql &= String.Format(Globalization.CultureInfo.InvariantCulture, " FROM {0} WHERE ReturnNumber = {1} ", _
              tableToAddUp, hc.ReturnNumber)

            Dim invoiceValue, statisticalValue, supUnits, netMass As Decimal
            Dim rs As Recordset
            ' ReSharper disable RedundantAssignment
            rs = db.Execute(sql)
            ' ReSharper restore RedundantAssignment

            If Not rs.EOF Then

                ' Totals stay zero if the query returns no row.
                invoiceValue = NullToZero(rs.Fields("InvoiceValue").Value)
                statisticalValue = NullToZero(rs.Fields("StatisticalValue").Value)
                supUnits = NullToZero(rs.Fields("SupplementaryUnits").Value)
                netMass = NullToZero(rs.Fields("NetMass").Value)

                Dim setting As Boolean = False

                ' this could occur during delete, thus the duringApproval check is implemented

                If hc.YearInfo.SubtractTransaction21 AndAlso Not duringApproval Then
                    ' Appending to the same statement reuses its SELECT list and limits it to
                    ' lines with transaction code 2/1 or 21. This step is skipped during approval.
                    sql &= " AND ((TransactionCodeA = '2' AND TransactionCodeB = '1') OR TransactionCodeA = '21');"
                    setting = True
                ElseIf Context.OverallContext.MemberState = Culture.EU.MemberState.FR AndAlso Not duringApproval Then
                    ' For FR outside approval, the second query sums only procedure 25 lines.
                    sql &= " AND Procedure = '25';"
                    setting = True
                End If

                If setting Then

                    ' ReSharper disable RedundantAssignment
                    ' PVCS 0007440
                    rs.Close()
                    ' The first recordset is closed, and the connection runs the narrowed query.
                    rs = db.Execute(sql)
                    ' ReSharper restore RedundantAssignment
                    If Not rs.EOF Then
                        ' The first sum already included these lines, so subtracting twice leaves
                        ' them counted negatively. For example, 1000 over all lines with 200
                        ' excluded gives 1000 − 400 = 600, which is 800 − 200.
                        invoiceValue -= 2 * NullToZero(rs.Fields("InvoiceValue").Value)
                        ' For FR the statistical total keeps its value from the first query.
                        If Context.OverallContext.MemberState <> Culture.EU.MemberState.FR Then
                            statisticalValue -= 2 * NullToZero(rs.Fields("StatisticalValue").Value)
                        End If
                        supUnits -= 2 * NullToZero(rs.Fields("SupplementaryUnits").Value)
                        netMass -= 2 * NullToZero(rs.Fields("NetMass").Value)
                    End If

                End If

            End If

            ' Totals are written even when nothing was read, which sets them to zero.
            hc.InvoiceTotal = invoiceValue
            hc.StatisticalTotal = statisticalValue
            hc.UnitsTotal = supUnits
            hc.NetMassTotal = netMass

            ' rs holds the last opened recordset, either the first one or the narrowed one.
            rs.Close()
            rs = Nothing : db = Nothing

        End Sub

        ''' <summary>
        ''' Recalculates total values for a <c>ReturnHeader</c> mirroring a <c>DataRow</c> change in
        ''' <c>ReturnLines</c>.
        ''' </summary>
        ''' <param name="hc">The header to recalculate.</param>
        ''' <param name="row">The <c>DataRow</c> that was deleted, modified or inserted.</param>
        Public Shared Sub RecalculateHeaderPerLine(ByVal hc As Context.HeaderContext, ByVal row As DataRow)

            ' Adjusts header totals in place for one changed ReturnLines row instead of querying
            ' again. A missing header or row is ignored.
            If hc Is Nothing OrElse row Is Nothing Then Return

            Try
                ' Deleted and modified rows first take their original values back out of the
                ' totals.
                If (row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified) Then

                    ' Lines under the year's transaction-21 subtraction, or with FR procedure 25,
                    ' were counted negatively, so removing them adds their values back.
                    If (hc.YearInfo.SubtractTransaction21 AndAlso _
                       ((row(Common.FieldMaps.LineFields.TransactionCodeA, DataRowVersion.Original).Equals("2") AndAlso _
                         row(Common.FieldMaps.LineFields.TransactionCodeB, DataRowVersion.Original).Equals("1")) OrElse _
                        row(Common.FieldMaps.LineFields.TransactionCodeA, DataRowVersion.Original).Equals("21"))) OrElse _
                       ((Context.OverallContext.MemberState = Culture.EU.MemberState.FR) AndAlso _
                        row(Common.FieldMaps.LineFields.Procedure, DataRowVersion.Original).Equals("25")) Then
                        ' Each value is rounded to the year's precision for its field, matching
                        ' the SUM(ROUND()) in RecalculateHeader.
                        hc.InvoiceTotal += Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.InvoiceValue, DataRowVersion.Original)), hc.YearInfo("InvoiceValue"))
                        hc.StatisticalTotal += Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.StatisticalValue, DataRowVersion.Original)), hc.YearInfo("StatisticalValue"))
                        hc.UnitsTotal += Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.SupplementaryUnits, DataRowVersion.Original)), hc.YearInfo("SupplementaryUnits"))
                        hc.NetMassTotal += Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.NetMass, DataRowVersion.Original)), hc.YearInfo("NetMass"))
                    Else
                        ' Ordinary lines lose their original rounded values.
                        hc.InvoiceTotal -= Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.InvoiceValue, DataRowVersion.Original)), hc.YearInfo("InvoiceValue"))
                        hc.StatisticalTotal -= Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.StatisticalValue, DataRowVersion.Original)), hc.YearInfo("StatisticalValue"))
                        hc.UnitsTotal -= Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.SupplementaryUnits, DataRowVersion.Original)), hc.YearInfo("SupplementaryUnits"))
                        hc.NetMassTotal -= Jalvedor.Alternative.Round(NullToZero(row(Common.FieldMaps.LineFields.NetMass, DataRowVersion.Original)), hc.YearInfo("NetMass"))
                    End If
                End If

                ' Added and modified rows then contribute their current values, so a modified row
                ' is first reversed and then added again.
                If (row.RowState = DataRowState.Added Or row.RowState = DataRowState.Modified) Then

                    ' Here the current values are read by column position rather than by field
                    ' name.
                    If (hc.YearInfo.SubtractTransaction21 AndAlso _
                       ((row(9).Equals("2") AndAlso row(10).Equals("1")) OrElse row(9).Equals("21"))) OrElse _
                       (row(Common.FieldMaps.LineFields.Procedure).Equals("25") AndAlso (Context.OverallContext.MemberState = Culture.EU.MemberState.FR)) Then
                        ' Excluded lines are subtracted when they are added and added back when
                        ' they are removed, the same sign RecalculateHeader gives them.
                        hc.InvoiceTotal -= Jalvedor.Alternative.Round(NullToZero(row(28)), hc.YearInfo("InvoiceValue"))
                        hc.StatisticalTotal -= Jalvedor.Alternative.Round(NullToZero(row(30)), hc.YearInfo("StatisticalValue"))
                        hc.UnitsTotal -= Jalvedor.Alternative.Round(NullToZero(row(23)), hc.YearInfo("SupplementaryUnits"))
                        hc.NetMassTotal -= Jalvedor.Alternative.Round(NullToZero(row(24)), hc.YearInfo("NetMass"))
                    Else
                        ' Ordinary lines add their rounded values.
                        hc.InvoiceTotal += Jalvedor.Alternative.Round(NullToZero(row(28)), hc.YearInfo("InvoiceValue"))
                        hc.StatisticalTotal += Jalvedor.Alternative.Round(NullToZero(row(30)), hc.YearInfo("StatisticalValue"))
                        hc.UnitsTotal += Jalvedor.Alternative.Round(NullToZero(row(23)), hc.YearInfo("SupplementaryUnits"))
                        hc.NetMassTotal += Jalvedor.Alternative.Round(NullToZero(row(24)), hc.YearInfo("NetMass"))
                    End If
                End If

            Catch e As Exception
                ' Errors are reported and only critical ones are rethrown. Totals changed before
                ' the error stay changed.
                Handler.Report(e)
                If Handler.IsCritical(e) Then Throw New AppException(e) 'noControl

            End Try

        End Sub

        ''' <summary>
        ''' Builds one SELECT term. For table ReturnLines, field NetMass and a precision of 3 it
        ''' returns "SUM(ROUND(ReturnLines.NetMass ,3)) AS NetMass ".
        ''' </summary>
        Private Shared Function RoundSql(ByVal hc As Context.HeaderContext, ByVal table As String, _
          ByVal field As String) As String

            Return String.Format(Globalization.CultureInfo.InvariantCulture, _
              "SUM(ROUND({0}.{1} ,{2})) AS {1} ", table, field, hc.YearInfo(field))

        End Function

        ''' <summary>
        ''' Verifies whether a <c>ReturnHeader</c>'s maximum thresholds were exceeded.
        ''' </summary>
        ''' <param name="allHeaders">A <c>Datatable</c> with headers to check against.</param>
        Public Shared Sub CheckThcExceeded(ByVal allHeaders As DataTable)

            ' Nothing is checked without a table, or when neither flow has a return category.
            If allHeaders Is Nothing Then Return
            If Context.PsiContext.Current.CategoryArrival = ReturnCategory.Null AndAlso _
                    Context.PsiContext.Current.CategoryDispatch = ReturnCategory.Null Then Exit Sub

            Try
                ' The latest year's threshold for each flow comes from the category configured for
                ' that flow.
                Dim ThcLA As Decimal = Context.OverallContext.LatestYearInfo.ThresholdCategory( _
                    Context.PsiContext.Current.CategoryArrival)(ReturnFlow.Arrival)
                Dim ThcLD As Decimal = Context.OverallContext.LatestYearInfo.ThresholdCategory( _
                    Context.PsiContext.Current.CategoryDispatch)(ReturnFlow.Dispatch)

                ' Thresholds from previous year
                Dim previousYear As Integer = Context.OverallContext.LatestYearInfo.Year - 1
                ' The previous year's thresholds stay zero when that year has no context.
                Dim prevYearInfo As Context.MsYearContext = Context.OverallContext.YearContext(previousYear)
                Dim ThcPA As Decimal
                Dim ThcPD As Decimal
                If prevYearInfo IsNot Nothing Then
                    ThcPA = prevYearInfo.ThresholdCategory( _
                        Context.PsiContext.Current.CategoryArrival)(ReturnFlow.Arrival)
                    ThcPD = prevYearInfo.ThresholdCategory( _
                        Context.PsiContext.Current.CategoryDispatch)(ReturnFlow.Dispatch)
                End If

                ' If threshold doesn't exist in previous year, assume a big number
                If ThcLA = 0 Then ThcLA = 99999999999999D
                ' Zero thresholds are replaced by 99999999999999 so that the comparisons below do
                ' not fire for them.
                If ThcLD = 0 Then ThcLD = 99999999999999D
                If ThcPA = 0 Then ThcPA = 99999999999999D
                If ThcPD = 0 Then ThcPD = 99999999999999D
                ' When neither flow has a real threshold in either year, the totals are not
                ' collected at all.
                If ThcLA = 99999999999999D AndAlso ThcLD = 99999999999999D AndAlso _
                   ThcPA = 99999999999999D AndAlso ThcPD = 99999999999999D Then Exit Sub

                Dim LivegesamtA As Decimal
                Dim LivegesamtD As Decimal
                Dim PrevGesamtA As Decimal
                Dim PrevGesamtD As Decimal

                Dim LivegesamtB As Decimal
                Dim PrevGesamtB As Decimal

                ' ETS totals are collected too but are not compared here.
                CollectTotals(allHeaders, LivegesamtA, PrevGesamtA, LivegesamtD, PrevGesamtD, _
                    LivegesamtB, PrevGesamtB)

                Dim Message As String
                Dim messageBuilder As New StringBuilder
                messageBuilder.Length = 0
                ' A flow only appears in the message when it has a category. Each exceeded year
                ' adds one line of the form "<flow> - <year>".
                If Context.PsiContext.Current.CategoryArrival <> ReturnCategory.Null Then
                    Message = Formatters.FormatReturnFlow(ReturnFlow.Arrival)
                    If LivegesamtA > ThcLA Then
                        messageBuilder.Append(Message)
                        messageBuilder.Append(" - ")
                        messageBuilder.Append(Context.OverallContext.LatestYearInfo.Year)
                        messageBuilder.Append(vbCrLf)
                    End If
                    If PrevGesamtA > ThcPA Then
                        messageBuilder.Append(Message)
                        messageBuilder.Append(" - ")
                        messageBuilder.Append(previousYear)
                        messageBuilder.Append(vbCrLf)
                    End If
                End If
                If Context.PsiContext.Current.CategoryDispatch <> ReturnCategory.Null Then
                    Message = Formatters.FormatReturnFlow(ReturnFlow.Dispatch)
                    If LivegesamtD > ThcLD Then
                        messageBuilder.Append(Message)
                        messageBuilder.Append(" - ")
                        messageBuilder.Append(Context.OverallContext.LatestYearInfo.Year)
                        messageBuilder.Append(vbCrLf)
                    End If
                    If PrevGesamtD > ThcPD Then
                        messageBuilder.Append(Message)
                        messageBuilder.Append(" - ")
                        messageBuilder.Append(previousYear)
                        messageBuilder.Append(vbCrLf)
                    End If
                End If

                ' One information message lists every exceeded flow and year; nothing is shown if
                ' none is exceeded.
                If messageBuilder.Length > 0 Then Localisation.Message.ShowInformation("MaxThresholdExceeded", messageBuilder.ToString())

            Catch e As Exception
                Handler.Report(e)
                If Handler.IsCritical(e) Then Throw New AppException(e) 'noControl

            End Try

        End Sub

        ''' <summary>
        ''' Traverses a datatable with headers and builds grand totals per year and flow.
        ''' </summary>
        ''' <param name="allHeaders">A <c>Datatable</c> with headers to total.</param>
        ''' <param name="LA">Grand total for a return for the current year, arrival flow.</param>
        ''' <param name="PA">Grand total for a return for the previous year, arrival flow.</param>
        ''' <param name="LD">Grand total for a return for the current year, dispatch flow.</param>
        ''' <param name="PD">Grand total for a return for the previous year, dispatch flow.</param>
        ''' <param name="LB">Grand total for a return for the current year, ETS.</param>
        ''' <param name="PB">Grand total for a return for the previous year, ETS.</param>
        Public Shared Sub CollectTotals(ByVal allHeaders As DataTable, ByRef LA As Decimal, ByRef PA As Decimal, _
          ByRef LD As Decimal, ByRef PD As Decimal, ByRef LB As Decimal, ByRef PB As Decimal)

            ' Assigning Nothing resets each Decimal total to zero before summing starts.
            LA = Nothing : PA = Nothing : LD = Nothing : PD = Nothing : LB = Nothing : PB = Nothing

            ' Years are four-digit strings, so ordinal comparison orders them like numbers.
            Dim latestYear As String = Context.OverallContext.LatestYearInfo.Year.ToString("0000", Globalization.CultureInfo.InvariantCulture)
            Dim previousYear As String = (Context.OverallContext.LatestYearInfo.Year - 1).ToString("0000", Globalization.CultureInfo.InvariantCulture)
            ' Collect all deleted vats with higher version number...
            Dim deletedVats As New ArrayList
            Dim category As ReturnCategory
            Dim r As DataRow
            ' Walking from the last row to the first lets a Delete or Replace row record the
            ' return it refers to before that return's own row is reached, provided later rows
            ' hold later returns.
            For i As Integer = (allHeaders.Rows.Count - 1) To 0 Step -1
                r = allHeaders.Rows(i)
                ' The year is the first four characters of column 1.
                Dim year As String = r.Item(1).ToString.Substring(0, 4)

                ' Rows older than the previous year are skipped. Rows later than the latest year
                ' pass this test but match no bucket below.
                If String.CompareOrdinal(year, previousYear) < 0 Then Continue For

                ' If a returntype is "Delete" only the highest returnnumber
                ' is used. The deletedVats Array contains the deleted vats
                ' with a higher returnnumber.
                Select Case TypeConverter.ToReturnType(r.Item(3))
                    ' Delete and Replace rows record their reference return from column 5, so the
                    ' referenced return is left out of the totals.
                    Case ReturnType.Delete, ReturnType.Replace
                        deletedVats.Add(r.Item(5)) ' ReferenceReturn
                End Select

                ' A row referenced by a Delete or Replace row is skipped. Delete rows and rows
                ' whose column 8 is False are skipped next, so Replace rows themselves still
                ' count.
                If deletedVats.Contains(r.Item(0)) Then Continue For
                ' No deleted vats count and only the approved vats i.e. (IsApproved = True)
                If TypeConverter.ToReturnType(r.Item(3)) = ReturnType.Delete OrElse _
                  CBool(r.Item(8)) = False Then Continue For

                Dim returnNumber As Integer = CInt(r.Item(0))
                category = TypeConverter.ToReturnCategory(r.Item(4))
                Dim flow As ReturnFlow = TypeConverter.ToFlow(r.Item(2))
                Dim thresholdField As Integer
                Dim useStatisticalValue As Boolean = False
                Dim mask As Decimal
                ' For FR dispatch the amount is always column 24. Otherwise the latest year's
                ' threshold category picks column 24 when it uses the statistical value and column
                ' 23 when it does not, with 23 as the default when the category is missing.
                If (Context.OverallContext.MemberState = Culture.EU.MemberState.FR) AndAlso (flow = ReturnFlow.Dispatch) Then
                    mask = CDec(r.Item(24))
                Else
                    If Context.OverallContext.LatestYearInfo.ThresholdCategory(category) IsNot Nothing Then
                        useStatisticalValue = Context.OverallContext.LatestYearInfo.ThresholdCategory(category).UseStatisticalValue
                    End If
                    If useStatisticalValue Then
                        thresholdField = 24
                    Else
                        thresholdField = 23
                    End If
                    mask = CDec(r.Item(thresholdField))
                End If
                ' Save values in appropriate bucket

                Select Case category
                    ' Only these categories reach the buckets; every other category, Null
                    ' included, moves on to the next row.
                    Case ReturnCategory.Standard, ReturnCategory.Detailed, _
                      ReturnCategory.VeryDetailed, ReturnCategory.Simplified, ReturnCategory.Fiscal
                        ' Fall through...
                    Case ReturnCategory.ETS
                        ' Fall through...
                    Case ReturnCategory.Combined
                        ' Fall through...
                    Case Else
                        Continue For
                End Select
                ' Ordinary categories go to the arrival or dispatch totals by flow, for the
                ' previous or the latest year.
                If category = ReturnCategory.Standard OrElse _
                   category = ReturnCategory.Detailed OrElse _
                   category = ReturnCategory.VeryDetailed OrElse _
                   category = ReturnCategory.Simplified OrElse _
                   category = ReturnCategory.Fiscal Then
                    If flow = ReturnFlow.Arrival Then
                        If String.CompareOrdinal(year, previousYear) = 0 Then PA += mask
                        If String.CompareOrdinal(year, latestYear) = 0 Then LA += mask
                    ElseIf flow = ReturnFlow.Dispatch Then
                        If String.CompareOrdinal(year, previousYear) = 0 Then PD += mask
                        If String.CompareOrdinal(year, latestYear) = 0 Then LD += mask
                    End If
                ElseIf category = ReturnCategory.Combined Then
                    ' Combined returns always add to the dispatch totals, whatever their flow.
                    If String.CompareOrdinal(year, previousYear) = 0 Then PD += mask
                    If String.CompareOrdinal(year, latestYear) = 0 Then LD += mask
                    Continue For
                ElseIf category = ReturnCategory.Null Then
                    Continue For
                Else
                    ' ETS returns add to the B totals.
                    If String.CompareOrdinal(year, previousYear) = 0 Then PB += mask
                    If String.CompareOrdinal(year, latestYear) = 0 Then LB += mask
                    Continue For
                End If

            Next

        End Sub

        ''' <summary>
        ''' Evaluates every line of the header again, writes the results back to ReturnLines in one
        ''' update and sets IsCorrect from them.
        ''' </summary>
        Private Shared Sub RevalidateLines(ByVal hc As Context.HeaderContext, ByVal pc As Context.PsiContext)

            Dim ln As LineRecord = Nothing
            Dim da As ReturnLinesAdapter = Nothing
            Dim ds As DataSet = Nothing

            Try
                Dim sql As String = String.Format(Globalization.CultureInfo.InvariantCulture, _
                  "SELECT * FROM ReturnLines WHERE ReturnNumber = {0} ORDER BY LineNumber", _
                  hc.ReturnNumber)

                ' Lines load in LineNumber order into an invariant-culture DataSet.
                da = New ReturnLinesAdapter(pc.Connection, sql, "ReturnLines", 1000000)
                ds = New DataSet
                ds.Locale = Globalization.CultureInfo.InvariantCulture

                Dim rowCount As Integer
                rowCount = da.Fill(ds, False)

                ' With no lines the Finally still runs, while IsCorrect stays as it was.
                If rowCount = 0 Then Exit Try

                ' The bar counts in steps of 50, one step for each 50 lines handled.
                Main.ProgressBar.Configure(0, rowCount, 50, Localisation.ResourceManager.GetCaption("RevalidateLines"))

                ' One LineRecord is reused for every row: it is loaded, evaluated and then saved
                ' back into the same DataRow.
                ln = New LineRecord(hc, pc)

                Dim valid As Boolean = True
                Dim current As Integer
                For Each dr As DataRow In ds.Tables(0).Rows

                    ln.LoadDataRow(dr)

                    ln.EvaluateAll(True)

                    ' valid only ever moves from True to False, so one invalid line makes the
                    ' whole header incorrect.
                    If Not ln.IsValid Then valid = False

                    ln.SaveDataRow(dr)

                    current += 1

                    ' Messages are pumped every 50 lines to keep the interface responsive. A final
                    ' remainder of fewer than 50 lines does not advance the bar.
                    If current = 50 Then
                        ' Update the progressbar and interface every 50 lines, just to show that we're alive
                        Application.DoEvents()
                        Main.ProgressBar.Increment()
                        current = 0
                    End If

                Next

                ' Save changes
                da.Update(ds)

                ' IsCorrect is set only after the update succeeds; an exception leaves it
                ' unchanged.
                hc.IsCorrect = valid

            Catch e As Exception

                Handler.Report(e)
                If Handler.IsCritical(e) Then Throw New AppException(e)

            Finally
                ' Disposes whatever was created and resets the bar, even when it was never
                ' configured.
                If Not ln Is Nothing Then ln.Dispose() : ln = Nothing
                If Not da Is Nothing Then da.Dispose() : da = Nothing
                If Not ds Is Nothing Then ds.Dispose() : ds = Nothing

                Main.ProgressBar.Reset()

            End Try

        End Sub

        ''' <summary>
        ''' Copies every ReturnLines row of one return into another return number with a single
        ''' INSERT ... SELECT. It does nothing without a connection.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Shared Sub CopyLines(ByVal oldHeader As String, ByVal newHeader As Decimal, _
            ByVal connection As Connection, ByVal forceInvalid As Boolean)

            If connection Is Nothing Then Return

            Dim sql As String

            ' Ets: ServiceCode
            ' May 2013: CurrencyCodeForeign added
            Dim fields As String = "LineNumber, IsValid, IsLocked, DeclarantReference, [Procedure], "
            fields &= "PartnerVat, PartnerCountry, OriginCountry, TransactionCodeA, TransactionCodeB, "
            fields &= "TransportMode, Port, Region, DeliveryTerms, DeliveryFreeText, LocationId, "
            fields &= "LocationDescription, PsiGoodsCode, CN8Code, AdditionalCode, GoodsDescription, UnitQualifier, "
            fields &= "SupplementaryUnits, NetMass, Formula, CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, "
            fields &= "StatisticalValueForeign, StatisticalValue, NumberOfConsignments, ChangeDate, ChangeUser"
            ' With forceInvalid the IsValid column is left out of the copy, so the new rows do not
            ' take it from the source.
            If forceInvalid Then fields = fields.Replace("IsValid,", "") ' allow the delete function to reset Valid while copying
            ' ServiceCode is copied only when ETS is enabled.
            If Context.OverallContext.EtsEnabled Then fields &= ", ServiceCode"

            ' oldHeader is parsed with invariant number rules, so "12" and "1,012" both parse,
            ' while text that is not a number throws a FormatException.
            Dim oldNumber As Decimal = Decimal.Parse(oldHeader, Globalization.NumberStyles.Number, _
              Globalization.CultureInfo.InvariantCulture)

            ' For oldHeader "12" and newHeader 15 the statement reads "INSERT INTO ReturnLines
            ' (ReturnNumber, LineNumber, ...) SELECT 15 AS ReturnNumber, LineNumber, ... from
            ' ReturnLines WHERE ReturnNumber = 12".
            sql = String.Format(Globalization.CultureInfo.InvariantCulture, _
              "INSERT INTO ReturnLines (ReturnNumber, {1}) SELECT {0} AS ReturnNumber, {1} " & _
              "from ReturnLines WHERE ReturnNumber = {2}", newHeader, fields, oldNumber)

            ' ReSharper disable RedundantAssignment
            connection.Execute(sql)
            ' ReSharper restore RedundantAssignment

        End Sub

        ''' <summary>
        ''' Blocks the submission of a duplicate RA, TR or ZR return 
        ''' </summary>
        ''' <param name="hc"></param>
        ''' <returns>True if the return is a duplicate of an already submitted return</returns>
        ''' <remarks>As per RFC 07057 (a) and (b) a third return with the same details cannot be submitted.
        ''' Additionally the check is only done for normal returns with at least two lines,
        ''' as zero and delete returns normally have identical statistical data.</remarks>
        Private Shared Function TestAndBlockDupicateReturn(ByVal hc As Context.HeaderContext) As Boolean

            ' Returns True only when a matching approved header exists and the user declines to go
            ' on. Errors and every early exit give False.
            Dim rs As Recordset = Nothing

            Try
                ' Only Normal returns with at least two lines are checked.
                If hc.ReturnType <> ReturnType.Normal Then Return False
                If hc.LineCount < 2 Then Return False

                ' Counts the distinct change-date minutes among up to 100 of the return's lines.
                ' The format drops seconds, so lines saved within the same minute share one value.
                Dim sql As String = "SELECT COUNT(*) FROM ( SELECT Fmt_ChangeDate FROM ( SELECT TOP 100 Format(ChangeDate, 'dd/mm/yyyy hh:mm' ) As Fmt_ChangeDate FROM ReturnLines WHERE ReturnNumber = {0} )  GROUP by Fmt_ChangeDate)"
                sql = String.Format(Globalization.CultureInfo.InvariantCulture, sql, hc.ReturnNumber)
                rs = hc.PsiContext.Connection.AdoConnection.Execute(sql)

                If rs Is Nothing OrElse rs.EOF Then Return False

                'if the return was not imported (was directly submitted entered online)
                Dim c As Integer = CInt(rs.Fields(0).Value)
                ' More than two distinct minutes ends the check with no duplicate reported; one or
                ' two let it continue.
                If c > 2 Then Return False

                'check statistical values

                sql = "SELECT TOP 1 ReturnNumber " & _
                      " FROM ReturnHeaders WHERE " & _
                      " InvoiceTotal = {0} " & _
                      "  AND StatisticalTotal = {1} " & _
                      "   AND UnitsTotal = {2} " & _
                      "   AND LineCount = {3} " & _
                      "   AND IsApproved = -1 ORDER BY returnnumber DESC"

                ' Decimals are formatted with the invariant culture so that the SQL uses a dot as
                ' the decimal separator. The query finds the highest approved return number whose
                ' invoice, statistical and units totals and line count all match; net mass is not
                ' compared.
                sql = String.Format(Globalization.CultureInfo.InvariantCulture, _
                sql, hc.InvoiceTotal, hc.StatisticalTotal, hc.UnitsTotal, hc.LineCount)

                Dim re As Object
                re = hc.PsiContext.Connection.Execute(sql)
                ' No match gives Nothing or DBNull, and approval continues.
                If re Is Nothing OrElse re Is DBNull.Value Then Return False
                Dim p As Integer = Convert.ToInt32(re, Globalization.CultureInfo.InvariantCulture)
                ' Confirming the prompt accepts the duplicate. Declining returns True, and Approve
                ' then restores the totals.
                If Localisation.Message.Confirm("IsDuplicateReturn", Formatters.FormatReturnNumber(p)) Then Return False

                Return True

            Catch ex As Exception
                Handler.Report(ex)
                If Handler.IsCritical(ex) Then Throw New AppException(ex) ' noControl

                Return False

            Finally
                rs = Nothing

            End Try


        End Function

        ''' <summary>
        ''' Aggregation is switched off for LU ETS returns; otherwise the year's setting decides.
        ''' </summary>
        private Shared Function UseAggregation(hc as Context.HeaderContext) as boolean
            if (Context.OverallContext.MemberState = Culture.EU.MemberState.LU) _
                AndAlso (hc.ReturnCategory = Types.ReturnCategory.ETS) then 
                Return False
            Else 
                 Return hc.YearInfo.UseAggregation
            End If        
        End function
#Region "MapColumn Enums"

    Private Enum map
        ValueTotal
        ReturnType
        ReturnNumber
        ReferenceReturn
    End Enum

#End Region

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since all its other
        ''' members are Shared.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
