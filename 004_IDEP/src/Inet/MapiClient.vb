Imports System.Runtime.InteropServices
Imports EH
Imports Logging
Namespace Inet
''' <summary>
''' Exposes basic MAPI functionality for the purpose of sending email messages.
''' </summary>
''' <remarks>
''' Derived from http://msdn.microsoft.com/library/aa486531.aspx
''' </remarks>
Public Class MapiClient
    Implements IDisposable
#Region " Source code "
    ''' <summary>
    ''' Provides platform invoke signatures.
    ''' </summary>
    Private NotInheritable Class SafeNativeMethods
        Private Const MAPI_DLL As String = "MAPI32.DLL"
        ''' <summary>
        ''' Log on to MAPI.
        ''' </summary>
        ''' <param name="hwnd">Optional handle to parent window.</param>
        ''' <param name="userName">Optional pointer to user name.</param>
        ''' <param name="password">Optional pointer to password.</param>
        ''' <param name="flags">Option flag.</param>
        ''' <param name="reserved">Not used.</param>
        ''' <param name="session">On return, receives a pointer to the newly established session if the logon is successful.</param>
        ''' <returns>Result code.</returns>
        <DllImport(MAPI_DLL, EntryPoint:="MAPILogon")>
        Public Shared Function MAPILogon(hwnd As IntPtr, userName As String, password As String, flags As Integer,
                                         reserved As Integer, ByRef session As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' Log off MAPI.
        ''' </summary>
        ''' <param name="session">Pointer to MAPI session.</param>
        ''' <param name="hwnd">Optional handle to parent window.</param>
        ''' <param name="flags">Option flag.</param>
        ''' <param name="reserved">Not used.</param>
        ''' <returns>Result code.</returns>
        <DllImport(MAPI_DLL, EntryPoint:="MAPILogoff")>
        Public Shared Function MAPILogoff(session As IntPtr, hwnd As IntPtr, flags As Integer, reserved As Integer) _
            As Integer
        End Function
        ''' <summary>
        ''' Send mail.
        ''' </summary>
        ''' <param name="session">Pointer to MAPI session.</param>
        ''' <param name="hwnd">Optional handle to parent window.</param>
        ''' <param name="message">Pointer to a <see cref="MapiMessage"/> structure that contains the message to be sent.</param>
        ''' <param name="flags">Option flag.</param>
        ''' <param name="reserved">Not used.</param>
        ''' <returns>Result code.</returns>
        <DllImport(MAPI_DLL, EntryPoint:="MAPISendMail")>
        Public Shared Function MAPISendMail(session As IntPtr, hwnd As IntPtr, ByRef message As MapiMessage,
                                            flags As Integer, reserved As Integer) As Integer
        End Function
        ''' <summary>
        ''' To keep the compiler from creating a default public constructor.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class 'SafeNativeMethods
    ''' <summary>
    ''' MAPI flags.
    ''' </summary>
    Private Enum MapiFlags
        None = &H0
        MAPI_LOGON_UI = &H1
        MAPI_PASSWORD_UI = &H20000
        MAPI_NEW_SESSION = &H2
        MAPI_DIALOG = &H8
    End Enum
    ''' <summary>
    ''' Declares the <see cref="MapiMessage"/> structure, which is used to pass message information to 
    ''' the MAPI <see cref="SafeNativeMethods.MAPISendMail"/> function.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiMessage
        Public Reserved As Integer
        Public Subject As String
        Public NoteText As String
        Public MessageType As String
        Public DateReceived As String
        Public ConversationID As String
        Public Flags As Integer
        Public originator As IntPtr
        Public RecipCount As Integer
        Public Recips As IntPtr
        Public FileCount As Integer
        Public Files As IntPtr
    End Structure 'MapiMessage

    ''' <summary>
    ''' Declares the <see cref="MapiRecipient"/> structure, which is used to pass message 
    ''' recipient information to the MAPI <see cref="SafeNativeMethods.MAPISendMail"/> function.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiRecipient
        Public Reserved As Integer
        Public RecipClass As Integer
        Public Name As String
        Public Address As String
        Public EIDSize As Integer
        Public EntryID As IntPtr
    End Structure 'MapiRecipient

    ''' <summary>
    ''' Declares the <see cref="MapiFile"/> structure, which is used to pass file attachment information to 
    ''' the MAPI <see cref="SafeNativeMethods.MAPISendMail"/> function.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiFile
        Public Reserved As Integer
        Public Flags As Integer
        Public Position As Integer
        Public PathName As String
        Public FileName As String
        Public FileType As IntPtr
    End Structure 'MapiFile
#End Region

    Private Const MAPI_TO As Integer = &H1
    Private Const MAPI_SUCCESS_SUCCESS As Integer = 0
    Private _session As IntPtr
    Private _hwnd As IntPtr
    Private _message As MapiMessage
    Private _recipient As MapiRecipient
    Private _attachment As New MapiFile
    Private _loggedIn As Boolean
    Private _startupDirectory As String
    Private _dummyProcess As Process

    Private _logger As ILogger

    Public Sub New()
        ' Captured here and put back in Dispose, so a change of current directory during the MAPI
        ' calls does not outlast this object.
        _startupDirectory = Environment.CurrentDirectory
        ' The main window must already exist when this runs; its handle is the parent window for
        ' every MAPI call.
        _hwnd = IDEP.Main.MainWindow.Handle
    End Sub
    ''' <summary>
    ''' Cleans up the object instance.
    ''' </summary>
    ''' <param name="disposing">If <see langword="True"/>, forces a cleanup. otherwise, does nothing.</param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposing Then Return
        Try
            ' Restore startup directory
            Environment.CurrentDirectory = _startupDirectory
            Log("Current directory", Environment.CurrentDirectory)
            ' Destroy allocated memory
            FreeNativeBlocks()
            If _dummyProcess IsNot Nothing Then
                _dummyProcess.Dispose()
                _dummyProcess = Nothing
            End If
        Catch ex As Exception
            Log("Dispose exception")
            Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
        ' Placed outside the Try so the session is still closed when freeing memory throws a
        ' non-critical exception.
        LogOff()
        _logger = Nothing
    End Sub
    ''' <summary>
    ''' Frees the allocated resources.
    ''' </summary>
    ''' <seealso cref="Dispose(Boolean)"/>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' prevent finalizer from running
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Logs an error message.
    ''' </summary>
    ''' <param name="message">The message.</param>
    ''' <returns>Always <see langword="False"/>.</returns>
    Private Function Abort(message As String) As Boolean
        ' Lets each failure path log and return False in a single statement.
        Log(message)
        Return False
    End Function
    ''' <summary>
    ''' Log on to MAPI, displaying a dialog box to allow the user to select a profile.
    ''' </summary>
    ''' <returns><see langword="True"/> if the connection was successful, <see langword="False"/> otherwise.</returns>
    Public Function LogOn() As Boolean
        Return LogOn(Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Log on to MAPI. Displays a dialog box to allow the user to select a profile, unless a
    ''' user name and password are provided.
    ''' </summary>
    ''' <param name="userName">Optional user name</param>
    ''' <param name="password">Optional password</param>
    ''' <returns><see langword="True"/> if the connection was successful, <see langword="False"/> otherwise.</returns>
    Public Function LogOn(userName As String, password As String) As Boolean
        ' Empty strings become Nothing so null pointers reach MAPILogon, and the user is offered
        ' the profile dialog instead.
        If userName = String.Empty Then userName = Nothing
        If password = String.Empty Then password = Nothing

        Dim result As Integer
        ' Calling LogOn again on a logged-in instance does nothing and reports success, reusing
        ' the existing session.
        If _loggedIn Then Return True

        Log("Current directory", _startupDirectory)
        If userName Is Nothing Then
            Log("Logging in")
        Else
            ' The password itself never reaches the log, only a fixed mask.
            Log("Logging in", userName, "*******")
        End If

        Try
            ' Can throw an exception not only if message itself is malformed, 
            ' but also if Outlook could not be invoked for some reason, for example, if it is running 
            ' but has a modal dialog hanging around.
            result = SafeNativeMethods.MAPILogon(_hwnd, userName, password, MapiFlags.MAPI_LOGON_UI Or MapiFlags.MAPI_NEW_SESSION, 0, _session)
            ' Keeps this instance reachable until the native call has returned.
            GC.KeepAlive(Me)
        Catch ex As Exception
            Log("LogOn exception", result)
            Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw
            Return Abort("Could not log in MAPI")
        End Try

        ' Any non-zero result code counts as failure; the code is only logged.
        _loggedIn = (result = MAPI_SUCCESS_SUCCESS)
        If _loggedIn Then
            Log("LogOn succesful")
        Else
            Log("LogOn failure", result)
        End If
        Log("Current directory", Environment.CurrentDirectory)
        Return _loggedIn
    End Function
    ''' <summary>
    ''' Starts processing a message.
    ''' </summary>
    ''' <param name="toEmail">The recipient's email address.</param>
    ''' <param name="subject">The message subject.</param>
    ''' <param name="body">The message body text.</param>
    ''' <returns><see langword="True"/> if the message was started, <see langword="False"/> if not logged in.</returns>
    Public Function StartMessage(toEmail As String, subject As String, body As String) As Boolean
        ' Without a session nothing is prepared and the message fields stay untouched.
        If Not _loggedIn Then Return False
        Log("Start message", toEmail, subject)

        ' An empty body or subject is replaced with fixed text rather than sent blank.
        If body Is Nothing OrElse body.Length = 0 Then body = "<<<<>>>>"
        If subject Is Nothing OrElse subject.Length = 0 Then subject = "LORBENO.NET - No subject"

        ' Set the MAPI message properties
        _message.Subject = subject
        _message.NoteText = body
        _message.MessageType = ""
        ' Exactly one recipient is sent; EndMessage copies _recipient to native memory for it.
        _message.RecipCount = 1
        _message.FileCount = 0
        _attachment = New MapiFile

        ' Set the recipient properties
        _recipient.RecipClass = MAPI_TO
        _recipient.Name = toEmail
        Return True
    End Function
    ''' <summary>
    ''' Starts a dummy process by invoking the notepad.exe program.
    ''' When closed, it gives focus to the parent form instead of any other 
    ''' concurrently running MSOffice Visual Basic program.
    ''' </summary>
    ''' <param name="kill"><see langword="True"/> to end the process, <see langword="False"/> to start it.</param>
    Private Sub StartDummyProcess(kill As Boolean)
        Try
            If kill Then
                If _dummyProcess IsNot Nothing Then
                    _dummyProcess.Kill()
                    _dummyProcess.Dispose()
                    _dummyProcess = Nothing
                End If
            Else
                ' Kept in _dummyProcess so EndMessage and Dispose can end and release it.
                If _dummyProcess IsNot Nothing Then _dummyProcess.Dispose()
                _dummyProcess = New Process()
                _dummyProcess.StartInfo.FileName = "notepad.exe"
                _dummyProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
                _dummyProcess.Start()
            End If
        Catch ex As Exception
            ' A failure to start or kill the helper is logged and swallowed unless critical, so it
            ' never stops the send.
            Log("Exception")
            Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try

    End Sub

    ''' <summary>
    ''' Frees the native copies of the attachment and the recipient that EndMessage made.
    ''' </summary>
    Private Sub FreeNativeBlocks()
        If Not _message.Files.Equals(IntPtr.Zero) Then
            ' DestroyStructure frees the strings that StructureToPtr copied into native
            ' memory, then FreeHGlobal frees the block itself. Zeroing the pointer makes a
            ' second call skip this block.
            Marshal.DestroyStructure(_message.Files, _attachment.[GetType]())
            Marshal.FreeHGlobal(_message.Files)
            _message.Files = IntPtr.Zero
        End If
        If Not _message.Recips.Equals(IntPtr.Zero) Then
            Marshal.DestroyStructure(_message.Recips, _recipient.[GetType]())
            Marshal.FreeHGlobal(_message.Recips)
            _message.Recips = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Ends processing a message.
    ''' </summary>
    ''' <returns><see langword="True"/> if the message was sent successfully, <see langword="False"/> otherwise.</returns>
    Public Function EndMessage() As Boolean
        If Not _loggedIn Then Return False
        Dim result As Integer
        Log("Ending message")

        Try
            FreeNativeBlocks()
            ' Files stays a null pointer when nothing was attached, so Dispose has nothing to free
            ' there.
            If _message.FileCount <> 0 Then
                Dim pFile As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(_attachment.[GetType]()))
                ' False because pFile is freshly allocated and holds no earlier structure to
                ' release.
                Marshal.StructureToPtr(_attachment, pFile, False)
                _message.Files = pFile
            End If

            Dim pRecip As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(_recipient.[GetType]()))
            Marshal.StructureToPtr(_recipient, pRecip, False)
            _message.Recips = pRecip

            ' Started just before the send so it exists while the mail program's window is open;
            ' see StartDummyProcess.
            StartDummyProcess(False)


            ' The message is passed ByRef with Recips and Files already pointing at native copies.
            ' Those blocks stay allocated after the call and are freed by the next EndMessage or in Dispose.
            result = SafeNativeMethods.MAPISendMail(_session, _hwnd, _message, MAPI_TO, 0)
            GC.KeepAlive(Me)
        Catch ex As Exception
            Log("LogOn exception", result)
            Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw
            Return Abort("Could not send MAPI message")
        Finally
            ' Runs after every send attempt, whether it succeeded, failed or threw, so the helper
            ' process never outlives the call.
            StartDummyProcess(True)
        End Try
        If result = MAPI_SUCCESS_SUCCESS Then
            Log("MAPI message sent successfully")
        Else
            Log("Could not send MAPI message", result)
        End If
        Return (result = MAPI_SUCCESS_SUCCESS)
    End Function
    ''' <summary>
    ''' Adds a file attachment to the message.
    ''' Should be called immediately after <see cref="StartMessage"/>.
    ''' </summary>
    ''' <param name="fileName">The name of the file to attach.</param>
    ''' <returns><see langword="True"/> if the file was attached successfully, <see langword="False"/> otherwise.</returns>
    Public Function AddAttachment(fileName As String) As Boolean
        Return AddAttachment(fileName, Nothing)
    End Function
    ''' <summary>
    ''' Adds a file attachment to the message.
    ''' Should be called immediately after <see cref="StartMessage"/>.
    ''' </summary>
    ''' <param name="fileName">The name of the file to attach.</param>
    ''' <param name="attachmentName"> The name to tag this attachment (Like renaming message file name) </param>
    ''' <returns><see langword="True"/> if the file was attached successfully, <see langword="False"/> otherwise.</returns>
    Public Function AddAttachment(fileName As String, attachmentName As String) As Boolean
        If Not _loggedIn Then Return False
        ' Empty names and paths that do not exist are rejected without changing the message.
        If fileName Is Nothing OrElse fileName.Length = 0 Then Return False

        If Not IO.File.Exists(fileName) Then
            Log(fileName, "does not exist. Bye!")
            Return False
        End If

        Log("Attaching", fileName, attachmentName)
        ' With no tag given, the attachment keeps the file's own name, e.g. "C:\data\report.pdf"
        ' gives "report.pdf".
        If attachmentName Is Nothing OrElse attachmentName.Length = 0 Then attachmentName = IO.Path.GetFileName(fileName)
        _message.FileCount = 1
        ' Places the attachment at the last character of the body, e.g. a five-character body
        ' gives position 4. Relies on StartMessage having run, since NoteText is set there and is
        ' never empty.
        _attachment.Position = _message.NoteText.Length - 1
        _attachment.PathName = fileName
        _attachment.FileName = attachmentName
        Log("File attached succesfully")
        Return True
    End Function
    ''' <summary>
    ''' Log off from MAPI.
    ''' </summary>
    Public Sub LogOff()
        If Not _loggedIn Then Return

        Log("Logging off")
        Dim result As Integer

        Try
            result = SafeNativeMethods.MAPILogoff(_session, _hwnd, 0, 0)
            GC.KeepAlive(Me)
        Catch ex As Exception
            Log("LogOff exception", result)
            Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
        ' On failure _loggedIn stays True and the session is kept, so LogOff can be called again.
        If result <> MAPI_SUCCESS_SUCCESS Then
            Log("LogOff failure", result)
            Return
        End If
        ' Clearing both lets LogOn open a new session on this same instance.
        _session = IntPtr.Zero
        _loggedIn = False
        Log("Logged off")
    End Sub


    Private Sub Log(info As String, ParamArray parameters() As Object)
        ' Logging is optional; with no Logger set, the call does nothing.
        If _logger IsNot Nothing Then _logger.Log("M", info, parameters)
    End Sub
    Private Sub Log(ex As Exception)
        If _logger IsNot Nothing Then _logger.Log(ex)
    End Sub

    Public Property Logger As ILogger
        Get
            Return _logger
        End Get
        Set(value As ILogger)
            _logger = value
        End Set
    End Property
End Class
End Namespace
