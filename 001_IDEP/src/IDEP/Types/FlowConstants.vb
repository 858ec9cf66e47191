' Holds the one-letter codes for arrival and dispatch flows.
Namespace IDEP.Types
  Public NotInheritable Class FlowConstants
    Public Const Arrival As String = "A"
    Public Const Dispatch As String = "D"
    Private Sub New()
    End Sub
  End Class
End Namespace
