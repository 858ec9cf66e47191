' Collects and validates the choices of an import screen: which stored import definition to use,
' the source path or URL, a downloaded copy, the table to read and, for MultiPsi imports only, the
' declarant, return period and return flow. Each field has a nested validator whose Evaluate
' reruns when a field that influences it changes. ValImportName picks CurDefinition and the field
' order cache, and the other validators read both, mostly hiding themselves while no definition is
' chosen. SaveData then copies the user's entries, plus settings taken from CurDefinition, into a
' target definition.
Imports Validation
Imports IDEP.CacheObjects
Imports IDEP.Types
Imports System.IO
Imports System.Diagnostics
Imports Strings.Utility


Namespace IDEP.FieldSets

    ''' <summary>
    ''' Registered as the "Import" influence group; both DataRow hooks return False, so values leave
    ''' this class only through SaveData.
    ''' </summary>
    Public Class ImportRecord
        Inherits InfluenceGroup

        Private _importType As ImportType
        ''' <summary>
        ''' _declarant, _returnPeriod and _returnFlow are created only when the constructor gets
        ''' ImportType.MultiPsi; for other types they stay Nothing.
        ''' </summary>
        Private _importName, _tableName, _declarant, _returnPeriod, _returnFlow As EnumField
        Private _pathName, _periodFormat, _flowFormat As TextField
        ''' <summary>
        ''' Set and cleared by ValImportName each time ImportName is evaluated.
        ''' </summary>
        Private _curDefinition As ImportDefinitionCacheObject
        ''' <summary>
        ''' Replaced by ValImportName for each valid definition; the MultiPsi validators call
        ''' Contains on it to learn which values come from the file's own columns.
        ''' </summary>
        Private _ccFieldOrder As Caching.Cache
        Private _downLoadedFile As TextField
        ''' <summary>
        ''' Filled by ValPathName when the definition's path has the form "*.ext"; Nothing
        ''' otherwise.
        ''' </summary>
        Private _defaultExtension As String

        'The ImportDefinitionCacheObject that matches _importName
        Public Property CurDefinition() As ImportDefinitionCacheObject
            Get
                Return _curDefinition
            End Get
            Set(ByVal value As ImportDefinitionCacheObject)
                _curDefinition = value
            End Set
        End Property

        'The import field cache; see Import.Manager.GetFieldOrderCache
        'for more info.
        Public ReadOnly Property CcFieldOrder() As Caching.Cache
            Get
                Return _ccFieldOrder
            End Get
        End Property

        ''' <summary>
        ''' SetupFields must run first: AssignInfluenceLists links the field objects it creates.
        ''' </summary>
        Public Sub New(ByVal importType As ImportType)
            MyBase.New("Import")
            SetupFields(importType)
            AssignInfluenceLists()
        End Sub

        Public Property ImportType() As ImportType
            Get
                Return _importType
            End Get
            Set(ByVal Value As ImportType)
                ' The setter does not rebuild fields or the ImportName pick list; both were built
                ' for the type given to the constructor.
                _importType = Value
                'Force ImportName to be evaluated again.
                _importName.Influenced = True
            End Set
        End Property

        Public ReadOnly Property ImportName() As EnumField
            Get
                Return _importName
            End Get
        End Property

        Public ReadOnly Property PathName() As TextField
            Get
                Return _pathName
            End Get
        End Property

        Public ReadOnly Property TableName() As EnumField
            Get
                Return _tableName
            End Get
        End Property

        ''' <summary>
        ''' Exposes the declarant field under the name Psi.
        ''' </summary>
        Public ReadOnly Property Psi() As EnumField
            Get
                Return _declarant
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

        Public ReadOnly Property PeriodFormat() As TextField
            Get
                Return _periodFormat
            End Get
        End Property

        Public ReadOnly Property FlowFormat() As TextField
            Get
                Return _flowFormat
            End Get
        End Property

        Public ReadOnly Property DownloadedFile() As TextField
            Get
                Return _downLoadedFile
            End Get
        End Property

        ''' <summary>
        ''' Returning False means this group loads nothing from a data row.
        ''' </summary>
        Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean
            Return False
        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns False, and writes nothing, when the target is Nothing or no definition has been
        ''' chosen yet; otherwise fills the target and returns True.
        ''' </summary>
        Public Function SaveData(ByVal importDefinition As ImportDefinitionCacheObject) As Boolean
            If importDefinition Is Nothing Then
                Return False
            End If

            If _curDefinition Is Nothing Then
                Dim importName As String = If(_importName Is Nothing, "<empty>", _importName.Value)
                ' Trace.Fail reports through the registered trace listeners before the early
                ' return.
                Trace.Fail("ImportRecord.SaveData: No curDefinition; importName= " & importName)
                Return False
            End If

            importDefinition.ImportName = _importName.Value
            ' DownloadedFile is Mandatory only while PathName holds a valid URL (see
            ' ValDownLoadedFile), so the local copy's path is saved rather than the URL.
            If _downLoadedFile.Mandatory Then 'This is in the case of downloading from a web/ftp site
                importDefinition.PathName = _downLoadedFile.Value
            Else
                importDefinition.PathName = _pathName.Value
            End If

            Dim tableName As String = _tableName.Value
            ' When the pick list has entries, the saved name is the Description of the item keyed
            ' by the chosen value; with no matching item, or an empty list, the raw field value is
            ' kept.
            If _tableName.PickList IsNot Nothing AndAlso _tableName.PickList.Count > 0 Then
                Dim ci As Caching.CacheItem = _tableName.PickList(_tableName.Value)
                If ci IsNot Nothing Then tableName = ci.Description Else tableName = _tableName.Value
            End If
            importDefinition.TableName = tableName
            importDefinition.ImportType = _importType
            ' File layout settings are taken from the selected definition, not from any field on
            ' this screen.
            importDefinition.IsTemplate = _curDefinition.IsTemplate
            importDefinition.ContainsPsiGC = _curDefinition.ContainsPsiGC
            importDefinition.FileType = _curDefinition.FileType
            importDefinition.Description = _curDefinition.Description
            importDefinition.Delimiter = _curDefinition.Delimiter
            importDefinition.RowsToSkip = _curDefinition.RowsToSkip
            importDefinition.ReplaceCorrectDuplicates = _curDefinition.ReplaceCorrectDuplicates
            ' The guard is required: outside MultiPsi the declarant, period and flow fields are
            ' Nothing.
            If Me.ImportType = ImportType.MultiPsi Then
                importDefinition.Psi = Me._declarant.Value
                importDefinition.ReturnPeriod = Me._returnPeriod.Value
                importDefinition.ReturnFlow = Me._returnFlow.Value
                importDefinition.ReturnPeriodFormat = _curDefinition.ReturnPeriodFormat
                importDefinition.ReturnFlowFormat = _curDefinition.ReturnFlowFormat
            End If

            Return True
        End Function
#Region "UI support"
        Private Sub SetupFields(ByVal importType As ImportType)
            ' Must be set before LoadImportNameCache, which filters definitions by Me.ImportType.
            _importType = importType

            'Specify the items to display in the "Import Name" list
            _importName = New EnumField("ImportName", New ValImportName, Me)
            _importName.Mandatory = True
            _importName.MaxLength = 20
            LoadImportNameCache()

            _pathName = New TextField("PathName", New ValPathName, Me)
            _pathName.MaxLength = Context.OverallContext.FieldLength("PathName")
            _pathName.Mandatory = True
            _downLoadedFile = New TextField("DownLoadedFile", New ValDownLoadedFile, Me)
            _pathName.MaxLength = Context.OverallContext.FieldLength("PathName")
            _pathName.Mandatory = True
            _tableName = New EnumField("TableName", New ValTableName, Me)
            ' Starts empty; FillTableNameCache fills it from the chosen file in ValPathName and
            ' from the downloaded copy in ValTableName.
            _tableName.PickList = New Caching.Cache("TableNames")
            _tableName.Mandatory = True
            If Me.ImportType = ImportType.MultiPsi Then
                _declarant = New EnumField("Declarant", New ValDeclarant, Me)
                _declarant.Mandatory = True

                _returnPeriod = New EnumField("ReturnPeriod", New ValReturnPeriod, Me)
                _returnPeriod.Mandatory = True
                _returnPeriod.MaxLength = 20

                _returnFlow = New EnumField("ReturnFlow", New ValReturnFlow, Me)
                _returnFlow.Mandatory = True
                ' The three pick lists come from caches shared through the overall context, not
                ' from the chosen definition.
                _declarant.PickList = Context.OverallContext.CcDeclarants
                _returnPeriod.PickList = Context.OverallContext.PeriodCache
                _returnFlow.PickList = Context.OverallContext.LatestYearInfo.CcReturnFlow

                _periodFormat = New TextField("PeriodFormat", New ValPeriodFormat, Me)
                _periodFormat.Mandatory = True
                _flowFormat = New TextField("FlowFormat", New ValFlowFormat, Me)
                _flowFormat.Mandatory = True
            End If
        End Sub

        ''' <summary>
        ''' In each call the first field is the one the validators test with IsInfluencedBy:
        ''' ImportName reaches every other field, PathName reaches TableName and DownloadedFile, and
        ''' DownloadedFile reaches TableName.
        ''' </summary>
        Private Sub AssignInfluenceLists()
            Validation.Utility.AssignInfluenceList(_importName, _pathName, _tableName, _returnPeriod, _
                                        _declarant, _returnFlow, _periodFormat, _flowFormat, _
                                        _downLoadedFile)
            Validation.Utility.AssignInfluenceList(_pathName, _tableName, _downLoadedFile)
            Validation.Utility.AssignInfluenceList(_downLoadedFile, _tableName)
        End Sub

        ''' <summary>
        ''' Rebuilds the ImportName list with only the definitions that fit this record's import
        ''' type, keyed by definition name.
        ''' </summary>
        Private Sub LoadImportNameCache()
            _importName.PickList = New Caching.Cache("ImportDefinitions")
            Dim cio As ImportDefinitionCacheObject
            For Each ci As Caching.CacheItem In Context.OverallContext.CcImportDefinitions
                cio = CType(ci.Obj, ImportDefinitionCacheObject)
                ' The first Case keeps a definition of the same type. For Line, Ets or Vies a
                ' Combined definition is kept too. Example: Me.ImportType Line with a Combined
                ' definition fails the first Case, matches the second and is kept; an Ets
                ' definition also matches the second but is skipped by the Continue.
                Select Case Me.ImportType
                    Case cio.ImportType
                        'OK, continue
                    Case CacheObjects.ImportType.Line, CacheObjects.ImportType.Ets, CacheObjects.ImportType.Vies
                        'A combined definition also serves these import types
                        If cio.ImportType <> CacheObjects.ImportType.Combined Then Continue For
                    Case Else
                        Continue For
                End Select
                ' The display text is the file type name; Text files get a delimiter label: empty
                ' gives " (SDF)", a tab " (TAB)" and anything else " (CSV)", so a comma-delimited
                ' Text definition reads "Text (CSV)".
                Dim desc As String = cio.FileType.ToString
                If cio.FileType = FileSystem.FileType.Text Then
                    Select Case CType(cio, ImportDefinitionCacheObject).Delimiter
                        Case String.Empty
                            desc &= " (SDF)"
                        Case vbTab
                            desc &= " (TAB)"
                        Case Else
                            desc &= " (CSV)"
                    End Select
                End If

                'Set the ItemData field to ImportName; this field is used to
                'lookup the full import definition. This UI field is then
                'populated in a later step (bind.UiToObject) via index.
                If cio.Description.Length Then desc &= "  -  " & Formatters.LookupImportDescription(cio.Description)

                _importName.PickList.Add(CType(ci.Obj, ImportDefinitionCacheObject).ImportName, Formatters.LookupImportName(cio.ImportName), desc)
            Next
            ' With exactly one matching definition it is selected without user action.
            _importName.SelectIfOnlyOneItem()
        End Sub
#End Region

        Public ReadOnly Property DefaultExtension() As String
            Get
                Return _defaultExtension
            End Get
        End Property

        Private Shared Function IsvalidUrl(ByVal value As String) As Boolean

            If Not value.StartsWith("http://", System.StringComparison.OrdinalIgnoreCase) AndAlso Not value.StartsWith("ftp://", System.StringComparison.OrdinalIgnoreCase) Then Return False
            If Strings.Utility.AfterFirst(value, "://").IndexOf("/", System.StringComparison.OrdinalIgnoreCase) > 0 AndAlso Not value.EndsWith("/", System.StringComparison.OrdinalIgnoreCase) Then Return True
            Return False
        End Function

#Region "Validators"
        Private Class ValImportName
            Inherits EnumValidator

            ''' <summary>
            ''' The base check runs first; only a valid choice is looked up in CcImportDefinitions,
            ''' whose key is the definition name stored in the pick list.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                Dim dom As ImportRecord = CType(field.InfluenceGroup, ImportRecord)
                MyBase.Evaluate(field)
                If field.IsValid Then
                    Dim ci As Caching.CacheItem = Context.OverallContext.CcImportDefinitions(field.Value)
                    dom.CurDefinition = CType(ci.Obj, ImportDefinitionCacheObject)
                    dom._ccFieldOrder = Import.Manager.GetFieldOrderCache(dom.CurDefinition.ImportName)
                Else
                    ' _ccFieldOrder keeps its previous cache here, but the other validators test
                    ' CurDefinition before reading it.
                    dom.CurDefinition = Nothing
                End If
            End Sub
        End Class

        Private Class ValPathName
            Inherits TextValidator

            ''' <summary>
            ''' Hides itself with no definition, proposes a default path from the definition, then
            ''' checks the value according to the definition's file type.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                With CType(field, TextField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)

                    'If CurDefinition is nothing, then the file type hasn't been selected;
                    'hide this field.
                    If dom.CurDefinition Is Nothing Then
                        .Visible = False
                        Return
                    Else
                        .Visible = True
                    End If

                    'Set a default if the field is empty or if the user
                    'just "returned" to this view.
                    If .IsInfluencedBy(dom.ImportName) OrElse .InfluencedBy Is Nothing Then
                        dom._defaultExtension = Nothing
                        If dom.CurDefinition.PathName.StartsWith("*.", System.StringComparison.OrdinalIgnoreCase) Then
                            dom._defaultExtension = dom.CurDefinition.PathName.Substring(2)
                            .Value = String.Empty
                        ElseIf dom.CurDefinition.PathName.Contains("#") Then
                            .Value = Strings.Utility.BeforeFirst(dom.CurDefinition.PathName, "#") & "\"
                        Else
                            .Value = dom.CurDefinition.PathName
                        End If
                    End If

                    ' IsEmpty is recomputed from the value, whichever branch above ran.
                    .IsEmpty = String.IsNullOrEmpty(.Value)

                    Select Case dom.CurDefinition.FileType
                        ' For Text, a valid URL passes without any file check; an existing file
                        ' must pass CouldBeTextFile.
                        Case FileSystem.FileType.Text
                            If .IsEmpty Then
                                .IsValid = False
                            ElseIf IsvalidUrl(.Value) Then
                                .IsValid = True
                            ElseIf Not File.Exists(.Value) Then
                                'Display a more exact error message.
                                If IO.Directory.Exists(.Value) Then .IsEmpty = True
                                .IsValid = False
                                Return
                            Else
                                .IsValid = FileSystem.Utility.CouldBeTextFile(.Value)
                            End If
                        ' For other file types the file's detected type must equal the
                        ' definition's, and the file must yield at least one table for TableName
                        ' to count as valid.
                        Case Else
                            If .IsEmpty Then
                                .IsValid = False
                            ElseIf IsvalidUrl(.Value) Then
                                .IsValid = True
                            ElseIf Not File.Exists(.Value) Then
                                'Display a more exact error message.
                                If IO.Directory.Exists(.Value) Then .IsEmpty = True
                                .IsValid = False
                            Else
                                .IsValid = (dom.CurDefinition.FileType = FileSystem.Utility.FileTypeOfFile(.Value))
                                If .IsValid Then
                                    ' This is where the TableName pick list gets its entries for a
                                    ' local file.
                                    Utility.FillTableNameCache(dom.TableName, dom.PathName.Value, dom.CurDefinition.FileType, dom.CurDefinition.RowsToSkip)
                                    .IsValid = dom.TableName.PickList.Count > 0
                                End If

                                'If a new file or location is selected for import, then wipe out a
                                'downloaded file name; so later on selecting a table name will be selected
                                'from the given location and not the cach location.
                                If Not .InfluencedByOther Then dom.DownloadedFile.Value = ""
                            End If
                    End Select
                End With
            End Sub
        End Class

        Private Class ValDownLoadedFile
            Inherits TextValidator

            ''' <summary>
            ''' Mandatory is set before the base Evaluate so the base check uses the current
            ''' requirement; SaveData and ValTableName read the same flag.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                With CType(field, TextField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.PathName.IsValid AndAlso IsvalidUrl(dom.PathName.Value) Then
                        .Mandatory = True
                    Else
                        .Mandatory = False
                    End If
                End With
                MyBase.Evaluate(field)
            End Sub
        End Class

        Private Class ValTableName
            Inherits EnumValidator

            ''' <summary>
            ''' Restores the definition's table name on a new definition, or on a forced evaluation
            ''' driven by PathName, then decides visibility by file type.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                With CType(field, EnumField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.CurDefinition Is Nothing Then
                        .Visible = False
                    Else
                        If .IsInfluencedBy(dom.ImportName) OrElse _
                            (.IsInfluencedBy(dom.PathName) AndAlso dom.ForcedEvaluation) Then
                            .Value = dom.CurDefinition.TableName
                        End If
                        ' With a URL, the table list waits until the downloaded copy is valid.
                        If dom.DownloadedFile.Mandatory AndAlso Not dom.DownloadedFile.IsValid Then
                            .Visible = False
                        ElseIf Not dom.PathName.IsValid OrElse Not dom.PathName.Visible OrElse _
                          dom.ImportType = CacheObjects.ImportType.Draft Then
                            .Visible = False
                        ElseIf dom.CurDefinition.FileType = FileSystem.FileType.Access OrElse dom.CurDefinition.FileType = FileSystem.FileType.Excel Then
                            .Visible = True
                            If .IsInfluencedByAny(dom.ImportName, dom.PathName) Then dom.TableName.SelectIfOnlyOneItem()
                            If dom.DownloadedFile.IsValid AndAlso .IsInfluencedBy(dom.DownloadedFile) Then
                                Utility.FillTableNameCache(dom.TableName, dom.DownloadedFile.Value, dom.CurDefinition.FileType, dom.CurDefinition.RowsToSkip)
                                dom.TableName.SelectIfOnlyOneItem()
                            End If
                        ElseIf dom.CurDefinition.FileType = FileSystem.FileType.dBase Then
                            .Value = IO.Path.GetFileNameWithoutExtension(dom.PathName.Value)
                            If .Value.Length > 8 Then .Value = .Value.Substring(0, 8)
                            .Visible = False
                        Else
                            .Visible = False
                        End If
                    End If
                End With
                ' The base check runs in every branch, hidden or not.
                MyBase.Evaluate(field)
            End Sub
        End Class

        Private Class ValDeclarant
            Inherits EnumValidator

            ''' <summary>
            ''' Outside MultiPsi, or with no definition, the field is hidden and the base check
            ''' skipped; it is also hidden when the definition's field order has a "Declarant"
            ''' column.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                With CType(field, EnumField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.ImportType <> CacheObjects.ImportType.MultiPsi OrElse dom.CurDefinition Is Nothing Then
                        .Visible = False
                        Return
                    ElseIf dom.CcFieldOrder.Contains("Declarant") Then
                        .Visible = False
                    Else
                        .Visible = True

                        ' A single known declarant is filled in automatically; otherwise the
                        ' definition's Psi is proposed unless the field itself caused this
                        ' evaluation, so a user's choice is not overwritten.
                        If Context.OverallContext.CcDeclarants.Count = 1 Then
                            .Value = Context.OverallContext.CcDeclarants.GetByIndex(0).Key
                        ElseIf Not .IsInfluencedBy(field) Then
                            .Value = dom.CurDefinition.Psi
                        End If

                        MyBase.Evaluate(field)
                    End If
                End With
            End Sub
        End Class

        Private Class ValReturnPeriod
            Inherits EnumValidator

            ''' <summary>
            ''' Same pattern as ValDeclarant: hidden for other import types, with no definition, or
            ''' when the file supplies "ReturnPeriod".
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                With CType(field, EnumField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.ImportType <> CacheObjects.ImportType.MultiPsi OrElse dom.CurDefinition Is Nothing Then
                        .Visible = False
                        Return
                    Else
                        dom.CcFieldOrder.Contains("ReturnPeriod")
                    End If

                    If dom.CcFieldOrder.Contains("ReturnPeriod") Then
                        .Visible = False
                    Else
                        .Visible = True

                        ' The definition's period is proposed only when the change did not come
                        ' from this field.
                        If Not .IsInfluencedBy(field) Then .Value = dom.CurDefinition.ReturnPeriod

                        MyBase.Evaluate(field)
                    End If
                End With
            End Sub
        End Class

        Private Class ValReturnFlow
            Inherits EnumValidator

            ''' <summary>
            ''' Same pattern for the flow, keyed on the "ReturnFlow" column.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As EnumField)
                With CType(field, EnumField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.ImportType <> CacheObjects.ImportType.MultiPsi OrElse dom.CurDefinition Is Nothing Then
                        .Visible = False
                    ElseIf dom.CcFieldOrder.Contains("ReturnFlow") Then
                        .Visible = False
                    Else
                        .Visible = True
                        If Not .IsInfluencedBy(field) Then .Value = dom.CurDefinition.ReturnFlow
                        MyBase.Evaluate(field)
                        ' With Ets enabled and a field order that has "ServiceCode" but not
                        ' "GoodsCode", the flow is fixed to Arrival and hidden; this happens after
                        ' the base check.
                        If Context.OverallContext.EtsEnabled AndAlso dom.CcFieldOrder.Contains("ServiceCode") AndAlso Not dom.CcFieldOrder.Contains("GoodsCode") Then
                            .Value = TypeConverter.ToString(Types.ReturnFlow.Arrival)
                            .Visible = False
                        End If
                    End If
                End With
            End Sub
        End Class

        Private Class ValPeriodFormat
            Inherits TextValidator

            ''' <summary>
            ''' Shows the definition's period format read-only, and only when the period comes from
            ''' the file's "ReturnPeriod" column, the reverse of ValReturnPeriod's visibility.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                With CType(field, TextField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.ImportType <> CacheObjects.ImportType.MultiPsi OrElse dom.CurDefinition Is Nothing Then
                        .Visible = False
                    Else
                        .Enabled = False
                        .Visible = dom.CcFieldOrder.Contains("ReturnPeriod")
                        .Value = dom.CurDefinition.ReturnPeriodFormat
                    End If
                End With
                ' Runs for every import type, including the hidden case.
                MyBase.Evaluate(field)
            End Sub
        End Class

        Private Class ValFlowFormat
            Inherits TextValidator

            ''' <summary>
            ''' Mirrors ValPeriodFormat for the flow format, visible only when the file has a
            ''' "ReturnFlow" column.
            ''' </summary>
            Public Overrides Sub Evaluate(ByVal field As TextField)
                With CType(field, TextField)
                    Dim dom As ImportRecord = CType(.InfluenceGroup, ImportRecord)
                    If dom.ImportType <> CacheObjects.ImportType.MultiPsi OrElse dom.CurDefinition Is Nothing Then
                        .Visible = False
                    Else
                        .Enabled = False
                        .Visible = dom.CcFieldOrder.Contains("ReturnFlow")
                        .Value = dom.CurDefinition.ReturnFlowFormat
                    End If
                End With
                MyBase.Evaluate(field)
            End Sub
        End Class

#End Region
    End Class
End Namespace
