Namespace CodeAccessSecurity

    ''' <summary>
    ''' The check made first thing in Sub Main.
    ''' </summary>
    Public NotInheritable Class Utility

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the program runs with full trust, which it needs for its files, the
        ''' registry and other programs (a copy started from a network share may not). Otherwise
        ''' says so and gives False. No resources are loaded yet, so the text is plain English.
        ''' </summary>
        Public Shared Function CheckPermissions() As Boolean
            If AppDomain.CurrentDomain.IsFullyTrusted Then Return True
            System.Windows.Forms.MessageBox.Show( _
                "This program needs full trust to run. Start it from a local folder.", _
                AppDomain.CurrentDomain.FriendlyName, _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
            Return False
        End Function

    End Class

End Namespace
