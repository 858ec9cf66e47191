Namespace IDEP.Screens

    ''' <summary>
    ''' List window of the exchange rates (ExchangeRateListActor). The
    ''' list form shows the actor's first table and passes selections and double-clicks to it.
    ''' </summary>
    Partial Public Class ExchangeRateList : Inherits ViewX.ListForm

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
