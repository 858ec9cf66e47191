' Stand-in for System.Windows.Forms.Help (HTML Help), compiled into IDEP.exe from source: the
' in-source type wins over Mono's, whose ShowHelp with a HelpNavigator is a stub that does nothing.
' It opens the help file the way Mono's own ShowHelp(parent, url, keyword) does: it runs the help
' viewer named by MONO_HELP_VIEWER (else chmsee, a plain stand-in in stubs/bin) with "file" or, for
' a topic, "file::/page". A viewer that can't start throws, as HtmlHelp's failures reach the caller.
Namespace System.Windows.Forms

    Public Class Help

        Private Sub New()
        End Sub

        Public Shared Sub ShowHelp(ByVal parent As Control, ByVal url As String, ByVal navigator As HelpNavigator)
            ShowHelp(parent, url, navigator, Nothing)
        End Sub

        ''' <summary>Topic opens the page given as parameter; every other command opens the file.</summary>
        Public Shared Sub ShowHelp(ByVal parent As Control, ByVal url As String, ByVal command As HelpNavigator, ByVal parameter As Object)
            Dim file As String = url.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim arguments As String = """" & file & """"
            If command = HelpNavigator.Topic AndAlso parameter IsNot Nothing Then
                arguments = """" & file & "::/" & CStr(parameter).TrimStart("/"c) & """"
            End If
            Dim viewer As String = Environment.GetEnvironmentVariable("MONO_HELP_VIEWER")
            If String.IsNullOrEmpty(viewer) Then viewer = "chmsee"
            Dim info As New Diagnostics.ProcessStartInfo(viewer, arguments)
            info.UseShellExecute = False
            Diagnostics.Process.Start(info).Dispose()
        End Sub

    End Class

End Namespace
