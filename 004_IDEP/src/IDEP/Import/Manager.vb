' Imports rows from a delimited or fixed-position text file, an Excel sheet, or an XML file first
' converted to text, into database tables, checking each row through a field set and writing
' errors and warnings to an ImportLogger. Import fills the single DataSet given to the constructor
' and validates through FieldSet. MultiPsiImport groups records by declarant, period, flow,
' service code and goods code, writes each group through its own adapter, then recalculates the
' affected return headers. ImportDefinition, CcFieldOrder and Logger must be set before either
' import runs, and Import also needs FieldSet. LogAndQuit or Quit then commits or rejects pending
' rows and writes the log XML. The error fields hold the first problem found in the current record
' and are shared by the import loops, MapFields and GetValueOfField.
Imports System.Globalization
Imports System.Windows.Forms
Imports Jalvedor.Database

Imports Configuration
Imports IDEP.CacheObjects
Imports IDEP.Types
Imports IDEP.Context
Imports IDEP.FieldSets
Imports Validation
Imports IDEP.Operations
Imports IDEP.Import.Schemas
Imports IDEP.ErpSupport

Namespace IDEP.Import
    ''' <summary>
    ''' Holds the state of one import run. Record numbering, the period-format positions and the
    ''' cached "field missing" flags live in fields, so they carry over when the same instance runs
    ''' a second import.
    ''' </summary>
    Public Class Manager
        Implements IDisposable

#Region "State information"
        ''' <summary>
        ''' Supplies the file path, file type, delimiter, rows to skip, import type, period and flow
        ''' formats and default declarant, period and flow. Both import loops and most private
        ''' helpers read it, so it must be assigned before Import or MultiPsiImport is called.
        ''' </summary>
        Private _importDefinition As ImportDefinitionCacheObject
        ''' <summary>
        ''' Optional callback. It is invoked every ProgressIncrement records with a whole percentage
        ''' and the record number as text, and a True result asks the loop to cancel.
        ''' </summary>
        Private _progress As Progress
        '
        ' Error information
        '
        Private _errorField As String
        ''' <summary>
        ''' Together with _errorField and _errorValue, this describes the first problem found in the
        ''' current record. All three are cleared at the start of each record, and most setters only
        ''' write when the reason is still None, so later problems in the same record do not replace
        ''' the first.
        ''' </summary>
        Private _errorReason As ImportError    ' The reason the import failed
        Private _errorValue As String          ' The value with the invalid data
        ''' <summary>
        ''' Set only by the three-argument constructor and exposed through ConnectedGrid. Nothing
        ''' else in this class reads it.
        ''' </summary>
        Private _connectedGrid As Gui.Grid.ListGrid
        ''' <summary>
        ''' Ordered import field cache. Each item's Obj is an ImportFieldsCacheObject whose
        ''' FieldOrder is a 1-based column number, or a 1-based character offset for fixed-position
        ''' files. SetDestinationColumn fills in DestinationColumn at the start of every import.
        ''' </summary>
        Private _ccFieldOrder As Caching.Cache
        ''' <summary>
        ''' Adapter for _dataSet. Import uses it to flush line chunks and to lock duplicate key
        ''' rows, and LogAndQuit uses it to commit. When it is Nothing, LogAndQuit commits nothing
        ''' and still reports success.
        ''' </summary>
        Private _adapter As PritalorDataAdapter
        ''' <summary>
        ''' Target of Import. Rows are added to Tables(0), so the schema of that table, including
        ''' its primary key for key-field imports, decides what MapFields can fill and what
        ''' Rows.Find matches.
        ''' </summary>
        Private _dataSet As DataSet
        ''' <summary>
        ''' Validating field set for Import. It is cast to LineRecord, ExchangeRateRecord,
        ''' PartnerRecord, GoodsCodeRecord or KeyFieldSet according to ImportType, so its runtime
        ''' type must match the import type or the casts throw.
        ''' </summary>
        Private _fieldSet As InfluenceGroup
        ''' <summary>
        ''' Reset to False at the start of each import and set by CancelImport or by the progress
        ''' callback. The loop tests it only after the current record is fully processed.
        ''' </summary>
        Private _cancelImport As Boolean
        ''' <summary>
        ''' Owned by this manager: it is disposed by Dispose and when the Logger property replaces
        ''' it.
        ''' </summary>
        Private _logger As ImportLogger
        ''' <summary>
        ''' Fraction of the source processed, as computed in the import loops, before it is
        ''' multiplied by 100 for the progress callback.
        ''' </summary>
        Private _percentReady As Single
        ''' <summary>
        ''' Number of records between progress callbacks. For example, the callback fires at records
        ''' 50, 100, 150 and so on.
        ''' </summary>
        Private Const ProgressIncrement = 50
        ''' <summary>
        ''' True only for text files with an empty delimiter. In that case the reader delivers the
        ''' whole line in sourceValues(0), and every field is cut out of it by FieldOrder and
        ''' FieldLength.
        ''' </summary>
        Private _fixedPosition As Boolean
        ''' <summary>
        ''' 1-based count of records read, including skipped header rows. It is used as the record
        ''' number in every log entry and is never reset in this class.
        ''' </summary>
        Private _currentRecordNumber As Integer
        ''' <summary>
        ''' In Import, it starts True and turns False at the first record holding any non-null
        ''' value. In MultiPsiImport, it is True only when the source reports zero lines.
        ''' </summary>
        Private _noData As Boolean
        ''' <summary>
        ''' Outcome read by callers after LogAndQuit or Quit. It is False after Quit, after a
        ''' discarded import, or when committing the dataset failed.
        ''' </summary>
        Private _success As Boolean
        ''' <summary>
        ''' Passed to the import log view so the user may discard the import. Import sets it when
        ''' errors were logged and no chunk was flushed yet, and MultiPsiImport always clears it.
        ''' </summary>
        Private _discardable As Boolean
        ''' <summary>
        ''' Maximum length of TransactionCodeA, read once for the whole type. HandleCombinedFields
        ''' truncates to it, and the line loops only merge a second code into TransactionCodeA when
        ''' it exceeds 1.
        ''' </summary>
        Private Shared _transAlen As Integer = OverallContext.FieldLength("TransactionCodeA")
        '
        ' Position in a data value of the month and year when normalizing them
        '
#End Region 'State information

        ''' <summary>
        ''' Zero-based positions of the year and month tokens in the period format, set by
        ''' TranslateFormat. IndexOf gives -1 when a token is absent.
        ''' </summary>
        Private _yearPos As Integer
        Private _monthPos As Integer

        ''' <summary>
        ''' Set True by TranslateFormat when the format holds "YYYY". Nothing in this class sets it
        ''' back to False.
        ''' </summary>
        Private _yearIn4Digits As Boolean
        ''' <summary>
        ''' Once a lookup finds no GoodsCode entry in the field order, this flag skips that lookup
        ''' for all later records. MultiPsiImport does not reset it between runs.
        ''' </summary>
        Private Cn8CodeMissingInFieldOrder As Boolean
        ''' <summary>
        ''' Same caching as Cn8CodeMissingInFieldOrder, but for ServiceCode. MultiPsiImport resets
        ''' it at the start of every run.
        ''' </summary>
        Private ServiceCodeMissingInFieldOrder As Boolean
        ''' <summary>
        ''' Set True before MapFields in Import and cleared by GetValueOfField when any mapped value
        ''' has non-blank text. If it is still True, the row is neither validated nor stored.
        ''' </summary>
        Private _lineIsEmpty As Boolean

#Region "Constructors"
        ''' <summary>
        ''' Creates a manager without a grid. The adapter may be Nothing, and LogAndQuit then skips
        ''' the database update.
        ''' </summary>
        Public Sub New(ByVal adapter As PritalorDataAdapter, ByVal dataSet As DataSet)
            _adapter = adapter
            _dataSet = dataSet
        End Sub

        ''' <summary>
        ''' Same as the two-argument constructor, but also keeps the list grid that ListActorImport
        ''' passes in.
        ''' </summary>
        Public Sub New(ByVal adapter As PritalorDataAdapter, ByVal dataSet As DataSet, ByVal grid As Gui.Grid.ListGrid)
            _adapter = adapter
            _dataSet = dataSet
            _connectedGrid = grid
        End Sub
#End Region 'Constructors

#Region "IDisposable"
        ''' <summary>
        ''' Deterministically disposes the import manager object. This includes 
        ''' disposing the importlogger object.
        ''' </summary>
        ''' <param name="disposing">
        ''' Set to True for a deterministic dispose, 
        ''' to False when finalizing, which indicates that managed object 
        ''' references should not be released.
        ''' </param>
        ''' <remarks>
        ''' This method can be called more than once so it is able to detect whether it has been disposed already. If its not
        ''' disposed, then it disposes the managed resources and then sets a flag so it doesn't happen again.
        ''' </remarks>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            '
            ' Immediate dispose of the import manager. Releases all non-managed
            ' and all managed class variables.
            '
            ' This method can be called more than once so it is able to detect whether it has been disposed already. If its not
            ' disposed, then it disposes the managed resources and then sets a flag
            ' so it doesn't happen again
            '
            If disposing Then

                ' dispose importlogger reference
                If Not _logger Is Nothing Then
                    ' Clearing the reference after disposing lets Dispose run again without
                    ' disposing the logger twice.
                    _logger.Dispose()
                    _logger = Nothing
                End If
            End If
        End Sub
        ''' <summary>
        ''' Dispose() calls Dispose(True) to dispose of the importmanager and all it's resources
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Place cleanup code in Dispose(ByVal disposing As Boolean) above. 
            Dispose(True)
            ' The object is already cleaned up here, so the runtime is told not to finalize it.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

        ''' <summary>
        ''' Optional progress callback. It must be set before the import starts to receive updates.
        ''' </summary>
        Public Property Progress() As Progress
            Get
                Return _progress
            End Get
            Set(ByVal value As Progress)
                _progress = value
            End Set
        End Property

        ''' <summary>
        ''' Setting a new logger disposes the previous one first, so a caller must not keep using an
        ''' old logger after replacing it.
        ''' </summary>
        Public Property Logger() As ImportLogger
            Get
                Return _logger
            End Get
            Set(ByVal value As ImportLogger)
                If Not _logger Is Nothing Then
                    _logger.Dispose()
                    _logger = Nothing
                End If
                _logger = value
            End Set
        End Property

        ''' <summary>
        ''' Grid handed in by the three-argument constructor, or Nothing.
        ''' </summary>
        Public ReadOnly Property ConnectedGrid() As Gui.Grid.ListGrid
            Get
                Return _connectedGrid
            End Get
        End Property

        ''' <summary>
        ''' Field set used by Import for loading, validating and saving each row. MultiPsiImport
        ''' ignores it and builds its own LineRecord per return header.
        ''' </summary>
        Public Property FieldSet() As InfluenceGroup
            Get
                Return _fieldSet
            End Get
            Set(ByVal value As InfluenceGroup)
                _fieldSet = value
            End Set
        End Property

        ''' <summary>
        ''' Definition that drives both import methods. It must be set before they run.
        ''' </summary>
        Public Property ImportDefinition() As ImportDefinitionCacheObject
            Get
                Return _importDefinition
            End Get
            Set(ByVal value As ImportDefinitionCacheObject)
                _importDefinition = value
            End Set
        End Property

        ''' <summary>
        ''' Field order cache used to map source columns. SetDestinationColumn rewrites each item's
        ''' DestinationColumn whenever an import starts.
        ''' </summary>
        Public Property CcFieldOrder() As Caching.Cache
            Get
                Return _ccFieldOrder
            End Get
            Set(ByVal value As Caching.Cache)
                _ccFieldOrder = value
            End Set
        End Property

        ''' <summary>
        ''' Only meaningful after LogAndQuit or Quit has run.
        ''' </summary>
        Public ReadOnly Property Success() As Boolean
            Get
                Return _success
            End Get
        End Property

        ''' <summary>
        ''' Reports whether the last import found no usable data. Import and MultiPsiImport define
        ''' this differently; see _noData.
        ''' </summary>
        Public ReadOnly Property NoData() As Boolean
            Get
                Return _noData
            End Get
        End Property

        ''' <summary>
        ''' Asynchronous-style request. The running loop finishes the current record, logs
        ''' ImportInterrupted and stops, and rows already added remain pending or already flushed.
        ''' </summary>
        Public Sub CancelImport()
            '
            ' Set cancel flag
            '
            _cancelImport = True
        End Sub

#Region "Import data"
        ''' <summary>
        ''' Imports the whole source into _dataSet through _fieldSet, one record at a time: map
        ''' source values into a new row, load and evaluate the field set, log the first error or
        ''' any warnings, save the field set back to the row, then add it to Tables(0) according to
        ''' ImportType. Line and ETS rows are flushed to the database whenever the table exceeds
        ''' ChunkSize. After the loop, the logger header gets the final line or record count.
        ''' </summary>
        Public Sub Import()
#Region "declare variables"
            Dim numberOfLines As Integer

            Dim chunkRollOver As Boolean
            Dim noOfFieldsRead As Integer
            Dim rowsToSkip As Integer
#End Region 'declare variables

            ' Only a record with a non-null value turns this False. Skipped header rows and early
            ' exits leave it True.
            _noData = True

            ' set cancel flag
            _cancelImport = False
            ' Every destination row is created from this table, so its columns and primary key
            ' must match the field order mapping.
            Dim dt As DataTable = _dataSet.Tables(0)
            Dim connection As ImportConnection = Nothing
            Dim sourceReader As IDataReader = Nothing
            Dim sourceText As TextReader = Nothing

            Try
                '
                ' Get import definition object
                '
                With _importDefinition
                    '
                    ' Is this a fixed position file
                    '
                    _fixedPosition = .FileType = FileSystem.FileType.Text And .Delimiter = String.Empty

                    ' set destinationcolumn in fieldorder cache
                    SetDestinationColumn(_ccFieldOrder, _importDefinition)

                    ' An XML file is first converted to text, as in MultiPsiImport.
                    If Not PreProcessor.HandleXmlImport(_importDefinition) Then
                        ' The failure is logged against PathName with record number 0. The user
                        ' then sees a warning and the import stops before any connection is
                        ' opened.
                        _logger.AnyError("PathName", .PathName, 0)
                        Localisation.Message.ShowWarning("ImpFileOpenError", .PathName & " (XML file)")
                        Exit Sub
                    End If

                    '
                    ' Establish connection to the data source
                    '
                    Dim hasHeader As Boolean = (.RowsToSkip > 0)

                    ' The header flag tells the connection that the first row holds names whenever
                    ' at least one row is to be skipped.
                    connection = New ImportConnection(.PathName, .FileType, hasHeader)

                    '
                    ' If the chosen format is excel and there is a header row involved, 
                    ' the amount of rows to be skipped has to decrease by one, 
                    ' as the OLEDB reader takes the header row always away from the data.
                    '
                    rowsToSkip = .RowsToSkip
                    ' For example, RowsToSkip 1 on an Excel file becomes 0, because the OLE DB
                    ' reader has already consumed that header row.
                    If .FileType = FileSystem.FileType.Excel AndAlso rowsToSkip > 0 Then
                        rowsToSkip -= 1
                    End If

                    '
                    ' abort if connection fails
                    '
                    If Not connection.Open Then Exit Sub

                    '
                    ' Retrieve reader for import data.
                    '
                    sourceReader = connection.GetImportDataTable(.TableName, numberOfLines)
                    '
                    ' abort if there's no data
                    ' 
                    If sourceReader Is Nothing Then Exit Sub
                    ' An empty source ends the import silently, with no log entry, and _noData
                    ' stays True.
                    If numberOfLines = 0 Then Exit Sub

                    If .FileType = FileSystem.FileType.Text Then
                        ' The project's TextReader exposes Delimiter and CharactersReadIn. The
                        ' delimiter must be set before the first Read, and CharactersReadIn drives
                        ' the text progress figure.
                        sourceText = CType(sourceReader, TextReader)
                        sourceText.Delimiter = .Delimiter
                    End If
                End With 'with _importDefinition

                '
                ' Store the count of columns in the import source
                '
                If sourceReader.FieldCount = 0 Then
                    ' With no known column count, room is made for 100 values. Otherwise the count
                    ' is FieldCount + 1, and the array below gets one more slot still, because VB
                    ' array bounds are inclusive: FieldCount 5 gives 6, and the array has 7 slots.
                    noOfFieldsRead = 100
                Else
                    noOfFieldsRead = sourceReader.FieldCount + 1
                End If

                '
                ' Instantiate array of objects with enough room for the import source
                ' fields
                '
                Dim sourceValues(noOfFieldsRead) As Object

                '
                ' If the fieldset is a line record and it is a replace of the whole import a return number will be set
                ' if the fieldset is any other key field, or a line record for updates only with a key field, 
                ' the return number will be left empty.
                '
                Select Case _importDefinition.ImportType
                    ' Line and ETS imports attach the log to the current return header and mark
                    ' that header as imported under this definition's name. Key-field types below
                    ' log against a header with return number 0.
                    Case ImportType.Line, ImportType.Ets
                        Dim line As LineRecord = CType(_fieldSet, LineRecord)

                        _logger.SwitchHeader(line.ReturnNumber, PsiContext.CurrentId, line.HeaderContext.ReturnFlow.ToString, line.HeaderContext.ReturnPeriod, line.HeaderContext.LineCount)

                        line.HeaderContext.IsImported = True
                        line.HeaderContext.ImportName = _importDefinition.ImportName
                    ' Each key-field type copies ReplaceCorrectDuplicates from the definition.
                    ' Import types not listed here get no SwitchHeader call at all.
                    Case ImportType.ExchangeRate
                        Dim keyRecord As ExchangeRateRecord = CType(_fieldSet, ExchangeRateRecord)
                        keyRecord.ReplaceCorrectDuplicates = _importDefinition.ReplaceCorrectDuplicates

                        _logger.SwitchHeader(0, PsiContext.CurrentId, "", "", 0)
                    Case ImportType.TradePartner
                        Dim keyRecord As PartnerRecord = CType(_fieldSet, PartnerRecord)
                        keyRecord.ReplaceCorrectDuplicates = _importDefinition.ReplaceCorrectDuplicates

                        _logger.SwitchHeader(0, PsiContext.CurrentId, "", "", 0)
                    Case ImportType.PsiGoodsCode
                        Dim keyRecord As GoodsCodeRecord = CType(_fieldSet, GoodsCodeRecord)
                        keyRecord.ReplaceCorrectDuplicates = _importDefinition.ReplaceCorrectDuplicates

                        _logger.SwitchHeader(0, PsiContext.CurrentId, "", "", 0)

                End Select

                '
                ' Enable ImportInProgress flags.
                '
                _fieldSet.ImportInProgress = True

#Region "Import loop"
                '
                ' Loop throug the import source until the import is canceled or the
                ' last row in the import source is processed
                '
                Do While sourceReader.Read()

                    ' Incremented before the skip test, so skipped header rows still count. Log
                    ' record numbers therefore match physical rows in the source.
                    _currentRecordNumber += 1

                    '
                    ' Update progress
                    '
                    With _importDefinition
                        If .FileType = FileSystem.FileType.Text Then
                            ' For text, progress is CharactersReadIn / (numberOfLines + 1). For
                            ' other sources, it is record / (numberOfLines + 1): record 50 of 199
                            ' lines gives 50 / 200 = 0.25, reported as 25.
                            _percentReady = CSng(sourceText.CharactersReadIn / (numberOfLines + 1))
                        Else
                            _percentReady = _currentRecordNumber / (numberOfLines + 1)
                        End If
                    End With

                    If Not _progress Is Nothing Then
                        ' AndAlso makes the callback run only on every ProgressIncrement-th
                        ' record. A True result sets the cancel flag, which is checked at the
                        ' bottom of this iteration.
                        If _currentRecordNumber Mod ProgressIncrement = 0 AndAlso _
                            _progress.Invoke(CInt(_percentReady * 100), _currentRecordNumber.ToString(CultureInfo.InvariantCulture)) Then
                            _cancelImport = True
                        End If
                    End If

                    '
                    ' Clear error information for this record
                    '
                    _errorField = Nothing
                    ' The first-error rule applies per record, so all three error fields must be
                    ' cleared before mapping starts.
                    _errorReason = ImportError.None
                    _errorValue = Nothing

#Region "Process source data record"

#Region "map import source to dataRow and load data in fieldset"
                    '
                    ' Ignore rows to be skipped as defined in the import definition
                    '
                    If _currentRecordNumber <= rowsToSkip Then Continue Do

                    ' The new row belongs to dt's schema but is not in the table until one of the
                    ' Rows.Add calls below.
                    Dim row As DataRow = dt.NewRow

                    Try
                        ' GetValues returns how many slots it filled. If it throws
                        ' ArgumentException, the count from before stays in place.
                        noOfFieldsRead = sourceReader.GetValues(sourceValues)
                    Catch ex As ArgumentException

                    End Try

                    Dim foundvalue As Boolean = False

                    For nofield As Integer = 0 To noOfFieldsRead - 1
                        ' A record counts as data if any of its first noOfFieldsRead values is
                        ' neither Nothing nor DBNull. Fully empty records are skipped without a
                        ' log entry.
                        If Not sourceValues(nofield) Is Nothing AndAlso Not sourceValues(nofield).Equals(DBNull.Value) Then
                            ' Exit For stops at the first value found, because a single non-null
                            ' value is enough to treat the record as data.
                            foundvalue = True
                            _noData = False
                            Exit For
                        End If
                    Next

                    ' Records with no values skip mapping, validation and storage, but still reach
                    ' the cancel check at the bottom of the loop.
                    If foundvalue Then

                        ' GetValueOfField clears this for any non-blank mapped value. A record
                        ' whose data sits only in unmapped columns therefore stays empty and is
                        ' dropped after mapping.
                        _lineIsEmpty = True
                        '
                        ' Copy values to destination row
                        '
                        MapFields(row, sourceValues, _ccFieldOrder)

                        ' Mapping errors recorded by MapFields are still logged below, but only
                        ' for rows that held some mapped data.
                        If Not _lineIsEmpty Then
                            '
                            ' Load values from destination row into corresponding field set fields
                            '
                            _fieldSet.LoadDataRow(row)

                            '
                            ' Handle additions and replacements of lines and header data that
                            ' have to be combined with the line data, This data will be joined
                            ' with each line
                            '
                            If _importDefinition.ImportType = ImportType.Line OrElse _
                                _importDefinition.ImportType = ImportType.Ets Then

                                ' LineNumber counts only stored data rows. It starts from whatever
                                ' value the caller put in the field set.
                                With CType(_fieldSet, LineRecord)
                                    '
                                    ' Augment line number to number header records according to the lines in the file
                                    '
                                    .LineNumber += 1

                                    If Not .TransactionCodeA Is Nothing AndAlso _transAlen > 1 Then
                                        ' The value at row column 10 is appended to
                                        ' TransactionCodeA, then trimmed and cut to _transAlen.
                                        ' With _transAlen 2, "1" and "2" give "12", and "12" and
                                        ' "2" give "122", cut to "12".
                                        .TransactionCodeA.Value = Strings.Utility.Left((.TransactionCodeA.Value & row(10).ToString).Trim, _transAlen)
                                    End If
                                End With 'With CType(_fieldSet, LineRecord)
                            End If

                            '
                            ' Validate field values and set any market codes to the appropriate
                            ' code based on the fieldset configuration
                            '
                            If Not _fieldSet.EvaluateAll(True) Then
                                ' A mapping error recorded by GetValueOfField takes priority over
                                ' the validator's field in error.
                                If _errorReason = ImportError.None Then
                                    _errorField = _fieldSet.FieldInError
                                    _errorValue = _fieldSet.Field(_fieldSet.FieldInError).AnyValue.ToString
                                    _errorReason = ImportError.RejectedByValidator
                                End If
                            Else
                                If _importDefinition.ImportType = ImportType.Line AndAlso _errorField Is Nothing Then
                                    ' Range checks run only for Line imports, not ETS, and only
                                    ' when neither mapping nor validation found an error. They may
                                    ' set the error fields through the ByRef arguments.
                                    CheckForRangeErrors(CType(_fieldSet, LineRecord), _errorField, _errorValue, _errorReason)
                                End If
                            End If

                            '
                            ' Write any errors to the logger
                            '
                            If Not _errorField Is Nothing Then
                                ' The family reference and line number are only available for Line
                                ' and ETS imports. Other types log line number 0 and no reference.
                                Dim _
                                     famRef As String = Nothing
                                Dim linenumber As Integer
                                If _importDefinition.ImportType = ImportType.Line OrElse _
                                   _importDefinition.ImportType = ImportType.Ets Then
                                    linenumber = DirectCast(FieldSet, LineRecord).LineNumber
                                    famRef = DirectCast(FieldSet, LineRecord).Ref
                                End If
                                ' Errors do not stop the row from being saved and added below. The
                                ' error is only logged, and any validity marking is left to the
                                ' field set.
                                _logger.LineError(_errorField, _errorValue, _currentRecordNumber, linenumber, famRef)
                            ElseIf _importDefinition.ImportType = ImportType.Line Then
                                With CType(FieldSet, LineRecord)
                                    ' Warnings are produced only for Line imports without an
                                    ' error. A transposition status takes precedence over the
                                    ' AdditionalInfo checks.
                                    If Not .TranspositionStatus Is Nothing Then
                                        ' if transposition is identified sent warning to line importlog
                                        ' produce specific warnings if combined returns
                                        ' English message definitions are updated to reuse these
                                        Dim _
                                            LogFieldValue,
                                            LogMessageParameterValue As String
                                        ' The caption looked up by the status name is used as a
                                        ' format string, and each branch fills its placeholders
                                        ' differently.
                                        LogMessageParameterValue = Localisation.ResourceManager.GetCaption(.TranspositionStatus)

                                        Select Case .TranspositionStatus
                                            ' The message gets the current CN8 code and the
                                            ' qualifier looked up for the replaced code, and the
                                            ' field value logged is empty.
                                            Case "ChangedQualifier"
                                                LogFieldValue = String.Empty
                                                LogMessageParameterValue = String.Format(CultureInfo.InvariantCulture, LogMessageParameterValue, .CN8Code.Value, OverallContext.LookupQualifier(.TranspositionReplacedCode))
                                            ' The message gets the replaced code, the header year
                                            ' and the new CN8 code, in that order.
                                            Case "OldCn8CodeReplaced"
                                                LogFieldValue = .TranspositionReplacedCode
                                                LogMessageParameterValue = String.Format(CultureInfo.InvariantCulture, LogMessageParameterValue, LogFieldValue, .HeaderContext.Year, .CN8Code.Value)
                                            Case Else
                                                ' Other statuses log the replaced code when there is
                                                ' one, and the current CN8 code otherwise, together
                                                ' with the header year.
                                                If Not .TranspositionReplacedCode Is Nothing Then
                                                    LogFieldValue = .TranspositionReplacedCode
                                                    LogMessageParameterValue = String.Format(CultureInfo.InvariantCulture, LogMessageParameterValue, LogFieldValue, .HeaderContext.Year)
                                                Else
                                                    LogFieldValue = .CN8Code.Value
                                                    LogMessageParameterValue = String.Format(CultureInfo.InvariantCulture, LogMessageParameterValue, LogFieldValue, .HeaderContext.Year)
                                                End If
                                        End Select
                                        _logger.LineWarning(LogMessageParameterValue, LogFieldValue, _currentRecordNumber, .LineNumber, .Ref)
                                    Else
                                        ' Either 9945 check type produces a formatted warning
                                        ' through ExBe1_Produce9945Warning. ResetError then clears
                                        ' the check so it does not carry into the next row.
                                        If .AdditionalInfo.ErrorType = DetailsRecord.CheckType.Warning9945CN8 OrElse .AdditionalInfo.ErrorType = DetailsRecord.CheckType.Warning9945NoTA Then
                                            ExBe1_Produce9945Warning(CType(FieldSet, LineRecord))
                                            .ResetError()
                                        Else
                                            ' The first AdditionalInfo value is logged as the
                                            ' warning's field value, and the check is reset
                                            ' afterwards just like the 9945 case.
                                            If .AdditionalInfo.ErrorType = DetailsRecord.CheckType.NotOftenUsedCountry Then
                                                _logger.LineWarning("NotOftenUsedCountry", CStr(.AdditionalInfo.Values(0)), _currentRecordNumber, .LineNumber, .Ref)
                                                .ResetError()
                                            End If
                                        End If
                                    End If
                                End With
                            End If

                            '
                            ' Save data in fieldset into dataRow so it can be inserted into the database
                            '
                            _fieldSet.SaveDataRow(row)

                            '
                            ' Disable lock mark
                            ' 
                            row("IsLocked") = 0

#Region "Insert data row into database"
                            ' The destination depends on the import type. Line rows may be flushed
                            ' in chunks, and key-field rows are matched against existing rows by
                            ' key.
                            Select Case _importDefinition.ImportType
                                ' Nothing is done for Draft rows here, and no Rows.Add call
                                ' follows in this branch.
                                Case ImportType.Draft
                                    '
                                    ' ready to insert
                                    '
                                Case ImportType.Line, ImportType.Ets
                                    '
                                    ' lines have to be combined with header info into a legal lineset
                                    ' The header information has to be added after each chunk
                                    '

                                    row(Common.FieldNumbers.ImportLineStatus) = 0

                                    '
                                    ' Add this datarow to the datatable of the dataset
                                    '
                                    dt.Rows.Add(row)

                                    ' With ChunkSize 500, the flush happens when the 501st row is
                                    ' added. Clear removes the written rows from the dataset, so a
                                    ' later RejectChanges in LogAndQuit cannot undo them. That is
                                    ' why chunkRollOver blocks discarding.
                                    If dt.Rows.Count > _
                                        ApplicationSettings.ChunkSize Then

                                        _adapter.Update(_dataSet)
                                        _dataSet.Clear()
                                        '
                                        ' force recalculations in all headers after each chunk is installed as a new row in the dataset
                                        '
                                        chunkRollOver = True
                                    End If

                                ' Key-field imports never flush in chunks. All rows stay pending
                                ' in dt until LogAndQuit commits them.
                                Case ImportType.TradePartner, ImportType.PsiGoodsCode, ImportType.ExchangeRate

                                    Dim keyRecord As KeyFieldSet = CType(_fieldSet, KeyFieldSet)

                                    '
                                    ' Overwrite duplicates if that was configured
                                    '
                                    If keyRecord.KeyField.Value = String.Empty Then
                                        ' A row with an empty key is logged with the key field's
                                        ' name and then dropped.
                                        _logger.AnyError(CType(FieldSet, KeyFieldSet).KeyField.Name, String.Empty, _currentRecordNumber, String.Empty)
                                    Else
                                        ' Find searches dt's primary key with the values (IsValid,
                                        ' key). dt must have exactly that two-part key, in that
                                        ' order, for the lookup to work.
                                        Dim dtRow As DataRow = dt.Rows.Find(New Object() {_fieldSet.IsValid, keyRecord.KeyField.Value})

                                        If Not dtRow Is Nothing Then
                                            If _importDefinition.ReplaceCorrectDuplicates Then
                                                ' The existing row is replaced only after the
                                                ' adapter grants a lock. If the lock fails, an
                                                ' AlreadyInUse error is logged and the new row is
                                                ' dropped.
                                                If _adapter.LockRecord(True, dtRow) Then

                                                    ' Delete marks the existing row for deletion on the
                                                    ' next Update, and the new row is added alongside
                                                    ' it.
                                                    dtRow.Delete()
                                                    dt.Rows.Add(row)

                                                Else
                                                    _logger.AnyError(keyRecord.KeyField.Name, Localisation.Message.GetMessage("AlreadyInUse"), _currentRecordNumber)
                                                End If
                                            End If
                                        Else
                                            ' No row with this key exists yet, so the new row is
                                            ' added.
                                            dt.Rows.Add(row)
                                        End If
                                    End If

                                ' Import types without their own branch, such as MultiPsi when run
                                ' through Import, add the row directly.
                                Case Else
                                    dt.Rows.Add(row)
                            End Select

#End Region 'insert data row into database
                        End If
                    End If
#End Region 'Map import source to dataRow and load data in fieldset

#End Region 'process source data record

                    '
                    ' Operator aborted import process
                    '
                    If _cancelImport Then
                        ' The interruption is logged against the record being processed when the
                        ' cancel request was seen.
                        _logger.AnyError("", "~ImportInterrupted", _currentRecordNumber, String.Empty)
                        Exit Do
                    End If
                Loop

#End Region 'import loop

            Catch ex As OleDb.OleDbException
                ' One specific OLE DB error code is logged as a file-open error against the bare
                ' file name. Any other OLE DB error goes to EH.Handler.Report and is rethrown only
                ' when EH.Handler.IsCritical says so.
                If ex.ErrorCode = -2147217887 Then
                    _logger.AnyError(IO.Path.GetFileName(_importDefinition.PathName), Localisation.ResourceManager.GetMessage("ImpFileOpenError"), _currentRecordNumber)
                Else
                    EH.Handler.Report(ex, _importDefinition.PathName, _currentRecordNumber)
                    If EH.Handler.IsCritical(ex) Then Throw
                End If
            Catch ex As Exception
                ' Non-critical exceptions are reported and swallowed, so execution continues to
                ' the header update below.
                EH.Handler.Report(ex, _importDefinition.PathName, _currentRecordNumber)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                ' Runs on every path, including the Exit Sub statements above. The field set
                ' leaves import mode, and the reader and connection are closed and disposed.
                If Not _fieldSet Is Nothing Then
                    _fieldSet.ImportInProgress = False
                End If

                sourceText = Nothing

                If Not sourceReader Is Nothing Then
                    sourceReader.Close()
                    sourceReader.Dispose()
                End If

                If Not connection Is Nothing Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try

            Try
                ' Reached only when the Try block ran to its end or its exception was caught. An
                ' Exit Sub above leaves the method straight after Finally, skipping this update
                ' and the _discardable assignment.
                If _importDefinition.ImportType = ImportType.Line OrElse _
                    _importDefinition.ImportType = ImportType.Ets Then

                    _logger.UpdateHeader(PsiContext.CurrentId, 0, CType(_fieldSet, LineRecord).LineNumber)
                Else
                    ' Non-line imports report records read minus skipped rows. For example, 120
                    ' records with 2 header rows report 118.
                    _logger.UpdateHeader(PsiContext.CurrentId, 0, _currentRecordNumber - rowsToSkip)
                End If
            Catch ex As Exception
                ' A failure to update the log header is reported separately from the import. It is
                ' rethrown only when critical.
                EH.Handler.Report(ex, "UpdateHeader")
                If EH.Handler.IsCritical(ex) Then Throw
            End Try

            '
            ' The import can be discarded if errors were reported and no chunk has been stored yet
            '
            _discardable = _logger.ErrorsReported And Not chunkRollOver
        End Sub

        ''' <summary>
        ''' Looks up a caption by the check type's enum name and formats it with the first
        ''' AdditionalInfo value. The literal "Null" is used when there are no values. The same text
        ''' is logged as the warning's field value.
        ''' </summary>
        Private Sub ExBe1_Produce9945Warning(ByVal line As LineRecord)
            Dim LogMessageParameterValue As String
            LogMessageParameterValue = Localisation.ResourceManager.GetCaption(line.AdditionalInfo.ErrorType.ToString)

            Dim LogFieldValue As String
            If Not line.AdditionalInfo.Values Is Nothing Then
                If line.AdditionalInfo.Values.Length > 0 Then
                    LogFieldValue = line.AdditionalInfo.Values(0).ToString
                Else
                    LogFieldValue = "Null"
                End If
            Else
                LogFieldValue = "Null"
            End If

            LogMessageParameterValue = String.Format(CultureInfo.InvariantCulture, LogMessageParameterValue, LogFieldValue)

            _logger.LineWarning(LogMessageParameterValue, LogFieldValue, _currentRecordNumber, line.LineNumber, line.Ref)
        End Sub

        ''' <summary>
        ''' Imports a file whose records may belong to several declarants, periods and flows. Each
        ''' record is first checked and keyed by GetPsiPeriodFlow, plus service-code and goods-code
        ''' presence when ETS is enabled. A change of that key flushes the current group, opens or
        ''' reuses a PsiContext, and creates a header, LineRecord, adapter and dataset for the new
        ''' group. Rows are flushed when a group ends, at ChunkSize, and after the loop, and
        ''' UpdateImportedHeaderTotals then recalculates every header named in the log summary.
        ''' </summary>
        Public Sub MultiPsiImport()
#Region "declare variables"

            ' number of lines in the imported file
            Dim numberOfLines As Integer

            ' Set by GetPsiPeriodFlow for the current record, and only when it returns True.
            Dim flow As ReturnFlow

            ' Number of fields read from each record
            Dim noOfFieldsRead As Integer
#End Region 'declare variables

            ' Unlike Import, this method reports no data only when the source reports zero lines,
            ' not when every record is empty.
            _noData = False

            ' set cancel flag
            _cancelImport = False

            ' The context, header, line record, adapter, dataset and table all belong to the
            ' current group. Each is replaced when the group key changes and disposed in Finally.
            Dim context As PsiContext = Nothing
            Dim returnHeader As HeaderContext = Nothing
            Dim line As LineRecord = Nothing
            Dim dataAdapter As PritalorDataAdapter = Nothing
            Dim lineDataSet As DataSet = Nothing
            Dim lineTable As DataTable = Nothing
            Dim connection As ImportConnection = Nothing
            Dim sourceReader As IDataReader = Nothing
#Region "private variables"
            ' psi and period hold the current record's values, while the dataset* variables below
            ' hold the key of the group now being filled. Comparing the two detects a group
            ' change.
            Dim psi As String = Nothing
            Dim period As String = Nothing

            ' header values of the dataset currently being filled
            Dim datasetPeriod As String = Nothing
            Dim datasetPsi As String = Nothing
            ' Starting from Nothing and Unknown guarantees that the first accepted record differs
            ' from this key and opens the first group.
            Dim datasetFlow As ReturnFlow = ReturnFlow.Unknown
            Dim datasetHasServiceCode As Boolean = False
            Dim datasetHasTriangularValue As Boolean = False

            ' Same Excel adjustment as Import: one header row fewer is skipped, because the OLE DB
            ' reader consumes it.
            Dim rowsToSkip As Integer
#End Region 'private variables
            ' Set only for text sources. The progress calculation in the loop relies on this being
            ' non-Nothing for text.
            Dim sourceText As TextReader = Nothing
            Try
                '
                ' Get import definition object
                '
                With _importDefinition
                    '
                    ' Is this a fixed position file
                    '
                    _fixedPosition = .FileType = FileSystem.FileType.Text And .Delimiter = String.Empty

                    ' set destinationcolumn in fieldorder cache
                    SetDestinationColumn(_ccFieldOrder, _importDefinition)

                    ' XML sources are converted to text first, and a failed conversion aborts the
                    ' import before a connection is opened.
                    If Not PreProcessor.HandleXmlImport(_importDefinition) Then
                        _logger.AnyError("PathName", .PathName, 0)
                        Localisation.Message.ShowWarning("ImpFileOpenError", .PathName & " (XML file)")
                        Exit Sub
                    End If

                    ' Reset per run so that a field order which now contains ServiceCode is
                    ' checked again.
                    ServiceCodeMissingInFieldOrder = False
                    '
                    ' Establish connection to the data source
                    '
                    Dim hasHeader As Boolean = (.RowsToSkip > 0)

                    ' As in Import, any rows to skip means the connection treats the first row as
                    ' a header.
                    connection = New ImportConnection(.PathName, .FileType, hasHeader)

                    '
                    ' If the chosen format is excel and there is a header row involved, 
                    ' the amount of rows to be skipped has to decrease by one, 
                    ' as the OLEDB reader takes the header row always away from the data.
                    '
                    rowsToSkip = .RowsToSkip
                    ' For example, RowsToSkip 2 on an Excel file becomes 1.
                    If .FileType = FileSystem.FileType.Excel AndAlso rowsToSkip > 0 Then
                        rowsToSkip -= 1
                    End If

                    '
                    ' abort if connection fails
                    '
                    If Not connection.Open Then
                        ' Unlike Import, a failed connection is logged against the file path.
                        _logger.AnyError("PathName", .PathName, 0)
                        Exit Sub
                    End If
                    '
                    ' Retrieve reader for import data.
                    '
                    sourceReader = connection.GetImportDataTable(.TableName, numberOfLines)
                    '
                    ' abort if there's no data
                    ' 
                    If sourceReader Is Nothing Then Exit Sub
                    ' The only place in this method that sets NoData. UpdateImportedHeaderTotals
                    ' is skipped because Exit Sub leaves before it.
                    If numberOfLines = 0 Then
                        _noData = True
                        Exit Sub
                    End If

                    If .FileType = FileSystem.FileType.Text Then
                        sourceText = CType(sourceReader, TextReader)
                        ' The delimiter must be in place before the first Read so that fields
                        ' split correctly.
                        sourceText.Delimiter = .Delimiter
                    End If

                    ' The period format must be translated before the loop, because
                    ' NormalizePeriod reads the positions it stores.
                    Me.TranslateFormat(FieldSets.Utility.TranslatePeriodFormat(.ReturnPeriodFormat))
                End With 'with _importDefinition

                Dim numberOfFields As Integer
                '
                ' Store the count of columns in the import source
                '
                If sourceReader.FieldCount = 0 Then
                    ' Same buffer sizing as in Import: 100 slots when the column count is unknown,
                    ' otherwise FieldCount + 1, plus one from the inclusive array bound.
                    numberOfFields = 100
                Else
                    numberOfFields = sourceReader.FieldCount + 1
                End If

                '
                ' Instantiate array of objects with enough room for the import source
                ' fields
                '
                Dim sourceValues(numberOfFields) As Object

                '
                ' Get and evaluate data from source
                '

#Region "Import loop"
                '
                ' Loop throug the import source until the import is canceled or the
                ' last row in the import source is processed
                '
                Do While sourceReader.Read()

                    ' Skipped rows still count, so record numbers in the log match source rows.
                    _currentRecordNumber += 1

                    '
                    ' Update progress
                    '
                    With _importDefinition
                        If .FileType = FileSystem.FileType.Text Then
                            ' Same progress formula as in Import.
                            _percentReady = CSng(sourceText.CharactersReadIn / (numberOfLines + 1))
                        Else
                            _percentReady = _currentRecordNumber / (numberOfLines + 1)
                        End If
                    End With

                    If Not _progress Is Nothing Then
                        ' The callback runs only every ProgressIncrement records, and a True
                        ' result requests cancellation after this record.
                        If _currentRecordNumber Mod ProgressIncrement = 0 AndAlso _
                            _progress.Invoke(CInt(_percentReady * 100), _currentRecordNumber.ToString(CultureInfo.InvariantCulture)) Then
                            _cancelImport = True
                        End If
                    End If

                    '
                    ' Clear error information for this record
                    '
                    _errorField = Nothing
                    ' Errors are per record, so the shared error fields are cleared before any
                    ' mapping or validation.
                    _errorReason = ImportError.None
                    _errorValue = Nothing

#Region "Process source data record"
                    ' Here the skip test comes before GetValues, so skipped rows are never read
                    ' into sourceValues.
                    If _currentRecordNumber <= rowsToSkip Then Continue Do
                    Dim record As DataRow
                    '
                    ' Ignore rows to be skipped as defined in the import definition
                    '
                    Try
                        noOfFieldsRead = sourceReader.GetValues(sourceValues)
                    Catch ex As ArgumentException

                    End Try

                    ' A record for which GetValues reports no fields is ignored without a log
                    ' entry. After a caught ArgumentException, the count from the previous record
                    ' is used instead.
                    If noOfFieldsRead <= 0 Then Continue Do

                    '
                    ' Assume until proved necessary that
                    ' 1) There is no service code and
                    ' 2) There is no Cn8 code, indicating a triangular transaction
                    '
                    Dim _
                        triangularTransaction As Boolean = False

                    Dim _
                        hasServiceCode As Boolean = False

                    '
                    ' Get a service code and see if there is a triangular transaction
                    '
                    If OverallContext.EtsEnabled Then
                        ' Both presence checks run only when ETS is enabled. Without ETS, both
                        ' flags stay False, so the group key depends only on declarant, period and
                        ' flow.
                        If ServiceCodePresent(sourceValues, _ccFieldOrder) Then
                            hasServiceCode = True
                        End If

                        ' triangularTransaction is set when Cn8CodePresent finds a non-empty
                        ' GoodsCode value. It becomes part of the group key and is passed on to
                        ' GetHeader.
                        If Cn8CodePresent(sourceValues, _ccFieldOrder) Then
                            triangularTransaction = True
                        End If
                    End If

                    ' A False result means the record was rejected and already logged inside
                    ' GetPsiPeriodFlow. It is then not stored, does not advance LineNumber, and
                    ' does not change the current group.
                    If GetPsiPeriodFlow(_ccFieldOrder, psi, period, flow, sourceValues, _currentRecordNumber, hasServiceCode) Then
                        '
                        ' Current record contains new information on a different returnheader
                        ' than the previous recordset did
                        '
                        If psi <> datasetPsi OrElse period <> datasetPeriod OrElse _
                            flow <> datasetFlow OrElse hasServiceCode <> datasetHasServiceCode OrElse _
                            triangularTransaction <> datasetHasTriangularValue Then

                            '
                            ' Save dataset if applicable 
                            '
                            If Not dataAdapter Is Nothing Then
                                ' The previous group is flushed before any group state is
                                ' replaced. The logger receives the old declarant, the old
                                ' header's return number and the old line record's last line
                                ' number.
                                _logger.UpdateHeader(datasetPsi, returnHeader.ReturnNumber, line.LineNumber)
                                dataAdapter.Update(lineDataSet)
                            End If

                            '
                            ' Get context from psi when it has changed or when there is no context yet
                            '
                            If psi <> datasetPsi Then
                                ' A new context is opened only when the declarant changes. A
                                ' change of period or flow for the same declarant reuses the open
                                ' context and its connection.
                                If Not context Is Nothing Then
                                    context.Dispose()
                                End If

                                context = New PsiContext(psi)
                            End If

                            '
                            ' Get flow and period from source data line and read or create
                            ' return header 
                            '
                            returnHeader = GetHeaderContext(context, period, flow, hasServiceCode, triangularTransaction)

                            ' Log entries that follow belong to the new header, and its existing
                            ' line count becomes the header's starting line count.
                            _logger.SwitchHeader(returnHeader.ReturnNumber, psi, flow.ToString, period, returnHeader.LineCount)

                            '
                            ' Create a new fieldset, saver and dataset
                            '

                            If Not line Is Nothing Then
                                ' The previous line record is disposed before the new one is
                                ' created, so only one LineRecord is alive at a time.
                                line.Dispose()
                            End If
                            ' Numbering continues after the lines the header already has. A header
                            ' with 12 existing lines gives the first imported line the number 13,
                            ' after the increment below.
                            line = New LineRecord(returnHeader, context)
                            line.ImportInProgress = True
                            line.LineNumber = returnHeader.LineCount

                            ' The adapter only needs this query for FillSchema and as its select
                            ' command. No Fill call is made, so the new table starts empty and
                            ' holds only imported rows.
                            Dim selectStatement As String = "SELECT  * FROM ReturnLines WHERE ReturnNumber = -1"

                            If Not dataAdapter Is Nothing Then
                                ' The previous group's adapter is disposed only after its dataset
                                ' was written above.
                                dataAdapter.Dispose()
                            End If

                            '
                            ' Use this as source
                            '
                            dataAdapter = New PritalorDataAdapter(context.Connection, selectStatement, "ReturnLines")

                            '
                            ' Dispose of dataset information
                            '
                            If Not lineDataSet Is Nothing Then
                                lineDataSet.Dispose()
                            End If
                            '
                            ' use this as destination
                            '
                            lineDataSet = New DataSet
                            ' The invariant locale keeps number and date handling in the dataset
                            ' independent of the user's culture.
                            lineDataSet.Locale = CultureInfo.InvariantCulture
                            ' FillSchema gives the table its columns, types and MaxLength values,
                            ' which GetValueOfField uses for conversion and truncation.
                            dataAdapter.FillSchema(lineDataSet, SchemaType.Mapped)
                            lineTable = lineDataSet.Tables(0)

                            ' The new group key is recorded so that following records with the
                            ' same values append to this group.
                            datasetPsi = psi
                            datasetPeriod = period
                            datasetFlow = flow
                            datasetHasServiceCode = hasServiceCode
                            datasetHasTriangularValue = triangularTransaction
                        End If

                        '
                        ' Set missing fields
                        '
                        line.ReturnNumber = returnHeader.ReturnNumber
                        '
                        ' Augment line number
                        '
                        line.LineNumber += 1

                        '
                        ' Create new datarow and unload data from source into row
                        '
                        record = lineTable.NewRow()
                        ' Unlike Import, no _lineIsEmpty test follows. Empty rows are caught later
                        ' by FieldsAreAllEmpty.
                        MapFields(record, sourceValues, _ccFieldOrder)

                        '
                        ' Load values from destination row into corresponding field set fields
                        '
                        line.LoadDataRow(record)

                        If Not line.TransactionCodeA Is Nothing AndAlso _transAlen > 1 Then
                            ' Same merge as in Import: column 10 of the mapped row is appended to
                            ' TransactionCodeA, then the result is trimmed and cut to _transAlen.
                            line.TransactionCodeA.Value = Strings.Utility.Left((line.TransactionCodeA.Value & record(10).ToString).Trim, _transAlen)
                        End If

                        '
                        ' Evaluate fieldset with data and see what happens
                        '
                        If Not line.EvaluateAll(True) Then
                            ' A mapping error recorded during MapFields takes priority over the
                            ' validator's field in error.
                            If _errorReason = ImportError.None Then
                                _errorField = line.FieldInError
                                _errorValue = line.Field(line.FieldInError).AnyValue.ToString
                                _errorReason = ImportError.RejectedByValidator
                            End If
                        Else
                            ' Here range checks run for every line that passed evaluation, and
                            ' they may set the ByRef error fields.
                            CheckForRangeErrors(line, _errorField, _errorValue, _errorReason)
                        End If
                        '
                        ' Transposition errors only occur in return with ETS enabled
                        '
                        If OverallContext.EtsEnabled AndAlso _errorReason = ImportError.None Then
                            ' With ETS enabled and no error so far, an InvoiceVsStatistical check
                            ' is turned into a FieldTooLarge error on StatisticalValue, using the
                            ' first AdditionalInfo value. The check is then reset on the line
                            ' record.
                            If line.AdditionalInfo.ErrorType = DetailsRecord.CheckType.InvoiceVsStatistical Then
                                _errorField = Common.FieldMaps.LineFields.StatisticalValue.ToString
                                _errorValue = line.AdditionalInfo.Values(0).ToString
                                _errorReason = ImportError.FieldTooLarge
                                line.ResetError()
                            End If
                        End If

                        '
                        ' Ignore if fields are all empty
                        '
                        If FieldsAreAllEmpty(line) Then
                            line.LineNumber = 0
                        Else
                            '
                            ' Write error to log if necessary
                            '
                            If Not _errorField Is Nothing Then
                                ' As in Import, an error is logged but the row is still saved and
                                ' added below.
                                _logger.LineError(_errorField, _errorValue, _currentRecordNumber, line.LineNumber, line.Ref)
                            ElseIf line.TranspositionStatus <> Nothing Then
                                ' The code shown in the warning is the replaced code when one
                                ' exists, otherwise the current CN8 code.
                                Dim inputRecordNumber As String
                                If Not line.TranspositionReplacedCode Is Nothing Then
                                    inputRecordNumber = line.TranspositionReplacedCode
                                Else
                                    inputRecordNumber = line.CN8Code.Value
                                End If
                                Dim invalidType As String = Localisation.ResourceManager.GetCaption(line.TranspositionStatus)
                                ' The caption is formatted with Nothing as the first argument,
                                ' then the header year, then the code.
                                invalidType = String.Format(CultureInfo.InvariantCulture, invalidType, Nothing, line.HeaderContext.Year, inputRecordNumber)
                                _logger.LineWarning(invalidType, inputRecordNumber, _currentRecordNumber, line.LineNumber, line.Ref)
                            ElseIf line.AdditionalInfo.ErrorType = DetailsRecord.CheckType.Warning9945CN8 Or line.AdditionalInfo.ErrorType = DetailsRecord.CheckType.Warning9945NoTA Then
                                ' The warning is logged, and the 9945 check is then reset so it
                                ' does not carry into the next line.
                                ExBe1_Produce9945Warning(line)
                                line.ResetError()
                            End If

                            '
                            ' Save data in fieldset into dataRow so it can be inserted into the database
                            '
                            line.SaveDataRow(record)

                            '
                            ' Add the record to the current dataset
                            '
                            lineTable.Rows.Add(record)
                        End If

                        '
                        ' If datatable chunck limit is reached, store data in database
                        '
                        If lineTable.Rows.Count > ApplicationSettings.ChunkSize Then
                            ' The log header is updated with the line number reached before the
                            ' chunk is written and cleared. With ChunkSize 500, this happens at
                            ' the 501st row of a group.
                            _logger.UpdateHeader(psi, returnHeader.ReturnNumber, line.LineNumber)
                            '
                            ' Update lines in dataset in database
                            '
                            dataAdapter.Update(lineDataSet)
                            ' Clear keeps the dataset's memory bounded. The lines are already in
                            ' the database, so nothing in this method can roll them back.
                            lineDataSet.Clear()
                        End If
                    End If
#End Region 'process source data record
                    '
                    ' Operator aborted import process
                    '
                    If _cancelImport Then
                        _logger.AnyError("", "~ImportInterrupted", _currentRecordNumber)
                        Exit Do
                    End If
                Loop

                '
                ' Store remaining lines
                '
                If Not dataAdapter Is Nothing AndAlso dataAdapter.Update(lineDataSet) > 0 Then
                    ' Update returns the number of rows written. If the last group's rows were all
                    ' flushed at a chunk boundary, it returns 0 and the header was already updated
                    ' at that flush.
                    _logger.UpdateHeader(psi, returnHeader.ReturnNumber, line.LineNumber)
                End If
#End Region 'import loop

            Catch ex As Exception
                EH.Handler.Report(ex, _importDefinition.PathName, _currentRecordNumber)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                ' Disposes every per-group object on all paths, including Exit Sub and caught
                ' exceptions.
                sourceText = Nothing

                If Not line Is Nothing Then
                    line.Dispose()
                    line = Nothing
                End If

                If Not sourceReader Is Nothing Then
                    sourceReader.Close()
                    sourceReader.Dispose()
                End If

                If Not connection Is Nothing Then
                    connection.Close()
                    connection.Dispose()
                End If

                If Not context Is Nothing Then
                    context.Dispose()
                    context = Nothing
                End If

                If Not lineDataSet Is Nothing Then
                    lineDataSet.Dispose()
                    lineDataSet = Nothing
                End If

                If Not dataAdapter Is Nothing Then
                    dataAdapter.Dispose()
                    dataAdapter = Nothing
                End If

                ' Clearing the header reference ends this run's use of it. The headers themselves
                ' are recalculated afterwards from the log summary.
                returnHeader = Nothing
            End Try
            '
            ' Total up all the imported data into their headers
            '
            UpdateImportedHeaderTotals()

            ' Rows were written group by group directly to the database, so the log view must not
            ' offer to discard this import.
            _discardable = False

        End Sub

        Private Shared Function FieldsAreAllEmpty(ByVal linerecord As LineRecord) As Boolean
            With linerecord
                If .LineNumber > 1 Then
                    Return False
                End If

                ' Removing zeros and trimming means values made only of zeros and spaces, such as
                ' "0 0", count as empty.
                If Not .CN8Code Is Nothing AndAlso .CN8Code.Value <> String.Empty AndAlso .CN8Code.Value.Replace("0", String.Empty).Trim <> String.Empty Then
                    Return False
                End If

                If Not .PartnerCountry Is Nothing AndAlso .PartnerCountry.Value <> String.Empty AndAlso .PartnerCountry.Value.Replace("0", String.Empty).Trim <> String.Empty Then
                    Return False
                End If

                If Not .TransactionCodeA Is Nothing AndAlso .TransactionCodeA.Value <> String.Empty AndAlso .TransactionCodeA.Value.Replace("0", String.Empty).Trim <> String.Empty Then
                    Return False
                End If

                If Not .TransportMode Is Nothing AndAlso .TransportMode.Value <> String.Empty AndAlso .TransportMode.Value.Replace("0", String.Empty).Trim <> String.Empty Then
                    Return False
                End If

                If Not .InvoiceValue Is Nothing AndAlso .InvoiceValue.Value <> Decimal.Zero Then
                    Return False
                End If

                If Not .StatisticalValue Is Nothing AndAlso .StatisticalValue.Value <> Decimal.Zero Then
                    Return False
                End If
            End With

            Return True

        End Function
        ''' <summary>
        ''' Poll if the ranges are correct or not if a check is needed and aborts if this is not the case
        ''' 
        ''' </summary>
        ''' <param name="linerecord">current linerecord to be evaluaded</param>
        ''' <param name="field">Reference to the field that went wrong</param>
        ''' <param name="value">Value that gave the error/warning</param>
        ''' <param name="reason">Reference to the reason the record went wrong</param>
        ''' <remarks></remarks>
        Private Shared Sub CheckForRangeErrors(ByVal linerecord As LineRecord, ByRef field As String, ByRef value As String, ByRef reason As ImportError)
            '
            ' Evaluate and set remaining market codes for the current line recordbased on the 
            ' supplied imported data.
            '
            If linerecord.HeaderContext.UseMinMaxRanges Then
                '
                ' Check if ranges are correct
                '
                Dim exceptions As New ArrayList
                ' The exceptions list is filled by CheckRanges but not read here. Only
                ' FieldInRangeError is used.
                If linerecord.CheckRanges(exceptions) Then
                    field = linerecord.FieldInRangeError
                    value = linerecord.Field(linerecord.FieldInRangeError).AnyValue.ToString
                    reason = ImportError.RangeError
                    ' Lines are forced invalid on a range error in every member state except DK
                    ' and SE, where they are only logged.
                    If OverallContext.MemberState <> Culture.EU.MemberState.DK AndAlso OverallContext.MemberState <> Culture.EU.MemberState.SE Then
                        linerecord.ForcedInvalid = True
                    End If
                End If
                exceptions = Nothing
                linerecord = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Walks the import log's summary rows and, for each declarant known in CcDeclarants, loads
        ''' its return header by number. It recalculates the header, marks it imported and correct
        ''' or incorrect, adds the imported line count, and saves it. Summary rows for unknown
        ''' declarants are skipped.
        ''' </summary>
        Private Sub UpdateImportedHeaderTotals()
            '
            ' Updates total fields in Return Header to take account of inserted lines
            '
            ' 
            Dim context As PsiContext = Nothing
            ' Filled per summary row with the return number, formatted with the invariant culture.
            Dim sql As String = "SELECT * FROM ReturnHeaders WHERE ReturnNumber = {0}"

            Dim dataAdapter As PritalorDataAdapter = Nothing
            Dim ds As DataSet = Nothing

            Try
                ' Each summary row carries a declarant, return number and line count as recorded
                ' by the logger's SwitchHeader and UpdateHeader calls during the import.
                For Each summary As Schemas.ImportLog.SummaryLogRow In _logger.LogData.SummaryLog.Rows

                    If OverallContext.CcDeclarants.Contains(summary.Declarant) Then
                        If Not context Is Nothing Then
                            ' A new context is created only when PsiContext.CurrentId differs from
                            ' the summary's declarant. Consecutive rows for one declarant reuse
                            ' the open context.
                            If PsiContext.CurrentId <> summary.Declarant Then
                                context.Dispose()
                                context = New PsiContext(summary.Declarant)
                            End If
                        Else
                            context = New PsiContext(summary.Declarant)
                        End If

                        ' A new adapter and dataset are made for every summary row and disposed at
                        ' the end of that iteration.
                        dataAdapter = New PritalorDataAdapter(context.Connection, String.Format(CultureInfo.InvariantCulture, sql, summary.ReturnNumber), "ReturnHeaders")

                        ds = New DataSet
                        ds.Locale = CultureInfo.InvariantCulture

                        dataAdapter.FillSchema(ds, SchemaType.Mapped)

                        ' Fill returns the number of rows loaded. A missing header skips
                        ' recalculation, and only the first row is used.
                        If dataAdapter.Fill(ds) <> 0 Then
                            Dim importHeader As HeaderContext = New HeaderContext(context)

                            Dim row As DataRow = ds.Tables(0).Rows(0)
                            ' The header is recalculated from the stored row before the import
                            ' flags and counts are applied on top.
                            Header.Perform(Operations.Action.RecalculateHeader, importHeader, row)

                            importHeader.IsImported = True
                            importHeader.ImportName = _importDefinition.ImportName

                            ' IsCorrect is derived from HasIncorrectLines after recalculation.
                            importHeader.IsCorrect = Not importHeader.HasIncorrectLines

                            ' The imported line count is added to the recalculated count. A header
                            ' that received no lines becomes a Null return, but only if its year
                            ' allows that return type.
                            importHeader.LineCount += summary.LineCount
                            If summary.LineCount = 0 AndAlso importHeader.YearInfo.CcReturnType.Contains(TypeConverter.ToString(ReturnType.Null)) Then
                                importHeader.ReturnType = ReturnType.Null
                            End If

                            ' The header context is saved first, and the dataset is written
                            ' afterwards.
                            importHeader.Save()
                            dataAdapter.Update(ds)
                        End If

                        If Not ds Is Nothing Then
                            ds.Dispose()
                            ds = Nothing
                        End If
                        If Not dataAdapter Is Nothing Then
                            dataAdapter.Dispose()
                            dataAdapter = Nothing
                        End If
                    End If
                Next

                ' The context is disposed and cleared before Exit Sub, so the Finally block does
                ' not dispose it a second time.
                If Not context Is Nothing Then
                    context.Dispose()
                    context = Nothing
                End If

                ' Exit Sub inside Try still runs Finally, which here finds nothing left to
                ' dispose.
                Exit Sub
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not dataAdapter Is Nothing Then
                    dataAdapter.Dispose()
                    dataAdapter = Nothing
                End If
                If Not context Is Nothing Then
                    context.Dispose()
                    context = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Abandons the import: pending rows in _dataSet are rejected, a NoInformation error is
        ''' logged, the log is written to XML and converted, and Success becomes False. Chunks
        ''' already flushed by Import are not undone.
        ''' </summary>
        Public Sub Quit()
            Try
                _success = False
                _logger.EndImport()
                _dataSet.RejectChanges()

                _logger.AnyError("", Localisation.ResourceManager.GetMessage("NoInformation"), 0)

                _logger.LogData.WriteXml(Deployment.Deploy("ImportLog"))

                Exporter.ConvertImportLog()
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

#End Region

#Region "Finish Import"
        ''' <summary>
        ''' The Conditional attribute means calls are compiled only when TEST_FIXTURES is defined.
        ''' This overload commits pending changes without a dialog, always rethrows exceptions, and
        ''' sets Success to False when ConvertImportLog returns False.
        ''' </summary>
        <Diagnostics.Conditional("TEST_FIXTURES")> _
         Public Sub LogAndQuit()
            Try
                _logger.EndImport()
                If _adapter Is Nothing Then
                    _success = True
                Else
                    If _dataSet.HasChanges Then
                        _adapter.Update(_dataSet)
                    End If
                    _success = True
                End If

                _logger.LogData.WriteXml(Deployment.Deploy("ImportLog"))
                If Not Exporter.ConvertImportLog() Then
                    _success = False
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Shows the import log modally so the user can accept or discard. Accepting commits
        ''' pending _dataSet changes through _adapter. Discarding rejects them and logs
        ''' ImportDiscarded. The log is then written to XML in every case.
        ''' </summary>
        Public Sub LogAndQuit(ByVal parentForm As IWin32Window)
            _logger.EndImport()
            ' Any import log already open in the main window is closed before the new one is
            ' shown.
            If Main.MainWindow IsNot Nothing Then Main.MainWindow.CloseImportLog()

            Dim importLogView As New Views.ImportLogView(_logger.LogData, _importDefinition.ImportType)
            importLogView.StartPosition = FormStartPosition.CenterScreen
            ' The view offers discarding only when Import found errors before any chunk was
            ' flushed.
            importLogView.Discardable = _discardable
            importLogView.ShowDialog(parentForm)

            If _adapter Is Nothing Then
                _success = True
            Else
                If importLogView.CancelUpdate Then

                    ' RejectChanges only affects rows still held in _dataSet. Rows written by
                    ' chunk flushes or by MultiPsiImport remain in the database.
                    _dataSet.RejectChanges()
                    _logger.AnyError("", Localisation.ResourceManager.GetCaption("ImportDiscarded"), 0)
                    _success = False
                Else

                    Try
                        ' Success becomes True even when there was nothing to write. An exception
                        ' here sets it to False and is rethrown only when critical.
                        If _dataSet.HasChanges Then
                            _adapter.Update(_dataSet)
                        End If
                        _success = True

                    Catch ex As Exception
                        _success = False
                        EH.Handler.Report(ex)
                        If EH.Handler.IsCritical(ex) Then Throw
                    End Try
                End If
            End If

            ' The view is disposed only after CancelUpdate has been read.
            importLogView.Dispose()
            importLogView = Nothing

            Try
                _logger.LogData.WriteXml(Deployment.Deploy("ImportLog"))
                ' Here the log is converted only for the DK member state, unlike Quit and the test
                ' overload.
                If OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    Exporter.ConvertImportLog()
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub
#End Region

#Region "Private procedures"

#Region "Multi PSI imports"
        ''' <summary>
        ''' Validates a record's declarant, period and flow in that order and returns them through
        ''' the ByRef parameters, but only when it returns True. Each rejection is logged with the
        ''' record number. Values missing from the field order fall back to the import definition.
        ''' </summary>
        Private Function GetPsiPeriodFlow(ByVal fieldOrder As Caching.Cache, ByRef psi As String, ByRef period As String, ByRef flow As ReturnFlow, ByRef sourceValues() As Object, ByVal currentRecordNumber As Integer, ByVal hasServiceCode As Boolean) As Boolean
            Dim cacheItem As Caching.CacheItem = fieldOrder.Item("Declarant")

            Dim _
                psiValue As String
            If cacheItem Is Nothing Then
                ' Without a Declarant column, every record uses the definition's Psi value.
                psiValue = _importDefinition.Psi
            Else
                psiValue = GetFieldFromSource(sourceValues, cacheItem)
            End If

            Dim _
                rawPeriod As String

            Dim _
                flw As ReturnFlow

            Dim _
                declarantCacheItem As Caching.CacheItem = OverallContext.CcDeclarants.Item(psiValue)

            '
            ' the line is rejected when
            ' 1. the declarant isn't known yet
            ' 2. the period isn't in the allowed range
            ' 3. the flow is left empty or unknown (i.e. not start or end with the return flow as specified in the import definition
            '

            '
            ' Check declarant
            '
            If declarantCacheItem Is Nothing Then
                _logger.AnyError("Declarant", psiValue, currentRecordNumber)
                ' An unknown declarant is rejected before the period is read, so only one error is
                ' logged for that record.
                Return False
            End If

            cacheItem = fieldOrder.Item("ReturnPeriod")

            '
            ' Get the period
            '
            If cacheItem Is Nothing Then
                ' A period from the definition is used as it stands, while a period read from the
                ' file is normalized first.
                rawPeriod = _importDefinition.ReturnPeriod
            Else
                rawPeriod = GetFieldFromSource(sourceValues, cacheItem)
                rawPeriod = NormalizePeriod(rawPeriod)
            End If

            If Not OverallContext.IsPeriodInRange(rawPeriod) Then
                _logger.AnyError("ReturnPeriod", rawPeriod, currentRecordNumber)
                Return False
            End If

            If OverallContext.EtsEnabled AndAlso CType(declarantCacheItem.Obj, DeclarantsCacheObject).EtsEnabled Then
                ' For an ETS-enabled declarant, a period of four characters or fewer, a "-" at
                ' index 4 such as "2024-1", or a present service code accepts the record with flow
                ' Unknown. The flow and category checks are skipped.
                If rawPeriod.Length <= 4 OrElse rawPeriod.Substring(4, 1) = "-" OrElse hasServiceCode Then
                    flow = ReturnFlow.Unknown
                    psi = psiValue
                    period = rawPeriod
                    Return True
                End If
            End If

            cacheItem = fieldOrder.Item("ReturnFlow")

            '
            ' Get the return flow
            '
            If cacheItem Is Nothing Then
                ' Without a ReturnFlow column, every record uses the definition's flow.
                flw = TypeConverter.ToFlow(_importDefinition.ReturnFlow)
            Else
                Dim _
                    rawFlow As String = GetFieldFromSource(sourceValues, cacheItem)
                If rawFlow Is Nothing OrElse rawFlow.Length = 0 Then
                    _logger.AnyError("ReturnFlow", rawFlow, currentRecordNumber)
                    Return False
                Else
                    ' ReturnFlowFormat holds the arrival code at its start and the dispatch code
                    ' at its end. With format "AD", "A" gives Arrival and "D" gives Dispatch. A
                    ' value that matches both the start and the end counts as Arrival.
                    If _importDefinition.ReturnFlowFormat.StartsWith(rawFlow) Then
                        flw = ReturnFlow.Arrival
                    ElseIf _importDefinition.ReturnFlowFormat.EndsWith(rawFlow) Then
                        flw = ReturnFlow.Dispatch
                    Else
                        _logger.AnyError("ReturnFlow", rawFlow, currentRecordNumber)
                        Return False
                    End If
                End If
            End If

            '
            ' check if flow can be processed
            '

            Dim _
                Category As ReturnCategory

            ' Any flow other than Arrival reads the dispatch category.
            If flw = ReturnFlow.Arrival Then
                Category = CType(declarantCacheItem.Obj, DeclarantsCacheObject).CategoryArrival
            Else
                Category = CType(declarantCacheItem.Obj, DeclarantsCacheObject).CategoryDispatch
            End If

            ' A declarant whose category for this flow is Null or Unknown cannot take the record,
            ' and the error is logged with the declarant.
            If Category = ReturnCategory.Null Or Category = ReturnCategory.Unknown Then
                _logger.AnyError("ReturnFlow", flw.ToString, currentRecordNumber, psiValue)
                Return False
            Else
                psi = psiValue
                period = rawPeriod
                flow = flw
                Return True
            End If
        End Function

        ''' <summary>
        ''' Reads one field's text using the 1-based FieldOrder. For a 10-character line, FieldOrder
        ''' 8 and FieldLength 5 give chars = min(5, 3) = 3, so Substring(7, 3) is returned.
        ''' Out-of-range positions give an empty string, and a null delimited value gives Nothing.
        ''' </summary>
        Private Function GetFieldFromSource(ByRef sourceValues() As Object, ByVal item As Caching.CacheItem) As String
            Dim field As ImportFieldsCacheObject = CType(item.Obj, ImportFieldsCacheObject)

            If _fixedPosition Then
                Dim sourceLine As String = CStr(sourceValues(0))

                If field.FieldOrder <= sourceLine.Length Then
                    Dim charsLeft As Integer = sourceLine.Length - field.FieldOrder + 1
                    Dim chars As Integer = Math.Min(field.FieldLength, charsLeft)
                    Return sourceLine.Substring(field.FieldOrder - 1, chars).ToString
                End If
            ElseIf field.FieldOrder <= sourceValues.Length Then
                Return SafeToString(sourceValues(field.FieldOrder - 1))
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Stores the token positions for NormalizePeriod. "MM-YYYY" gives year at 3 (four digits)
        ''' and month at 0, while "YYMM" gives year at 0 and month at 2. A Nothing format leaves the
        ''' earlier positions unchanged.
        ''' </summary>
        Private Sub TranslateFormat(ByVal value As String)
            If Not value Is Nothing Then
                _yearPos = value.IndexOf("YYYY")
                If _yearPos < 0 Then
                    _yearPos = value.IndexOf("YY")
                Else
                    _yearIn4Digits = True
                End If

                _monthPos = value.IndexOf("MM")
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds a period as year followed by month, using the positions from TranslateFormat.
        ''' With format "MM-YYYY", "03-2024" becomes "202403". A two-digit year gets the prefix
        ''' "20", so "0324" under "MMYY" becomes "202403". A value too short for either token is
        ''' returned unchanged.
        ''' </summary>
        Private Function NormalizePeriod(ByVal rawPeriod As String) As String
            If String.IsNullOrEmpty(rawPeriod) Then
                Return rawPeriod
            End If

            Dim _
                year As String
            If _yearIn4Digits Then
                '
                ' check for minimum length
                '
                If rawPeriod.Length < _yearPos + 4 Then
                    Return rawPeriod
                Else
                    year = rawPeriod.Substring(_yearPos, 4)
                End If
            Else
                If rawPeriod.Length < _yearPos + 2 Then
                    Return rawPeriod
                Else
                    ' Two-digit years are always placed in the 2000s.
                    year = "20" & rawPeriod.Substring(_yearPos, 2)
                End If
            End If

            Dim _
                month As String
            '
            ' Check minimum length
            '
            If rawPeriod.Length < _monthPos + 2 Then
                Return rawPeriod
            Else
                month = rawPeriod.Substring(_monthPos, 2)
            End If

            Return year & month
        End Function

        ''' <summary>
        ''' Builds a HeaderContext for a group: GetHeader on the PsiContext supplies the return
        ''' number, and a COUNT query supplies the existing line count. The category comes from the
        ''' category variable when ETS is enabled, and from the declarant's arrival or dispatch
        ''' category otherwise.
        ''' </summary>
        Private Function GetHeaderContext(ByVal pc As PsiContext, ByVal period As String, ByVal flow As ReturnFlow, ByVal hasServiceCode As Boolean, ByVal hasTriangularValue As Boolean) As HeaderContext

            Dim hc As New HeaderContext(period)
            hc.ImportName = _importDefinition.ImportName

            '
            ' Find or create header record in the database
            '
            Dim category As ReturnCategory = ReturnCategory.Unknown

            Dim returnNumber As Integer = pc.GetHeader(flow, period, hasServiceCode, hasTriangularValue, category)

            ' The count starts the new LineRecord's numbering after existing lines. A null result
            ' is treated as 0.
            Dim selectCount As String = "SELECT COUNT(Linenumber) FROM ReturnLines WHERE ReturnNumber = " & returnNumber
            Dim counter As Object = pc.Connection.Execute(selectCount)

            If counter Is Nothing OrElse counter Is DBNull.Value Then
                counter = 0
            End If

            ' Assign all known properties to the header
            With hc
                .ReturnFlow = flow
                .ReturnNumber = returnNumber
                .LineCount = CInt(counter)
                If OverallContext.EtsEnabled Then
                    .ReturnCategory = category
                Else
                    If flow = ReturnFlow.Arrival Then
                        .ReturnCategory = pc.CategoryArrival
                    Else
                        .ReturnCategory = pc.CategoryDispatch
                    End If
                End If
                ' Values are marked as euro according to the global EMU setting, not per
                ' declarant.
                .ValuesInEuro = OverallContext.IsEmuCountry
            End With
            '
            ' Return the return header
            '
            Return hc
        End Function

        ''' <summary>
        ''' Reports whether the GoodsCode field has a value in the current record. An absent
        ''' GoodsCode entry is remembered in Cn8CodeMissingInFieldOrder, so later calls return False
        ''' at once. In fixed-position files, a slice made only of spaces still counts as present.
        ''' </summary>
        Private Function Cn8CodePresent(ByVal sourceValues() As Object, ByVal _ccFieldOrder As Caching.Cache) As Boolean
            If Cn8CodeMissingInFieldOrder Then
                Return False
            End If

            Dim _
                field As ImportFieldsCacheObject = CType(_ccFieldOrder.Obj("GoodsCode"), ImportFieldsCacheObject)

            '
            ' Return false if field absent
            '
            If field Is Nothing Then
                Cn8CodeMissingInFieldOrder = True
                Return False
            End If

            If _fixedPosition Then
                Dim input As String = CStr(sourceValues(0))

                If field.FieldOrder <= input.Length Then
                    Dim charsLeft As Integer = input.Length - field.FieldOrder + 1
                    Dim chars As Integer = Math.Min(field.FieldLength, charsLeft)
                    Dim _
                        result As String = input.Substring(field.FieldOrder - 1, chars)

                    If result <> String.Empty Then
                        Return True
                    End If
                End If
            Else
                ' In delimited files, only a non-null value with a non-empty string form counts as
                ' present. Positions beyond the buffer count as absent.
                If field.FieldOrder <= sourceValues.Length Then
                    If Not String.IsNullOrEmpty(SafeToString(sourceValues(field.FieldOrder - 1))) Then
                        Return True
                    End If
                End If
            End If

            Return False

        End Function

        ''' <summary>
        ''' Same presence test as Cn8CodePresent, but for the ServiceCode field. Its absence is
        ''' remembered in ServiceCodeMissingInFieldOrder.
        ''' </summary>
        Private Function ServiceCodePresent(ByVal sourceValues() As Object, ByVal _ccFieldOrder As Caching.Cache) As Boolean
            If ServiceCodeMissingInFieldOrder Then
                Return False
            End If

            Dim _
                field As ImportFieldsCacheObject = CType(_ccFieldOrder.Obj("ServiceCode"), ImportFieldsCacheObject)

            '
            ' Return false if field absent
            '
            If field Is Nothing Then
                ServiceCodeMissingInFieldOrder = True
                Return False
            End If

            If _fixedPosition Then
                Dim input As String = CStr(sourceValues(0))

                If field.FieldOrder <= input.Length Then
                    Dim charsLeft As Integer = input.Length - field.FieldOrder + 1
                    Dim chars As Integer = Math.Min(field.FieldLength, charsLeft)
                    Dim _
                        result As String = input.Substring(field.FieldOrder - 1, chars)

                    If result <> String.Empty Then
                        Return True
                    End If
                End If
            Else
                If field.FieldOrder <= sourceValues.Length Then
                    If Not String.IsNullOrEmpty(SafeToString(sourceValues(field.FieldOrder - 1))) Then
                        Return True
                    End If
                End If
            End If

            Return False
        End Function

#End Region

        ''' <summary>
        ''' Copies every field-order entry with a DestinationColumn of 0 or more into targetRow,
        ''' converting it through GetValueOfField. Fixed-position fields starting past the end of
        ''' the line, and delimited fields beyond the buffer, leave the column at its default.
        ''' </summary>
        Private Sub MapFields(ByVal targetRow As DataRow, ByVal sourcevalues() As Object, ByVal ccFieldOrder As Caching.Cache)
            Dim sourceValue As Object
            Dim fieldName As String
            Dim field As ImportFieldsCacheObject
            Dim sourceLine As String = Nothing

            ' If field layout is fixed format, get source values from first position of sourcevalues array
            If _fixedPosition Then sourceLine = CStr(sourcevalues(0))

            ' Fields are visited in the order of the cache, which the loading query sorts by
            ' FieldOrder.
            For Each item As Caching.CacheItem In ccFieldOrder
                field = CType(item.Obj, ImportFieldsCacheObject)

                With field
                    ' Get field name
                    fieldName = field.FieldName

                    ' do not import field if it is not in the destination table
                    If .DestinationColumn >= 0 Then
                        If _fixedPosition Then
                            If field.FieldOrder <= sourceLine.Length Then
                                '
                                ' Get length of source value
                                '
                                Dim charsLeft As Integer = sourceLine.Length - .FieldOrder + 1
                                Dim chars As Integer = Math.Min(.FieldLength, charsLeft)

                                targetRow(.DestinationColumn) = GetValueOfField(sourceLine.Substring(.FieldOrder - 1, chars), targetRow.Table.Columns(.DestinationColumn), .DestinationColumn)
                            End If
                        Else
                            If .FieldOrder <= sourcevalues.Length Then
                                sourceValue = NothingToDbNull(sourcevalues(.FieldOrder - 1))
                                targetRow(.DestinationColumn) = GetValueOfField(sourceValue, targetRow.Table.Columns(.DestinationColumn), .DestinationColumn)
                            End If
                        End If

                        ' register first control info
                        If _errorReason <> ImportError.None AndAlso _errorField Is Nothing Then
                            ' A pending error reason with no recorded field is attributed to this
                            ' import field's name.
                            _errorField = fieldName
                        End If
                    End If
                End With 'with field
            Next 'item
        End Sub

        ''' <summary>
        ''' Turns a value into text, mapping both Nothing and DBNull to Nothing so that callers can
        ''' test with String.IsNullOrEmpty.
        ''' </summary>
        Private Shared Function SafeToString(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then
                Return Nothing
            End If

            Return value.ToString
        End Function

        ''' <summary>
        ''' Makes missing reader values storable in a DataRow, which needs DBNull rather than
        ''' Nothing.
        ''' </summary>
        Private Shared Function NothingToDbNull(ByVal value As Object) As Object
            If value Is Nothing Then
                Return DBNull.Value
            End If

            Return value
        End Function

        ''' <summary>
        ''' Converts one source value for destinationColumn and records the first conversion problem
        ''' in the shared error fields. Blank input becomes DBNull, and any non-blank input clears
        ''' _lineIsEmpty. For Line, PsiGoodsCode and MultiPsi imports, the columns that
        ''' HandleCombinedFields handles are returned without further conversion, so a blank
        ''' combined value comes back as text rather than DBNull.
        ''' </summary>
        Private Function GetValueOfField(ByVal sourceValue As Object, ByVal destinationColumn As DataColumn, ByVal columnIndex As Integer) As Object
            Dim _
                destinationType As Type = destinationColumn.DataType

            '
            ' In lines combine two columns into one
            '
            If _importDefinition.ImportType = ImportType.Line OrElse _
                               _importDefinition.ImportType = ImportType.PsiGoodsCode OrElse _
                               _importDefinition.ImportType = ImportType.MultiPsi Then
                Dim _
                    value As Object = Nothing

                If HandleCombinedFields(columnIndex, sourceValue, value) Then
                    ' Text is taken in the local culture and trimmed before deciding whether the
                    ' line has data.
                    If Convert.ToString(value, Culture.Settings.LocalCulture).Trim <> String.Empty Then
                        _lineIsEmpty = False
                    End If

                    Return value
                End If
            End If

            Dim _
                stringValue As String = Convert.ToString(sourceValue, Culture.Settings.LocalCulture).Trim

            If stringValue <> String.Empty Then
                _lineIsEmpty = False
            End If
            ' Whitespace-only input is stored as DBNull, even for string columns.
            If sourceValue Is Nothing OrElse sourceValue Is DBNull.Value OrElse stringValue.Length = 0 Then
                Return DBNull.Value
            End If

            If destinationType Is GetType(String) Then

                ' Make sure string to be imported is not longer than column maxlength
                Dim importString As String = stringValue

                ' Over-long text is truncated rather than rejected, and the full value is kept as
                ' the error value. With MaxLength 5, "ABCDEFG" is stored as "ABCDE".
                If importString.Length > destinationColumn.MaxLength Then
                    If _errorReason = ImportError.None Then
                        _errorValue = importString
                        _errorReason = ImportError.FieldTooLarge
                        _errorField = destinationColumn.ColumnName
                    End If

                    importString = Strings.Utility.Left(importString, destinationColumn.MaxLength)
                End If

                Return importString
            End If

            '
            ' Handle types other than string
            '
            If destinationType Is GetType(Decimal) Then
                Dim d As Double
                ' Decimal columns are parsed as Double with NumberStyles.Number in the local
                ' culture. With a culture using "." for groups and "," for decimals, "1.234,5"
                ' gives 1234.5.
                If Double.TryParse(stringValue, NumberStyles.Number, Culture.Settings.LocalCulture, d) Then
                    Return d
                End If

                If _errorReason = ImportError.None Then
                    _errorReason = ImportError.NotDouble
                    _errorValue = stringValue
                    _errorField = destinationColumn.ColumnName
                End If

                Return DBNull.Value
            End If

            If destinationType Is GetType(Double) Then

                Dim d As Double
                ' Double columns accept a wider set of styles than Decimal ones, including
                ' exponents and trailing signs, so "1,5E3" or "12-" can parse depending on the
                ' local culture.
                If Double.TryParse(stringValue, NumberStyles.AllowLeadingSign Or _
                                                NumberStyles.AllowLeadingWhite Or _
                                                  NumberStyles.AllowDecimalPoint Or _
                                                  NumberStyles.AllowTrailingSign Or _
                                                  NumberStyles.AllowExponent Or _
                                                  NumberStyles.AllowThousands Or _
                                                  NumberStyles.AllowTrailingWhite, Culture.Settings.LocalCulture, d) Then

                    '
                    ' Test double for exceeding the maximum or minimum value as a value of that size (2^96..2^-96)
                    ' cannot be represented in Decimal data type.
                    '
                    If (d < 79228162514264337593543950336.0) AndAlso (d > -79228162514264337593543950336.0) Then
                        Return d
                    End If
                End If

                If _errorReason = ImportError.None Then
                    _errorReason = ImportError.NotDouble
                    _errorValue = stringValue
                    _errorField = destinationColumn.ColumnName
                End If

                Return DBNull.Value
            End If

            If destinationType Is GetType(Boolean) Then

                ' "0" or "false" in any case gives False, and "1", "-1" or "true" gives True.
                ' Anything else is a NotBoolean error.
                If stringValue = "0" Or String.Compare(stringValue, Boolean.FalseString, True, CultureInfo.InvariantCulture) = 0 Then
                    Return False

                ElseIf stringValue = "1" Or stringValue = "-1" Or String.Compare(stringValue, Boolean.TrueString, True, CultureInfo.InvariantCulture) = 0 Then
                    Return True

                Else
                    If _errorReason = ImportError.None Then
                        _errorValue = stringValue
                        _errorReason = ImportError.NotBoolean
                        _errorField = destinationColumn.ColumnName
                    End If

                    Return DBNull.Value
                End If
            Else
                ' Any other column type stores DBNull and records the column name, but leaves the
                ' error reason unchanged.
                _errorField = destinationColumn.ColumnName
                Return DBNull.Value
            End If
        End Function

        ''' <summary>
        ''' Applies per-column shaping for combined or fixed-width line fields and returns True when
        ''' columnIndex is one of them. Exceptions are reported, rethrown only when critical, and
        ''' otherwise result in False, so the caller falls back to normal conversion.
        ''' </summary>
        Private Shared Function HandleCombinedFields(ByVal columnIndex As Integer, ByVal value As Object,
                                              ByRef returnValue As Object) As Boolean
            Try
                Select Case columnIndex
                    Case Common.FieldNumbers.TransactionCodeA
                        ' TransactionCodeA keeps its first _transAlen characters, while
                        ' TransactionCodeB and Commodity keep only their last character.
                        returnValue = Strings.Utility.Left(value.ToString.Trim, _transAlen)
                    Case Common.FieldNumbers.TransactionCodeB
                        returnValue = Strings.Utility.Right(value.ToString.Trim, 1)
                    Case Common.FieldNumbers.CN8Code
                        Dim s As String = value.ToString.Trim
                        s = s.Replace(" ", "")

                        ' Spaces are removed first. Seven digits get a leading zero, so "1234567"
                        ' becomes "01234567". Longer values are cut to 8 characters, so "1234 5678
                        ' 90" becomes "12345678", and shorter values are kept as they are.
                        If s.Length = 7 Then
                            returnValue = s.PadLeft(8, CChar("0"))
                        ElseIf s.Length < 7 Then
                            returnValue = s
                        Else
                            returnValue = s.Substring(0, 8)
                        End If

                    Case Common.FieldNumbers.Commodity
                        returnValue = Strings.Utility.Right(value.ToString.Trim, 1)
                    Case Common.FieldNumbers.GoodsDescription
                        ' The description is cut to 140 characters without trimming.
                        returnValue = Strings.Utility.Left(value.ToString, 140)
                    Case Else
                        Return False
                End Select

                Return True
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Maps each field name to its column number using the enum of the import type. Enum.Parse
        ''' is case-sensitive here, so a name must match exactly or an AppException is thrown.
        ''' Import types without a case keep their previous DestinationColumn. A GoodsCode entry is
        ''' then redirected to ExtendedCn8Code or CN8Code.
        ''' </summary>
        Private Shared Sub SetDestinationColumn(ByVal fieldOrderCache As Caching.Cache, ByVal ImportDefinition As ImportDefinitionCacheObject)
            ' assign destinationColumn property of fieldorder cacheitems according to
            ' column position in dataset table

            For Each item As Caching.CacheItem In fieldOrderCache
                Dim cacheObject As ImportFieldsCacheObject = CType(item.Obj, ImportFieldsCacheObject)
                Try
                    Select Case ImportDefinition.ImportType
                        Case ImportType.Draft
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.LineFields), cacheObject.FieldName))
                        Case ImportType.ExchangeRate
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.ExchangeRateFields), cacheObject.FieldName))
                        Case ImportType.Line
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.LineFields), cacheObject.FieldName))
                        Case ImportType.Ets
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.LineFields), cacheObject.FieldName))
                        Case ImportType.MultiPsi
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.LineFields), cacheObject.FieldName))
                        Case ImportType.PsiGoodsCode
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.GoodsCodeFields), cacheObject.FieldName))
                        Case ImportType.TradePartner
                            cacheObject.DestinationColumn = CInt([Enum].Parse(GetType(Common.FieldMaps.PartnerFields), cacheObject.FieldName))
                    End Select
                Catch ex As Exception
                    Throw New EH.AppException(ex, "illegal field in fieldorder cache")
                End Try
            Next

            '
            ' When key goods code is used at save time, redirect save
            ' method
            '
            If Not fieldOrderCache.Item("GoodsCode") Is Nothing Then

                ' This redirect runs after the loop and so overrides whatever the enum lookup gave
                ' GoodsCode, for every import type.
                If ImportDefinition.ContainsPsiGC Then
                    CType(fieldOrderCache.Item("GoodsCode").Obj, ImportFieldsCacheObject).DestinationColumn = _
                         CInt(Common.FieldNumbers.ExtendedCn8Code)
                Else
                    CType(fieldOrderCache.Item("GoodsCode").Obj, ImportFieldsCacheObject).DestinationColumn = _
                        CInt(Common.FieldNumbers.CN8Code)
                End If

            End If
        End Sub

#End Region 'Private procedures
        ''' <summary>
        ''' Gets the cache of the fieldorder of a given field order cache
        ''' </summary>
        ''' <param name="importName">name of the importdefinitiion</param>
        ''' <returns>a complete filled in cache for the corresponding importfields table</returns>
        ''' <remarks></remarks>
        Public Shared Function GetFieldOrderCache(ByVal importName As String) As Caching.Cache
            ' Nothing is treated as an empty name, and single quotes are doubled so the name stays
            ' inside its SQL string literal.
            Dim safeImportName As String = If(importName, String.Empty).Replace("'", "''")
            ' FieldOrder is formatted to three digits so that sorting the text matches numeric
            ' order: "002" comes before "010". Fields with FieldOrder 0 or less are excluded from
            ' the import.
            Dim selectStatement As String = "SELECT FieldName, Format(FieldOrder,'000'), FieldLength FROM ImportFields WHERE FieldOrder > 0 AND ImportName = '" & safeImportName & "' ORDER BY Format(FieldOrder,'000')"

            Dim cc As New Caching.Cache("FieldOrder")

            Dim cmd As New PritalorCommand
            cmd.Connection = OverallContext.Connection

            ' The factory builds one ImportFieldsCacheObject per row. MapFields and the presence
            ' checks later cast each item's Obj to that type.
            Caching.CacheManager.FillCache(cc, selectStatement, cmd, False, AddressOf ImportFieldsCacheObject.CreateImportFieldsCacheObject)
            Return cc
        End Function
        '
        ' Runs an import into the list shown by a list actor
        '
        Public Shared Sub ListActorImport(ByVal actor As ActorX.ListActor, ByVal importType As ImportType, ByVal fieldSet As InfluenceGroup)
            ' Does nothing for a Nothing actor. A view that is in use shows an AlreadyInUse
            ' warning and returns without disposing anything.
            If Not actor Is Nothing _
            Then
                If actor.View.Users <> 0 Then
                    Localisation.Message.ShowWarning("AlreadyInUse")

                    Exit Sub
                End If

                Dim importDetailView As New Views.ImportDetails(importType)
                Dim listForm As ViewX.ListForm = CType(actor.View, ViewX.ListForm)

                ' The manager writes into the actor's own adapter and dataset, so the list
                ' reflects the imported rows once it is refreshed.
                Dim importManager As New Manager(actor.Adapter, actor.DataSet, listForm.Grid)
                importManager.FieldSet = fieldSet

                importDetailView.ImportHandler = importManager

                ' The list is refreshed whenever the dialog closes with anything other than
                ' Cancel.
                If importDetailView.ShowDialog <> DialogResult.Cancel Then
                    actor.RefreshList(True)
                End If

                '
                ' all disposes are done after view is unloaded
                '
                fieldSet.Dispose()
                ' The fieldSet given by the caller is disposed just above along with the dialog
                ' and manager, and the manager's Dispose also disposes its logger. The caller must
                ' not use the field set after this call returns.
                importDetailView.Dispose()
                importManager.Dispose()

            End If
        End Sub
    End Class
End Namespace
