Namespace IDEP.Screens

    ''' <summary>
    ''' List window of the archive and backup files (DeArchiveListActor, RestoreListActor). The
    ''' list form shows the actor's first table and passes selections and double-clicks to it.
    ''' </summary>
    Partial Public Class FileList : Inherits ViewX.ListForm

        Public Sub New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal actor As ActorX.ListActor, ByVal viewForm As System.Windows.Forms.Form)
            MyBase.New(actor, viewForm)
            Me.InitializeComponent()
            Me.RestoreMode = ViewX.RestoreKind.SizeAndLocation
        End Sub

    End Class
End Namespace
