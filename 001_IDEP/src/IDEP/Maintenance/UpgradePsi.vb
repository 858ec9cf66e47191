' Migrates data from an old member-state directory into the current one, and picks one of two
' source layouts. If MS_*.mdb files are present, UpgradeTng handles it; otherwise UpgradeNet does.
' UpgradeNetOrTng decides whether to run and opens a log window that every helper writes to
' through the shared _logger. Afterwards it compacts the local database, keeps or removes the old
' directory and prunes Cn8 data files. Both paths first rebuild the local database, which fills
' the shared _declarants list and reloads template import definitions from ms.xml; only then are
' the per-declarant PSI databases copied or converted, so that order must be kept. XML records
' reach their target tables through the Store* callbacks, which see those tables only via shared
' fields that are set just before the read and cleared right after.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Text
Imports Microsoft.Win32

Imports Importer
Imports IDEP.CacheObjects
Imports IDEP.Context
Imports IDEP.Schemas
Imports EH
Imports IDEP.Utils.BackupManagement
Imports Jalvedor.Database
Imports Jalvedor.Types.PritalorConvert
Imports Jalvedor.Xml
Imports Jalvedor.Language
Imports IDEP.Maintenance
Imports IDEP.Screens
Imports Jalvedor.Strings
Imports Caching
Imports Logging


Namespace IDEP.Maintenance
''' <summary>
''' Every member is shared and there are no instances, so each run overwrites the shared fields
''' below; they are the channel between the steps of one run, and two runs at the same time would
''' share them.
''' </summary>
Public NotInheritable Class UpgradePsi
  ''' <summary>
  ''' UpgradeNetOrTng sets this to its log window and clears it in its Finally. UpgradeNet,
  ''' UpgradeTng, UpgradeLocalDatabase, UpgradePsiDatabase and ExBE3_TruncatePsiId call it without a
  ''' null check, so they depend on that setup.
  ''' </summary>
  Private Shared _logger As IFormattedLogger
  ''' <summary>
  ''' Holds the declarant identifiers from the Declarants table of the rebuilt local database.
  ''' FixNetLocalDatabase fills it on the Net path and UpgradeLocalDatabase on the Tng path; the PSI
  ''' loops use it to choose which databases to carry over, and UpgradeNetOrTng sets it to Nothing
  ''' when it finishes.
  ''' </summary>
  Private Shared _declarants As ArrayList
  ''' <summary>
  ''' Only SetMemberState assigns this. It drives the Belgian identifier truncation, the DK/SE
  ''' value-field mapping in FixImportFormats, the EMU exchange-rate filter and the DK and LU
  ''' template exceptions in StoreTemplates.
  ''' </summary>
  Private Shared _country As Culture.EU.MemberState
  ''' <summary>
  ''' True after a successful or failed upgrade from the MS_*.mdb layout, unless that run was a
  ''' restore; each UpgradeNetOrTng call resets it to False first.
  ''' </summary>
  Private Shared _tngUpgraded As Boolean
  ''' <summary>
  ''' Collects Belgian declarant ids whose shortened file name already existed, each followed by two
  ''' spaces; UpgradeNetOrTng shows the text to the user whenever it is not Nothing.
  ''' </summary>
  Private Shared _duplicateBelgianPsis As String
  ''' <summary>
  ''' These adapters and the tables below exist only during one LoadCnaTemplates call. They are
  ''' shared so that the XmlProcessor callbacks StoreTemplates, StoreTemplatesFields and
  ''' StoreExchangeRates can add rows to them.
  ''' </summary>
  Private Shared _definitionAdapter As PritalorDataAdapter
  Private Shared _fieldsAdapter As PritalorDataAdapter
  Private Shared _definitionTable As DataTable
  Private Shared _fieldTable As DataTable
  Private Shared _exchangeRateTable As DataTable
  ''' <summary>
  ''' Snapshot of the template definitions as they were before RestructureTemplates deleted them,
  ''' looked up by the template name from the XML. StoreTemplates uses it to keep user-customised
  ''' values; outside that window it is Nothing, so BootstrapLocal stores XML values only.
  ''' </summary>
  Private Shared _definitionCache As Cache

  ''' <summary>
  ''' Private, so no instance can be created.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' A logger set here by a caller does not survive UpgradeNetOrTng, which replaces it with its own
  ''' log window and sets it back to Nothing in its Finally.
  ''' </summary>
  Public Shared Property Logger() As IFormattedLogger
    Get
      Return _logger
    End Get
    Set(ByVal value As IFormattedLogger)
      _logger = value
    End Set
  End Property
  Public Shared ReadOnly Property Country() As Culture.EU.MemberState
    Get
      Return _country
    End Get
  End Property

  ''' <summary>
  ''' Until this is called, _country holds the enum's default value, so any member-state-specific
  ''' behaviour depends on calling it before an upgrade.
  ''' </summary>
  Public Shared Sub SetMemberState(ByVal country As Culture.EU.MemberState)
    _country = country
  End Sub

  Public Shared ReadOnly Property TngUpgraded() As Boolean
    Get
      Return _tngUpgraded
    End Get
  End Property

  ''' <summary>
  ''' Returns True whenever the old member-state directory exists, even with no PSI databases in it;
  ''' in that case UpgradeNetOrTng just deletes the directory without upgrading.
  ''' </summary>
  Public Shared Function NeedUpgrade() As Boolean

    Return (Directory.Exists(Deployment.OldMemberStateDirectory))
  End Function

  ''' <summary>
  ''' Returns True when nothing needed upgrading or the user declined; otherwise it returns the
  ''' result of the chosen upgrade path. A non-critical exception is logged, reported with an error
  ''' message and returned as False; a critical one is rethrown wrapped in AppException.
  ''' </summary>
  Public Shared Function UpgradeNetOrTng() As Boolean
    Dim restoring As Boolean
    Dim doUpgrade As Boolean
    Dim success As Boolean
    Dim logWriter As Screens.Logger = Nothing

    _tngUpgraded = False
    Try
      ' An upgrade is planned only when the old psi folder holds .mdb files. A Restore_IP.txt
      ' marker means a restore, and the question is skipped. PSI files already in the new psi
      ' folder trigger an overwrite prompt. An old directory without PSI files is simply deleted.
      If (Directory.Exists(Deployment.OldMemberStateDirectory)) Then
        'remove databases without PSI
        If Directory.Exists(Path.Combine(Deployment.OldMemberStateDirectory, "psi")) AndAlso Directory.GetFiles(Path.Combine(Deployment.OldMemberStateDirectory, "psi"), "*.mdb").Length > 0 Then
          doUpgrade = True
          If (File.Exists(Deployment.Deploy("Restore_IP.txt"))) Then
            restoring = True
          ElseIf Directory.Exists(Path.Combine(Deployment.MemberStateDirectory, "psi")) AndAlso Directory.GetFiles(Path.Combine(Deployment.MemberStateDirectory, "psi"), "*.mdb").Length > 0 Then
            Dim buttons(2) As String
            buttons(0) = "Delete"
            buttons(1) = "@Retry"
            buttons(2) = "@Ignore"
            ' The Abort/Retry/Ignore results carry the custom captions above. Abort, shown as
            ' Delete, discards the old directory without upgrading. Retry upgrades over the
            ' existing data, because UpgradeNet and UpgradeTng both wipe the new PSI folder.
            ' Ignore leaves both directories untouched.
            Select Case (Localisation.Message.Show("UpgradeNetOverwrite", "", MessageBoxIcon.Question, MessageBoxButtons.AbortRetryIgnore, MessageBoxDefaultButton.Button3, buttons))
              Case DialogResult.Abort
                FileSystem.Utility.DeleteDirectory(Deployment.OldMemberStateDirectory, True)
                doUpgrade = False

              Case DialogResult.Retry
                doUpgrade = True

              Case DialogResult.Ignore
                doUpgrade = False
            End Select
          End If
        Else
          FileSystem.Utility.DeleteDirectory(Deployment.OldMemberStateDirectory, True)
        End If
      End If
      If (doUpgrade) Then
        ' The log is written to UpgradePsi.Log during the run and renamed to UpgradePsiOk.Log at
        ' the end, whatever the value of success; only an exception thrown before the rename
        ' leaves it under the first name.
        logWriter = New Screens.Logger(Deployment.Deploy("LogDirectory", "UpgradePsi.Log"))
        _logger = logWriter
        logWriter.Text = Localisation.ResourceManager.GetCaption("UpgradePsi")
        logWriter.Show()
        ' The layout is recognised only by MS_*.mdb files directly in the old directory.
        ' _tngUpgraded is set after the chosen path returns, so an exception inside it leaves the
        ' flag False.
        Dim wasTng As Boolean = Directory.GetFiles(Deployment.OldMemberStateDirectory, "MS_*.mdb").Length > 0

        If (wasTng) Then
          success = UpgradeTng(Deployment.OldMemberStateDirectory, Deployment.MemberStateDirectory)
        Else
          success = UpgradeNet(Deployment.OldMemberStateDirectory, Deployment.MemberStateDirectory)
        End If
        _tngUpgraded = wasTng
        If (success) Then
          ' A failed compaction of the local database is logged but does not change the returned
          ' result.
          Dim fileName As String = Deployment.Deploy("Local")
          'Compact the local database
          If Not Database.Utility.Compact(fileName, True) Then
            logWriter.Format("*** Compacting {0} failed", fileName)
          End If
        End If
        ' A restore never reports _tngUpgraded. Its marker and the old directory are removed only
        ' on success, so a failed restore leaves both in place for another attempt.
        If (restoring) Then
          _tngUpgraded = False
        End If
        If (restoring) Then
          If (success) Then
            FileSystem.Utility.DeleteFile(Deployment.Deploy("Restore_IP.txt"))
            FileSystem.Utility.DeleteDirectory(Deployment.OldMemberStateDirectory, True)
          End If
        End If
        ' After a successful normal upgrade from the MS_*.mdb layout, the old directory is renamed
        ' into a side-track copy, but only if no side-track copy exists yet. In every other
        ' successful case, an aged side-track copy is removed and the old directory is deleted.
        ' Cn8 pruning runs only after such a successful non-restore upgrade.
        If Not restoring Then
          If success Then
            ' Built by plain string concatenation, so an old directory such as C:\Data\AB_old
            ' gives C:\Data\AB_oldTng.
            Dim sideTrackDir As String = Deployment.OldMemberStateDirectory + "Tng"
            Dim readmeFile As String = Path.Combine(sideTrackDir, "README.TXT")

            If wasTng AndAlso Not Directory.Exists(sideTrackDir) Then
              KeepTngSideTrackCopy(sideTrackDir, readmeFile)
            Else
              RemoveTngSideTrackCopy(sideTrackDir, readmeFile)
              FileSystem.Utility.DeleteDirectory(Deployment.OldMemberStateDirectory, True)
            End If

            RemoveOldCn8databases()
          End If
        End If
        ' SqlErrors is a counter kept by Upgrade.Utility; it is reported in the log but never
        ' affects the result.
        If Upgrade.Utility.SqlErrors <> 0 Then
          logWriter.Format("{0} sql errors occurred", Upgrade.Utility.SqlErrors)
        End If
        logWriter.WriteHeader("~OperationComplete")
        logWriter.CloseLog()
        Dim logFileName As String = Deployment.Deploy("LogDirectory", "UpgradePsiOk.Log")
        If (File.Exists(logFileName)) Then
          FileSystem.Utility.DeleteFile(logFileName)
        End If
        File.Move(Deployment.Deploy("LogDirectory", "UpgradePsi.Log"), logFileName)
        ' Set by ExBE3_TruncatePsiId when a shortened Belgian id clashed with an existing
        ' database, so the user can correct those declarants by hand.
        If _duplicateBelgianPsis IsNot Nothing Then
          Localisation.Message.ShowInformation("FixDeclarantId", _duplicateBelgianPsis)
        End If
        Return success
      End If
      Return True
    Catch ex As Exception
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
      Handler.Log(ex)
      If Logger IsNot Nothing Then
        logWriter.WriteLine("Error during PSI upgrade:")
        logWriter.WriteLine(ex.Message)
      End If
      Localisation.Message.ShowError("UpgradeFailed")
      Return False

    Finally
      ' Runs on every exit path: the shared logger and declarant list are cleared so the next call
      ' starts fresh, and the log window is disposed even after an error.
      _logger = Nothing
      If logWriter IsNot Nothing Then
        logWriter.Dispose()
        logWriter = Nothing
      End If
      _declarants = Nothing
    End Try
  End Function

  ''' <summary>
  ''' If the rename of the old directory fails, nothing else happens and no README is written. The
  ''' README text is written in the system default encoding. Non-critical exceptions are only
  ''' logged, so failing to keep the copy never fails the upgrade.
  ''' </summary>
  Private Shared Sub KeepTngSideTrackCopy(ByVal sideTrackDir As String, ByVal readmeFile As String)

    Dim writer As StreamWriter = Nothing

    Try
      If Not FileSystem.Utility.RenameDirectory(Deployment.OldMemberStateDirectory, sideTrackDir) Then Return

      writer = New StreamWriter(readmeFile, False, Encoding.Default)

      writer.WriteLine("This directory contains a backup of your old IDEP installation")
      writer.WriteLine("If IDEP.NET works fine it can be deleted")
      writer.WriteLine("In case of emergency the old IDEP installation can be restored as follows:")
      writer.WriteLine(" 1) Remove the idep installation using add/remove programs in the control panel")
      writer.WriteLine("    When the question is asked    LEAVE THE DATA!!! DO NOT DELETE IT")
      writer.WriteLine(" 2) Delete the <MS> directory (where <MS> is the iso-code of your country")
      writer.WriteLine(" 3) Delete the IDEP.EXE file from the installation directory")
      writer.WriteLine(" 4) Rename the directory <MS>_oldTng to <MS>")
      writer.WriteLine(" 5) Install the 'old' IDEP package by running setup.")
      writer.WriteLine(" 6) Start Login.exe. The old IDEP package should now be running.")
      writer.WriteLine()
      writer.WriteLine("This directory will be automatically removed in due time.")
      writer.WriteLine("In case of questions or problems contact your National Statistical Organisation")

    Catch ex As Exception
      Handler.Log(ex, sideTrackDir, readmeFile)
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
    Finally
      If (writer IsNot Nothing) Then writer.Close() : writer = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Deletes the side-track copy only once the README's creation time plus nine months lies before
  ''' now. A README created ten months ago leads to deletion; one created eight months ago keeps the
  ''' copy. Without a README the copy is never deleted here.
  ''' </summary>
  Private Shared Sub RemoveTngSideTrackCopy(ByVal sideTrackDir As String, ByVal readmeFile As String)

    If (Directory.Exists(sideTrackDir) AndAlso File.Exists(readmeFile)) Then
      Dim date1 As DateTime = Directory.GetCreationTime(readmeFile)
      If (Date.Compare(date1.AddMonths(9), Date.Now) < 0) Then
        FileSystem.Utility.DeleteDirectory(sideTrackDir, True)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Returns False straight away if the new psi folder cannot be recreated, or if local.mdb cannot
  ''' be copied or fixed. A failed copy of one PSI only sets totalStatus to False, so the remaining
  ''' PSIs are still processed. Any exception is wrapped in AppException for UpgradeNetOrTng to
  ''' handle.
  ''' </summary>
  Private Shared Function UpgradeNet(ByVal source As String, ByVal destination As String) As Boolean
    Dim totalStatus As Boolean

    totalStatus = True
    Try
      _logger.WriteHeader("~UpgradePsi")
      '**** 1 Copy psis
      Dim oldPsi As String = Path.Combine(source, "psi")
      Dim newPsi As String = Path.Combine(destination, "psi")
      ' The new psi folder is wiped first, so PSI databases already there, as in the Retry answer
      ' to the overwrite prompt, are replaced.
      If Not FileSystem.Utility.DeleteDirectory(newPsi, True) Then Return False
      If Not FileSystem.Utility.CreateDirectory(newPsi) Then Return False
      _logger.WriteHeader("~ExchangeRates")
      _logger.WriteHeader("~ImportDefinitions")

      If Not FileSystem.Utility.CopyFile(Path.Combine(source, "local.mdb"), Path.Combine(destination, "local.mdb")) Then Return False
      ' Must run before the loop below, because it fills _declarants, which the loop consults for
      ' every file.
      If Not FixNetLocalDatabase(Path.Combine(destination, "local.mdb")) Then Return False

      For Each psiFile As String In Directory.GetFiles(oldPsi, "*.mdb")
        psiFile = Path.GetFileName(psiFile)
        Dim psiDestination As String = Path.Combine(newPsi, psiFile)
        Dim psiSource As String = Path.Combine(oldPsi, psiFile)
        _logger.WriteHeader(Localisation.ResourceManager.GetCaption("PSIDetails") + ": " + Path.GetFileNameWithoutExtension(psiFile))
        ' Only databases whose file name without extension is a declarant id in the fixed local
        ' database are copied; psi\ABC.mdb is carried over only if Declarants contains ABC.
        If (_declarants.Contains(Path.GetFileNameWithoutExtension(psiFile))) Then
          If Not FileSystem.Utility.CopyFile(psiSource, psiDestination) Then
            totalStatus = False
          Else
            ' The copy is compacted before it is patched. FixServiceCodesAndNoTA and
            ' AddInfoToReturnHeaders each open their own exclusive connection, so the file must
            ' not be held open elsewhere at that point.
            If Not Database.Utility.Compact(psiDestination, True) Then
              _logger.Format("*** Compacting {0} failed", psiDestination)
            End If
            FixServiceCodesAndNoTA(psiDestination)
            AddInfoToReturnHeaders(psiDestination)
          End If
        Else
          _logger.Format("*** Database ignored; not part of list-of-declarants", psiFile)
        End If
      Next
      '*** Load Log file
      Dim logFile As String = Deployment.Deploy("MaintenanceLog")
      Dim oldLog As String = Path.Combine(source, Path.GetFileName(logFile))
      ' The maintenance log is taken from the old directory under the same file name that
      ' Deployment uses for the new one.
      If (File.Exists(oldLog)) Then
        FileSystem.Utility.CopyFile(oldLog, logFile)
      End If
      Dim newLog As String = Path.Combine(destination, "Log")
      Dim oldLogDir As String = Path.Combine(source, "Log")
      FileSystem.Utility.CreateDirectory(newLog)

      If (Directory.Exists(oldLogDir)) Then
        For Each logFileName As String In Directory.GetFiles(oldLogDir)
          ' Only log files last written less than a year before today are carried over. On a name
          ' clash, the old file is copied with the .old extension instead, overwriting any earlier
          ' .old copy; for example, a.log already present in the new folder makes the old one
          ' arrive as a.old.
          If File.GetLastWriteTime(logFileName).AddYears(1) > Date.Today Then
            Dim newFileName As String = Path.Combine(newLog, Path.GetFileName(logFileName))
            If Not (File.Exists(newFileName)) Then
              File.Copy(logFileName, newFileName, False)
            Else
              File.Copy(logFileName, Path.ChangeExtension(newFileName, "old"), True)
            End If
          End If
        Next
      End If
      'IP02316 add .xml files present in the old Config directory to the new Config directory
      Dim newConfig As String = Path.Combine(destination, "Config")
      Dim oldConfigDir As String = Path.Combine(source, "Config")
      ' Old Config XML files are copied only when the new folder has no file of that name, so
      ' files already in the new installation take precedence.
      If Directory.Exists(oldConfigDir) Then
        FileSystem.Utility.CreateDirectory(newConfig)
        For Each logFileName As String In Directory.GetFiles(oldConfigDir, "*.xml")
          Dim newFilename As String = Path.Combine(newConfig, Path.GetFileName(logFileName))
          If Not File.Exists(newFilename) Then
            FileSystem.Utility.CopyFile(logFileName, newFilename)
          End If
        Next
      End If

    Catch ex As Exception
      Throw New AppException(ex)
    End Try

    Return totalStatus
  End Function


  ''' <summary>
  ''' Patches one PSI database so that it matches the current line schema; every step checks the
  ''' schema first, so running it twice is harmless. The connection string's ReadWrite mode is
  ''' replaced by Share Exclusive; if the built string contains no ReadWrite, the Replace changes
  ''' nothing.
  ''' </summary>
  Public Shared Sub FixServiceCodesAndNoTA(ByVal psiFile As String)
    Dim cmd As OleDbCommand = Nothing
    Dim cnn As OleDbConnection = Nothing
    Dim connectString As String
    Dim hdLiExists As Boolean
    Dim adLiExists As Boolean
    Dim liTaExists As Boolean
    Dim bistaExists As Boolean
    Dim useNoTa As Boolean
    Dim itemTable As DataTable

    Try
      connectString = Strings.Utility.ConstructConnectString(psiFile).Replace("ReadWrite", "Share Exclusive")
      cnn = New OleDbConnection(connectString)
      cnn.Open()
      hdLiExists = False
      adLiExists = False
      bistaExists = False
      ' When the latest year defines TransactionCodeA with a length of 2, the two one-character
      ' transaction codes A and B are combined into A.
      useNoTa = OverallContext.LatestYearInfo.FieldLength("TransactionCodeA") = 2
      liTaExists = False
      ' Nothing is changed unless ETS is enabled or the two-character code applies. The
      ' ServiceCode columns below are added in either case.
      If OverallContext.EtsEnabled OrElse useNoTa Then
        itemTable = cnn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, Nothing)
        'Maybe the upgrade from net-tng was already done
        For Each row As DataRow In itemTable.Rows
          If useNoTa AndAlso row("TABLE_NAME").ToString() = "ReturnLines" AndAlso row("COLUMN_NAME").ToString() = "TransactionCodeA" Then
            ' Compared as text, so liTaExists becomes True only when ReturnLines.TransactionCodeA
            ' already allows exactly 2 characters. Only ReturnLines is inspected, and the result
            ' is used for all three tables.
            liTaExists = (row("CHARACTER_MAXIMUM_LENGTH").ToString() = "2")
          End If
          If row("TABLE_NAME").ToString() = "ReturnLines" AndAlso row("COLUMN_NAME").ToString() = "ServiceCode" Then
            hdLiExists = True
          End If
          If row("TABLE_NAME").ToString() = "AggregatedLines" AndAlso row("COLUMN_NAME").ToString() = "ServiceCode" Then
            adLiExists = True
          End If
          If row("TABLE_NAME").ToString() = "LineModels" AndAlso row("COLUMN_NAME").ToString() = "ServiceCode" Then
            bistaExists = True
          End If
        Next
        cmd = New OleDbCommand("", cnn)
        ' Each of the three tables gets its ServiceCode TEXT(7) column independently, so a partly
        ' patched database is completed.
        If Not hdLiExists Then
          cmd.CommandText = "ALTER TABLE ReturnLines ADD COLUMN ServiceCode TEXT(7)"
          cmd.ExecuteNonQuery()
        End If
        If Not adLiExists Then
          cmd.CommandText = "ALTER TABLE AggregatedLines ADD COLUMN ServiceCode TEXT(7)"
          cmd.ExecuteNonQuery()
        End If
        If Not bistaExists Then
          cmd.CommandText = "ALTER TABLE LineModels ADD COLUMN ServiceCode TEXT(7)"
          cmd.ExecuteNonQuery()
        End If
        ' Widens TransactionCodeA in all three tables whenever ReturnLines does not show it at
        ' length 2 yet.
        If useNoTa AndAlso Not liTaExists Then
          For Each tableName As String In New String() {"ReturnLines", "AggregatedLines", "LineModels"}
            cmd.CommandText = String.Format(CultureInfo.InvariantCulture, "ALTER TABLE {0} ALTER COLUMN TransactionCodeA TEXT(2)", tableName)
            cmd.ExecuteNonQuery()
          Next
        End If
        ' If the column was already 2 wide, a merge is still needed when a valid row in
        ' ReturnLines, or failing that in LineModels, holds a one-character code; finding such a
        ' row sets liTaExists back to False.
        If useNoTa Then
          ' Check, if we already have 2 characters, or if we have to do the merge between A and B
          ' (first look for a ReturnLines record, then for a LineModels record)
          If liTaExists Then
            cmd.CommandText = "Select TOP 1 * from ReturnLines where len(TransactionCodeA) = 1 AND IsValid = -1"
            If cmd.ExecuteScalar() IsNot Nothing Then
              liTaExists = False
            Else
              cmd.CommandText = "Select TOP 1 * from LineModels where len(TransactionCodeA) = 1 AND IsValid = -1"
              If cmd.ExecuteScalar() IsNot Nothing Then
                liTaExists = False '- False means: do it
              End If
            End If
          End If
          ' Sets A to A plus B, with Null treated as empty, and clears B. A='1' and B='2' give
          ' A='12' and B=''; A Null and B='3' give A='3'. A second run leaves the data as it is,
          ' because B is then empty.
          If Not liTaExists Then
            For Each tableName As String In New String() {"ReturnLines", "AggregatedLines", "LineModels"}
              cmd.CommandText = String.Format(CultureInfo.InvariantCulture, _
                  "UPDATE {0} SET TransactionCodeA=IIF(ISNULL(TransactionCodeA),'',TransactionCodeA) + IIF(ISNULL(TransactionCodeB),'',TransactionCodeB),TransactionCodeB=''", tableName)
              cmd.ExecuteNonQuery()
            Next
          End If
        End If
      End If
      Return

    Catch ex As Exception
      ' Non-critical errors are logged and then rethrown wrapped as well, so the caller gets
      ' AppException either way; only the log entry differs.
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
      Handler.Log(ex)
      Throw New AppException(ex)

    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
        cmd = Nothing
      End If
      If Not (cnn Is Nothing) Then
        If cnn.State = ConnectionState.Open Then cnn.Close()
        cnn.Dispose()
        cnn = Nothing
        ' Called after disposal so that the exclusive lock is released before the next helper,
        ' such as AddInfoToReturnHeaders, opens the same file.
        Jalvedor.Database.Utility.WaitForClosed()
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Adds ReturnHeaders.Info as TEXT(250) when the schema lacks it, using an exclusive connection
  ''' built the same way as FixServiceCodesAndNoTA. The string-first Equals is True only for a
  ''' string value equal to the literal, so a DBNull table or column name never matches.
  ''' </summary>
  Public Shared Sub AddInfoToReturnHeaders(ByVal psiFile As String)
    Dim cmd As OleDbCommand = Nothing
    Dim cnn As OleDbConnection = Nothing
    Dim itemTable As DataTable = Nothing
    Dim connectString As String
    Dim infoExists As Boolean

    Try
      connectString = Strings.Utility.ConstructConnectString(psiFile).Replace("ReadWrite", "Share Exclusive")
      cnn = New OleDbConnection(connectString)
      cnn.Open()
      itemTable = cnn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, Nothing)
      For Each row As DataRow In itemTable.Rows
        If "ReturnHeaders".Equals(row("TABLE_NAME")) AndAlso "Info".Equals(row("COLUMN_NAME")) Then
          infoExists = True
          Exit For
        End If
      Next
      If Not infoExists Then
        cmd = New OleDbCommand("ALTER TABLE ReturnHeaders ADD COLUMN Info TEXT(250)", cnn)
        cmd.ExecuteNonQuery()
      End If

    Catch ex As Exception
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
      Handler.Log(ex)
      Throw New AppException(ex)
    Finally
      If Not (itemTable Is Nothing) Then itemTable.Dispose()
      If Not (cmd Is Nothing) Then cmd.Dispose()
      If Not (cnn Is Nothing) Then
        If cnn.State = ConnectionState.Open Then cnn.Close()
        cnn.Dispose()
        cnn = Nothing
        Jalvedor.Database.Utility.WaitForClosed()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Prepares a copied local database: it resets Checked on all declarants and changes several
  ''' column types. When ETS is enabled, it adds any missing ViesEnabled and EtsEnabled YESNO
  ''' columns; it also remaps categories for FR and PT. It then reads _declarants and rebuilds the
  ''' templates from the ms.xml next to the database, returning RestructureTemplates' result. A
  ''' non-critical exception is logged and falls through to the end of the function, which returns
  ''' False.
  ''' </summary>
  Public Shared Function FixNetLocalDatabase(ByVal localDatabaseFile As String) As Boolean
    Dim cmd As OleDbCommand = Nothing
    Dim cnn As OleDbConnection = Nothing
    Dim itemTable As DataTable

    Try
      cnn = New OleDbConnection(Strings.Utility.ConstructConnectString(localDatabaseFile))
      cnn.Open()
      cmd = New OleDbCommand("", cnn)
      cmd.CommandText = "UPDATE Declarants SET Checked = 0"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "ALTER TABLE ExchangeRates ALTER COLUMN ExchangeRate FLOAT"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "ALTER TABLE LocalSettings ALTER COLUMN SettingValue TEXT(255)"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "ALTER TABLE Declarants ALTER COLUMN Recipient TEXT(255)"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "ALTER TABLE Declarants ALTER COLUMN RecipientReference TEXT(255)"
      cmd.ExecuteNonQuery()
      ' The schema scan makes these additions repeatable: each column is added only when it is not
      ' already in Declarants.
      If OverallContext.EtsEnabled Then
        itemTable = cnn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, Nothing)
        Dim hdExists As Boolean = False
        Dim haveEts As Boolean = False
        For Each row As DataRow In itemTable.Rows
          If row("TABLE_NAME").ToString() = "Declarants" AndAlso row("COLUMN_NAME").ToString() = "ViesEnabled" Then hdExists = True
          If row("TABLE_NAME").ToString() = "Declarants" AndAlso row("COLUMN_NAME").ToString() = "EtsEnabled" Then haveEts = True
        Next
        If Not hdExists Then
          cmd.CommandText = "ALTER TABLE Declarants ADD COLUMN ViesEnabled YESNO"
          cmd.ExecuteNonQuery()
        End If
        If Not haveEts Then
          cmd.CommandText = "ALTER TABLE Declarants ADD COLUMN EtsEnabled YESNO"
          cmd.ExecuteNonQuery()
        End If
      End If
      ' From the year threshold in the code on, the category symbols come from TypeConverter
      ' rather than literals. If the latest year no longer knows the Simplified category, Arrival
      ' values with it become the Null category and Dispatch values become Fiscal. If Detailed is
      ' unknown, both flows with it become VeryDetailed.
      If OverallContext.MemberState = Culture.EU.MemberState.FR Then
        Dim psiInfo As MsYearContext = OverallContext.LatestYearInfo
        If psiInfo.Year >= 2010 Then
          Dim categoryCache As Cache = psiInfo.CcReturnCategory
          Dim newSymbol As String = Types.TypeConverter.ToString(Types.ReturnCategory.VeryDetailed)
          Dim oldSimbol As String = Types.TypeConverter.ToString(Types.ReturnCategory.Fiscal)
          Dim noArrival As String = Types.TypeConverter.ToString(Types.ReturnCategory.Null)
          Dim oldSimbol2 As String = Types.TypeConverter.ToString(Types.ReturnCategory.Simplified)
          Dim updString As String

          ' Only the Simplified mapping is logged per flow; the Detailed mapping logs one line for
          ' both updates.
          If Not categoryCache.Contains(oldSimbol2) Then
            If (_logger IsNot Nothing) Then _logger.Format("Replacing category '{0}' with '{1}' for 'Arrival'", oldSimbol2, noArrival)
            updString = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET CategoryArrival = '{1}' WHERE CategoryArrival = '{0}'", oldSimbol2, noArrival)
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
            If (_logger IsNot Nothing) Then _logger.Format("Replacing category '{0}' with '{1}' for 'Dispatch'", oldSimbol2, oldSimbol)
            updString = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET CategoryDispatch = '{1}' WHERE CategoryDispatch = '{0}'", oldSimbol2, oldSimbol)
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
          End If
          oldSimbol2 = Types.TypeConverter.ToString(Types.ReturnCategory.Detailed)
          If Not categoryCache.Contains(oldSimbol2) Then
            If (_logger IsNot Nothing) Then _logger.Format("Replacing category '{0}' with '{1}'", oldSimbol2, newSymbol)
            updString = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET CategoryArrival = '{1}' WHERE CategoryArrival = '{0}'", oldSimbol2, newSymbol)
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
            updString = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET CategoryDispatch = '{1}' WHERE CategoryDispatch = '{0}'", oldSimbol2, newSymbol)
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
          End If
        End If
      End If

      ' Only for the specific latest year checked below: if category 3 is no longer valid,
      ' declarants using it in either flow get category 2. The Dispatch statement is the Arrival
      ' statement with the column name replaced.
      If OverallContext.MemberState = Culture.EU.MemberState.PT Then
        Dim tNgInfo As MsYearContext = OverallContext.LatestYearInfo
        If tNgInfo.Year = 2012 Then
          Dim categoryCache As Cache = tNgInfo.CcReturnCategory
          Dim categoryBoth As String = "2"
          Dim categoryNat As String = "3"
          If Not categoryCache.Contains(categoryNat) Then
            If (_logger IsNot Nothing) Then _logger.Format("Replacing category '{0}' with '{1}' for 'Both flows'", categoryNat, categoryBoth)
            Dim updString As String = String.Format(CultureInfo.InvariantCulture, "UPDATE Declarants SET CategoryArrival = '{1}' WHERE CategoryArrival = '{0}'", categoryNat, categoryBoth)
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
            updString = updString.Replace("CategoryArrival", "CategoryDispatch")
            Upgrade.Utility.DoSafeSql(cmd, updString, _logger)
          End If
        End If
      End If

      ' Read after all updates, so the PSI loop in UpgradeNet sees the final declarant list;
      ' ms.xml is expected in the same folder as the local database.
      _declarants = Upgrade.Utility.ReaderToList(cmd, "SELECT Declarant FROM Declarants")
      Dim sysFileName As String = Path.Combine(Path.GetDirectoryName(localDatabaseFile), "ms.xml")
      Return RestructureTemplates(cmd, sysFileName)

    Catch ex As Exception
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
      Handler.Log(ex)

    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
        cmd = Nothing
      End If
      If Not (cnn Is Nothing) Then
        If cnn.State = ConnectionState.Open Then cnn.Close()
        cnn.Dispose()
        cnn = Nothing
        Jalvedor.Database.Utility.WaitForClosed()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Builds a fresh local database from Templates\Local.mdb instead of reusing the old one,
  ''' clearing its read-only attribute so it can be written. It then fills it through
  ''' UpgradeLocalDatabase and converts each declarant's database into a fresh copy of
  ''' Templates\PSI.mdb. It returns True unless an exception occurs, which is wrapped in
  ''' AppException.
  ''' </summary>
  Private Shared Function UpgradeTng(ByVal source As String, ByVal destination As String) As Boolean
    Dim cnn As OleDbConnection = Nothing

    Try
      ' **** 1 Copy local.mdb 
      Dim templateLocal As String = Path.Combine(destination, "Templates\Local.mdb")
      Dim oldLocal As String = Path.Combine(source, "Local.mdb")
      Dim newLocal As String = Path.Combine(destination, "Local.mdb")
      FileSystem.Utility.DeleteFile(newLocal)
      FileSystem.Utility.CopyFile(templateLocal, newLocal)
      FileSystem.Utility.ClearAttribute(newLocal, FileAttributes.ReadOnly)

      cnn = New OleDbConnection(Strings.Utility.ConstructConnectString(newLocal))
      cnn.Open()
      UpgradeLocalDatabase(oldLocal, destination, cnn)
      '**** 2 Upgrade psis
      Dim oldPsi As String = Path.Combine(source, "PSI")
      Dim newPsi As String = Path.Combine(destination, "PSI")
      Dim sourceMdb As String = Path.Combine(destination, "Templates\PSI.mdb")
      ' The new PSI folder is deleted and recreated, so anything already in it is lost.
      If Directory.Exists(newPsi) Then Directory.Delete(newPsi, True)
      FileSystem.Utility.CreateDirectory(newPsi)
      If (_declarants IsNot Nothing) AndAlso (_declarants.Count > 0) Then
        _logger.WriteLine("PSI databases at:" & oldPsi)
        For Each psi As String In _declarants
          ' The old file name is derived from the declarant id: declarant ABC maps to
          ' <old>\PSI\ABC.mdb.
          Dim oldDb As String = Path.ChangeExtension(Path.Combine(oldPsi, psi), "mdb")
          If (File.Exists(oldDb)) Then
            Dim psiDb As String = Path.Combine(newPsi, Path.GetFileName(oldDb))
            _logger.WriteHeader(Localisation.ResourceManager.GetCaption("PSIDetails") + ": " + Path.GetFileName(oldDb))
            FileSystem.Utility.CopyFile(sourceMdb, psiDb)
            FileSystem.Utility.ClearAttribute(psiDb, System.IO.FileAttributes.ReadOnly)
            ' Compaction happens only when the conversion reported success; the Belgian truncation
            ' below runs in either case and only acts for BE.
            If UpgradePsiDatabase(oldDb, psiDb, psi, cnn) AndAlso Not Database.Utility.Compact(psiDb, True) Then
              _logger.Format("*** Compacting {0} failed", psiDb)
            End If
            ExBE3_TruncatePsiId(cnn, psiDb, psi)
          Else
            _logger.WriteLine("Database of PSI " & psi & " does not exist; skipped")
            ' A declarant whose database is missing is removed from the new local Declarants
            ' table; single quotes are doubled, so O'X becomes 'O''X' in the statement.
            Dim cmd As New OleDbCommand("", cnn)
            Upgrade.Utility.DoSql(cmd, "DELETE * FROM Declarants WHERE Declarant ='" & psi.Replace("'", "''") & _
                "'", _logger)
            cmd.Dispose()
          End If
        Next
      Else
        _logger.WriteLine("No PSIs to upgrade")
      End If
      Return True
    Catch ex As Exception
      Throw New AppException(ex)
    Finally
      If Not (cnn Is Nothing) Then
        If cnn.State = ConnectionState.Open Then cnn.Close()
        cnn.Dispose()
        cnn = Nothing
        Jalvedor.Database.Utility.WaitForClosed()
      End If
    End Try
  End Function


  ''' <summary>
  ''' Copies data from the old Local.mdb into the new template-based database through Jet's
  ''' [connect].Table external-database syntax; connect is the old file path as returned by
  ''' AddSqlPassword. The numbered steps run in order on one command, and any exception is wrapped
  ''' in AppException.
  ''' </summary>
  Private Shared Function UpgradeLocalDatabase(ByVal oldDatabase As String, ByVal destinationPath As String, ByVal destinationDb As OleDbConnection) As Boolean
    Dim cmd As OleDbCommand = Nothing
    Dim connect As String
    Dim part1 As String
    Dim sqlString As String
    Dim tpdIso As Object
    Dim usePsiRecipient As String

    Try
      cmd = New OleDbCommand("", destinationDb)
      connect = Strings.Utility.AddSqlPassword(oldDatabase)
      _logger.WriteHeader("~Psi")
      ' **** 1 Add psi info to declarant-table
      Upgrade.Utility.DoSafeSql(cmd, _
          "INSERT INTO Declarants SELECT Declarant, Organisation, StreetAddress, PostCode, " & _
          " PostalDistrict, ContactPerson, ContactPhone, " & _
          " ContactFax, ContactEmail, Recipient, RecipientReference, " & _
          " AgreementId, AuthenticationCode, IsLocked FROM [{0}].Declarants WHERE TPDdetails= 0", _
          _logger, connect)
      ' Only declarant rows with TPDdetails=0 were copied as declarants above. The row flagged
      ' TPDdetails=-1 instead becomes one LocalSettings entry of type Text(70) for each of the 13
      ' fields listed below, named Tpd plus the field name; for example, Organisation becomes
      ' TpdOrganisation.
      part1 = "INSERT INTO LocalSettings ( SettingName, SettingType, SettingValue, Description ) "
      sqlString = part1 & "SELECT 'Tpd{0}' , 'Text(70)' , Declarants.{0}, '' FROM [{1}].Declarants WHERE TPDdetails=-1;"
      For Each fieldName As String In New String() {"Declarant", "Organisation", "StreetAddress", "PostCode", "PostalDistrict", "ContactPerson", "ContactPhone", _
          "ContactFax", "ContactEmail", "Recipient", "RecipientReference", "AgreementId", "AuthenticationCode"}
        Upgrade.Utility.DoSql(cmd, String.Format(CultureInfo.InvariantCulture, sqlString, fieldName, connect), _logger)
      Next
      ' For PT, three old recipient names become 'Continente/Açores' and one becomes 'Madeira', in
      ' both Declarants and the Tpd settings just created.
      If OverallContext.MemberState = Culture.EU.MemberState.PT Then
        'Update recipient for DECLARANTS table
        sqlString = "UPDATE Declarants" + _
                                " SET Recipient='Continente/Açores'" + _
                                " WHERE Recipient='Lisboa - DEE' OR Recipient='Acores - SREA' OR Recipient='Porto - DRN'"
        Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger)
        sqlString = "UPDATE Declarants" + _
                                " SET Recipient='Madeira'" + _
                                " WHERE Recipient='Madeira - DREM'"
        Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger)

        'Update recipient for LOCAL_SETTING table
        sqlString = "UPDATE LocalSettings" + _
                                " SET SettingValue='Continente/Açores'" + _
                                " WHERE SettingValue='Lisboa - DEE' OR SettingValue='Acores - SREA' OR SettingValue='Porto - DRN'"
        Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger)
        sqlString = "UPDATE LocalSettings" + _
                                " SET SettingValue='Madeira'" + _
                                " WHERE SettingValue='Madeira - DREM'"
        Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger)
      End If

      'Insert setting UsePsiRecipient to LocalSettings
      sqlString = "SELECT SettingValue FROM LocalSettings WHERE SettingName ='TpdRecipient'"
      ' UsePsiRecipient is "True" only if TpdRecipient is exactly the *USE_PSI* string; a Null or
      ' missing setting gives "False". The lookup runs before the old LocalSettings are copied, so
      ' it only sees rows present by now.
      cmd.CommandText = sqlString
      tpdIso = cmd.ExecuteScalar()
      If TypeOf tpdIso Is String AndAlso DirectCast(tpdIso, String) = "*USE_PSI*" Then
        usePsiRecipient = "True"
      Else
        usePsiRecipient = "False"
      End If
      sqlString = part1 + " VALUES('UsePsiRecipient','Logical','{0}','Psi REcipient iso tpds')"
      Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger, usePsiRecipient)
      ' **** 2 Copy localsettings
      Upgrade.Utility.DoSafeSql(cmd, "INSERT INTO LocalSettings  SELECT * FROM [{0}].LocalSettings", _logger, connect)
      ' Each user's default PSI becomes a setting named DefPSI_ plus the user name, of type
      ' Text(35); a user U1 with default PSI ABC yields DefPSI_U1 = ABC. Users with an empty PSI
      ' are skipped.
      part1 = "INSERT INTO LocalSettings ( SettingName, SettingType, SettingValue, Description ) "
      sqlString = part1 & "SELECT 'DefPSI_'+[User] , 'Text(35)' , [PSI], '' FROM [{0}].UserDefaultPsi Where PSI <> '' ;"
      Upgrade.Utility.DoSql(cmd, String.Format(CultureInfo.InvariantCulture, sqlString, connect), _logger)

      ' **** 3 copy archive
      Dim archiveFields As String = "[TimeStamp],PSI,ReturnNumber,Workstation,ReturnPeriod,ReturnFlow,ReturnType,SendDate"
      ' The new archive detail table names the column Declarant where the old one uses PSI, so the
      ' source list is mapped onto the destination list position by position.
      Dim archiveDetailFields As String = archiveFields.Replace("PSI", "Declarant")
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO ArchiveDetails({0})  SELECT {1} FROM [{2}].ArchiveDetails", _logger, archiveDetailFields, archiveFields, connect)
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO Archives  SELECT * FROM [{0}].Archives", _logger, connect)

      ' **** 4 Copy exchangerates
      Dim exchCurrCond As String
      Dim exchangeRateFields As String = "IsValid, IsLocked, CurrencyCode, ExchangeRate, UserDescription AS Description"
      ' EMU members take only the valid non-EMU currencies, while other members also keep EUR. The
      ' old UserDescription column feeds Description.
      If Culture.EU.IsEmuMember(Country) Then
        exchCurrCond = "IsValid = -1 AND EmuCurrency = 0"
      Else
        exchCurrCond = "IsValid = -1 AND (EmuCurrency = 0 OR CurrencyCode = 'EUR')"
      End If
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO ExchangeRates  SELECT {0} FROM [{1}].ExchangeRates WHERE {2}", _logger, exchangeRateFields, connect, exchCurrCond)
      _logger.WriteHeader("~ExchangeRates")

      ' **** 5 copy import definitions 
      Upgrade.Utility.CopyImportFormats(cmd, connect, False, _logger, Culture.EU.IsEmuMember(_country))
      ' Runs after the old import definitions have been copied, so customised templates from the
      ' old database end up in the snapshot; its return value is ignored here. FixImportFormats
      ' then normalises all definitions, including the templates just reloaded.
      RestructureTemplates(cmd, Path.Combine(destinationPath, "ms.xml"))
      FixImportFormats(cmd)
      ' **** 6 copy psi list 
      _declarants = Upgrade.Utility.ReaderToList(cmd, "SELECT Declarant FROM Declarants")

      ' Resets Checked for every declarant, as FixNetLocalDatabase does on the other path.
      Upgrade.Utility.DoSafeSql(cmd, "UPDATE Declarants SET Checked = 0", _logger)
      ' **** 7 Copy Edilog 
      sqlString = "INSERT INTO EdiLog ( [TimeStamp],Mnemonic,IsCorrect,Filename,Info) "
      sqlString &= "SELECT [TimeStamp],Mnemonic,IsCorrect,Output,Info FROM [{0}].Edilog"
      ' The EDI database path comes from replacing Local.mdb in the connect string. This
      ' case-sensitive Replace matches because UpgradeTng builds the old path with exactly that
      ' spelling.
      Dim ediDb As String = connect.Replace("Local.mdb", "edi.mdb")
      Upgrade.Utility.DoSafeSql(True, cmd, sqlString, _logger, ediDb)

      ' **** 8 Copy Edi Messages
      sqlString = "INSERT INTO SentMessages ( [Timestamp],MessageNumber,DocumentID,PSI,Workstation,ReturnNumber) "
      ' Sent messages get their timestamp from the interchange they belong to; MsgRefNumber is
      ' stored as MessageNumber.
      sqlString = sqlString & "SELECT [TimeStamp],MsgRefNumber,DocumentID,PSI,Workstation,ReturnNumber " + _
          "FROM [{0}].SentInterchanges INNER JOIN [{0}].SentMessages ON SentInterchanges.Interchange = SentMessages.Interchange;"
      Upgrade.Utility.DoSafeSql(True, cmd, sqlString, _logger, ediDb)

      Return True
    Catch ex As Exception
      Throw New AppException(ex)
    Finally
      If (cmd IsNot Nothing) Then
        cmd.Dispose()
        cmd = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Acts only for BE, and returns False without change when the id has 12 characters or fewer.
  ''' Longer ids are cut to their first 12 characters, so ABCDEFGHIJKLMN becomes ABCDEFGHIJKL.mdb
  ''' and the matching Declarants row is renamed. UpgradeTng ignores the return value.
  ''' </summary>
  Private Shared Function ExBE3_TruncatePsiId(ByVal localDatabase As OleDbConnection, ByVal psiDestinationDatabase As String, ByVal psi As String) As Boolean
    Dim cmd As OleDbCommand = Nothing
    Try
      If (_country = Culture.EU.MemberState.BE) Then
        If (psi.Length <= 12) Then Return False
        Dim wantedPsi As String = psi.Substring(0, 12)
        Dim newFileName As String = Path.Combine(Path.GetDirectoryName(psiDestinationDatabase), wantedPsi & ".mdb")
        ' If the short name already exists in the new folder, or at the same path with \BE\
        ' replaced by \BE_old\, the database keeps its long name. The id is then logged and added
        ' to _duplicateBelgianPsis. The Replace is case-sensitive.
        If File.Exists(newFileName) OrElse File.Exists(newFileName.Replace("\BE\", "\BE_old\")) Then
          _logger.WriteLine(Localisation.ResourceManager.GetCaption("ValueAlreadyExists") & ": " & psi)
          _duplicateBelgianPsis += psi + "  "
        Else
          FileSystem.Utility.Rename(psiDestinationDatabase, newFileName)

          Const sqlString As String = "UPDATE Declarants SET Declarant='{0}' WHERE Declarant='{1}'"
          cmd = New OleDbCommand("", localDatabase)
          If Not Upgrade.Utility.DoSafeSql(True, cmd, sqlString, _logger, wantedPsi, psi) Then Return False
        End If
      End If
      Return True
    Catch ex As Exception
      Throw New AppException(ex, localDatabase, psiDestinationDatabase)
    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
        cmd = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Fills empty period and flow formats of MultiPsi definitions from the localised default
  ''' captions, and renames import fields called PSI to Declarant. For each value field, it keeps
  ''' only one of the Local and Euro variants, under the plain name.
  ''' </summary>
  Private Shared Sub FixImportFormats(ByVal cmd As OleDbCommand)
    Dim sqlString As String

    sqlString = "UPDATE ImportDefinitions" + _
                                 " SET ReturnPeriodFormat = '{0}'" + _
                                 " WHERE (IsNUll(ReturnPeriodFormat) OR ReturnPeriodFormat='') AND ImportType = 'MultiPsi'"
    Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger, Localisation.ResourceManager.GetCaption("DefPeriodFormat"))

    sqlString = "UPDATE ImportDefinitions" + _
                                   " SET ReturnFlowFormat = '{0}'" + _
                                    " WHERE (IsNull(ReturnFlowFormat) OR ReturnFlowFormat='') AND ImportType = 'MultiPsi'"
    Upgrade.Utility.DoSafeSql(cmd, sqlString, _logger, Localisation.ResourceManager.GetCaption("DefFlowFormat"))
    Upgrade.Utility.DoSafeSql(cmd, "UPDATE ImportFields " & _
                                   " SET FieldName = 'Declarant' " & _
                                   "WHERE FieldName='PSI'", _logger)

    Dim localCode As String
    Dim euroCode As String
    ' For DK and SE the Local variant survives: InvoiceValueEuro rows are deleted and
    ' InvoiceValueLocal is renamed to InvoiceValue. For every other member state the roles are
    ' swapped.
    If (_country = Culture.EU.MemberState.DK Or _country = Culture.EU.MemberState.SE) Then
      localCode = "Local"
      euroCode = "Euro"
    Else
      localCode = "Euro"
      euroCode = "Local"
    End If

    Upgrade.Utility.DoSql(cmd, "DELETE * FROM ImportFields WHERE FieldName = 'InvoiceValue" & euroCode & "'", _logger)
    Upgrade.Utility.DoSql(cmd, "UPDATE  ImportFields SET FieldName = 'InvoiceValue' WHERE FieldName = 'InvoiceValue" & localCode & "'", _logger)

    Upgrade.Utility.DoSql(cmd, "DELETE * FROM ImportFields WHERE FieldName = 'StatisticalValue" & euroCode & "'", _logger)
    Upgrade.Utility.DoSql(cmd, "UPDATE  ImportFields SET FieldName = 'StatisticalValue' WHERE FieldName = 'StatisticalValue" & localCode & "'", _logger)

  End Sub

  ''' <summary>
  ''' Snapshots the existing template definitions into _definitionCache and deletes all template
  ''' definitions with their fields. It then reloads them from the given ms.xml through
  ''' LoadCnaTemplates, whose result it returns. The Finally clears the same shared state that
  ''' LoadCnaTemplates clears, so it is reset even if the reload was never reached.
  ''' </summary>
  Private Shared Function RestructureTemplates(ByVal cmd As OleDbCommand, ByVal msDb As String) As Boolean
    Dim tempCacheManager As CacheManager = Nothing
    Dim sqlString As String
    Dim cnn As PritalorDataConnection = Nothing
    Try
      tempCacheManager = New CacheManager("Temp")
      _definitionCache = New Cache("TemplateDefinitions")
      ' To be sure resave all templates, regardless of customization
      sqlString = "SELECT ImportName, ImportType, " & _
         " IsTemplate, ContainsPsiGC, FileType, TableName, " & _
         "PathName, Description, Delimiter, RowsToSkip, " & _
         "ReplaceCorrectDuplicates, Declarant, ReturnPeriod, ReturnPeriodFormat, " & _
         "ReturnFlow, ReturnFlowFormat, SequenceNumber " & _
         "FROM ImportDefinitions WHERE IsTemplate = -1"
      _definitionCache = tempCacheManager.AddCache(cmd.Connection, sqlString, AddressOf ImportDefinitionCacheObject.CreateImportDefinitionCacheObject, CacheType.Static)
      ' Fields go first because this join needs the template definition rows to tell which fields
      ' belong to templates.
      cmd.CommandText = "DELETE ImportFields.* FROM ImportFields INNER JOIN ImportDefinitions" & _
          " ON ImportFields.ImportName = ImportDefinitions.ImportName WHERE (((ImportDefinitions.IsTemplate)=-1));"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE * FROM ImportDefinitions WHERE IsTemplate = -1"
      cmd.ExecuteNonQuery()

      ' The wrapper only borrows cmd.Connection; the Finally detaches it again before disposing
      ' the wrapper.
      cnn = New PritalorDataConnection()
      cnn.Connection = cmd.Connection

      Return LoadCnaTemplates(cnn, msDb)

    Catch ex As Exception
      Throw New AppException(ex, cmd.CommandText)
    Finally
      _definitionCache = Nothing
      If Not (_definitionAdapter Is Nothing) Then
        _definitionAdapter.Dispose()
        _definitionAdapter = Nothing
      End If
      If Not (_fieldsAdapter Is Nothing) Then
        _fieldsAdapter.Dispose()
        _fieldsAdapter = Nothing
      End If
      If Not (_definitionTable Is Nothing) Then
        _definitionTable.Dispose()
        _definitionTable = Nothing
      End If
      If Not (_fieldTable Is Nothing) Then
        _fieldTable.Dispose()
        _fieldTable = Nothing
      End If
      If Not (tempCacheManager Is Nothing) Then
        tempCacheManager.Dispose()
        tempCacheManager = Nothing
      End If
      If Not (cnn Is Nothing) Then
        cnn.Connection = Nothing
        cnn.Dispose()
        Jalvedor.Database.Utility.WaitForClosed()
        cnn = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Loads ImportDefinitions, ImportFields and ExchangeRates into datasets and lets the XML
  ''' processor merge the records from msDb into them. Only when the whole file reads successfully
  ''' are the changes written back; then it returns True. Used by RestructureTemplates and
  ''' BootstrapLocal.
  ''' </summary>
  Private Shared Function LoadCnaTemplates(ByVal localConnection As PritalorDataConnection, ByVal msDb As String) As Boolean
    Dim importDs As DataSet = Nothing
    Dim tmpFieldDs As DataSet = Nothing
    Dim tmpExchangeDs As DataSet = Nothing
    Dim exchangeRateAdapter As PritalorDataAdapter = Nothing
    Try
      importDs = New DataSet("Import")
      importDs.Locale = CultureInfo.InvariantCulture
      tmpFieldDs = New DataSet("Import")
      tmpFieldDs.Locale = CultureInfo.InvariantCulture
      tmpExchangeDs = New DataSet("ExchangeRates")
      tmpExchangeDs.Locale = CultureInfo.InvariantCulture
      _definitionAdapter = New PritalorDataAdapter(localConnection, "SELECT * From ImportDefinitions", "ImportDefinitions")
      ' FillSchema with Mapped brings in the primary key that Rows.Find in StoreTemplates needs.
      ' Fill then loads the current rows, so the XML is merged into the existing contents rather
      ' than replacing them.
      _definitionAdapter.FillSchema(importDs, SchemaType.Mapped)
      _definitionAdapter.Fill(importDs)

      _fieldsAdapter = New PritalorDataAdapter(localConnection, "SELECT * From ImportFields", "ImportFields")
      _fieldsAdapter.FillSchema(tmpFieldDs, SchemaType.Mapped)
      _fieldsAdapter.Fill(tmpFieldDs)
      exchangeRateAdapter = New PritalorDataAdapter(localConnection, "SELECT * From ExchangeRates", "ExchangeRates")
      exchangeRateAdapter.FillSchema(tmpExchangeDs, SchemaType.Mapped)
      exchangeRateAdapter.Fill(tmpExchangeDs)
      _definitionTable = importDs.Tables("ImportDefinitions")
      _fieldTable = tmpFieldDs.Tables("ImportFields")
      ' The shared table fields must be set before processor.Read, because the callbacks reach the
      ' tables only through them.
      _exchangeRateTable = tmpExchangeDs.Tables("ExchangeRates")
      Const defaultSaveVersion As Integer = 2
      Dim processor As New XmlProcessor(defaultSaveVersion)

      ' Each table tag is tied to a callback and its attribute keys; the callback receives one
      ' record at a time as a StringDictionary of those keys.
      processor.AddTable("ID", AddressOf StoreTemplates, New String() {"N", "Y", "I", "C", "F", "T", "P", "D", "L", "S", "R", "J", "A", "B", "RF", "O"})
      processor.AddTable("IF", AddressOf StoreTemplatesFields, New String() {"N", "F", "O", "L"})
      processor.AddTable("ER", AddressOf StoreExchangeRates, New String() {"C", "E", "D"})

      ' On a failed read, none of the adapters is updated, so rows already stored by the callbacks
      ' are discarded with the datasets.
      If Not processor.Read(msDb) Then
        Localisation.Message.ShowWarning("ErrorAction", "[PROCESS]", msDb)
        Handler.Log(Nothing, "XML Processing Error", msDb)
        Return False
      Else
        ' Definitions are written before their fields, then the exchange rates.
        _definitionAdapter.Update(importDs)
        _fieldsAdapter.Update(tmpFieldDs)
        exchangeRateAdapter.Update(tmpExchangeDs)
      End If
      Return True
    Catch ex As Exception
      Throw New AppException(ex)
    Finally
      _definitionCache = Nothing
      If Not (_definitionAdapter Is Nothing) Then
        _definitionAdapter.Dispose()
        _definitionAdapter = Nothing
      End If
      If Not (_fieldsAdapter Is Nothing) Then
        _fieldsAdapter.Dispose()
        _fieldsAdapter = Nothing
      End If
      If Not (_definitionTable Is Nothing) Then
        _definitionTable.Dispose()
        _definitionTable = Nothing
      End If
      If Not (_fieldTable Is Nothing) Then
        _fieldTable.Dispose()
        _fieldTable = Nothing
      End If
      If Not (tmpExchangeDs Is Nothing) Then
        tmpExchangeDs.Dispose()
        tmpExchangeDs = Nothing
      End If
      If Not (exchangeRateAdapter Is Nothing) Then
        exchangeRateAdapter.Dispose()
        exchangeRateAdapter = Nothing
      End If
      If Not (importDs Is Nothing) Then
        importDs.Dispose()
        importDs = Nothing
      End If
      If Not (tmpFieldDs Is Nothing) Then
        tmpFieldDs.Dispose()
        tmpFieldDs = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Builds one ImportDefinitions row from an XML record. The numbers are column positions in the
  ''' SELECT * order of ImportDefinitions; values from a customised copy in _definitionCache
  ''' override the XML values. An existing row with the same key, and all its field rows, is removed
  ''' first.
  ''' </summary>
  Private Shared Sub StoreTemplates(ByVal tableName As String, ByVal stringDictionary As System.Collections.Specialized.StringDictionary)
    Dim importName As String
    Dim row As DataRow
    Dim fieldRow As DataRow
    Try
      row = _definitionTable.NewRow
      row(0) = stringDictionary("N")
      row(10) = stringDictionary("Y")
      row(1) = stringDictionary("I")
      row(5) = stringDictionary("D")
      row(13) = stringDictionary("J")
      row(16) = stringDictionary("RF")
      row(17) = stringDictionary("O")
      row(15) = stringDictionary("B")

      row(9) = stringDictionary("F")
      ' An L value of "T" stands for the tab character; any other text, for example ";", is used
      ' as the delimiter as it is.
      If stringDictionary("L") = "T" Then
        row(6) = ControlChars.Tab
      Else
        row(6) = stringDictionary("L")
      End If
      row(3) = stringDictionary("P")

      Dim fetchedImportDefinitionCacheItem As CacheItem = Nothing
      If _definitionCache IsNot Nothing Then fetchedImportDefinitionCacheItem = _definitionCache(stringDictionary("N"))
      ' Without a snapshot entry, either because the template is new or because BootstrapLocal
      ' runs with no snapshot, all values come from the XML. C and R count as True only for the
      ' exact lower-case text "true".
      If fetchedImportDefinitionCacheItem Is Nothing Then
        row(8) = stringDictionary("C") = "true"
        row(11) = stringDictionary("T")
        row(3) = stringDictionary("P")
        row(7) = Jalvedor.Alternative.ToDecimal(stringDictionary("S"))
        row(12) = (stringDictionary("R") = "true")
        row(14) = stringDictionary("A")
        row(15) = stringDictionary("B")
        row(17) = stringDictionary("O")
      Else
        'create temp import definition object
        Dim tempImportDef As ImportDefinitionCacheObject
        ' A customised template keeps the user's settings, but only a non-empty PathName replaces
        ' the XML value.
        tempImportDef = DirectCast(fetchedImportDefinitionCacheItem.Obj, ImportDefinitionCacheObject)
        row(8) = tempImportDef.ContainsPsiGC
        row(11) = tempImportDef.TableName
        If tempImportDef.PathName <> String.Empty Then row(3) = tempImportDef.PathName
        row(7) = tempImportDef.RowsToSkip
        row(12) = tempImportDef.ReplaceCorrectDuplicates
        row(14) = tempImportDef.ReturnPeriod
        ' DK definitions whose name ends in INTRA-DK, and the LU definition NAVISION, keep the
        ' period and flow formats from the XML; every other customised template keeps the user's
        ' formats.
        If _country <> Culture.EU.MemberState.DK OrElse _
                tempImportDef.ImportName Is Nothing OrElse _
               Not tempImportDef.ImportName.EndsWith("INTRA-DK") Then
          If _country <> Culture.EU.MemberState.LU OrElse _
             tempImportDef.ImportName Is Nothing OrElse _
             tempImportDef.ImportName <> "NAVISION" Then
            row(15) = tempImportDef.ReturnPeriodFormat
            row(17) = tempImportDef.ReturnFlowFormat
          End If
        End If
      End If

      Dim oldRow As DataRow
      ' Field rows with the same import name are deleted too, including ones added earlier in this
      ' read. An IF record therefore survives only if it comes after its ID record.
      oldRow = _definitionTable.Rows.Find(stringDictionary("N"))
      If oldRow IsNot Nothing Then
        importName = oldRow(0).ToString
        oldRow.Delete()
        For Each fieldRow In _fieldTable.Select()
          If importName.Equals(fieldRow(0).ToString) Then fieldRow.Delete()
        Next
      End If
      _definitionTable.Rows.Add(row)
    Catch ex As Exception
      Throw New AppException(ex, tableName)
    End Try
  End Sub

  ''' <summary>
  ''' Adds one ImportFields row unless the field is InvoiceValueEuro. Offset and length are parsed
  ''' as invariant-culture numbers, so "12" becomes 12.0; unparsable text ends in an AppException
  ''' carrying the table name.
  ''' </summary>
  Private Shared Sub StoreTemplatesFields(ByVal tableName As String, ByVal stringDictionary As System.Collections.Specialized.StringDictionary)
    Try
      If stringDictionary("F") <> "InvoiceValueEuro" AndAlso stringDictionary("F") <> "InvoiceValueEuro" Then

        Dim newRow As DataRow
        newRow = _fieldTable.NewRow()
        newRow(0) = stringDictionary("N")
        newRow(1) = stringDictionary("F")
        newRow(2) = Double.Parse(stringDictionary("O"), CultureInfo.InvariantCulture)
        newRow(3) = Double.Parse(stringDictionary("L"), CultureInfo.InvariantCulture)
        _fieldTable.Rows.Add(newRow)
      End If
    Catch ex As Exception
      Throw New AppException(ex, tableName)
    End Try
  End Sub
  ''' <summary>
  ''' A currency already in the table, compared on column 1, is left as it is, so rates already
  ''' loaded from the database win over the XML. For a new row, column 3 is True only for EUR, and
  ''' the rate is parsed with Jalvedor.Alternative.ToDecimal.
  ''' </summary>
  Private Shared Sub StoreExchangeRates(ByVal tableName As String, ByVal stringDictionary As System.Collections.Specialized.StringDictionary)
    Dim rateRow As DataRow
    Try
      For Each rateRow In _exchangeRateTable.Rows
        If rateRow(1).ToString = stringDictionary("C") Then Return
      Next
      rateRow = _exchangeRateTable.NewRow()
      rateRow(1) = stringDictionary("C")
      rateRow(4) = stringDictionary("D")
      rateRow(3) = (stringDictionary("C") = "EUR")
      rateRow(2) = Jalvedor.Alternative.ToDecimal(stringDictionary("E"))
      rateRow(7) = False
      rateRow(0) = True
      rateRow(5) = True
      rateRow(8) = 69
      _exchangeRateTable.Rows.Add(rateRow)
    Catch ex As Exception
      Throw New AppException(ex, tableName)
    End Try
  End Sub

  ''' <summary>
  ''' Converts one old PSI database into the new file, which already has the template structure.
  ''' Each return is copied inside its own transaction, values are rounded, and master data is
  ''' copied once per distinct key. When a local database connection is given, the PSI's own
  ''' settings are copied into its Declarants row. Returns False when no returns can be read or a
  ''' rollback fails; other errors are wrapped in AppException.
  ''' </summary>
  Public Shared Function UpgradePsiDatabase(ByVal oldDatabase As String, ByVal newDatabase As String, ByVal psi As String, ByVal localDatabase As OleDbConnection) As Boolean
    Dim cnn As OleDbConnection = Nothing
    Dim cmd As OleDbCommand = Nothing
    Dim tans As OleDbTransaction = Nothing
    Dim digits As Integer

    Try
      ' **** Open the psi (overwrite if existing)
      cnn = New OleDbConnection
      cnn.ConnectionString = Strings.Utility.ConstructConnectString(newDatabase)
      cnn.Open()
      cmd = New OleDbCommand("", cnn)
      Dim connect As String = Strings.Utility.AddSqlPassword(oldDatabase)

      Dim returnList As ArrayList = Upgrade.Utility.ReaderToList(cmd, String.Format(CultureInfo.InvariantCulture, _
         "SELECT ReturnNumber FROM [{0}].ReturnHeaders", connect))
      ' Nothing from ReaderToList is treated as a failure; an empty list simply copies no returns.
      If returnList Is Nothing Then
        _logger.Format("  No ReturnHeaders found {0}", "error")
        Return False
      End If
      _logger.Format("  upgrading {0} ReturnHeaders", returnList.Count)

      ' **** Upgrade IDEPheader and lines

      For Each returnNumber As Integer In returnList
        Try
          ' Header, lines and aggregated lines of one return commit together. A failing return is
          ' rolled back and dropped as a whole while the other returns continue; if the rollback
          ' itself fails, the database is treated as corrupt and False is returned.
          tans = cnn.BeginTransaction
          cmd.Transaction = tans
          cmd.CommandText = String.Format(CultureInfo.InvariantCulture, _
              "INSERT INTO ReturnHeaders  SELECT * FROM [{0}].ReturnHeaders WHERE ReturnNumber = {1}", connect, returnNumber)
          cmd.ExecuteNonQuery()
          cmd.CommandText = String.Format(CultureInfo.InvariantCulture, _
              "INSERT INTO ReturnLines  SELECT * FROM [{0}].ReturnLines WHERE ReturnNumber = {1}", connect, returnNumber)
          cmd.ExecuteNonQuery()
          cmd.CommandText = String.Format(CultureInfo.InvariantCulture, _
              "INSERT INTO AggregatedLines  SELECT * FROM [{0}].AggregatedLines WHERE ReturnNumber = {1}", connect, returnNumber)
          cmd.ExecuteNonQuery()
          tans.Commit()
          cmd.Transaction = Nothing
        Catch ex As Exception
          If Handler.IsCritical(ex) Then Throw New AppException(ex, psi)
          Try
            tans.Rollback()
            _logger.Format("ERROR: Return {0} could not be upgraded and has been dropped!", returnNumber)
          Catch ex2 As Exception
            If Handler.IsCritical(ex2) Then Throw New AppException(ex2)
            _logger.WriteLine("ERROR: Database corrupt; can't upgrade this PSI")
            Return False
          End Try
        End Try

      Next
      '*** Round off any values in the upgraded psi
      '*** Count decimals, and field length
      digits = OverallContext.LatestYearInfo("InvoiceValue")
      Upgrade.Utility.DoSql(cmd, String.Format(CultureInfo.InvariantCulture, _
          "UPDATE ReturnLines " & _
           " SET InvoiceValue = ROUND(InvoiceValue,{0}), " & _
           "StatisticalValue = ROUND(StatisticalValue,{0})", digits), _logger)
      Upgrade.Utility.DoSql(cmd, String.Format(CultureInfo.InvariantCulture, _
          "UPDATE AggregatedLines " & _
           " SET InvoiceValue = ROUND(InvoiceValue,{0}), " & _
           "StatisticalValue = ROUND(StatisticalValue,{0})", digits), _logger)
      ' **** Upgrade IDEPmaster
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO LineModels  SELECT DISTINCT * FROM [{0}].LineModels", _logger, connect)
      ' Master tables are copied with DISTINCT to drop exact duplicates; NetMassFactors keeps only
      ' valid rows.
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO MinMaxRanges SELECT DISTINCT * FROM [{0}].MinMaxRanges", _logger, connect)
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO NetMassFactors SELECT DISTINCT * FROM [{0}].NetMassFactors WHERE IsValid = -1", _logger, connect)
      ' Goods codes, partners and formulas are grouped per validity flag and key, taking the First
      ' value of each other column, so two rows with the same goods code but different Cn8Code
      ' become one. Goods codes and partners get IsLocked 0.
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO PsiGoodsCodes(IsValid,PsiGoodsCode,Cn8Code,AdditionalCode,FactorName,GoodsDescription,NeedsValidation,IsLocked)" & _
                                " SELECT DISTINCT IsValid,PsiGoodsCode ,First(Cn8Code) as DymmyCode,First(AdditionalCode) as DummyAdd, First(FactorName) as DummyFactor,First(GoodsDescription) as DummyDesc, First(NeedsValidation) as DummyNeeds, 0" & _
                                " FROM [{0}].PsiGoodsCodes" & _
                                "  GROUP BY IsValid, PsiGoodsCode", _logger, connect)
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO PsiPartners(IsValid,PartnerVat,PartnerName,IsLocked)" & _
                      " SELECT DISTINCT IsValid,PartnerVat,FIRST(PartnerName) AS DummyName, 0" & _
                       "  FROM [{0}].PsiPartners" & _
                       "  GROUP BY IsValid, PartnerVat", _logger, connect)
      Upgrade.Utility.DoSafeSql(True, cmd, "INSERT INTO StatisticalFormulas (IsValid, FormulaName,Formula,Description) " & _
                       " SELECT DISTINCT IsValid,FormulaName ,First(Formula) AS firstFormula,First(Description) AS firstDescription" & _
                       " FROM [{0}].StatisticalFormulas" & _
                       "  GROUP BY IsValid, FormulaName", _logger, connect)
      ' The same command is switched to the local database; its Transaction was already cleared
      ' after the last commit. Each named setting is copied into the Declarants column of the same
      ' name for this PSI; for example, the PsiSettings row CategoryArrival fills
      ' Declarants.CategoryArrival.
      If localDatabase IsNot Nothing Then
        cmd.Connection = localDatabase
        Dim updateString As String = "UPDATE Declarants, [{0}].PsiSettings SET Declarants.{1} = PsiSettings.SettingValue" & _
                                     " WHERE (((PsiSettings.SettingName)='{1}') AND ((Declarants.Declarant)='{2}'));"
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "CategoryArrival", psi)
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "CategoryDispatch", psi)
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "DefaultNationalRegion", psi)
        Upgrade.Utility.DoSafeSql(cmd, updateString, _logger, connect, "LastReturnNumber", psi)
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "QuarterlyDeclarations", psi)
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "TotalArrival", psi)
        Upgrade.Utility.DoSafeSql(True, cmd, updateString, _logger, connect, "TotalDispatch", psi)
      End If
      Return True
    Catch ex As Exception
      Throw New AppException(ex, oldDatabase, newDatabase)
    Finally
      If (cmd IsNot Nothing) Then
        cmd.Dispose()
        cmd = Nothing
      End If
      If (cnn IsNot Nothing) Then
        If (cnn.State = ConnectionState.Open) Then cnn.Close()
        cnn.Dispose()
        cnn = Nothing
      End If
      ' Called even when no connection was opened.
      Jalvedor.Database.Utility.WaitForClosed()
    End Try
  End Function

  ''' <summary>
  ''' Moves the user table from the old users database into the UsersInfo XML file. Every password
  ''' is rewritten as Base64 of its bytes in the system default encoding, wrapped in [[ ]]: "abc"
  ''' becomes [[YWJj]]. The one stored value tested below becomes [[]] instead.
  ''' </summary>
  Public Shared Sub UpgradeIdepDatabase()
    Dim cnn As OleDbConnection = Nothing
    Dim oleAdapter As OleDbDataAdapter = Nothing
    Dim usersData As Users = Nothing
    Try
      cnn = New OleDbConnection(Strings.Utility.ConstructConnectString(Deployment.Deploy("OldUsersInfo"), True))
      oleAdapter = New OleDbDataAdapter("Select User, Password, UserName, Contact, Department, Function, SuperUser, ConsultOnly FROM UserDetails", cnn)
      usersData = New Users
      oleAdapter.Fill(usersData.Tables(0))
      Dim user As Users.UsersRow
      For Each user In usersData.Tables(0).Rows
        If user.Password = "FKJ_" Then
          user.Password = "[[]]"
        Else
          Dim passwordBytes As Byte() = Encoding.Default.GetBytes(user.Password)
          user.Password = "[[" & System.Convert.ToBase64String(passwordBytes) & "]]"
        End If
      Next
      usersData.AcceptChanges()
      usersData.WriteXml(Deployment.Deploy("UsersInfo"))

    Catch ex As Exception
      Throw New AppException(ex)
    Finally
      If Not (oleAdapter Is Nothing) Then
        oleAdapter.Dispose()
        oleAdapter = Nothing
      End If
      If Not (usersData Is Nothing) Then
        usersData.Dispose()
        usersData = Nothing
      End If
      If Not (cnn Is Nothing) Then
        cnn.Dispose()
        cnn = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Returns False without doing anything when no connection is given. Unlike RestructureTemplates
  ''' it takes no snapshot and deletes nothing, so the XML templates are merged with their XML
  ''' values, replacing any existing definition of the same name.
  ''' </summary>
  Public Shared Function BootstrapLocal(ByVal localDatabase As PritalorDataConnection, ByVal msDatabase As String) As Boolean

    If (localDatabase Is Nothing) Then Return False

    Try
      Return LoadCnaTemplates(localDatabase, msDatabase)

    Catch ex As Exception
      Throw New AppException(ex)
    End Try
  End Function

  ''' <summary>
  ''' Collects the years found in MS_ files of every member-state directory and its _new variant
  ''' under the base directory. It then deletes Cn8 files for other years, and deletes all .mdb and
  ''' .mdb.zsi Cn8 files when no EDI database is found. An empty year list removes every matching
  ''' Cn8 file.
  ''' </summary>
  Private Shared Sub RemoveOldCn8databases()
    Dim yearList As New ArrayList()
    Dim needsEdi As Boolean = False
    Dim msNames As String()
    Try
      msNames = [Enum].GetNames(GetType(Culture.EU.MemberState))
      For Each countryCode As String In msNames
        ' For a member state XX, both <base>\XX_new and <base>\XX are scanned.
        For Each prevFix As String In New String() {countryCode & "_new", countryCode}
          Dim oldInstallation As String = Path.Combine(Deployment.BaseDirectory, prevFix)
          If (Directory.Exists(oldInstallation)) Then
            For Each CnaFileName As String In Directory.GetFiles(oldInstallation, "MS_????.*")
              Dim fileYear As String = getYearFromFile(CnaFileName)
              If fileYear <> String.Empty AndAlso Not yearList.Contains(fileYear) Then yearList.Add(fileYear)
            Next
          End If
          ' An edi.mdb in <base>\XX, or an edi.mdb.zsi in <base>\XX_new, for any member state
          ' keeps the Cn8 database files.
          If (File.Exists(Path.Combine(Path.Combine(Deployment.BaseDirectory, countryCode), "edi.mdb")) OrElse File.Exists(Path.Combine(Path.Combine(Deployment.BaseDirectory, countryCode & "_new"), "edi.mdb.zsi"))) Then
            needsEdi = True
          End If
        Next
      Next
      ' Only two-letter subfolders of Cn8Data are scanned, and only files shaped like three
      ' characters, an underscore and four characters.
      Dim countyDirs As String() = Directory.GetDirectories(Path.Combine(Deployment.BaseDirectory, "Cn8Data"), "??")
      For Each countyDir As String In countyDirs
        Dim cn8files As String() = Directory.GetFiles(countyDir, "???_????.*")
        For Each fileName As String In cn8files
          If Not yearList.Contains(getYearFromFile(fileName)) Then
            FileSystem.Utility.DeleteFile(fileName, True)
          End If
          If Not needsEdi Then
            If fileName.EndsWith(".mdb") OrElse fileName.EndsWith(".mdb.zsi") Then FileSystem.Utility.DeleteFile(fileName, True)
          End If
        Next
      Next

    Catch ex As Exception
      ' Non-critical errors are only logged, so a failed cleanup never changes the upgrade result.
      If Handler.IsCritical(ex) Then Throw New AppException(ex)
      Handler.Log(ex)
      If Logger IsNot Nothing Then
        Logger.WriteLine("NON-fatal error during removal of old CN8 databases:")
        Logger.WriteLine(ex.Message)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Takes the text after the last underscore up to the first following dot: ...\MS_1234.mdb and
  ''' XY_1234.mdb.zsi both give 1234, and a name without an underscore or dot yields whatever those
  ''' helpers return.
  ''' </summary>
  Private Shared Function getYearFromFile(ByVal fileName As String) As String
    Return Strings.Utility.BeforeFirst(Strings.Utility.AfterLast(fileName, "_"), ".")
  End Function

End Class
End Namespace
