' Runs an FTP session over a ProtocolSocket control connection. LogOn connects and authenticates
' once, and each public operation calls it first, so the login is made on first use and then
' reused. Downloads and uploads open a passive-mode data socket through CreateDataSocket, send
' RETR or STOR on the control channel, stream blocks until the data side ends, close the data
' socket, and only then read the final control reply. _reply holds the latest reply code and is
' shared by all methods. Expected failures are logged through Abort and returned as False or
' Nothing, while unexpected non-IO exceptions are rethrown.
Imports System
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Net.Sockets
Imports System.Globalization
Imports Logging


Namespace Inet
    Public Class FtpClient
        Implements IDisposable
        ''' <summary>
        ''' Control connection. It is Nothing until LogOn creates it, and Nothing again after
        ''' CloseConnection.
        ''' </summary>
        Private _mySocket As ProtocolSocket
        Private _progressCallback As Progress
        Private _server As String
        Private _userName As String
        Private _password As String
        Private _port As Integer
        ''' <summary>
        ''' Set only after a full USER/PASS exchange. While it is True, LogOn returns at once
        ''' without touching the socket, and CloseConnection sends QUIT only then.
        ''' </summary>
        Private _loggedIn As Boolean
        ''' <summary>
        ''' Last reply code read from the control channel, overwritten by every command. In the
        ''' one-shot download case, the end-of-transfer check relies on it still holding the RETR
        ''' reply.
        ''' </summary>
        Private _reply As Integer
        Private _logger As ILogger
        Private Const LOG_PREFIX As String = "F"
        ''' <summary>
        ''' Fills in defaults and makes no connection. A Nothing user becomes anonymous, a Nothing
        ''' password is built from the local user name and the server, and any port of zero or less
        ''' becomes 21.
        ''' </summary>
        Public Sub New(ByVal server As String, ByVal userName As String, ByVal password As String, ByVal port As Integer)
            _server = server
            _userName = userName
            _password = password

            If _userName Is Nothing Then
                _userName = "anonymous"
            End If
            If _password Is Nothing Then
                _password = Environment.UserName & "@" & server
            End If
            If port <= 0 Then
                _port = 21
            Else
                _port = port
            End If
        End Sub

        ''' <summary>
        ''' Clears the progress callback before closing so that no progress is reported during
        ''' shutdown. The logger is dropped last so that the close itself is still logged.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _progressCallback = Nothing
                CloseConnection()
                _logger = Nothing
            End If
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Logs the reason and returns False, so failure paths can be written as Return Abort(...).
        ''' Callers that return other types call it and then return their own value.
        ''' </summary>
        Private Function Abort(ByVal message As String) As Boolean
            Log(message)
            Return False
        End Function

        ''' <summary>
        ''' Opens a fresh control connection and expects the 220 greeting. USER may answer 230,
        ''' meaning no password is needed, or 331, in which case PASS must answer 230 or 202. On
        ''' success the connection is kept for later calls.
        ''' </summary>
        Public Function LogOn() As Boolean
            If _loggedIn Then
                Return True
            End If

            Log("Current directory", Environment.CurrentDirectory)
            Log("Logging in", _server, _port)

            ' Drops any connection left from an earlier failed attempt before reconnecting.
            CloseConnection()
            _mySocket = New ProtocolSocket(_server, _port)
            _mySocket.Logger = _logger
            If _mySocket.Connect() = False Then Return Abort("Connection failed")
            _reply = _mySocket.ReadReply
            If _reply <> 220 Then
                CloseConnection()
                Return Abort("LogOn expects 220")
            End If

            _reply = _mySocket.SendCommand("USER " & _userName)

            If _reply <> 331 And _reply <> 230 Then Return Abort("USER expects 331 or 230")
            If _reply <> 230 Then
                _reply = _mySocket.SendCommand("PASS " & _password)
                If _reply <> 230 And _reply <> 202 Then Return Abort("PASS expects 230 or 202")
            End If

            Log("LogOn succesful")
            _loggedIn = True
            Return _loggedIn
        End Function

        Public Function SetBinaryMode(ByVal binary As Boolean) As Boolean
            If LogOn() = False Then Return False
            Dim ch As Char
            If binary Then
                _reply = _mySocket.SendCommand("TYPE I")
                ch = "I"c
            Else
                _reply = _mySocket.SendCommand("TYPE A")
                ch = "A"c
            End If
            If _reply <> 200 Then Return Abort("TYPE " & ch & "expects 200")
            Return True
        End Function

        ''' <summary>
        ''' Parses the text after the code and its space as the size, so '213 4096' gives 4096.
        ''' Returns -1 if login fails and -2 for any other reply, so callers test for a negative
        ''' value.
        ''' </summary>
        Private Function GetFileSize(ByVal fileName As String) As Long
            If LogOn() = False Then Return -1
            _reply = _mySocket.SendCommand("SIZE " & fileName)
            If _reply = 213 Then
                Dim x As Long = Long.Parse(_mySocket.ProtocolMessage.Substring(4), CultureInfo.InvariantCulture)
                Log("Size of", fileName, "is", x, "bytes")
                Return x
            End If
            Abort("SIZE expects 213")
            Return -2
        End Function

        Public Function DownloadFile(ByVal fileName As String, ByVal toFile As String) As Boolean
            Log("DownloadFile", fileName, "=>", toFile)
            ' The size is fetched first, so a missing remote file is reported before any local
            ' file is created. It is also the denominator for the progress percentages.
            Dim size As Long = GetFileSize(fileName)
            If size < 0 Then
                Log("File does not seem to exist")
                Return False
            End If
            If LogOn() = False Then Return False
            If SetBinaryMode(True) = False Then Return False
            ' An empty or Nothing target falls back to the remote name, resolved against the
            ' current directory.
            If toFile Is Nothing OrElse toFile.Length = 0 Then
                toFile = fileName
            End If
            ' Creating the target up front makes an unwritable path fail here as an IOException.
            ' The FileStream below uses FileMode.Create, which truncates the file anyway.
            If File.Exists(toFile) = False Then
                Log("Create file", toFile)
                Dim strm As Stream = Nothing
                Try
                    strm = File.Create(toFile)
                Catch ex As IOException
                    Log("IOException")
                    Log(ex)
                    Return Abort("IO Exception")
                Catch ex As Exception
                    Log("Exception")
                    Log(ex)
                    Throw
                Finally
                    If strm IsNot Nothing Then
                        strm.Close()
                        strm = Nothing
                    End If
                End Try
            End If
            Dim success As Boolean
            Dim outStream As FileStream = Nothing
            Dim dataSocket As Socket = Nothing
            Dim oneShot As Boolean
            Dim [step] As Integer
            Try
                outStream = New FileStream(toFile, FileMode.Create)
                dataSocket = CreateDataSocket()
                If dataSocket Is Nothing Then
                    Return Abort("Data socket error")
                End If
                Log("Downloading", fileName)
                _reply = _mySocket.SendCommand("RETR " & fileName)
                ' A 226 at this point means the server has already finished the transfer. That
                ' reply is final, so the end-of-method check must not read another one.
                If _reply = 226 Then '=>Special oneshot command.
                    oneShot = True
                    Log("Oneshot!")
                    'Do nothing - Reply is Ok, and is read in at end.
                ElseIf _reply <> 125 And _reply <> 150 Then
                    Return Abort("RETR at start expects 125 or 150")
                End If
                ' In Visual Basic the bound is the upper index, so the buffer holds BlockSize + 1
                ' bytes, which is 513.
                Dim buffer(Constants.BlockSize) As Byte
                Dim bytes As Integer = dataSocket.Receive(buffer, buffer.Length, SocketFlags.None)
                Dim totalBytes As Long = bytes
                Dim messageSent As String = _server & " " & fileName
                ' Receive returns 0 when the server closes the data connection, which ends the
                ' loop and marks the end of the file.
                While bytes > 0
                    ' Progress is reported on blocks 0, 8, 16 and so on. Example: with size 10000
                    ' and totalBytes 4617, 4617 / 10000 * 100 = 46.17, which rounds to 46.
                    If _progressCallback IsNot Nothing AndAlso ([step] Mod Constants.ProgressStep = 0) Then
                        Dim percent As Integer = CInt(totalBytes / size * 100)
                        _progressCallback(percent, messageSent)
                    End If
                    [step] += 1
                    outStream.Write(buffer, 0, bytes)
                    Array.Clear(buffer, 0, buffer.Length)
                    bytes = dataSocket.Receive(buffer, buffer.Length, SocketFlags.None)
                    totalBytes += bytes
                End While
                ' A final 100 is sent on every normal loop exit, even if the received total
                ' differs from the SIZE reply.
                If _progressCallback IsNot Nothing Then
                    _progressCallback(100, messageSent)
                End If
                Log("Done", totalBytes, "bytes", size, "total")
                success = True
            Catch ex As IOException
                Log("IOException")
                Log(ex)
                Return Abort("IO Exception")
            Catch ex As Exception
                Log("Exception")
                Log(ex)
                Throw
            Finally
                If outStream IsNot Nothing Then
                    outStream.Close()
                    outStream = Nothing
                End If
                If dataSocket IsNot Nothing Then
                    Try
                        Log("Closing data channel")
                        dataSocket.Close()
                        dataSocket = Nothing
                        Log("Data channel closed")
                    Catch ex As Exception
                        Log("Exception")
                        Log(ex)
                        Throw
                    End Try
                End If
            End Try
            ' Outside the one-shot case, the closing reply is read from the control channel after
            ' the data socket has been closed above.
            If oneShot = False Then
                _reply = _mySocket.ReadReply
            End If
            If _reply <> 226 And _reply <> 250 Then
                Return Abort("RETR at end expects 226 or 250")
            Else
                Log("RETR Success")
                Return success
            End If
        End Function

        ''' <summary>
        ''' Uploads under the local file's name without its directory part.
        ''' </summary>
        Public Function UploadFile(ByVal fileName As String) As Boolean
            Dim newName As String = Path.GetFileName(fileName)
            Return UploadFile(fileName, newName)
        End Function

        Public Function UploadFile(ByVal fileName As String, ByVal newName As String) As Boolean
            Log("Uploadfile", fileName, "=>", newName)
            If File.Exists(fileName) = False Then
                Log(fileName, "does not exist. Bye!")
                Return False
            End If
            If LogOn() = False Then Return False
            Dim success As Boolean
            Dim dataSocket As Socket = Nothing
            Dim stream As FileStream = Nothing
            Try
                ' FileShare.Read lets other readers keep the file open during the upload while
                ' blocking writers.
                stream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                dataSocket = CreateDataSocket()
                If dataSocket Is Nothing Then
                    Return Abort("Data socket error")
                End If
                _reply = _mySocket.SendCommand("STOR " & newName)
                If _reply <> 125 And _reply <> 150 Then Return Abort("STOR at start expects 125 or 150")
                Dim info As New FileInfo(fileName)
                Log("Uploading", fileName, newName, "Size", info.Length, "bytes")
                Dim size As Long = info.Length
                Dim buffer(Constants.BlockSize) As Byte
                Dim bytes As Integer = stream.Read(buffer, 0, buffer.Length)
                Dim totalBytes As Long = bytes
                Dim [step] As Integer = 1
                While bytes > 0
                    ' Unlike the download, progress is reported on every block and carries only
                    ' the server name. Example: a 1026-byte file reports 50 after the first
                    ' 513-byte block and 100 after the second.
                    If _progressCallback IsNot Nothing Then
                        Dim percent As Integer = CInt(totalBytes / size * 100)
                        _progressCallback(percent, _server)
                    End If
                    ' Only the bytes actually read are sent, so the last partial block is not
                    ' padded.
                    dataSocket.Send(buffer, bytes, SocketFlags.None)
                    bytes = stream.Read(buffer, 0, buffer.Length)
                    totalBytes += bytes
                    [step] += 1
                End While
                Log("Done", totalBytes, "bytes", [step], "blocks")
                success = True
            Catch ex As SocketException
                Log("SocketException", ex.ErrorCode)
                Log(ex)
                Return Abort("Socket Exception")
            Catch ex As IOException
                Log("IOException")
                Log(ex)
                Return Abort("IO Exception")
            Catch ex As Exception
                Log("Exception")
                Log(ex)
                Throw
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                    stream = Nothing
                End If
                If dataSocket IsNot Nothing Then
                    Try
                        Log("Closing data channel")
                        dataSocket.Close()
                        dataSocket = Nothing
                        Log("Data channel closed")
                    Catch ex As Exception
                        Log("Exception")
                        Log(ex)
                        Throw
                    End Try
                End If
            End Try

            ' Read only after the data socket is closed, since closing it is what ends the
            ' uploaded data on the wire.
            _reply = _mySocket.ReadReply
            ' As the log text says, 998 is treated as a timeout while reading the reply. It counts
            ' as success only when all the data was sent.
            If _reply = 998 Then
                If success Then
                    Log("STOR [recovery] Timeout on reading reply - success assumed.")
                Else
                    Return Abort("STOR [recovery] at end expects 226 or 250")
                End If
            ElseIf _reply <> 226 And _reply <> 250 Then
                Return Abort("STOR at end expects 226 or 250")
            Else
                Log("STOR Success")
            End If
            Return success
        End Function

        Public Function ChangeDirectory(ByVal directoryName As String) As Boolean
            ' Nothing, empty or "." means staying put, and succeeds without logging on or
            ' contacting the server.
            If directoryName Is Nothing OrElse directoryName.Length = 0 OrElse directoryName.Equals(".") Then
                Return True
            End If
            Log("Changing directory", directoryName)
            If LogOn() = False Then Return False
            _reply = _mySocket.SendCommand("CWD " & directoryName)
            If _reply <> 250 Then Return Abort("CWD expects 250")
            Log("Current directory", directoryName)
            Return True
        End Function

        ''' <summary>
        ''' Sends QUIT only when logged in, then disposes the socket. Exceptions that
        ''' EH.Handler.IsCritical rejects are rethrown; all others are logged and swallowed, so
        ''' Dispose and LogOn can carry on.
        ''' </summary>
        Private Sub CloseConnection()
            Try
                If _mySocket IsNot Nothing Then
                    Log("Close connection")
                    If _loggedIn = True Then
                        _mySocket.SendCommand("QUIT")
                    End If
                    _mySocket.Dispose()
                    _mySocket = Nothing
                    Log("Connection closed")
                End If
            Catch ex As Exception
                Log("Exception")
                Log(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Sends PASV and parses the 227 reply for the data port. It logs and returns Nothing when
        ''' the reply is wrong or the connection fails.
        ''' </summary>
        Private Function CreateDataSocket() As Socket
            _reply = _mySocket.SendCommand("PASV")
            If _reply <> 227 Then
                Abort("PASV expects 227")
                Return Nothing
            End If
            Dim address As String
            Dim port As Integer
            'The passive reply may indicate that the server
            ' want to respond with private IP rather than with the actual response IP.
            Try
                Dim replyText As String = _mySocket.ProtocolReply
                Dim chArray As Char()
                chArray = replyText.ToCharArray()
                Dim startIndex As Integer = -1
                Dim endIndex As Integer = -1
                Dim i As Integer
                ' Scanning from index 4 skips the three-digit reply code and the space after it,
                ' so the code's digits are not taken as the start of the number list.
                For i = 4 To chArray.Length - 1
                    If Char.IsDigit(chArray(i)) Then
                        startIndex = i
                        Exit For
                    End If
                Next i
                ' Scanning back from the end finds the last digit, which leaves out any closing
                ' parenthesis or period.
                For i = chArray.Length - 1 To 0 Step -1
                    If Char.IsDigit(chArray(i)) Then
                        endIndex = i
                        Exit For
                    End If
                Next i
                If ((startIndex = -1) OrElse (endIndex = -1)) Then
                    Abort("PASV malformed reply (1)")
                    Return Nothing
                End If
                ' raw is the comma list h1,h2,h3,h4,p1,p2. Fewer than six fields, or a field that
                ' is not a number, throws and is reported as malformed (2).
                Dim raw As String = replyText.Substring(startIndex, (endIndex - startIndex) + 1)
                Dim arr As String() = raw.Split(","c)
                ' This address is only logged. The data connection below goes to an address
                ' resolved from the control server's name.
                address = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}.{3}", arr(0), arr(1), arr(2), arr(3))
                'port = arr[4]*256+arr[5] (Bit shift 8)
                Dim byte1 As Integer = Convert.ToInt32(arr(4), CultureInfo.InvariantCulture)
                Dim byte2 As Integer = Convert.ToInt32(arr(5), CultureInfo.InvariantCulture)
                ' Example: p1 = 19 and p2 = 137 give 19 * 256 + 137 = 5001.
                port = (byte1 << 8) + byte2
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
                Abort("PASV malformed reply (2)")
                Return Nothing
            End Try
            Log("Data channel to", address, "on port", port)
            Dim dataSocket As Socket = Nothing
            Dim remoteEP As IPEndPoint
            Try
                dataSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                Dim address2 As IPAddress
                Log("Resolving", address)
                ' Falls back to the first resolved address when the list holds no IPv4 entry.
                address2 = Dns.GetHostEntry(_server).AddressList(0)
                'To avoid IPV6 addresses - Default to private addresses - Only one is allowed anyway here).
                Dim hostEntry2 As IPHostEntry = Dns.GetHostEntry(_server)
                Dim idx As Integer
                ' The first non-loopback IPv4 address wins and stops the search. An IPv4 loopback
                ' is taken only while the current choice is not IPv4. Example: a list of an IPv6
                ' address followed by an IPv4 loopback picks the loopback.
                For idx = 0 To hostEntry2.AddressList.Length - 1
                    Dim listAddress As IPAddress = hostEntry2.AddressList(idx)
                    If IPAddress.IsLoopback(listAddress) = False AndAlso listAddress.AddressFamily = AddressFamily.InterNetwork Then
                        address2 = listAddress
                        Exit For
                    ElseIf listAddress.AddressFamily = AddressFamily.InterNetwork AndAlso address2.AddressFamily <> AddressFamily.InterNetwork Then
                        address2 = listAddress
                    End If
                Next idx
                remoteEP = New IPEndPoint(address2, port)
                Log(address, "resolved")
                Log("Connecting to data channel", address, port)
                dataSocket.Connect(remoteEP)
                Log("Data channel connected")
            Catch ex As SocketException
                Log("SocketException", ex.ErrorCode)
                Log(ex)
                If dataSocket IsNot Nothing Then dataSocket.Close()
                Abort("Socket Exception")
                Return Nothing
            Catch ex As IOException
                Log("IOException")
                Log(ex)
                Abort("IO Exception")
                Return Nothing
            Catch ex As Exception
                Log("Exception")
                Log(ex)
                Throw
            End Try
            Return dataSocket
        End Function

        ''' <summary>
        ''' Does nothing when no logger is set. Every entry carries the prefix F.
        ''' </summary>
        Private Sub Log(ByVal info As String, ByVal ParamArray parameters As Object())
            If _logger IsNot Nothing Then _logger.Log(LOG_PREFIX, info, parameters)
        End Sub

        Private Sub Log(ByVal ex As Exception)
            If _logger IsNot Nothing Then _logger.Log(ex)
        End Sub

        ''' <summary>
        ''' The callback receives a percentage and a text. Nothing turns progress reporting off.
        ''' </summary>
        Public Property ProgressCallback() As Progress
            Get
                Return _progressCallback
            End Get
            Set(ByVal value As Progress)
                _progressCallback = value
            End Set
        End Property

        Public Property Logger() As ILogger
            Get
                Return _logger
            End Get
            Set(ByVal value As ILogger)
                _logger = value
            End Set
        End Property
    End Class
End Namespace
