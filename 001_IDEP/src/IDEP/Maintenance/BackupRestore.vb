' Creates and restores compressed backup archives of the application's data files, and records
' each successful operation in an XML maintenance log. Backup collects file paths relative to the
' current directory and writes a key=value marker file that is packed into the archive. It closes
' the database connections, compresses, deletes the marker and reopens the connections. Restore
' first extracts only that marker, checks its member-state code and version, shuts the application
' down, unpacks the archive into the base directory and restarts. Archives that carry an
' Ideptng.inf marker instead take a separate path that unpacks into the old member-state
' directory, after which the application exits.
Option Explicit On

Imports System.IO
Imports System.Globalization

Imports AppException = EH.AppException

Imports IDEP.Context
Imports IDEP.Screens
Imports IDEP.Deployment
Imports Support = IDEP.Operations.Support
Imports Warnings = IDEP.Operations.Warnings
Imports RDC = Jalvedor.Database

Namespace IDEP.Maintenance

  ''' <summary>
  ''' Holds only shared members; the private constructor at the end prevents instances.
  ''' </summary>
  Public NotInheritable Class BackupRestore

#Region "Backup"

    ''' <summary>
    ''' Interactive backup: passing Nothing makes the overload prompt for a file name and show
    ''' confirmations and result messages.
    ''' </summary>
    Public Shared Function Backup() As Boolean
      Return Backup(Nothing)
    End Function

    ''' <summary>
    ''' Prefers an IDEP_CN8_Backups folder under the user's Personal folder, creating it on first
    ''' use. It falls back to a Backup folder under the current directory, which is never created
    ''' here, when Personal is missing, creation fails or a non-critical exception occurs.
    ''' </summary>
    Public Shared ReadOnly Property BackupDirectory() As String
      Get
        Dim backupDir As String = Path.Combine(Environment.CurrentDirectory, "Backup")
        Try
          Dim personal As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
          ' Shouldn't happen, but ...
          If Not Directory.Exists(personal) Then Return backupDir

          Dim personalBackupDir As String = Path.Combine(personal, "IDEP_CN8_Backups")
          If Directory.Exists(personalBackupDir) Then Return personalBackupDir

          If FileSystem.Utility.CreateDirectory(personalBackupDir) Then Return personalBackupDir
          Return backupDir

        Catch ex As Exception
          EH.Handler.Log(ex)
          If EH.Handler.IsCritical(ex) Then Throw
          Return backupDir
        End Try

      End Get
    End Property

    ''' <summary>
    ''' With suppliedFileName Nothing the user picks the file and confirms; otherwise an existing
    ''' file is deleted silently and no start or end message is shown. Returns False on cancel,
    ''' failed delete, a failed maintenance check, failed marker creation, refused connection
    ''' closing, interruption or a non-critical exception.
    ''' </summary>
    Public Shared Function Backup(ByVal suppliedFileName As String) As Boolean
      Dim backupFileName As String
      If suppliedFileName Is Nothing Then
        backupFileName = GetBackupFileName(True)
        If backupFileName Is Nothing Then Return False
        ' An existing target must be deleted first, and only after the user agrees to overwrite; a
        ' new target instead asks to confirm the start.
        If File.Exists(backupFileName) Then
          If Not Localisation.Message.Confirm("FileExistsOverwrite", backupFileName) Then Return False
          Try
            File.Delete(backupFileName)
          Catch ex As Exception
            Localisation.Message.ShowError("ErrorAction", Localisation.ResourceManager.GetCaption("Delete"), backupFileName)
            If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
            Return False
          End Try
        Else
          If Not Localisation.Message.Confirm("StartOperation", Localisation.ResourceManager.GetCaption("Backup"), backupFileName) Then Return False
        End If
      Else
        backupFileName = suppliedFileName
        Try
          If File.Exists(backupFileName) Then File.Delete(backupFileName)
        Catch ex As Exception
          Localisation.Message.ShowError("ErrorAction", Localisation.ResourceManager.GetCaption("Delete"), backupFileName)
          If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
          Return False
        End Try
      End If
      ' This check runs only after the target is cleared; the Finally that releases the lock
      ' belongs to the Try below, so returning here skips it.
      If Not Support.MaintenanceOperationPossible("Backup", suppliedFileName Is Nothing) Then Return False
      Try
        Dim versionInfo As New SystemSupport.VersionInfo
        Dim files As New ArrayList()
        Dim backupMarker As String = Nothing
        Dim marker As StreamWriter = Nothing
        Dim userFile As String = Deploy("UsersInfo")
        If File.Exists(userFile) Then files.Add(Relative(userFile))
        Dim psis As String = String.Empty
        ' Each declarant's database is included only if its file exists and a connection to it
        ' actually opens. Skipped declarants raise a warning but never stop the backup, and their
        ' keys stay out of the PSIs line.
        For Each declarant As Caching.CacheItem In OverallContext.CcDeclarants
          Dim psiConnection As RDC.PritalorDataConnection = Nothing
          Try
            If Not File.Exists(Deploy("Psi", declarant.Key)) Then
              Localisation.Message.ShowWarning("FileDoesNotExist", declarant.Key)
              Continue For
            End If
            psiConnection = New RDC.PritalorDataConnection("Psi", declarant.Key)
            psiConnection.Open()
            If psiConnection.State <> ConnectionState.Open Then
              Localisation.Message.ShowWarning("NoPermission", declarant.Key)
              Continue For
            End If
            ' Keys are joined with a trailing '|', which is cut at the last '|' after the loop,
            ' giving for example "DE0001|DE0002".
            psis &= declarant.Key & "|"
            Dim psiFileName As String = Deploy("Psi", declarant.Key)
            files.Add(Relative(psiFileName))
            ' Sibling .sav and .bak copies of the database are archived only when present.
            For Each ext As String In New String() {".sav", ".bak"}
              Dim fileName As String = Path.ChangeExtension(psiFileName, ext)
              If File.Exists(fileName) Then files.Add(Relative(fileName))
            Next
          Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then Throw
            EH.Handler.Report(ex)
          Finally
            ' Finally disposes the connection even when Continue For leaves the iteration early.
            If psiConnection IsNot Nothing Then psiConnection.Dispose()
          End Try
        Next
        psis = Strings.Utility.BeforeLast(psis, "|")

        Try
          ' The marker must be written before compressing because its path is added to the archive
          ' list below. Restore reads its first two lines as MS= and IDEPVersion=, so that order
          ' must stay.
          backupMarker = Deploy("BackupMarker")
          FileSystem.Utility.DeleteFile(backupMarker)
          marker = New StreamWriter(backupMarker, False, System.Text.Encoding.Default)
          marker.WriteLine("MS=" & Culture.EU.ConvertMemberState(OverallContext.MemberState))
          marker.WriteLine("IDEPVersion=" & versionInfo.CanonicalVersion)
          marker.WriteLine("IDEPYear=" & versionInfo.Year)
          marker.WriteLine("Release=" & OverallContext.Release)
          marker.WriteLine("Date=" & Date.Now.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture))
          marker.WriteLine("MsPath=" & Deployment.BaseDirectory())
          marker.WriteLine("UserId=" & OverallContext.User.Id)
          marker.WriteLine("BackupFile=" & backupFileName)
          marker.WriteLine("PSIs=" & psis)
        Catch ex As Exception
          Localisation.Message.ShowError("CantCreateFile", backupMarker)
          If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
          Return False
        Finally
          ' Closing in Finally flushes the marker even when a write fails and the method returns
          ' early.
          If marker IsNot Nothing Then marker.Close() : marker = Nothing
        End Try

        Dim localFile As String = Deploy("Local")
        files.Add(Relative(localFile))
        For Each ext As String In New String() {".sav", ".bak"}
          Dim fileName As String = Path.ChangeExtension(localFile, ext)
          If File.Exists(fileName) Then files.Add(Relative(fileName))
        Next
        files.Add(Relative(backupMarker))

        Dim importLogFile As String = Deploy("ImportLog")
        If File.Exists(importLogFile) Then files.Add(Relative(importLogFile))

        Dim logDirectory As String = Deploy("LogDirectory")
        Dim infoFile As String = Deploy("Inet.txt")
        If File.Exists(infoFile) Then files.Add(Relative(infoFile))
        infoFile = Deploy("MaintenanceLog")
        If File.Exists(infoFile) Then files.Add(Relative(infoFile))

        ' Two lists key log files by creation day: index 0 holds idep_* files and index 1 holds
        ' encrypt*. Each day keeps only the first file met, and files with other prefixes are
        ' ignored.
        Dim allFiles(1) As SortedList
        allFiles(0) = New SortedList()
        allFiles(1) = New SortedList()
        For Each logFile As FileInfo In New DirectoryInfo(logDirectory).GetFiles("*.*")
          Dim createDate As String = logFile.CreationTime.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
          Dim fileName As String = logFile.Name.ToLower(CultureInfo.InvariantCulture)
          If fileName.StartsWith("idep_") Then
            If Not allFiles(0).Contains(createDate) Then
              allFiles(0).Add(createDate, logFile.FullName)
            End If
          ElseIf fileName.StartsWith("encrypt") Then
            If Not allFiles(1).Contains(createDate) Then
              allFiles(1).Add(createDate, logFile.FullName)
            End If
          End If
        Next

        ' Only the last six entries of each list, in key order, are archived. With nine distinct
        ' days, minList = max(9 - 6, 0) = 3, so indices 3 to 8 are added; with four days all four
        ' are added.
        For i As Int32 = 0 To 1
          Dim list As IList = allFiles(i).GetValueList()
          Dim minList As Integer = Math.Max(list.Count - 6, 0)
          For j As Integer = minList To list.Count - 1
            files.Add(Relative(list(j).ToString))
          Next
        Next

        ' The existence test uses a name relative to the current directory.
        If File.Exists("IDEP_LOG.txt") Then
          files.Add(Relative("IDEP_LOG.txt"))
        End If

        ' Views for standard reports
        Dim vfile As String = Deployment.MemberStateFile("Config", "Cna_Views.eml")

        ' Every file in the views folder is archived except Cna_Views.eml itself, matched
        ' case-insensitively on the end of the path.
        If File.Exists(vfile) Then
          For Each file As String In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(vfile))
            If Not file.ToUpper(System.Globalization.CultureInfo.InvariantCulture).EndsWith("Cna_Views.eml".ToUpper(System.Globalization.CultureInfo.InvariantCulture)) Then
              files.Add(Relative(file))
            End If
          Next
        End If

        ' Connections are closed only after all paths are gathered, and are reopened below once
        ' compression ends.
        If Not OverallContext.CloseConnections(suppliedFileName Is Nothing) Then Return False

        Main.ProgressBar.Reset()
        Main.ProgressBar.MayInterrupt = True
        ' Progress callbacks go to the main progress bar, which allows the user to interrupt the
        ' compression.
        Compression.Utility.ShowProgress = AddressOf Main.ProgressBar.ShowInterrupted

        Backup = Compression.Utility.Compress(files, backupFileName)
        Backup = Not Main.ProgressBar.Interrupted

        ' The marker exists only for the archive, so it is removed right after compression.
        FileSystem.Utility.DeleteFile(backupMarker)

        OverallContext.ReopenConnections()

        ' Only a successful backup is logged. An interactive one also refreshes the restore list
        ' so that the new archive shows up.
        If Backup Then
          WriteToMaintenanceLog(backupFileName, Date.Now, "Backup", versionInfo.CanonicalVersion)
          If suppliedFileName Is Nothing Then
            Dim restoreActor As ActorX.ListActor = CType(Main.MainWindow.FindActor(GetType(Actors.RestoreListActor)), ActorX.ListActor)
            If restoreActor IsNot Nothing Then restoreActor.RefreshList(True)
          End If
        End If
        Return Backup
      Catch ex As Exception
        EH.Handler.Report(ex, backupFileName)
        If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
        Return False
      Finally
        ' Runs on every exit after the maintenance check, including exceptions: it releases the
        ' lock, shows the outcome in interactive mode and resets the progress bar.
        Support.ReleaseLock()
        If suppliedFileName Is Nothing AndAlso backupFileName IsNot Nothing Then
          If Backup Then
            Localisation.Message.ShowInformation("OperationComplete", Localisation.ResourceManager.GetCaption("Backup"), backupFileName)
          Else
            Localisation.Message.ShowWarning("OperationAborted", Localisation.ResourceManager.GetCaption("Backup"), backupFileName)
          End If
        End If
        Main.ProgressBar.Reset()
      End Try
    End Function

    ''' <summary>
    ''' Removes the current directory from the path and then one leading separator. For example,
    ''' with current directory C:\App, C:\App\Data\x.mdb becomes Data\x.mdb; a path outside that
    ''' directory comes back unchanged.
    ''' </summary>
    Private Shared Function Relative(ByVal file As String) As String
      file = file.Replace(System.Environment.CurrentDirectory, "")
      If file.StartsWith("\") OrElse file.StartsWith(Path.DirectorySeparatorChar) Then file = file.Substring(1)
      Return file
    End Function

    ''' <summary>
    ''' Loads the existing maintenance log when present, appends one row (timestamp, action code,
    ''' file, version, current Psi id) and rewrites the whole file. Non-critical errors are reported
    ''' and not rethrown.
    ''' </summary>
    Public Shared Sub WriteToMaintenanceLog(ByVal backupFile As String, ByVal timestamp As Date, ByVal actionCode As String, ByVal version As String)
      Dim maintenance As Schemas.Maintenance = Nothing
      Try
        maintenance = New Schemas.Maintenance()
        Dim infoFile As String = Deploy("MaintenanceLog")
        If File.Exists(infoFile) Then maintenance.ReadXml(infoFile)
        ' Concatenating with "" turns the current id into a string even when it is Nothing.
        maintenance.Backups.AddBackupsRow(timestamp, actionCode, backupFile, version, "" & PsiContext.CurrentId)
        maintenance.WriteXml(infoFile)
      Catch ex As Exception
        EH.Handler.Report(ex, backupFile)
        If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
      Finally
        If maintenance IsNot Nothing Then
          maintenance.Dispose()
          maintenance = Nothing
        End If
      End Try
    End Sub

#End Region

#Region "Restore"

    ''' <summary>
    ''' Returns True only when the archive was unpacked, or a TNG archive was prepared. The finally
    ''' block then logs the restore, refreshes the restore list and either updates the view or, for
    ''' TNG, exits the application.
    ''' </summary>
    Public Shared Function Restore(ByVal backupFile As String) As Boolean
      ' When the given name does not exist, the same name with .pritalor and then .zip is tried. The
      ' GoTo skips the not-found message as soon as one of them exists.
      If Not File.Exists(backupFile) Then
        Dim fN As String = backupFile
        For Each ext As String In New String() {".pritalor", ".zip"}
          backupFile = Path.ChangeExtension(fN, ext)
          If File.Exists(backupFile) Then
            GoTo fileFound
          End If
        Next
        Localisation.Message.ShowInformation("FileDoesNotExist", fN)
        Return False
      End If
fileFound:
      ' As in Backup, a failed check returns before the Try, so the lock-release Finally does not
      ' run.
      If Not Support.MaintenanceOperationPossible("Restore") Then Return False

      Dim maintenanceFile As String = Deploy("MaintenanceLog")
      Dim renameMaintenanceBackup As String = Path.ChangeExtension(maintenanceFile, ".bak")
      Dim usersInfoFile As String = Deploy("UsersInfo")
      Dim renameUserInfoBackup As String = Path.ChangeExtension(usersInfoFile, ".bak")

      Dim operationResult As Boolean
      Dim maintenanceInfoRenamed As Boolean
      Dim userInfoRenamed As Boolean

      Dim restoreVersion As String = Nothing

      Dim isTng As Boolean

      Try
        If Not Localisation.Message.Confirm("StartOperation", Localisation.ResourceManager.GetCaption("Restore"), backupFile) Then Return False
        Main.MainWindow.Enable(False)
        Dim backupMarker As String = Deploy("BackupMarker")
        Dim tngMarker As String = "Ideptng.inf"
        ' ChangeExtension adds the dot, so the marker is extracted alone to a .tmp file beside the
        ' deployed marker path.
        Dim zipMarker As String = Path.ChangeExtension(backupMarker, "tmp")
        Main.ProgressBar.Reset()
        Main.ProgressBar.MayInterrupt = True
        Compression.Utility.ShowProgress = AddressOf Main.ProgressBar.ShowInterrupted

        ' A regular backup is recognised by the presence of the marker entry; otherwise the TNG
        ' marker is tried, and if neither exists the archive is rejected.
        If Compression.Utility.Inflate(backupFile, Path.GetFileName(backupMarker), zipMarker, True) Then
          If MsAndVersionOk(zipMarker, restoreVersion, False) Then
            ' The work area is saved before shutdown and restored after the restart.
            WorkArea.Save()
            Dim closedToSystem As Boolean = ViewX.Manager.CloseAllForms()
            ' FullClosedown is attempted only when all forms closed; any refusal aborts the
            ' restore before a file is touched.
            If closedToSystem Then closedToSystem = OverallContext.FullClosedown()
            If Not closedToSystem Then
              Localisation.Message.ShowWarning("OperationAborted", Localisation.ResourceManager.GetCaption("Restore"), backupFile)
            Else
              ' The local maintenance log and users file are moved to .bak first, because
              ' unpacking the archive may overwrite them; they are put back after the TNG branch
              ' ends.
              If File.Exists(maintenanceFile) Then
                FileSystem.Utility.DeleteFile(renameMaintenanceBackup)
                maintenanceInfoRenamed = FileSystem.Utility.Rename(maintenanceFile, renameMaintenanceBackup)
              End If
              If File.Exists(usersInfoFile) Then
                FileSystem.Utility.DeleteFile(renameUserInfoBackup)
                userInfoRenamed = FileSystem.Utility.Rename(usersInfoFile, renameUserInfoBackup)
              End If
              Dim psi As String = Deploy("Psi", "*")
              Dim psiDirectory As String = Path.GetDirectoryName(Deploy("Psi", "*"))
              FileSystem.Utility.CreateDirectory(psiDirectory)
              ' Every existing .mdb in the Psi folder is deleted so that no database absent from
              ' the archive survives. A file that cannot be deleted only produces a warning.
              For Each existFile As String In Directory.GetFiles(psiDirectory, "*.mdb")
                If Not FileSystem.Utility.DeleteFile(existFile) Then
                  Localisation.Message.ShowWarning("NoPermission", Path.GetFileName(existFile))
                End If
              Next
              EH.Handler.WrapUp()
              ' The whole archive is unpacked into the base directory; the entries hold paths
              ' relative to the current directory at backup time.
              If Compression.Utility.Inflate(backupFile, Deployment.BaseDirectory & Path.DirectorySeparatorChar) Then
                operationResult = True
                Localisation.Message.ShowInformation("OperationComplete", Localisation.ResourceManager.GetCaption("Restore"), backupFile)
              Else
                Localisation.Message.ShowError("UnzipError", backupFile)
              End If

              ' Perform Fixes after restore
              For Each PsiFile As String In Directory.GetFiles(Path.GetDirectoryName(psi), "*.mdb")
                ' Each restored database goes through the upgrade fixes. Only an AppException
                ' whose inner exception is not critical is swallowed, and the loop moves on.
                Try
                  UpgradePsi.FixServiceCodesAndNoTA(PsiFile)
                  UpgradePsi.AddInfoToReturnHeaders(PsiFile)
                Catch ex As AppException When Not EH.Handler.IsCritical(ex.InnerException)
                  ' Already logged by UpgradePsi; the restore goes on.
                End Try
              Next
              UpgradePsi.FixNetLocalDatabase(Deploy("Local"))


              ' When no Psi is active after the restart, the first declarant is selected if any
              ' exists.
              OverallContext.RestartAfterClosedown()
              WorkArea.Restore()
              If Not PsiContext.IsPresent AndAlso OverallContext.CcDeclarants.Count > 0 Then
                Main.MainWindow.SwitchPsi(OverallContext.CcDeclarants.GetByIndex(0).Key)
              End If
              Main.MainWindow.ShowReturnsList()
            End If

          Else
            ' restoreVersion carries the archive version, plus "-" and its member-state code when
            ' that code differed.
            Localisation.Message.ShowWarning("InvalidBackupVersion", backupFile, restoreVersion)
          End If
          FileSystem.Utility.DeleteFile(zipMarker)

        ElseIf Compression.Utility.Inflate(backupFile, tngMarker, zipMarker, True) Then
          isTng = True
          If Not MsAndVersionOk(zipMarker, restoreVersion, True) Then
            Localisation.Message.ShowWarning("InvalidBackupVersion", backupFile, restoreVersion)
          Else
            ' TNG archives skip the version comparison; only the member-state code must match.
            operationResult = RestoreTngBackup(backupFile)
          End If
          ' Set after the check so that the maintenance log records this literal instead of the
          ' version read from the marker.
          restoreVersion = "IDEP.TNG"

          FileSystem.Utility.DeleteFile(zipMarker)
        Else
          Localisation.Message.ShowWarning("InvalidBackup", backupFile)
        End If
        ' The preserved maintenance log always replaces whatever the archive brought, so local
        ' history survives the restore.
        If maintenanceInfoRenamed Then
          FileSystem.Utility.DeleteFile(maintenanceFile)
          FileSystem.Utility.Rename(renameMaintenanceBackup, maintenanceFile)
        End If
        ' The preserved users file returns only when the archive did not supply one.
        If userInfoRenamed AndAlso Not File.Exists(usersInfoFile) Then
          FileSystem.Utility.Rename(renameUserInfoBackup, usersInfoFile)
        End If
        If operationResult Then
          Extensions.View.ViewManager.Reload()
        End If
        Return operationResult
      Catch ex As Exception
        EH.Handler.Report(ex, backupFile)
        If EH.Handler.IsCritical(ex) Then Throw New AppException(ex, backupFile)
        Return False

      Finally
        Support.ReleaseLock()
        If operationResult Then
          WriteToMaintenanceLog(backupFile, Date.Now, "Restore", restoreVersion)
          Dim restoreActor As ActorX.ListActor = CType(Main.MainWindow.FindActor(GetType(Actors.RestoreListActor)), ActorX.ListActor)
          If restoreActor IsNot Nothing Then restoreActor.RefreshList(True)
        End If
        Main.ProgressBar.Reset()
        Main.MainWindow.Enable(True)
        If operationResult Then
          If isTng Then
            Main.MainWindow.ExitInvoke(Nothing)
          Else
            Main.MainWindow.UpdateView()
          End If
        End If
      End Try
    End Function

    ''' <summary>
    ''' Restore tng_restore.pritalor. A restore file saved in the old version
    ''' </summary>
    ''' <param name="backupFile">Full Name of the Files (Temporary Path)</param>
    ''' <returns>True if successful</returns>
    Private Shared Function RestoreTngBackup(ByVal backupFile As String) As Boolean
      ' Refuses to continue if the old member-state directory already exists, so an earlier unpack
      ' is never overwritten. It unpacks the archive there, moves every .mdb except edi, local and
      ' idep into its PSI subfolder, and writes a Restore_IP.txt note plus two copies of the empty
      ' database.
      Dim restore As StreamWriter = Nothing
      Try
        If Not Localisation.Message.Confirm("UpgradeBackup", backupFile) Then Return False

        Dim oldMsDir As String = Deployment.OldMemberStateDirectory
        ' Reaching the warning requires either an existing directory or a failed creation.
        If Directory.Exists(oldMsDir) OrElse Not FileSystem.Utility.CreateDirectory(oldMsDir) Then
          Localisation.Message.ShowWarning("CantCreateDirectory", oldMsDir)
          Return False
        End If

        Dim psiDirectory As String = Path.Combine(oldMsDir, "PSI")
        If Not FileSystem.Utility.CreateDirectory(psiDirectory) Then
          Return False
        End If

        If Not Compression.Utility.Inflate(backupFile, oldMsDir & Path.DirectorySeparatorChar) Then
          Localisation.Message.ShowWarning("InvalidBackup", backupFile)
          Return False
        End If

        For Each EmptyFile As String In Directory.GetFiles(oldMsDir, "*.mdb")
          Dim emptyFileWithoutExtension As String = Path.GetFileNameWithoutExtension(EmptyFile).ToLower(CultureInfo.InvariantCulture)
          Dim renameTo As String = Nothing
          Select Case emptyFileWithoutExtension
            Case "edi", "local", "idep"
            Case Else
              renameTo = Path.Combine(psiDirectory, Path.GetFileName(EmptyFile))
          End Select
          ' A failed move stops the whole preparation and returns False, possibly leaving some
          ' databases already moved.
          If renameTo IsNot Nothing AndAlso Not FileSystem.Utility.Rename(EmptyFile, renameTo) Then
            Localisation.Message.ShowWarning("CantCreateFile", renameTo)
            Return False
          End If
        Next

        restore = New StreamWriter(Deploy("Restore_IP.txt"), False, System.Text.Encoding.Default)
        restore.WriteLine("Restore in progress")
        ' Closing at once writes the file; the Finally only covers an exception raised before this
        ' point.
        restore.Close() : restore = Nothing

        FileSystem.Utility.CopyFile(Deploy("EmptyDatabase"), Path.Combine(psiDirectory, "dummy.mdb"))
        FileSystem.Utility.CopyFile(Deploy("EmptyDatabase"), Path.Combine(Deployment.OldMemberStateDirectory(), "Ms_dummy.mdb"))

        Return True

      Catch ex As Exception
        EH.Handler.Report(ex, backupFile)
        If EH.Handler.IsCritical(ex) Then Throw New AppException(ex, backupFile)
        Return False
      Finally
        If restore IsNot Nothing Then restore.Close() : restore = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Reads only the first two marker lines: line one must start with MS= and line two gives the
    ''' version after "IDEPVersion=" is removed. A missing second line or an unparsable version
    ''' raises an exception that ends in a non-critical False.
    ''' </summary>
    Private Shared Function MsAndVersionOk(ByVal marker As String, ByRef restoreVersion As String, ByVal isTng As Boolean) As Boolean
      '       The new backup file (since 28-06-2011) has the following structure:
      '       MS=BG                       ' Encoded
      '       IDEPVersion=v4.3.6          ' Full version number
      '       IDEPYear=2009               ' But unused, fixe version to 11 or 2011 for CN after
      '       Date=14/04/2010 10:26
      '       UserId=UIP                  ' Who made the backup
      '       MsPath=C:\IDEPTNG           ' The directory where the MS is located (can change)
      '       BackupFile=C:\MSTNG\Backup\INSTANCE\IDEPBAK_14042010.zip
      '       PSIs=DE0001|DE0002           ' List of declarants separated by |
      Dim restoreMarker As StreamReader = Nothing
      Try
        restoreMarker = New StreamReader(marker, System.Text.Encoding.Default)
        Dim ms As String = restoreMarker.ReadLine
        If ms Is Nothing OrElse Not ms.StartsWith("MS=") Then Return False

        Dim version As String = restoreMarker.ReadLine
        restoreVersion = version.Replace("IDEPVersion=", "")
        ms = ms.Replace("MS=", "")

        ' The member-state code must equal the current one converted the same way Backup wrote it;
        ' on mismatch the code is appended to restoreVersion for the warning text.
        If ms <> Culture.EU.ConvertMemberState(OverallContext.MemberState) Then
          restoreVersion = restoreVersion & "-" & ms
          Return False
        End If

        If isTng Then Return True

        ' Accepts the same major version or one major behind. For example, current 12 with a dump
        ' of 11.2.0 passes, while current 13 with a dump of 11 fails.
        Dim currentVersion As New System.Version(SystemSupport.VersionInfo.FileVersion)
        Dim dumpedVersion As New System.Version(restoreVersion)

        If currentVersion.Major = dumpedVersion.Major Then Return True
        If currentVersion.Major = dumpedVersion.Major + 1 Then Return True

        ' A current major of 11 or of 2011 and above also accepts any dump with major 4 or higher,
        ' so current 11 with a dump of 4.3.6 passes.
        If currentVersion.Major = 11 OrElse currentVersion.Major >= 2011 Then
          If dumpedVersion.Major >= 4 Then
            Return True
          End If
        End If

        Return False

      Catch ex As Exception
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
        Return False
      Finally
        If restoreMarker IsNot Nothing Then restoreMarker.Close() : restoreMarker = Nothing
      End Try
    End Function

#End Region
    ''' <summary>
    ''' Ask user
    ''' </summary>
    Public Shared Function GetBackupFileName(ByVal forWriting As Boolean) As String
      ' Starts the dialog in the folder of the most recently used backup file, otherwise in
      ' BackupDirectory. Writing proposes IDEPBAK_ followed by the day, month and year in eight
      ' digits and the .pritalor extension; reading offers a *.pritalor filter.
      Dim defaultBackupDirectory As String
      Dim preferences As New Settings.Preferences()
      defaultBackupDirectory = preferences.MruBackup

      Dim defaultBackupFile As String
      If Not String.IsNullOrEmpty(defaultBackupDirectory) Then
        defaultBackupDirectory = Path.GetDirectoryName(defaultBackupDirectory)
      Else
        defaultBackupDirectory = BackupDirectory
      End If

      Dim defaultDate As Date = Date.Now
      defaultBackupFile = "IDEPBAK"
      Dim caption As String
      If forWriting Then
        caption = Localisation.ResourceManager.GetCaption("BackupFile")
        defaultBackupFile = Path.Combine(defaultBackupDirectory, defaultBackupFile & "_" & defaultDate.ToString("ddMMyyyy", CultureInfo.InvariantCulture) & ".pritalor")
      Else
        caption = Localisation.ResourceManager.GetCaption("RestoreFile")
        defaultBackupFile = Path.Combine(defaultBackupDirectory, "*.pritalor")
      End If
      defaultBackupFile = FileSystem.Prompt.GetFile(defaultBackupFile, caption, FileSystem.FileType.Backup, forWriting, ".pritalor")
      ' A save target in a directory that the warning helper flags is dropped, as is a cancelled
      ' dialog; both return Nothing.
      If forWriting AndAlso
         Warnings.WarnProtectedDirectory(defaultBackupFile) Then Return Nothing
      If defaultBackupFile Is Nothing Then Return Nothing

      ' The chosen full path becomes the new most-recent entry, and only its directory is reused
      ' next time.
      preferences.MruBackup = defaultBackupFile
      Return defaultBackupFile
    End Function

    Private Sub New()
    End Sub

  End Class

End Namespace
