' Copies declarant data from another member-state package folder into this installation. Perform
' checks the chosen folder, closes the workspace, marks the folder with a download.mem file and
' calls Merge. Merge reads each declarant row from the folder's local.mdb and passes it to the
' reader overload of MergePsi. For a declarant this installation does not know, that overload
' creates a database from the template and upgrades it; for a known one, the string overload
' appends the source's returns with fresh numbers and copies missing reference rows. These methods
' share the _dbLocal connection and the _info and _summary buffers, and _tngMode is set before
' Merge runs because it decides which columns and queries are used.
Imports System.Text
Imports System.IO

Namespace IDEP.Maintenance

    ''' <summary>
    ''' Dispose releases only _dbLocal, which Merge already disposes and clears in its own Finally
    ''' block.
    ''' </summary>
    Public NotInheritable Class Download
        Implements IDisposable

        ''' <summary>
        ''' Runs on the declarant's own connection, so the unqualified ReturnLines is the target
        ''' table and [{0}] names the source database file. {1} is the return number in the source
        ''' and {2} the number it gets in the target, selected as a constant so every copied line
        ''' carries it; all other columns keep their source values.
        ''' </summary>
        Private Const CopyReturnLines As String = "INSERT INTO ReturnLines ( ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, IsLocked, " & _
            "DeclarantReference, [Procedure], PartnerVat, PartnerCountry, " & _
            "OriginCountry, TransactionCodeA, TransactionCodeB, " & _
            "TransportMode, Port, Region, DeliveryTerms, DeliveryFreeText, " & _
            "LocationId, LocationDescription, PsiGoodsCode, CN8Code, AdditionalCode, " & _
            "GoodsDescription, UnitQualifier, SupplementaryUnits, NetMass, Formula, " & _
            "CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " & _
            "StatisticalValueForeign, StatisticalValue, NumberOfConsignments, " & _
            "ChangeDate, ChangeUser ) SELECT {2} AS NewReturnNumber, " & _
            "LineNumber, AggregatedLineNumber, IsValid, IsLocked, " & _
            "DeclarantReference, [Procedure], PartnerVat, PartnerCountry, " & _
            "OriginCountry, TransactionCodeA, TransactionCodeB, TransportMode, " & _
            "Port, Region, DeliveryTerms, DeliveryFreeText, LocationId, " & _
            "LocationDescription, PsiGoodsCode, CN8Code, AdditionalCode, " & _
            "GoodsDescription, UnitQualifier, SupplementaryUnits, NetMass, " & _
            "Formula, CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " & _
            "StatisticalValueForeign, StatisticalValue, NumberOfConsignments, " & _
            "ChangeDate, ChangeUser FROM [{0}].ReturnLines WHERE ReturnNumber = {1}"

        ''' <summary>
        ''' Same shape as CopyReturnLines, applied to the aggregated lines, with the same meaning
        ''' for each placeholder.
        ''' </summary>
        Private Const CopyAggLines As String = "INSERT INTO AggregatedLines ( ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, IsLocked, " & _
            "DeclarantReference, [Procedure], PartnerVat, PartnerCountry, " & _
            "OriginCountry, TransactionCodeA, TransactionCodeB, " & _
            "TransportMode, Port, Region, DeliveryTerms, DeliveryFreeText, " & _
            "LocationId, LocationDescription, PsiGoodsCode, CN8Code, AdditionalCode, " & _
            "GoodsDescription, UnitQualifier, SupplementaryUnits, NetMass, Formula, " & _
            "CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " & _
            "StatisticalValueForeign, StatisticalValue, NumberOfConsignments, " & _
            "ChangeDate, ChangeUser ) SELECT {2} AS NewReturnNumber, " & _
            "LineNumber, AggregatedLineNumber, IsValid, IsLocked, " & _
            "DeclarantReference, [Procedure], PartnerVat, PartnerCountry, " & _
            "OriginCountry, TransactionCodeA, TransactionCodeB, TransportMode, " & _
            "Port, Region, DeliveryTerms, DeliveryFreeText, LocationId, " & _
            "LocationDescription, PsiGoodsCode, CN8Code, AdditionalCode, " & _
            "GoodsDescription, UnitQualifier, SupplementaryUnits, NetMass, " & _
            "Formula, CurrencyCodeForeign, InvoiceValueForeign, InvoiceValue, " & _
            "StatisticalValueForeign, StatisticalValue, NumberOfConsignments, " & _
            "ChangeDate, ChangeUser FROM [{0}].AggregatedLines " & _
            "WHERE ReturnNumber = {1}"

        ''' <summary>
        ''' Copies the header row with its counters and totals unchanged, under the new number {2}.
        ''' </summary>
        Private Const CopyReturns As String = "INSERT INTO ReturnHeaders ( " & _
            "ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, " & _
            "ReferenceReturn, DocumentID, IsLocked, IsCorrect, IsApproved, " & _
            "IsArchived, IsSent, SendDate, SendUser, SendMedium, ApprovedStatus, " & _
            "IsFirstReturn, IsLastReturn, ValuesInEuro, LastItemNumber, LineCount, " & _
            "AggregatedLineCount, UnitsTotal, NetMassTotal, InvoiceTotal, " & _
            "StatisticalTotal ) SELECT {2} AS NewReturnNumber, ReturnPeriod, " & _
            "ReturnFlow, ReturnType, ReturnCategory, ReferenceReturn, DocumentID, " & _
            "IsLocked, IsCorrect, IsApproved, IsArchived, IsSent, SendDate, " & _
            "SendUser, SendMedium, ApprovedStatus, IsFirstReturn, IsLastReturn, " & _
            "ValuesInEuro, LastItemNumber, LineCount, AggregatedLineCount, " & _
            "UnitsTotal, NetMassTotal, InvoiceTotal, StatisticalTotal FROM " & _
            "[{0}].ReturnHeaders WHERE ReturnNumber = {1}"

        ''' <summary>
        ''' {0} is the source file, {1} a table present in both databases and {2} its key column.
        ''' The LEFT JOIN with the Is Null test keeps only source rows whose key is absent in the
        ''' target, so a rerun adds nothing twice. Only rows with IsValid = -1 (True in Jet) pass.
        ''' For example, source keys A, B, C against target key B insert A and C.
        ''' </summary>
        Private Const CopyData As String = "INSERT INTO {1} SELECT DISTINCT " & _
            "OtherTable.* FROM [{0}].{1} AS OtherTable LEFT JOIN {1} ON OtherTable.{2} = {1}.{2} " & _
            "WHERE {1}.{2} Is Null AND OtherTable.IsValid = -1"

        ''' <summary>
        ''' Same file the logger in Merge writes to; Perform deletes it at the start and appends
        ''' _info after Merge, so it holds only the latest run.
        ''' </summary>
        Private _logFile As String = Path.ChangeExtension(Deployment.Deploy("DownloadLog"), ".txt")
        ''' <summary>
        ''' Detailed per-declarant and per-return report, filled by all three merge methods and
        ''' written to the log once Merge returns.
        ''' </summary>
        Private _info As New StringBuilder
        ''' <summary>
        ''' One line per declarant, marked with a star when its database is new; Perform shows at
        ''' most its first 120 characters.
        ''' </summary>
        Private _summary As New StringBuilder
        ''' <summary>
        ''' True when the source folder holds edi.mdb. In that case Merge uses the filtered
        ''' declarant query, MergePsi skips the category and totals columns and passes the local
        ''' connection to the upgrade, and StatisticalFormulas is not copied.
        ''' </summary>
        Private _tngMode As Boolean

        ''' <summary>
        ''' Source folder, ending in the member-state folder name once Perform has adjusted it.
        ''' </summary>
        Private _directory As String
        ''' <summary>
        ''' Connection to this installation's local database. It is open only while Merge runs, and
        ''' both MergePsi overloads use it to read and update Declarants.
        ''' </summary>
        Private _dbLocal As Jalvedor.Database.PritalorDataConnection

        ''' <summary>
        ''' Each member's ordinal equals its column position in the SELECT built by Merge, and each
        ''' name doubles as the Declarants column written by MergePsi, so order and spelling must
        ''' follow that column list. Declarant is 0 and AuthenticationCode 12; the last six (13 to
        ''' 18) are selected only outside TNG mode.
        ''' </summary>
        Private Enum FieldMap
            Declarant
            Organisation
            StreetAddress
            PostCode
            PostalDistrict
            ContactPerson
            ContactPhone
            ContactFax
            ContactEmail
            Recipient
            RecipientReference
            AgreementId
            AuthenticationCode
            CategoryArrival
            CategoryDispatch
            DefaultNationalRegion
            LastReturnNumber
            TotalArrival
            TotalDispatch
        End Enum

        ''' <summary>
        ''' Opens the log with the program Windows associates with its type, through explorer (Mono
        ''' opens no document itself). Returns False when the file does not exist or cannot be opened.
        ''' </summary>
        Public Shared Function ShowLog() As Boolean
            Dim logFile As String = Deployment.Deploy("DownloadLog")

            Try
                If File.Exists(logFile) Then
                    ' The path is wrapped in quotes so a path containing spaces reaches explorer
                    ' as a single argument.
                    System.Diagnostics.Process.Start("explorer", """" & logFile & """")
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Non-critical errors end in False; critical ones propagate wrapped in
                ' EH.AppException.
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns True only after Merge has run and the summary has been shown, even when Merge
        ''' reported failures; every early exit returns False. The Finally block restarts the
        ''' context and calls ReleaseLock on every exit, including when the very first check fails.
        ''' </summary>
        Public Function Perform() As Boolean

            Dim caption As String = Localisation.ResourceManager.GetCaption("Download")
            Dim lockFile As String = Nothing
            Dim sw As StreamWriter = Nothing
            Dim hasClosed As Boolean
            Dim restoreWindows As Boolean

            Try

                If Not IDEP.Operations.Support.MaintenanceOperationPossible("Download") Then
                    Return False
                End If

                ' Choose WIN directory

                _directory = FileSystem.Prompt.GetDirectory(Nothing, Localisation.ResourceManager.GetCaption("ChooseWinPackage"))

                ' With no folder chosen, the method leaves without a message.
                If _directory Is Nothing Then
                    Return False
                End If

                Dim stateString As String = Deployment.MemberState.ToString()

                ' Set just before the local.mdb test and cleared just after it, so the
                ' NoInformation warning in Finally appears when the folder has no local.mdb.
                hasClosed = True

                ' Appends the member-state folder unless the path already ends in it after either
                ' separator; only the path is upper-cased for the comparison. For example, with
                ' state text XX, D:\pkg becomes D:\pkg\XX, while D:\pkg\XX stays as it is.
                If Not _directory.ToUpper(System.Globalization.CultureInfo.InvariantCulture).EndsWith("\" & stateString) AndAlso Not _directory.ToUpper(System.Globalization.CultureInfo.InvariantCulture).EndsWith(Path.DirectorySeparatorChar & stateString) Then
                    _directory += "\" & stateString
                End If

                ' check if it is a directory on the disk

                If Not File.Exists(Path.Combine(_directory, "local.mdb")) Then
                    Return False
                End If

                hasClosed = False

                ' Damnit !!! I said we would not download from the same directory ....

                If String.Compare(Deployment.MemberStateDirectory(), _directory, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    Localisation.Message.ShowWarning("InvalidWinVersion", caption, _directory)
                    Return False
                End If

                ' Check whether there is a lock on this directory

                If Directory.GetFiles(_directory, "*.mem").Length <> 0 Then
                    Localisation.Message.ShowWarning("NotExclusive", caption, _directory)
                    Return False
                End If

                If Directory.GetFiles(_directory, "*.ldb").Length <> 0 Then
                    Localisation.Message.ShowWarning("NotExclusive", caption, _directory)
                    Return False
                End If

                ' Check whether we can create the file in the current directory

                If Not FileSystem.Utility.CreateDirectoryForFile(_logFile) Then
                    Localisation.Message.ShowWarning("CantCreateFile", _logFile)
                    Return False
                End If

                FileSystem.Utility.DeleteFile(_logFile)

                If File.Exists(_logFile) Then
                    Localisation.Message.ShowWarning("ErrorAction", _logFile)
                    Return False
                End If

                ' Close all windows

                IDEP.Screens.WorkArea.Save()

                ' If a form refuses to close or the context cannot shut down, restoreWindows is
                ' still set, so the saved layout comes back in Finally.
                If Not ViewX.Manager.CloseAllForms() Then
                    restoreWindows = True
                    Return False
                End If

                If Not IDEP.Context.OverallContext.FullClosedown() Then
                    restoreWindows = True
                    Return False
                End If

                restoreWindows = True

                ' Marker in the source folder, so a second download from the same folder is
                ' refused by the .mem check above. Finally deletes it.
                lockFile = Path.Combine(_directory, "download.mem")

                sw = New StreamWriter(lockFile, False, System.Text.Encoding.Default)
                sw.WriteLine("Downloading from " & Deployment.MemberStateDirectory())
                sw.Close()
                sw = Nothing

                ' Report header: timestamp, caption, destination folder and source folder.
                _info.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
                _info.Append(Environment.NewLine)
                _info.Append(caption)
                _info.Append(Environment.NewLine)

                _info.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " {0} {1}", Localisation.ResourceManager.GetCaption("Destination"), Deployment.MemberStateDirectory())
                _info.Append(Environment.NewLine)

                _info.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " {0} {1}", Localisation.ResourceManager.GetCaption("Source"), _directory)
                _info.Append(Environment.NewLine)
                ' Must be set before Merge, which reads it for every declarant.
                _tngMode = File.Exists(Path.Combine(_directory, "edi.mdb"))

                ' Merge's result only decides the Yes/No line in the report; Perform still returns
                ' True.
                Dim completed As Boolean = Merge()

                _info.Append(caption & ": ")
                If completed Then
                    _info.Append(Localisation.Constants.Yes)
                Else
                    _info.Append(Localisation.Constants.No)
                End If
                _info.Append(Environment.NewLine)

                ' Appended only after Merge has closed its logger, since both write to the same
                ' file.
                sw = New StreamWriter(_logFile, True, System.Text.Encoding.Default)
                sw.WriteLine(_info.ToString)
                sw.Close()
                sw = Nothing

                Dim summaryString As String

                ' The summary is cut for the confirmation message; for example, a 300-character
                ' summary shows only its first 120 characters.
                If _summary.Length > 120 Then
                    summaryString = _summary.ToString.Substring(0, 120)
                Else
                    summaryString = _summary.ToString
                End If

                ' Confirming the message opens the full log.
                If Localisation.Message.Confirm("DownloadComplete", summaryString) Then
                    ShowLog()
                End If

                Return True

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                Return False
            Finally
                ' Runs on every exit, including early returns made before FullClosedown was
                ' called.
                IDEP.Context.OverallContext.RestartAfterClosedown()

                ' True on every path that reached WorkArea.Save.
                If restoreWindows Then
                    IDEP.Screens.WorkArea.Restore()
                End If

                If sw IsNot Nothing Then
                    sw.Close()
                    sw = Nothing
                End If

                If hasClosed Then
                    Localisation.Message.ShowWarning("NoInformation", caption, _directory)
                End If

                ' lockFile is still Nothing when the method leaves before the marker is written.
                FileSystem.Utility.DeleteFile(lockFile)
                IDEP.Operations.Support.ReleaseLock()
            End Try

        End Function

        ''' <summary>
        ''' Returns -1 when a file is missing, an error occurs or the declarant database cannot be
        ''' opened, and otherwise the highest return number now in use. The caller stores
        ''' anything not below zero as LastReturnNumber.
        ''' </summary>
        Private Function MergePsi(ByVal psi As String, ByVal source As String, ByVal target As String) As Integer

            ' Counts of skipped and copied returns, printed at the end of this declarant's report
            ' section.
            Dim skipped As Integer
            Dim copied As Integer

            If Not (File.Exists(source) AndAlso File.Exists(target)) Then
                Return -1
            End If

            ' Saved and put back in Finally, because this method runs inside Merge's per-declarant
            ' progress.
            Dim saveProgress As Integer = Main.ProgressBar.Value
            _info.Append(Environment.NewLine)

            ' Source path as returned by AddSqlPassword; it is embedded as [{0}] in every
            ' cross-database statement below.
            Dim sourceMdb As String = Strings.Utility.AddSqlPassword(source)
            Dim clientDb As Jalvedor.Database.PritalorDataConnection = Nothing
            Dim clientDs As DataSet = Nothing
            Dim clientAdpt As Jalvedor.Database.PritalorDataAdapter = Nothing
            ' Captions wrapped in tildes for the report text.
            Dim skippedText As String = " ~" & Localisation.ResourceManager.GetCaption("Skipped") & "~ "
            Dim archivedText As String = " ~" & Localisation.ResourceManager.GetCaption("IsArchived") & "~ "
            Dim sentText As String = " ~" & Localisation.ResourceManager.GetCaption("IsSent") & "~ "
            Dim addText As String = " ~" & Localisation.ResourceManager.GetCaption("Add") & "~ "
            Dim textIsCorrect As String = Localisation.ResourceManager.GetCaption("IsCorrect")
            Dim textIsApproved As String = Localisation.ResourceManager.GetCaption("IsApproved")

            Try
                Main.ProgressBar.Show(0, psi)
                Main.ProgressBar.Increment(True)
                Dim localmax As Integer
                ' Starts from the number stored for this declarant in the local Declarants table,
                ' with quotes doubled for SQL. A Null value or no row gives 0.
                Dim value As Object = _dbLocal.Execute("SELECT LastReturnNumber FROM Declarants WHERE Declarant='" & psi.Replace("'", "''") & "'")

                If value Is Nothing OrElse value Is Convert.DBNull Then
                    localmax = 0
                Else
                    localmax = CInt(value)
                End If

                clientDb = New Jalvedor.Database.PritalorDataConnection("Psi", psi)
                clientDb.Open()

                If clientDb.State <> ConnectionState.Open Then
                    Localisation.Message.ShowWarning("NoPermission", psi)
                    Return -1
                End If

                ' Raised to the highest number already in the declarant's database, so new numbers
                ' collide with neither source. Example: stored 10 and a database maximum of 12
                ' give 12, so the first copied return becomes 13.
                value = clientDb.Execute("SELECT MAX(ReturnNumber) FROM ReturnHeaders")

                If value IsNot Nothing AndAlso value IsNot Convert.DBNull Then
                    Dim clientMaxInt As Integer = CInt(value)

                    If clientMaxInt > localmax Then
                        localmax = clientMaxInt
                    End If
                End If

                ' Source headers are read in period order, so new numbers are assigned in that
                ' order. The loop reads columns by index 0 to 6, so this column order must stay.
                Dim command As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "SELECT ReturnNumber, IsArchived, IsSent, ReturnPeriod, ReturnFlow, IsCorrect, IsApproved FROM [{0}].ReturnHeaders ORDER BY ReturnPeriod", sourceMdb)
                clientAdpt = New Jalvedor.Database.PritalorDataAdapter(clientDb, command, "ReturnHeaders")
                clientDs = New DataSet()
                clientDs.Locale = System.Globalization.CultureInfo.InvariantCulture
                clientAdpt.Fill(clientDs)

                For Each returnRow As DataRow In clientDs.Tables(0).Rows
                    Main.ProgressBar.Increment(True)
                    Dim number As Integer = Rows.Utility.GetInteger(returnRow, 0)
                    _info.Append(Formatters.FormatReturnNumber(number))

                    ' Archived returns are never copied.
                    If Rows.Utility.GetBoolean(returnRow, 1) Then
                        skipped += 1
                        _info.Append(skippedText)
                        _info.Append(archivedText)
                    Else
                        ' Sent returns are skipped only when the member state is FR. Elsewhere
                        ' they are copied and tagged as sent in the report.
                        If IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.FR AndAlso Rows.Utility.GetBoolean(returnRow, 2) Then
                            skipped += 1
                            _info.Append(skippedText)
                            _info.Append(sentText)
                        Else
                            ' Next free number. With localmax 12, three copied returns become 13,
                            ' 14 and 15, and 15 is returned.
                            localmax += 1
                            copied += 1

                            _info.Append(" -> ")
                            _info.Append(Formatters.FormatReturnNumber(localmax))
                            _info.Append(" ")
                            _info.Append(Formatters.FormatReturnPeriod(Rows.Utility.GetString(returnRow, 3)))
                            _info.Append(" ")
                            _info.Append(Formatters.FormatReturnFlow(Rows.Utility.GetString(returnRow, 4)))

                            If Rows.Utility.GetBoolean(returnRow, 5) Then
                                _info.Append(" ")
                                _info.Append(textIsCorrect)
                            End If

                            If Rows.Utility.GetBoolean(returnRow, 6) Then
                                _info.Append(" ")
                                _info.Append(textIsApproved)
                            End If

                            If Rows.Utility.GetBoolean(returnRow, 2) Then
                                _info.Append(" ")
                                _info.Append(sentText)
                            End If

                            ' Copies the lines, then the aggregated lines, then the header. Each
                            ' statement reads the source by the old number and writes under the
                            ' new one.
                            command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyReturnLines, sourceMdb, number, localmax)
                            clientDb.ExecuteSimple(command)

                            command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyAggLines, sourceMdb, number, localmax)
                            clientDb.ExecuteSimple(command)

                            command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyReturns, sourceMdb, number, localmax)
                            clientDb.ExecuteSimple(command)
                        End If
                    End If
                    _info.Append(Environment.NewLine)
                Next

                ' Totals of skipped and copied returns close this declarant's section.
                _info.Append(Environment.NewLine)
                _info.Append(skippedText & skipped)
                _info.Append(Environment.NewLine)
                _info.Append(addText & copied)
                _info.Append(Environment.NewLine)
                ' Kopieer datasets
                Main.ProgressBar.Increment(True)
                ' The IsValid condition is removed from the template, so every MinMaxRanges row
                ' whose CN8Code is missing locally is copied, whatever its validity.
                command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyData, sourceMdb, "MinMaxRanges", "CN8Code").Replace("AND OtherTable.IsValid = -1", String.Empty)
                clientDb.ExecuteSimple(command)
                Main.ProgressBar.Increment(True)
                ' NetMassFactors, PsiGoodsCodes and LineModels use the template as it is: valid
                ' rows whose key is absent in the target.
                command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyData, sourceMdb, "NetMassFactors", "FactorName")
                clientDb.ExecuteSimple(command)
                Main.ProgressBar.Increment(True)
                command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyData, sourceMdb, "PsiGoodsCodes", "PsiGoodsCode")
                clientDb.ExecuteSimple(command)
                Main.ProgressBar.Increment(True)
                ' Valid partners are grouped by validity and VAT number, so each new VAT number
                ' yields one row, using FIRST(PartnerName) when the source has several names. Only
                ' VAT numbers absent from the target are inserted, always unlocked.
                command = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    "INSERT INTO PsiPartners (IsValid, PartnerVat, PartnerName, IsLocked) " & _
                    "SELECT OtherTable.IsValid, OtherTable.PartnerVat, OtherTable.DummyName, 0 As IsLocked FROM (  " & _
                    "SELECT DISTINCT IsValid,PartnerVat,FIRST(PartnerName) AS DummyName, 0   " & _
                    "FROM [{0}].PsiPartners  " & _
                    " AS OtherTable  " & _
                    " WHERE OtherTable.IsValid = -1  " & _
                    " GROUP BY OtherTable.IsValid, OtherTable.PartnerVat ) AS OtherTable " & _
                    "LEFT JOIN PsiPartners ON OtherTable.PartnerVat = PsiPartners.PartnerVat WHERE PsiPartners.PartnerVat Is Null", sourceMdb)
                clientDb.ExecuteSimple(command)
                Main.ProgressBar.Increment(True)
                command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyData, sourceMdb, "LineModels", "ModelName")
                clientDb.ExecuteSimple(command)
                Main.ProgressBar.Increment(True)

                ' Formulas are copied only outside TNG mode.
                If Not _tngMode Then
                    command = String.Format(System.Globalization.CultureInfo.InvariantCulture, CopyData, sourceMdb, "StatisticalFormulas", "FormulaName")
                    clientDb.ExecuteSimple(command)
                End If

                ' Highest number now in use, even if nothing was copied; in the example above, 12
                ' when every return was skipped.
                Return localmax
            Catch ex As Exception
                ' Returning -1 makes the caller leave LastReturnNumber unchanged and count the
                ' declarant as failed.
                EH.Handler.Report(ex, source, target)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                Return -1
            Finally
                ' The connection, data set and adapter are disposed on every exit, including the
                ' early -1 returns inside the Try.
                If clientDb IsNot Nothing Then
                    clientDb.Dispose()
                    clientDb = Nothing
                End If

                If clientDs IsNot Nothing Then
                    clientDs.Dispose()
                    clientDs = Nothing
                End If

                If clientAdpt IsNot Nothing Then
                    clientAdpt.Dispose()
                    clientAdpt = Nothing
                End If

                Main.ProgressBar.Show(saveProgress)
            End Try

        End Function

        ''' <summary>
        ''' Handles one declarant row from the source local.mdb, whose columns are ordered as in
        ''' FieldMap. An unknown declarant gets a database copied from the template, a Declarants
        ''' row and an upgrade from the source file. A known declarant has its returns merged and
        ''' LastReturnNumber updated. Merge continues with the next row whatever this returns.
        ''' </summary>
        Private Function MergePsi(ByVal reader As Jalvedor.Database.PritalorDataReader) As Boolean

            Dim result As Boolean
            Dim psi As String = Nothing
            Try

                psi = reader.GetString(0)
                ' A declarant is new when this installation does not know it, whether or not a
                ' database file already exists.
                Dim newDatabase As Boolean = Not IDEP.Context.OverallContext.CcDeclarants.Contains(psi)
                Dim targetmdb As String = Deployment.Deploy("Psi", psi)
                ' The source file is <folder>\psi\<declarant>.mdb; psidemomdb is the template
                ' copied for new declarants.
                Dim sourcemdb As String = Path.ChangeExtension(Path.Combine(Path.Combine(_directory, "psi"), psi), ".mdb")
                Dim psidemomdb As String = Deployment.Deploy("Psi")

                ' A missing source file is only noted in the report, with no message box.
                If Not File.Exists(sourcemdb) Then
                    _info.Append(Localisation.ResourceManager.GetMessage("FileDoesNotExist") & " " & sourcemdb)
                    _info.Append(Environment.NewLine)
                    Return False
                End If

                _info.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0} {1}", Localisation.ResourceManager.GetCaption("Psi"), Formatters.FormatPsi(psi))
                _summary.Append(Formatters.FormatPsi(psi))

                If newDatabase Then
                    _info.Append(" ")
                    _info.Append(Localisation.ResourceManager.GetCaption("Add") & " ")
                    _summary.Append("*")

                    ' An existing file for an unknown declarant is kept as a .bak file, replacing
                    ' any older backup, before the template is copied.
                    If File.Exists(targetmdb) Then
                        Dim backupFileName As String = targetmdb & ".bak"
                        FileSystem.Utility.DeleteFile(backupFileName)
                        FileSystem.Utility.Rename(targetmdb, backupFileName)
                    End If

                    ' Each failure branch leaves result False, so the ErrorAction warning further
                    ' down also appears.
                    If Not FileSystem.Utility.CreateDirectoryForFile(targetmdb) Then
                        Localisation.Message.ShowWarning("CantCreateDirectory", targetmdb)
                        _info.Append(Localisation.ResourceManager.GetMessage("CantCreateDirectory") & " " & targetmdb)
                    ElseIf File.Exists(targetmdb) Then
                        Localisation.Message.ShowWarning("ValueAlreadyExists", targetmdb)
                        _info.Append(Localisation.ResourceManager.GetMessage("ValueAlreadyExists") & " " & targetmdb)
                    ElseIf Not FileSystem.Utility.CopyFile(psidemomdb, targetmdb) Then
                        Localisation.Message.ShowWarning("CantCreateFile", targetmdb)
                        _info.Append(Localisation.ResourceManager.GetMessage("CantCreateFile") & " " & targetmdb)
                    Else
                        ' Placeholder organisation name, overwritten from the source row by the
                        ' UPDATE below once the upgrade succeeds.
                        Dim command As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "INSERT INTO Declarants (Declarant, Organisation, Checked, IsLocked) VALUES ('{0}', '{1}', {2}, {3})", psi.Replace("'", "''"), "temp_name", 0, 0)
                        _dbLocal.ExecuteSimple(command)

                        ' DirectCast requires the underlying connection to be an OleDbConnection;
                        ' any other type throws into the Catch.
                        If _tngMode Then
                            result = UpgradePsi.UpgradePsiDatabase(sourcemdb, targetmdb, psi, DirectCast(_dbLocal.Connection, System.Data.OleDb.OleDbConnection))
                        Else
                            result = UpgradePsi.UpgradePsiDatabase(sourcemdb, targetmdb, psi, Nothing)
                        End If

                        If result Then
                            Dim updateSql As String = String.Empty

                            ' Columns 13 to 18 exist only in the non-TNG query. Decimal.Round
                            ' rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
                            If Not _tngMode Then
                                updateSql = String.Empty
                                updateSql &= "  CategoryArrival='" & reader.GetString(13).Replace("'", "''") & "'"
                                updateSql &= ", CategoryDispatch='" & reader.GetString(14).Replace("'", "''") & "'"
                                updateSql &= ", DefaultNationalRegion='" & reader.GetString(15).Replace("'", "''") & "'"
                                updateSql &= ", LastReturnNumber=" & reader.GetDecimal(16)
                                updateSql &= ", TotalArrival=" & Decimal.Round(reader.GetDecimal(17), 0)
                                updateSql &= ", TotalDispatch=" & Decimal.Round(reader.GetDecimal(18), 0)
                            End If

                            ' Columns 1 to 12 are written under their FieldMap names, each value
                            ' quoted with its single quotes doubled. The comma test covers TNG
                            ' mode, where updateSql starts empty.
                            For i As FieldMap = FieldMap.Organisation To FieldMap.AuthenticationCode
                                If updateSql.Length > 0 Then
                                    updateSql &= ", "
                                End If

                                updateSql &= i.ToString & "='" & reader.GetString(i).Replace("'", "''") & "' "
                            Next

                            command = String.Format(System.Globalization.CultureInfo.InvariantCulture, "UPDATE Declarants SET {1} WHERE Declarant='{0}'", psi.Replace("'", "''"), updateSql)
                            ' Every semicolon in the statement, including those inside values,
                            ' becomes a period.
                            command = command.Replace(";", ".")
                            result = _dbLocal.ExecuteSimple(command)
                        End If
                    End If
                Else
                    ' Known declarant: merge its returns, then store the returned highest number.
                    Dim retVal As Integer = MergePsi(psi, sourcemdb, targetmdb)

                    ' -1 leaves LastReturnNumber unchanged and marks the declarant as failed.
                    If retVal < 0 Then
                        result = False
                    Else
                        Dim updateSql As String = "LastReturnNumber=" & retVal
                        Dim command As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "UPDATE Declarants SET {1} WHERE Declarant='{0}'", psi.Replace("'", "''"), updateSql)
                        result = _dbLocal.ExecuteSimple(command)
                    End If
                End If

                ' Closes this declarant's summary line, whether or not it succeeded.
                _summary.Append(Environment.NewLine)

                _info.Append(Environment.NewLine)
                If Not result Then
                    Localisation.Message.ShowWarning("ErrorAction", psi)
                    _info.Append(Localisation.ResourceManager.GetMessage("ErrorAction"))
                    _info.Append(Environment.NewLine)
                End If

                Return result
            Catch ex As Exception
                EH.Handler.Report(ex, psi)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, psi)
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Opens both local databases and reads every selected declarant row from the source
        ''' local.mdb. Each row is merged through MergePsi(reader), and the loop continues after
        ''' failures. Returns True only if every row succeeded and no exception escaped. UpgradePsi
        ''' shares the logger while this runs, and both connections are disposed in Finally.
        ''' </summary>
        Private Function Merge() As Boolean

            Dim dbLift As Jalvedor.Database.PritalorDataConnection = Nothing
            Dim command As Jalvedor.Database.PritalorCommand = Nothing
            Dim reader As Jalvedor.Database.PritalorDataReader = Nothing
            Dim allOK As Boolean = True
            Dim logger As IDEP.Screens.Logger = Nothing
            Dim recordCount As Integer

            Try

                ' Same path as _logFile, which already ends in .txt.
                logger = New IDEP.Screens.Logger(Path.ChangeExtension(_logFile, ".txt"))
                UpgradePsi.Logger = logger
                logger.Text = Localisation.ResourceManager.GetCaption("Download")

                ' Kept in the field because both MergePsi overloads use it; disposed and cleared
                ' in Finally.
                _dbLocal = New Jalvedor.Database.PritalorDataConnection("Local")
                _dbLocal.Open()

                If _dbLocal.State <> ConnectionState.Open Then
                    Localisation.Message.ShowWarning("NoPermission", "Local.mdb")
                    Return False
                End If

                dbLift = New Jalvedor.Database.PritalorDataConnection()
                ' The source local.mdb is opened through a raw connection string built for the
                ' chosen folder.
                dbLift.RawConnectionString = Strings.Utility.ConstructConnectString(Path.Combine(_directory, "local.mdb"), True)
                dbLift.Open()

                If dbLift.State <> ConnectionState.Open Then
                    Localisation.Message.ShowWarning("NoPermission", Path.Combine(_directory, "local.mdb"))
                    Return False
                End If

                command = New Jalvedor.Database.PritalorCommand
                command.Connection = dbLift

                ' This order must match the FieldMap ordinals, because MergePsi reads columns by
                ' those positions.
                Dim columns As String = "Declarant, Organisation, StreetAddress, PostCode" & _
                    ", PostalDistrict, ContactPerson, ContactPhone, ContactFax" & _
                    ", ContactEmail, Recipient, RecipientReference, AgreementId" & _
                    ", AuthenticationCode"
                Dim commandText As String

                ' TNG sources are filtered on TPDdetails=0 and select only the first 13 columns.
                If _tngMode Then
                    commandText = "SELECT {0} FROM Declarants WHERE TPDdetails=0"
                Else
                    commandText = "SELECT {0} FROM Declarants"
                    columns &= ", CategoryArrival, CategoryDispatch, DefaultNationalRegion" & _
                        ", LastReturnNumber, TotalArrival, TotalDispatch"
                End If

                command.CommandText = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    commandText, columns)

                ' Counts all Declarants rows, without the TPDdetails filter, to size the progress
                ' bar. Null leaves the count at 0.
                Dim countValue As Object = dbLift.Execute("SELECT COUNT(*) FROM Declarants")

                If countValue IsNot Nothing AndAlso countValue IsNot Convert.DBNull Then
                    recordCount = CInt(countValue)
                End If

                Main.ProgressBar.Configure(0, recordCount, 1, logger.Text)

                reader = command.ExecuteReader

                While reader.Read
                    Dim psi As String = reader.GetString(0)
                    Main.ProgressBar.Increment(psi)
                    logger.WriteLine(psi)

                    ' A failed declarant clears allOK, but the loop goes on.
                    If Not MergePsi(reader) Then
                        allOK = False
                    End If
                End While

                reader.Close()

                ' The logger is closed here so Perform can append to the same file afterwards.
                logger.WriteHeader("~OperationComplete")
                logger.CloseLog()

                Return allOK
            Catch ex As Exception
                EH.Handler.Report(ex, _directory)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, _directory)
                End If
                Return False
            Finally
                If reader IsNot Nothing Then
                    reader.Dispose()
                    reader = Nothing
                End If

                If command IsNot Nothing Then
                    command.Dispose()
                    command = Nothing
                End If

                ' Disposed and cleared here, so a later Dispose call finds nothing to release.
                If _dbLocal IsNot Nothing Then
                    _dbLocal.Dispose()
                    _dbLocal = Nothing
                End If

                If dbLift IsNot Nothing Then
                    dbLift.Dispose()
                    dbLift = Nothing
                End If

                ' Detached before the logger is disposed.
                UpgradePsi.Logger = Nothing

                If logger IsNot Nothing Then
                    logger.Dispose()
                    logger = Nothing
                End If

                Main.ProgressBar.Reset()
            End Try
        End Function

        ''' <summary>
        ''' Releases only _dbLocal; in this class it is called only from Dispose() with True.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)

            ' No unmanaged resources

            If disposing Then

                ' Managed disposables

                If _dbLocal IsNot Nothing Then
                    _dbLocal.Dispose()
                    _dbLocal = Nothing
                End If

            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


    End Class

End Namespace
