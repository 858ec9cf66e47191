Namespace ViewX

    ''' <summary>
    ''' Base of the detail screens and dialogs. A details screen opened from a list becomes a child
    ''' of that list's form, so it joins the same MDI container and closes with the list. Without a
    ''' parent form the screen stays top-level, as a modal dialog needs.
    ''' </summary>
    Public Class DetailsForm
        Inherits ManagedForm

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal actor As ActorX.ActorBase)
            MyBase.New(actor, Nothing)
        End Sub

        Public Sub New(ByVal actor As ActorX.ActorBase, ByVal listActor As ActorX.ListActor)
            MyBase.New(actor, ParentOf(listActor))
        End Sub

        Public Sub New(ByVal actor As ActorX.ActorBase, ByVal viewForm As System.Windows.Forms.Form)
            MyBase.New(actor, viewForm)
        End Sub

        ''' <summary>
        ''' The form that shows the list, or Nothing without a list actor.
        ''' </summary>
        Private Shared Function ParentOf(ByVal listActor As ActorX.ListActor) As System.Windows.Forms.Form
            If listActor Is Nothing Then Return Nothing
            Return listActor.View
        End Function

    End Class

End Namespace
