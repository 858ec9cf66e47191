Namespace IDEP.Prompting.Views
    ''' <summary>
    ''' Pick list of the collection centres (context "Recipient"): one row per centre with its
    ''' address and contact columns. With showOnly the list is only consulted; otherwise the
    ''' chosen centre's key is returned through Value.
    ''' </summary>
    Public Class Recipient
        Inherits PickListView

        Public Sub New(ByVal showOnly As Boolean)
            MyBase.New("Recipient", showOnly)
        End Sub

    End Class
End Namespace
