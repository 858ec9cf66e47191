' Exposes a read-only AutomaticEmail flag from the EdiSettings user settings, passing
' OverallContext.DefaultAutoEmail as the default.
Namespace IDEP.Context
	Public NotInheritable Class EdiSettings
		Private Sub New()
		End Sub

		Public Const Key As String = "EdiSettings"

		Public Const AutoEmail As String = "AutoEmail"
		Public Shared ReadOnly Property AutomaticEmail() As Boolean
			Get
				Dim us As New Configuration.UserSettings(Key, True, False)
				Return us.GetBoolean(AutoEmail, OverallContext.DefaultAutoEmail)
			End Get
		End Property

	End Class
End Namespace
