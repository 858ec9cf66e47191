' Shows the ReturnHeaders rows of the current PsiContext as a grid ordered by return number, and
' drives the header and line operations on them. CreateColumnStyles builds the columns and row
' colouring, OnInitialise builds the menu, and SelectionChanged enables each menu entry from the
' IsCorrect, IsApproved, IsSent and IsArchived flags of the selection. Approve, disapprove, unlock
' and delete run row by row through ApplyOnSelection and are saved only when that succeeds. Each
' row is checked, optionally confirmed, locked with SetLockVerbose, processed, then unlocked or
' released with SetLock on failure. _headerContext is created on first use and reused, and
' _automatic suppresses confirmations while ApproveAll runs.
Imports ActorX
Imports ViewX
Imports Gui.Grid
Imports System.Data
Imports IDEP.Types
Imports IDEP.Context
Imports IDEP.Operations
Imports IDEP.Settings
Imports Rows.Utility
Imports IDEP.Output
Imports IDEP.Views
Imports System.Windows.Forms
Imports ColumnIndex = Common.FieldMaps.ReturnFields

Namespace IDEP.Actors

    ''' <summary>
    ''' This actor is designed to manage a dataview based on the Returns table.
    ''' </summary>
    Public Class ReturnListActor : Inherits ListActor

        '-----------------------------------------------------------------------------------------------------------------
        ' Constant definitions
        '-----------------------------------------------------------------------------------------------------------------

        Private Const _TABLENAME As String = "ReturnHeaders"

        '-----------------------------------------------------------------------------------------------------------------
        ' Query constants
        '-----------------------------------------------------------------------------------------------------------------

        Public Const IdBase As String = "ReturnHeaders"

        '-----------------------------------------------------------------------------------------------------------------
        ' Data members
        '-----------------------------------------------------------------------------------------------------------------

        Private _psiContext As PsiContext = PsiContext.Current

        ''' <summary> Global invoice context for this declarant </summary>
        Private _headerContext As HeaderContext

        ''' <summary> Flag indicating that we are mass-unlocking or approving the list of invoices </summary>
        Private _automatic As Boolean

        ''' <summary> This user has extended rights for administration tasks </summary>
        Private _isSuperUser As Boolean


        ''' <summary> Create the list actor </summary>
        Public Sub New(ByVal editable As Boolean)
            ' The editable flag passed to the base decides EditAllowed, which later controls
            ' whether Add, Modify, ModifyHeader and Delete are put in the menu at all.
            MyBase.New(_TABLENAME, "Psi", editable)
            ' Prompts and the Portuguese confirmation text show the formatted return number from
            ' GetPromptValue instead of the raw field value.
            PromptValueFormatter = AddressOf GetPromptValue
            IconImage = MenuHandling.ImageIndex.EditHeader
            ' The super-user flag is read once, here; OnInitialise uses it to decide which menu
            ' items exist, and SelectionChanged and Delete use it in the deletion rule.
            _isSuperUser = OverallContext.User.IsSuperUser
        End Sub

        ''' <summary> Release all resources before being destroyed </summary>
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Both contexts are dropped before the base disposes, so a disposed actor no longer
            ' holds the header context created lazily by the operations.
            _headerContext = Nothing
            _psiContext = Nothing
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary> Prompt for this actor when asked to locate a specific line </summary>
        Private Function GetPromptValue(row As DataRow) As String
            ' A missing row yields Nothing, so the prompt simply has no value.
            If row Is Nothing Then Return Nothing
            ' Column 0 is read as the return number throughout this class.
            Return FormatReturnNumber(GetInteger(row, 0))
        End Function


        '-----------------------------------------------------------------------------------------------------------------
        ' Information provision implementation
        '-----------------------------------------------------------------------------------------------------------------

        ''' <summary> Define query and data connection </summary>
        Protected Overrides Function ConfigureDataSource() As String
            ' Besides returning the query, this assigns the data connection from the psi context,
            ' which Delete later uses to remove the return lines.
            Connection = _psiContext.Connection
            Return "SELECT * FROM ReturnHeaders ORDER BY ReturnNumber"
        End Function

        ''' <summary> Produce the requested list of invoices </summary>
        Protected Overrides Function CreateColumnStyles() As ColumnStyles
            Dim styles As New ColumnStyles(_TABLENAME)
            Dim preferences As New Settings.Preferences

            With styles
                ' Column names are pipe-delimited with a leading and trailing pipe.
                .CenterColumns = "|ReturnNumber|ReferenceReturn|ReturnType|ReturnFlow|ReturnPeriod|SendDate|ReturnCategory|"

                'Display. 
                .AddL("ReturnNumber", AddressOf FormatReturnNumber)
                .AddL("ReturnType", AddressOf OverallContext.LookupReturnType)
                .AddL("ReturnFlow", AddressOf OverallContext.LookupReturnFlow)
                ' The category column is shown only when ETS is enabled and the member state is
                ' LU.
                If OverallContext.EtsEnabled AndAlso (OverallContext.MemberState = Culture.EU.MemberState.LU) Then
                    .AddL("ReturnCategory", AddressOf OverallContext.LookupReturnCategoryShort)
                End If
                .AddL("ReturnPeriod", AddressOf FormatReturnPeriod)
                ' The currency code is shown only if the user prefers it and the member state is
                ' not LU; the same expression formats the sample width value below.
                .Add("InvoiceTotal", ColumnType.Text, Culture.Settings.CurrencyFormat(0, preferences.UseCurrencyCode AndAlso OverallContext.MemberState <> Culture.EU.MemberState.LU))
                .Add("IsCorrect", ColumnType.YesNo)
                .Add("IsApproved", ColumnType.YesNo)
                .Add("IsSent", ColumnType.YesNo)
                .AddL("SendDate", AddressOf FormatDateTime)

                ' ReferenceReturn is shown for FR or when correction returns are allowed;
                ' ReferencedReturn reads the same reference from column 5.
                If OverallContext.MemberState = Culture.EU.MemberState.FR OrElse OverallContext.AllowCorrectionReturns Then
                    .AddL("ReferenceReturn", AddressOf FormatReturnNumber)
                End If

                If OverallContext.ArchiveEnabled Then .Add("IsArchived", ColumnType.YesNo)
            End With

            If preferences.UseColoring Then
                ' Incorrect returns are always coloured red when colouring is on; sent and
                ' approved colours apply only if the preference holds a non-empty colour.
                styles.ColorCondition(ColumnIndex.IsCorrect, False, Color.Red)
                Dim c As Color
                c = preferences.ArchivedColor
                styles.ColorCondition(ColumnIndex.IsArchived, True, c)
                c = preferences.SentColor
                If (Not c.IsEmpty) Then styles.ColorCondition(ColumnIndex.IsSent, True, c)
                c = preferences.ApprovedColor
                If (Not c.IsEmpty) Then styles.ColorCondition(ColumnIndex.IsApproved, True, c)
            End If

            With styles
                ' Each MaxValue is a sample of the widest expected text for its column, formatted
                ' the same way as the real values.
                .MaxValue("ReturnNumber") = FormatReturnNumber(999999)
                .MaxValue("ReturnType") = "W"
                .MaxValue("ReturnFlow") = "W"
                .MaxValue("ReturnPeriod") = FormatReturnPeriod("200612")
                .MaxValue("SendDate") = DateTime.Now.ToString("dd/MM/yyyy HH:mm", Culture.Settings.LocalCulture)
                ' A run of nines as long as the InvoiceTotal field of the latest year gives the
                ' largest possible total. For example, a field length of 10 gives 9999999999,
                ' which is then formatted as currency. A length above 18 digits would not fit in
                ' Int64, and the conversion would throw.
                Dim totalMax As Int64 = Convert.ToInt64(New String("9"c, OverallContext.LatestYearInfo.FieldLength("InvoiceTotal")), System.Globalization.CultureInfo.InvariantCulture)
                Dim totalText As String = totalMax.ToString(Culture.Settings.CurrencyFormat(0, preferences.UseCurrencyCode AndAlso OverallContext.MemberState <> Culture.EU.MemberState.LU), Culture.Settings.LocalCulture)
                .MaxValue("InvoiceTotal") = totalText
            End With

            Return styles
        End Function

        ''' <summary> Take care  appropriate actions associated with events </summary>
        Protected Overrides Sub OnUpdate(state As UpdateState)

            Select Case state
                Case UpdateState.Initialising
                    ' Start at last position.
                    ListView.MoveLast()
                    View.Text = Localisation.ResourceManager.GetCaption(Name, "Title")


                Case UpdateState.Activating
                    ' Add is set only when editing is allowed, since only then does OnInitialise
                    ' create it. With ETS it is enabled if any of Intrastat, VIES or ETS is on for
                    ' the current psi. Without ETS it is enabled unless both the arrival and the
                    ' dispatch categories are Null.
                    If EditAllowed Then
                        If OverallContext.EtsEnabled Then
                            Menu("Add") = PsiContext.Current.IntrastatEnabled OrElse PsiContext.Current.ViesEnabled OrElse PsiContext.Current.EtsEnabled
                        Else
                            If PsiContext.Current.CategoryArrival = ReturnCategory.Null AndAlso PsiContext.Current.CategoryDispatch = ReturnCategory.Null Then
                                Menu("Add") = False
                            Else
                                Menu("Add") = True
                            End If
                        End If
                    End If
                    ' Raising the selection event makes SelectionChanged recompute every menu
                    ' state for the current row after activation.
                    ListView.Grid.RaiseSelectionChanged("ReturnList.Activating")

                Case UpdateState.Updating
                    ListView.Grid.RaiseSelectionChanged("ReturnList.Updating")

            End Select
        End Sub

        ''' <summary> Populate our menu. </summary>
        Protected Overrides Sub OnInitialise()
            ' Several items exist only for editors or super users, yet SelectionChanged addresses
            ' all of them by name on every selection change.
            Dim m As MenuHandling.MenuBuilder = Me.Menu
            If Me.EditAllowed Then
                m.Add("Add", AddressOf Add, MenuHandling.ImageIndex.Add)
                m.Add("Modify", AddressOf Edit, MenuHandling.ImageIndex.Modify)
            End If
            m.Add("Consult", AddressOf Consult, MenuHandling.ImageIndex.Consult)
            m.Separator()
            If _isSuperUser Then
                m.Add("Approve", AddressOf Approve, MenuHandling.ImageIndex.Approve, Shortcut.F8)
                m.Add("ApproveAll", AddressOf ApproveAll, MenuHandling.ImageIndex.ApproveAll, Shortcut.CtrlF8)
                m.Add("DisApprove", AddressOf Disapprove, MenuHandling.ImageIndex.Disapprove2, Shortcut.AltF8)
                m.Add("Unlock", AddressOf Unlock, MenuHandling.ImageIndex.Unlock, Shortcut.F9)
                m.Add("OfficialOutput", AddressOf OfficialOutput, MenuHandling.ImageIndex.OfficialOutput, Shortcut.AltF10)
            End If
            m.Add("DraftOutput", AddressOf DraftOutput, MenuHandling.ImageIndex.DraftOutput, Shortcut.AltF11)
            m.Add("ViewHeader", AddressOf ViewHeader, MenuHandling.ImageIndex.ViewHeader, Shortcut.F11)
            If Me.EditAllowed Then
                ' For FR the ModifyHeader item and its separator are left out.
                If (OverallContext.MemberState <> Culture.EU.MemberState.FR) Then
                    m.Add("ModifyHeader", AddressOf ModifyHeader, MenuHandling.ImageIndex.ModifyHeader)
                    m.Separator()
                End If
                m.Add("Delete", AddressOf DeleteFromList, MenuHandling.ImageIndex.Delete)
            End If
            ' Archive needs both super-user rights and archiving enabled.
            If _isSuperUser AndAlso OverallContext.ArchiveEnabled Then m.Add("Archive", AddressOf Archive, MenuHandling.ImageIndex.ArchiveAction)
            m.Separator()
            m.Add("Print", AddressOf PrintList, MenuHandling.ImageIndex.Print, Shortcut.F2)
            m.Add("Refresh", AddressOf RefreshList, MenuHandling.ImageIndex.Refresh, Shortcut.F12)
        End Sub

        ''' <summary> Refresh the list </summary>
        Public Overrides Function RefreshList(ByVal sender As Object) As Boolean
            ' The sender is ignored, and the base refresh is always called with True.
            Return MyBase.RefreshList(True)
        End Function


        '''<summary> Tailor the available menu options to the current selection </summary>
        Protected Overrides Function SelectionChanged(ByVal row As DataRow) As Boolean
            ' With no row, or with several rows selected, the single-row items are disabled. The
            ' batch items are enabled whenever any row exists, because the per-row operations
            ' check each row themselves and skip those that don't qualify.
            If (row Is Nothing) OrElse ListView.Grid.HasMultipleSelection Then
                Dim selected As Boolean = (row IsNot Nothing)
                Menu("Modify") = False
                Menu("Consult") = False
                Menu("ModifyHeader") = False
                Menu("ViewHeader") = False
                Menu("Approve") = selected
                Menu("DisApprove") = selected
                Menu("Unlock") = selected
                Menu("Delete") = selected
                Menu("Archive") = selected
                Menu("OfficialOutput") = selected 'One will be disabled in the method OfficialOutput.
                Menu("DraftOutput") = selected
                Menu("Print") = selected
            Else
                ' The IsSent flag is held as approveAllowed and is used as the "already sent"
                ' state below.
                Dim approveAllowed As Boolean = GetBoolean(row, ColumnIndex.IsSent)
                Dim isCorrect As Boolean = GetBoolean(row, ColumnIndex.IsCorrect)
                Dim isApproved As Boolean = GetBoolean(row, ColumnIndex.IsApproved)
                Dim isArchived As Boolean = GetBoolean(row, ColumnIndex.IsArchived)

                ' Example: a correct, approved, unsent, unarchived return gives Modify off,
                ' Approve off, DisApprove on, Unlock off and OfficialOutput on. Delete is off,
                ' because an approved return needs super-user rights plus either archiving or sent
                ' status with DeleteWithoutArchive.
                Menu("Modify") = Not isApproved
                Menu("Consult") = Not isArchived
                Menu("Approve") = isCorrect AndAlso Not isApproved
                Menu("DisApprove") = isApproved AndAlso Not approveAllowed
                Menu("Unlock") = approveAllowed AndAlso Not isArchived
                Menu("OfficialOutput") = isApproved AndAlso Not approveAllowed
                Menu("DraftOutput") = Not isArchived
                Menu("ModifyHeader") = Not isApproved
                Menu("ViewHeader") = True
                ' This is the same deletion rule that Delete applies, so the menu state matches
                ' what the operation will accept.
                Menu("Delete") = If(isApproved, (isArchived AndAlso _isSuperUser) OrElse (approveAllowed AndAlso _isSuperUser AndAlso OverallContext.DeleteWithoutArchive), True)
                Menu("Archive") = approveAllowed And Not isArchived
                Menu("Print") = True
            End If

            Return True
        End Function

        ''' <summary> Check that this return is not referenced. </summary>
        ''' <returns> True if operation should not continue </returns>
        Private Function ReferencedReturn(ByVal returnNumber As Integer, ByVal forDeletion As Boolean) As Boolean
            ' A value of -1 marks that no referencing return was found.
            Dim referenceNumber As Integer = -1
            Dim referenceType As ReturnType
            ' Only the loaded rows are scanned, and the first valid row whose column 5 equals the
            ' given number is reported; other referencing returns are not listed.
            For Each row As DataRow In DataSet.Tables(0).Rows
                If Not IsInvalidRow(row) AndAlso GetInteger(row, 5) = returnNumber Then
                    referenceNumber = GetInteger(row, 0)
                    referenceType = TypeConverter.ToReturnType(GetString(row, 3))
                    Exit For
                End If
            Next row
            ' A True result means the caller must stop, so an unreferenced return lets the
            ' operation continue.
            If referenceNumber = -1 Then Return False ' Nothing referencing this one.

            Dim referenceText As String = FormatReturnType(referenceType) & ": " & FormatReturnNumber(referenceNumber)
            If forDeletion Then
                ' When the DeleteReferenced message has no translation, deletion goes ahead
                ' without any warning.
                If Localisation.ResourceManager.NoTranslation(Localisation.ResourceManager.GetMessage("DeleteReferenced")) Then
                    Return False ' No further information
                Else
                    ' In BE the user may confirm and continue; in every other state a warning is
                    ' shown and the operation is blocked.
                    If OverallContext.MemberState = Culture.EU.MemberState.BE Then
                        Return Not Localisation.Message.Confirm("DeleteReferenced", referenceText)
                    Else
                        Localisation.Message.ShowWarning("DeleteReferenced", referenceText)
                        Return True
                    End If
                End If
            Else
                ' Same rule as for deletion: BE asks for confirmation, other states only warn and
                ' block.
                If OverallContext.MemberState = Culture.EU.MemberState.BE Then
                    Return Not Localisation.Message.Confirm("ModifyReferenced", referenceText)
                Else
                    Localisation.Message.ShowWarning("ModifyReferenced", referenceText)
                    Return True
                End If
            End If
        End Function

        '-----------------------------------------------------------------------------------------------------------------
        '   End of Code handling the selection
        '-----------------------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------------------------------------------------------
        ' Code performing the operations
        '-----------------------------------------------------------------------------------------------------------------

        '---Functions handling the operations---
        ' False if processing must stop
        Private Shared Function YearAvailable(ByVal row As DataRow) As Boolean
            ' Column 1 holds the period, and its year must lie within MinYear to MaxYear.
            Dim period As String = GetString(row, 1)
            Dim year As Integer = TypeConverter.YearOfPeriod(period)
            If (year < OverallContext.MinYear) OrElse (year > OverallContext.MaxYear) Then
                Localisation.Message.ShowInformation("PeriodYearNotFound", FormatReturnNumber(GetInteger(row, 0)), OverallContext.MaxYear & " vs. " & year)
                Return False
            ElseIf OverallContext.RegistrationRequired Then
                ' Check VAT-registration index
                If year > OverallContext.MaxRegistrationYear Then
                    ' Periods are compared as strings, which orders correctly for fixed-width
                    ' year-month text; for example, "201512" <= "201603" holds. Such BE returns
                    ' only get a notice and may proceed.
                    If OverallContext.MemberState = Culture.EU.MemberState.BE AndAlso period <= "201603" Then
                        Localisation.Message.ShowInformation("MustRegister")
                        Return True
                    Else
                        Localisation.Message.ShowInformation("CantApproveRegistered", FormatReturnNumber(GetInteger(row, 0)), year)
                        Return False
                    End If
                ElseIf OverallContext.CurrentPaymentStatus = OverallContext.PaymentStatus.BlockUser Then
                    ' Each ". " becomes ".#", the same '#' separator used to split the scope text
                    ' in ConfirmOperation2.
                    Localisation.Message.ShowWarning(OverallContext.InvoiceStatusMessage.Replace(". ", ".#"))
                    Return False
                Else
                    ' A reminder only warns; unlike BlockUser, processing continues.
                    If OverallContext.CurrentPaymentStatus = OverallContext.PaymentStatus.ReminderSent Then
                        Localisation.Message.ShowWarning(OverallContext.InvoiceStatusMessage.Replace(". ", ".#"))
                    End If
                    Return True
                End If
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Modified confirmation to add the currently selected invoice data (No, Period, Date) but only in Portugal.
        ''' </summary>
        Private Function ConfirmOperation2(confirmation As String, row As DataRow, operation As Action) As Boolean
            ' Disapproval, and every state except PT, use the standard confirmation. PT approval
            ' builds its own scope text and needs an explicit Yes.
            If operation = Action.Disapprove OrElse OverallContext.MemberState <> Culture.EU.MemberState.PT Then
                Return ConfirmOperation(confirmation, row)
            Else
                If row Is Nothing Then Return False 'operation canceled.
                Dim columnCaption As String = Localisation.ResourceManager.GetCaption(PromptFieldName, Name)
                Dim value As String
                If PromptValueFormatter Is Nothing Then
                    ' Without a formatter the raw prompt field is shown.
                    value = row(PromptFieldName).ToString
                Else
                    value = PromptValueFormatter.Invoke(row)
                End If
                ' This gives "<selection caption>#<column caption>: <value>", where the value is
                ' the formatted return number from GetPromptValue.
                Dim scope As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}#{1}: {2}", Localisation.ResourceManager.GetCaption("SingleSelection", Name), columnCaption, value)
                Return Localisation.Message.ConfirmYes(confirmation, scope)
            End If
        End Function

        ''' <summary>
        ''' The steps run in this order: state checks, year check, confirmation (skipped while
        ''' _automatic is set), lock, header operation, then lock release. A row that fails any
        ''' check returns False without being locked.
        ''' </summary>
        Private Function ApproveOrDisapprove(ByVal row As DataRow, ByVal operation As Action) As Boolean
            Dim confirmation As String = Nothing
            If operation = Action.Approve Then
                confirmation = "Approve"
                ' ApproveAll relies on these early returns to recognise rows that are already
                ' approved or not correct.
                If Not GetBoolean(row, ColumnIndex.IsCorrect) Then Return False 'Cannot approve because not correct.
                If GetBoolean(row, ColumnIndex.IsApproved) Then Return False 'Already approved.
            ElseIf operation = Action.Disapprove Then
                confirmation = "DisApprove"
                If Not GetBoolean(row, ColumnIndex.IsApproved) Then Return False 'Cannot Dis-approve because not Approved.
                If GetBoolean(row, ColumnIndex.IsSent) Then Return False 'Cannot Dis-approve because already sent.
            End If
            ' The year check comes before the confirmation, so the user is never asked about a
            ' return whose year can't be processed.
            If Not YearAvailable(row) Then Return False
            If Not _automatic AndAlso ConfirmOperation2(confirmation, row, operation) = False Then Return False
            If SetLockVerbose(True, row) = False Then Return False

            ' One header context is built on first use and shared by all later approvals and
            ' unlocks of this actor.
            If _headerContext Is Nothing Then _headerContext = New HeaderContext(_psiContext)
            Dim result As Boolean = Header.Perform(operation, _headerContext, row)
            If result Then
                ' On success only the in-memory lock flag is cleared; on failure SetLock releases
                ' the lock.
                row(ColumnIndex.IsLocked) = False
            Else
                SetLock(False, row) ' Always do this - SetLock knows about latency flag
            End If
            Return result
        End Function

        Private Function Approve(ByVal sender As Object) As Boolean
            If ApplyOnSelection(AddressOf ApproveRow) Then
                ' The THC check runs over the whole loaded table after the selection is approved,
                ' and before saving.
                Header.CheckThcExceeded(DataSet.Tables(0))
                Return Save()
            End If
            Return False
        End Function

        ''' <summary> Dis-approve a return. </summary>
        ''' <returns> Boolean True if all locked rows successfully processed, False otherwise.</returns>
        Private Function Disapprove(ByVal sender As Object) As Boolean
            ' Changes are saved only if ApplyOnSelection reports success.
            If ApplyOnSelection(AddressOf DisapproveRow) Then
                Return Save()
            End If
            Return False
        End Function

        ''' <summary> Approve a return. </summary>
        Private Function ApproveRow(ByVal row As System.Data.DataRow) As Boolean
            Return ApproveOrDisapprove(row, Action.Approve)
        End Function

        Private Function DisapproveRow(ByVal row As System.Data.DataRow) As Boolean
            Return ApproveOrDisapprove(row, Action.Disapprove)
        End Function

        ''' <summary>
        ''' Approves every loaded row without asking for confirmations. Example with five rows (one
        ''' invalid, two approved now, one correct but blocked by the year check, one already
        ''' approved): total 5, not selected 2, approved 2. The already-approved row falls into no
        ''' counter.
        ''' </summary>
        Public Function ApproveAll() As ApproveAllResult
            Dim counterNotSelected As Int32
            Dim counterTotal As Int32
            Dim counterApproved As Int32
            Try
                ' Setting _automatic makes ApproveOrDisapprove skip ConfirmOperation2 for every
                ' row.
                _automatic = True
                For Each _row As DataRow In DataSet.Tables(0).Rows
                    counterTotal += 1
                    If IsInvalidRow(_row) Then
                        counterNotSelected += 1
                    ElseIf ApproveOrDisapprove(_row, Action.Approve) Then
                        counterApproved += 1
                    ElseIf GetBoolean(_row, ColumnIndex.IsCorrect) AndAlso _
                        Not GetBoolean(_row, ColumnIndex.IsApproved) Then
                        'Correct but could not be approved.
                        counterNotSelected += 1 ' Not considered as selected.
                    End If
                    ' When the user interrupts the progress bar, the loop stops; rows approved so
                    ' far are still checked and saved below.
                    If Main.ProgressBar.Interrupted Then Exit For
                Next _row

                ' A non-zero count converts to True here, and the result of Save is not used.
                If counterApproved Then
                    Header.CheckThcExceeded(DataSet.Tables(0))
                    Save()
                End If
                Return New ApproveAllResult(counterNotSelected, counterTotal, counterApproved)

            Catch x As Exception
                EH.Handler.Report(x)
                ' Critical exceptions are rethrown wrapped in an AppException; others are reported
                ' and give an all-zero result.
                If EH.Handler.IsCritical(x) Then Throw New EH.AppException(x)
                Return New ApproveAllResult(0, 0, 0)
            Finally
                ' Resetting the flag in Finally restores confirmations even after an exception.
                _automatic = False
            End Try

        End Function

        ''' <summary>
        ''' With several declarants, Yes means all psis and No means the current psi. With a single
        ''' declarant, the method first checks that a correct, unapproved row exists, then asks for
        ''' OK or Cancel.
        ''' </summary>
        Private Function ApproveAll(ByVal sender As Object) As Boolean
            Dim answer As DialogResult
            If OverallContext.CcDeclarants.Count > 1 Then
                ' Ask within which scope the operations must be executed
                answer = Localisation.Message.Show( _
                    Localisation.ResourceManager.GetCaption("Approve"), _
                    Localisation.ResourceManager.GetCaption("ApproveAll"), _
                    MessageBoxIcon.Question, _
                    MessageBoxButtons.YesNoCancel, _
                    MessageBoxDefaultButton.Button3, _
                    New String() {"@AllPsis", "@CurrentPsi", "@Cancel"})
            Else
                ' Nothing to approve: inform user.
                Dim hasRows As Boolean
                For Each _row As DataRow In DataSet.Tables(0).Rows
                    If (GetBoolean(_row, ColumnIndex.IsCorrect) = True) AndAlso _
                        (GetBoolean(_row, ColumnIndex.IsApproved) = False) Then
                        hasRows = True
                        Exit For
                    End If
                Next _row
                If Not hasRows Then
                    Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("Approve"))
                    Return False
                End If

                ' Ask for confirmation
                answer = Localisation.Message.Show( _
                    Localisation.ResourceManager.GetCaption("Approve"), _
                    Localisation.ResourceManager.GetCaption("ApproveAll"), _
                    MessageBoxIcon.Question, _
                    MessageBoxButtons.OKCancel, _
                    MessageBoxDefaultButton.Button2, _
                    New String() {"@Yes", "@Cancel"})
            End If

            ' Analyse the answer
            Dim scope As Boolean
            ' An OK answer matches no case, so scope keeps its default False and only the current
            ' psi is processed.
            Select Case answer
                Case DialogResult.Cancel
                    Return False
                Case DialogResult.Yes
                    scope = True
                Case DialogResult.No
                    scope = False
            End Select

            ' Call the approve-all processor
            Main.MainWindow.ApproveAll(scope)
            Return True
        End Function

        ''' <summary> Unlock a returns file. </summary>
        Private Function Unlock(ByVal sender As Object) As Boolean
            If ApplyOnSelection(AddressOf UnlockRow) Then
                Return Save()
            End If
            Return False
        End Function

        ''' <summary> Unlock a single return. </summary>
        Private Function UnlockRow(ByVal row As System.Data.DataRow) As Boolean
            ' A return can be unlocked only if it is sent, not archived, not referenced by another
            ' return, confirmed by the user and lockable.
            If Not GetBoolean(row, ColumnIndex.IsSent) Then Return False 'Can't unlock something that is not sent.
            If GetBoolean(row, ColumnIndex.IsArchived) Then Return False 'Can't unlock something archived.
            ' Passing False selects the ModifyReferenced message.
            If ReferencedReturn(GetInteger(row, 0), False) Then Return False 'Check it is not referenced
            If Not ConfirmOperation("Unlock", row) Then Return False 'Confirm this should be unlocked
            If SetLockVerbose(True, row) = False Then Return False

            If _headerContext Is Nothing Then _headerContext = New HeaderContext(_psiContext)
            Dim result As Boolean = Header.Perform(Action.Unlock, _headerContext, row)
            ' Header.Perform has already updated the record in the database, so only the in-memory
            ' lock flag is cleared.
            If result Then
                ' In the Data-base the record has been updated by header.Perform(Action.Unlock... 
                row(ColumnIndex.IsLocked) = False
            Else
                SetLock(False, row) ' Always do this - SetLock knows about latency flag
            End If
            Return result
        End Function

        Private Function OfficialOutput(ByVal sender As Object) As Boolean
            ' Both menu outputs honour the current selection.
            Return CallOutput(Output.Kind.Official, False)
        End Function

        Private Function DraftOutput(ByVal sender As Object) As Boolean
            Return CallOutput(Output.Kind.Draft, False)
        End Function

        ''' <summary> Return true if success. </summary>
        Public Function CallOutput(ByVal outputKind As Kind, ByVal ignoreSelection As Boolean) As Boolean
            Dim result As Boolean
            ' The output covers the return numbers from the lower to the upper bound row of the
            ' selection.
            Dim selection As Selection = Me(SelectionKind.Bounds) 'This does not consider thw whole grid if MultipleSelection.
            If selection IsNot Nothing Then
                Dim rr1 As DataRow = ListView.Grid.Item(selection.LowerBound)
                Dim rr2 As DataRow = ListView.Grid.Item(selection.UpperBound)
                Dim returnNumber1 As Integer = GetInteger(rr1, 0)
                Dim returnNumber2 As Integer = GetInteger(rr2, 0)

                ' For a single return its status is checked first: official output needs it
                ' approved and not yet sent, and draft output needs it not archived. If the check
                ' fails, result stays False and nothing is produced.
                If (Not ignoreSelection) AndAlso returnNumber1 = returnNumber2 Then
                    'Check the status of the selected return.
                    Select Case outputKind
                        Case Output.Kind.Official
                            'Official output: only if approved and not yet sent
                            'If this condition changes, change also the Registered Character in the Method ViewCustomerLines of PrintTools.vb 
                            If GetBoolean(rr1, ColumnIndex.IsApproved) AndAlso (GetBoolean(rr1, ColumnIndex.IsSent) = False) Then result = IDEP.Output.Utility.CallOutput(outputKind, returnNumber1, returnNumber2, True)
                        Case Output.Kind.Draft
                            If GetBoolean(rr1, ColumnIndex.IsArchived) = False Then result = IDEP.Output.Utility.CallOutput(outputKind, returnNumber1, returnNumber2, True)
                    End Select
                Else
                    result = IDEP.Output.Utility.CallOutput(outputKind, returnNumber1, returnNumber2, Not ignoreSelection)
                End If
            ElseIf ignoreSelection Then
                result = IDEP.Output.Utility.CallOutput(outputKind)
            End If

            ' Only official output refreshes the list after success and reports failure. Draft
            ' output always returns True, even when nothing was produced.
            If outputKind = Output.Kind.Official Then
                If result Then
                    RefreshList(True)
                Else
                    Return False
                End If
            End If
            Return True
        End Function

        Private Function ViewHeader(ByVal sender As Object) As Boolean
            Dim sel As Selection = Me(SelectionKind.SingleRow)
            If sel Is Nothing Then Return False
            ' The header view and modify actions both require exactly one selected row.
            Return ShowHeaderDetails(Mode.Consult, sel)
        End Function

        Private Function ModifyHeader(ByVal sender As Object) As Boolean
            Dim sel As Selection = Me(SelectionKind.SingleRow)
            If sel Is Nothing Then Return False
            Return ShowHeaderDetails(Mode.Modify, sel)
        End Function

        Protected Overrides Function Add(ByVal sender As Object) As Boolean
            Return ShowHeaderDetails(Mode.Add, Nothing)
        End Function

        ''' <summary>
        ''' Outside Add mode the selection must be given and hold a valid row, and a Modify on a
        ''' sent return silently becomes a Consult. In Add mode returnNumber stays 0 when the id is
        ''' built.
        ''' </summary>
        Public Function ShowHeaderDetails(ByVal showMode As Mode, ByVal listSelection As Selection) As Boolean
            Dim returnNumber As Integer

            If showMode <> Mode.Add Then
                Dim row As DataRow = listSelection.Row
                If IsInvalidRow(row) Then
                    Localisation.Message.ShowInformation("NoInformation", "*")
                    Return False
                End If

                ' Modify that has become a Consult.
                Dim isSent As Boolean = GetBoolean(row, ColumnIndex.IsSent)
                If showMode = Mode.Modify AndAlso isSent Then showMode = Mode.Consult
                returnNumber = GetInteger(row, 0)
            End If

            Dim id As String = ComputeId(showMode, "ReturnHeader", returnNumber)
            ' The id combines mode, kind and return number, so asking again for the same return in
            ' the same mode reuses the open window rather than spawning another.
            If Manager.FormExists(id) Then
                Return True
            Else
                Dim a As New ReturnActor(_psiContext)
                ' The spawned actor is disposed if spawning fails; otherwise it is handed to a new
                ' details view along with this list actor.
                If SpawnActor(a, showMode, id, listSelection) = False Then
                    a.Dispose()
                    a = Nothing
                    Return False
                Else
                    Dim f As New Views.ReturnDetails(a, Me)
                    f.Show()
                    Return True
                End If
            End If
        End Function

        Public Function Archive(ByVal sender As Object) As Boolean
            ' On success the base refresh runs with False, unlike the menu refresh, which always
            ' passes True.
            If OverviewListActor.Archive(Me, True) = True Then
                MyBase.RefreshList(False)
                Return True
            Else
                Return False
            End If
        End Function

        '-----------------------------------------------------------------------------------------------------------------
        ' Delete implementation
        '-----------------------------------------------------------------------------------------------------------------
        Protected Overrides Function Delete(ByVal row As DataRow) As Boolean
            ' Example: an unapproved return can be deleted by any editor, subject to the reference
            ' check. An approved one needs a super user and either archive status, or sent status
            ' with DeleteWithoutArchive.
            Dim approveAllowed As Boolean = GetBoolean(row, ColumnIndex.IsSent)
            Dim isApproved As Boolean = GetBoolean(row, ColumnIndex.IsApproved)
            Dim isArchived As Boolean = GetBoolean(row, ColumnIndex.IsArchived)

            If Not If(isApproved, (isArchived AndAlso _isSuperUser) OrElse (approveAllowed AndAlso _isSuperUser AndAlso OverallContext.DeleteWithoutArchive), True) Then Return False 'Cannot delete
            If ReferencedReturn(GetInteger(row, 0), True) Then Return False 'Check it is not referenced
            If Not ConfirmOperation("ConfirmDelete", row) Then Return False 'Confirm this should be deleted
            If SetLockVerbose(True, row) = False Then Return False

            ' The format gives, for example, "DELETE  *  FROM ReturnLines WHERE ReturnNumber=42".
            ' The lines are removed from the database at once, while the header row is only marked
            ' deleted and is removed when DeleteFromList calls Save.
            Dim operation As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "DELETE {1} FROM ReturnLines WHERE ReturnNumber={0}", GetInteger(row, 0), " * ")
            Dim result As Boolean = Connection.ExecuteSimple(operation) 'Delete associated invoice lines.
            If result Then
                row.Delete()
            Else
                ' When deleting the lines fails, the lock is released and the header row is kept.
                SetLock(False, row) ' Always do this - SetLock knows about latency flag
            End If
            Return result
        End Function

        Protected Overrides Function DeleteFromList(ByVal sender As Object) As Boolean
            ' Save runs only if every selected row was processed successfully according to
            ' ApplyOnSelection.
            If ApplyOnSelection(AddressOf Delete) Then Return Save()
            Return False
        End Function

        Public Function ViewHeader(ByVal row As DataRow) As Boolean
            ' Builds a one-row selection so the header can be shown for a row that is not the grid
            ' selection.
            Dim sel As New Selection(row, 0)
            Return ShowHeaderDetails(Mode.Consult, sel)
        End Function

        ''' <summary> There is no linked list of invoice lines </summary>
        Public Function ShowLinesList(ByVal row As DataRow) As Boolean
            ' Null and Delete returns have no lines, so True is returned without opening anything.
            ' Any other return opens in Modify mode with forAdd set.
            Dim returnType As ReturnType = TypeConverter.ToReturnType(GetString(row, 3))
            If returnType = ReturnType.Null OrElse returnType = ReturnType.Delete Then
                Return True
            Else
                Dim sel As New Selection(row, 0)
                Return ShowLinesList(Mode.Modify, sel, True)
            End If
        End Function

        ''' <summary> Default handling of the Add and Modify options </summary>
        Protected Overrides Function ShowDetails(ByVal showMode As Mode) As Boolean
            ' The Add, Modify and Consult menu actions all open the lines list, not the header.
            If showMode = Mode.Add Then
                Return ShowLinesList(Mode.Add, Nothing, False)
            Else
                Return ShowLinesList(showMode, Me(SelectionKind.SingleRow), False)
            End If
        End Function

        Private Function ShowLinesList(ByVal showMode As Mode, ByVal listSelection As Selection, ByVal forAdd As Boolean) As Boolean
            Dim returnNumber As Integer
            Dim aggregated As Boolean

            If showMode <> Mode.Add Then
                ' Outside Add mode a selection is required; the checks below then reject invalid,
                ' archived, referenced, Null or Delete returns, and returns with an unknown
                ' category.
                If listSelection Is Nothing Then Return False

                ' End Add or Modify after the return has been approved
                Dim row As DataRow = listSelection.Row
                If IsInvalidRow(row) Then
                    Localisation.Message.ShowInformation("NoInformation", "*")
                    Return False
                End If

                Dim approved As Boolean = GetBoolean(row, ColumnIndex.IsApproved)
                returnNumber = GetInteger(row, 0)
                If GetBoolean(row, ColumnIndex.IsArchived) Then
                    Localisation.Message.ShowInformation("NoInformation", Localisation.ResourceManager.GetCaption("IsArchived", Name))
                    Return False
                End If

                ' An approved return is only consulted, while an unapproved one is blocked if
                ' another return references it (or confirmed in BE).
                If showMode = Mode.Modify Then
                    If approved Then
                        showMode = Mode.Consult
                    ElseIf ReferencedReturn(returnNumber, False) Then
                        Return False
                    End If
                End If

                Dim returnType As ReturnType = TypeConverter.ToReturnType(GetString(row, 3))
                If returnType = ReturnType.Null OrElse returnType = ReturnType.Delete Then
                    If showMode = Mode.Modify Then
                        Localisation.Message.ShowInformation("ModifyNullReturn", FormatReturnNumber(returnNumber), FormatReturnType(returnType))
                    Else
                        Localisation.Message.ShowInformation("NoInformation", FormatReturnNumber(returnNumber), FormatReturnType(returnType))
                    End If
                    Return False
                End If

                ' The return category must be present in the categories cache, or the lines can't
                ' be shown.
                Dim cc As String = GetString(row, ColumnIndex.ReturnCategory)
                If Not OverallContext.CategoriesCache.Contains(cc) Then
                    Localisation.Message.ShowInformation("NoInformation", FormatReturnNumber(returnNumber), FormatReturnCategory(cc))
                    Return False
                End If

                If showMode = Mode.Consult Then
                    ' An approved return with a positive CN8 line count lets the user choose
                    ' aggregated (Yes) or detailed (No) lines, or cancel.
                    If approved AndAlso GetInteger(row, 20) > 0 Then ' Returns table: CN8LineCount field.
                        Dim answer As DialogResult
                        answer = Localisation.Message.Show( _
                            "ViewLines", Nothing, _
                            MessageBoxIcon.Question, _
                            MessageBoxButtons.YesNoCancel, _
                            MessageBoxDefaultButton.Button1, _
                            New String() {"@AggregatedLines", "@DetailedLines", "@Cancel"})
                        If answer = DialogResult.Cancel Then
                            Return False
                        End If
                        aggregated = answer = DialogResult.Yes
                    End If
                End If
            End If

            Dim id As String
            If aggregated Then
                ' The aggregated view uses the negated return number, so return 42 gets distinct
                ' ids for its aggregated (-42) and detailed (42) windows.
                id = ComputeId(showMode, "ReturnLines", -returnNumber)
            Else
                id = ComputeId(showMode, "ReturnLines", returnNumber)
            End If
            If Manager.FormExists(id) Then
                Return True
            End If
            Dim a As LineListActor
            If aggregated Then
                ' The aggregated list is built without the editable argument, while the detailed
                ' list is editable unless it is being consulted.
                a = New LineListActor(_psiContext)
            Else
                a = New LineListActor(_psiContext, showMode <> Mode.Consult)
            End If
            If SpawnActor(a, showMode, id, listSelection) = False Then
                a.Dispose()
                a = Nothing
                Return False
            End If

            ' When opened through ShowLinesList(row), the spawned actor is switched to Add after
            ' spawning, while its id still records Modify.
            If forAdd And showMode = Mode.Modify Then a.Mode = Mode.Add

            ' The line list receives this actor's view.
            Dim v As New Views.LineList(a, View)
            v.Show()
            Return True
        End Function

        Public Overrides Function Save() As Boolean
            ' Only forwards to the base save.
            Return MyBase.Save()
        End Function

    End Class
End Namespace
