' Runs the detail form for a single return line. It builds the form's menu according to the mode.
' Before saving, it checks the line against min/max range alarms, looks in the database for an
' identical line and tests validity. It also moves between the lines shown in the owning list
' form's grid. A LineRecord created in the constructor is the actor's subject and every command
' reads or changes it. The grid is taken from the list form during initialisation and is then used
' for navigation and copying. Line models are loaded and stored through a short-lived
' LineModelListActor, and accepted range warnings can be written back to the MinMaxRanges table.
Imports EH
Imports ADODB
Imports IDEP.FieldSets
Imports IDEP.Views
Imports IDEP.Prompting
Imports Gui.Grid
Imports Jalvedor.Database
Imports ActorX
Imports ViewX

Namespace IDEP.Actors

    ' LineActor descriptor
    Public Class LineActor

        Inherits ActorBase

        ' Form name
        Public Const IdBase As String = "DetailLine"

        ' Constructor
        Public Sub New(ByVal psiContext As Context.PsiContext, ByVal headerContext As Context.HeaderContext)
            ' The form id starts from IdBase; MoveRecord later replaces it with an id computed
            ' from mode, return number and line number.
            MyBase.New(IdBase)
            _psiContext = psiContext
            myLineRecord = New FieldSets.LineRecord(headerContext, psiContext)
            Subject = myLineRecord
            ' Allowing invalid saves lets Save offer the user a choice to store a line that fails
            ' validation instead of blocking it.
            AllowSaveInvalid = True
            ' The duplicate-line lookup is enabled only when the resource set defines a
            ' "DuplicateLine" message, so that Save always has text to show for a match.
            _duplicateLineCheck = Localisation.ResourceManager.MessageExists("DuplicateLine")
            IconImage = MenuHandling.ImageIndex.LineDetails
        End Sub

        Public Sub New(ByVal psiContext As Context.PsiContext, ByVal headerContext As Context.HeaderContext, ByVal aggregated As Boolean)
            ' This overload ignores the flag's value and always builds an aggregated actor, opened
            ' under the "AggregatedLine" id with an extra argument to LineRecord.
            MyBase.New("AggregatedLine")
            _aggregated = True
            _psiContext = psiContext
            myLineRecord = New FieldSets.LineRecord(headerContext, psiContext, 1)
            Subject = myLineRecord
            ' Forcing Consult mode also shapes OnInitialise, which then offers no Copy, Model or
            ' Clear commands.
            Mode = ActorX.Mode.Consult 'Force line to Consult mode.
            _duplicateLineCheck = Localisation.ResourceManager.MessageExists("DuplicateLine")
            IconImage = MenuHandling.ImageIndex.LineDetails
        End Sub

        'Dispose
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Only managed references are released, and only when disposing is True; the base
            ' Dispose runs in Finally so that it is reached even when releasing the record fails.
            Try
                If disposing Then
                    'Dispose objects owned by this instance here...
                    If myLineRecord IsNot Nothing Then
                        ' The actor owns its LineRecord, so it disposes it here; other references
                        ' are only dropped.
                        myLineRecord.Dispose()
                        myLineRecord = Nothing
                    End If
                    _psiContext = Nothing
                    _grid = Nothing
                End If
            Catch ex As Exception
                EH.Handler.Report(ex)
                ' Non-critical errors are reported and swallowed; critical ones are wrapped in
                ' AppException and rethrown after the base Dispose in Finally has run.
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ' Properties
        Public ReadOnly Property LineRecord() As FieldSets.LineRecord
            Get
                Return myLineRecord
            End Get
        End Property

        ''' <summary>
        ''' True only for actors built with the three-argument constructor; OnUpdate uses it to
        ''' choose the window caption.
        ''' </summary>
        Public ReadOnly Property Aggregated() As Boolean
            Get
                Return _aggregated
            End Get
        End Property

        ' Initialisation
        Protected Overrides Sub OnInitialise()
            ' The If True blocks only narrow the scope of the local variables.
            If True Then 'Used to limit the scope of builder and form
                Dim builder As MenuHandling.MenuBuilder = Menu
                ' Copy (F6) is offered only while adding, because it copies the last grid row into
                ' the new line.
                If Mode = ActorX.Mode.Add Then
                    builder.Add("Copy", AddressOf CopyLine, MenuHandling.ImageIndex.Copy, System.Windows.Forms.Shortcut.F6)
                    builder.Separator()
                End If
                ' ETS returns never get the Model or SaveAs commands. Otherwise, editable modes
                ' get Model, SaveAs and Clear, and Consult gets SaveAs alone.
                Dim isETS As Boolean = myLineRecord.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS
                If Mode <> ActorX.Mode.Consult Then
                    If Not isETS Then
                        builder.Add("Model", AddressOf ApplyModel, MenuHandling.ImageIndex.LineModels, System.Windows.Forms.Shortcut.F9)
                        builder.Add("SaveAs", AddressOf SaveAsModel, MenuHandling.ImageIndex.SaveModel, System.Windows.Forms.Shortcut.F12)
                    End If
                    builder.Add("Clear", AddressOf ClearFields, MenuHandling.ImageIndex.Clear, System.Windows.Forms.Shortcut.F8)
                ElseIf Not isETS Then
                    builder.Add("SaveAs", AddressOf SaveAsModel, MenuHandling.ImageIndex.SaveModel, System.Windows.Forms.Shortcut.F12)
                End If
                ' Delete needs an existing line (not Add) and a list actor that is not itself in
                ' Consult mode.
                If Mode <> ActorX.Mode.Add AndAlso ListActor.Mode <> ActorX.Mode.Consult Then
                    builder.Separator()
                    builder.Add("Delete", AddressOf DeleteCurrent, MenuHandling.ImageIndex.Delete)
                End If
                builder = Nothing
            End If
            If True Then 'Limit the scope of listForm
                Dim listForm As ViewX.ListForm = ListView
                If listForm IsNot Nothing Then
                    ' The grid is captured here for MoveRecord and CopyLine. Without a list form
                    ' it stays Nothing and MoveRecord does nothing.
                    _grid = listForm.Grid
                    If Mode = ActorX.Mode.Add Then
                        ' In Add mode the list is moved to its last row, which CopyLine then
                        ' reads.
                        listForm.MoveLast()
                    End If
                    listForm = Nothing
                End If
            End If
        End Sub

        'Verifies that an identical line has not already been created 
        Private Function DuplicateLine() As Boolean
            ' Returns False, meaning "no duplicate", whenever the check is disabled, a key field
            ' is missing or hidden, or the lookup fails. A duplicate is therefore reported only on
            ' a positive database match.
            If Not _duplicateLineCheck Then
                Return False
            End If

            Dim template As String = Nothing
            Dim query As String = Nothing
            Dim selectionValue As Decimal
            Dim rs As Recordset = Nothing
            Try
                With myLineRecord
                    If .DeclarantReference Is Nothing OrElse Not .DeclarantReference.Visible OrElse .DeclarantReference.Value = String.Empty Then
                        Return False
                    End If
                    If .CN8Code Is Nothing OrElse Not .CN8Code.Visible Then
                        Return False
                    End If

                    template = "SELECT TOP 1 * FROM ReturnLines WHERE DeclarantReference= ? AND ReturnNumber={0} AND LineNumber<>{1} AND Cn8Code ='{2}' "
                    ' Invoice value is compared when visible, otherwise statistical value. With
                    ' neither visible, the check is skipped.
                    If .InvoiceValue IsNot Nothing AndAlso .InvoiceValue.Visible Then
                        template += "AND InvoiceValue={3} "
                        selectionValue = .InvoiceValue.Value
                    ElseIf .StatisticalValue IsNot Nothing AndAlso .StatisticalValue.Visible Then
                        template += "AND StatisticalValue={3} "
                        selectionValue = .StatisticalValue.Value
                    Else
                        Return False
                    End If

                    Dim cmd As Command
                    cmd = New Command
                    cmd.CommandType = CommandTypeEnum.adCmdText
                    cmd.ActiveConnection = _psiContext.Connection.AdoConnection
                    ' Invariant culture keeps the decimal separator as a dot in the SQL text.
                    ' Single quotes in the CN8 code are doubled so the literal stays well-formed.
                    query = String.Format(System.Globalization.CultureInfo.InvariantCulture, template, .ReturnNumber, .LineNumber, Replace(.CN8Code.Value, "'", "''"), selectionValue)
                    cmd.CommandText = query
                    ' The declarant reference is bound to the "?" placeholder as an input
                    ' parameter sized to the field's MaxLength.
                    cmd.Parameters.Append(cmd.CreateParameter("DeclarantReference", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, .DeclarantReference.MaxLength, .DeclarantReference.Value))
                    Dim recordsAffected As Object = System.Reflection.Missing.Value
                    Dim parameters As Object = System.Reflection.Missing.Value
                    ' A recordset that is not at EOF means at least one matching line exists (TOP
                    ' 1 limits it to one row).
                    rs = cmd.Execute(recordsAffected, parameters, -1)
                    If rs Is Nothing Then
                        Return False
                    ElseIf Not rs.EOF Then
                        Return True
                    End If
                    Return False
                End With

            Catch ex As Exception
                ' The template and value are passed to the report for context. Unless the error is
                ' critical, the check counts as "no duplicate".
                EH.Handler.Report(ex, template, selectionValue)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return False
            Finally
                ' The recordset is closed on every path, including the early Returns inside the
                ' With block.
                If rs IsNot Nothing Then
                    rs.Close()
                    rs = Nothing
                End If
            End Try

        End Function

        ' Commands
        Public Overrides Function Save() As Boolean

            ' messageText stays Nothing until a warning is added, and each later warning is joined
            ' with a line break. The later steps rely on that Nothing test to tell whether there
            ' was anything to show.
            Dim messageText As String = Nothing
            Dim rangeValues As ArrayList = New ArrayList
            If myLineRecord.HeaderContext.UseMinMaxRanges Then
                ' Ranges are checked only for min/max-enabled headers, and only when the line
                ' changed, no view exists, or the view already shows a message.
                If myLineRecord.HasChanges OrElse View Is Nothing OrElse View.Message <> String.Empty Then
                    If myLineRecord.CheckRanges(rangeValues) Then
                        For Each errorInfo As Object In rangeValues
                            Dim rb As FieldSets.DetailsRecord.ErrorInfo = CType(errorInfo, FieldSets.DetailsRecord.ErrorInfo)
                            If messageText IsNot Nothing Then
                                messageText += vbCrLf
                            End If
                            ' Each alarm text comes from the resource key made of the CheckType
                            ' name plus "Alarm". When the error carries values, they fill the
                            ' message's placeholders using the local culture.
                            Dim key As String = System.Enum.GetName(GetType(FieldSets.DetailsRecord.CheckType), rb.ErrorType) + "Alarm"
                            If rb.Values Is Nothing Then
                                messageText += Localisation.ResourceManager.GetMessage(key)
                            Else
                                messageText += String.Format(Culture.Settings.LocalCulture, Localisation.ResourceManager.GetMessage(key), rb.Values)
                            End If
                        Next errorInfo
                    End If
                End If
            End If

            ' A duplicate line adds its message to any range warnings gathered above.
            If DuplicateLine() Then
                If messageText IsNot Nothing Then
                    messageText += vbCrLf
                End If
                messageText += Localisation.ResourceManager.GetMessage("DuplicateLine")
            End If

            ' An invalid or user-forced-invalid line gets a confirm dialog naming the first field
            ' in error. Its buttons offer saving anyway or Cancel, and Cancel refocuses the form
            ' and aborts the save.
            If Not myLineRecord.IsValid OrElse myLineRecord.ForcedInvalid Then
                Dim fieldName As String = myLineRecord.FieldInError
                If messageText IsNot Nothing Then
                    ' Two leading line breaks put any gathered warnings below the field caption in
                    ' the dialog body.
                    messageText = vbCrLf & vbCrLf & messageText
                End If
                Dim caption As String
                ' Luxembourg ETS returns use balance-of-payments captions from GetBopCaption;
                ' every other case uses the normal field caption.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso Context.OverallContext.EtsEnabled AndAlso myLineRecord.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS Then
                    caption = GetBopCaption(fieldName, Name)
                Else
                    caption = Localisation.ResourceManager.GetCaption(fieldName, Name)
                End If
                If Not Localisation.Message.Confirm("InvalidForm", Localisation.ResourceManager.GetCaption("LineNumber") & ": " & myLineRecord.LineNumber, _
              New String() {Localisation.ResourceManager.GetCaptionUI("LimSaveAsError", Name), "@Cancel"}, _
              "   " & caption & messageText) Then
                    CType(View, IDEP.Views.LineDetails).SetFocus()
                    Return False
                End If
            ElseIf messageText IsNot Nothing Then
                ' A valid line with warnings asks a three-way question. Yes saves and stores the
                ' new ratios through UpdatePsiLimits. No aborts the save. The third button
                ' (returned as Cancel) saves but marks the line forced-invalid.
                Select Case Localisation.Message.Show(messageText & vbCrLf & Localisation.ResourceManager.GetMessage("AreYouSureOK"), _
                                  Localisation.ResourceManager.GetCaption("LineNumber") & ": " & myLineRecord.LineNumber, _
                                               MessageBoxIcon.Question, _
                                               MessageBoxButtons.YesNoCancel, MessageBoxDefaultButton.Button3, _
                                               New String() {"@Yes", "@No", "@LimNoButSave"})
                    Case System.Windows.Forms.DialogResult.Yes
                        UpdatePsiLimits(myLineRecord.CN8Code.Value, rangeValues)
                    Case System.Windows.Forms.DialogResult.No
                        Return False
                    Case System.Windows.Forms.DialogResult.Cancel
                        myLineRecord.ForcedInvalid = True
                End Select
            End If

            ' When the Boolean in column 3 of the stored row differs from the current validity,
            ' the line is flagged as changed so the base Save writes it. For example, stored True
            ' with IsValid False gives True Xor False = True.
            If CBool(DataRow(3)) Xor myLineRecord.IsValid Then
                myLineRecord.HasChanges = True
            End If

            ' HasChanges is captured before the base Save, which may clear it. Only a line that
            ' really changed starts a fresh blank line afterwards.
            Dim wasAdd As Boolean = myLineRecord.HasChanges
            If MyBase.Save() Then
                ' In Add mode the form stays open. It moves the list to the new last row, resets
                ' the record, creates a new blank data row and numbers the next line. Only a
                ' successful save outside Add mode returns True.
                If Mode = ActorX.Mode.Add Then
                    If wasAdd Then
                        ListView.MoveLast()
                        myLineRecord.Reset()
                        DataRow = NewRow() ' Create a new blank data row
                        NewLine()
                    End If
                    View.Show()
                Else
                    Return True
                End If
            End If

        End Function

        Private Function GetBopCaption(ByVal mnemonic As String, ByVal context As String) As String
            ' Origin country uses the "ETS" caption context. Invoice and statistical values use
            ' stock or transaction captions depending on the service-code state. Any "?" in the
            ' caption is replaced with the line's currency.
            Select Case mnemonic
                Case Common.FieldMaps.LineFields.OriginCountry.ToString
                    Return Localisation.ResourceManager.GetCaption(mnemonic, "ETS")
                Case Common.FieldMaps.LineFields.InvoiceValue.ToString
                    If myLineRecord.ServiceCode IsNot Nothing AndAlso myLineRecord.ServiceCode.Visible AndAlso myLineRecord.ServiceCodeState = FieldSets.LineRecord.eServiceCodeState.eStockCode Then
                        Return Localisation.ResourceManager.GetCaption("EtsStockAValue", context).Replace("?", myLineRecord.Currency.Value)
                    Else
                        Return Localisation.ResourceManager.GetCaption("EtsTransAValue", context).Replace("?", myLineRecord.Currency.Value)
                    End If
                Case Common.FieldMaps.LineFields.StatisticalValue.ToString
                    If myLineRecord.ServiceCode IsNot Nothing AndAlso myLineRecord.ServiceCode.Visible AndAlso myLineRecord.ServiceCodeState = FieldSets.LineRecord.eServiceCodeState.eStockCode Then
                        Return Localisation.ResourceManager.GetCaption("EtsStockDValue", context).Replace("?", myLineRecord.Currency.Value)
                    Else
                        Return Localisation.ResourceManager.GetCaption("EtsTransDValue", context).Replace("?", myLineRecord.Currency.Value)
                    End If
                Case Else
                    Return Localisation.ResourceManager.GetCaption(mnemonic, context)
            End Select
        End Function

        Private Sub UpdatePsiLimits(ByVal cn8Code As String, ByVal detectedRangeErrors As ArrayList)

            'Continue only if there exist other Limit types other than IvsSv
            If detectedRangeErrors.Count = 1 AndAlso CType(detectedRangeErrors.Item(0), FieldSets.DetailsRecord.ErrorInfo).ErrorType = FieldSets.DetailsRecord.CheckType.InvoiceVsStatistical Then
                Return
            End If

            Dim cmd As New PritalorCommand
            Dim columnName As String = Nothing
            Dim columnValue As String = Nothing
            Dim template As String = Nothing
            ' The quoted code is built once and reused in every statement below.
            Dim quotedCode As String = Replace(cn8Code, "'", "''")
            Try
                cmd.Connection = _psiContext.Connection

                template = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT CN8Code FROM MinMaxRanges WHERE CN8Code = '{0}'", quotedCode)
                cmd.CommandText = template

                ' A missing row is inserted first, so that the UPDATE statements that follow
                ' always have a row to change.
                If cmd.ExecuteScalar Is Nothing Then
                    ' The Limits Row does not exist so we insert a new Limits Row
                    cmd.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, "INSERT INTO MinMaxRanges(CN8Code) VALUES ('{0}')", _
                          quotedCode)
                    cmd.ExecuteNonQuery()
                End If

                template = "UPDATE MinMaxRanges SET {0} = {1} WHERE CN8Code = '{2}'"
                For Each errorInfo As Object In detectedRangeErrors
                    Dim rb As FieldSets.DetailsRecord.ErrorInfo = CType(errorInfo, FieldSets.DetailsRecord.ErrorInfo)
                    ' Each range error except invoice-versus-statistical writes to the column
                    ' named after its CheckType. The value is Values(0) divided by Values(1) with
                    ' six decimals, so 150 and 100 give "1.500000".
                    If rb.ErrorType <> FieldSets.DetailsRecord.CheckType.InvoiceVsStatistical Then
                        columnName = System.Enum.GetName(GetType(FieldSets.DetailsRecord.CheckType), rb.ErrorType)
                        columnValue = (CType(rb.Values(0), Decimal) / CType(rb.Values(1), Decimal)).ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture)
                        cmd.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, template, columnName, columnValue, quotedCode)
                        cmd.ExecuteNonQuery()
                    End If
                Next errorInfo
                ' The changed row gets the next sequence number: one more than the current
                ' maximum, or 1 when the table has none or only nulls.
                template = "SELECT Max(SequenceNumber) FROM MinMaxRanges"
                cmd.CommandText = template
                Dim Seq As Object
                Seq = cmd.ExecuteScalar
                Dim sequenceNumber As Integer
                If Seq Is Nothing OrElse Seq Is DBNull.Value Then
                    sequenceNumber = 1
                Else
                    sequenceNumber = CInt(Seq) + 1
                End If

                template = "UPDATE MinMaxRanges SET SequenceNumber = {0} WHERE CN8Code='{1}'"
                cmd.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, template, sequenceNumber, quotedCode)
                cmd.ExecuteNonQuery()

                ' Shared caches are refreshed so later range checks use the limits just written.
                Context.PsiContext.RefreshCaches()
            Catch ex As Exception
                ' Any database failure is rethrown with the statement template, value, column and
                ' code attached. The command is disposed in Finally in either case.
                Throw New AppException(ex, template, columnValue, columnName, cn8Code)
            Finally
                cmd.Dispose()
            End Try
        End Sub

        Private Function DeleteCurrent(ByVal sender As Object) As Boolean
            ' Deletion is refused while the list view has more than one user.
            If ListActor.View.Users > 1 Then
                Localisation.Message.ShowWarning("AlreadyInUse")
                Return False
            Else
                Dim actor As LineListActor = CType(ListActor, LineListActor)
                ' After a successful delete, NoMotion reloads the nearest remaining row or closes
                ' the form if none remain.
                If actor.DeleteCurrent(RowPosition) Then
                    MoveRecord(RecordMotion.NoMotion)
                End If
            End If
        End Function

        Private Function ClearFields(ByVal sender As Object) As Boolean
            myLineRecord.ClearFields()
            Return True
        End Function

        Private Function ApplyModel(ByVal sender As Object) As Boolean

            ' The model picker table follows the return flow: arrival uses the arrival models and
            ' any other flow uses the dispatch models. A Nothing pick means the user cancelled.
            Dim flow As Types.ReturnFlow = myLineRecord.HeaderContext.ReturnFlow
            Dim modelName As String
            If flow = Types.ReturnFlow.Arrival Then
                modelName = ListPicker.PickValue(PickTable.LineModelsArrival)
            Else
                modelName = ListPicker.PickValue(PickTable.LineModelsDispatch)
            End If

            If modelName Is Nothing Then
                Return False
            End If

            Dim lineModel As LineModelRecord = New LineModelRecord(myLineRecord.HeaderContext, True)
            Dim modelListActor As ListActor = New LineModelListActor(_psiContext)
            Dim fetched As Boolean
            modelListActor.Mode = ActorX.Mode.Consult
            ' The model is looked up by flow and name in Consult mode. When found, its fields are
            ' evaluated and copied into the line, and CopyNumericModelData decides whether numbers
            ' are copied too.
            If modelListActor.FindDataRecord(lineModel, True, Types.TypeConverter.ToString(flow), modelName) IsNot Nothing Then
                lineModel.EvaluateAll()
                myLineRecord.CopyFields(lineModel.LineRecord, Context.OverallContext.CopyNumericModelData)
                fetched = True
            End If
            ' Apply the Line Model to the form and update the Preview List
            myLineRecord.HasChanges = True
            modelListActor.Dispose()
            modelListActor = Nothing
            lineModel.Dispose()
            lineModel = Nothing
            Update()
            Return fetched

        End Function

        Private Function CopyLine(ByVal sender As Object) As Boolean
            Dim dataView As System.Data.DataView = _grid.DataView
            Dim gridCount As Integer = dataView.Count
            Dim lastRow As Integer = gridCount - 1
            ' An empty grid gives lastRow -1, so there is nothing to copy.
            If lastRow < 0 OrElse lastRow >= gridCount Then
                Return False
            Else
                Dim lastLine As Integer = myLineRecord.LineNumber
                ' The current line number is saved before the last grid row is loaded, because the
                ' load overwrites it. It is put back afterwards so the copy keeps the new line's
                ' number.
                myLineRecord.LoadDataRow(dataView(lastRow).Row)
                ' When free-variable fields exist, the formula name is cleared rather than carried
                ' over from the copied row. Numeric fields are always cleared.
                If myLineRecord.FreeVarValue IsNot Nothing OrElse myLineRecord.FreeVarEValue IsNot Nothing Then
                    If myLineRecord.FormulaName IsNot Nothing Then
                        myLineRecord.FormulaName.Value = Nothing
                    End If
                End If
                myLineRecord.ClearNumericFields()
                myLineRecord.LineNumber = lastLine
                Update()
                Return True
            End If
        End Function

        Private Function SaveAsModel(ByVal sender As Object) As Boolean
            ' ModelInformation supplies the model name and description as elements 0 and 1.
            ' Nothing or an empty name aborts.
            Dim fields As String() = Predefined.ModelInformation()
            If fields Is Nothing Then
                Return False
            End If
            Dim modelName As String = fields(0)
            Dim description As String = fields(1)
            If modelName Is Nothing OrElse modelName.Length = 0 Then
                Return False
            End If
            Dim flow As Types.ReturnFlow = myLineRecord.HeaderContext.ReturnFlow
            Dim exists As Boolean
            ' Existence is checked against the cached model names for the line's flow. An existing
            ' name needs an explicit Overwrite confirmation.
            If flow = Types.ReturnFlow.Arrival Then
                exists = _psiContext.CcLineModelsArrival.Contains(modelName)
            Else
                exists = _psiContext.CcLineModelsDispatch.Contains(modelName)
            End If
            If exists AndAlso Not Localisation.Message.Confirm("ValueAlreadyExists", Localisation.ResourceManager.GetCaption("SaveAs", Name), _
                                New String() {Localisation.ResourceManager.GetCaptionUI("Overwrite", Name), "@Cancel"}, _
                                modelName) Then
                Return False
            End If

            Dim lineModel As LineModelRecord = New LineModelRecord(myLineRecord.HeaderContext, True)
            lineModel.ModelName.Value = modelName
            lineModel.ModelFlow.Value = Types.TypeConverter.ToString(flow)
            lineModel.ModelDescription.Value = description
            ' The model record is evaluated first and then filled from the current line, with
            ' numeric data copied only when CopyNumericModelData allows it.
            lineModel.EvaluateAll(True)
            lineModel.LineRecord.CopyFields(myLineRecord, Context.OverallContext.CopyNumericModelData)
            ' Clear Declarant Reference as it is line specific not content specific
            lineModel.LineRecord.DeclarantReference.Clear()
            Dim success As Boolean
            Dim modelListActor As ListActor = New LineModelListActor(_psiContext)
            ' Existing models are updated in Modify mode, keyed by flow and name; new ones are
            ' added in Add mode.
            If exists Then
                modelListActor.Mode = ActorX.Mode.Modify
                success = modelListActor.UpdateDataRecord(lineModel, True, Types.TypeConverter.ToString(flow), modelName)
            Else
                modelListActor.Mode = ActorX.Mode.Add
                success = modelListActor.AddDataRecord(lineModel)
            End If
            modelListActor.Dispose()
            modelListActor = Nothing
            lineModel.Dispose()
            lineModel = Nothing
            ' On success, any open line-model list is refreshed so it shows the stored model.
            If success Then 'Update the Preview List if necessary
                Dim detailListActor As ListActor = Main.MainWindow.FindActor(GetType(LineModelListActor))
                If detailListActor IsNot Nothing Then
                    detailListActor.RefreshList(Nothing)
                End If
            End If
            Return success
        End Function

        Public Sub NewLine()
            myLineRecord.LineNumber = myLineRecord.HeaderContext.LineCount + 1
            Update()
        End Sub

        ' This function returns true if warnings actually resulted in a displayed message...
        Public Function IssueWarnings() As Boolean
            ' Only valid lines on min/max-enabled headers whose stored column-3 flag is False are
            ' checked. Only the first range error is shown, placed in the view's message area.
            If LineRecord.HeaderContext.UseMinMaxRanges AndAlso LineRecord.IsValid AndAlso Not CBool(DataRow(3)) Then
                Dim rangeValues As ArrayList
                rangeValues = New ArrayList
                myLineRecord.CheckRanges(rangeValues)
                If rangeValues.Count > 0 Then
                    Dim rb As FieldSets.DetailsRecord.ErrorInfo = CType(rangeValues(0), FieldSets.DetailsRecord.ErrorInfo)
                    Dim key As String = System.Enum.GetName(GetType(FieldSets.DetailsRecord.CheckType), rb.ErrorType) + "Alarm"
                    If rb.Values Is Nothing Then
                        View.Message = Localisation.ResourceManager.GetMessage(key)
                    Else
                        View.Message = String.Format(Culture.Settings.LocalCulture, Localisation.ResourceManager.GetMessage(key), rb.Values)
                    End If
                    Return True
                End If
            End If
            Return False

        End Function

        ' Switch between forms
        Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
            ' The caption is rebuilt only while the view is initialising or updating. It reads
            ' "action name line-return", using the aggregated or normal actor name.
            If View IsNot Nothing AndAlso (state = ViewX.UpdateState.Initialising Or state = ViewX.UpdateState.Updating) Then
                ' Form action and name
                Dim action As String = Nothing
                Select Case Mode
                    Case ActorX.Mode.Add
                        action = Localisation.ResourceManager.GetCaption("Add", Name)
                    Case ActorX.Mode.Consult
                        action = Localisation.ResourceManager.GetCaption("Consult", Name)
                    Case ActorX.Mode.Modify
                        action = Localisation.ResourceManager.GetCaption("Modify", Name)
                    Case Else
                        action = String.Empty
                End Select
                Dim actorName As String
                If _aggregated Then
                    actorName = Localisation.ResourceManager.GetCaption("AggregatedLine", Name)
                    View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}-{3}", _
                           action, _
                          actorName, _
                          Formatters.FormatLineNumber(myLineRecord.LineNumber), _
                          Formatters.FormatReturnNumber(myLineRecord.ReturnNumber))
                Else
                    actorName = Localisation.ResourceManager.GetCaption(IdBase, Name)
                    View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}-{3}", _
                           action, _
                          actorName, _
                          Formatters.FormatLineNumber(myLineRecord.LineNumber), _
                          Formatters.FormatReturnNumber(myLineRecord.ReturnNumber))
                End If
                ' A DefaultText that contains braces is used as a format string instead. Its
                ' placeholders are action {0}, actor name {1}, line number {2}, workstation {3}
                ' and return number {4}.
                If (View.DefaultText.IndexOf("{"c) >= 0) AndAlso (View.DefaultText.IndexOf("}"c) >= 0) Then
                    View.Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, View.DefaultText, _
                             action, _
                             actorName, _
                             myLineRecord.LineNumber, _
                             Context.OverallContext.Workstation, _
                             myLineRecord.ReturnNumber)
                End If
                ' A period mismatch on the header replaces the view message with the missing
                ' period-year notice.
                If myLineRecord.HeaderContext.PeriodMismatch Then
                    View.Message = Localisation.Message.GetMessage("PeriodYearNotFound", myLineRecord.HeaderContext.Year)
                End If
            End If
        End Sub

        ' Move current record
        Public Sub MoveRecord(ByVal action As RecordMotion)
            Try
                ' Without a grid captured in OnInitialise, navigation does nothing.
                If _grid Is Nothing Then
                    Return
                End If
                Dim dataView As System.Data.DataView = _grid.DataView
                Dim gridCount As Integer = dataView.Count
                Dim newRowPosition As Integer
                Select Case action
                    Case RecordMotion.MoveFirst
                        newRowPosition = 0
                    Case RecordMotion.MovePrevious
                        newRowPosition = RowPosition - 1
                    Case RecordMotion.MoveNext
                        newRowPosition = RowPosition + 1
                    Case RecordMotion.MoveLast
                        newRowPosition = gridCount - 1
                    ' After a delete, the actor stays at the same index, clamped to the new last
                    ' row. For example, deleting row 4 of 5 leaves 4 rows, so row 3 is shown.
                    Case RecordMotion.NoMotion
                        ' Current record has been deleted. We stay where we are if possible
                        newRowPosition = RowPosition
                        If newRowPosition > gridCount - 1 Then
                            newRowPosition = gridCount - 1
                        End If
                        ' Resetting RowPosition stops the "already on this row" test below from
                        ' skipping the reload. An empty grid gives -1 and closes the form.
                        RowPosition = -1 ' Force re-loading of line model
                        If newRowPosition = -1 Then
                            View.Close()
                            Return
                        End If
                End Select
                If newRowPosition < 0 OrElse newRowPosition >= gridCount Then
                    Return
                End If
                Dim row As System.Data.DataRow = dataView(newRowPosition).Row
                ' If the investigated line is already the one in, we do nothing
                If RowPosition = newRowPosition Then
                    Return
                End If

                ' Save any changes to the current record if necessary
                If Mode = ActorX.Mode.Modify AndAlso action <> RecordMotion.NoMotion Then
                    If myLineRecord.HasChanges Then
                        If Not Save() Then Return
                    Else
                        SetLock(False, DataRow)
                    End If
                End If
                ' Saving can remove rows. If the row object at the target index changed, the index
                ' shifts back one step toward the start position.
                If row IsNot dataView(newRowPosition).Row Then ' Then data has been deleted, re-adjust position
                    If action = RecordMotion.MoveNext Then
                        newRowPosition -= 1
                    ElseIf action = RecordMotion.MovePrevious Then
                        newRowPosition += 1
                    End If
                End If
                If newRowPosition < 0 OrElse newRowPosition >= gridCount Then
                    Return
                End If
                RowPosition = newRowPosition
                _grid.ForceSelect(newRowPosition)
                row = dataView(newRowPosition).Row
                ' The id is computed from the target row's second column. When another form with
                ' that id is already open, this form closes instead of showing the same line
                ' twice.
                Dim formId As String = ComputeId(Mode, IdBase, myLineRecord.ReturnNumber, Rows.Utility.GetInteger(row, 1))
                ' If window already opened and Action is not add then close and exit.
                If action <> RecordMotion.NoMotion AndAlso ViewX.Manager.FormExists(formId) Then
                    View.Close()
                Else
                    DataRow = row
                    ' The row becomes the actor's data row. Unless the actor holds a lock, it
                    ' drops to Consult mode. The id and view name are then recomputed for the new
                    ' line before the view is updated.
                    myLineRecord.LineNumber = Rows.Utility.GetInteger(row, "LineNumber")
                    If Not Locked Then
                        Mode = ActorX.Mode.Consult
                    End If
                    formId = ComputeId(Mode, IdBase, myLineRecord.ReturnNumber, myLineRecord.LineNumber)
                    Me.Id = formId
                    View.Name = formId
                    Me.Update()
                End If
            Catch ex As Exception
                ' Navigation errors are reported and swallowed unless critical, in which case they
                ' are rethrown as AppException.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
            End Try
        End Sub

        ' Record motions
        Public Enum RecordMotion
            MoveFirst
            MovePrevious
            MoveNext
            MoveLast
            ''' <summary>
            ''' Used after a delete: no direction, just reload the nearest remaining row.
            ''' </summary>
            NoMotion
        End Enum

        ''' <summary>
        ''' Owned by the actor, disposed in Dispose, and used as the actor's Subject.
        ''' </summary>
        Private myLineRecord As FieldSets.LineRecord
        Private _psiContext As Context.PsiContext
        Private _aggregated As Boolean
        ''' <summary>
        ''' Fixed at construction from whether the "DuplicateLine" message exists.
        ''' </summary>
        Private _duplicateLineCheck As Boolean

        ''' <summary>
        ''' Taken from the list form in OnInitialise and released in Dispose.
        ''' </summary>
        Private _grid As ListGrid
    End Class

End Namespace
