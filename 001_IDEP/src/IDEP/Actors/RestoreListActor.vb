' Lists the backups recorded in the maintenance log and lets the user restore them or delete them.
' LoadDataSet and RefreshList both go through ReloadDataFromXml. It reads the log and drops
' entries whose backup file is gone from either standard backup folder. It marks other missing
' entries for display, then accepts all of these changes. Restore and SelectBackup pass a file
' path to Maintenance.BackupRestore.Restore, and Restore strips the marker first. Save deletes
' from disk the files of rows the user removed, then writes the log back without the markers.
Namespace IDEP.Actors

Public Class RestoreListActor
    Inherits ActorX.ListActor

    ''' <summary>
    ''' Table name that the grid column styles bind to; ReloadDataFromXml and Save use Tables(0)
    ''' instead.
    ''' </summary>
    Private Const _TABLENAME As String = "Backups"
    Const _ORDERFIELD As String = "TimeStamp"
    ''' <summary>
    ''' Prefixed to the FileName of a logged backup that is missing outside the standard backup
    ''' folders; Restore and Save remove it again.
    ''' </summary>
    Private Const MISSING_BACKUP_MARKER As String = "? "

    Public Const IdBase As String = "Restore"
    ''' <summary>
    ''' Confirmation prompts key on the FileName column, but the text shown comes from
    ''' GetConfirmationValue, which adds the timestamp, version and declarant.
    ''' </summary>
    Public Sub New(ByVal editable As Boolean)
        MyBase.New(RestoreListActor.IdBase, "Local", editable)

        Me.PromptFieldName = "FileName"
        Me.PromptValueFormatter = AddressOf GetConfirmationValue

        Me.IconImage = MenuHandling.ImageIndex.AnyList
    End Sub

    ''' <summary>
    ''' Builds a multi-line prompt in which each of the four values follows a line break and two
    ''' spaces; the timestamp is shown as dd/MM/yyyy HH:mm in the invariant culture. A null row
    ''' gives Nothing.
    ''' </summary>
    Private Function GetConfirmationValue(ByVal row As DataRow) As String
        If row Is Nothing Then Return Nothing

        Return String.Format( _
            System.Globalization.CultureInfo.InvariantCulture, _
            "{0}  {1:dd/MM/yyyy HH:mm}{0}  {2}{0}  {3}{0}  {4}", _
            vbCrLf, _
            row.Item(_ORDERFIELD), _
            row.Item("FileName"), _
            row.Item("Version"), _
            row.Item("Declarant") _
        )
    End Function

    Protected Overrides Sub Dispose( _
        ByVal disposing As Boolean)

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub LoadDataSet()
        Me.DataSet = New Schemas.Maintenance()
        ' The invariant locale keeps the dataset's culture-dependent string comparisons and
        ' sorting independent of the user's regional settings.
        Me.DataSet.Locale = System.Globalization.CultureInfo.InvariantCulture
        Me.ReloadDataFromXml()
    End Sub

    Private Sub ReloadDataFromXml()

        Dim fileName As String = Deployment.Deploy("MaintenanceLog")

        ' A missing log leaves the table empty instead of failing.
        If (System.IO.File.Exists(fileName) = False) Then Return

        Try
            Me.DataSet.ReadXml(fileName)

            ' The first table of the maintenance schema is taken to be the backups table.
            Dim tblBackups As DataTable = Me.DataSet.Tables.Item(0)

            Dim normalBackupDir As String = System.IO.Path.Combine( _
                System.Environment.CurrentDirectory, "Backup" _
            )

            ' Backups named by this program start with <member state>_IDEPBAK, either under Backup
            ' in the current directory or in the configured backup directory. Missing files with
            ' these prefixes are dropped from the list; missing files elsewhere are kept but
            ' marked.
            Dim normalBackupFileName As String = System.IO.Path.Combine( _
                normalBackupDir, String.Concat(Context.OverallContext.MemberState.ToString(), "_IDEPBAK") _
            )

            Dim alternateBackupDir As String = Maintenance.BackupRestore.BackupDirectory

            Dim alternateBackupFileName As String = System.IO.Path.Combine( _
                alternateBackupDir, String.Concat(Context.OverallContext.MemberState.ToString(), "_IDEPBAK") _
            )

            Dim backupsToBeDeleted As New List(Of DataRow)

            For Each row As DataRow In tblBackups.Rows
                ' A failure on one row is logged and the loop goes on, unless the failure is
                ' critical.
                Try
                    Dim backupFile As String = row.Item("FileName").ToString()

                    If (System.IO.File.Exists(backupFile)) Then

                        'Ignore
                    ElseIf (backupFile.StartsWith( _
                        normalBackupFileName, _
                        System.StringComparison.OrdinalIgnoreCase)) Then

                        backupsToBeDeleted.Add(row)
                    ElseIf (backupFile.StartsWith( _
                        alternateBackupFileName, _
                        System.StringComparison.OrdinalIgnoreCase)) Then

                        backupsToBeDeleted.Add(row)
                    Else
                        ' The marked name does not exist as a file, so Save never asks to delete
                        ' it, and the edit is accepted below rather than left pending.
                        row.Item("FileName") = String.Concat(MISSING_BACKUP_MARKER, backupFile)
                    End If
                Catch ex As Exception
                    If EH.Handler.IsCritical(ex) Then Throw
                    EH.Handler.Log(ex)
                End Try
            Next

            If (backupsToBeDeleted IsNot Nothing) AndAlso (backupsToBeDeleted.Count > 0) Then
                ' Rows are deleted after the loop so the Rows collection is not changed while it
                ' is being enumerated.
                For Each row As DataRow In backupsToBeDeleted
                    row.Delete()
                Next
            End If

            ' Accepting here removes the dropped rows outright and makes the marker edits the
            ' baseline. As a result, Save later sees as Deleted only the rows the user removed.
            Me.DataSet.AcceptChanges()
        Catch ex As Exception
            ' Non-critical failures are reported with the log path and swallowed, which keeps
            ' whatever rows were read.
            EH.Handler.Report(ex, fileName)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
        End Try
    End Sub

    Public Overrides Function RefreshList(ByVal sender As Object) As Boolean
        ' Clearing first stops ReadXml from merging the log into the rows already held.
        Me.DataSet.Clear()
        Me.ReloadDataFromXml()
        Return True
    End Function

    Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
        Dim styles As New Gui.Grid.ColumnStyles(_TABLENAME) _
            With {.CenterColumns = "|TimeStamp|ActionCode|Version|"}
        styles.Add(_ORDERFIELD, "Date", Gui.Grid.ColumnType.Text, "dd/MM/yyyy HH:mm")
        styles.AddL("ActionCode", AddressOf Formatters.LookupMnemonic)
        styles.Add("FileName", "RestoreFile", Gui.Grid.ColumnType.Text)
        styles.Add("Version", "AppVersion", Gui.Grid.ColumnType.Text)
        styles.AddL("Declarant", "PSIs", AddressOf Formatters.FormatPsi)

        Return styles
    End Function

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Create
                Me.View.Text = Localisation.ResourceManager.GetCaption(Me.Name, "Title")
            Case ViewX.UpdateState.Updating, ViewX.UpdateState.Activating
                ' Restore and Delete are enabled only when the list has at least one row.
                Dim enabled As Boolean = (Me.DataSet.Tables(0).Rows.Count <> 0)
                Me.Menu.Enabled(RestoreListActor.IdBase) = enabled
                Me.Menu.Enabled("Delete") = enabled
        End Select
    End Sub


    Protected Overrides Sub OnInitialise()
        With Me.Menu
            .Add("RestoreSelected", AddressOf Restore, MenuHandling.ImageIndex.Dearchive)
            .Add("ChooseRestoreFile", AddressOf SelectBackup, MenuHandling.ImageIndex.AnalyseArchive)
            .Separator()
            ' The Delete item and its separator appear only for an editable list.
            If (Me.EditAllowed = True) Then
                .Add("Delete", AddressOf Me.DeleteFromList, MenuHandling.ImageIndex.Delete)
                .Separator()
            End If
            .Add("Print", AddressOf Me.PrintList, MenuHandling.ImageIndex.Print, System.Windows.Forms.Shortcut.F2)
            .Add("Refresh", AddressOf Me.RefreshList, MenuHandling.ImageIndex.Refresh, System.Windows.Forms.Shortcut.F12)
        End With
    End Sub

    Protected Function Restore(ByVal sender As Object) As Boolean
        Dim selection As Gui.Grid.Selection = Me.GetSelection(Gui.Grid.SelectionKind.SingleRow)
        ' With no single row selected, nothing is restored and the result is False.
        If selection Is Nothing Then Return False

        Dim row As Schemas.Maintenance.BackupsRow = CType(selection.Row, Schemas.Maintenance.BackupsRow)

        ' Replace removes the display marker, so the path as recorded in the log is what gets
        ' restored.
        Dim fileName As String = row.FileName.Replace(MISSING_BACKUP_MARKER, String.Empty)

        Return Maintenance.BackupRestore.Restore(fileName)
    End Function

    Protected Function SelectBackup(ByVal sender As Object) As Boolean
        Dim fileName As String = Maintenance.BackupRestore.GetBackupFileName(False)
        ' Nothing means no file was chosen, which counts as not restored.
        If (fileName Is Nothing) Then Return False

        Return Maintenance.BackupRestore.Restore(fileName)
    End Function

    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
        ' Showing the details of a row means restoring it.
        Return Me.Restore(Me)
    End Function

    Protected Overrides Function DeleteFromList(ByVal sender As Object) As Boolean
        Return MyBase.DeleteFromList(sender)
    End Function

    ''' <summary>
    ''' Only rows the user deleted since the last load are in the Deleted state. Their FileName is
    ''' read from the Original version because a deleted row has no current values.
    ''' </summary>
    Public Overrides Function Save() As Boolean
        Dim buttons As String() = New String() {"@Yes", "@No", "@YesToAll"}

        Dim setDeleteAll As Boolean
        For Each row As DataRow In Me.DataSet.Tables(0).Rows
            If (row.RowState = DataRowState.Deleted) Then
                Dim oldFileName As String = row.Item("FileName", DataRowVersion.Original).ToString()

                Dim deleteFlag As Boolean
                If (System.IO.File.Exists(oldFileName) = False) Then
                    deleteFlag = False
                ElseIf (setDeleteAll = True) Then
                    deleteFlag = True
                Else
                    ' The third custom button, Yes to all, comes back as Cancel, so Cancel sets
                    ' the flag and also deletes this file. Example: answering Yes and then Yes to
                    ' all for the first two of five deleted rows deletes all five files.
                    Select Case Localisation.Message.Show( _
                        "ConfirmDelete", Nothing, MessageBoxIcon.Question, _
                        MessageBoxButtons.YesNoCancel, MessageBoxDefaultButton.Button3, _
                        buttons, oldFileName)

                        Case DialogResult.Cancel
                            setDeleteAll = True
                            deleteFlag = True
                        Case DialogResult.Yes
                            deleteFlag = True
                        Case DialogResult.No
                            deleteFlag = False
                        Case Else
                            deleteFlag = False
                    End Select
                End If

                If (deleteFlag = True) Then
                    Try
                        ' A failed file delete is ignored unless it is critical; the row still
                        ' leaves the log.
                        FileSystem.Utility.DeleteFile(oldFileName)
                    Catch ex As Exception
                        EH.Handler.Ignore(ex)
                        If EH.Handler.IsCritical(ex) Then
                            Throw New EH.AppException(ex)
                        End If
                    End Try
                End If
            End If
        Next

        ' Accepting drops the deleted rows before the log is copied and written.
        Me.DataSet.AcceptChanges()
        ' The marker is only for display, so it is stripped from a copy before the log is written.
        Dim logData As DataSet = Me.DataSet.Copy()
        For Each row As DataRow In logData.Tables(0).Rows
            Dim storedName As String = row.Item("FileName").ToString()
            If storedName.StartsWith(MISSING_BACKUP_MARKER, System.StringComparison.Ordinal) Then
                row.Item("FileName") = storedName.Substring(MISSING_BACKUP_MARKER.Length)
            End If
        Next
        ' Overwrites the log at the same deployed path that ReloadDataFromXml reads.
        logData.WriteXml(Deployment.Deploy("MaintenanceLog"))
        Return True
    End Function
End Class

End Namespace
