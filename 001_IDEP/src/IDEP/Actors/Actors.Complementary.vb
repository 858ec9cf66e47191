
' Provides list and detail actors for declarants ("Psi") and their trade partners.
' PartnerListActor shows the PsiPartners table over the current Psi context's connection, builds
' its menu and opens PartnerActor detail forms. PsiListActor shows the Declarants table over the
' overall connection, switches the current Psi through the main window and deletes a declarant's
' deployed file together with its row. PsiActor edits one declarant record: its Save creates or
' renames the declarant's deployed file before the base save, and its shared CopyPsiData copies
' chosen tables between two Psi databases with SQL. The two Psi actors share a remembered id:
' PsiListActor stores the current id in _mruPsi, PsiActor.Save writes the new id back through
' MruPsi, and PsiListActor.Save uses it to restore a current Psi.
Namespace IDEP.Actors

  ''' <summary>
  ''' Grid of the partners of one Psi; the editing and import/export items exist only when
  ''' EditAllowed is set.
  ''' </summary>
  Public Class PartnerListActor : Inherits ActorX.ListActor

    '-- The base id for the name of forms created by this class.
    Public Const IdBase As String = _TABLENAME

    '-- Native properly names.
    Private Const _TABLENAME As String = "PsiPartners"
    ''' <summary>
    ''' Serves as the ORDER BY column, the prompt field and the first column added in
    ''' CreateColumnStyles.
    ''' </summary>
    Private Const _ORDERFIELD As String = "PartnerVat"

    '-- Associated context track object.
    Private _psiContext As Context.PsiContext = Context.PsiContext.Current

#Region " Construction - Destruction "

    Public Sub New(ByVal editable As Boolean)
      MyBase.New(_TABLENAME, "Psi", editable)
      Me.PromptFieldName = _ORDERFIELD
      Me.IconImage = MenuHandling.ImageIndex.Partners
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      ' Only the reference is released here; the context itself is not disposed, since it is the
      ' shared current context.
      Me._psiContext = Nothing
      MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Overridable. Generates the SELECT query text. Suitable to be overriden.
    ''' </summary>
    ''' <returns>The text of the SELECT query.</returns>
    ''' <remarks>By default the table is automatic response for providing the proper
    ''' columns. Further tables can also be joined. The important part is that the
    ''' ColumnStyles will properly reference the columns used.</remarks>
    Protected Overrides Function ConfigureDataSource() As String
      ' Setting Connection as a side effect makes the base run the query against the Psi database
      ' rather than the overall one; it must happen before the text is returned.
      Me.Connection = Me._psiContext.Connection
      ' Yields "SELECT * FROM PsiPartners ORDER BY PartnerVat", formatted with the invariant
      ' culture so no locale changes the text.
      Return String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT * " + _
       "FROM {0} " + _
       "ORDER BY {1}", _TABLENAME, _ORDERFIELD)
    End Function

    ''' <summary>
    ''' Overridable. Creates the ColumnStyles for this ListActor. Suitable to be overriden.
    ''' </summary>
    ''' <returns>The column styles used for drwing the grid and overriding smart formatters.</returns>
    Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
      Dim styles As New Gui.Grid.ColumnStyles(_TABLENAME)
      styles.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
      styles.Add("PartnerName", Gui.Grid.ColumnType.Text)
      styles.Add("IsValid", Gui.Grid.ColumnType.YesNo)
      ' Preferences are read each time the styles are built, so a changed coloring setting applies
      ' the next time the grid is created.
      Dim pref As Settings.Preferences = New Settings.Preferences
      If pref.UseColoring Then
        styles.ColorCondition(0, False, Color.Red)
      End If
      Return styles
    End Function

    ''' <summary>
    ''' Updates the state of this actor and provides smart update capabilities.
    ''' </summary>
    ''' <param name="state">The event causing the update. This is used to target the update.</param>
    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
      ' Only a forced update resets the title; every other update state leaves the view unchanged.
      If state = ViewX.UpdateState.ForceUpdate Then
        View.Text = Localisation.ResourceManager.GetCaption(Me.Name, "Title")
      End If
    End Sub

    ''' <summary>
    ''' Overriden. Called during initialisation of the actor. Used to provide a custom menu.
    ''' </summary>
    Protected Overrides Sub OnInitialise()
      Dim menu As MenuHandling.MenuBuilder = Me.Menu
      If Me.EditAllowed Then
        menu.Add("Add", New MenuHandling.EventHandler(AddressOf Add), MenuHandling.ImageIndex.Add)
        menu.Add("Modify", New MenuHandling.EventHandler(AddressOf Edit), MenuHandling.ImageIndex.Modify)
      End If
      menu.Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)
      ' Each EditAllowed block adds its own separator, so a read-only list shows only Consult, a
      ' separator, Print (F2) and Refresh (F12).
      If Me.EditAllowed Then
        menu.Separator()
        menu.Add("Import", New MenuHandling.EventHandler(AddressOf DoImport), MenuHandling.ImageIndex.Import, Windows.Forms.Shortcut.F9)
        menu.Add("Export", New MenuHandling.EventHandler(AddressOf DoExport), MenuHandling.ImageIndex.Export)
      End If
      If Me.EditAllowed Then
        menu.Separator()
        menu.Add("Delete", New MenuHandling.EventHandler(AddressOf DeleteFromList), MenuHandling.ImageIndex.Delete)
      End If
      menu.Separator()
      menu.Add("Print", New MenuHandling.EventHandler(AddressOf PrintList), MenuHandling.ImageIndex.Print, Windows.Forms.Shortcut.F2)
      menu.Add("Refresh", New MenuHandling.EventHandler(AddressOf RefreshList), MenuHandling.ImageIndex.Refresh, Windows.Forms.Shortcut.F12)
    End Sub

    ''' <summary>
    ''' The base result is returned as is, but the Psi caches are refreshed whether or not the save
    ''' succeeded, so other views re-read the partners.
    ''' </summary>
    Public Overrides Function Save() As Boolean
      Dim wasOK As Boolean = MyBase.Save()
      Context.PsiContext.RefreshCaches()
      Return wasOK
    End Function

#End Region

#Region " Handlers "

    ''' <summary>
    ''' Overrides in order to provide a smart PartnerActor.
    ''' </summary>
    ''' <param name="showMode">The mode used to show the object.</param>
    ''' <returns>Returns the success of the operation.</returns>
    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
      Dim selection As Gui.Grid.Selection = Nothing
      Dim descriptor As String = Nothing
      ' In Add mode there is no selected row, so both the selection and the descriptor stay
      ' Nothing.
      If showMode <> ActorX.Mode.Add Then
        selection = Me(Gui.Grid.SelectionKind.SingleRow)
        If selection Is Nothing Then
          Return False
        End If
        descriptor = Rows.Utility.GetFields(selection.Row, 1, 0)
      End If
      ' The id joins the mode and the row descriptor, so a partner gets at most one form per mode;
      ' when that form is already open, it is kept and reported as success.
      Dim id As String = ActorX.ActorBase.ComputeId(showMode, "PartnerDetails", descriptor)
      If ViewX.Manager.FormExists(id) Then
        Return True
      Else
        Dim details As PartnerActor = New PartnerActor(Me._psiContext)
        ' When spawning fails, no form takes over the details actor, so it is disposed here.
        If Me.SpawnActor(details, showMode, id, selection) Then
          Dim form As New Views.PartnerDetails(details, Me)
          form.Show()
          Return True
        Else
          details.Dispose()
          details = Nothing
          Return False
        End If
      End If
    End Function

    ''' <summary>
    ''' Passes a partner field set bound to this actor's context to the import manager as a
    ''' TradePartner import; always returns True, whatever the import does.
    ''' </summary>
    Public Function DoImport(ByVal sender As Object) As Boolean
      Dim fields As New FieldSets.PartnerRecord(Me._psiContext)
      Import.Manager.ListActorImport(Me, CacheObjects.ImportType.TradePartner, fields)
      Return True
    End Function

    Private Function DoExport(ByVal sender As Object) As Boolean
      ' Exports the rows as the grid currently holds them, labelled with the table name.
      Return Output.Utility.ExportGrid(Me.ListView.Grid, _TABLENAME)
    End Function

#End Region

  End Class 'PartnerListActor

  ''' <summary>
  ''' Detail actor for one declarant record, whose Subject is a DeclarantRecord created in the
  ''' constructor.
  ''' </summary>
  Public Class PsiActor : Inherits ActorX.ActorBase

#Region " identification "

    '-- this id is used to compute the unique name of forms created by this actor.
    Public Const IdBase As String = "PSIDetails"

#End Region

#Region " Construction - Destruction "

    Public Sub New()
      MyBase.New(IdBase)
      ' AddMode starts as False and is set from the real mode in OnInitialise.
      Me.Subject = New FieldSets.DeclarantRecord(False)
      Me.IconImage = MenuHandling.ImageIndex.Psi
    End Sub

    ''' <summary>
    ''' The Subject is disposed only on an explicit dispose, while the Finally makes sure the base
    ''' dispose runs even if that throws.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then
          '-- Clean up any resources being used.
          Me.Subject.Dispose()
          Me.Subject = Nothing
        End If
      Finally
        '-- Clean up any unmanaged resources here.
        MyBase.Dispose(disposing)
      End Try
    End Sub

#End Region

#Region " subject field property "

    ''' <summary>
    ''' Typed view of Subject; it returns Nothing after Dispose has cleared the Subject.
    ''' </summary>
    Public ReadOnly Property FieldSet() As FieldSets.DeclarantRecord
      Get
        Return CType(Me.Subject, FieldSets.DeclarantRecord)
      End Get
    End Property

#End Region

#Region " Overrides "

    Protected Overrides Sub OnInitialise()
      ' Re-applies AddMode from Mode once the base knows the mode, matching what PsiListActor set
      ' before spawning.
      CType(Me.Subject, FieldSets.DeclarantRecord).AddMode = (Me.Mode = ActorX.Mode.Add)
    End Sub

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
      If state = ViewX.UpdateState.ForceUpdate Then
        ' Title is the view's default text followed by the formatted value of the prompt field of
        ' the edited row.
        Me.View.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", _
          Me.View.DefaultText, Formatters.FormatPsi(Rows.Utility.GetString(Me.DataRow, Me.PromptFieldName)))
      End If
    End Sub

    ''' <summary>
    ''' Updates the declarant's deployed file before the record: in Add mode a new file is copied
    ''' from the template; when the key changed it is renamed; with an unchanged key wasModified
    ''' stays True and only the base save runs.
    ''' </summary>
    Public Overrides Function Save() As Boolean
      Dim wasModified As Boolean = True
      Dim sourcePath As String
      Dim id As String = Me.FieldSet.KeyField.Value
      ' The target path is derived from the new key value, so in a rename it is the destination of
      ' the move.
      Dim path As String = Deployment.Deploy("Psi", id)
      If Me.Mode = ActorX.Mode.Add Then
        If Not FileSystem.Utility.CreateDirectoryForFile(path) Then
          'Could not create the destination folder
          Localisation.Message.ShowWarning("CantCreateDirectory", IO.Path.GetDirectoryName(path))
          Return False
        End If
        ' Deploy without an id gives the template file, which is copied over any existing file and
        ' then made writable.
        sourcePath = Deployment.Deploy("Psi")
        Try
          IO.File.Copy(sourcePath, path, True)
          FileSystem.Utility.ClearAttribute(path, IO.FileAttributes.ReadOnly)
        Catch ex As Exception
          EH.Handler.Log(ex)
          Localisation.Message.ShowWarning("ErrorAction", "Copy", path)
          If EH.Handler.IsCritical(ex) Then
            Throw New EH.AppException(ex)
          End If
        End Try
        ' Success means a file exists at the target path, so one that was already there also
        ' counts.
        wasModified = IO.File.Exists(path)
        If wasModified Then
          ' The current Psi is released first; only if that succeeds is the new id stored as
          ' MruPsi, so that the list's save switches to the new declarant. The user is then
          ' offered a data copy into it, with duplicates not possible.
          If Main.MainWindow.SwitchPsi(Nothing) Then
            CType(Me.ListActor, Actors.PsiListActor).MruPsi = id
          End If
          CopyPsiData(id, True, False)
        End If
      ElseIf id <> Me.FieldSet.OriginalKeyFieldValue Then
        ' A declarant that is current is switched away from before its file is moved; if the
        ' switch is refused, the whole save is abandoned.
        Dim wasCurrent As Boolean = Context.PsiContext.IsCurrentId(Me.FieldSet.OriginalKeyFieldValue)
        If wasCurrent Then
          If Not Main.MainWindow.SwitchPsi(Nothing) Then
            Return False
          End If
        End If
        sourcePath = Deployment.Deploy("Psi", Me.FieldSet.OriginalKeyFieldValue)
        Try
          FileSystem.Utility.ClearAttribute(path, IO.FileAttributes.ReadOnly)
          IO.File.Move(sourcePath, path)
        Catch ex As Exception
          EH.Handler.Report(ex)
          If EH.Handler.IsCritical(ex) Then
            Throw New EH.AppException(ex)
          End If
        End Try
        ' As with the copy, the outcome is judged by whether the file now exists at the new path.
        wasModified = IO.File.Exists(path)
        If wasModified Then
          ' MruPsi is moved to the new id only when the renamed declarant was current, so that it
          ' becomes current again afterwards.
          If wasCurrent Then
            CType(Me.ListActor, Actors.PsiListActor).MruPsi = id
          End If
        End If
      End If
      ' The record is saved only after the file step succeeded; if the saved declarant is the
      ' current one, its properties are reloaded and the main window redrawn.
      If wasModified Then
        If MyBase.Save Then
          If Context.PsiContext.IsCurrentId(id) Then
            Context.PsiContext.Current.RefreshDeclarantProperties()
            Main.MainWindow.UpdateView()
          End If
          Return True
        Else
          Return False
        End If
      Else
        Return False
      End If
    End Function

#End Region

#Region " Duplication "

    ''' <summary>
    ''' Public entry: no confirmation is asked and the dialog is told duplicates may occur.
    ''' </summary>
    Public Shared Function CopyPsiData(ByVal toPsi As String) As Boolean
      Return CopyPsiData(toPsi, False, True)
    End Function

    ''' <summary>
    ''' Validates the target, optionally confirms, then lets the PsiCopy dialog choose the source,
    ''' the tables and the duplicate policy before the actual copy.
    ''' </summary>
    Private Shared Function CopyPsiData(ByVal toPsi As String, ByVal ask As Boolean, _
      ByVal duplicatesPossible As Boolean) As Boolean

      If toPsi Is Nothing Then
        'not a valid target
        Return False
      End If
      ' At least one declarant must exist to serve as a source.
      If Context.OverallContext.CcDeclarants.Count < 1 Then
        'no source available
        Return False
      End If
      If ask Then
        If Not Localisation.Message.Confirm("CopyPsi") Then
          Return False
        End If
      End If
      'get selection from dialog
      Dim form As New Views.PsiCopy(toPsi)
      form.DuplicatesPossible = duplicatesPossible
      If form.ShowDialog(Main.MainWindow) = Windows.Forms.DialogResult.Cancel Then
        form.Dispose()
        form = Nothing
        Return False
      End If
      Dim psiFrom As String = form.Psi
      Dim dismissDuplicates As Boolean = form.DiscardDuplicates
      Dim tables As ArrayList = form.Tables
      form.Dispose()
      form = Nothing
      ' A dialog that returns no source or no table list ends the copy with False.
      If (psiFrom Is Nothing) OrElse (tables Is Nothing) Then
        Return False
      Else
        Return CopyPsiData(psiFrom, toPsi, dismissDuplicates, tables)
      End If

    End Function

    Private Shared Function CopyPsiData(ByVal fromPsi As String, ByVal toPsi As String, _
      ByVal discardDuplicates As Boolean, ByVal tableNames As ArrayList) As Boolean
      ' Nothing is done for an empty table list, a missing source or a source equal to the target.
      If tableNames Is Nothing OrElse tableNames.Count = 0 Then
        Return False
      End If
      If fromPsi Is Nothing OrElse fromPsi = toPsi Then
        Return False
      End If

      ' cnxClosed marks a connection opened here, which this method must dispose; the current
      ' Psi's connection is borrowed and left open.
      Dim cnxClosed As Boolean
      Dim dest As Jalvedor.Database.PritalorDataConnection = Nothing
      Try
        If toPsi = Context.PsiContext.CurrentId Then
          dest = Context.PsiContext.Current.Connection
        Else
          cnxClosed = True
          dest = New Jalvedor.Database.PritalorDataConnection("Psi", toPsi)
          dest.Open()
        End If
        ' The source file path is later placed in brackets in the SQL, so the destination engine
        ' reads the source tables directly.
        Dim path As String = Deployment.Deploy("Psi", fromPsi)
        If dest.State <> ConnectionState.Open Then
          Localisation.Message.ShowWarning("NoPermission", toPsi)
          Return False
        End If
        ' The source connection is only opened to check access and is closed by Using before any
        ' SQL runs; a Return inside it still passes through the outer Finally.
        Using source As New Jalvedor.Database.PritalorDataConnection("Psi", fromPsi)
          Try
            source.Open()
            If source.State <> ConnectionState.Open Then
              Localisation.Message.ShowWarning("NoPermission", fromPsi)
              Return False
            End If
          Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then
              Throw
            Else
              EH.Handler.Report(ex)
              Return False
            End If
          End Try
        End Using
        ' The password is added to the path so the bracketed external reference can open the
        ' source file.
        path = Strings.Utility.AddSqlPassword(path)
        'get the assignment key fields table
        Dim alignFields As Hashtable = New Hashtable
        '-- Align the tables.
        alignFields.Add("NetMassFactors", "FactorName")
        alignFields.Add("PsiGoodsCodes", "PsiGoodsCode")
        alignFields.Add("LineModels", "ModelName")
        alignFields.Add("PsiPartners", "PartnerVat")
        alignFields.Add("StatisticalFormulas", "FormulaName")
        alignFields.Add("MinMaxRanges", "CN8Code")

        ' One progress step per table, captioned with the table's localized name; the bar is reset
        ' in Finally.
        Main.ProgressBar.Configure(0, tableNames.Count, 1, Nothing)
        For Each tableName As String In tableNames
          Main.ProgressBar.Increment(Localisation.ResourceManager.GetCaption(tableName))
          Dim sql As String
          Dim fields As String = alignFields(tableName).ToString()
          ' Source rows win: destination rows matching a source row on key (and IsValid) are
          ' deleted, then all source rows are inserted. For PsiPartners this gives "DELETE
          ' PsiPartners.* FROM [path].PsiPartners AS hop LEFT JOIN PsiPartners ON (hop.IsValid =
          ' PsiPartners.IsValid) AND (hop.PartnerVat = PsiPartners.PartnerVat) WHERE ((Not
          ' (PsiPartners.PartnerVat) Is Null));".
          If discardDuplicates Then
            'delete overlapping keys
            sql = " DELETE  {0}.*"
            sql += " FROM [{1}].{0} AS hop LEFT JOIN {0} ON "
            ' MinMaxRanges rows are matched on CN8Code alone.
            If tableName <> "MinMaxRanges" Then
              sql += " (hop.IsValid = {0}.IsValid) AND "
            End If
            sql += "(hop.{2} = {0}.{2}) "
            sql += " WHERE ((Not ({0}.{2}) Is Null));"
            sql = String.Format(Globalization.CultureInfo.InvariantCulture, sql, tableName, path, fields)
            dest.Execute(sql)
            'add all data
            sql = " INSERT INTO {0}"
            sql += " SELECT *  FROM [{1}].{0}"
            sql = String.Format(Globalization.CultureInfo.InvariantCulture, sql, tableName, path)
            dest.Execute(sql)
          Else
            'add only non-overlapping keys
            sql = " INSERT INTO {0}"
            sql += " SELECT hop.*"
            sql += " FROM [{1}].{0} AS hop LEFT JOIN {0} ON "
            If tableName <> "MinMaxRanges" Then
              sql += " (hop.IsValid = {0}.IsValid) AND "
            End If
            sql += " (hop.{2} = {0}.{2})"
            sql += " WHERE ((({0}.{2}) Is Null));"
            sql = String.Format(Globalization.CultureInfo.InvariantCulture, sql, tableName, path, fields)
            dest.Execute(sql)
          End If
        Next tableName
        ' On success the opened connection is disposed here; the Nothing check in Finally prevents
        ' a second dispose.
        If cnxClosed Then
          dest.Dispose()
          dest = Nothing
        End If
        '-- flush the caches
        Context.PsiContext.RefreshCaches()
        Return True
      Catch ex As Exception
        ' Errors are reported with both ids; critical ones are rethrown wrapped, others end the
        ' copy with False.
        EH.Handler.Report(ex, fromPsi, toPsi)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If
        Return False
      Finally
        If cnxClosed AndAlso dest IsNot Nothing Then
          dest.Dispose()
          dest = Nothing
        End If
        Main.ProgressBar.Reset()
      End Try

    End Function

#End Region

  End Class 'PsiActor

  ''' <summary>
  ''' Grid of all declarants, read from the overall database rather than a Psi database.
  ''' </summary>
  Public Class PsiListActor : Inherits ActorX.ListActor

    '-- The base id for the name of forms created by this class.
    Public Const IdBase As String = _TABLENAME

    '-- Native properly names.
    Private Const _TABLENAME As String = "Declarants"
    Private Const _ORDERFIELD As String = "Declarant"

    '-- The psi code of the last consulted declarant.
    Private _mruPsi As String

#Region " Construction - Destruction "

    Public Sub New(ByVal editable As Boolean)
      MyBase.New(_TABLENAME, "Local", editable)
      Me.PromptFieldName = _ORDERFIELD
      '-- Overrides the default prompt value formatting:
      Me.PromptValueFormatter = New ActorX.ActorBase.Formatter(AddressOf Me.GetPromptValue)
      Me.IconImage = MenuHandling.ImageIndex.Psi
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Provides the value of the prompt text from a data row.
    ''' </summary>
    ''' <param name="row">The row for which the prompt value is calculated.</param>
    ''' <returns>The value of the prompt column as an external string.</returns>
    Private Function GetPromptValue(ByVal row As DataRow) As String
      If row Is Nothing Then
        Return Nothing
      End If
      ' Column 0 is taken as the declarant code.
      Return Formatters.FormatPsi(Rows.Utility.GetString(row, 0))
    End Function

#End Region

#Region " Overrides (top overriden) "

    Protected Overrides Function ConfigureDataSource() As String
      Me.Connection = Context.OverallContext.Connection
      Return String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT * FROM {0} ORDER BY {1}", _TABLENAME, _ORDERFIELD)
    End Function

    ''' <summary>
    ''' Creates the ColumnStyles for this ListActor. Overriden to apply formatters.
    ''' </summary>
    ''' <returns>The column styles used for drwing the grid and overriding smart formatters.</returns>
    Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
      Dim style As New Gui.Grid.ColumnStyles(_TABLENAME)
      With style
        ' The declarant code and both categories are shown through lookup functions instead of
        ' their stored values.
        .AddL(_ORDERFIELD, New Gui.Grid.LookupFunction(AddressOf Formatters.FormatPsi))
        .Add("Organisation", Gui.Grid.ColumnType.Text)
        .AddL("CategoryArrival", New Gui.Grid.LookupFunction(AddressOf Context.OverallContext.LookupReturnCategory))
        .AddL("CategoryDispatch", New Gui.Grid.LookupFunction(AddressOf Context.OverallContext.LookupReturnCategory))
        ' The EtsEnabled column and its caption exist only when the feature is enabled overall.
        If Context.OverallContext.EtsEnabled Then
          .Add("EtsEnabled", Gui.Grid.ColumnType.YesNo)
          .Column("EtsEnabled").HeaderText = _
            Localisation.ResourceManager.GetCaption("ETS", "PsiDetails")
        End If
      End With
      Return style
    End Function

    Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
      ' A forced update resets the title; Updating re-sorts by Declarant. Both then select the
      ' current Psi's row, and every update enables ChangePSI only when there are more than one
      ' declarant.
      If state = ViewX.UpdateState.ForceUpdate Then
        Me.View.Text = Localisation.ResourceManager.GetCaption(Me.Name, "Title")
        Me.ListView.Grid.FindAndSelect(Formatters.FormatPsi(Context.PsiContext.CurrentId), True, Nothing)
      ElseIf state = ViewX.UpdateState.Updating Then
        Me.ListView.Grid.SortField = _ORDERFIELD
        Me.ListView.Grid.FindAndSelect(Formatters.FormatPsi(Context.PsiContext.CurrentId), True, Nothing)
      End If
      Me.Menu("ChangePSI") = Context.OverallContext.CcDeclarants.Count > 1
    End Sub

    ''' <summary>
    ''' Opens an Add form only for a super user when no declarant exists yet and data is loaded;
    ''' otherwise the function returns the Boolean default, False.
    ''' </summary>
    Public Function AddPsi() As Boolean
      If Context.OverallContext.User.IsSuperUser AndAlso Context.OverallContext.CcDeclarants.Count = 0 Then
        If Me.DataSet IsNot Nothing Then
          Return Me.ShowDetails(ActorX.Mode.Add)
        End If
      End If
    End Function

    ''' <summary>
    ''' Registered in OnInitialise. Applies the necessary menu items to add and remove as necessary.
    ''' </summary>
    Protected Overrides Sub OnInitialise()
      Dim menu As MenuHandling.MenuBuilder = Me.Menu
      ' Added under the key "ChangePSI" so that OnUpdate can enable or disable it.
      menu.Add("ChangePSI", New MenuHandling.EventHandler(AddressOf ChangePsi), _
        MenuHandling.ImageIndex.ChangePsi)
      menu.Separator()
      If Me.EditAllowed Then
        menu.Add("Add", New MenuHandling.EventHandler(AddressOf Add), MenuHandling.ImageIndex.Add)
        menu.Add("Modify", New MenuHandling.EventHandler(AddressOf Edit), MenuHandling.ImageIndex.Modify)
      End If
      menu.Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)
      If Me.EditAllowed Then
        menu.Separator()
        menu.Add("Delete", New MenuHandling.EventHandler(AddressOf DeleteFromList), MenuHandling.ImageIndex.Delete)
      End If
      menu.Separator()
      menu.Add("Print", New MenuHandling.EventHandler(AddressOf PrintList), MenuHandling.ImageIndex.Print, Windows.Forms.Shortcut.F2)
      menu.Add("Refresh", New MenuHandling.EventHandler(AddressOf RefreshList), MenuHandling.ImageIndex.Refresh, Windows.Forms.Shortcut.F12)
    End Sub

    Private Function ChangePsi(ByVal sender As Object) As Boolean
      Dim selection As Gui.Grid.Selection = Me(Gui.Grid.SelectionKind.SingleRow)
      If selection Is Nothing Then
        Return False
      Else
        ' Switches the application to the declarant in column 0 of the selected row.
        Return Main.MainWindow.SwitchPsi(Rows.Utility.GetString(selection.Row, 0))
      End If
    End Function

    Public Property MruPsi() As String
      Get
        Return Me._mruPsi
      End Get
      Set(ByVal Value As String)
        Me._mruPsi = Value
      End Set
    End Property

    ''' <summary>
    ''' After the base save, caches are refreshed, a current Psi is restored if none is set, and the
    ''' grid is re-sorted and reselected.
    ''' </summary>
    Public Overrides Function Save() As Boolean
      Dim wasOK As Boolean = MyBase.Save()
      Context.OverallContext.RefreshCaches()
      Me.EnsureCurrentPsi()
      Me.OnUpdate(ViewX.UpdateState.Updating)
      Return wasOK
    End Function

    Protected Overrides Function DeleteFromList(ByVal sender As Object) As Boolean
      ' Deleting declarants is refused in multi-user mode.
      If FileSystem.LockManager.IsMultiUserMode Then
        Localisation.Message.ShowWarning("NotExclusive", Localisation.ResourceManager.GetCaption("Delete", Me.Name))
        Return False
      End If
      ' Remembers the current Psi before deleting, so that Save can switch back to it if it
      ' survives.
      Me._mruPsi = Context.PsiContext.CurrentId
      Dim hasChanges As Boolean
      ' ApplyOnSelection runs Delete on the selection; the list is saved only when that reports
      ' True.
      If Me.ApplyOnSelection(AddressOf Me.Delete) Then
        hasChanges = Me.Save()
      End If
      If hasChanges Then
        Main.MainWindow.UpdateView()
      End If
      Return hasChanges
    End Function

    ''' <summary>
    ''' Per-row delete: confirm, leave the declarant if it is current, lock the row, delete its
    ''' file, and remove the row only if the file is gone; otherwise the lock is released.
    ''' </summary>
    Protected Overrides Function Delete(ByVal row As DataRow) As Boolean
      Dim psi As String = Rows.Utility.GetString(row, 0)
      If Not Me.ConfirmOperation("ConfirmDelete", row) Then Return False
      If Context.PsiContext.IsCurrentId(psi) Then
        If Not Main.MainWindow.SwitchPsi(Nothing) Then Return False
      End If
      If Not Me.SetLockVerbose(True, row) Then Return False
      '-- Perform the deletion.
      Dim path As String = Nothing
      Dim wasDeleted As Boolean
      Try
        path = Deployment.Deploy("Psi", psi)
        wasDeleted = FileSystem.Utility.DeleteFile(path)
        If Not wasDeleted Then
          ' A file that no longer exists counts as deleted, even if DeleteFile reported failure.
          wasDeleted = Not IO.File.Exists(path)
        End If
      Catch ex As Exception
        EH.Handler.Report(ex, path)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If
      End Try
      If wasDeleted Then
        row.Delete()
      Else
        Me.SetLock(False, row)
      End If
      Return wasDeleted
    End Function

    Private Sub EnsureCurrentPsi()
      Context.OverallContext.RefreshCaches()
      ' Acts only when no Psi is current. Example: deleting the current declarant A leaves _mruPsi
      ' = A, which is no longer in CcDeclarants, so the first grid row (sorted by Declarant)
      ' becomes current.
      If Context.PsiContext.CurrentId Is Nothing Then
        If Context.OverallContext.CcDeclarants.Contains(Me._mruPsi) Then
          Main.MainWindow.SwitchPsi(Me._mruPsi)
        Else
          If Me.ListView.Grid.DataView.Count > 0 Then
            Dim psi As String = Rows.Utility.GetString(Me.ListView.Grid.DataView.Item(0).Row, 0)
            Main.MainWindow.SwitchPsi(psi)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Presents the details of an item using a string for identifying the selected item.
    ''' </summary>
    ''' <param name="showMode">The mode used in showing the subject.</param>
    ''' <returns>Returns the success of the operation.</returns>
    Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
      Dim selection As Gui.Grid.Selection = Nothing
      Dim descriptor As String = Nothing
      ' Records the current Psi before a detail form can change it.
      Me._mruPsi = Context.PsiContext.CurrentId
      If showMode <> ActorX.Mode.Add Then
        selection = Me(Gui.Grid.SelectionKind.SingleRow)
        If selection Is Nothing Then
          Return False
        End If
        descriptor = Rows.Utility.GetString(selection.Row, 0)
      End If
      ' In multi-user mode Modify is downgraded to Consult, with a warning naming the declarant.
      If (showMode = ActorX.Mode.Modify) AndAlso (FileSystem.LockManager.IsMultiUserMode) Then
        Localisation.Message.ShowWarning("NotExclusive", _
          Localisation.ResourceManager.GetCaption("Modify", Me.Name) & " " & _
          Me.PromptValueFormatter(selection.Row))
        showMode = ActorX.Mode.Consult
      End If
      Dim id As String = ActorX.ActorBase.ComputeId(showMode, PsiActor.IdBase, descriptor)
      If ViewX.Manager.FormExists(id) Then
        Return True
      Else
        Dim details As New Actors.PsiActor
        ' AddMode is set before spawning so the field set knows its mode from the start.
        details.FieldSet.AddMode = (showMode = ActorX.Mode.Add)
        If Me.SpawnActor(details, showMode, id, selection) Then
          Dim form As New Views.PsiDetails(details, Me)
          form.Show()
          Return True
        Else
          details.Dispose()
          details = Nothing
          Return False
        End If
      End If
    End Function

#End Region

  End Class 'PsiListActor

End Namespace
