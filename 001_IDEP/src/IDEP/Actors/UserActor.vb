' Provides an actor for one user record that limits ordinary editing users to their own entry and
' keeps the view manager's per-user data in step when a user is renamed. OnInitialise narrows the
' mode, OnUpdate builds the window title on refresh, and Save compares the stored name with the
' edited one around the base save.
Namespace IDEP.Actors
    Public Class UserActor : Inherits ActorX.ActorBase

        'FIELDS

        Public Const IdBase As String = "User"


        'CONSTRUCTOR

        Public Sub New()
            MyBase.New(IdBase)

            MyBase.Subject = New FieldSets.UserRecord()

            Me.IconImage = MenuHandling.ImageIndex.User
        End Sub


        'DISPOSER

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If Not disposing Then Exit Sub

                CType(Me.Subject, Validation.InfluenceGroup).Dispose()
                Me.Subject = Nothing
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub


        'PUBLIC INTERFACE

        Public ReadOnly Property FieldSet() As FieldSets.UserRecord
            Get
                Return CType(Me.Subject, FieldSets.UserRecord)
            End Get
        End Property


        'IMPLEMENTATION


        Protected Overrides Sub OnInitialise()
            ' Super users, and users without edit rights, keep the mode given by the caller; only
            ' editing users are checked against the record's User value.
            If (Context.OverallContext.User.IsSuperUser) Then Exit Sub
            If (Not Context.OverallContext.User.EditAllowed) Then Exit Sub

            If (Not Context.OverallContext.User.Id.Equals(Me.FieldSet.User.Value)) Then
                MyBase.Mode = ActorX.Mode.Consult
            End If
        End Sub

        Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
            If (state <> ViewX.UpdateState.Refresh) Then Exit Sub

            MyBase.View.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", MyBase.View.DefaultText, Rows.Utility.GetString(MyBase.DataRow, PromptFieldName))
        End Sub

        Public Overrides Function Save() As Boolean
            ' Before the save, column 0 of the row still holds the stored name, while the field
            ' set holds the edited one.
            Dim oldName As String = Rows.Utility.GetString(MyBase.DataRow, 0)

            Dim newName As String = Me.FieldSet.User.Value
            Dim mustRenameUser As Boolean = (MyBase.Mode = ActorX.Mode.Modify AndAlso (oldName <> newName))

            ' The rename happens only after a successful base save, in Modify mode, when the name
            ' changed; e.g. stored USR1 edited to USR2 calls RenameUser(USR1, USR2), while Add
            ' mode never renames.
            If (Not MyBase.Save()) Then Return False

            If (mustRenameUser) Then
                IDEP.Extensions.View.ViewManager.RenameUser(oldName, newName)
            End If

            Return True
        End Function

    End Class

End Namespace
