Imports System.Data

Namespace IDEP.Context
    ''' <summary>
    ''' Holds one return header. Fields are read from the header DataRow by column position and, on
    ''' Save, a subset is written back to that same row.
    ''' </summary>
    Public Class HeaderContext

        ''' <summary>
        ''' Set only through the ReturnPeriod setter, which also picks _msYearContext from it. The
        ''' ReturnPeriod getter and Year read it back, so both depend on a period having been set.
        ''' </summary>
        Private _period As String
        ''' <summary>
        ''' Flow, type and number come from columns 2, 3 and 0 in LoadDataRow. Of these, Save writes
        ''' back only the return type, to column 3.
        ''' </summary>
        Private _flow As Types.ReturnFlow
        Private _returnType As Types.ReturnType
        Private _returnNumber As Integer
        Private _returnCategory As Types.ReturnCategory
        ''' <summary>
        ''' Derived by the ReturnCategory setter from the category and the current year context. It
        ''' is Nothing when that year has no threshold for the category.
        ''' </summary>
        Private _thresholdCategory As ThresholdCategory
        Private _lineCount As Integer
        ''' <summary>
        ''' Stays True until LoadDataRow reads column 17.
        ''' </summary>
        Private _valuesInEuro As Boolean = True
        ''' <summary>
        ''' Stays False until ReturnPeriod is set. It is then True only when the period's year had
        ''' no year context of its own.
        ''' </summary>
        Private _periodMismatch As Boolean
        Private _aggregatedLineCount As Integer

        ''' <summary>
        ''' Loaded from columns 7, 8, 10 and 11 to 14, and written back to the same columns by Save.
        ''' </summary>
        Private _isCorrect As Boolean
        Private _isApproved As Boolean
        Private _isSent As Boolean
        Private _sendDate As Date
        Private _sendUser As String
        Private _sendMedium As String
        Private _approvedStatus As String

        ''' <summary>
        ''' These five are loaded from columns 9, 15, 16, 5 and 6 but are exposed read-only and
        ''' never written by Save, so they always reflect the last loaded row.
        ''' </summary>
        Private _isArchived As Boolean
        Private _isFirst As Boolean
        Private _isLast As Boolean
        Private _referenceReturn As Integer
        Private _documentId As String

        ''' <summary>
        ''' Row given to LoadDataRow. Save writes into this same DataRow object, and the DataRow
        ''' property hands it out.
        ''' </summary>
        Private _headerRow As DataRow

        ''' <summary>
        ''' Totals are kept exactly as set. Clamping to the database range happens only as Save
        ''' writes them, so the in-memory values can exceed what is stored.
        ''' </summary>
        Private _invoiceTotal As Decimal
        Private _statisticalTotal As Decimal
        Private _unitsTotal As Decimal
        Private _netMassTotal As Decimal

        ''' <summary>
        ''' Nothing until ReturnPeriod is first set, then either the period's year context or the
        ''' latest year info. ReturnCategory and UseMinMaxRanges rely on it.
        ''' </summary>
        Private _msYearContext As MsYearContext
        ''' <summary>
        ''' Set only by the PsiContext constructor. CalculateLineCount and HasIncorrectLines use its
        ''' connection to reach the ReturnLines table.
        ''' </summary>
        Private _psiContext As PsiContext

        ''' <summary>
        ''' Pipe-separated text read from and written to column 27 when the row has that column. The
        ''' Slot property splits it.
        ''' </summary>
        Private _info As String


        'CONSTRUCTORS

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The only constructor that gives CalculateLineCount and HasIncorrectLines a connection to
        ''' work with.
        ''' </summary>
        Public Sub New(ByVal psiContext As PsiContext)
            Me.New()
            _psiContext = psiContext
        End Sub

        ''' <summary>
        ''' This header has no PsiContext and no loaded row, so Save and CalculateLineCount do
        ''' nothing for it.
        ''' </summary>
        Public Sub New(ByVal period As String)
            Me.New()
            Me.ReturnPeriod = period
            ' A header built from a period alone is marked imported, which sets ApprovedStatus to
            ' "Y".
            Me.IsImported = True
        End Sub

        'INITIALISE

        Public Function LoadDataRow(ByVal row As DataRow) As Boolean
            ' With no row, the previous row and values are kept.
            If row Is Nothing Then Return False
            ' The row is kept before the Try, so a later read failure still leaves Save writing to
            ' this row.
            _headerRow = row

            ' Fields are read one at a time. If one read throws a non-critical error, the fields
            ' before it hold the new values and the rest keep their previous ones.
            Try
                ' ReturnPeriod must be set before ReturnCategory. The category setter needs the
                ' year context that ReturnPeriod sets, and it ignores the value without it.
                Me.ReturnNumber = Rows.Utility.GetInteger(row, 0)
                Me.ReturnPeriod = Rows.Utility.GetString(row, 1)
                Me.ReturnFlow = Types.TypeConverter.ToFlow(row.Item(2))
                Me.ReturnType = Types.TypeConverter.ToReturnType(row.Item(3))
                Me.ReturnCategory = Types.TypeConverter.ToReturnCategory(row.Item(4))

                _valuesInEuro = Rows.Utility.GetBoolean(row, 17)

                _isCorrect = Rows.Utility.GetBoolean(row, 7)
                _isApproved = Rows.Utility.GetBoolean(row, 8)
                _isArchived = Rows.Utility.GetBoolean(row, 9)
                _isSent = Rows.Utility.GetBoolean(row, 10)
                _sendDate = Rows.Utility.GetDateTime(row, 11)
                ' Null send user and medium become Nothing explicitly rather than going through
                ' GetString.
                If row.IsNull(12) Then _sendUser = Nothing Else _sendUser = Rows.Utility.GetString(row, 12)
                If row.IsNull(13) Then _sendMedium = Nothing Else _sendMedium = Rows.Utility.GetString(row, 13)

                ' The column order is not sequential. Units and net mass are columns 21 and 22,
                ' invoice and statistical totals are 23 and 24, and Save uses the same mapping.
                _invoiceTotal = Rows.Utility.GetDecimal(row, 23)
                _statisticalTotal = Rows.Utility.GetDecimal(row, 24)
                _unitsTotal = Rows.Utility.GetDecimal(row, 21)
                _netMassTotal = Rows.Utility.GetDecimal(row, 22)
                _lineCount = Rows.Utility.GetInteger(row, 19)
                _aggregatedLineCount = Rows.Utility.GetInteger(row, 20)
                _isFirst = Rows.Utility.GetBoolean(row, 15)
                _isLast = Rows.Utility.GetBoolean(row, 16)
                _referenceReturn = Rows.Utility.GetInteger(row, 5)
                _documentId = Rows.Utility.GetString(row, 6)
                ' Column 14 backs both ApprovedStatus and IsImported.
                _approvedStatus = Rows.Utility.GetString(row, 14)
                ' Column 27 is optional. Shorter rows leave _info as it was.
                If (row.ItemArray.Length > 27) Then _info = Rows.Utility.GetString(row, 27)
            Catch ex As Exception
                ' Every error is reported. Only critical ones leave the method, wrapped in
                ' AppException.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try

            ' True means a row was stored, even if a non-critical error stopped the reading part
            ' way.
            Return True
        End Function

        Public Sub [Save]()
            ' Save does nothing until a row has been loaded.
            If _headerRow Is Nothing Then Exit Sub

            Try
                ' A return of a non-Null type with no lines loses its imported mark. This must run
                ' before column 14 is written from _approvedStatus below.
                If ((_lineCount = 0) AndAlso (Me.ReturnType <> Types.ReturnType.Null)) Then Me.IsImported = False

                ' Only these columns are written back. Number, period, flow, category, euro flag,
                ' archive, first/last, reference and document ID are never saved here.
                _headerRow.Item(7) = _isCorrect
                _headerRow.Item(8) = _isApproved
                _headerRow.Item(14) = _approvedStatus
                _headerRow.Item(19) = _lineCount
                _headerRow.Item(20) = _aggregatedLineCount
                ' Totals are clamped before storing. For example, 123456789012345678 is stored as
                ' 99999999999999.
                _headerRow.Item(23) = AvoidDbOverflow(_invoiceTotal, "IV")
                _headerRow.Item(24) = AvoidDbOverflow(_statisticalTotal, "SV")
                _headerRow.Item(21) = AvoidDbOverflow(_unitsTotal, "SU")
                _headerRow.Item(22) = AvoidDbOverflow(_netMassTotal, "NM")

                ' Send details are written back after the totals. Their order among the column
                ' writes does not matter, because only the loaded row is changed.
                _headerRow.Item(10) = _isSent
                _headerRow.Item(11) = _sendDate
                _headerRow.Item(12) = _sendUser
                _headerRow.Item(13) = _sendMedium

                ' The type is stored as text via TypeConverter, and LoadDataRow reads it back with
                ' ToReturnType. Both conversions must agree for a round trip to keep the type.
                _headerRow.Item(3) = Types.TypeConverter.ToString(_returnType)

                ' Uses the same column-count test as LoadDataRow, so rows without column 27
                ' neither load nor save _info.
                If (_headerRow.ItemArray.Length > 27) Then _headerRow.Item(27) = _info
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub


        ''' <summary>
        ''' Clamps a value to at most 14 digits either side of zero, and logs the field code to
        ''' Trace when it does. Values in range pass through unchanged.
        ''' </summary>
        Private Shared Function AvoidDbOverflow(ByVal value As Decimal, ByVal field As String) As Decimal
            ' The limit itself is in range. 99999999999999 passes unchanged, while 100000000000000
            ' is clamped.
            If value > 99999999999999D Then
                Trace.WriteLine("Header overflow on " & field & ": " & value)
                Return 99999999999999D
            ElseIf value < -99999999999999D Then
                Trace.WriteLine("Header overflow on " & field & ": " & value)
                Return -99999999999999D
            Else
                Return value
            End If
        End Function

        Public Sub CalculateLineCount()
            ' This needs a PsiContext and a positive return number. Otherwise _lineCount is left
            ' untouched.
            If _psiContext Is Nothing OrElse _returnNumber <= 0 Then Exit Sub

            Dim oRs As ADODB.Recordset = Nothing

            Try
                oRs = New ADODB.Recordset
                ' The table is opened directly rather than through a query, which the Index and
                ' Seek calls below need.
                oRs.Open("ReturnLines", _psiContext.Connection.AdoConnection, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, ADODB.CommandTypeEnum.adCmdTableDirect)

                oRs.Index = "LineNumber"
                oRs.Seek(New Object() {_returnNumber, 99999999}, ADODB.SeekEnum.adSeekBeforeEQ)

                ' EOF means no index entry comes at or before the key.
                If oRs.EOF Then
                    _lineCount = 0
                ElseIf CInt(oRs.Fields("ReturnNumber").Value) <> _returnNumber Then
                    _lineCount = 0
                Else
                    ' The line count is taken as the highest line number.
                    _lineCount = CInt(oRs.Fields("LineNumber").Value)
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                ' A non-critical error results in a count of zero.
                _lineCount = 0
            Finally
                ' The finally block runs on success and on a non-critical error, so the recordset
                ' is closed either way.
                If (oRs IsNot Nothing) Then
                    If (oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then oRs.Close()
                    oRs = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns True if any line of this return has IsValid = 0. This needs a PsiContext, and
        ''' every error is rethrown wrapped in AppException.
        ''' </summary>
        Public Function HasIncorrectLines() As Boolean
            Dim Q As String
            Dim oRs As ADODB.Recordset = Nothing

            Try
                ' TOP 1 is enough because only existence matters. The invariant culture formats
                ' the return number the same way under any culture.
                Q = String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT TOP 1 LineNumber FROM ReturnLines WHERE ReturnNumber={0} AND IsValid=0", _returnNumber)

                oRs = _psiContext.Connection.AdoConnection.Execute(Q)
                ' Returning inside the Try still runs the Finally block, which closes the
                ' recordset.
                Return Not oRs.EOF
            Catch ex As Exception
                Throw New EH.AppException(ex)
            Finally
                If oRs IsNot Nothing Then
                    If (oRs.State = ADODB.ObjectStateEnum.adStateOpen) Then oRs.Close()
                    oRs = Nothing
                End If
            End Try
        End Function


        'PUBLIC INTERFACE

        Public ReadOnly Property DataRow() As DataRow
            Get
                ' Nothing until LoadDataRow has been given a row.
                Return _headerRow
            End Get
        End Property

        Public Property ReturnFlow() As Types.ReturnFlow
            Get
                Return _flow
            End Get
            Set(ByVal Value As Types.ReturnFlow)
                _flow = Value
            End Set
        End Property

        Public Property ReturnNumber() As Integer
            Get
                Return _returnNumber
            End Get
            Set(ByVal Value As Integer)
                _returnNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Save writes this back to column 3. A value of Null also exempts a line-less return from
        ''' losing its imported mark on Save.
        ''' </summary>
        Public Property ReturnType() As Types.ReturnType
            Get
                Return _returnType
            End Get
            Set(ByVal Value As Types.ReturnType)
                _returnType = Value
            End Set
        End Property

        Public Property ReturnPeriod() As String
            Get
                ' ReturnPeriod must have been set before it is read.
                Return _period.ToString
            End Get
            Set(ByVal Value As String)
                _period = Value
                ' OverallContext.YearContext yields Nothing when no context exists for the year
                ' derived from the period.
                _msYearContext = Context.OverallContext.YearContext(Types.TypeConverter.YearOfPeriod(_period))
                ' The period's year is unknown, so the latest year info is used and PeriodMismatch
                ' is set.
                If (_msYearContext Is Nothing) Then
                    _periodMismatch = True
                    _msYearContext = Context.OverallContext.LatestYearInfo
                Else
                    ' A later period with a known year clears an earlier mismatch. Changing the
                    ' period does not re-run the category lookup, so ThresholdCategory stays tied
                    ' to the year context in place when the category was last set.
                    _periodMismatch = False
                End If
            End Set
        End Property

        Public Property ReturnCategory() As Types.ReturnCategory
            Get
                Return _returnCategory
            End Get
            Set(ByVal Value As Types.ReturnCategory)
                ' Ignored until ReturnPeriod has set a year context.
                If (_msYearContext Is Nothing) Then Exit Property


                _returnCategory = Value

                ' The lookup uses the year context in place now, so the same category can resolve
                ' differently for different periods.
                _thresholdCategory = _msYearContext.ThresholdCategory(_returnCategory)
                ' A category with no threshold for that year is stored as Unknown, and
                ' ThresholdCategory stays Nothing.
                If (_thresholdCategory Is Nothing) Then _returnCategory = Types.ReturnCategory.Unknown
            End Set
        End Property

        ''' <summary>
        ''' Loaded from column 17 but not written by Save, so a change here is not persisted to the
        ''' row.
        ''' </summary>
        Public Property ValuesInEuro() As Boolean
            Get
                Return _valuesInEuro
            End Get
            Set(ByVal value As Boolean)
                _valuesInEuro = value
            End Set
        End Property

        Public Property IsCorrect() As Boolean
            Get
                Return _isCorrect
            End Get
            Set(ByVal Value As Boolean)
                _isCorrect = Value
            End Set
        End Property

        ''' <summary>
        ''' Any value is accepted here. Save clamps it to plus or minus 99999999999999 in the row
        ''' only.
        ''' </summary>
        Public Property InvoiceTotal() As Decimal
            Get
                Return _invoiceTotal
            End Get
            Set(ByVal Value As Decimal)
                _invoiceTotal = Value
            End Set
        End Property

        Public Property StatisticalTotal() As Decimal
            Get
                Return _statisticalTotal
            End Get
            Set(ByVal Value As Decimal)
                _statisticalTotal = Value
            End Set
        End Property

        Public Property UnitsTotal() As Decimal
            Get
                Return _unitsTotal
            End Get
            Set(ByVal Value As Decimal)
                _unitsTotal = Value
            End Set
        End Property

        Public Property NetMassTotal() As Decimal
            Get
                Return _netMassTotal
            End Get
            Set(ByVal Value As Decimal)
                _netMassTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' Also set by CalculateLineCount. A value of 0 at Save time clears the imported mark
        ''' unless ReturnType is Null.
        ''' </summary>
        Public Property LineCount() As Integer
            Get
                Return _lineCount
            End Get
            Set(ByVal Value As Integer)
                _lineCount = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored in column 8, separate from ApprovedStatus in column 14.
        ''' </summary>
        Public Property IsApproved() As Boolean
            Get
                Return _isApproved
            End Get
            Set(ByVal Value As Boolean)
                _isApproved = Value
            End Set
        End Property

        Public Property AggregatedLineCount() As Integer
            Get
                Return _aggregatedLineCount
            End Get
            Set(ByVal Value As Integer)
                _aggregatedLineCount = Value
            End Set
        End Property

        Public Property IsSent() As Boolean
            Get
                Return _isSent
            End Get
            Set(ByVal Value As Boolean)
                _isSent = Value
            End Set
        End Property

        Public Property SendDate() As Date
            Get
                Return _sendDate
            End Get
            Set(ByVal Value As Date)
                _sendDate = Value
            End Set
        End Property

        Public Property SendUser() As String
            Get
                Return _sendUser
            End Get
            Set(ByVal Value As String)
                _sendUser = Value
            End Set
        End Property

        Public Property SendMedium() As String
            Get
                Return _sendMedium
            End Get
            Set(ByVal Value As String)
                _sendMedium = Value
            End Set
        End Property

        ''' <summary>
        ''' Shares its field with IsImported, so setting IsImported overwrites whatever text is held
        ''' here.
        ''' </summary>
        Public Property ApprovedStatus() As String
            Get
                Return _approvedStatus
            End Get
            Set(ByVal value As String)
                _approvedStatus = value
            End Set
        End Property

        ''' <summary>
        ''' _info holds slots separated by "|". For example, with "a|b", Slot(1) is "b" and Slot(2)
        ''' is Nothing.
        ''' </summary>
        Private Property Slot(ByVal i As Integer) As String
            Get
                ' With no _info text, every slot reads as Nothing.
                If String.IsNullOrEmpty(_info) Then Return Nothing
                Dim components() As String = _info.Split("|"c)
                If (i < components.Length) Then
                    Return components(i)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(_info) Then
                    If (i > 0) Then
                        _info = New String("|"c, i - 1)
                    Else
                        ' With no existing text, writing slot 0 makes the value the whole of
                        ' _info.
                        _info = value
                    End If
                    Exit Property
                End If

                Dim components() As String = _info.Split("|"c)
                If (i < components.Length) Then
                    components(i) = value
                Else
                    components(0) = value
                End If

                ' The other slots are kept. For example, "a|b" with Slot(1) set to "c" becomes
                ' "a|c".
                _info = String.Join("|", components)
            End Set
        End Property

        Public Property ImportName() As String
            Get
                ' The import name is the first slot. For "file.txt|x" it is "file.txt".
                Return Slot(0)
            End Get
            Set(ByVal value As String)
                Slot(0) = value
            End Set
        End Property

        Public Property IsImported() As Boolean
            Get
                ' Imported status is stored in ApprovedStatus as "Y", in any letter case. Setting
                ' it to False clears ApprovedStatus entirely.
                Return "Y".Equals(Me._approvedStatus, StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                ' Any other status text is replaced, so True overwrites a previous ApprovedStatus
                ' value.
                If value Then
                    Me._approvedStatus = "Y"
                Else
                    Me._approvedStatus = Nothing
                End If
            End Set
        End Property
#Region " WORLD CONTEXTS "


        ''' <summary>
        ''' YearInfo and YearContext return the same object.
        ''' </summary>
        Public ReadOnly Property YearInfo() As MsYearContext
            Get
                Return _msYearContext
            End Get
        End Property

        Public ReadOnly Property YearContext() As MsYearContext
            Get
                Return _msYearContext
            End Get
        End Property

        Public ReadOnly Property ThresholdCategory() As ThresholdCategory
            Get
                Return _thresholdCategory
            End Get
        End Property

        ''' <summary>
        ''' Computed from the period on each read, not from the year context. It stays the period's
        ''' own year even when PeriodMismatch means the latest year info is in use.
        ''' </summary>
        Public ReadOnly Property Year() As Integer
            Get
                Return Types.TypeConverter.YearOfPeriod(_period)
            End Get
        End Property

        ''' <summary>
        ''' False until ReturnPeriod is set.
        ''' </summary>
        Public ReadOnly Property PeriodMismatch() As Boolean
            Get
                Return _periodMismatch
            End Get
        End Property

        Public ReadOnly Property PsiContext() As PsiContext
            Get
                Return _psiContext
            End Get
        End Property

#End Region


        Public ReadOnly Property IsArchived() As Boolean
            Get
                Return _isArchived
            End Get
        End Property

        Public ReadOnly Property IsFirstReturn() As Boolean
            Get
                Return Me._isFirst
            End Get
        End Property

        Public ReadOnly Property IsLastReturn() As Boolean
            Get
                Return Me._isLast
            End Get
        End Property

        Public ReadOnly Property ReferenceReturn() As Integer
            Get
                Return Me._referenceReturn
            End Get
        End Property

        Public ReadOnly Property DocumentId() As String
            Get
                Return Me._documentId
            End Get
        End Property

        Public ReadOnly Property UseMinMaxRanges() As Boolean
            Get
                ' This fails until ReturnPeriod has set a year context.
                Return _msYearContext.UseMinMaxRanges
            End Get
        End Property
    End Class

End Namespace

Namespace IDEP.Actors
    ''' <summary>
    ''' Carries the error, header and approval counts as a value type. The fields are set only by
    ''' the constructor, so a default instance has all three counts at zero.
    ''' </summary>
    Public Structure ApproveAllResult
        Private _errors As Integer
        Private _headers As Integer
        Private _approveCount As Integer

        Public Sub New(ByVal errorCount As Integer, ByVal headerCount As Integer, ByVal approveCount As Integer)
            _errors = errorCount
            _headers = headerCount
            _approveCount = approveCount
        End Sub

        ''' <summary>
        ''' Compares error and header counts only. ApproveCount is not part of equality.
        ''' </summary>
        Public Function Equals(ByVal target As ApproveAllResult) As Boolean
            ' This overload is used only when the argument is typed ApproveAllResult. A call
            ' through Object uses the inherited ValueType comparison, which covers all three
            ' fields.
            Return (_errors = target.ErrorCount AndAlso _headers = target.HeaderCount)
        End Function

        ''' <summary>
        ''' Informational only. Two results differing only in this count are equal under the typed
        ''' Equals.
        ''' </summary>
        Public ReadOnly Property ApproveCount() As Integer
            Get
                Return Me._approveCount
            End Get
        End Property

        Public ReadOnly Property ErrorCount() As Integer
            Get
                Return _errors
            End Get
        End Property

        Public ReadOnly Property HeaderCount() As Integer
            Get
                Return _headers
            End Get
        End Property
    End Structure
End Namespace
