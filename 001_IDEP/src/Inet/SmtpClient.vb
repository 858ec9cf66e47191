' Sends one plain-text email with optional file attachments over a raw SMTP connection held in a
' ProtocolSocket. Calls must come in order: LogOn opens the socket, greets the server and may
' authenticate with AUTH LOGIN. StartMessage sends MAIL FROM, RCPT TO and DATA and writes the
' headers and text part, AddAttachment may then append any number of base64 parts, and EndMessage
' writes the closing boundary and the end-of-data dot, then quits. All methods share one
' StringBuilder, which each clears before filling. Failures are logged and returned as False,
' except unexpected exceptions while attaching.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Inet
''' <summary>
''' Owns the socket it creates; EndMessage or Dispose sends QUIT and releases it.
''' </summary>
Public Class SmtpClient
    Implements IDisposable

    ''*********************************************************************************
    ''' <summary>Socket</summary>
    ''' <remarks>Buck stops here</remarks>
    Private _mySocket As ProtocolSocket

    ''' <summary>Accessor</summary>
    Private _progressCallback As Progress

#Region "Not accessible"
    '' Status
    Private _server As String
    Private _port As Integer
    ''' <summary>
    ''' Set only at the end of a successful LogOn; while True, LogOn returns at once without
    ''' touching the socket.
    ''' </summary>
    Private _loggedIn As Boolean

    ''' <summary>
    ''' Last SMTP reply code from SendCommand, checked right after each command.
    ''' </summary>
    Private _reply As Integer

    ''*********************************************************************************
    ''' <summary>Mail To: address</summary>
    Private _toEmail As String


    ''*********************************************************************************
    ''' <summary>Boundary indicator</summary>
    Private MIME_BOUNDARY As String = "B-)__JALVEDOR__***IDEP.TNG_Mailer_Boundary***__"


    ''*********************************************************************************
    ''' <summary>Common Buffer</summary>
    Private ReadOnly _sb As StringBuilder = New StringBuilder(10240)

#End Region

    ''*********************************************************************************
    ''' <summary>Constructor</summary>
    ''' <param name="server">Server name</param>
    ''' <param name="port">Server port</param>
    Public Sub New(server As String, port As Integer)

        ' Only stores the target; no connection is made until LogOn.
        _server = server
        _port = port

    End Sub

    ''*********************************************************************************
    ''' <summary>Dispose</summary>
    ''' <param name="disposing">Disposing</param>
    Protected Overridable Sub Dispose(disposing As Boolean)

        If disposing Then

            _progressCallback = Nothing

            CloseConnection()

            ' Cleared after CloseConnection so that the QUIT and close steps are still logged.
            _logger = Nothing

        End If

    End Sub

    ''*********************************************************************************
    ''' <summary>Dispose</summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)

        GC.SuppressFinalize(Me)

    End Sub

#Region "Private"

    ''*********************************************************************************
    ''' <summary>Abort any operation and add the message to the log</summary>
    ''' <param name="message">Crash message</param>
    Private Function Abort(message As String) As Boolean
        ' Only logs; the socket and _loggedIn are left as they are. Returning False lets each
        ' failing step write Return Abort(...).
        Log(message)


        Return False
    End Function

    ''*********************************************************************************
    ''' <summary>Convert to an RFC 1341-encoded password</summary>
    ''' <param name="value">User name or password</param>
    ''' <returns>Char equivalent</returns>
    Private Shared Function ToBase64String(value As String) As String
        ' Encoding.Default is reached through ASCIIEncoding, so the bytes follow the platform
        ' default encoding rather than strict ASCII before base64 encoding, the form AUTH LOGIN
        ' expects for credentials.
        Return Convert.ToBase64String(ASCIIEncoding.Default.GetBytes(value))
    End Function
#End Region

#Region "Public methods"
    ''*********************************************************************************
    ''' <summary>Establish initial connection</summary>
    ''' <returns>Succes status</returns>
    Public Function LogOn() As Boolean
        ' Nothing for both credentials means no EHLO and no authentication, only a plain HELO
        ' greeting.
        Return LogOn(Nothing, Nothing)
    End Function


    ''*********************************************************************************
    ''' <summary>Establish initial connection to an SMTP server with authentication</summary>
    ''' <param name="userName">Authentification user name</param>
    ''' <param name="password">Authentification password</param>
    ''' <returns>Success status</returns>
    Public Function LogOn(userName As String, password As String) As Boolean
        ' Empty strings count as absent, so an empty user name or password switches authentication
        ' off instead of sending an empty credential.
        If userName IsNot Nothing AndAlso
           userName.Length = 0 Then userName = Nothing
        If password IsNot Nothing AndAlso
           password.Length = 0 Then password = Nothing

        ' Repeat calls after a successful logon send nothing.
        If _loggedIn Then Return True

        Log("Current directory", Environment.CurrentDirectory)
        If _logger IsNot Nothing Then
            ' The registry is read only when a logger exists, since the value serves nothing but
            ' the log.
            Log("MailClient", Configuration.RegistryUtility.GetDefaultValueFromLocalMachine("SOFTWARE\Clients\Mail"))
        End If

        Log("Logging in", _server, _port)
        ' A socket left from an earlier attempt is disposed before a new one is made, so a failed
        ' LogOn can be retried.
        If _mySocket IsNot Nothing Then _mySocket.Dispose()
        _mySocket = New ProtocolSocket(_server, _port)
        _mySocket.Logger = _logger

        If _mySocket.Connect = False Then Return Abort("Connection failed")

        ' 220 is the server greeting; any other code stops here with the socket still open.
        If _mySocket.ReadReply <> 220 Then Return Abort("LogOn expects 220")

        Dim hostName As String
        Try
            hostName = Dns.GetHostName()

        Catch ex As Exception
            hostName = "unknown"

            Log("GetHostName exception")
            Log(ex)
            ' Exceptions for which EH.Handler.IsCritical returns True are rethrown; any other
            ' leaves the greeting name as unknown and logon goes on.
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
        Log("Hostname", hostName)

        ' https://tools.ietf.org/html/rfc5321#section-2.2.1
        ' HELO / EHLO information currently accepting email addresses.
        Dim extendedCommand As String = "EHLO" & " " & hostName
        Dim command As String = "HELO" & " " & hostName

        ' EHLO is used only when both credentials are present, because its extension list is
        ' needed only to find AUTH LOGIN.
        Dim authLogin As Boolean = (userName IsNot Nothing AndAlso
                                   password IsNot Nothing)

        If authLogin Then
            _reply = _mySocket.SendCommand(extendedCommand)
            ' A 500 reply means EHLO is unknown to the server; falling back to HELO also switches
            ' authentication off, so the session goes on unauthenticated.
            If _reply = 500 Then
                ' 500 Command unrecognized: EHLO
                Log("EHLO not supported. Trying HELO")
                _reply = _mySocket.SendCommand(command)
                authLogin = False
            End If
        Else
            _reply = _mySocket.SendCommand(command)
        End If

        ' Whichever greeting was sent, 250 is required.
        If _reply <> 250 Then Return Abort("EHLO/EHLO expects 250")

        If authLogin Then
            ' https://tools.ietf.org/html/rfc1869#page-3
            Dim response As String = _mySocket.ProtocolMessage
            ' The EHLO reply lists the server extensions; both the AUTH=LOGIN form and AUTH LOGIN
            ' are accepted. The regex then also catches lists with other mechanisms in between,
            ' such as AUTH PLAIN LOGIN.
            authLogin = (response.IndexOf("AUTH=LOGIN") >= 0) OrElse (response.IndexOf("AUTH LOGIN") >= 0)
            If Not authLogin Then
                Dim authRegex As New Regex("AUTH.*LOGIN", RegexOptions.Compiled)
                authLogin = authRegex.IsMatch(response)
            End If
            If Not authLogin Then
                Log("AUTH LOGIN not supported.Trying HELO")
                ' Without AUTH LOGIN support the session is greeted again with HELO and continues
                ' unauthenticated; this reply is checked directly and not kept in _reply.
                If _mySocket.SendCommand(command) <> 250 Then Return Abort("EHLO/EHLO expects 250")

                ' And go on
                authLogin = False
            End If
        End If

        If authLogin Then
            ' https://www.ietf.org/rfc/rfc0821.txt
            ' When sending the user name and password write in base64.
            ' Use AUTH to see
            _reply = _mySocket.SendCommand("AUTH LOGIN" & " " & ToBase64String(userName))
            ' The user name travels as the initial response of AUTH LOGIN, so the server answers
            ' 334 to ask for the password, and 235 then confirms authentication.
            If _reply <> 334 Then Return Abort("AUTH LOGIN expects 334")

            _reply = _mySocket.SendCommand(ToBase64String(password))
            If _reply <> 235 Then Return Abort("Password expects 235")

            ' username/password accepted
            ' And go on

        End If

        Log("LogOn succesful")
        _loggedIn = True

        Return _loggedIn

    End Function

    ''*********************************************************************************
    ''' <summary>Log on and start message</summary>
    ''' <param name="toEmail">Email to</param>
    ''' <param name="fromEmail">Email address from where the email originates</param>
    ''' <param name="subject">Subject line</param>
    ''' <param name="body">Message text contents</param>
    ''' <returns>True = Success</returns>
    Public Function StartMessage(toEmail As String,
                                 fromEmail As String, displayName As String, organisation As String,
                                 subject As String, body As String) As Boolean
        ' A missing sender or recipient returns False without logging or sending anything; a
        ' missing subject or body gets a placeholder instead.
        If toEmail Is Nothing OrElse
           toEmail.Length = 0 Then Return False
        If fromEmail Is Nothing OrElse
           fromEmail.Length = 0 Then Return False
        If subject Is Nothing OrElse
           subject.Length = 0 Then subject = "IDEP.NET - No subject"
        If body Is Nothing OrElse
           body.Length = 0 Then
            body = "<<<<>>>>"
        End If
        ' Kept so AddAttachment can pass the recipient to the progress callback.
        _toEmail = toEmail

        Dim fromCommand As String = String.Format(CultureInfo.InvariantCulture, "MAIL FROM:<{0}>", fromEmail)
        Dim toCommand As String = String.Format(CultureInfo.InvariantCulture, "RCPT TO:<{0}>", toEmail)

        ' Assumes LogOn succeeded, since _mySocket is used directly. SMTP fixes the order MAIL
        ' FROM, RCPT TO, DATA; only one recipient is sent.
        _reply = _mySocket.SendCommand(fromCommand)
        If _reply <> 250 Then Return Abort(fromCommand & " expects 250")

        _reply = _mySocket.SendCommand(toCommand)
        If _reply <> 250 Then
            Return Abort(toCommand & " expects 250")
        End If

        _reply = _mySocket.SendCommand("DATA")
        If _reply <> 354 Then ' Start mail input; end with <CRLF>.<CRLF>
            Return Abort("DATA expects 354")
        End If

        ' With a display name the From header becomes the quoted name followed by the address in
        ' angle brackets; the MAIL FROM envelope above already used the bare address.
        If displayName IsNot Nothing AndAlso displayName.Length <> 0 Then fromEmail = """" & displayName & """" & " <" & fromEmail & ">"
        ' A fresh GUID with its dashes removed, in angle brackets, gives each message a unique ID.
        Dim messageId As String = "<" & System.Guid.NewGuid().ToString.Replace("-", "") & ">"

        ' got a valid address
        ' https://tools.ietf.org/html/rfc5322
        Dim sentDate As String = DateTime.Now.ToUniversalTime.ToString("r", DateTimeFormatInfo.InvariantInfo)

        ' The shared buffer is reset; headers, the MIME preamble and the first part's headers are
        ' built here, and the body is appended to the same buffer below.
        _sb.Length = 0
        _sb.AppendFormat("Message-ID: {0}{1}", messageId, vbCrLf)
        _sb.AppendFormat("From: {0}{1}", fromEmail, vbCrLf)
        _sb.AppendFormat("To: {0}{1}", toEmail, vbCrLf)
        _sb.AppendFormat("Subject: {0}{1}", subject, vbCrLf)
        _sb.AppendFormat("Date: {0}{1}", sentDate, vbCrLf)
        If organisation IsNot Nothing AndAlso
           organisation.Length <> 0 Then _sb.AppendFormat("Organization: {0}{1}", organisation, vbCrLf)
        _sb.AppendFormat("X-Mailer: : {0}{1}", SystemSupport.VersionInfo.Summary, vbCrLf)
        _sb.AppendFormat("MIME-Version: 1.0{0}", vbCrLf)
        _sb.AppendFormat("Content-Type: multipart/mixed;{0}", vbCrLf)
        ' The boundary parameter continues the Content-Type header on a tab-indented line; the
        ' same MIME_BOUNDARY opens every part and, with trailing dashes, closes the message in
        ' EndMessage.
        _sb.AppendFormat("{0}boundary=""{1}""{2}", ControlChars.Tab, MIME_BOUNDARY, vbCrLf)
        ' A blank line ends the message headers; the sentence that follows is the preamble, which
        ' MIME-aware readers skip.
        _sb.AppendFormat("{0}{1}{0}{0}", vbCrLf, "If you see this your Email client doesn't cope with MIME very well.")
        _sb.AppendFormat("--{0}{1}", MIME_BOUNDARY, vbCrLf)
        _sb.AppendFormat("Content-Type: text/plain;{0}", vbCrLf)
        _sb.AppendFormat("{0}charset=""{1}""{2}", ControlChars.Tab, "iso-8859-1", vbCrLf)
        _sb.AppendFormat("Content-Transfer-Encoding: 8bit{0}", vbCrLf)
        ' Two CRLFs end the text part's headers, so the body text follows directly.
        _sb.AppendFormat("Content-Disposition: inline{0}{0}", vbCrLf)

        If _logger IsNot Nothing Then
            Log("Headers", _sb.ToString)

        End If

        ' Body
        _sb.Append(body)
        ' Ensure final CrLf
        If Not body.EndsWith(vbCrLf) Then _sb.Append(vbCrLf)

        ' A line starting with a full stop (.) gets a double full stop (..), otherwise the mailserver will strip it or interpret the message end too soon.
        _sb.Replace(vbLf & ".", vbLf & "..")

        ' Start the message
        Log("Start message")
        ' Headers and body go out in one SendData call, and a result of 0 counts as failure.
        ' Dot-stuffing covers the whole buffer, so a body whose first line is a single full stop
        ' also becomes a double one, because it follows the header's final LF.
        If _mySocket.SendData(_sb.ToString) = 0 Then Return Abort("Could not start message")

        Return True
    End Function

    ''*********************************************************************************
    ''' <summary>End message and close the connection</summary>
    ''' <returns>True = Success</returns>
    Public Function EndMessage() As Boolean
        Log("Ending message")

        ' The closing boundary starts with CRLF so it stands on its own line; size counts only
        ' this piece and is what the log reports.
        Dim size As Integer = _mySocket.SendData(vbCrLf & "--" & MIME_BOUNDARY & "--")
        ' The CRLF ends the closing boundary line and the lone full stop ends the DATA section, to
        ' which the server replies 250.
        _reply = _mySocket.SendCommand(vbCrLf & ".")
        If _reply <> 250 Then
            ' A code other than 250 is still accepted when the server's message text contains 250.
            If _mySocket.ProtocolMessage.IndexOf("250") >= 0 Then
                Log("End message detected")

            Else
                Return Abort("END DATA expects 250")

            End If
        End If

        Log("End message succesfull(", size, " bytes)")

        ' The socket is quit and released here, so no further message can be sent on it.
        CloseConnection()

        Return True
    End Function

    ''*********************************************************************************
    ''' <summary>Fill the buffer with the value split into lines of 76 characters</summary>
    ''' <param name="value">MIME encoded file contents</param>
    Private Sub BufferAndSplitString(value As String)
        ' Clears the shared buffer and refills it with the base64 text cut into lines of 76
        ' characters, each ending in CRLF, the MIME limit for base64 lines.
        _sb.Length = 0

        Dim pos As Integer = 0
        Dim valueLength As Integer = value.Length
        Do While pos < valueLength
            ' Example: 136 characters give one line of 76 and one of 60; an empty value leaves the
            ' buffer empty.
            If valueLength - pos > 76 Then
                _sb.Append(value.Substring(pos, 76))

            Else
                _sb.Append(value.Substring(pos, valueLength - pos))

            End If
            _sb.Append(vbCrLf)

            pos += 76

        Loop

    End Sub

    ''*********************************************************************************
    ''' <summary>Attach file</summary>
    ''' <param name="fileName">Full path/file name</param>
    ''' <returns>True = Success</returns>
    Public Function AddAttachment(fileName As String) As Boolean
        Return AddAttachment(fileName, Nothing)
    End Function


    ''' <summary>Attach file under the given name</summary>
    Public Function AddAttachment(fileName As String, attachmentName As String) As Boolean
        ' Counts loop passes to throttle progress reports; starts at 0.
        Dim progressIndicator As Integer

        ' A missing file fails before anything is sent, so no partial part is written.
        If Not File.Exists(fileName) Then
            Log(fileName, "does not exist. Bye!")
            Return False
        End If

        Log("Attaching", fileName, attachmentName)

        Dim contentType As String
        Dim contentTypeRemark As String
        ' The content type comes from the lowercase extension only; unknown extensions go out as
        ' application/octet-stream.
        Select Case Path.GetExtension(fileName).ToLower(CultureInfo.InvariantCulture)
            Case ".zip"
                contentType = "application/x-zip-compressed"
                contentTypeRemark = "Compressed File"

            Case ".edi"
                contentType = "application/x-notepad"
                contentTypeRemark = "EDIFACT Interchange"

            Case ".txt"
                contentType = "text/plain"
                contentTypeRemark = "Text File"

            Case ".xml"
                contentType = "text/xml"

                contentTypeRemark = "XML File"

            Case Else
                contentType = "application/octet-stream"
                contentTypeRemark = "Unidentified Filetype"

        End Select

        ' Without an explicit name the file's own name is shown to the recipient.
        If attachmentName Is Nothing Then attachmentName = Path.GetFileName(fileName)

        _sb.Length = 0
        ' Each part opens with the boundary; its headers end with a blank line, after which the
        ' base64 lines follow.
        _sb.AppendFormat("--{0}{1}", MIME_BOUNDARY, vbCrLf)
        _sb.AppendFormat("Content-Type: {0};name=""{1}""{2}", contentType, attachmentName, vbCrLf)
        _sb.AppendFormat("Content-Transfer-Encoding: base64{0}", vbCrLf)
        _sb.AppendFormat("Content-Description: {0}({1}){2}", attachmentName, contentTypeRemark, vbCrLf)
        _sb.AppendFormat("Content-Disposition: attachment; fileName=""{0}""{1}{1}", attachmentName, vbCrLf)

        If _logger IsNot Nothing Then
            Log("MIME header", _sb.ToString)

        End If

        Dim fs As FileStream = Nothing

        Try
            ' Open the file to attach
            fs = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)

            ' Send the header of this MIME file. It's in Text.
            If _mySocket.SendData(_sb.ToString) = 0 Then Return Abort("Could not send MIME header")

            Dim fileInfo As FileInfo = New FileInfo(fileName)
            Log("Attaching", fileName, attachmentName, "Size", fileInfo.Length, "bytes")

            ' Dimension a byte array of the size of the blocksize you want to read with.
            Dim block() As Byte = New Byte(5699) {}

            ' Fill the buffer and get the number of bytes read.
            Dim bufferSize As Integer = fs.Read(block, 0, block.Length)

            ' Track the number of bytes you've read. 1st iteration here already.
            Dim sizeRead As Integer = bufferSize

            ' Track the number of wrapped lines. 1st iteration here already.
            Dim iterations As Integer = 1

            ' Disable the logging otherwise the logfile will get huge.
            _mySocket.Logger = Nothing

            ' 5,700 bytes is a multiple of 57, so each full block encodes to 7,600 characters,
            ' exactly 100 lines of 76 with no padding until the final short block. Base64 text
            ' never contains a full stop, so these lines need no dot-stuffing.
            Do While bufferSize > 0
                ' Low rate of updating
                If _progressCallback IsNot Nothing AndAlso
                   progressIndicator Mod 8 = 0 Then
                    ' Total of bytes send so far
                    Dim percentage As Integer = CInt(sizeRead / fileInfo.Length * 100)
                    ' Reports on passes 1, 9, 17 and so on. sizeRead already includes the block
                    ' about to be sent, so a 57,000-byte file first reports 10. An empty file
                    ' skips the loop, so the division by its length is never reached.
                    _progressCallback(percentage, _toEmail)
                End If
                progressIndicator += 1

                ' Keep sending the stream until you hit EOF, encoded in base64.
                BufferAndSplitString(Convert.ToBase64String(block, 0, bufferSize))

                ' Send the buffer.
                If _mySocket.SendData(_sb.ToString) = 0 Then Return Abort("Could not send MIME line")

                ' Same thing. Read until you reach EOF. It will return you 0 when that happens.
                bufferSize = fs.Read(block, 0, block.Length)

                ' Track size
                sizeRead += bufferSize
                ' Counts reads including the final one that returns 0, so the logged block count
                ' is one more than the number of blocks sent.
                iterations += 1
            Loop
            ' Completed
            If _progressCallback IsNot Nothing Then _progressCallback(100, _toEmail)

            ' Enable logging
            _mySocket.Logger = _logger

            Log("File attached succesfully", sizeRead, "bytes", iterations, "blocks")

            Return True

        Catch ioEx As IOException
            Log("IOException")
            Log(ioEx)
            ' I/O errors while reading or sending are logged and turned into False; any other
            ' exception is logged and rethrown.
            Return Abort("IO Exception")

        Catch ex As Exception
            Log("Exception")
            Log(ex)

            Throw

        Finally
            ' Runs on every exit, including the Return Abort paths inside the loop, so socket
            ' logging is restored and the file closed in each case.
            _mySocket.Logger = _logger

            If fs IsNot Nothing Then
                fs.Close()
                fs = Nothing
            End If
        End Try

    End Function


    ''' <summary>Close Connection</summary>
    Private Sub CloseConnection()
        ' Does nothing without a socket, so calling it from both EndMessage and Dispose is
        ' harmless; otherwise QUIT is sent without checking its reply.
        If _mySocket IsNot Nothing Then
            Log("Close connection")
            _mySocket.SendCommand("QUIT")
            _mySocket.Dispose()
            _mySocket = Nothing

            Log("Connection closed")

        End If

    End Sub


#End Region


#Region "Private"

    ''' <summary>Log</summary>
    ''' <param name="info">Info line</param>
    Private Sub Log(info As String, ParamArray parameters() As Object)
        ' Every entry goes to the logger with the fixed tag S; with no logger set, all logging is
        ' skipped.
        If _logger IsNot Nothing Then _logger.Log("S", info, parameters)

    End Sub

    ''' <summary>Log</summary>
    ''' <param name="ex">Exception</param>
    Private Sub Log(ex As Exception)
        If _logger IsNot Nothing Then _logger.Log(ex)

    End Sub
#End Region

#Region "Properties"
    ''*********************************************************************************
    ''' <summary>ProgressCallback</summary>
    ''' <value>Progress callback</value>
    Public Property ProgressCallback As Progress
        Get
            Return Me._progressCallback
        End Get
        Set(value As Progress)
            Me._progressCallback = value
        End Set
    End Property

    ''' <summary>Logger</summary>
    Private _logger As Logging.ILogger
    ''' <summary>Logger</summary>
    ''' <value>Logger</value>
    Public Property Logger As Logging.ILogger
        Get
            Return _logger
        End Get
        Set(value As Logging.ILogger)
            _logger = value
        End Set
    End Property
#End Region
End Class
End Namespace
