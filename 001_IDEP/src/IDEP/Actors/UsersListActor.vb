' Lists the application's users from an XML file and keeps that file open for the actor's
' lifetime, so another holder can only read it. OpenFile opens or rewinds the shared stream, and
' falls back to a read-only stream and consult mode when the file is held elsewhere.
' ReloadDataFromXml and RefreshList fill the typed users dataset from that stream, Save truncates
' and rewrites the file, and Dispose closes it. Detail windows are spawned as UserActor instances,
' and deletions are passed on to the view manager.
Imports Gui.Grid
Imports IDEP.FieldSets
Imports Localisation
Imports Localisation.ResourceManager


Namespace IDEP.Actors
    Public Class UsersListActor : Inherits ActorX.ListActor

        Private Const _TABLENAME As String = "Users"
        Private Const _ORDERFIELD As String = "User"

        Public Const IdBase As String = "Users"

        ''' <summary>
        ''' Holds the open stream on the users file. It is Nothing when the file is missing or could
        ''' not be opened; OpenFile, Save and CloseFile share it.
        ''' </summary>
        Private _usersFile As IO.FileStream

        Public Sub New(ByVal editable As Boolean)
            MyBase.New(_TABLENAME, "Local", editable)
            PromptFieldName = _ORDERFIELD
            IconImage = MenuHandling.ImageIndex.User
        End Sub


        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            CloseFile()
        End Sub


        'CREATORS

        Protected Overrides Sub LoadDataSet()
            MyBase.DataSet = New Schemas.Users
            MyBase.DataSet.Locale = Globalization.CultureInfo.InvariantCulture

            ReloadDataFromXml()
        End Sub

        Private Sub ReloadDataFromXml()
            OpenFile(False)

            ' With no file, the list is seeded with a single IDEP row in memory only; that row
            ' reaches disk only when Save writes the dataset.
            If (Me._usersFile Is Nothing) Then
                CType(Me.DataSet, Schemas.Users).Users.AddUsersRow("IDEP", Encryption.Utility.EncryptPassword(String.Empty), "IDEP", String.Empty, String.Empty, String.Empty, True, False)
                Exit Sub
            End If

            Try
                ' ReadXml starts at the current stream position, which OpenFile has rewound when
                ' the stream was already open; AcceptChanges then marks the loaded rows as
                ' unchanged.
                Me.DataSet.ReadXml(Me._usersFile)
                Me.DataSet.AcceptChanges()
            Catch ex As Exception
                EH.Handler.Report(ex)

                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub

        Public Overrides Function RefreshList(ByVal sender As Object) As Boolean
            ' Clearing first makes the list reflect only the file's current contents, not old rows
            ' plus re-read ones.
            Me.DataSet.Clear()
            ReloadDataFromXml()
            Return True
        End Function


        'VIEW MANAGEMENT

        Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles
            Dim cs As New Gui.Grid.ColumnStyles("Users")
            cs.Add(_ORDERFIELD, Gui.Grid.ColumnType.Text)
            cs.Add("UserName", Gui.Grid.ColumnType.Text)
            cs.Add("SuperUser", Gui.Grid.ColumnType.YesNo)
            cs.Add("ConsultOnly", Gui.Grid.ColumnType.YesNo)
            Return cs
        End Function

        Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
            If state <> ViewX.UpdateState.Refresh Then Exit Sub
            MyBase.View.Text = GetCaption(MyBase.Name, "Title")
        End Sub

        Private Sub OpenFile(ByVal create As Boolean)

            Dim file As String = Deployment.Deploy("UsersInfo")

            Try
                If (Me._usersFile IsNot Nothing) Then
                    ' An existing stream is rewound instead of reopened, even when create is True,
                    ' so Save must close it first for create to take effect.
                    Me._usersFile.Seek(0, IO.SeekOrigin.Begin)
                    Exit Sub
                End If

                If create Then
                    ' FileMode.Create creates or truncates the file, and FileShare.Read lets
                    ' others read but not write while this stream is open; with create False and
                    ' no file, the field stays Nothing.
                    Me._usersFile = New IO.FileStream(file, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                ElseIf IO.File.Exists(file) Then
                    Me._usersFile = New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                End If
            Catch ex As Exception
                ' A sharing or access failure means the file is held elsewhere: the actor drops to
                ' Consult, disables the editing menu entries and retries read-only with ReadWrite
                ' sharing, so a later Save finds CanWrite False and returns False.
                If TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException Then
                    EH.Handler.Ignore(ex)
                    Message.ShowWarning("AlreadyInUse", GetCaption(IdBase))

                    Try
                        MyBase.Mode = ActorX.Mode.Consult
                        MyBase.Menu("Delete") = False
                        MyBase.Menu("Add") = False
                        MyBase.Menu("Modify") = False

                        If IO.File.Exists(file) Then
                            Me._usersFile = New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        End If
                    Catch innerEx As Exception
                        EH.Handler.Report(innerEx)

                        If EH.Handler.IsCritical(innerEx) Then Throw New EH.AppException(innerEx)
                    End Try
                Else
                    EH.Handler.Report(ex)

                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                End If
            End Try
        End Sub

        Private Sub CloseFile()
            Try
                If (Me._usersFile IsNot Nothing) Then
                    Me._usersFile.Close()
                    Me._usersFile = Nothing
                End If
            Catch ioEx As IO.IOException
                ' IO errors while closing are ignored, and in that case the field is left set.
                EH.Handler.Ignore(ioEx)
            Catch ex As Exception
                EH.Handler.Report(ex)

                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            End Try
        End Sub


        'COORDINATION

        Protected Overrides Sub OnInitialise()
            OpenFile(False)

            ' Add and Delete are offered only to super users, and Modify only when the base allows
            ' editing; Consult, Print and Refresh are always added. OpenFile above may already
            ' have switched the actor to Consult.
            Dim oMenu As MenuHandling.MenuBuilder = MyBase.Menu

            '
            '   MENU ITEMS
            '
            If Context.OverallContext.User.IsSuperUser Then
                oMenu.Add("Add", New MenuHandling.EventHandler(AddressOf Add), MenuHandling.ImageIndex.Add)
            End If

            If MyBase.EditAllowed Then
                oMenu.Add("Modify", New MenuHandling.EventHandler(AddressOf Edit), MenuHandling.ImageIndex.Modify)
            End If

            oMenu.Add("Consult", New MenuHandling.EventHandler(AddressOf Consult), MenuHandling.ImageIndex.Consult)

            If Context.OverallContext.User.IsSuperUser Then
                oMenu.Separator()
                oMenu.Add("Delete", New MenuHandling.EventHandler(AddressOf DeleteFromList), MenuHandling.ImageIndex.Delete)
            End If

            oMenu.Separator()
            oMenu.Add("Print", New MenuHandling.EventHandler(AddressOf PrintList), MenuHandling.ImageIndex.Print, Shortcut.F2)
            oMenu.Add("Refresh", New MenuHandling.EventHandler(AddressOf RefreshList), MenuHandling.ImageIndex.Refresh, Shortcut.F12)
        End Sub

        Protected Overrides Function ShowDetails(ByVal showMode As ActorX.Mode) As Boolean
            'GET PARENT SELECTION - IF ANY (MODE <> ADD)
            Dim oParentSelection As Selection = Nothing
            Dim from As String = Nothing

            ' Every mode except Add needs exactly one selected row, whose User value goes into the
            ' detail window's id.
            If (showMode <> ActorX.Mode.Add) Then
                oParentSelection = Me.GetSelection(SelectionKind.SingleRow)
                If (oParentSelection Is Nothing) Then Return False
                from = CType(oParentSelection.Row, Schemas.Users.UsersRow).User
            End If

            'CLAIM A WINDOW AND OPEN THE DETAIL
            Dim viewId As String = ComputeId(showMode, _ORDERFIELD, from)
            ' The id combines mode and user, so asking again for a detail that is already open
            ' returns True without opening a second window.
            If (ViewX.Manager.FormExists(viewId)) Then Return True

            Dim oActor As New Actors.UserActor
            ' If spawning fails, the new actor is disposed here because no view owns it yet.
            If Not Me.SpawnActor(oActor, showMode, viewId, oParentSelection) Then
                oActor.Dispose()
                oActor = Nothing
                Return False
            End If

            Dim oView As New Views.UserDetails(oActor, Me)
            oView.Show()

            Return True
        End Function

        Public Overrides Function [Save]() As Boolean
            If (MyBase.Mode = ActorX.Mode.Consult) Then Return False

            ' The stream is closed before OpenFile(True) because OpenFile only rewinds an existing
            ' stream; reopening with FileMode.Create truncates the file before the whole dataset
            ' is written.
            CloseFile()
            OpenFile(True)

            If (Me._usersFile Is Nothing) Then Return False
            If Not Me._usersFile.CanWrite Then Return False

            Try
                Me.DataSet.AcceptChanges()
                Me.DataSet.WriteXml(Me._usersFile)
                Me.ListView.Grid.AutoSizeColumns()

                Return True
            Catch ioEx As IO.IOException
                ' An IO error is reported, and the function then ends with its default value,
                ' False.
                EH.Handler.Report(ioEx)
            Catch ex As Exception
                EH.Handler.Report(ex)

                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                Return False
            End Try
        End Function

        Protected Overrides Function Delete(ByVal row As System.Data.DataRow) As Boolean
            ' The IDEP row, matched case-insensitively, is never deleted; e.g. a row named idep
            ' returns False before the base delete runs.
            If String.Compare(CType(row, Schemas.Users.UsersRow).User, "IDEP", True, Globalization.CultureInfo.InvariantCulture) = 0 Then Return False

            Dim oldName As String = CType(row, Schemas.Users.UsersRow).User

            ' The view manager hears of the deletion only after the base delete succeeds, using
            ' the name read beforehand.
            If MyBase.Delete(row) Then
                IDEP.Extensions.View.ViewManager.DeleteUser(oldName)
                Return True
            End If

            Return False
        End Function

    End Class

End Namespace
