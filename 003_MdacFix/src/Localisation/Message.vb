Imports System.Text

Namespace Localisation
    ''' <summary>
    ''' Shared message box display.
    ''' </summary>
    Public NotInheritable Class Message

        ''' <summary>Show an error message</summary>
        Public Shared Sub ShowError(ByVal mnemonic As String, ByVal ParamArray parameters() As Object)
            ' 500 is only the starting capacity. The builder grows for longer messages.
            Dim sb As New StringBuilder(500)

            ' Concatenation of each message.
            sb.Append(mnemonic)

            ' Check whether we have additional information.
            If Not parameters Is Nothing Then

                ' Run through the parameters, ignoring empty objects.
                For Each param As Object In parameters

                    ' Protect against null references.
                    If Not param Is Nothing Then
                        ' Append the parameter.
                        sb.Append(Environment.NewLine)
                        ' Each non-null parameter gets its own line below the mnemonic, and
                        ' Nothing entries are skipped. ShowError("X", "a", Nothing, 3) shows X, a
                        ' and 3 on three lines.
                        sb.Append(param.ToString)
                    End If

                Next

            End If

            ' Display the message box.
            System.Windows.Forms.MessageBox.Show(sb.ToString, System.Windows.Forms.Application.ProductName & " " & System.Windows.Forms.Application.ProductVersion, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Sub

        ''' <summary>Required to disable the default public constructor.</summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
