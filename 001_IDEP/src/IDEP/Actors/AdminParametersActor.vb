' Lets a user view and edit the admin parameters record. OnInitialise loads the record and, for a
' super user who is not in multi-user mode, tries to take the lock keyed by IdBase and switch to
' Modify mode. Dispose releases that same lock and disposes the record. Save writes the record
' and, on success, refreshes the main window's archive options.
Imports ActorX
Imports ViewX
Imports FileSystem

Namespace IDEP.Actors
Public Class AdminParametersActor
    Inherits ActorBase
    Public Const IdBase As String = "AdminParameters"

    Public Sub New()
        MyBase.New(IdBase)
        Subject = New FieldSets.AdminParametersRecord
        Me.IconImage = MenuHandling.ImageIndex.Settings
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                LockManager.ReleaseLock(IdBase)
                Subject.Dispose()
                Subject = Nothing
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Public Shadows ReadOnly Property FieldSet() As FieldSets.AdminParametersRecord
        Get
            Return CType(Subject, FieldSets.AdminParametersRecord)
        End Get
    End Property
    Protected Overrides Sub OnInitialise()
        Subject.LoadDataRow(Nothing)
        If Context.OverallContext.User.IsSuperUser Then
            If LockManager.IsMultiUserMode Then
                Localisation.Message.ShowWarning("NotExclusive", _
                    Localisation.ResourceManager.GetCaption(IdBase, "Title"))
            Else
                ' The lock is taken only when no other users are connected, so Modify mode means
                ' this session holds exclusive access; if the lock fails, the mode stays as it
                ' was.
                If LockManager.AcquireLock(IdBase) Then _
                    Mode = ActorX.Mode.Modify
            End If
        End If
        ' This must follow the mode decision above, because it copies the final Mode into the
        ' record's read-only flag.
        Subject.ConsultOnly = Mode = ActorX.Mode.Consult
    End Sub
    Protected Overrides Sub OnUpdate(ByVal state As UpdateState)
        'Default behaviour: do nothing
    End Sub
    'Update the database with the contents of the record
    Public Overrides Function Save() As Boolean
        Save = Subject.SaveDataRow(Nothing)
        If Save Then Main.MainWindow.SwitchArchiveOptions()
    End Function
End Class
End Namespace
