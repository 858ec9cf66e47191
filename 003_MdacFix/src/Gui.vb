' Windows form whose buttons and lifecycle events hand off to Core, passing itself to
' Core.Initialise on load and calling Core.Terminate once closed. Its public members give other
' code a feedback surface: Log writes indented lines to the text box and to Trace, Indent and
' Exdent set that indent one space at a time, and Alert and FatalAlert recolour controls as
' warnings.
Imports System.IO

Public Class Gui

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub btnFix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFix.Click

        Core.CheckAndFix()

    End Sub

    Public Sub Alert()


        btnFix.BackColor = Color.Red

        btnFix.ForeColor = Color.Yellow

    End Sub

    Public Sub FatalAlert()

        Label1.BackColor = Color.Red
        Label1.ForeColor = Color.Yellow
	    Label1.Text = "This tool has detected incorrect version(s) of some file(s). Fixing it may fail. Please press FIX to start the repair operation. Press EXIT to quit this tool."


    End Sub

    Private _indent As String = String.Empty
    Public Sub Indent()

        ' Each call adds one space and rebuilds the prefix if it was cleared to Nothing.
        If _indent Is Nothing Then
            _indent = String.Empty
        End If
        _indent &= " "

    End Sub

    Public Sub Exdent()

        ' A length of 0 or 1 resets to empty, so extra Exdent calls never fail; for example "  "
        ' becomes " ", then "".
        If _indent Is Nothing OrElse _indent.Length <= 1 Then
            _indent = String.Empty
        Else
            _indent = _indent.Substring(0, _indent.Length - 1)
        End If

    End Sub

    Public Sub Log(ByVal info As String)

        ' Only the text box gets the indent; Trace receives the bare text.
        txtLog.AppendText(vbCrLf & _indent & info)
        ' Moving the caret to the end and scrolling keeps the newest line in view.
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.SelectionLength = 0
        txtLog.ScrollToCaret()
        Trace.WriteLine(info)

    End Sub

    Private Sub btnViewLog_Click(sender As Object, e As EventArgs) Handles btnViewLog.Click
        ' Show the progress log
        Dim MdacLogFile As String = Path.Combine(Path.GetTempPath(), "MdacFix.txt")
            ' Each of the two tries stands alone, so if Explorer fails the file is still opened
            ' with its associated program.
            Try
                Dim strSelLog = " /select," & MdacLogFile
                System.Diagnostics.Process.Start("explorer", strSelLog)
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                EH.Handler.Report(ex)
            End Try
            Try
                System.Diagnostics.Process.Start(MdacLogFile)
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                EH.Handler.Report(ex)
            End Try

    End Sub

    Private Sub Gui_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Core.Initialise(Me)
    End Sub

    Private Sub Gui_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        Core.Terminate()
    End Sub

    ''' <summary>
    ''' Scrolls back to the end whenever the form regains focus.
    ''' </summary>
    Private Sub Gui_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.SelectionLength = 0
        txtLog.ScrollToCaret()
    End Sub
End Class
