' Drives an FTP session over a ProtocolSocket control connection. LogOn connects and authenticates
' once, and the public commands call it first, so a caller can start with any of them. Transfers
' use passive mode: CreateDataSocket parses the PASV reply into a port and opens a separate TCP
' socket. File bytes then flow through small buffers between that socket and a local FileStream,
' while the optional Progress delegate receives percentages. Every command stores its numeric
' reply in the shared _reply field for the next check; protocol and IO failures go through Abort,
' which logs and returns False, while most other exceptions are logged and rethrown.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Logging

Namespace Inet

	''' <summary>
	''' The delegate receives a percentage from 0 to 100 and a text naming the transfer; FtpClient
	''' invokes it synchronously inside the transfer loops.
	''' </summary>
	Public Delegate Sub Progress(ByVal percentDone As Integer, ByVal message As String)

	Public Class FtpClient
		Implements IDisposable


		''' <summary>
		''' Fills protocol defaults: a null user becomes anonymous, a null password becomes the
		''' local user name followed by "@" and the server, and a port of zero or less becomes 21.
		''' </summary>
		Public Sub New(ByVal server As String, ByVal userName As String, ByVal password As String, ByVal port As Integer)
			_server = server
			_userName = userName
			_password = password
			If _userName Is Nothing Then _userName = "anonymous"
			If _password Is Nothing Then _password = Environment.UserName & "@" & server
			If port <= 0 Then
				_port = 21
			Else
				_port = port
			End If
		End Sub

		''' <summary>
		''' The logger is cleared only after CloseConnection, so that the closing messages are still
		''' written.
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

		Private Const LOG_PREFIX As String = "F"

		''' <summary>
		''' Returns at once when already logged in. Otherwise it replaces the control socket,
		''' expects the 220 greeting, and sends USER and then PASS, unless the server already
		''' answered USER with 230.
		''' </summary>
		Public Function LogOn() As Boolean
			If _loggedIn Then Return True

			Log("Current directory", Environment.CurrentDirectory)
			Log("Logging in", _server, _port)

			' Leftovers from a failed earlier attempt are closed here; because _loggedIn is False
			' at this point, no QUIT is sent.
			CloseConnection()
			_mySocket = New ProtocolSocket(_server, _port)
			' The socket shares this client's logger, so protocol traffic lands in the same log.
			_mySocket.Logger = _logger
			If Not _mySocket.Connect() Then Return Abort("Connection failed")

			'Expect 220
			_reply = _mySocket.ReadReply()
			If _reply <> 220 Then
				CloseConnection()
				Return Abort("LogOn expects 220")
			End If

			_reply = _mySocket.SendCommand("USER " & _userName)
			If _reply <> 331 And _reply <> 230 Then  'Logged in or anonymous access?
				Return Abort("USER expects 331 or 230")
			End If

			'Send password
			If _reply <> 230 Then
				_reply = _mySocket.SendCommand("PASS " & _password)
				If _reply <> 230 And _reply <> 202 Then
					Return Abort("PASS expects 230 or 202")
				End If
			End If

			Log("LogOn succesful")
			_loggedIn = True
			Return _loggedIn
		End Function

		Public Function SetBinaryMode(ByVal binary As Boolean) As Boolean
			If Not LogOn() Then Return False
			Dim indicator As Char
			If binary Then
				_reply = _mySocket.SendCommand("TYPE I")
				indicator = "I"c
			Else
				_reply = _mySocket.SendCommand("TYPE A")
				indicator = "A"c
			End If
			If _reply <> 200 Then
				Return Abort("TYPE " & indicator & "expects 200")
			Else
				Return True
			End If
		End Function

		''' <summary>
		''' Returns the size from the 213 reply, -1 if logging on fails and -2 for any other reply.
		''' Substring(4) skips the code and the space, so "213 2048" gives 2048.
		''' </summary>
		Private Function GetFileSize(ByVal fileName As String) As Long
			If Not LogOn() Then Return -1

			_reply = _mySocket.SendCommand("SIZE " & fileName)
			If _reply = 213 Then
				Dim length As Long = Long.Parse(_mySocket.ProtocolMessage.Substring(4), System.Globalization.CultureInfo.InvariantCulture)
				Log("Size of", fileName, "is", length, "bytes")
				Return length
			Else
				Abort("SIZE expects 213")
				Return -2
			End If
		End Function

		Public Function DownloadFile(ByVal fileName As String, ByVal toFile As String) As Boolean
			Log("DownloadFile", fileName, "=>", toFile)

			'Top Of File
			Dim TOF As Boolean

			'We need the file size for our progress callback functionality
			Dim fileSize As Long = GetFileSize(fileName)
			' Both negative codes mean failure here; a zero-byte file passes this check.
			If fileSize < 0 Then
				Log("File does not seem to exist")
				Return False
			End If

			If Not LogOn() Then Return False

			If Not SetBinaryMode(True) Then Return False

			' A missing or empty target saves under the remote name, relative to the current
			' directory logged at logon.
			If toFile Is Nothing OrElse toFile.Length = 0 Then
				toFile = fileName
			End If

			'Make sure toFile exists
			If Not File.Exists(toFile) Then
				Log("Create file", toFile)
				Dim createdStream As Stream = Nothing
				Try
					' The new file is closed at once; the FileStream below reopens it with
					' FileMode.Create, which truncates it.
					createdStream = File.Create(toFile)
				Catch ioEx As IOException
					Log("IOException")
					Log(ioEx)
					Return Abort("IO Exception")
				Catch ex As Exception
					Log("Exception")
					Log(ex)
					Throw
				Finally
					If Not createdStream Is Nothing Then
						createdStream.Close()
						createdStream = Nothing
					End If
				End Try
			End If

			Dim toStream As FileStream = Nothing
			Dim dataSocket As Socket = Nothing
			Dim success As Boolean

			Try
				toStream = New FileStream(toFile, FileMode.Create)

				'Create datasocket
				dataSocket = CreateDataSocket()
				If dataSocket Is Nothing Then Return Abort("Data socket error")

				'Request the file
				Log("Downloading", fileName)
				' A 226 straight after RETR means the transfer already completed, so TOF later
				' skips the ReadReply that would otherwise wait for a reply already consumed.
				_reply = _mySocket.SendCommand("RETR " & fileName)

				If _reply = 226 Then 'Oneshot!
					TOF = True
					Log("Oneshot!")
				ElseIf _reply <> 125 And _reply <> 150 Then
					Return Abort("RETR at start expects 125 or 150")
				End If

				'Block size
				Dim BUFFERSIZE As Integer = Constants.BlockSize

				'Get first buffer
				Dim buffer() As Byte = New [Byte](BUFFERSIZE) {}
				Dim blocksRead As Integer 'Keep track of when to progress

				' The array has BUFFERSIZE + 1 elements because VB array bounds are upper indices.
				' A Receive that returns 0 means the server closed the data connection, which ends
				' the loop.
				Dim read As Integer = dataSocket.Receive(buffer, buffer.Length, SocketFlags.None)
				Dim size As Long = read
				Dim progressInfo As String = _server & " " & fileName 'Keep host & filename

				'Loop to read from stream and write to file
				While read > 0
					If Not _progressCallback Is Nothing Then
						' The percentage is the running byte total over the SIZE result, so 2048
						' bytes of 8192 gives 25; calls happen on blocks 0, 8, 16 and so on.
						If blocksRead Mod Constants.ProgressStep = 0 Then
							'Let's do this only once every 8 times (4096 bytes)
							_progressCallback.Invoke(CInt(CDbl(size) / CDbl(fileSize) * 100), progressInfo)
						End If
					End If
					blocksRead += 1
					toStream.Write(buffer, 0, read)
					Array.Clear(buffer, 0, buffer.Length) 'Clear the buffer
					read = dataSocket.Receive(buffer, buffer.Length, SocketFlags.None)
					size += read
				End While
				' A final 100 is sent so the caller sees completion even when the last block fell
				' between steps.
				If Not _progressCallback Is Nothing Then
					_progressCallback.Invoke(100, progressInfo)
				End If

				Log("Done", size, "bytes", fileSize, "total")
				success = True
			Catch ioexc2 As IOException
				Log("IOException")
				Log(ioexc2)
				Return Abort("IO Exception")
			Catch exc2 As Exception
				Log("Exception")
				Log(exc2)
				Throw
			Finally
				' Returns inside the Try still pass through here, so the file and data socket are
				' closed on every path before the completion reply is read.
				If Not toStream Is Nothing Then
					toStream.Close()
					toStream = Nothing
				End If
				If Not dataSocket Is Nothing Then
					Try
						Log("Closing data channel")
						'Close the download socket
						dataSocket.Close()
						dataSocket = Nothing
						Log("Data channel closed")
					Catch exc3 As Exception
						Log("Exception")
						Log(exc3)
						Throw
					End Try
				End If
			End Try

			If Not TOF Then _reply = _mySocket.ReadReply()

			If _reply <> 226 And _reply <> 250 Then
				Return Abort("RETR at end expects 226 or 250")
			Else
				Log("RETR Success")
				Return success
			End If
		End Function

		Public Function UploadFile(ByVal fileName As String) As Boolean
			' The remote name defaults to the local name without its directory, so "C:\out\a.txt"
			' is stored as "a.txt".
			Return UploadFile(fileName, Path.GetFileName(fileName))
		End Function

		''' <summary>
		''' No SetBinaryMode call is made here, so the upload uses whatever transfer type the
		''' session last set.
		''' </summary>
		Public Function UploadFile(ByVal fileName As String, ByVal newName As String) As Boolean
			Log("Uploadfile", fileName, "=>", newName)
			If Not File.Exists(fileName) Then
				Log(fileName, "does not exist. Bye!")
				Return False
			End If

			If Not LogOn() Then Return False

            Dim uploadSocket As Socket = Nothing
            Dim fromStream As FileStream = Nothing
            Dim success As Boolean
            Try
				' FileShare.Read lets other readers open the source during the upload but blocks
				' writers.
				fromStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)

				'Create a data socket, and send STOR
				uploadSocket = CreateDataSocket()
				If uploadSocket Is Nothing Then Return Abort("Data socket error")

				_reply = _mySocket.SendCommand("STOR " & newName)
				If _reply <> 125 And _reply <> 150 Then
					Return Abort("STOR at start expects 125 or 150")
				End If

				Dim fi As FileInfo = New FileInfo(fileName)
				Log("Uploading", fileName, newName, "Size", fi.Length, "bytes")

				Dim buffer() As Byte = New [Byte](512) {}

                Dim blocksCopied As Integer = 1
                Dim i As Integer = fromStream.Read(buffer, 0, buffer.Length)
				Dim bytes As Integer = i
				Dim total As Long = bytes
				While i > 0
					If Not _progressCallback Is Nothing Then
						' Upload progress is reported on every block, with only the server name as
						' text; for example, 1026 bytes of 2052 gives 50.
						_progressCallback.Invoke(CInt(CDbl(total) / CDbl(fi.Length) * 100), _server)
                    End If
                    ' Only i bytes are sent, so the shorter final read does not send stale buffer
                    ' contents.
                    uploadSocket.Send(buffer, i, SocketFlags.None)

					i = fromStream.Read(buffer, 0, buffer.Length)
					total += i
					blocksCopied += 1
				End While
                Log("Done", total, "bytes", blocksCopied, "blocks")

                success = True
            Catch eSocket As SocketException
				Log("SocketException", eSocket.ErrorCode)
				Log(eSocket)
				Return Abort("Socket Exception")
            Catch eIO As IOException
                Log("IOException")
                Log(eIO)
                Return Abort("IO Exception")
            Catch e As Exception
                Log("Exception")
                Log(e)
                Throw
            Finally
                If Not fromStream Is Nothing Then
                    fromStream.Close()
                    fromStream = Nothing
                End If
                If Not uploadSocket Is Nothing Then
                    Try
                        Log("Closing data channel")
                        uploadSocket.Close()
                        uploadSocket = Nothing
                        Log("Data channel closed")
                    Catch e As Exception
                        Log("Exception")
                        Log(e)
                        Throw
                    End Try
                End If
            End Try

            _reply = _mySocket.ReadReply()
			' Reaching this point means the send loop finished; a missing reply is then tolerated,
			' otherwise 226 or 250 is required.
			If _reply = 998 Then 'We didn't get a reply
				If success Then
					Log("STOR [recovery] Timeout on reading reply - success assumed.")
				Else
					Return Abort("STOR [recovery] at end expects 226 or 250")
				End If
                Return success
            ElseIf _reply <> 226 And _reply <> 250 Then
                Return Abort("STOR at end expects 226 or 250")
            Else
                Log("STOR Success")
                Return success
            End If
        End Function

		''' <summary>
		''' Nothing, an empty name or "." counts as success without connecting.
		''' </summary>
		Public Function ChangeDirectory(ByVal directoryName As String) As Boolean
			If directoryName Is Nothing OrElse directoryName.Length = 0 OrElse directoryName.Equals(".") Then
				Return True
			End If

			Log("Changing directory", directoryName)
			If Not LogOn() Then Return False

			_reply = _mySocket.SendCommand("CWD " & directoryName)
			If _reply <> 250 Then
				Return Abort("CWD expects 250")
			Else
				Log("Current directory", directoryName)
                Return True
            End If
        End Function

		''' <summary>
		''' Errors while quitting are logged and swallowed unless EH.Handler.IsCritical returns True
		''' for them; clearing _mySocket makes a second call do nothing.
		''' </summary>
		Private Sub CloseConnection()
			Try
				If Not _mySocket Is Nothing Then
					Log("Close connection")
					If _loggedIn Then _mySocket.SendCommand("QUIT")
					_mySocket.Dispose()
					_mySocket = Nothing
					Log("Connection closed")
				End If
			Catch exc As Exception
				Log("Exception")
				Log(exc)
				If EH.Handler.IsCritical(exc) Then Throw
			End Try
		End Sub

		''' <summary>
		''' Returns a connected socket, or Nothing after logging the reason through Abort.
		''' </summary>
		Private Function CreateDataSocket() As Socket
			_reply = _mySocket.SendCommand("PASV")
			If _reply <> 227 Then
				Abort("PASV expects 227")
				Return Nothing
			End If

			Dim dataport As Integer
			Dim ipstring As String
			Try
				Dim message As String = _mySocket.ProtocolReply 'O:"227 Entering Passive Mode (203,0,113,26,19,176)."
				Dim tokens As Char() = message.ToCharArray()
				Dim start As Integer = -1
				Dim [end] As Integer = -1
				Dim i As Integer
				' Starting at index 4 skips the "227 " code. For "227 Entering Passive Mode
				' (203,0,113,26,19,176)." the scans find the first and last digits and yield
				' "203,0,113,26,19,176".
				For i = 4 To tokens.Length - 1
					If Char.IsDigit(tokens(i)) Then
						start = i
						Exit For
					End If
				Next i
				For i = tokens.Length - 1 To 0 Step -1
					If Char.IsDigit(tokens(i)) Then
						[end] = i
						Exit For
					End If
				Next i
				If start = -1 OrElse [end] = -1 Then
					Abort("PASV malformed reply (1)")
					Return Nothing
				End If

				Dim msg As String = message.Substring(start, [end] - start + 1)
				Dim numbers() As String = msg.Split(","c)
				ipstring = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}.{2}.{3}", numbers(0), numbers(1), numbers(2), numbers(3))
				Dim msb As Integer = Convert.ToInt32(numbers(4), System.Globalization.CultureInfo.InvariantCulture)
				Dim lsb As Integer = Convert.ToInt32(numbers(5), System.Globalization.CultureInfo.InvariantCulture)
				' The port is high byte times 256 plus low byte, so 19 and 176 give 4864 + 176 =
				' 5040.
				dataport = (msb << 8) + lsb
			Catch exc As Exception
				' A reply with fewer than six numbers fails on indexing and is reported as
				' malformed (2).
				If EH.Handler.IsCritical(exc) Then Throw
				Abort("PASV malformed reply (2)")
				Return Nothing
			End Try

			Log("Data channel to", ipstring, "on port", dataport)

			Dim newSocket As Socket = Nothing
			Dim endpoint As IPEndPoint
			Try
				newSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
				Log("Resolving", ipstring)

				' The connect address is resolved from the control server's name, and the PASV
				' host is only logged. The loop takes the first non-loopback IPv4 address; failing
				' that, it takes the first IPv4 address if AddressList(0) is not IPv4, and
				' otherwise keeps AddressList(0).
				Dim ipadd As IPAddress = Dns.GetHostEntry(_server).AddressList(0)
				Dim he As IPHostEntry = Dns.GetHostEntry(_server)
				Dim loop1 As Integer
				For loop1 = 0 To he.AddressList.Length - 1
					Dim curAddr As IPAddress = he.AddressList(loop1)
					If Not IPAddress.IsLoopback(curAddr) AndAlso _
						curAddr.AddressFamily = AddressFamily.InterNetwork Then
						ipadd = curAddr
						Exit For
					ElseIf curAddr.AddressFamily = AddressFamily.InterNetwork AndAlso ipadd.AddressFamily <> AddressFamily.InterNetwork Then
						ipadd = curAddr
					End If
				Next loop1

				endpoint = New IPEndPoint(ipadd, dataport)

				Log(ipstring, "resolved")
				Log("Connecting to data channel", ipstring, dataport)
				newSocket.Connect(endpoint)
				Log("Data channel connected")
			Catch eSocket As SocketException
				Log("SocketException", eSocket.ErrorCode)
				Log(eSocket)
				' The socket is closed here because Nothing is returned, so no caller ever holds
				' it.
				If Not newSocket Is Nothing Then newSocket.Close()
				Abort("Socket Exception")
				Return Nothing
			Catch eIO As IOException
				Log("IOException")
				Log(eIO)
				Abort("IO Exception")
				Return Nothing
			Catch e As Exception
				Log("Exception")
				Log(e)
				Throw
			End Try

			Return newSocket
		End Function


#Region " Logging "
        ''' <summary>
        ''' Logging is optional; each message carries the prefix "F".
        ''' </summary>
        Private Sub Log(ByVal info As String, ByVal ParamArray parameters() As Object)
            If Not _logger Is Nothing Then _logger.Log(LOG_PREFIX, info, parameters)
        End Sub

		Private Sub Log(ByVal ex As Exception)
			If Not _logger Is Nothing Then _logger.Log(ex)
		End Sub
		Private _logger As ILogger
		Public Property Logger() As ILogger
			Get
				Return _logger
			End Get
			Set(ByVal Value As ILogger)
				_logger = Value
			End Set
		End Property

#End Region


		Public Property ProgressCallback() As Progress
			Get
				Return _progressCallback
			End Get
			Set(ByVal Value As Progress)
				_progressCallback = Value
			End Set
		End Property

		''' <summary>
		''' Always returns False, so callers can fail with a single Return Abort(...).
		''' </summary>
		Private Function Abort(ByVal message As String) As Boolean
			Log(message)
			Return False
		End Function

		''' <summary>
		''' The control connection uses _port, which defaults to 21 but may be any positive port
		''' passed in.
		''' </summary>
		Private _mySocket As ProtocolSocket 'Our private socket to port 21
		Private _progressCallback As Progress
		Private _server As String
		Private _userName As String
		Private _password As String
		Private _port As Integer
		Private _loggedIn As Boolean
		''' <summary>
		''' Holds the reply code of the latest command on any path, so each check must follow its
		''' own SendCommand or ReadReply.
		''' </summary>
		Private _reply As Integer

	End Class

End Namespace
