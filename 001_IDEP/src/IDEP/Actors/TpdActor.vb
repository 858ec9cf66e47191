' Wraps one declarant record in an actor that stays read-only unless a super user gets exclusive
' access to it. The constructor creates and loads the record. OnInitialise reloads it and picks
' between consult and modify by taking the file-system lock named by IdBase. Dispose releases that
' lock before disposing the record, and Save writes the record back through it.
Imports Gui.Grid
Imports IDEP.FieldSets
Imports Localisation
Imports Localisation.ResourceManager

Namespace IDEP.Actors
    Public Class TpdActor : Inherits ActorX.ActorBase

        'CONSTANTS

        Public Const IdBase As String = "TPD"


        'CONSTRUCTOR

        Public Sub New()
            MyBase.New(IdBase)

            MyBase.Subject = New DeclarantRecord(True)

            Me.Subject.LoadDataRow(Nothing)

            Me.IconImage = MenuHandling.ImageIndex.Tpd
        End Sub


        'DISPOSER

        PROTECTED Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                ' Cleanup runs only on explicit disposal, and the Finally block disposes the base
                ' class in every case.
                If Not disposing Then Exit Sub

                FileSystem.LockManager.ReleaseLock(IdBase)

                Me.Subject.Dispose()
                Me.Subject = Nothing
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub


        'PUBLIC INTERFACE

        Public ReadOnly Property FieldSet() As DeclarantRecord
            Get
                Return CType(Me.Subject, DeclarantRecord)
            End Get
        End Property


        'IMPLEMENTATION

        Protected Overrides Sub OnInitialise()
            Me.Subject.LoadDataRow(Nothing)

            If (Context.OverallContext.User.IsSuperUser) Then
                ' In multi-user mode the lock is never tried, so the mode stays as the base class
                ' set it and only a warning is shown.
                If (FileSystem.LockManager.IsMultiUserMode) Then
                    Message.ShowWarning("NotExclusive", ResourceManager.GetCaption(IdBase, "Title"))
                ElseIf (FileSystem.LockManager.AcquireLock(IdBase)) Then
                    Me.Mode = ActorX.Mode.Modify
                End If
            End If

            ' The record is read-only exactly when the actor ends up in Consult mode, whatever
            ' path the checks above took.
            Me.Subject.ConsultOnly = (Me.Mode = ActorX.Mode.Consult)
        End Sub

        Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)
        End Sub

        Public Overrides Function Save() As Boolean
            Return Me.Subject.SaveDataRow(Nothing)
        End Function

    End Class

End Namespace
