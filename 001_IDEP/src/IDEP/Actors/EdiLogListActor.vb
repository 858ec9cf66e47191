' Lists the EDI log table in a grid ordered by timestamp, and for one log entry opens a modal
' dialog of the SentMessages rows that share its timestamp. Deleting a log entry first goes
' through the base list actor and then removes the matching SentMessages rows with a parameterised
' command built once in the constructor. ShowDetails reads the selected row, builds a four-line
' header and an output medium, fills a DataSet and hands it to the shared ShowLog. ShowLog builds
' a column layout that depends on the member state and shows the form. Menu items are registered
' in OnInitialise and enabled or disabled on each data or filter update.
Imports Actor = ActorX.ActorBase
Imports ActorList = ActorX.ListActor
Imports GridSelection = Gui.Grid.Selection
Imports ColumnStyle = Gui.Grid.ColumnStyle
Imports ColumnStyles = Gui.Grid.ColumnStyles
Imports SentMessages = IDEP.Views.SentMessages

Namespace IDEP.Actors
Public Class EdiLogListActor
    Inherits ActorList
    Private Const _TABLENAME As String = "EdiLog"
    ''' <summary>
    ''' Sort column of the list and its prompt field. The order is ascending, so the last row holds
    ''' the latest timestamp.
    ''' </summary>
    Private Const _ORDERFIELD As String = "TimeStamp"
    ''' <summary>
    ''' Created once and reused for every Delete, with only the timestamp parameter changed; it is
    ''' released in Dispose.
    ''' </summary>
    Private _deleteCommand As New Jalvedor.Database.PritalorCommand

    Public Const IdBase As String = "EdiLog"

    Public Sub New(ByVal editable As Boolean)
        MyBase.New(_TABLENAME, Actor.Local, editable)
        PromptFieldName = _ORDERFIELD
        With _deleteCommand
            .Connection = Context.OverallContext.Connection
            ' The only parameter; it fills the single ? placeholder in the command text below.
            .AddParameter("Par_TimeStamp", GetType(DateTime))
            .CommandType = CommandType.Text
            ' Removes every SentMessages row stamped with the deleted log entry's timestamp, so
            ' one log entry may clear several messages.
            .CommandText = "DELETE * FROM SentMessages " & _
                "WHERE [Timestamp]=?"
        End With
        IconImage = MenuHandling.ImageIndex.EdiLog
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Free unmanaged resources
            If _deleteCommand IsNot Nothing Then
                ' The null check and the reset to Nothing make a second Dispose call harmless.
                ' Finally still runs the base dispose if this call throws.
                _deleteCommand.Dispose()
                _deleteCommand = Nothing
            End If
        Finally
            ' Call on Base Class
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Protected Overrides Function ConfigureDataSource() As String
        ' Assigns the overall context connection as a side effect, before the list query text is
        ' handed back.
        Me.Connection = IDEP.Context.OverallContext.Connection
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, _
            "SELECT * FROM {0} ORDER BY {1}", _TABLENAME, _ORDERFIELD)
    End Function

    ''' <summary>
    ''' Column formatter. DBNull shows as an empty cell; any other value is used as a caption key in
    ''' this actor's Name section of the resources.
    ''' </summary>
    Private Function LookupMnemonic(ByVal o As Object) As String
        If o Is Convert.DBNull Then Return String.Empty
        Return Localisation.ResourceManager.GetCaption(o.ToString(), Name)
    End Function

    Protected Overrides Function CreateColumnStyles() As ColumnStyles
        Dim result As New ColumnStyles(_TABLENAME)
        result.CenterColumns = "|TimeStamp|"
        ' The timestamp is shown as day/month/year with 24-hour time.
        result.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text, "dd/MM/yyyy HH:mm")
        result.AddL("Mnemonic", AddressOf LookupMnemonic)
        result.Add("IsCorrect", Gui.Grid.ColumnType.YesNo)
        result.Add("Filename", Gui.Grid.ColumnType.Text)
        result.Add("Info", Gui.Grid.ColumnType.Text)
        ' The Filename column is captioned with the Output text instead of its own name.
        result.Column("Filename").HeaderText = Localisation.ResourceManager.GetCaption("Output", Name)
        Return result
    End Function

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        Select Case state
            Case ViewX.UpdateState.Initial
                ' Looks up the title under the actor name. If that key has no translation, the
                ' generic Log title is used instead.
                View.Text = Localisation.ResourceManager.GetCaption(Name, "Title")
                If Localisation.ResourceManager.NoTranslation(View.Text) Then
                    View.Text = Localisation.ResourceManager.GetCaption("Log", "Title")
                End If
                ' bring the list up-to-date 
                ' (at the time the List Layout is initialised, 
                ' the contents of the list was not yet available)
                ListView.MoveLast()
            Case ViewX.UpdateState.Data, ViewX.UpdateState.Filter
                ' Checks only the first table of the DataSet. An empty result disables Consult
                ' and, outside consult mode, Delete.
                Dim hasRows As Boolean = DataSet.Tables(0).Rows.Count <> 0
                Menu("Consult") = hasRows
                ' In consult mode the Delete item is left as it was, so this update never enables
                ' it there.
                If Not Mode = ActorX.Mode.Consult Then
                    Menu("Delete") = hasRows
                End If
        End Select
    End Sub

    Protected Overrides Sub OnInitialise()
        With Menu
            .Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)
            If EditAllowed Then
                .Add("Delete", New MenuHandling.EventHandler(AddressOf DeleteFromList), MenuHandling.ImageIndex.Delete)
            End If
            ' DeleteFiles appears for every member state except BE; for BE it appears only when
            ' email sending of messages is set in the context.
            If Context.OverallContext.MemberState <> Culture.EU.MemberState.BE Then
                .Add("DeleteFiles", AddressOf DeleteFiles, MenuHandling.ImageIndex.AnalyseArchive)
            ElseIf Context.OverallContext.MessageSendEmail Then
                .Add("DeleteFiles", AddressOf DeleteFiles, MenuHandling.ImageIndex.AnalyseArchive)
            End If
            .Separator()
            .Add("Print", New MenuHandling.EventHandler(AddressOf PrintList), MenuHandling.ImageIndex.Print, Shortcut.F2)
            .Add("Refresh", New MenuHandling.EventHandler(AddressOf RefreshList), MenuHandling.ImageIndex.Refresh, Shortcut.F12)
        End With
    End Sub

    ''' <summary>
    ''' Menu handler that returns the outcome of the email-sending warning. When that outcome is
    ''' negative, it tells the user there is no information.
    ''' </summary>
    Private Function DeleteFiles(ByVal sender As Object) As Boolean
        If Not Operations.Warnings.WarnSendEmail(False) Then
            Localisation.Message.ShowInformation("NoInformation")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only the log row goes through the base delete. The SentMessages delete runs only when the
    ''' base delete reports success.
    ''' </summary>
    Protected Overrides Function Delete(ByVal row As DataRow) As Boolean
        ' Column 0 holds the timestamp. It is read before deletion so it is at hand both for the
        ' command and for the error report.
        Dim eventPk As Date = Rows.Utility.GetDateTime(row, 0)
        Try
            If MyBase.Delete(row) Then
                _deleteCommand("Par_TimeStamp") = eventPk
                _deleteCommand.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            EH.Handler.Report(ex, eventPk)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, eventPk)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared, so it needs no instance. It builds the SentMessages column layout for the current
    ''' member state and shows it modally over parentForm with the given header lines and output
    ''' medium.
    ''' </summary>
    Public Shared Sub ShowLog(ByVal theView As DataView, ByVal parentForm As IWin32Window, ByVal justSent As Boolean, _
        ByVal info As String(), ByVal media As Types.OutputBitmap)
        Dim mgrKey As String
        ' The key separates the just-sent variant from the ordinary history, so each variant uses
        ' its own ColumnStyles key.
        If justSent Then
            mgrKey = "ReturnsJustSent"
        Else
            mgrKey = "SentMessages"
        End If

        Dim styles As New ColumnStyles("SentMessages", mgrKey)
        styles.CenterColumns = "|ReturnType|ReturnFlow|ReturnPeriod|"
        If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
            ' The MessageNumber (identifier) can be 0 before sending in netting all messages as 1 common message (Belgium only).
            ' After the (simulated) sending the message contains the real Acknowledgement number of the clearing.
            styles.AddL("MessageNumber", _
                AddressOf IsItSent)
        Else
            ' Outside BE the message number uses the format string 00, so a numeric 7 would show
            ' as 07.
            styles.Add("MessageNumber", Gui.Grid.ColumnType.Text, "00")
        End If
        styles.Column("MessageNumber").Alignment = HorizontalAlignment.Center
        If Context.OverallContext.MemberState = Culture.EU.MemberState.SE OrElse _
            Context.OverallContext.MemberState = Culture.EU.MemberState.FI Then
            styles.Add("DocumentId", Gui.Grid.ColumnType.Text)
        End If
        styles.AddL("PSI", AddressOf Formatters.FormatPsi)
        styles.AddL("ReturnNumber", AddressOf Formatters.FormatReturnNumber)
        styles.AddL("ReturnType", AddressOf Context.OverallContext.LookupReturnType)
        ' The local lookup is used only when ETS is enabled in LU. It maps the - code to the Bop
        ' text before falling back to the context lookup.
        If Context.OverallContext.EtsEnabled AndAlso _
            Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
            styles.AddL("ReturnFlow", AddressOf LookupReturnFlow)
        Else
            styles.AddL("ReturnFlow", AddressOf Context.OverallContext.LookupReturnFlow)
        End If
        styles.AddL("ReturnPeriod", AddressOf Formatters.FormatReturnPeriod)
        ' BE gets the IsSent caption because there the column shows Yes or No through IsItSent
        ' rather than a reference number.
        If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
            styles.Column("MessageNumber").HeaderText = Localisation.ResourceManager.GetCaption("IsSent", "SentMessages")
        Else
            styles.Column("MessageNumber").HeaderText = Localisation.ResourceManager.GetCaption("MsgRefNumber", "SentMessages")
        End If

        ' Using disposes the form when the modal dialog closes. The styles the form was built with
        ' are disposed only after that.
        Using form As New Views.SentMessages(mgrKey, theView, styles, media)
            form.JustSent = justSent
            form.ShowInfo(info)
            form.Icon = MenuHandling.MenuHandler.GetIcon(MenuHandling.ImageIndex.EdiLog)
            form.ShowDialog(parentForm)
        End Using
        styles.Dispose()
    End Sub

    Private Shared Function IsItSent(ByVal value As Object) As String
        ' Any non-integer value counts as sent, shown without a ticket. For an integer above zero
        ' the ticket is the value without its last two digits, e.g. 4207 gives "Ticket:42". Only
        ' an integer of zero or less shows No.
        If Not TypeOf value Is Integer Then Return Localisation.Constants.Yes
        If CInt(value) > 0 Then
            Return String.Concat(Localisation.Constants.Yes, " (Ticket:", (CInt(value) \ 100).ToString(), ")")
        End If
        Return Localisation.Constants.No
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing value. The code - maps to the Bop text of the overall context;
    ''' any other code goes to the context's flow lookup.
    ''' </summary>
    Private Shared Function LookupReturnFlow(ByVal idepCode As Object) As String
        If idepCode Is Nothing Then Return Nothing
        Select Case idepCode.ToString()
            Case "-"
                Return Context.OverallContext.Bop
            Case Else
                Return Context.OverallContext.LookupReturnFlow(idepCode.ToString())
        End Select
    End Function

    ''' <summary>
    ''' Opens the SentMessages dialog for the one selected log row. It returns False when there is
    ''' no single selection, for a failed entry, or on a non-critical error.
    ''' </summary>
    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
        Dim grid As Gui.Grid.Selection
        grid = Me(Gui.Grid.SelectionKind.SingleRow)
        If grid Is Nothing Then Return False

        Dim outputMedia As Types.OutputBitmap
        Dim justSent As Boolean
        Dim theData As DataSet = Nothing
        Dim adapter As Jalvedor.Database.PritalorDataAdapter = Nothing
        Dim viewDisabled As Boolean = False
        Try
            Dim row As DataRow = grid.Row
            Dim timestamp As DateTime = Rows.Utility.GetDateTime(row, 0)
            ' Data source verwijst naar EDI-log, dus SentMessages bevat 1 record
            If Not Rows.Utility.GetBoolean(row, 2) Then
                ' A false value in column 2 marks a failed entry; such an entry gets this warning
                ' and no dialog.
                Localisation.Message.ShowWarning("EdiFailed")
                Return False
            End If
            ' Assemble the header text from DateTime + Mnemonic + Information
            Dim header(3) As String
            ' Concat with an empty string turns a DBNull mnemonic into an empty key. The
            ' SentMessages section is tried first, and the actor's own section is the fallback.
            Dim mnemonic As String = Localisation.ResourceManager.GetCaption(String.Concat(String.Empty, row(1)), "SentMessages")
            If Localisation.ResourceManager.NoTranslation(mnemonic) Then mnemonic = LookupMnemonic(row(1))
            ' For BE the timestamp and mnemonic are joined by a pipe; other member states get
            ' three spaces instead.
            header(0) = String.Format(Culture.Settings.LocalCulture, "{0:dd-MMM-yyyy HH:mm}|{1}", timestamp, mnemonic)
            If Not Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
                header(0) = header(0).Replace("|", "   ")
            End If
            ' The Information is located at index 3
            header(1) = Rows.Utility.GetString(row, 3)
            ' The Output Location is at index 4
            header(2) = Rows.Utility.GetString(row, 4)
            ' In case of ExportInternet or a regular OneGate sending, the Output Media is embedded in the Output Location
            Select Case Rows.Utility.GetString(row, 1)
                ' Internet output is set for this mnemonic only while official internet sending is
                ' on. Any mnemonic not listed here keeps the default medium and justSent False.
                Case "OfficialByInternet"
                    If Context.OverallContext.OfficialByInternet Then
                        header(2) = Context.OverallContext.Url.AbsoluteUri
                        outputMedia = Types.OutputBitmap.Internet
                    End If
                Case "OneGateManual"
                    header(2) = Context.OverallContext.Url.AbsoluteUri
                    outputMedia = Types.OutputBitmap.Internet
                Case "OneGateDirect"
                    header(2) = Context.OverallContext.Url.AbsoluteUri
                    outputMedia = Types.OutputBitmap.Internet
                    ' Only a direct OneGate sending counts as just sent, which later skips the
                    ' return-file check.
                    justSent = True
            End Select
            header(3) = Nothing
            ' The Information text in header(1) is treated as the return file path. The check
            ' needs internet output, official internet sending enabled and a non-empty path.
            If outputMedia = Types.OutputBitmap.Internet AndAlso _
                Context.OverallContext.OfficialByInternet AndAlso _
                    (Not String.IsNullOrEmpty(header(1))) Then
                Dim pathName As String = header(1)
                If Not System.IO.Path.IsPathRooted(pathName) Then
                    ' A relative name is resolved under the TelecomOutputPath local setting, after
                    ' that setting is made absolute.
                    pathName = System.IO.Path.Combine(FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath")), pathName)
                End If
                ' The file must exist and have no sibling with the CTS extension; for example, for
                ' R.xml there must be no R.CTS. Direct OneGate sendings never take this branch.
                If (Not justSent) AndAlso System.IO.File.Exists(pathName) AndAlso _
                    (Not System.IO.File.Exists(System.IO.Path.ChangeExtension(pathName, "CTS"))) Then
                    ' Return file is GREEN: show message and offer 'View' button
                    viewDisabled = True ' to disables View button
                    ' The replacement header applies only when this message has a translation, but
                    ' viewDisabled is already set either way.
                    Dim value As String = Localisation.ResourceManager.GetMessage("WarningNotSent2")
                    If Not Localisation.ResourceManager.NoTranslation(value) Then
                        ' Drops the mnemonic, leaving only the timestamp on the first line, while
                        ' the warning goes into the fourth line.
                        header(0) = String.Format(Culture.Settings.LocalCulture, "{0:dd-MMM-yyyy HH:mm}", timestamp)
                        header(3) = value
                    End If
                End If
            End If
            ' Prepare and fill the table
            theData = New DataSet()
            ' The invariant locale keeps the filled table independent of the user's regional
            ' settings.
            theData.Locale = System.Globalization.CultureInfo.InvariantCulture
            ' there should normally be just a single record in the log for the mentioned timestamp/event,
            ' but just in case multiple transmissions were done at the same time, show all of them
            Dim query As String = "SELECT * FROM SentMessages WHERE [TimeStamp]=?"
            ' Reuses this list's connection, and the single parameter fills the ? placeholder with
            ' the timestamp.
            adapter = New Jalvedor.Database.PritalorDataAdapter(Me.Connection, query, "SentMessages")
            adapter.AddParameter("Par_TimeStamp", GetType(Date), timestamp)
            adapter.Fill(theData)
            ' viewDisabled is passed as ShowLog's justSent flag, so it picks the ReturnsJustSent
            ' layout and sets the form's JustSent. The local justSent is not passed on.
            ShowLog(theData.Tables(0).DefaultView, View, viewDisabled, header, outputMedia)
            Return True
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            Return False
        Finally
            ' The DataSet and adapter are released whether the dialog was shown or an error
            ' occurred. ShowLog is modal, so the data is no longer in use here.
            If (theData IsNot Nothing) Then theData.Dispose() : theData = Nothing
            If (adapter IsNot Nothing) Then adapter.Dispose() : adapter = Nothing
        End Try
    End Function
End Class
End Namespace
