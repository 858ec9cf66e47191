' Writes a plain-text log file and echoes section headers to an on-screen list with a progress
' bar. The path constructor rotates any existing log to a .bak copy, opens a fresh writer and
' writes a start stamp. All file output goes through WriteLine, which WriteHeader and the Format
' overloads build on. CloseLog writes an end stamp, then closes and releases the writer.
Imports System.IO

Namespace IDEP.Screens
    Public Class Logger
        Implements Logging.IFormattedLogger

        Public Sub New()
            MyBase.New()

            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Opened only by the path constructor; the parameterless constructor leaves it Nothing.
        ''' </summary>
        Private _handle As StreamWriter
        Private ReadOnly headline As String = New String("="c, 80)

        Public Sub New(ByVal logFile As String)
            Me.New()

            ' Keeps one previous run: "run.log" moves to "run.bak", and any older "run.bak" is
            ' deleted first so the move cannot collide.
            If File.Exists(logFile) Then
                Dim backup As String = Path.ChangeExtension(logFile, "bak")
                If File.Exists(backup) Then File.Delete(backup)
                File.Move(logFile, backup)
            Else
                FileSystem.Utility.CreateDirectoryForFile(logFile)
            End If

            _handle = New StreamWriter(logFile, False, System.Text.Encoding.Default)
            prgBar.Maximum = 10
            prgBar.Show()
            Cursor = Cursors.WaitCursor

            WriteLine("STARTED at " & DateTime.Now)
        End Sub

        Public Sub WriteLine(ByVal message As String) Implements Logging.IFormattedLogger.WriteLine
            _handle.WriteLine(message)
        End Sub

        Public Sub WriteHeader(ByVal message As String) Implements Logging.IFormattedLogger.WriteHeader
            If message Is Nothing Then Return

            Try
                ' A "~" prefix marks a caption key. For example, "~Import step 3" gives key
                ' "Import" and value "step 3", so the header becomes the "Import" caption followed
                ' by " step 3".
                If message.StartsWith("~") Then
                    Dim key As String = Strings.Utility.BeforeFirst(message.Substring(1), " ")

                    Dim value As String = Strings.Utility.AfterFirst(message.Substring(1), " ")
                    message = Localisation.ResourceManager.GetCaption(key)
                    message = message + " " + value
                End If
                WriteLine(String.Empty)
                WriteLine(headline)
                WriteLine(message)
                WriteLine(headline)
                ' CRLF pairs are reduced to CR before splitting on CR, so each text line becomes
                ' one list item.
                message = message.Replace(Chr(13) & Chr(10), Chr(13))
                Dim lines() As String = message.Split(New Char() {Chr(13)})
                For Each line As String In lines
                    lstLog.Items.Add(line)
                Next
                ' Selecting the last item scrolls the list to it, and DoEvents lets the form
                ' repaint during long work.
                lstLog.SelectedIndex = lstLog.Items.Count - 1

                Application.DoEvents()
                prgBar.Increment(String.Empty)
            Catch ex As Exception
                Throw New EH.AppException(ex)
            End Try
        End Sub

        Public Sub Format(ByVal message As String, ByVal arg0 As Object) Implements Logging.IFormattedLogger.Format
            If message Is Nothing Then Return

            ' The two-character sequence \n is expanded to a real newline before invariant-culture
            ' formatting.
            WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, message.Replace("\n", vbNewLine), arg0))
        End Sub

        Public Sub Format(ByVal message As String, ByVal arg0 As Object, ByVal arg1 As Object) Implements Logging.IFormattedLogger.Format
            If message Is Nothing Then Return

            WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, message.Replace("\n", vbNewLine), arg0, arg1))
        End Sub

        Public Sub Format(ByVal message As String, ByVal args() As Object) Implements Logging.IFormattedLogger.Format
            If message Is Nothing Then Return

            WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, message.Replace("\n", vbNewLine), args))
        End Sub

        Public Sub CloseLog()
            If _handle IsNot Nothing Then
                Try
                    WriteLine(headline)
                    WriteLine("ENDED at " & DateTime.Now)
                    _handle.Close()
                Catch ex As Exception
                    EH.Handler.Ignore(ex)
                    If EH.Handler.IsCritical(ex) Then Throw
                Finally
                    _handle = Nothing
                End Try
            End If
        End Sub
    End Class

End Namespace
