' Routes the application's trace output and exception reports to one text log file and to error
' dialogs. The nested ErrorTracer is a TraceListener that opens its file only when first written
' to, writes an environment header when it creates the file, indents continuation lines, masks
' password values, and switches to a "_x" file name on access errors. Handler is a lazily created
' singleton whose LogFile setter probes the target location, falls back to the temp folder, and
' adds the tracer to Trace.Listeners. Report, Log and WrapUp write through the shared Trace class
' and call Trace.Close after an entry, so the file is reopened in append mode on the next write.
' The shared flags _internalWork, _interacting and _level keep Report from logging during setup,
' from opening a second dialog while one is showing, and from nesting deeply.
#Region " Imports "

Namespace EH

#End Region ' Imports

''' <summary>
''' Obtain it through Instance, because the constructor is private; creating it hooks the global
''' exception events, and Dispose unhooks them and clears the singleton.
''' </summary>
Public NotInheritable Class Handler
  Implements IDisposable

#Region " ErrorTracer "

  ''' <summary>
  ''' Holds its writer only while open: Close drops it, and the next Write or WriteLine reopens the
  ''' same path in append mode, so the header appears only once per file.
  ''' </summary>
  <Diagnostics.DebuggerStepThrough()> _
  Private Class ErrorTracer : Inherits Diagnostics.TraceListener

    Public Sub New(ByVal file As String)

      MyBase.New("Errors")

      ' Resolved once to an absolute path, so later changes of the current directory do not move
      ' the log.
      Me._file = Handler.InternalEnsureAbsolutePath(file)
      ' The whole match, key included, becomes "***", and it covers everything after "=" up to the
      ' next ";" or line end. For example "Server=a;Password=secret123;x" is written as "Server=a;***;x".
      Me._reCensor = New System.Text.RegularExpressions.Regex( _
                                        "(Password|pwd)=[^;\r\n]*", _
                                        Text.RegularExpressions.RegexOptions.IgnoreCase Or _
                                        Text.RegularExpressions.RegexOptions.Compiled)
    End Sub

    ''' <summary>
    ''' Called only from Open after an access or security failure; success leaves an open,
    ''' auto-flushing writer on the "_x" file.
    ''' </summary>
    Private Function RetryFallback() As Boolean

      ' Guards against replacing a writer that is already open.
      If Me._writer IsNot Nothing Then Return True
      Try

        Dim tag As String = IO.Path.GetFileNameWithoutExtension(Me._file)
        ' The file-name stem gets "_x" appended; the folder is left as it is. For example
        ' "C:\Logs\app.txt" becomes "C:\Logs\app_x.txt". The changed path stays in _file, so
        ' LogFile reports the fallback name.
        Me._file = IO.Path.Combine(IO.Path.GetDirectoryName(Me._file), tag & "_x" & IO.Path.GetExtension(Me._file))

        Dim mode As IO.FileMode
        ' An existing fallback file is appended to; otherwise it is created new, and no header is
        ' written in either case.
        If IO.File.Exists(Me._file) Then _
          mode = IO.FileMode.Append _
        Else mode = IO.FileMode.CreateNew

        ' FileShare.ReadWrite lets other processes, and the probe, read and write the log while it
        ' is open.
        Dim stream As New IO.FileStream(Me._file, mode, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Me._writer = New IO.StreamWriter(stream, Text.Encoding.Default)
        Me._writer.AutoFlush = True
        Return True

      Catch ex As Exception
        ReportInternal(ex, "Tracer.Open.RetryFallback", Me._file)
        If IsCritical(ex) Then Throw
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Returns True when a writer is available afterwards; critical errors are rethrown and all
    ''' other failures return False, so callers simply drop the message.
    ''' </summary>
    Public Function Open() As Boolean

      ' Repeated calls on an open tracer do nothing, which keeps the lazy open in Write and
      ' WriteLine cheap.
      If Me._writer IsNot Nothing Then Return True

      Try

        ' The environment header is written only when this call creates the file; reopening an
        ' existing file after Trace.Close appends without a header.
        If Not IO.File.Exists(Me._file) Then
          Dim stream As New IO.FileStream(Me._file, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.ReadWrite)
          Me._writer = New IO.StreamWriter(stream, Text.Encoding.Default)
          Me._writer.AutoFlush = True

          With Me._writer

            .WriteLine("Date        = " & DateTime.Now.ToLongDateString)
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(asm.Location)
            .WriteLine("File        = " & asm.GetName.Name)
            .WriteLine("Name        = " & info.InternalName)
            .WriteLine("Version     = " & info.FileVersion)
            .WriteLine("Build       = " & info.LegalTrademarks)

            Dim vi As New SystemSupport.VersionInfo
            .WriteLine("Year        = " & vi.Year)
            .WriteLine("Product     = " & info.ProductName)
            .WriteLine("OS Version  = " & Environment.OSVersion.ToString)
            ' Reports 64 whenever the ProgramFiles(x86) environment variable is set and non-empty,
            ' and 32 otherwise.
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("ProgramFiles(x86)")) Then
              .WriteLine("Bits        = 32")
            Else
              .WriteLine("Bits        = 64")
            End If
            .WriteLine("CLR Version = " & Environment.Version.ToString)
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
              .WriteLine("Domain      = " & Environment.UserDomainName)
            End If
            ' Reads the shared Info value at the moment the file is created, so it must be set
            ' before the first write to a new log file.
            .WriteLine("Info        = " & Handler._info)
            .WriteLine("User        = " & Environment.UserName)
            .WriteLine("Current Dir = " & Environment.CurrentDirectory)
            ' Passing True forces a garbage collection before measuring, so creating a log file
            ' also triggers a collection.
            .WriteLine("Used memory = " & GC.GetTotalMemory(True).ToString("#,##0", Globalization.CultureInfo.InvariantCulture) & " bytes")
            .WriteLine()

            .WriteLine("Region      : ")
            .WriteLine(Summarise(Globalization.RegionInfo.CurrentRegion))

            .WriteLine("Culture(usr):")
            .WriteLine(Summarise(Globalization.CultureInfo.CurrentCulture))

            .WriteLine("Culture(sys):")
            .WriteLine(Summarise(Globalization.CultureInfo.CurrentUICulture))

            .WriteLine("---")
            .WriteLine()

          End With

        Else

          ' An existing file is appended to as it stands.
          Dim stream As New IO.FileStream(Me._file, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
          Me._writer = New IO.StreamWriter(stream, Text.Encoding.Default)
          Me._writer.AutoFlush = True

        End If

        Return True

      Catch ex As UnauthorizedAccessException

        ' Access and security failures try the "_x" name in the same folder; every other exception
        ' is reported below.
        Return Me.RetryFallback()

      Catch ex As System.Security.SecurityException

        Return Me.RetryFallback()

      Catch ex As Exception

        ' ReportInternal stops this tracer before reporting, so after a failed open no further
        ' trace output reaches the file.
        ReportInternal(ex, "Tracer.Open", Me._file)
        If IsCritical(ex) Then Throw
        Return False

      End Try
    End Function

    ''' <summary>
    ''' Messages with no ";" skip the regex and are written as they are.
    ''' </summary>
    Private Function CensorMessage(ByVal message As String) As String
      'no further parse if no ";" was found
      If message.IndexOf(";", StringComparison.OrdinalIgnoreCase) < 0 Then Return message

      Return Me._reCensor.Replace(message, "***")
    End Function

    ''' <summary>
    ''' Keeps multi-line text aligned with the current Trace indent, which matters for the
    ''' multi-line exception text that LogInternal passes in.
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)

      ' Opens the file on first use; when Open fails, the message is dropped without an error.
      If message Is Nothing OrElse Not (Me._writer IsNot Nothing OrElse Me.Open) Then Return

      Try

        ' Each line break gains IndentLevel tabs; with IndentLevel 2, "a" + NewLine + "b" becomes
        ' "a" + NewLine + two tabs + "b". The first line gets no tabs here, unlike WriteLine.
        If message.IndexOf(Environment.NewLine, StringComparison.OrdinalIgnoreCase) >= 0 Then
          Dim replacement As String = Environment.NewLine & New String(ControlChars.Tab, Me.IndentLevel)
          message = message.Replace(Environment.NewLine, replacement)
        End If
        message = Me.CensorMessage(message)

        Me._writer.Write(message)

      Catch ex As Exception

        ReportInternal(ex, "Tracer.Write", Me._file)
        If IsCritical(ex) Then Throw

      End Try
    End Sub

    ''' <summary>
    ''' Writes one tab per IndentLevel before the text, so Trace.Indent and Trace.Unindent calls in
    ''' Handler nest the log visually.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal message As String)

      If message Is Nothing OrElse Not (Me._writer IsNot Nothing OrElse Me.Open) Then Return

      Try

        ' The tabs go out before masking, so they are never part of what the regex sees.
        For depth As Integer = 1 To Me.IndentLevel
          Me._writer.Write(ControlChars.Tab)
        Next

        message = Me.CensorMessage(message)
        Me._writer.WriteLine(message)

      Catch ex As Exception

        ReportInternal(ex, "Tracer.WriteLine", Me._file)
        If IsCritical(ex) Then Throw

      End Try

    End Sub

    ''' <summary>
    ''' Trace.Close calls this for every listener after each report; it is safe to repeat because a
    ''' tracer without a writer returns at once.
    ''' </summary>
    Public Overrides Sub Close()
      If Me._writer Is Nothing Then Return

      Try

        Me._writer.Close()

      Catch ex As Exception

        ReportInternal(ex, "Tracer.Close", Me._file)
        If IsCritical(ex) Then Throw

      Finally

        ' Cleared even when closing fails, so the next write attempts a fresh Open.
        Me._writer = Nothing

      End Try
    End Sub

    ''' <summary>
    ''' The loop runs level*2+1 times: level 1 gives 3 leading spaces and level 2 gives 5.
    ''' </summary>
    Private Shared Sub Summarise(ByVal summary As System.Text.StringBuilder, _
                                 ByVal level As Integer, _
                                 ByVal item As String, _
                                 ByVal info As String)

      For indent As Integer = 0 To level * 2
        summary.Append(" ")
      Next
      summary.Append(item & ": ")
      summary.Append(info)
      summary.Append(Environment.NewLine)
    End Sub

    Private Shared Sub Summarise(ByVal summary As System.Text.StringBuilder, _
                                 ByVal level As Integer, _
                                 ByVal item As String, _
                                 ByVal info As Integer)

      For indent As Integer = 0 To level * 2
        summary.Append(" ")
      Next
      summary.Append(item & ": ")
      summary.Append(info)
      summary.Append(Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Each summary returns a string of "name: value" lines that Open writes under its own label.
    ''' </summary>
    Private Shared Function Summarise(ByVal info As Globalization.RegionInfo) As String

      Dim summary As New Text.StringBuilder(120)

      Summarise(summary, 1, "Name", info.Name)
      Summarise(summary, 1, "DisplayName", info.DisplayName)
      Summarise(summary, 1, "CurrencySymbol", info.CurrencySymbol)
      Summarise(summary, 1, "ISOCurrencySymbol", info.ISOCurrencySymbol)

      Return summary.ToString

    End Function

    Private Shared Function Summarise(ByVal info As Globalization.NumberFormatInfo) As String

      Dim summary As New Text.StringBuilder(350)

      Summarise(summary, 2, "CurrencySymbol", info.CurrencySymbol)
      Summarise(summary, 2, "CurrencyDecimalDigits", info.CurrencyDecimalDigits)
      Summarise(summary, 2, "CurrencyDecimalSeparator", info.CurrencyDecimalSeparator)
      Summarise(summary, 2, "CurrencyGroupSeparator", info.CurrencyGroupSeparator)

      Summarise(summary, 2, "NumberDecimalDigits", info.NumberDecimalDigits)
      Summarise(summary, 2, "NumberDecimalSeparator", info.NumberDecimalSeparator)
      Summarise(summary, 2, "NumberGroupSeparator", info.NumberGroupSeparator)
      Summarise(summary, 2, "NegativeSign", info.NegativeSign)
      Summarise(summary, 2, "PositiveSign", info.PositiveSign)

      Return summary.ToString

    End Function

    Private Shared Function Summarise(ByVal info As Globalization.DateTimeFormatInfo) As String

      Dim summary As New Text.StringBuilder(450)

      Summarise(summary, 2, "DateSeparator", info.DateSeparator)
      Summarise(summary, 2, "TimeSeparator", info.TimeSeparator)
      Summarise(summary, 2, "FullDateTimePattern", info.FullDateTimePattern)
      Summarise(summary, 2, "LongDatePattern", info.LongDatePattern)
      Summarise(summary, 2, "LongTimePattern", info.LongTimePattern)
      Summarise(summary, 2, "ShortDatePattern", info.ShortDatePattern)
      Summarise(summary, 2, "ShortTimePattern", info.ShortTimePattern)
      Summarise(summary, 2, "YearMonthPattern", info.YearMonthPattern)
      Summarise(summary, 2, "MonthDayPattern", info.MonthDayPattern)
      Summarise(summary, 2, "SortableDateTimePattern", info.SortableDateTimePattern)
      Summarise(summary, 2, "UniversalSortableDateTimePattern", info.UniversalSortableDateTimePattern)

      Return summary.ToString

    End Function

    ''' <summary>
    ''' The number and date sections are appended as the value of a level-1 entry, so their first
    ''' line follows "Number Formats: " and the rest carry the 5-space level-2 indent.
    ''' </summary>
    Private Shared Function Summarise(ByVal info As Globalization.CultureInfo) As String

      Dim summary As New Text.StringBuilder(3000)

      Summarise(summary, 1, "Name", info.Name)
      Summarise(summary, 1, "NativeName", info.NativeName)
      Summarise(summary, 1, "LCID", info.LCID)

      Dim textInfo As Globalization.TextInfo = info.TextInfo
      Summarise(summary, 1, "ANSI-Codepage", textInfo.ANSICodePage)
      Summarise(summary, 1, "OEM-Codepage", textInfo.OEMCodePage)

      ' Uses the process default encoding, which is the encoding the log file itself is written
      ' in, and not one taken from the given culture.
      Dim enc As Text.Encoding = Text.Encoding.Default
      Summarise(summary, 1, "Default encoding body name", enc.BodyName)
      Summarise(summary, 1, "Default encoding header name", enc.HeaderName)
      summary.Append(Environment.NewLine)

      Summarise(summary, 1, "Number Formats", Summarise(info.NumberFormat))

      Summarise(summary, 1, "Date Formats", Summarise(info.DateTimeFormat))

      Return summary.ToString

    End Function

    ''' <summary>
    ''' Reflects any "_x" fallback that RetryFallback applied.
    ''' </summary>
    Public ReadOnly Property LogFile() As String
      Get
        Return Me._file
      End Get
    End Property

    ''' <summary>
    ''' Nothing while closed; set by Open or RetryFallback, with AutoFlush on so each write reaches
    ''' the file at once.
    ''' </summary>
    Private _writer As IO.StreamWriter
    Private _file As String
    Private _reCensor As System.Text.RegularExpressions.Regex
  End Class

#End Region ' ErrorTracer

#Region " State "

  ''' <summary>
  ''' The only constructor, reached through Instance; it registers the WinForms and AppDomain
  ''' exception handlers.
  ''' </summary>
  Private Sub New()
    Me.SetGlobalHandlers()
  End Sub

  ''' <summary>
  ''' Removal comes before Close, so Trace output sent during or after shutdown no longer reaches
  ''' this tracer.
  ''' </summary>
  Private Sub StopTracer()
    If Me._tracer Is Nothing Then Return

    Trace.Listeners.Remove(Me._tracer)
    Me._tracer.Close()
    Me._tracer.Dispose()
    Me._tracer = Nothing

  End Sub

  ''' <summary>
  ''' Shared across all instances; ErrorTracer copies it into the header of each newly created log
  ''' file.
  ''' </summary>
  Public Shared Property Info() As String
    Get
      Return Handler._info
    End Get
    Set(ByVal value As String)
      Handler._info = value
    End Set
  End Property

  ''' <summary>
  ''' Returns Nothing when no tracer is active; otherwise returns the tracer's current path, which
  ''' can be a temp-folder or "_x" fallback rather than the value that was set.
  ''' </summary>
  Public Property LogFile() As String
    Get

      If Me._tracer Is Nothing Then Return Nothing
      Dim et As Handler.ErrorTracer = DirectCast(Me._tracer, Handler.ErrorTracer)
      Return et.LogFile

    End Get
    Set(ByVal value As String)

      Try

        ' While set, Report shows dialogs only and ReportInternal does nothing, so failures during
        ' probing cannot write to a half-configured log.
        _internalWork = True
        Me.StopTracer()

        ' Setting Nothing just stops logging; the Finally block still clears the flag after this
        ' Return.
        If value Is Nothing Then Return

        ' Any extension is forced to .txt, for example "C:\Logs\app.log" becomes
        ' "C:\Logs\app.txt".
        value = IO.Path.ChangeExtension(value, ".txt")

        Dim fail As String = Nothing
        ' A folder that cannot be created counts as a failure, which sends the file to the temp
        ' folder under the same name.
        If InternalCreateDirectoryForFile(value) Then
          fail = InternalProbeFile(value)
        Else
          fail = "failure"
        End If

        ' The fallback keeps only the file name, for example "C:\Logs\app.txt" becomes the temp
        ' path plus "app.txt"; if that probe also fails, no tracer is created.
        If fail IsNot Nothing Then
          value = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(value))
          If InternalProbeFile(value) IsNot Nothing Then value = Nothing
        End If

        ' Stopped again right before creation, so this Handler has at most one of its tracers in
        ' Trace.Listeners.
        Me.StopTracer()

        If value Is Nothing Then Return

        ' Construction does not touch the file; it is opened on the first trace write.
        Me._tracer = New Handler.ErrorTracer(value)
        Trace.Listeners.Add(Me._tracer)
        Trace.AutoFlush = True

        ' After a fallback, the reason for the original failure is the first entry written to the
        ' new log.
        If fail IsNot Nothing Then
          Trace.WriteLine("Initial error")
          Trace.WriteLine(fail)
        End If

      Catch ex As Exception

        ReportInternal(ex, "LogFile.Set", "Internal error")
        If IsCritical(ex) Then Throw

      Finally
        _internalWork = False
      End Try
    End Set
  End Property

  ''' <summary>
  ''' The first access builds the Handler and registers the global handlers; after Dispose, the next
  ''' access builds a new one.
  ''' </summary>
  Public Shared ReadOnly Property Instance() As Handler
    Get
      If _singleton Is Nothing Then _singleton = New Handler
      Return _singleton
    End Get
  End Property

  Private Shared _singleton As Handler
  ''' <summary>
  ''' True while LogFile is being set or ReportInternal runs; it changes how Report, WrapUp and
  ''' ReportInternal behave.
  ''' </summary>
  Private Shared _internalWork As Boolean
  ''' <summary>
  ''' True only while an error dialog is showing; a Report arriving then still logs but shows no
  ''' second dialog.
  ''' </summary>
  Private Shared _interacting As Boolean
  Private Shared _level As Integer
  Private _tracer As Diagnostics.TraceListener
  ''' <summary>
  ''' Only read when a new log file gets its header.
  ''' </summary>
  Private Shared _info As String

#End Region ' State

#Region " Report "

  ''' <summary>
  ''' Used by ErrorTracer for its own failures; it removes the tracer first, so the report that
  ''' follows cannot loop back into the failing file.
  ''' </summary>
  Private Shared Sub ReportInternal(ByVal ex As Exception, ByVal reason As String, ByVal information As String)
    If _internalWork Then Return

    _internalWork = True
    Try
      ' With the tracer removed, the Report below only reaches any other Trace listeners and the
      ' dialog.
      Instance.StopTracer()
    Catch f As Exception
      If IsCritical(f) Then Throw
    End Try
    Report(ex, reason, information)
    _internalWork = False
  End Sub

  ''' <summary>
  ''' Only these two exception types are rethrown by the catch blocks in this file; everything else
  ''' is logged or reported and swallowed.
  ''' </summary>
  Public Shared Function IsCritical(ByVal ex As Exception) As Boolean

    Return (TypeOf ex Is OutOfMemoryException OrElse _
            TypeOf ex Is InvalidProgramException)

  End Function

  Public Shared Sub Ignore(ByVal ex As Exception)
  End Sub

  ''' <summary>
  ''' Frame 0 of the trace is the method that calls GetMethodInfo, so depth 1 names that method's
  ''' caller; a missing frame or method gives "UnknownMethod", and a method without a declaring type
  ''' gives its bare name.
  ''' </summary>
  Private Shared Function GetMethodInfo(ByVal depth As Integer) As String

    ' Skipping one frame leaves GetMethodInfo itself out of the trace.
    Dim trace As New Global.System.Diagnostics.StackTrace(1, True)

    If trace Is Nothing OrElse trace.FrameCount = 0 Then Return "UnknownMethod"

    Dim frame As Global.System.Diagnostics.StackFrame = trace.GetFrame(depth)
    If frame Is Nothing Then Return "UnknownMethod"
    Dim method As Global.System.Reflection.MethodBase = frame.GetMethod()
    If method Is Nothing Then Return "UnknownMethod"

    If method.DeclaringType Is Nothing Then Return method.Name

    Return method.DeclaringType.FullName & "." & method.Name

  End Function

  Public Shared Sub Report(ByVal ex As Exception, ByVal ParamArray parameters() As Object)

    ' _level counts nested Report calls within one outer call. The Finally block lowers it again.
    _level += 1
    Try

      Dim showdlg As Boolean = True
      If _interacting Then
        Trace.WriteLine("*** ErrorHandler is already Interacting with user at level #" & _level)
        showdlg = False
      End If

      ' Only depths 2 and 3 take this path; it shows the dialog even while another is open, logs,
      ' and returns. Depth 1 and depth 4 or more continue below.
      If _level > 1 AndAlso _level < 4 Then
        Trace.WriteLine("*** Recursive call into Report #" & Handler._level)
        If ex Is Nothing Then
          _interacting = True
          Localisation.Message.ShowError("Internal Error", parameters)
          _interacting = False
        Else
          _interacting = True
          Localisation.Message.ShowError("Internal Error", parameters, ex.ToString)
          _interacting = False
        End If
        Log(ex, parameters)
        Return
      End If

      ' During internal work nothing is logged; only a dialog is shown, unless one is already
      ' open.
      If _internalWork Then
        If parameters IsNot Nothing AndAlso parameters.Length > 0 Then
          ' In VB the bound is the upper index, so this holds one more element than parameters;
          ' for ("a","b") it becomes ("a","b",ex).
          Dim intparams(parameters.Length) As Object
          parameters.CopyTo(intparams, 0)
          intparams(parameters.Length) = ex
          If showdlg Then
            _interacting = True
            Localisation.Message.ShowError("Internal Error", intparams)
            _interacting = False
          End If
        Else
          If showdlg Then
            _interacting = True
            Localisation.Message.ShowError("Internal Error", parameters)
            _interacting = False
          End If
        End If
        Return
      End If

      ' Logs before the dialog, so the entry is in the file even if the dialog blocks or fails.
      Log(ex, parameters)
      Dim mi As String = GetMethodInfo(1)
      If parameters IsNot Nothing AndAlso parameters.Length > 0 Then
        ' Holds parameters.Length+2 elements, for example 2 parameters give 4: the calling method,
        ' the exception message (empty when ex is Nothing), then the 2 parameters.
        Dim params(parameters.Length + 1) As Object
        params(0) = mi
        If ex Is Nothing Then
          params(1) = String.Empty
        Else
          params(1) = ex.Message
        End If
        Array.Copy(parameters, 0, params, 2, parameters.Length)
        If showdlg Then
          _interacting = True
          Localisation.Message.ShowError("SystemError", params)
          _interacting = False
        End If
      Else

        ' With no parameters, the "SystemError" dialog gets just the method name and the message.
        Dim params(1) As Object
        params(0) = mi
        If ex Is Nothing Then
          params(1) = String.Empty
        Else
          params(1) = ex.Message
        End If
        If showdlg Then
          _interacting = True
          Localisation.Message.ShowError("SystemError", params)
          _interacting = False
        End If

      End If

      ' Failures while writing the trailer are swallowed unless critical, so the dialog outcome is
      ' not affected.
      Try
        Trace.Indent()
        If Not showdlg Then
          Trace.WriteLine("Message Suppressed!")
        Else
          Trace.WriteLine("Method: " & mi)
        End If
        Trace.Unindent()
        ' Closes every Trace listener; ErrorTracer reopens its file in append mode on the next
        ' write.
        Trace.Close()
      Catch f As Exception
        If IsCritical(f) Then Throw
      End Try

    Catch ex2 As Exception

      ' Critical exceptions leave Report; any other failure is written to the trace instead of
      ' reaching the caller.
      If IsCritical(ex2) Then Throw

      Try
        Trace.WriteLine("Exception [2] in Report")
        Trace.WriteLine(ex2)
      Catch f As Exception
        If IsCritical(f) Then Throw
      End Try

    Finally

      ' Lowering here on every exit, including exceptions, means a later unrelated Report starts
      ' again at depth 1.
      Handler._level -= 1

    End Try
  End Sub

  ''' <summary>
  ''' A single parameter goes on the tag's line, with "&lt;null&gt;" for Nothing; several go on
  ''' indented lines of their own, skipping Nothing values and ending with a blank line.
  ''' </summary>
  Private Shared Sub WriteParameters(ByVal tag As String, ByVal ParamArray parameters() As Object)
    If parameters Is Nothing OrElse parameters.Length = 0 Then Return

    If parameters.Length = 1 Then

      If parameters(0) Is Nothing Then
        Trace.WriteLine(tag & ": <null>")
        Return
      End If
      Trace.WriteLine(tag & ": " & parameters(0).ToString)

    Else

      Trace.WriteLine(tag & ":")
      Trace.Indent()
      For Each p As Object In parameters
        If p Is Nothing Then Continue For
        Trace.WriteLine(p.ToString)
      Next
      Trace.Unindent()
      Trace.WriteLine(String.Empty)

    End If
  End Sub

  ''' <summary>
  ''' During internal work the parameters are shown in an "Internal Error" dialog through Report
  ''' instead of being written.
  ''' </summary>
  Public Shared Sub WrapUp(ByVal ParamArray parameters() As Object)

    If _internalWork Then
      Report(Nothing, parameters)
      Return
    End If

    WriteParameters("Finally", parameters)
    Trace.Close()

  End Sub

  Public Shared Sub LogWithStack(ByVal ex As Exception, ByVal ParamArray parameters() As Object)
    Log(ex, parameters)
  End Sub

  ''' <summary>
  ''' The method line names Log's caller; through LogWithStack that caller is LogWithStack.
  ''' </summary>
  Public Shared Sub Log(ByVal ex As Exception, ByVal ParamArray parameters() As Object)
    LogInternal(ex, 0)
    Trace.Indent()

    WriteParameters("Parameters", parameters)
    ' A single string becomes a one-element ParamArray, so it lands on the tag's line.
    WriteParameters("Method(1)", GetMethodInfo(1))

    Trace.Unindent()
  End Sub

  ''' <summary>
  ''' Writes the exception and then recurses into each inner exception one indent deeper; ex being
  ''' Nothing writes nothing.
  ''' </summary>
  Private Shared Sub LogInternal(ByVal ex As Exception, ByVal level As Integer)
    If ex Is Nothing Then Return

    Trace.WriteLine("Exception: " & ex.GetType.Name)
    Trace.Indent()
    Trace.WriteLine("Time:    " & DateTime.Now.ToLongTimeString)
    Trace.WriteLine("Message: " & ex.Message)
    Trace.WriteLine("Source:  " & ex.Source)
    ' ex.ToString spans several lines; ErrorTracer.Write indents each continuation line to the
    ' current level.
    Trace.Write(Environment.NewLine)
    Trace.Write(ex.ToString)

    If ex.Data IsNot Nothing AndAlso _
          ex.Data.Count > 0 Then
      Trace.WriteLine("Data:")
      Trace.Indent()
      Trace.WriteLine(String.Empty)
      ' Data entries are read as DictionaryEntry pairs; a Nothing key or value is left out of that
      ' line.
      For Each info As Object In ex.Data
        Dim de As DictionaryEntry = DirectCast(info, DictionaryEntry)
        If de.Key IsNot Nothing Then Trace.Write(de.Key.ToString & " = ")
        If de.Value IsNot Nothing Then Trace.Write(de.Value.ToString)
        Trace.WriteLine(String.Empty)
      Next
      Trace.Unindent()
    End If

    Trace.WriteLine(String.Empty)

    ' AppException instances also have their own Parameters written.
    Dim custom As AppException = TryCast(ex, AppException)
    If custom IsNot Nothing Then
      WriteParameters("Parameters(1)", custom.Parameters)
    End If

    If ex.InnerException IsNot Nothing Then
      Trace.WriteLine("Inner Exception:")
      Trace.Indent()
      LogInternal(ex.InnerException, level + 1)
      Trace.Unindent()
    End If

    ' Each level ends with Trace.Close, including recursive calls, so the file is closed and
    ' reopened between an inner exception and the rest of its outer entry.
    Trace.Unindent()
    Trace.WriteLine(String.Empty)
    Trace.Close()

  End Sub

#End Region ' Report

#Region " Exceptions "

  ' Register global exception Handlers
  Public Sub SetGlobalHandlers()
    ' Runs from the constructor; a failure is reported rather than stopping construction, unless
    ' it is critical.
    Try

      AddHandler Windows.Forms.Application.ThreadException, AddressOf OnThreadException
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

    Catch ex As Exception

      Report(ex)
      If IsCritical(ex) Then Throw

    End Try
  End Sub

  ' Remove global exception Handlers
  Public Sub RemoveGlobalHandlers()
    Try

      RemoveHandler Windows.Forms.Application.ThreadException, AddressOf OnThreadException
      RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

    Catch ex As Exception

      Report(ex)
      If IsCritical(ex) Then Throw

    End Try
  End Sub

  ''' <summary>
  ''' Logs the exception and its sender, closes the trace, then shows an "UnrecoverableError"
  ''' dialog; it does not go through Report, so _interacting and _level are left unchanged.
  ''' </summary>
  Private Sub OnThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)

    Trace.WriteLine("ThreadException:")
    Trace.Indent()
    LogInternal(e.Exception, 0)
    If sender IsNot Nothing Then
      Trace.WriteLine("Sender: " & sender.GetType.Name)
      Trace.WriteLine(sender.ToString)
    End If
    Trace.Unindent()
    Trace.WriteLine(String.Empty)
    Trace.Close()

    ' Depth 2 skips this handler and its direct caller.
    Localisation.Message.ShowError("UnrecoverableError", e.Exception.Message, EH.Handler.GetMethodInfo(2))

  End Sub

  ''' <summary>
  ''' The exception object is cast to Exception before logging, and its message feeds the dialog.
  ''' </summary>
  Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)

    Dim ep As Exception = CType(e.ExceptionObject, Exception)

    Trace.WriteLine("UnhandledException:")
    Trace.Indent()
    LogInternal(ep, 0)
    If sender IsNot Nothing Then
      Trace.WriteLine("Sender: " & sender.GetType.Name)
      Trace.WriteLine(sender.ToString)
    End If
    Trace.Unindent()
    Trace.WriteLine(String.Empty)
    Trace.Close()

    Localisation.Message.ShowError("UnrecoverableError", ep.Message, EH.Handler.GetMethodInfo(2))
    ' When the runtime is terminating, a final note is logged and a plain message box is shown
    ' after the error dialog.
    If e.IsTerminating Then
      Trace.WriteLine("Fatal and unrecoverable error encountered. Stopping application.")
      Trace.Close()
      MessageBox.Show("Fatal and unrecoverable error encountered. Stopping application.")
    End If
    Trace.Close()

  End Sub

#End Region ' Exceptions

#Region " Disposal "

  ''' <summary>
  ''' With disposing False only the singleton reference is cleared; the tracer and event handlers
  ''' stay as they are.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      Me.StopTracer()
      Me.RemoveGlobalHandlers()
    End If
    ' Clearing this makes the next Instance access construct and register a fresh Handler.
    Handler._singleton = Nothing
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Probes the current directory with a generated file name; it returns Nothing on success and a
  ''' description otherwise.
  ''' </summary>
  Public Shared Function ProbeAccess() As String

    Try
      Return Handler.InternalProbeFile(Nothing)
    Catch ex As Exception
      Report(ex)
      If IsCritical(ex) Then Throw
      Return "ProbeAccess.Error"
    End Try

  End Function

  ''' <summary>
  ''' Passing Nothing probes a generated name in the current directory; otherwise the given name is
  ''' probed with its extension replaced by "probe".
  ''' </summary>
  Private Shared Function InternalProbeFile(ByVal fileName As String) As String

    ' Returns nothing on success, or a descriptive message on failure

    Try
      ' A ".nocheck" file in the current directory skips the probe and counts as success, and so
      ' does an error while checking for it.
      If IO.File.Exists(".nocheck") Then Return Nothing
    Catch ex As Exception
      Log(ex)
      If IsCritical(ex) Then Throw
      Return Nothing
    End Try

    Dim stream As IO.FileStream = Nothing
    Dim writer As IO.StreamWriter = Nothing
    Try

      If fileName Is Nothing Then
        Dim ts As DateTime = DateTime.Now
        ' In .NET custom formats "mm" is minutes; process 1234 at day 05, 14:07:09.042 gives
        ' "idep_01234_050714090042".
        Dim tag As String = "idep_" & Process.GetCurrentProcess().Id.ToString("00000", Globalization.CultureInfo.InvariantCulture) & _
                            "_" & _
                            ts.ToString("ddmmHHss", Globalization.CultureInfo.InvariantCulture) & _
                            ts.Millisecond.ToString("0000", Globalization.CultureInfo.InvariantCulture)
        fileName = IO.Path.Combine(Environment.CurrentDirectory, tag)
      End If
      ' A name without an extension gains one, for example "C:\Logs\app.txt" becomes
      ' "C:\Logs\app.probe".
      fileName = IO.Path.ChangeExtension(fileName, "probe")

      Dim fmode As IO.FileMode
      ' An existing probe file is appended to and then deleted like a new one.
      If IO.File.Exists(fileName) Then
        fmode = IO.FileMode.Append
      Else
        fmode = IO.FileMode.CreateNew
      End If

      stream = New IO.FileStream(fileName, fmode, IO.FileAccess.Write, IO.FileShare.ReadWrite)
      writer = New IO.StreamWriter(stream, Text.Encoding.Default)
      writer.WriteLine("Zippy the pinhead!")
      writer.Close()
      stream.Close()
      stream = Nothing
      writer = Nothing
      ' Deletion is part of the test, so write and delete rights in the folder are both checked.
      IO.File.Delete(fileName)
      Return Nothing

    Catch ex As UnauthorizedAccessException
      ' Access failures are logged, not reported, and return this message, which names the folder
      ' that failed.
      Dim msg As String = vbCrLf & " Please check access privileges" & vbCrLf & _
                          " and/or contact your local system administrator." & vbCrLf & vbCrLf & _
                          " '" & IO.Path.GetDirectoryName(fileName) & "'"
      Log(ex, msg, fileName)
      Return msg

    Catch ex As Exception
      ' Any other failure is reported and its full text returned, which LogFile treats as a failed
      ' probe.
      Report(ex, fileName)
      If IsCritical(ex) Then Throw
      Return ex.ToString

    Finally
      ' Reached with open objects only when writing failed, because the success path already nulls
      ' them.
      If writer IsNot Nothing Then
        writer.Close()
        writer = Nothing
      End If
      If stream IsNot Nothing Then
        stream.Close()
        stream = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' Returns True when the file's folder exists or was created; a bare file name resolves to the
  ''' current directory, which exists.
  ''' </summary>
  Private Shared Function InternalCreateDirectoryForFile(ByVal filename As String) As Boolean
    Try
      ' For example "logs\app.txt" with current directory "C:\App" gives "C:\App\logs".
      Dim pn As String = InternalEnsureAbsolutePath(IO.Path.GetDirectoryName(filename))
      Dim di As New IO.DirectoryInfo(pn)
      If di Is Nothing Then Return False
      If di.Exists Then Return True
      di.Create()
      Return IO.Directory.Exists(pn)
    Catch ex As Exception
      Report(ex, filename)
      If IsCritical(ex) Then Throw
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Nothing, an empty string and "." map to the current directory; rooted paths are returned
  ''' unchanged; any failure returns the input as it was.
  ''' </summary>
  Private Shared Function InternalEnsureAbsolutePath(ByVal pathname As String) As String
    Try
      If pathname Is Nothing OrElse _
            pathname.Length = 0 Then Return Environment.CurrentDirectory
      If pathname.Equals(IO.Path.DirectorySeparatorChar) OrElse _
            pathname.Equals(".") Then Return Environment.CurrentDirectory
      ' Relative paths are resolved against the current directory at the time of the call.
      If IO.Path.IsPathRooted(pathname) Then Return pathname
      Return IO.Path.GetFullPath(pathname)
    Catch ex As Exception
      Report(ex, pathname)
      If IsCritical(ex) Then Throw
      Return pathname
    End Try
  End Function

#End Region ' Disposal

End Class

#Region " Imports "

End Namespace

#End Region ' Imports
