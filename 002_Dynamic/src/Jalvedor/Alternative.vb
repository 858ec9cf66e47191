' Converts text to a Decimal using invariant-culture rules, returning zero for null, empty or
' unparsable text rather than throwing.
Namespace Jalvedor

    Public NotInheritable Class Alternative

        Private Sub New()

            MyBase.New()

        End Sub

        Public Shared Function ToDecimal(ByVal value As String) As Decimal

            If value Is Nothing OrElse value.Length = 0 Then Return Decimal.Zero

            Try                          ' maybe it's a decimal string (ugh!)

                Return Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                ' Only these three severe runtime exceptions propagate; any other failure, such as
                ' a format or overflow error, yields zero.
                If TypeOf ex Is OutOfMemoryException Then Throw
                If TypeOf ex Is ExecutionEngineException Then Throw
                If TypeOf ex Is InvalidProgramException Then Throw

                Return Decimal.Zero

            End Try

        End Function

    End Class

End Namespace
