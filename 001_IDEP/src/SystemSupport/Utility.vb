Imports System.Diagnostics
Imports EH

Namespace SystemSupport

    ''' <summary>
    ''' Helpers for other programs and their windows.
    ''' </summary>
    Public NotInheritable Class Utility

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the program with the arguments and waits until it ends. True when it could be
        ''' started; exitCode then holds its exit code.
        ''' </summary>
        Public Shared Function CreateProcess(ByVal file As String, ByVal arguments As String, ByRef exitCode As Integer) As Boolean
            Try
                ' Mono splits the arguments as a shell does, where a backslash escapes the next
                ' character; doubled, each backslash of a Windows path reaches the program.
                Dim info As New ProcessStartInfo(file, arguments.Replace("\", "\\"))
                info.UseShellExecute = False
                info.WorkingDirectory = Environment.CurrentDirectory
                Using p As Process = Process.Start(info)
                    If p Is Nothing Then Return False
                    p.WaitForExit()
                    exitCode = p.ExitCode
                End Using
                Return True
            Catch ex As Exception
                Handler.Log(ex, file, arguments)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opens the document or the web or mail address with the desktop's opener (xdg-open), as
        ''' the Windows shell opens it. Mono's Process.Start with shell execute finds xdg-open for a
        ''' document or address but never runs it. A path reaches it with slashes.
        ''' </summary>
        Public Shared Sub Open(ByVal location As String)
            Dim info As New ProcessStartInfo("xdg-open", """" & location.Replace("\", "/") & """")
            info.UseShellExecute = False
            Process.Start(info).Dispose()
        End Sub

        ''' <summary>
        ''' Asks every program whose main window has this title to close it.
        ''' </summary>
        Public Shared Sub KillWindow(ByVal title As String)
            For Each p As Process In Process.GetProcesses()
                Try
                    If p.MainWindowTitle = title Then p.CloseMainWindow()
                Catch ex As InvalidOperationException
                    ' The process ended meanwhile.
                Catch ex As ComponentModel.Win32Exception
                    ' No access to that process.
                Finally
                    p.Dispose()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Sounds a tone of the frequency (Hz) for the duration (ms), where the console can.
        ''' </summary>
        Public Shared Sub Beep(ByVal frequency As Integer, ByVal duration As Integer)
            Try
                Console.Beep(frequency, duration)
            Catch ex As Exception
                Handler.Log(ex, frequency, duration)
                If Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

    End Class

End Namespace
