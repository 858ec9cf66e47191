' Keeps one import definition as a record of validated fields, loading it from and saving it to a
' data row, and keeps the separate list of its used fields. OnLoadDataRow fills the fields,
' repairs the stored path, derives the text type from the delimiter and fills _usedFieldsData
' through ConfigureAdapter. SetMultiPsiFieldUsage then records which MultiPsi columns the file
' supplies. The nested validator classes run when linked fields change: AssignInfluenceLists links
' the fields, and each validator decides visibility, validity and pick lists from the other fields
' of the same record. OnSaveDataRow writes the fields back and pushes used-field changes through
' the same adapter, so OnLoadDataRow must run before any save.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace IDEP.FieldSets
Public Class ImportDefinitionRecord
    Inherits KeyFieldSet

    ''' <summary>
    ''' Raised only by ValImportType, and only while the record has no original key value, that is
    ''' for a definition still being created; it passes the _importType field.
    ''' </summary>
    Public Event ImportTypeChanged(ByVal field As Validation.EnumField)

    '## Control fields ('properties' of this class)
    Private _pathName As Validation.TextField
    Private _description As Validation.TextField
    ''' <summary>
    ''' Holds a single character; a tab means "Tab" text type and an empty value means "Fixed", as
    ''' derived at the end of OnLoadDataRow and enforced by ValDelimiter.
    ''' </summary>
    Private _delimiter As Validation.TextField
    ''' <summary>
    ''' Loaded twice in OnLoadDataRow; hidden by ValRowsToSkip for Access files and Draft imports,
    ''' and passed as an Int16 to the table-name lookup in ValTableName.
    ''' </summary>
    Private _rowsToSkip As Validation.NumberField
    Private _containsPsiGC As Validation.BooleanField

    Private _fileType As Validation.EnumField
    ''' <summary>
    ''' Once a value is loaded, or once the record has an original key, this field is disabled, so
    ''' the import type of a saved definition cannot change.
    ''' </summary>
    Private _importType As Validation.EnumField
    Private _textType As Validation.EnumField
    Private _tableName As Validation.EnumField
    Private _replaceDuplicates As Validation.BooleanField

    'multiPsi
    Private _declarant As Validation.EnumField
    ''' <summary>
    ''' The five MultiPsi fields are set to Nothing on load for an existing definition of any other
    ''' import type, so every use of them must allow for Nothing.
    ''' </summary>
    Private _returnPeriod As Validation.EnumField
    Private _periodFormat As Validation.TextField

    Private _returnFlow As Validation.EnumField
    Private _returnFlowFormat As Validation.TextField

    ''' <summary>
    ''' Set by SetMultiPsiFieldUsage when the used-field list contains the matching column;
    ''' ValDeclarant, ValReturnPeriod and ValReturnFlow hide their field when the flag is True,
    ''' while the two format validators show their field only when it is True.
    ''' </summary>
    Private _declarantFieldIncluded As Boolean
    Private _periodFieldIncluded As Boolean
    Private _flowFieldIncluded As Boolean

    'Used Fields
    Private _usedFieldsDataAdapter As Jalvedor.Database.PritalorDataAdapter
    ''' <summary>
    ''' Filled by the adapter in OnLoadDataRow with a single ImportFields table; UsedFieldsTable
    ''' reads Tables(0), so the dataset has no table until the first load.
    ''' </summary>
    Private _usedFieldsData As DataSet

    Private _DefineColumns As Validation.EnumField

    Public Property DefineColumns() As Validation.EnumField
        Get
            Return Me._DefineColumns
        End Get
        Set(ByVal value As Validation.EnumField)
            Me._DefineColumns = value
        End Set
    End Property

    '## Templates
    Private _isTemplate As Boolean
    ''' <summary>
    ''' True when the record is opened to create a new definition; SetupFields uses it so that
    ''' editing an existing definition still lists import types whose feature flags are now off.
    ''' </summary>
    Private ReadOnly _adding As Boolean
    '## Constructor

    Public Sub New(ByVal psiContext As Context.PsiContext, ByVal adding As Boolean)
        ' The base class is given the definitions cache, the table name and the key column, which
        ' back KeyField, KeyFieldCache and OriginalKeyFieldValue used below.
        MyBase.New(psiContext, Context.OverallContext.CcImportDefinitions, "ImportDefinitions", "ImportName")
        _adding = adding
        ' SetupFields must run first, because AssignInfluenceLists passes the field objects it
        ' creates.
        SetupFields()
        AssignInfluenceLists()

        ' Create the dataset used to hold the used fields data
        _usedFieldsData = New DataSet()
        ' The invariant culture keeps the used-fields data independent of the user's regional
        ' settings.
        _usedFieldsData.Locale = CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' Releases the adapter and dataset built for the used fields; the Finally block makes sure the
    ''' base class is disposed even if one of these disposals throws.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If _usedFieldsDataAdapter IsNot Nothing Then
                _usedFieldsDataAdapter.Dispose()
                _usedFieldsDataAdapter = Nothing
            End If
            If _usedFieldsData IsNot Nothing Then
                _usedFieldsData.Dispose()
                _usedFieldsData = Nothing
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


    '## Fields

    Public ReadOnly Property PathName() As Validation.TextField
        Get
            Return _pathName
        End Get
    End Property

    Public ReadOnly Property Description() As Validation.TextField
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Delimiter() As Validation.TextField
        Get
            Return _delimiter
        End Get
    End Property

    Public ReadOnly Property RowsToSkip() As Validation.NumberField
        Get
            Return _rowsToSkip
        End Get
    End Property

    Public ReadOnly Property ContainsPsiGC() As Validation.BooleanField
        Get
            Return _containsPsiGC
        End Get
    End Property


    Public ReadOnly Property FileType() As Validation.EnumField
        Get
            Return _fileType
        End Get
    End Property

    Public ReadOnly Property TextType() As Validation.EnumField
        Get
            Return _textType
        End Get
    End Property

    ''' <summary>
    ''' Maps the stored text of _fileType to FileSystem.FileType, returning Unknown both when the
    ''' field was never created and when it holds an empty string.
    ''' </summary>
    Public ReadOnly Property FileTypeValue() As FileSystem.FileType
        Get
            If _fileType Is Nothing Then Return FileSystem.FileType.Unknown
            If _fileType.Value = String.Empty Then Return FileSystem.FileType.Unknown
            Return CType(Strings.Utility.StringToEnum(GetType(FileSystem.FileType), _fileType.Value), FileSystem.FileType)
        End Get
    End Property

    Public ReadOnly Property ImportType() As Validation.EnumField
        Get
            Return _importType
        End Get
    End Property

    ''' <summary>
    ''' An empty ImportType text gives Undefined; any other text is converted through StringToEnum,
    ''' so "MultiPsi" gives ImportType.MultiPsi.
    ''' </summary>
    Public ReadOnly Property ImportTypeValue() As CacheObjects.ImportType
        Get
            If _importType.Value = String.Empty Then Return CacheObjects.ImportType.Undefined
            Return CType(Strings.Utility.StringToEnum(GetType(CacheObjects.ImportType), _importType.Value), CacheObjects.ImportType)
        End Get
    End Property

    Public ReadOnly Property TableName() As Validation.EnumField
        Get
            Return _tableName
        End Get
    End Property

    Public ReadOnly Property ReplaceDuplicates() As Validation.EnumField
        Get
            Return _replaceDuplicates
        End Get
    End Property

    Public ReadOnly Property Declarant() As Validation.EnumField
        Get
            Return _declarant
        End Get
    End Property

    Public ReadOnly Property ReturnPeriod() As Validation.EnumField
        Get
            Return _returnPeriod
        End Get
    End Property

    Public ReadOnly Property PeriodFormat() As Validation.TextField
        Get
            Return _periodFormat
        End Get
    End Property

    Public ReadOnly Property ReturnFlow() As Validation.EnumField
        Get
            Return _returnFlow
        End Get
    End Property

    Public ReadOnly Property ReturnFlowFormat() As Validation.TextField
        Get
            Return _returnFlowFormat
        End Get
    End Property

    ''' <summary>
    ''' Only valid after OnLoadDataRow has called FillSchema and Fill; before that Tables(0) does
    ''' not exist.
    ''' </summary>
    Public ReadOnly Property UsedFieldsTable() As DataTable
        Get
            Return _usedFieldsData.Tables(0)
        End Get
    End Property

    '## Templates
    Public ReadOnly Property IsTemplate() As Boolean
        Get
            Return _isTemplate
        End Get
    End Property

    '## Event Handlers

    Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
        ' Loads the record from its data row in a fixed order: the base key first, then the plain
        ' fields, then fields whose presence depends on ImportTypeValue, then derived values, the
        ' used-field list and the template flag.
        If row Is Nothing Then Return False

        Dim fileName As String

        ' The base load sets KeyField, which the empty-key tests and ConfigureAdapter below depend
        ' on.
        MyBase.OnLoadDataRow(row)

        LoadField(_description, row, 5)
        LoadField(_importType, row, 10)
        LoadField(_fileType, row, 9)
        LoadField(_delimiter, row, 6)
        LoadField(_pathName, row, 3)
        ' A stored path may use "#" in place of "\": "C:#data#in.txt" becomes "C:\data\in.txt" if
        ' that file exists; otherwise, if the part that BeforeFirst yields for "#" is an existing
        ' directory, that part plus a backslash is kept; otherwise the value stays unchanged.
        If Not (_pathName Is Nothing) Then
            If _pathName.Value.Contains("#") Then
                fileName = _pathName.Value.Replace("#", "\")

                If File.Exists(fileName) Then
                    _pathName.Value = fileName
                ElseIf Directory.Exists(Strings.Utility.BeforeFirst(_pathName.Value, "#")) Then
                    _pathName.Value = Strings.Utility.BeforeFirst(_pathName.Value, "#") & "\"
                End If
            End If
        End If

        LoadField(_tableName, row, 11)
        LoadField(_rowsToSkip, row, 7)

        ' An empty key means a new definition; for it RowsToSkip is not reloaded and its Cleared
        ' flag is set to False.
        If String.IsNullOrEmpty(KeyField.Value) Then
            _rowsToSkip.Cleared = False
        Else
            LoadField(_rowsToSkip, row, 7)
        End If

        LoadField(_containsPsiGC, row, 8)

        ' ImportTypeValue reads the _importType value loaded just above; for these types
        ' ReplaceDuplicates does not apply and the field object is dropped, which matches
        ' ValReplaceDuplicates hiding it for all but three types.
        Select Case ImportTypeValue
            Case CacheObjects.ImportType.MultiPsi,
                CacheObjects.ImportType.Combined,
                CacheObjects.ImportType.Line,
                CacheObjects.ImportType.Ets,
                CacheObjects.ImportType.ProdCom,
                CacheObjects.ImportType.Vies,
                CacheObjects.ImportType.Draft
                _replaceDuplicates = Nothing
            Case Else
                LoadField(_replaceDuplicates, row, 12)
        End Select

        ' New definitions and MultiPsi definitions keep the five MultiPsi fields; every other
        ' existing definition drops them.
        If String.IsNullOrEmpty(KeyField.Value) OrElse ImportTypeValue = CacheObjects.ImportType.MultiPsi Then
            LoadField(_declarant, row, 13)
            LoadField(_returnPeriod, row, 14)
            LoadField(_returnFlow, row, 16)
            LoadField(_periodFormat, row, 15)
            LoadField(_returnFlowFormat, row, 17)

            ' Empty formats get the localised defaults, so a MultiPsi definition always starts
            ' with a period and flow format to show.
            If String.IsNullOrEmpty(_periodFormat.Value) Then _periodFormat.Value = Localisation.ResourceManager.GetCaption("DefPeriodFormat")
            If String.IsNullOrEmpty(_returnFlowFormat.Value) Then _returnFlowFormat.Value = Localisation.ResourceManager.GetCaption("DefFlowFormat")
        Else
            'The following fields do not have to be saved, since they only apply to MultiPsi types 
            _declarant = Nothing
            _returnPeriod = Nothing
            _returnFlow = Nothing
            _periodFormat = Nothing
            _returnFlowFormat = Nothing
        End If

        ' Only text files use a delimiter; every other file type is stored with a tab, so the
        ' text-type derivation below yields "Tab".
        If Not _fileType.Value = FileSystem.FileType.Text.ToString() Then 'NOT ImportFileType.Text
            _delimiter.Value = ControlChars.Tab
        End If

        ' A loaded import type is locked, so an existing definition keeps its type.
        If Not String.IsNullOrEmpty(_importType.Value) Then
            _importType.Enabled = False
        End If

        ' Derives TextType from the delimiter: a tab gives "Tab", an empty value gives "Fixed",
        ' and any other character such as ";" gives "Delimited".
        If _delimiter.Value = ControlChars.Tab Then
            _textType.Value = "Tab"
        ElseIf String.IsNullOrEmpty(_delimiter.Value) Then
            _textType.Value = "Fixed"
        Else
            _textType.Value = "Delimited"
        End If

        'Used Fields
        ConfigureAdapter(KeyField.Value)
        ' The previous contents are cleared before loading, so reloading a record never mixes the
        ' used fields of two definitions.
        _usedFieldsData.Clear()
        _usedFieldsDataAdapter.FillSchema(_usedFieldsData, SchemaType.Mapped) 'Load Schema
        _usedFieldsDataAdapter.Fill(_usedFieldsData)
        ' Column 1 is FieldName in the select built by ConfigureAdapter; each name is passed on so
        ' the MultiPsi flags match the file's columns, and names other than the three MultiPsi
        ' ones are ignored there.
        For Each element As DataRow In _usedFieldsData.Tables(0).Rows
            SetMultiPsiFieldUsage(element(1).ToString(), True)
        Next

        '## Set/clear template flag
        _isTemplate = (Not row.IsNull(1) AndAlso CBool(row(1)))

        '## Lock the key of a template and show its description through the formatter
        If _isTemplate Then
            ' Column 1 of the definition row holds the template flag, with DBNull read as False; a
            ' template's key is locked and its description is replaced by the text returned from
            ' Formatters.LookupImportDescription.
            KeyField.Enabled = False
            _description.Value = Formatters.LookupImportDescription(_description.Value)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Records whether the file supplies the Declarant, ReturnPeriod or ReturnFlow column and marks
    ''' the related fields as Influenced so their validators run again; any other field name changes
    ''' nothing. Fields already set to Nothing on load are skipped.
    ''' </summary>
    Public Sub SetMultiPsiFieldUsage(ByVal fieldName As String, ByVal included As Boolean)
        Select Case fieldName
            Case "Declarant"
                _declarantFieldIncluded = included
                If Not (_declarant Is Nothing) Then _declarant.Influenced = True
            Case "ReturnPeriod"
                _periodFieldIncluded = included
                If Not (_returnPeriod Is Nothing) Then _returnPeriod.Influenced = True
                If Not (_periodFormat Is Nothing) Then _periodFormat.Influenced = True
            Case "ReturnFlow"
                _flowFieldIncluded = included
                If Not (_returnFlow Is Nothing) Then _returnFlow.Influenced = True
                If Not (_returnFlowFormat Is Nothing) Then _returnFlowFormat.Influenced = True
        End Select
    End Sub


    ''' <summary>
    ''' Writes the record back in the same column layout OnLoadDataRow reads, then saves the
    ''' used-field rows through the adapter configured at load time.
    ''' </summary>
    Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
        ' Apostrophes in the key are stored as backticks; ValKeyField makes the same replacement
        ' before its duplicate check, so both compare the stored form.
        KeyField.Value = KeyField.Value.Replace("'", "`")
        ' For templates the base save is skipped, and later the used fields are not written
        ' either.
        If Not _isTemplate Then MyBase.OnSaveDataRow(row)
        SaveField(_fileType, row, 9)

        ' The description is written only when it differs from the lookup of the stored text, so a
        ' description shown through the formatter and left as shown does not overwrite the stored
        ' value.
        If _description.Value <> Formatters.LookupImportDescription(row(5)) Then
            SaveField(_description, row, 5)
        End If

        SaveField(_importType, row, 10)
        ' ValDelimiter hides the delimiter for the Tab and Fixed text types; it is made visible
        ' again right before it is written.
        _delimiter.Visible = True
        SaveField(_delimiter, row, 6)
        SaveField(_pathName, row, 3)
        SaveField(_tableName, row, 11)
        SaveField(_rowsToSkip, row, 7)
        SaveField(_containsPsiGC, row, 8)
        SaveField(_replaceDuplicates, row, 12)
        SaveField(_declarant, row, 13)
        SaveField(_returnPeriod, row, 14)
        SaveField(_returnFlow, row, 16)

        ' The period and flow formats hidden by ExDK1HideFormatsForIntraDK are likewise made
        ' visible before they are written.
        If ExDK1HideFormatsForIntraDK(Me) Then
            If _periodFormat IsNot Nothing Then _periodFormat.Visible = True
            If _returnFlowFormat IsNot Nothing Then _returnFlowFormat.Visible = True
        End If

        SaveField(_periodFormat, row, 15)
        SaveField(_returnFlowFormat, row, 17)

        ' Save UsedFields
        If Not _isTemplate Then

            ' Walks backwards because Delete can remove a newly added row from the collection at
            ' once, which would shift the indexes of rows not yet visited.
            For i As Integer = UsedFieldsTable.Rows.Count - 1 To 0 Step -1
                Dim usedFieldRow As DataRow = UsedFieldsTable.Rows(i)

                ' Rows already marked Deleted are left for the adapter Update to remove.
                If usedFieldRow.RowState <> DataRowState.Deleted Then
                    'Do normal saving process
                    'Change ImportName, if needed
                    If KeyField.Value <> OriginalKeyFieldValue Then
                        ' When the definition was renamed, each used-field row follows the new key
                        ' in its ImportName column.
                        usedFieldRow(3) = KeyField.Value
                    End If

                    ' Delete the mark as deleted field
                    If usedFieldRow(1).ToString().StartsWith("*", StringComparison.OrdinalIgnoreCase) Then
                        ' A field name beginning with "*" marks a used field to drop; Delete turns
                        ' it into a delete for Update, or removes it outright if it was never
                        ' saved.
                        usedFieldRow.Delete()
                    End If
                End If

            Next

            ' FieldValue is only an alias of FieldOrder in the select, not a column of
            ' ImportFields, so it is removed before the adapter writes the rows.
            If _usedFieldsData.Tables(0).Columns.Contains("FieldValue") Then _usedFieldsData.Tables(0).Columns.Remove("FieldValue")

            ' Sends the inserts, updates and deletes to ImportFields through the adapter last
            ' built by ConfigureAdapter.
            _usedFieldsDataAdapter.Update(_usedFieldsData)
        End If

        Return True
    End Function


    '## Implementation

    Private Sub SetupFields()
        ' Creates every field with its validator, limits and pick list; the validators read these
        ' fields through the record, so all must exist before AssignInfluenceLists and the first
        ' evaluation.
        Dim localisedBooleans() As String = {Localisation.Constants.Yes, Localisation.Constants.No}
        Dim localisedContainsPsiGC() As String = {Localisation.ResourceManager.GetCaption("PsiGoodsCode", "ContainsPsiGC"), Localisation.ResourceManager.GetCaption("CN8Code", "ContainsPsiGC")}

        'Key field
        KeyField.Validator = New ValKeyField()

        '## Standard string fields
        _description = New Validation.TextField("Description", Me)
        _description.MaxLength = 50

        'Controls the import
        _importType = New Validation.EnumField("ImportType", New ValImportType(), Me) : _importType.Mandatory = True
        ' The import-type pick list is built once per record from the enum, filtered by member
        ' state, feature flags and _adding.
        _importType.PickList = New Caching.Cache("ImportTypes")

        'RIM-1188
        With PsiContext
            ' These flags read OverallContext, while the feature flags in the cases below are read
            ' from PsiContext through the With block.
            Dim isDk As Boolean = (Context.OverallContext.MemberState = Culture.EU.MemberState.DK)
            'EXDK-1 only
            Dim isLu As Boolean = (Context.OverallContext.MemberState = Culture.EU.MemberState.LU)
            'EXLU-1 only
            Dim isEtsSe = (Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.SE)

            ' elementVisible starts True, so any enum value not named in a case below is listed.
            For Each currentImportType As CacheObjects.ImportType In System.Enum.GetValues(GetType(CacheObjects.ImportType))
                Dim elementVisible As Boolean = True

                Select Case currentImportType
                    Case CacheObjects.ImportType.Undefined
                        elementVisible = False

                    ' Ets is offered in DK, in LU, or in SE with ETS enabled, and then only if
                    ' PsiContext has ETS enabled or an existing definition is being edited; adding
                    ' in DK with ETS off hides it.
                    Case CacheObjects.ImportType.Ets
                        elementVisible = ((isDk OrElse isLu OrElse isEtsSe) _
                                          AndAlso (.EtsEnabled OrElse Not _adding))

                    Case CacheObjects.ImportType.Vies
                        elementVisible = (isDk AndAlso (.ViesEnabled OrElse Not _adding))

                    ' Line is offered when either the arrival or the dispatch category is set, or
                    ' when editing an existing definition.
                    Case CacheObjects.ImportType.Line
                        elementVisible = (( _
                            .CategoryArrival <> (IDEP.Types.ReturnCategory.Null) OrElse _
                            .CategoryDispatch <> (IDEP.Types.ReturnCategory.Null) OrElse _
                            (Not _adding)))

                    Case CacheObjects.ImportType.ProdCom
                        elementVisible = (isDk AndAlso (.ProdComEnabled OrElse Not _adding))

                    Case CacheObjects.ImportType.Combined
                        elementVisible = (isDk AndAlso ((.ViesEnabled OrElse .EtsEnabled) OrElse Not _adding))

                    Case CacheObjects.ImportType.TradePartner
                        elementVisible = Context.OverallContext.UsePsiPartners

                    ' These four types are always offered; Undefined is never offered.
                    Case CacheObjects.ImportType.PsiGoodsCode, CacheObjects.ImportType.ExchangeRate, CacheObjects.ImportType.Draft, CacheObjects.ImportType.MultiPsi
                        elementVisible = True

                    ' elementVisible keeps its starting value True here.
                    Case Else
                        'RIN-755 Do not remove cases that were created before and would otherwise get default value True
                        Debug.Print("Add code to set elementVisible = True")

                End Select

                If elementVisible Then
                    Dim elementName = currentImportType.ToString()
                    _importType.PickList.Add(elementName, Localisation.ResourceManager.GetCaption(elementName, "ImportType"))
                End If
            Next

            ' Entries are sorted by their localised caption, not by enum order.
            _importType.PickList.SortingColumn = Caching.CacheColumn.Description
        End With

        _importType.MaxLength = 16

        ' FileType's pick list is rebuilt by ValFileType, which adds dBase only for imports other
        ' than Draft.
        _fileType = New Validation.EnumField("FileType", New ValFileType(), Me) : _fileType.Mandatory = True
        _fileType.PickList = New Caching.Cache("FileTypes")

        _textType = New Validation.EnumField("TextType", New ValTextType(), Me)
        _textType.Mandatory = True

        _textType.PickList = New Caching.Cache("TextType")

        ' A single mandatory character; ValDelimiter decides its value and visibility from
        ' TextType.
        _delimiter = New Validation.TextField("Delimiter", Me)
        _delimiter.MaxLength = 1
        _delimiter.Mandatory = True
        _delimiter.Validator = New ValDelimiter()

        _containsPsiGC = New Validation.BooleanField("ContainsPsiGC", New ValContainsPsiGC(), Me, localisedContainsPsiGC)
        _containsPsiGC.Mandatory = True

        '## String fields whose value has to comply to a regular pattern

        'Memo which file to look for
        _pathName = New Validation.TextField("PathName", Me) : _pathName.MaxLength = Context.OverallContext.FieldLength("PathName")
        ' ValPathName checks the extension against the chosen file type.
        _pathName.Validator = New ValPathName()

        '## Tablename picklist
        _tableName = New Validation.EnumField("TableName", Me)
        _tableName.PickList = New Caching.Cache("TableNames")
        _tableName.Validator = New ValTableName()

        '## Other numeric fields
        _rowsToSkip = New Validation.NumberField("RowsToSkip", New ValRowsToSkip(), Me)
        ' Up to two digits, with zero allowed, so 0 to 99 rows.
        _rowsToSkip.MaxLength = 2
        _rowsToSkip.ZeroAllowed = True
        _rowsToSkip.Mandatory = True

        '## Boolean fields
        _replaceDuplicates = New Validation.BooleanField("ReplaceDuplicates", New ValReplaceDuplicates(), Me, localisedBooleans)
        _replaceDuplicates.Mandatory = True

        'MultiPsi
        _declarant = New Validation.EnumField("Declarant", New ValDeclarant(), Me)
        ' The fixed declarant, period and flow fields are optional, since the file may supply
        ' these values as columns instead.
        _declarant.Mandatory = False
        _declarant.MaxLength = 35
        _declarant.PickList = Context.OverallContext.CcDeclarants

        _returnPeriod = New Validation.EnumField("ReturnPeriod", New ValReturnPeriod(), Me)
        _returnPeriod.Mandatory = False
        _returnPeriod.MaxLength = 6
        _returnPeriod.PickList = Context.OverallContext.PeriodCache

        ' The format fields are mandatory by default, but their validators relax this while the
        ' value is empty.
        _periodFormat = New Validation.TextField("PeriodFormat", New ValPeriodFormat(), Me)
        _periodFormat.Mandatory = True
        _periodFormat.MaxLength = 10

        _returnFlow = New Validation.EnumField("ReturnFlow", New ValReturnFlow(), Me)
        _returnFlow.Mandatory = False
        _returnFlow.PickList = Context.OverallContext.LatestYearInfo.CcReturnFlow

        _returnFlowFormat = New Validation.TextField("ReturnFlowFormat", New ValReturnFlowFormat(), Me)
        _returnFlowFormat.Mandatory = True
        _returnFlowFormat.MaxLength = 3

    End Sub

    ''' <summary>
    ''' Each call names a driving field followed by the fields linked to it; validators below test
    ''' InfluencedBy or IsInfluencedBy against these same fields, for example ValFileType reacts to
    ''' a change of PathName.
    ''' </summary>
    Private Sub AssignInfluenceLists()
        Validation.Utility.AssignInfluenceList _
            (_importType, _fileType, _pathName, _textType, _replaceDuplicates, _declarant, _returnPeriod, _containsPsiGC, _periodFormat, _returnFlow, _returnFlowFormat)

        Validation.Utility.AssignInfluenceList _
            (_fileType, _pathName, _tableName, _textType, _delimiter, _rowsToSkip)

        Validation.Utility.AssignInfluenceList(_textType, _delimiter)

        Validation.Utility.AssignInfluenceList(_pathName, _tableName, _rowsToSkip, _fileType)
    End Sub

    ''' <summary>
    ''' Lets the nested ValImportType class raise the event, since an event can only be raised from
    ''' its declaring class.
    ''' </summary>
    Private Sub RaiseImportTypeChanged()
        RaiseEvent ImportTypeChanged(_importType)
    End Sub

    ''' <summary>
    ''' Builds the adapter for the used fields of one definition; the key is put in a SQL string
    ''' literal with each apostrophe doubled, so "O'Hara" becomes 'O''Hara'.
    ''' </summary>
    Private Sub ConfigureAdapter(ByVal keyFieldName As String)
        Dim importSqlStatement As String = "SELECT FieldOrder,FieldName,FieldLength,ImportName,FieldOrder as [FieldValue] FROM ImportFields WHERE ImportName = '" & If(keyFieldName, String.Empty).Replace("'", "''") & "'"

        ' Any adapter from an earlier load is disposed before the new one replaces it.
        If _usedFieldsDataAdapter IsNot Nothing Then _usedFieldsDataAdapter.Dispose()
        _usedFieldsDataAdapter = New Jalvedor.Database.PritalorDataAdapter(Context.OverallContext.Connection, importSqlStatement, "ImportFields")
    End Sub

    ''' <summary>
    ''' True only in DK for a key ending in "INTRA-DK" in any letter case; a Nothing key gives
    ''' False. Such keys hide the period and flow formats.
    ''' </summary>
    Private Shared Function ExDK1HideFormatsForIntraDK(ByVal mylist As ImportDefinitionRecord) As Boolean
        Return (Context.OverallContext.MemberState = Culture.EU.MemberState.DK AndAlso mylist.KeyField.Value IsNot Nothing AndAlso mylist.KeyField.Value.EndsWith("INTRA-DK", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' True only in LU for keys ending in the suffix this function tests, in any letter case; the
    ''' two format validators then disable their field.
    ''' </summary>
    Private Shared Function ExLU1DisableFormatsForNAVISION(ByVal mylist As ImportDefinitionRecord) As Boolean
        Return (Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso mylist.KeyField.Value IsNot Nothing AndAlso mylist.KeyField.Value.EndsWith("NAVISION", StringComparison.OrdinalIgnoreCase))
    End Function

    '## Field classes
    Private Class ValKeyField
        Inherits KeyFieldValidator

        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Templates skip normal key validation entirely; other keys are checked by the base
        ''' validator and then for duplicates.
        ''' </summary>
        Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
            Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

            ' The key is shown as the text from LookupImportName, and the saved HasChanges value
            ' is put back, so this display change alone does not mark the record as changed.
            If definitionRecord.IsTemplate Then
                Dim influence = field.InfluenceGroup.HasChanges
                'dont mess with larger string of translation templates...
                field.Value = Formatters.LookupImportName(field.Value)
                field.InfluenceGroup.HasChanges = influence

                ' The longer limit of 80 characters applies only to the template key shown through
                ' the formatter.
                field.MaxLength = 80

                field.IsValid = True
                field.IsEmpty = False
                Return
            End If

            MyBase.Evaluate(field)

            ' Renaming to an existing definition's key fails, while keeping the original key
            ' passes even though that key is in the cache.
            Dim keyValue As String = field.Value.Replace("'", "`")
            If Not (definitionRecord.OriginalKeyFieldValue = keyValue) AndAlso definitionRecord.KeyFieldCache.Contains(keyValue) Then
                field.IsValid = False
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Locks the import type of a saved definition and, for a new one, notifies listeners through
    ''' ImportTypeChanged.
    ''' </summary>
    Private Class ValImportType
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            MyBase.Evaluate(field)

            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                ' An original key value means the definition was loaded from the database.
                If Not String.IsNullOrEmpty(definitionRecord.OriginalKeyFieldValue) Then
                    .Enabled = False
                Else
                    definitionRecord.RaiseImportTypeChanged()
                End If

            End With
        End Sub

    End Class

    ''' <summary>
    ''' Sets the file type from the file named in PathName, sniffs the delimiter of text files, and
    ''' otherwise rebuilds the file-type pick list.
    ''' </summary>
    Private Class ValFileType
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                ' A template's file type is fixed and cannot be edited.
                If definitionRecord.IsTemplate Then
                    .Enabled = False
                End If

                'If the file exists, the filetype is deducted from it. 
                '(note that in a filerecord, you can set the pathname to a directory. 
                'I.e., files are usually imported from a specific directory)
                If (.InfluencedBy Is definitionRecord.PathName) AndAlso (definitionRecord.PathName.IsValid) Then
                    'The file of which we want to know the file type, can be empty here
                    Dim path As String = definitionRecord.PathName.Value
                    ' Only when PathName triggered this evaluation and is valid is the type
                    ' detected from the file; other results of FileTypeOfFile leave the value
                    ' unchanged.
                    If Not (definitionRecord.IsTemplate) Then 'template of particular type has type already
                        Dim ft As FileSystem.FileType = FileSystem.Utility.FileTypeOfFile(path)
                        Select Case ft
                            'If file exists, the filetype is deducted from it
                            Case FileSystem.FileType.Access, FileSystem.FileType.Excel
                                .Value = ft.ToString()
                            Case FileSystem.FileType.Text
                                .Value = ft.ToString()
                                ' Marking the delimiter empty lets the detection below run for the
                                ' new text file.
                                definitionRecord.Delimiter.IsEmpty = True
                        End Select
                    End If

                    'SDK-517
                    If .Value = FileSystem.FileType.Text.ToString() AndAlso (Not definitionRecord.IsTemplate) Then
                        ' Detection runs only for a non-template text definition with no delimiter
                        ' yet and an existing file; a directory path therefore keeps the current
                        ' delimiter.
                        If (definitionRecord.Delimiter.IsEmpty AndAlso File.Exists(path)) Then
                            Dim detectedDelimiter As String = DetermineDelimiter(path)
                            If (Not String.IsNullOrEmpty(detectedDelimiter)) Then
                                If detectedDelimiter = ControlChars.Tab Then
                                    definitionRecord.TextType.Value = "Tab"
                                Else
                                    definitionRecord.TextType.Value = "Delimited"
                                End If
                                definitionRecord.Delimiter.Value = detectedDelimiter
                            Else
                                definitionRecord.TextType.Value = "Fixed"
                                definitionRecord.Delimiter.Value = String.Empty
                            End If
                        End If
                    End If
                Else
                    ' A static list of filetypes is to be selected for - viz. access, excel, text, and dBase
                    'in accordance with DefineSources.doc
                    If .InfluencedBy IsNot field Then
                        ' When the evaluation was not triggered by this field itself, the static
                        ' list of Excel, Access, Text and, except for Draft imports, dBase is
                        ' rebuilt.
                        .PickList.Clear()
                        .PickList.Add("Excel", "Excel")
                        .PickList.Add("Access", "Access")
                        .PickList.Add("Text", "Text")

                        If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.Draft Then
                            .PickList.Add("dBase", "dBase")
                        End If

                        ' Bumping LastUpdated before Refresh records that the pick-list contents
                        ' changed.
                        .PickList.LastUpdated = .PickList.LastUpdated + 1
                        .PickList.Refresh()
                    End If
                End If
            End With

            ' The base evaluation runs after the value and pick list are settled above.
            MyBase.Evaluate(field)
        End Sub

        ''' <summary>
        ''' Counts the candidate delimiters "|", ";", "," and tab over at most the first ten lines
        ''' and returns the most frequent one, or an empty string when none occurs or the file
        ''' cannot be read.
        ''' </summary>
        Private Shared Function DetermineDelimiter(ByVal path As String) As String
            ' RIM-1188 SDK-3017 correcting delimiter parsing logic which did not take into consideration tab delimiters
            Dim retVal As String = String.Empty

            Dim fs As FileStream = Nothing
            Dim sr As StreamReader = Nothing
            Try
                ' FileShare.ReadWrite lets the file be read even while another program has it open
                ' for writing.
                fs = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Encoding.Default is used unless a byte order mark is found, which the True
                ' argument lets the reader detect.
                sr = New StreamReader(fs, Encoding.Default, True)

                Const maxRowsRead As Integer = 10

                Dim possibleDelimiters As String = "|;," & ControlChars.Tab
                Dim possibleDelimitersChars() As Char = CType(possibleDelimiters.ToCharArray(), Char())
                Dim delimiterCount(possibleDelimiters.Length - 1) As Integer
                Dim rowsLeft As Integer = maxRowsRead
                Dim line As String
                Do While Not sr.EndOfStream
                    line = sr.ReadLine
                    ' Lines of three characters or fewer are not counted but still use up one of
                    ' the ten rows.
                    If ((Not (line) Is Nothing) AndAlso (line.Length > 3)) Then
                        Dim delimiterIndex As Integer = 0
                        delimiterIndex = line.IndexOfAny(possibleDelimitersChars, delimiterIndex)
                        While (delimiterIndex >= 0)
                            ' Every occurrence counts, quoted or not: "a;b;c" adds 2 to ";" and
                            ' "x,y" adds 1 to ",".
                            delimiterCount(possibleDelimiters.IndexOf(line.Substring(delimiterIndex, 1), StringComparison.OrdinalIgnoreCase)) += 1
                            delimiterIndex = line.IndexOfAny(possibleDelimitersChars, (delimiterIndex + 1))
                        End While
                    End If

                    ' Blank and short lines count against the limit too, so ten short header lines
                    ' give an empty result.
                    rowsLeft -= 1
                    If (rowsLeft <= 0) Then Exit Do
                Loop

                Dim maxCount As Integer = 0
                Dim i As Integer
                For i = 0 To delimiterCount.Length - 1
                    ' Only a strictly higher count wins, so ties go to the earlier candidate:
                    ' three "|" and three ";" give "|".
                    If (delimiterCount(i) > maxCount) Then
                        maxCount = delimiterCount(i)
                        retVal = possibleDelimiters.Substring(i, 1)
                    End If
                Next
            Catch ex As Exception
                ' Read errors are reported and, unless critical, swallowed, leaving the delimiter
                ' empty so the caller picks "Fixed".
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then Throw
            Finally
                ' Closes the reader and then the stream; each is checked for Nothing because the
                ' open may have failed before it was created.
                If sr IsNot Nothing Then sr.Close()
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try

            Return retVal
        End Function

    End Class

    ''' <summary>
    ''' Shows PathName once the import or file type is valid and checks that a file name's extension
    ''' fits the file type.
    ''' </summary>
    Private Class ValPathName
        Inherits Validation.TextValidator
        Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
            With DirectCast(field, Validation.TextField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                ' Without a valid file type, the path is optional and shown only when the import
                ' type is valid.
                If Not definitionRecord._fileType.IsValid Then
                    If definitionRecord.ImportType.IsValid Then
                        .Visible = True
                        .IsValid = True
                        .Mandatory = False
                        .IsEmpty = (.Value = String.Empty)
                    Else
                        .Visible = False
                    End If
                Else
                    .Visible = True

                    Dim uctext As String = .Value.ToUpper(CultureInfo.InvariantCulture)

                    ' Applies only when the fourth character from the end is a period: "BOOK.CSV"
                    ' with Excel chosen fails, "BOOK.XLS" passes, and a path without such an
                    ' extension, such as a directory, passes.
                    If (uctext.Length > 4) AndAlso (uctext.Substring(uctext.Length - 4, 1) = ".") AndAlso (((definitionRecord.FileTypeValue = FileSystem.FileType.Access) And (Not uctext.EndsWith(".MDB", StringComparison.OrdinalIgnoreCase))) Or ((definitionRecord.FileTypeValue = FileSystem.FileType.Excel) And (Not uctext.EndsWith(".XLS", StringComparison.OrdinalIgnoreCase)))) Then
                        'if filename must contain specific DB extension, and there is period, then extension must match (simplified from checking physical file)
                        .Mandatory = True
                        .IsEmpty = False
                        .IsValid = False
                    Else
                        ' Any accepted path is optional; an empty value is reported as empty
                        ' rather than invalid.
                        .IsValid = True
                        .Mandatory = False
                        .IsEmpty = String.IsNullOrEmpty(.Value)
                    End If
                End If
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Shows TableName only when a valid, visible path names an existing Access or Excel file, and
    ''' fills or derives its value.
    ''' </summary>
    Private Class ValTableName
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                ' Tree behavior for Visibility:
                '
                ' If the path name is empty, the field is invisible
                ' If the file does not physically exist, the field is invisible
                ' If the filetype is excel, the field is visible
                ' If the filetype is neither excel nor access, the field is invisible
                ' For dbase files, the table name would be the filename
                If definitionRecord.PathName.IsEmpty Then
                    .Visible = False
                ElseIf Not definitionRecord.PathName.IsValid Then
                    .Visible = False
                ElseIf Not File.Exists(definitionRecord.PathName.Value) Then
                    .Visible = False
                ElseIf definitionRecord.PathName.Visible = False Then
                    .Visible = False
                Else
                    ' Reached only when PathName names an existing file and is visible; Draft
                    ' imports never show a table name.
                    If definitionRecord.ImportTypeValue = CacheObjects.ImportType.Draft Then
                        .Visible = False
                    ElseIf (definitionRecord.FileTypeValue = FileSystem.FileType.Access) Or (definitionRecord.FileTypeValue = FileSystem.FileType.Excel) Then
                        .Visible = True
                        ' The table list is reloaded only when the key or path triggered this
                        ' evaluation or the record forces evaluation, not on every evaluation.
                        If (.IsInfluencedBy(definitionRecord.KeyField)) Or (.IsInfluencedBy(definitionRecord.PathName)) Or (definitionRecord.ForcedEvaluation) Then

                            'RIM-2593: ODBC table name may change its case based on the naming convention
                            Utility.FillTableNameCache(definitionRecord.TableName, definitionRecord.PathName.Value, definitionRecord.FileTypeValue, Convert.ToInt16(definitionRecord.RowsToSkip.Value))

                            'Autofill single database tables
                            If Not (definitionRecord.TableName Is Nothing) Then
                                If Not (definitionRecord.TableName.PickList Is Nothing) Then
                                    ' When the file holds exactly one table, it is selected
                                    ' without user input.
                                    If (definitionRecord.TableName.PickList.Count = 1) Then
                                        definitionRecord.TableName.Value = definitionRecord.TableName.PickList.GetByIndex(0).Key
                                    End If
                                End If
                            End If
                        End If
                    ElseIf definitionRecord.FileTypeValue = FileSystem.FileType.dBase Then
                        ' For dBase the table name is the file name cut to eight characters, so
                        ' "INVENTORYLIST.dbf" gives "INVENTOR"; HasChanges is restored so this
                        ' derived value alone does not mark the record as changed.
                        Dim hadChanges As Boolean = definitionRecord.HasChanges
                        .Value = System.IO.Path.GetFileNameWithoutExtension(definitionRecord.PathName.Value)

                        If (.Value.Length > 8) Then
                            .Value = .Value.Substring(0, 8)
                        End If
                        definitionRecord.HasChanges = hadChanges
                        .Visible = False
                    Else
                        .Visible = False
                    End If
                End If
            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' ReplaceDuplicates is shown only for the ExchangeRate, PsiGoodsCode and TradePartner import
    ''' types.
    ''' </summary>
    Private Class ValReplaceDuplicates
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If Not definitionRecord.ImportType.IsValid Then
                    .Visible = False
                Else
                    ' The types named here do not overlap those for which OnLoadDataRow drops the
                    ' field.
                    If definitionRecord.ImportTypeValue = CacheObjects.ImportType.ExchangeRate Or definitionRecord.ImportTypeValue = CacheObjects.ImportType.PsiGoodsCode Or definitionRecord.ImportTypeValue = CacheObjects.ImportType.TradePartner Then
                        .Visible = True
                    Else
                        .Visible = False
                    End If
                End If
            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the text-type choice only for text files of a valid import type and rebuilds its pick
    ''' list when needed.
    ''' </summary>
    Private Class ValTextType
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With CType(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.IsTemplate Then
                    .Enabled = False
                End If

                If definitionRecord.ImportType.IsValid And definitionRecord.FileTypeValue = FileSystem.FileType.Text Then
                    .Visible = True

                    ' The list is rebuilt on the first evaluation, when nothing triggered it, or
                    ' when the import or file type changed.
                    If ((.InfluencedBy Is Nothing) Or (.IsInfluencedBy(definitionRecord.ImportType)) Or (.IsInfluencedBy(definitionRecord.FileType))) Then
                        With .PickList
                            .Clear()

                            .Add("Tab", Localisation.ResourceManager.GetCaption("Tab", "TextType"))
                            .Add("Delimited", Localisation.ResourceManager.GetCaption("Delimited", "TextType"))

                            ' Draft imports offer only Tab and Delimited, and a value of "Fixed"
                            ' is switched to "Delimited".
                            If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.Draft Then
                                .Add("Fixed", Localisation.ResourceManager.GetCaption("Fixed", "TextType"))
                            Else
                                'RIN-755 Only Tab and Delimited Textypes are available for DraftTOR 
                                'Ensure Textype is switched to Delimited, if it has been selected as Fixed formerly
                                If (field.Value = "Fixed") Then
                                    field.Value = "Delimited"
                                End If
                            End If

                            .LastUpdated = .LastUpdated + 1
                            .Refresh()
                        End With
                    End If
                Else
                    .Visible = False
                End If
            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the delimiter in step with TextType: fixed for Tab and Fixed, entered by the user for
    ''' Delimited.
    ''' </summary>
    Private Class ValDelimiter
        Inherits Validation.TextValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
            With DirectCast(field, Validation.TextField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.IsTemplate Then
                    .Enabled = False
                End If

                If Not definitionRecord.TextType.Visible Then
                    .Visible = False
                Else
                    ' A tab or an empty value is set here and the field hidden, matching the
                    ' derivation in OnLoadDataRow.
                    If definitionRecord.TextType.Value = "Tab" Then
                        .Value = ControlChars.Tab
                        .Visible = False
                    ElseIf definitionRecord.TextType.Value = "Fixed" Then
                        .Value = ""
                        .Visible = False
                    Else
                        ' A tab left over from the Tab type is cleared, so the user must enter a
                        ' visible character for Delimited.
                        .Visible = True

                        'Just for clarity, do not show tabs
                        If .Value = ControlChars.Tab Then .Value = ""
                    End If
                End If
            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Shows ContainsPsiGC only for the Line, Ets and Vies import types of a valid import type.
    ''' </summary>
    Private Class ValContainsPsiGC
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)
                'RIN-755 Display 'ContainsPsigc for selected importtype only- For other importtypes the field should be invisible
                If definitionRecord.ImportType.IsValid Then
                    Select Case definitionRecord.ImportTypeValue
                        Case CacheObjects.ImportType.Line, _
                            CacheObjects.ImportType.Ets, _
                            CacheObjects.ImportType.Vies
                            .Visible = True
                        Case Else
                            .Visible = False
                    End Select
                Else
                    .Visible = False
                End If

            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the fixed declarant only for MultiPsi imports whose file has no Declarant column.
    ''' </summary>
    Private Class ValDeclarant
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.MultiPsi Then
                    .Visible = False
                Else
                    ' If the file supplies the declarant column, no fixed value is asked for.
                    .Visible = Not (definitionRecord._declarantFieldIncluded)
                End If

                MyBase.Evaluate(field)
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Shows the fixed return period only for MultiPsi imports whose file has no ReturnPeriod
    ''' column.
    ''' </summary>
    Private Class ValReturnPeriod
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.MultiPsi Then
                    .Visible = False
                Else
                    .Visible = Not definitionRecord._periodFieldIncluded
                End If

                MyBase.Evaluate(field)
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Shows the period format only for MultiPsi imports whose file has a ReturnPeriod column,
    ''' except for DK keys ending in "INTRA-DK".
    ''' </summary>
    Private Class ValPeriodFormat
        Inherits Validation.TextValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
            With DirectCast(field, Validation.TextField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.MultiPsi Then
                    .Visible = False
                ElseIf Not definitionRecord._periodFieldIncluded OrElse ExDK1HideFormatsForIntraDK(definitionRecord) Then
                    .Visible = False
                Else
                    .Visible = True
                    ' An empty format is accepted as valid and optional; a non-empty one must pass
                    ' Utility.CheckPeriodFormat.
                    If String.IsNullOrEmpty(.Value) Then
                        .Mandatory = False
                        .IsValid = True
                        .IsEmpty = False
                    Else
                        .Mandatory = True
                        .IsEmpty = False
                        .IsValid = Utility.CheckPeriodFormat(.Value)
                    End If

                    ' The format stays visible but cannot be edited for the keys this function
                    ' matches.
                    If ExLU1DisableFormatsForNAVISION(definitionRecord) Then
                        .Enabled = False
                    End If
                End If

            End With
        End Sub
    End Class

    ''' <summary>
    ''' Hides RowsToSkip when FileType is hidden or invalid, for Access files and for Draft imports;
    ''' otherwise it is shown.
    ''' </summary>
    Private Class ValRowsToSkip
        Inherits Validation.NumberValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)
            With DirectCast(field, Validation.NumberField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If Not definitionRecord.FileType.Visible Then
                    .Visible = False
                ElseIf Not definitionRecord.FileType.IsValid Then
                    .Visible = False
                ElseIf definitionRecord.FileTypeValue = FileSystem.FileType.Access Then
                    .Visible = False
                ElseIf definitionRecord.ImportTypeValue = CacheObjects.ImportType.Draft Then
                    .Visible = False
                Else
                    .Visible = True
                End If
            End With
            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the fixed return flow only for MultiPsi imports whose file has no ReturnFlow column.
    ''' </summary>
    Private Class ValReturnFlow
        Inherits Validation.EnumValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
            With DirectCast(field, Validation.EnumField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.MultiPsi Then
                    .Visible = False
                Else
                    .Visible = Not definitionRecord._flowFieldIncluded
                End If

            End With

            MyBase.Evaluate(field)
        End Sub
    End Class

    ''' <summary>
    ''' Mirrors ValPeriodFormat for the flow format, using the ReturnFlow column flag and
    ''' Utility.CheckFlowFormat.
    ''' </summary>
    Private Class ValReturnFlowFormat
        Inherits Validation.TextValidator

        Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
            With DirectCast(field, Validation.TextField)
                Dim definitionRecord As ImportDefinitionRecord = DirectCast(field.InfluenceGroup, ImportDefinitionRecord)

                If definitionRecord.ImportTypeValue <> CacheObjects.ImportType.MultiPsi Then
                    .Visible = False
                ElseIf Not definitionRecord._flowFieldIncluded OrElse ExDK1HideFormatsForIntraDK(definitionRecord) Then
                    .Visible = False
                Else
                    .Visible = True

                    If String.IsNullOrEmpty(.Value) Then
                        .Mandatory = False
                        .IsValid = True
                        .IsEmpty = False
                    Else
                        .Mandatory = True
                        .IsEmpty = False
                        .IsValid = Utility.CheckFlowFormat(.Value)
                    End If
                    If ExLU1DisableFormatsForNAVISION(definitionRecord) Then
                        .Enabled = False
                    End If
                End If

            End With

            MyBase.Evaluate(field)
        End Sub

    End Class


End Class
End Namespace
