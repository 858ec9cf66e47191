' Writes timestamped lines to a log file opened in append mode, serving as the ILogger that
' FtpClient and other classes write to. Setting LogFile closes any current writer with an end
' banner, opens the new file and writes a start banner. While no file is open, every write returns
' at once. The Logging flag suppresses normal lines but not exception text. Failures to open the
' file are reported through EH.Handler, and only critical ones propagate, wrapped in AppException.
Imports System
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Diagnostics
Imports Logging
Imports EH


Namespace Inet
    Public Class Logger
        Implements IDisposable, ILogger
        Private _logFile As String
        Private _writer As StreamWriter
        ''' <summary>
        ''' Normal lines are written only while this is True. Exception text is written regardless.
        ''' </summary>
        Private _logging As Boolean = True
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The flag is set before LogFile, so passing False suppresses even the start banner.
        ''' </summary>
        Public Sub New(ByVal fileName As String, ByVal logging As Boolean)
            _logging = logging
            LogFile = fileName
        End Sub

        Public Sub New(ByVal fileName As String)
            LogFile = fileName
        End Sub

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                StopLogger()
            End If
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Sub Log(ByVal prefix As String, ByVal info As String, ByVal ParamArray parameters As Object()) Implements ILogger.Log
            If _logging = False Then Return
            If _writer Is Nothing Then Return
            ' Layout is prefix, time, info, then each non-Nothing parameter, with two spaces
            ' before the first and one before the rest. Example: prefix F, info 'Size of' and
            ' parameters 'a.txt', 42 give 'F hh:mm:ss Size of  a.txt 42'.
            _writer.Write(prefix)
            _writer.Write(" ")
            _writer.Write(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss}", DateTime.Now))
            _writer.Write(" ")
            _writer.Write(info)
            If parameters IsNot Nothing Then
                _writer.Write(" ")
                Dim p As Object
                For Each p In parameters
                    If p IsNot Nothing Then
                        _writer.Write(" ")
                        _writer.Write(p.ToString)
                    End If
                Next p
            End If
            _writer.WriteLine(String.Empty)
        End Sub

        ''' <summary>
        ''' Writes the text as it is, with no prefix or time. It is used for the banner rules.
        ''' </summary>
        Public Sub Log(ByVal data As String) Implements ILogger.Log
            If _logging = False Then Return
            If _writer Is Nothing Then Return
            _writer.WriteLine(data)
        End Sub

        ''' <summary>
        ''' Ignores the Logging flag, so exceptions are recorded even when normal logging is off.
        ''' </summary>
        Public Sub LogException(ByVal ex As Exception) Implements ILogger.Log
            If _writer Is Nothing Then Return
            If ex Is Nothing Then Return
            _writer.WriteLine(ex.ToString())
        End Sub

        Public Property Logging() As Boolean Implements ILogger.Logging
            Get
                Return _logging
            End Get
            Set(ByVal value As Boolean)
                _logging = value
            End Set
        End Property

        Public Property LogFile() As String
            Get
                Return _logFile
            End Get
            Set(ByVal value As String)
                ' Closes the current file with an end banner before switching. Assigning Nothing
                ' stops file logging.
                StopLogger()
                _logFile = value
                If _logFile Is Nothing Then Return
                Try
                    ' Append keeps earlier content, and FileShare.ReadWrite lets other processes
                    ' open the file while it is in use. AutoFlush then puts each line on disk at
                    ' once.
                    Dim logStream As New FileStream(_logFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    _writer = New StreamWriter(logStream, System.Text.Encoding.Default)
                    _writer.AutoFlush = True
                    Log("=============================")
                    Log("*", "LOG START", String.Format(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy}", DateTime.Now), SystemSupport.VersionInfo.Summary)
                    Log("=============================")
                Catch ex As IOException
                    DiscardWriter()
                    'NOTE Need to use "Regular" reporting, since handling requires logfile.
                    'These places are the last ones that use central handler.
                    EH.Handler.Report(ex, _logFile)
                Catch ex As Exception
                    DiscardWriter()
                    EH.Handler.Report(ex, _logFile)
                    ' Only critical exceptions leave the setter, wrapped in AppException. For all
                    ' others the logger ends up with no writer.
                    If Handler.IsCritical(ex) Then
                        Throw New AppException(ex, _logFile)
                    End If
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Disposes the writer without writing a banner and ignores IOException, for use after a
        ''' failed open.
        ''' </summary>
        Private Sub DiscardWriter()
            If _writer Is Nothing Then Return
            Try
                _writer.Dispose()
            Catch ex As IOException
            End Try
            _writer = Nothing
        End Sub

        ''' <summary>
        ''' Writes the end banner, then closes the writer. Both the LogFile setter and Dispose call
        ''' this.
        ''' </summary>
        Private Sub StopLogger()
            If _writer IsNot Nothing Then
                Log("=============================")
                Log("*", "LOG END", String.Format(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy}", DateTime.Now))
                Log("=============================")
                _writer.Close()
                _writer = Nothing
            End If
        End Sub


        ''' <summary>
        ''' Writes to System.Diagnostics.Trace with the tag as the category, independent of the log
        ''' file and the Logging flag.
        ''' </summary>
        Public Shared Sub Trace(ByVal tag As String, ByVal info As String)
            System.Diagnostics.Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:dd/MM/yyyy HH:mm:ss.fff}{1}{2}", DateTime.Now, ControlChars.Tab, info), tag)
        End Sub
    End Class
End Namespace
