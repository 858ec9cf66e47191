' Program entry point that sets the error handler's log file in the temp folder before DoMain
' runs. DoMain passes any command-line arguments to Core as an override directory. It then runs
' the Gui form in an ApplicationContext message loop. Its Finally block tears down the form, the
' context and the handler in that order.
Imports System.IO
Imports System.Threading

Public NotInheritable Class Main

    Private Sub New()

    End Sub

    Private Shared Sub DoMain()

        Dim AppContext As ApplicationContext = Nothing
        Dim Gui As Gui = Nothing

        Try

            Dim Args() As String = Environment.GetCommandLineArgs()
            Dim OverrideDir As String = Nothing

            ' Index 0 is the program itself; several arguments are joined with spaces, so an
            ' unquoted path split as "C:\My" and "Dir" becomes "C:\My Dir".
            If Args.Length > 1 Then
                If 2 = Args.Length Then
                    OverrideDir = Args(1)
                Else
                    OverrideDir = String.Join(" ", Args, 1, Args.Length - 1)
                End If
            End If

            If OverrideDir IsNot Nothing Then
                Core.OverrideDirectory = OverrideDir
            End If

            'Create an instance of the GUI
            Gui = New GUI()

            'Run our application by starting a message loop to monitor events in the current thread
            AppContext = New ApplicationContext(Gui)

            Trace.WriteLine(Core.Stamp() & "START")
            ' Blocks until the context's main form closes and ends the loop.
            Application.Run(AppContext)
            Trace.WriteLine(Core.Stamp() & "END")

        Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
            EH.Handler.Report(ex)
        Finally
            ' This cleanup runs whether the loop ended normally or threw.
            If Gui IsNot Nothing Then
                Gui.Dispose()
                Gui = Nothing
            End If

            If AppContext IsNot Nothing Then
                AppContext.MainForm = Nothing
                AppContext.ExitThread()
                AppContext.Dispose()
                AppContext = Nothing
            End If

            EH.Handler.Instance.Dispose()
            Application.Exit()
            GC.Collect(GC.MaxGeneration)
        End Try
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Try

            EH.Handler.Instance.LogFile = Path.Combine(Path.GetTempPath(), "MdacFix.txt")

            DoMain()

        Catch ex As Exception
            ' Exceptions the handler deems critical are wrapped and rethrown out of Main; others
            ' are reported with a top-level tag.
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
            EH.Handler.Report(ex, "[TopLevel]")
        End Try
    End Sub
End Class
