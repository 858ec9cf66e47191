' Holds the one-character codes for the Intrastat and ETS surveys.
Namespace IDEP.Types
  Public NotInheritable Class SurveyConstants
    Public Const Intrastat As Char = "I"c
    Public Const ETS As Char = "E"c
    Private Sub New()
    End Sub
  End Class
End Namespace
