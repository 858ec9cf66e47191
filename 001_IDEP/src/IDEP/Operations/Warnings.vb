' Produces reminders about declaration deadlines and about output files still waiting to be sent,
' and rejects files placed directly in the base directory. WarnDeadline looks at the two months
' before now and, once a month's cached deadline has passed, asks the SentDeclarationsExist
' overloads whether sent returns exist, either for the current id or for every cached declarant.
' WarnSendEmail and DeleteSentFiles both take their file list from FilesToBeSent, which turns the
' member state's inet.xml attachment template into wildcard patterns. The class keeps no state;
' every switch and setting is read from OverallContext at call time.
Option Strict On

Imports IDEP.Context

Namespace IDEP.Operations

    ''' <summary>
    ''' Holds only Shared members, and the private constructor stops anyone from creating an
    ''' instance.
    ''' </summary>
    Public NotInheritable Class Warnings

        ''' <summary>
        ''' FilesToBeSent drops an id-named file when a file of the same name with this extension
        ''' sits beside it.
        ''' </summary>
        Public Const ClickedFileExtension As String = "CTS"

        Private Sub New()

        End Sub

        ''' <summary>
        ''' starting selects the startup pass. Only that pass checks every declarant while TpdActive
        ''' is set; other calls check the current id only, and they are skipped entirely for PT. The
        ''' progress range is two months times one step per declarant, so 3 declarants give 0 to 6.
        ''' </summary>
        Public Shared Sub WarnDeadline(ByVal starting As Boolean, ByVal currentPsiConnection As Jalvedor.Database.PritalorDataConnection)
            If OverallContext.SafeMode Then
                Exit Sub
            End If
            If Not OverallContext.UseDeadlines Then
                Exit Sub
            End If
            If OverallContext.CcDeclarants.Count = 0 Then
                Exit Sub
            End If
            If Not starting AndAlso OverallContext.MemberState = Culture.EU.MemberState.PT Then
                Exit Sub
            End If
            ' The range matches the Increment calls that SentDeclarationsExist makes for each
            ' declarant in each month. An early match ends a month's loop, so the bar may not
            ' reach the end.
            If starting And OverallContext.TpdActive Then
                Main.ProgressBar.Configure(0, OverallContext.CcDeclarants.Count * 2, 1, Nothing)
            End If
            Dim n As DateTime = DateTime.Now
            ' i = 1 and i = 2 give the previous month and the one before it. When the current
            ' month is 1, they are month 12 and month 11 of the previous year.
            For i As Integer = 1 To 2
                Dim past As DateTime = n.AddMonths(-i)
                Dim month As Integer = past.Month
                Dim year As Integer = past.Year
                ' YearContext is only indexed inside MinYear..MaxYear, so months in years outside
                ' that range get no warning.
                If year < OverallContext.MinYear OrElse year > OverallContext.MaxYear Then
                    Continue For
                End If
                ' Deadlines are cached by the month number as an invariant-culture string, for
                ' example "2". When a month has no entry, no warning is given for it.
                Dim c As Caching.CacheItem = OverallContext.YearContext(year).CcDeadlines(month.ToString(Globalization.CultureInfo.InvariantCulture))
                If c Is Nothing Then
                    Continue For
                End If
                Dim deadline As DateTime = CDate(c.Obj)
                ' A warning needs the current moment to be strictly after the deadline.
                If n <= deadline Then
                    Continue For
                End If

                If SentDeclarationsExist(currentPsiConnection, year, month, Not starting) Then
                    Continue For
                End If

                ' A localized text without "{" is shown as it is. Any other text, including a
                ' missing one, is formatted with the deadline, the year and the month.
                Dim value As String = Localisation.ResourceManager.GetMessage("DeadLine")
                If value IsNot Nothing AndAlso value.IndexOf("{") = -1 Then
                    Localisation.Message.ShowInformation("DeadLine")
                Else
                    Localisation.Message.ShowInformation("DeadLine", deadline, year, month)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True, which suppresses the warning, whenever the check cannot be made: a null
        ''' id, a missing deployed Psi file, or a connection that is missing or not open. Otherwise
        ''' it counts sent return headers whose period is the year in four digits followed by the
        ''' month in two, so month 3 becomes "03".
        ''' </summary>
        Private Shared Function SentDeclarationsExist(ByVal connCurrentPsi As Jalvedor.Database.PritalorDataConnection, ByVal year As Integer, ByVal month As Integer, ByVal id As String) As Boolean
            If id Is Nothing Then
                Return True
            End If
            Dim sql As String
            ' For LU, returns of category 'E' are left out of the sent count.
            If OverallContext.MemberState = Culture.EU.MemberState.LU Then
                sql = String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT COUNT(*) FROM ReturnHeaders WHERE IsSent=-1 AND ReturnCategory <> 'E' AND ReturnPeriod='{0:0000}{1:00}'", year, month)
            Else
                sql = String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT COUNT(*) FROM ReturnHeaders WHERE IsSent=-1 AND ReturnPeriod='{0:0000}{1:00}'", year, month)
            End If
            Dim conn As Jalvedor.Database.PritalorDataConnection
            Dim createdHere As Boolean
            ' For the current id, the connection passed in or the current context's connection is
            ' borrowed and never disposed. Any other id gets its own connection, which createdHere
            ' marks for disposal at the end.
            If id.Equals(PsiContext.CurrentId) Then
                If connCurrentPsi Is Nothing Then
                    conn = PsiContext.Current.Connection
                Else
                    conn = connCurrentPsi
                End If
            Else
                Dim psi As String = Deployment.Deploy("Psi", id)
                If Not IO.File.Exists(psi) Then
                    Return True
                End If
                conn = New Jalvedor.Database.PritalorDataConnection("Psi", id)
                conn.Open()
                createdHere = True
            End If
            If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then
                Return True
            End If
            Dim exists As Boolean
            Dim numSent As Object = conn.Execute(sql)
            Dim intNumSent As Integer = 0
            ' The count must come back as a boxed Integer. A null or DBNull result is logged and
            ' any other type is reported; both leave the count at 0 and fall through to the next
            ' query.
            If numSent Is Nothing OrElse numSent Is Convert.DBNull Then
                EH.Handler.Log(Nothing, "Unexpected result 0")
            ElseIf TypeOf numSent Is Integer Then
                intNumSent = CInt(numSent)
            Else
                EH.Handler.Report(Nothing, "Unexpected result 1")
            End If
            ' When nothing has been sent, the header with the lowest ReturnNumber decides. An
            ' empty table counts as existing, so no warning is given. A first period greater than
            ' this one means the data starts after this month, so no warning is given either. The
            ' two periods are compared as strings, so FormatReturnPeriod must use the stored
            ' ReturnPeriod layout.
            If intNumSent = 0 Then
                numSent = conn.Execute("SELECT TOP 1 ReturnPeriod FROM ReturnHeaders ORDER BY ReturnNumber")
                If numSent Is Nothing OrElse numSent Is Convert.DBNull Then
                    exists = True
                ElseIf TypeOf numSent Is String Then
                    Dim firstSaved As String = numSent.ToString
                    Dim thisPeriod As String = Formatters.FormatReturnPeriod(year, month)
                    If firstSaved > thisPeriod Then
                        exists = True
                    End If
                Else
                    EH.Handler.Report(Nothing, "Unexpected result 2")
                End If
            Else
                exists = True
            End If
            ' Only a connection opened by this call is disposed; borrowed ones stay open for their
            ' owner.
            If createdHere AndAlso conn IsNot Nothing Then
                conn.Dispose()
                conn = Nothing
            End If
            Return exists
        End Function

        ''' <summary>
        ''' Unless only the current id is wanted, each cached declarant is checked in order, and the
        ''' first one with sent returns ends the search with True. False means no declarant passed
        ''' the check.
        ''' </summary>
        Private Shared Function SentDeclarationsExist(ByVal connCurrentPsi As Jalvedor.Database.PritalorDataConnection, ByVal year As Integer, ByVal month As Integer, ByVal currentOnly As Boolean) As Boolean
            If currentOnly Or Not OverallContext.TpdActive Then
                Return SentDeclarationsExist(connCurrentPsi, year, month, PsiContext.CurrentId)
            End If
            For Each c As Caching.CacheItem In OverallContext.CcDeclarants
                Main.ProgressBar.Increment(c.Key)
                If SentDeclarationsExist(connCurrentPsi, year, month, c.Key) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Deletes listed files whose creation time is more than 364 days before now. Returns True
        ''' whenever a non-empty list was found, even if nothing was old enough to delete. Returns
        ''' False when the list is empty or after a non-critical error; critical errors are rethrown
        ''' wrapped in AppException.
        ''' </summary>
        Private Shared Function DeleteSentFiles(ByVal directoryName As String) As Boolean
            Try
                Dim files As ArrayList = FilesToBeSent(directoryName)
                If files Is Nothing OrElse files.Count = 0 Then
                    Return False
                End If
                Dim n As DateTime = DateTime.Now
                Dim deadline As DateTime = n.AddDays(-364)
                For Each filePath As String In files
                    If IO.File.GetCreationTime(filePath) < deadline Then
                        EH.Handler.Log(Nothing, "Automatically delete", filePath)
                        FileSystem.Utility.DeleteFile(filePath, True)
                    End If
                Next
                Return True
            Catch exception0 As Exception
                EH.Handler.Report(exception0, directoryName)
                If EH.Handler.IsCritical(exception0) Then
                    Throw New EH.AppException(exception0, directoryName)
                End If
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each placeholder is replaced with "*", so the configured Email/Attachment file name
        ''' becomes a wildcard pattern. AT and SE search only that pattern; other member states also
        ''' search EDI, ZIP, XML and CSV files in all subdirectories. The method returns Nothing,
        ''' not an empty list, when no file qualifies.
        ''' </summary>
        Private Shared Function FilesToBeSent(ByVal directoryName As String) As ArrayList
            Try
                Dim files As ArrayList = Nothing
                Dim settings As New Configuration.XmlSettings("Inet", Deployment.MemberStateFile("inet.xml"))
                settings.DefineSubstitution("%D", "*")
                settings.DefineSubstitution("%T", "*")
                settings.DefineSubstitution("%V", "*")
                settings.DefineSubstitution("%F", "*")
                settings.DefineSubstitution("%B", "*")
                settings.DefineSubstitution("%J", "*")
                Dim attachment As String = settings.GetString("Email", "Attachment")
                Dim patterns As String() = If(OverallContext.MemberState = Culture.EU.MemberState.AT Or OverallContext.MemberState = Culture.EU.MemberState.SE, _
                                             New String() {attachment}, _
                                             New String() {attachment, "*.EDI", "*.ZIP", "*.XML", "*.CSV"})
                Dim belgium As Boolean = OverallContext.MemberState = Culture.EU.MemberState.BE
                Dim tryNext As Boolean
                For Each pattern As String In patterns
                    If pattern IsNot Nothing Then
                        Try
                            For Each filePath As String In IO.Directory.GetFiles(directoryName, pattern, IO.SearchOption.AllDirectories)
                                Dim eligible As Boolean = True
                                ' tryNext stays False for the first (attachment) pattern, so every
                                ' file it matches qualifies. For later patterns, a name with an
                                ' underscore after its first character is tested by its id part:
                                ' the part after the last underscore for BE, and the part before
                                ' the first underscore otherwise. For example, "ABC_123" gives
                                ' "ABC" outside BE.
                                If tryNext AndAlso IO.Path.GetFileNameWithoutExtension(filePath).IndexOf("_"c) > 0 Then
                                    Dim candidate As String
                                    If belgium Then
                                        candidate = Strings.Utility.AfterLast(IO.Path.GetFileNameWithoutExtension(filePath), "_")
                                    Else
                                        candidate = Strings.Utility.BeforeFirst(IO.Path.GetFileNameWithoutExtension(filePath), "_")
                                    End If
                                    ' SKAT and DST prefixes always qualify. A valid PsiId or TpdId
                                    ' qualifies only when it has no CTS sibling file, and any
                                    ' other prefix excludes the file.
                                    If String.Compare(candidate, "SKAT", StringComparison.OrdinalIgnoreCase) = 0 OrElse _
                                        String.Compare(candidate, "DST", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        eligible = True
                                    ElseIf VatCheck.Check(candidate, Types.VatType.PsiId) Then
                                        eligible = Not IO.File.Exists(IO.Path.ChangeExtension(filePath, ClickedFileExtension))
                                    ElseIf VatCheck.Check(candidate, Types.VatType.TpdId) Then
                                        eligible = Not IO.File.Exists(IO.Path.ChangeExtension(filePath, ClickedFileExtension))
                                    Else
                                        eligible = False
                                    End If
                                End If
                                If eligible Then
                                    If files Is Nothing Then
                                        files = New ArrayList
                                    End If
                                    files.Add(filePath)
                                End If
                            Next
                        Catch exception0 As UnauthorizedAccessException
                            ' Errors from searching one pattern are logged and the next pattern is
                            ' still tried. Other exceptions are reported, and only critical ones
                            ' stop the search.
                            EH.Handler.Log(exception0, directoryName, pattern)
                        Catch ae As ArgumentException
                            EH.Handler.Log(ae, directoryName, pattern)
                        Catch ex As IO.PathTooLongException
                            EH.Handler.Log(ex, directoryName, pattern)
                        Catch ex As IO.DirectoryNotFoundException
                            EH.Handler.Log(ex, directoryName, pattern)
                        Catch ex As Exception
                            EH.Handler.Report(ex, directoryName, pattern)
                            If EH.Handler.IsCritical(ex) Then
                                Throw New EH.AppException(ex, directoryName, pattern)
                            End If
                        End Try
                    End If
                    ' Set after the first pattern even when that pattern was Nothing, so the id
                    ' filter applies from the second pattern on.
                    tryNext = True
                Next
                Return files
            Catch ex As Exception
                EH.Handler.Report(ex, directoryName)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, directoryName)
                End If
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns False only when the output directory does not exist or no file is waiting; every
        ''' other path returns True. Without internet submission, it needs email submission and a
        ''' SendEmail text that is not marked not applicable. When MessageSendEmail is off, nothing
        ''' is shown, and the only action is automatic cleanup for a superuser with edit rights.
        ''' </summary>
        Public Shared Function WarnSendEmail(ByVal automaticCleanup As Boolean) As Boolean
            Try
                If OverallContext.SafeMode Then
                    Return True
                End If
                If Not OverallContext.OfficialByInternet Then
                    If Not OverallContext.OfficialByEmail Then
                        Return True
                    End If
                    If Localisation.ResourceManager.MessageExists("SendEmail") AndAlso Localisation.ResourceManager.NotApplicable(Localisation.ResourceManager.GetMessage("SendEmail")) Then
                        Return True
                    End If
                End If
                Dim directoryName As String = OverallContext.LocalSetting("TelecomOutputPath")
                If directoryName Is Nothing OrElse directoryName.Length = 0 Then
                    Return True
                End If
                ' A relative TelecomOutputPath setting is resolved to an absolute path before the
                ' existence check.
                directoryName = FileSystem.Utility.EnsureAbsolutePath(directoryName)
                If Not IO.Directory.Exists(directoryName) Then
                    Return False
                End If
                If Not OverallContext.MessageSendEmail Then
                    If OverallContext.User.IsSuperUser AndAlso OverallContext.User.EditAllowed Then
                        If automaticCleanup Then
                            DeleteSentFiles(directoryName)
                        End If
                    End If
                    Return True
                End If
                Dim del As Views.DeleteFiles = Nothing
                Try
                    Dim files As ArrayList = FilesToBeSent(directoryName)
                    If files Is Nothing OrElse files.Count = 0 Then
                        Return False
                    End If
                    ' Superusers with edit rights get the DeleteFiles dialog for the list.
                    ' Everyone else gets an information message naming the files.
                    If OverallContext.User.IsSuperUser AndAlso OverallContext.User.EditAllowed Then
                        del = New Views.DeleteFiles
                        del.Directory = directoryName
                        del.AddFiles(files)
                        If del.ShowDialog(Gui.MessageBox.Utility.MainForm) = DialogResult.OK Then
                        End If
                    Else
                        ' Each file is listed by name only, on its own tab-indented line.
                        Dim sb As New Text.StringBuilder(500)
                        For Each file As String In files
                            sb.Append(ControlChars.Tab)
                            sb.Append(IO.Path.GetFileName(file))
                            sb.Append(Environment.NewLine)
                        Next
                        If sb.Length > 0 Then
                            Localisation.Message.ShowInformation("SendEmail", directoryName, sb.ToString)
                        End If
                    End If
                Catch exception0 As Exception
                    EH.Handler.Report(exception0)
                    If EH.Handler.IsCritical(exception0) Then
                        Throw New EH.AppException(exception0)
                    End If
                Finally
                    ' The dialog is disposed on every exit from the inner block. The early Return
                    ' False leaves del as Nothing, so there is nothing to dispose on that path.
                    If del IsNot Nothing Then
                        del.Dispose()
                        del = Nothing
                    End If
                End Try
                Return True
            Catch exception1 As Exception
                ' A non-critical failure anywhere still returns True, so the caller proceeds as if
                ' there were nothing to warn about.
                EH.Handler.Report(exception1)
                If EH.Handler.IsCritical(exception1) Then
                    Throw New EH.AppException(exception1)
                End If
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Warns and returns True only when the directory of the path equals
        ''' Deployment.BaseDirectory by plain string equality. A null path returns False.
        ''' </summary>
        Public Shared Function WarnProtectedDirectory(ByVal value As String) As Boolean
            If value Is Nothing Then
                Return False
            ElseIf IO.Path.GetDirectoryName(value) = Deployment.BaseDirectory Then
                Localisation.Message.ShowWarning("IllegalFile", value)
                Return True
            End If
            Return False
        End Function
    End Class
End Namespace
