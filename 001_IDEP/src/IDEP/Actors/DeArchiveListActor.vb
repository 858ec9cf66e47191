' Lists the Archives table by time stamp and lets the user restore, register, inspect and delete
' archive files. Restoring and registering both start from GetArchiveDetails, which maps each
' declarant found in an archive file to the return numbers it holds. DeArchive then runs
' DeArchivePSI for each chosen declarant, which swaps that declarant's rows for the archived ones.
' It passes what is left of the map to UpdateArchiveLog with "D", while AnalyseArchive logs an
' unlisted file with "I". Deleting marks list rows, and Save then removes their ArchiveDetails
' rows and, if the user agrees, the archive files before the base save runs.
Imports System.IO
Imports ActorX
Imports EH
Imports Gui
Imports IDEP.Import
Imports Localisation
Imports MenuHandling
Imports Jalvedor.Database
Imports ViewX
Namespace IDEP.Actors
    Public Class DeArchiveListActor
        Inherits ListActor
        ''' <summary>
        ''' Used as the query's table, the column style key and, through IdBase, the public
        ''' identifier of this list.
        ''' </summary>
        Private Const _TABLENAME As String = "Archives"
        ''' <summary>
        ''' The time stamp column orders the query, serves as the prompt field and gets the date
        ''' format in CreateColumnStyles.
        ''' </summary>
        Private Const _ORDERFIELD As String = "TimeStamp"
        Public Const IdBase As String = _TABLENAME


#Region "Initialisation"
        '
        ' Constructor
        '
        Public Sub New(ByVal editable As Boolean)
            MyBase.New(_TABLENAME, "Psi", editable)
            ' The prompt field is the time stamp column, not the file name.
            PromptFieldName = _ORDERFIELD
            IconImage = ImageIndex.Dearchive
        End Sub

        '
        ' Dispose
        '
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

        '
        ' ConfigureDataSource
        '
        Protected Overrides Function ConfigureDataSource() As String
            ' Archives is read through the overall connection rather than a declarant's
            ' connection, so that connection is assigned here together with the query text.
            Connection = Context.OverallContext.Connection
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                        "SELECT * FROM {0} ORDER BY {1}", _TABLENAME, _ORDERFIELD)

        End Function

        '
        ' FormatOperation
        '
        Private Shared Function FormatOperation(ByVal value As Object) As String
            ' Both a missing value and a database null give Nothing, so the Operation cell stays
            ' empty instead of showing a caption.
            If value Is Nothing Then
                Return Nothing
            End If
            If value Is Convert.DBNull Then
                Return Nothing
            End If
            ' Any other stored value is turned into text and used as a caption key under
            ' "Archive".
            Return ResourceManager.GetCaption(value.ToString, "Archive")
        End Function

        '
        ' CreateColumnStyles
        '
        Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
            Dim columnStyles As New Gui.Grid.ColumnStyles(_TABLENAME)
            ' Column names are pipe-delimited, with a pipe at both ends.
            columnStyles.CenterColumns = "|TimeStamp|Operation|User|"
            ' Time stamps show as day/month/year and 24-hour time, for example 05/03/2021 14:07.
            columnStyles.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text, "dd/MM/yyyy HH:mm")
            columnStyles.AddL("Operation", New Gui.Grid.LookupFunction(AddressOf FormatOperation))
            columnStyles.AddL("Declarant", New Gui.Grid.LookupFunction(AddressOf Formatters.FormatPsi))
            columnStyles.Add("User", Gui.Grid.ColumnType.Text)
            columnStyles.Add("FileName", Gui.Grid.ColumnType.Text)
            Return columnStyles
        End Function

#End Region

#Region "Updating"

        '
        ' OnUpdate
        '
        Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
            ' When inactive, only the window title is reset and menu states are left as they are.
            If state = UpdateState.Inactive Then
                View.Text = ResourceManager.GetCaption(Name, "Title")
                Return
            End If

            ' DeArchive and Delete are enabled only when the list has at least one row, so an
            ' empty Archives table disables both.
            If state = UpdateState.Updating Or state = UpdateState.Activating Then
                Dim iCondition As Boolean = DataSet.Tables(0).Rows.Count <> 0
                Menu("DeArchive") = iCondition
                Menu("Delete") = iCondition
            End If
        End Sub

#End Region

#Region "Operations"

        '
        ' OnInitialise
        '
        Protected Overrides Sub OnInitialise()
            With Menu
                .Add("DeArchive", AddressOf DeArchive, ImageIndex.Dearchive)
                .Add("AnalyseArchive", AddressOf AnalyseArchive, ImageIndex.AnalyseArchive)
                .Add("Consult", AddressOf Consult, ImageIndex.Consult)
                .Separator()
                ' Delete and its separator exist only for an editable list, so OnUpdate's
                ' Menu("Delete") has an entry to set only in that case.
                If EditAllowed Then
                    .Add("Delete", AddressOf DeleteFromList, ImageIndex.Delete)
                    .Separator()
                End If
                .Add("Print", AddressOf PrintList, ImageIndex.Print, Shortcut.F2)
                .Add("Refresh", AddressOf RefreshList, ImageIndex.Refresh, Shortcut.F12)
            End With
        End Sub

        '
        ' DeArchive
        '
        Protected Function DeArchive(ByVal sender As Object) As Boolean
            ' Nothing when no single row is selected, which ends the restore quietly.
            Dim iSelection As Gui.Grid.Selection = Me(Gui.Grid.SelectionKind.SingleRow)
            If iSelection Is Nothing Then
                Return False
            End If
            ' Column 1 of the selected row is read as the archive file path, and Save reads the
            ' same index, so the table's second column must hold it.
            Dim zFileName As String = CStr(iSelection.Row(1))
            If Not File.Exists(zFileName) Then
                Message.ShowInformation("FileDoesNotExist", zFileName)
                Return False
            End If
            ' Nothing covers an unopenable file, a file without ReturnHeaders_ tables and a
            ' non-critical read error, and all of these give the same message.
            Dim iArchiveDetails As Hashtable = GetArchiveDetails(zFileName)
            If iArchiveDetails Is Nothing Then
                Message.ShowInformation("NoInformation", ResourceManager.GetCaption("DeArchive"), zFileName)
                Return False
            End If
            ' Only one restore can run at a time. Once acquired, the lock is released in Finally
            ' on every path.
            If Not Operations.Support.AcquireLock("DeArchive") Then
                Return False
            End If
            Try

                'only ask all/selected psi(s) if more than 1 psi or DK tpd piece
                Dim iAllPsisFlag As Boolean = True
                ' Without a question, a single declarant is restored after a plain confirmation,
                ' and iAllPsisFlag stays True.
                If iArchiveDetails.Count > 1 OrElse Context.OverallContext.TpdActive OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
                    ' The three captions replace the Yes, No and Cancel buttons in that order, so
                    ' Yes means all declarants and No means only the current one.
                    Dim iOptions() As String = New String() {"@AllPsis", "@CurrentPsi", "@Cancel"}
                    Select Case Message.Show(ResourceManager.GetCaption("AllOrCurrentPsi"), _
                        ResourceManager.GetCaption("DeArchive"), MessageBoxIcon.Question, MessageBoxButtons.YesNoCancel, MessageBoxDefaultButton.Button3, _
                        iOptions, zFileName)
                        Case DialogResult.Cancel
                            Return False
                        Case DialogResult.Yes
                            iAllPsisFlag = True
                        Case DialogResult.No
                            iAllPsisFlag = False
                        Case Else
                            ' A cancelled or otherwise closed dialog leaves without changes, and
                            ' Finally still releases the lock.
                            Return False
                    End Select
                ElseIf Not Message.Confirm("StartOperation", ResourceManager.GetCaption("DeArchive"), zFileName) Then
                    Return False
                End If
                ' Stays False unless DeArchivePSI succeeds for at least one declarant.
                Dim iArchiveUpdated As Boolean
                Dim iPsisToRemove As New ArrayList()
                ' The bar runs from 0 to the number of declarants in the archive, one step for
                ' each.
                Main.ProgressBar.Configure(0, iArchiveDetails.Count, 1, Nothing)
                For Each iDictionaryEntry As DictionaryEntry In iArchiveDetails
                    Dim iPsi As String = iDictionaryEntry.Key.ToString '==> unformatted
                    Main.ProgressBar.Increment(iPsi)
                    'call sql SIREAK4 send BE0 not BE 
                    Dim iPsiToSend As String = iPsi
                    ' An 11-character Belgian key such as BE123456789 becomes BE0123456789 for the
                    ' id checks and the connection. The original key is still passed for the
                    ' archive table names.
                    If Context.OverallContext.MemberState = Culture.EU.MemberState.BE And iPsi.Length = 11 Then
                        iPsiToSend = iPsi.Replace("BE", "BE0")
                    End If
                    ' A declarant is skipped when only the current one was chosen and it isn't
                    ' current, or when it is missing from CcDeclarants. Skipped keys are collected
                    ' here so they can be removed later.
                    If Not iAllPsisFlag And iPsiToSend <> Context.PsiContext.CurrentId Then '==> if not all psis flag ==> check sql only current psi !!
                        iPsisToRemove.Add(iDictionaryEntry.Key)
                    ElseIf Not Context.OverallContext.CcDeclarants.Contains(iPsiToSend) Then
                        iPsisToRemove.Add(iDictionaryEntry.Key)
                    Else
                        ' The converted id selects the database, and the unformatted key names the
                        ' archive's tables.
                        If DeArchivePSI(iPsiToSend, iPsi, CType(iDictionaryEntry.Value, ArrayList), zFileName) Then 'if entries sent to server calulate log
                            iArchiveUpdated = True
                        End If
                    End If
                Next
                ' Removal waits until the loop ends because changing a Hashtable while enumerating
                ' it throws InvalidOperationException.
                For Each iPsi As String In iPsisToRemove
                    iArchiveDetails.Remove(iPsi)
                Next

                ' The map now holds every declarant that was attempted, including those whose
                ' DeArchivePSI returned False, and that is what gets logged.
                If iArchiveUpdated Then          'table <archiveName(removed Psis)>
                    IDEP.Maintenance.Utility.UpdateArchiveLog(iArchiveDetails, zFileName, "D")
                    IDEP.Maintenance.Utility.RefreshHeaderAndArchiveList()
                Else
                    Message.ShowInformation("NoInformation", ResourceManager.GetCaption("DeArchive"), zFileName)
                End If
                ' True is returned even when nothing was restored, because only the message
                ' differs.
                Return True
            Catch eX As Exception
                ' Non-critical errors are reported and give False, and critical ones are rethrown
                ' wrapped.
                Handler.Report(eX)
                If Handler.IsCritical(eX) Then
                    Throw New AppException(eX)
                End If
                Return False
            Finally
                FileSystem.LockManager.ReleaseLock("DeArchive")
                ' Runs on every path after the lock was taken, so the bar is cleared even after an
                ' early Return inside the Try.
                Main.ProgressBar.Reset()
            End Try
        End Function

        '
        ' DeArchivePSI
        '
        Private Function DeArchivePSI(ByVal psi As String, ByVal orgPsi As String, ByVal headers As ArrayList, ByVal fileName As String) As Boolean
            ' Declared before the Try so Catch can report the SQL text and Finally can dispose
            ' what was created.
            Dim iCommand As Jalvedor.Database.PritalorCommand = Nothing
            Dim iConnection As Jalvedor.Database.PritalorDataConnection = Nothing
            Dim iSql, iLinkSql As String
            iSql = Nothing
            iLinkSql = Nothing
            Try
                ' Paired with Busy(False) in Finally, so the busy state is cleared on every exit.
                Busy(True)
                ' Built from the archived return numbers, so only those returns are touched in
                ' each table.
                Dim iWhereCondition As String = IDEP.Maintenance.Utility.GetWhereClause(headers)
                ' The current declarant's open connection is reused. Any other declarant gets a
                ' new connection, which Finally closes and disposes after repeating this same
                ' comparison.
                If psi = Context.PsiContext.CurrentId Then
                    iConnection = Context.PsiContext.Current.Connection
                Else        'other psi make connection
                    iConnection = New Jalvedor.Database.PritalorDataConnection("Psi", psi)
                End If
                If iConnection.State = ConnectionState.Closed Then
                    iConnection.Open()
                End If
                ' A connection that is still not open after Open, for example one left connecting
                ' or broken, is treated as no access. The method returns False without running any
                ' SQL.
                If iConnection.State <> ConnectionState.Open Then
                    Message.ShowWarning("NoPermission", psi)
                    Return False
                End If
                '
                iCommand = New Jalvedor.Database.PritalorCommand()
                iCommand.CommandType = CommandType.Text
                iCommand.Connection = iConnection
                ' {0} receives each table name. Matching rows are deleted first so that the
                ' archived copies can be inserted in their place.
                iSql = "DELETE * FROM {0} WHERE " & iWhereCondition


                ' {0} is the archive file with its password added, and {2} is the unformatted key.
                ' For example, ReturnLines with key BE123 reads [file].[ReturnLines_BE123].
                iLinkSql = "INSERT INTO {1} SELECT * FROM [{0}].[{1}_{2}]"

                ' Each table is deleted and then filled before the next one, and there is no
                ' transaction around the six statements. An exception part-way therefore leaves
                ' the earlier tables already replaced.
                For Each iTable As String In New String() {"ReturnHeaders", "ReturnLines", "AggregatedLines"}
                    iCommand.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                        iSql, iTable)
                    iCommand.ExecuteNonQuery()

                    iCommand.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                        iLinkSql, Strings.Utility.AddSqlPassword(fileName), iTable, orgPsi)
                    iCommand.ExecuteNonQuery()
                Next

                ' True means all six statements ran without an exception.
                Return True
            Catch eX As Exception
                ' Both SQL templates go with the report, so it is possible to see which statement
                ' pattern was involved.
                Handler.Report(eX, iLinkSql, iSql)
                If Handler.IsCritical(eX) Then
                    Throw New AppException(eX, iLinkSql, iSql)
                End If
                Return False
            Finally
                If iCommand IsNot Nothing Then
                    iCommand.Dispose()
                    iCommand = Nothing
                End If
                ' Only a connection opened by this method is closed, and the current declarant's
                ' shared connection stays open.
                If psi <> Context.PsiContext.CurrentId Then
                    If iConnection IsNot Nothing Then
                        If iConnection.State = ConnectionState.Open Then
                            iConnection.Close()
                        End If
                        iConnection.Dispose()
                        iConnection = Nothing
                    End If
                End If
                Busy(False)
            End Try
        End Function

        '
        ' AnalyseArchive
        '
        Protected Function AnalyseArchive(ByVal sender As Object) As Boolean
            ' Nothing or a path that no longer exists ends the operation with False.
            Dim zFileName As String = IDEP.Maintenance.Utility.GetFileArchive(False)
            If zFileName Is Nothing OrElse Not (File.Exists(zFileName)) Then Return False
            ' Single quotes are doubled so a path like C:\O'Brien\a.mdb stays one SQL literal. A
            ' file that is already logged is just located in the grid by its time stamp text, and
            ' nothing is written.
            Dim iResult As Object = Context.OverallContext.Connection.Execute(String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                "SELECT timeStamp FROM Archives WHERE FileName ='{0}'", zFileName.Replace("'", "''")))

            If Not iResult Is Nothing Then
                ListView.Grid.FindAndSelect(iResult.ToString())
                Return True
            End If
            Dim iArchiveDetails As Hashtable = GetArchiveDetails(zFileName)
            If iArchiveDetails Is Nothing Then
                Message.ShowInformation("NoInformation", ResourceManager.GetCaption("AnalyseArchive"), zFileName)
                Return False
            End If

            ' An unlisted file is logged with operation "I", and the list is then reloaded and
            ' menu states are recomputed.
            IDEP.Maintenance.Utility.UpdateArchiveLog(iArchiveDetails, zFileName, "I")
            RefreshList(True)
            Update()
            Return True
        End Function

        '
        ' GetArchiveDetails ==> static
        '
        Private Shared Function GetArchiveDetails(ByVal fileName As String) As Hashtable
            ' On every failure the result is Nothing rather than an empty map, so callers test
            ' only for Nothing.
            Dim iImportConnection As ImportConnection = Nothing
            Try
                iImportConnection = New ImportConnection(fileName)
                If Not iImportConnection.Open() Then
                    Return Nothing
                End If
                Dim iTableNames As ArrayList = iImportConnection.TableNames
                If iTableNames Is Nothing OrElse iTableNames.Count = 0 Then
                    Return Nothing
                End If
                Dim iHashtable As New Hashtable()
                For Each iTableName As String In iTableNames
                    ' Only ReturnHeaders_ tables give keys, and the key is the text after the
                    ' first underscore, such as BE123 from ReturnHeaders_BE123.
                    If iTableName.StartsWith("ReturnHeaders_") Then
                        Dim iHeaders As New ArrayList()
                        Dim iPsi As String = Strings.Utility.AfterFirst(iTableName, "_")
                        Using iCommand As New Jalvedor.Database.PritalorCommand
                            iCommand.Connection = iImportConnection.Connection
                            iCommand.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                "SELECT ReturnNumber FROM [{0}]", iTableName)
                            Using iDataReader As Jalvedor.Database.PritalorDataReader = iCommand.ExecuteReader()
                                While iDataReader.Read()
                                    ' Each ReturnNumber is converted with CInt, so a null value
                                    ' throws and ends in the Catch below.
                                    iHeaders.Add(CInt(iDataReader(0)))
                                End While
                                iDataReader.Close()
                            End Using
                        End Using
                        ' Hashtable.Add throws ArgumentException if the same key comes twice, and
                        ' that is also handled by the Catch.
                        iHashtable.Add(iPsi, iHeaders)
                    End If
                Next
                If iHashtable.Count = 0 Then
                    Return Nothing
                End If
                Return iHashtable
            Catch eX As Exception
                Handler.Report(eX, fileName)
                If Handler.IsCritical(eX) Then
                    Throw New AppException(eX, fileName)
                End If
                Return Nothing
            Finally
                ' The import connection is disposed on every path, including the early Returns.
                If iImportConnection IsNot Nothing Then
                    iImportConnection.Dispose()
                    iImportConnection = Nothing
                End If
            End Try
        End Function

        '
        ' ShowDetails
        '
        Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
            Dim iSelection As Gui.Grid.Selection = Nothing
            Dim iStyle As Gui.Grid.ColumnStyles = Nothing
            Dim iDataSet As DataSet = Nothing
            Dim iDataAdapter As Jalvedor.Database.PritalorDataAdapter = Nothing
            Dim iList As ListForm = Nothing

            Try
                '-- Selection
                iSelection = Me(Gui.Grid.SelectionKind.SingleRow)

                '-- Validation
                If iSelection Is Nothing Then
                    ' No selected row means no dialog and a False result.
                    Return False
                End If

                '-- ID's
                Dim iTimeStamp As Date = CDate(iSelection.Row(0))

                '-- Settings
                iStyle = New Gui.Grid.ColumnStyles("ArchiveDetails")
                iStyle.CenterColumns = "|WorkStation|ReturnType|ReturnFlow|ReturnPeriod|SendDate|"
                iStyle.AddL("Declarant", New Gui.Grid.LookupFunction(AddressOf Formatters.FormatPsi))
                iStyle.Add("WorkStation", Gui.Grid.ColumnType.Text)
                iStyle.AddL("ReturnNumber", New Gui.Grid.LookupFunction(AddressOf Formatters.FormatReturnNumber))
                iStyle.AddL("ReturnType", New Gui.Grid.LookupFunction(AddressOf Context.OverallContext.LookupReturnType))
                iStyle.AddL("ReturnFlow", New Gui.Grid.LookupFunction(AddressOf Context.OverallContext.LookupReturnFlow))
                iStyle.AddL("ReturnPeriod", New Gui.Grid.LookupFunction(AddressOf Formatters.FormatReturnPeriod))
                iStyle.AddL("SendDate", New Gui.Grid.LookupFunction(AddressOf Formatters.FormatDateTime))

                '-- Fill
                Dim iSql As String = "SELECT * FROM ArchiveDetails WHERE TimeStamp = ?"
                ' Details are matched on the time stamp from column 0 of the selected row, passed
                ' as a parameter instead of formatted into the SQL.
                iDataAdapter = New Jalvedor.Database.PritalorDataAdapter(Context.OverallContext.Connection, iSql, "ArchiveDetails")
                iDataAdapter.AddParameter("Par_TimeStamp", GetType(Date), iTimeStamp)
                iDataSet = New DataSet
                ' An invariant locale keeps the filled table independent of the user's regional
                ' settings.
                iDataSet.Locale = System.Globalization.CultureInfo.InvariantCulture
                iDataAdapter.Fill(iDataSet)

                '-- Show
                iList = New ListForm("ArchiveDetails", iDataSet.Tables(0).DefaultView, iStyle)
                iList.Icon = MenuHandler.GetIcon(ImageIndex.Dearchive)
                ' ShowDialog blocks until the form closes, so the disposals in Finally run only
                ' after the user is done.
                iList.ShowDialog(View)
                '-- Return
                Return True
            Catch eX As Exception
                Handler.Report(eX)
                If Handler.IsCritical(eX) Then
                    Throw New AppException(eX)
                End If
                Return False
            Finally
                '-- Cleanup
                If iList IsNot Nothing Then
                    ' Each object is disposed only if it was created, so an exception at any step
                    ' still cleans up what exists.
                    iList.Dispose()
                    iList = Nothing
                End If

                If iDataSet IsNot Nothing Then
                    iDataSet.Dispose()
                    iDataSet = Nothing
                End If

                If iStyle IsNot Nothing Then
                    iStyle.Dispose()
                    iStyle = Nothing
                End If

                If iDataAdapter IsNot Nothing Then
                    iDataAdapter.Dispose()
                    iDataAdapter = Nothing
                End If
            End Try
        End Function

        '
        ' DeleteFromList
        '
        Protected Overrides Function DeleteFromList(ByVal sender As Object) As Boolean
            ' Only forwards to the base, and Save below acts on the rows left in Deleted state.
            Return MyBase.DeleteFromList(sender)
        End Function

        '
        ' Save
        '
        Public Overrides Function Save() As Boolean
            ' Once set, the remaining existing files are deleted without further questions.
            Dim iDeleteAll As Boolean
            Dim iDeleteFromList As New PritalorCommand()
            iDeleteFromList.Connection = IDEP.Context.OverallContext.Connection
            iDeleteFromList.CommandType = CommandType.Text
            ' One parameterised command is reused for every deleted row.
            iDeleteFromList.CommandText = "DELETE * FROM ArchiveDetails WHERE [TimeStamp] = ?"
            iDeleteFromList.AddParameter("Par_TimeStamp", GetType(Date))
            For Each iRow As DataRow In DataSet.Tables(0).Rows
                Dim iDelete As Boolean
                If iRow.RowState = DataRowState.Deleted Then
                    ' Deleted rows expose only their original version, and column 0 is the time
                    ' stamp that links to ArchiveDetails.
                    iDeleteFromList("Par_TimeStamp") = iRow(0, DataRowVersion.Original)
                    iDeleteFromList.ExecuteNonQuery()

                    'delete file fileName
                    Dim iButtons() As String = New String() {"@Yes", "@No", "@YesToAll"}
                    Dim iFile As String = iRow(1, DataRowVersion.Original).ToString()

                    ' For a file that is already gone there is no prompt, but its ArchiveDetails
                    ' rows were still deleted above.
                    If Not System.IO.File.Exists(iFile) Then
                        iDelete = False
                    ElseIf iDeleteAll Then
                        iDelete = True
                    Else
                        ' The third button, "@YesToAll", returns Cancel, so Cancel deletes this
                        ' file and all files after it without asking.
                        Select Case Message.Show("ConfirmDelete", Nothing, MessageBoxIcon.Question, _
                                    MessageBoxButtons.YesNoCancel, MessageBoxDefaultButton.Button3, _
                                   iButtons, iFile)
                            Case DialogResult.Cancel
                                iDeleteAll = True
                                iDelete = True
                            Case DialogResult.Yes
                                iDelete = True
                            Case DialogResult.No
                                iDelete = False
                            Case Else
                                iDelete = False
                        End Select
                    End If
                    If iDelete Then
                        Try
                            FileSystem.Utility.DeleteFile(iFile)
                        Catch eX As Exception
                            ' File deletion errors are ignored unless critical, so one locked file
                            ' doesn't stop the remaining rows.
                            Handler.Ignore(eX)
                            If Handler.IsCritical(eX) Then
                                Throw New AppException(eX, iFile, iDeleteFromList.CommandText)
                            End If
                        End Try
                    End If
                End If
            Next
            ' The base save runs last, after the ArchiveDetails rows and files of the deleted list
            ' rows have been handled.
            Return MyBase.Save()
        End Function

#End Region
    End Class
End Namespace
