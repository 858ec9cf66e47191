' Takes a string's leading characters, passing null or short input through unchanged.
Namespace Strings

    Public NotInheritable Class Utility

        Private Sub New()

            MyBase.New()

        End Sub

        Public Shared Function Left(ByVal value As String, ByVal length As Integer) As String

            ' For "abc", any length of 3 or more returns the same instance.
            If (value Is Nothing) OrElse (length >= value.Length) Then Return value
            If (length = 0) Then Return String.Empty
            Return value.Substring(0, length)

        End Function

    End Class

End Namespace
