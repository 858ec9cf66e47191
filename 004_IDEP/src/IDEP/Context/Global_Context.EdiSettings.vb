' Reads the AutoEmail flag from the EdiSettings user settings, passing
' OverallContext.DefaultAutoEmail as its default.
Namespace IDEP.Context
Public NotInheritable Class EdiSettings

  Public Const Key As String = "EdiSettings"
  Public Const AutoEmail As String = "AutoEmail"

  Private Sub New()
  End Sub

  Public Shared ReadOnly Property AutomaticEmail() As Boolean
    Get
      Dim set1 As New Configuration.UserSettings(EdiSettings.Key, True, False)
      Return set1.GetBoolean(EdiSettings.AutoEmail, OverallContext.DefaultAutoEmail)
    End Get
  End Property

End Class
End Namespace
