Imports System.Net
Imports System.Net.Sockets
Imports Logging
Imports EH

Namespace Inet
''' <summary>
''' Base class for TCP/IP sockets communicating with a reply-answer interactive protocol 
''' (Such as SMTP or FTP).
''' </summary>
Public Class ProtocolSocket
	Implements IDisposable

	''' <summary>
	''' The socket for accessing the network.
	''' </summary>
	Private _socket As Socket
	''' <summary>
	''' A single protocol message, possibly composed of several reply lines.
	''' </summary>
	Private _protocolMessage As String
	''' <summary>
	''' Holds the last reply given by the server.
	''' </summary>
	Private _protocolReply As String
	''' <summary>
	''' Holds the reply number.
	''' </summary>
	Private _protocolNumber As Integer
	''' <summary>
	''' Holds the byte count of the last read message.
	''' </summary>
	Private _byteCount As Integer
	''' <summary>
	''' Local copy of the character encoding.
	''' </summary>
	Private ReadOnly _encoding As Text.Encoding
	
    ''' <summary>
	''' Holds the byte buffer.
	''' </summary>
	Private _buffer(512) As Byte
    ''' <summary>
    ''' The server to which to connect.
    ''' </summary>
	Private _server As String
    ''' <summary>
    ''' The port on which to connect.
    ''' </summary>
	Private _port As Integer

    ''' <summary>
    ''' Optional logger object.
    ''' </summary>
    Private _logger As ILogger
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProtocolSocket"/> class.
    ''' </summary>
    ''' <param name="server">Name of the server to connect to.</param>
    ''' <param name="port">Port to use to connect to server.</param>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Sub New(server As String, port As Integer)
        ' Changed latin icoding to fix problems with character "ñ" in some spanish translations 
        _encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
        _server = server
		_port = port
		Try
			Log("Creating and configuring socket")
			_socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
			' Each receive blocks for at most 15 * 1000 = 15000 ms; ReadLine turns a timeout into
			' the "998" reply.
			_socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 15 * 1000)
			Log("Socket OK")
		Catch ex As SocketException
			Log("SocketException", ex.ErrorCode)
			Log(ex)
			Throw     ' Always rethrow SocketExceptions
		Catch ex As Exception
			Log("Exception")
			Log(ex)
			Throw
		End Try
	End Sub
    ''' <summary>
    ''' Cleans up the object instance.
    ''' </summary>
    ''' <param name="disposing">If <see langword="True"/>, forces a cleanup. otherwise, does nothing.</param>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposing Then Return
		Close()
        _logger = Nothing
    End Sub
    ''' <summary>
    ''' Closes the socket and frees the allocated resources.
    ''' </summary>
    ''' <seealso cref="Close"/>
    ''' <seealso cref="Dispose(Boolean)"/>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		' prevent finalizer from running
		GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Closes the socket. If there is no socket, does nothing.
    ''' </summary>
	Public Sub Close()
		Try
			If _socket IsNot Nothing Then
				Log("Closing socket")
				' Shutdown ends both directions before Close releases the handle. On a socket that
				' never connected, Shutdown throws; that is logged and ignored.
				_socket.Shutdown(SocketShutdown.Both)
                _socket.Close()
                Log("Socket Closed")
			End If
		Catch ex As SocketException
			Log("SocketException", ex.ErrorCode)
			Log(ex)
		Catch ex As Exception
			Log("Exception")
			Log(ex)
			If EH.Handler.IsCritical(ex) Then Throw
		Finally
			' Always cleared, so after Close, Connect returns False and ReadLine throws; the
			' instance cannot reconnect.
			If _socket IsNot Nothing Then _socket.Close()
			_socket = Nothing
		End Try
	End Sub
    ''' <summary>
    ''' Connects the socket to the destination server.
    ''' </summary>
    ''' <returns><see langword="True"/> if the connection was successful, <see langword="False"/> otherwise.</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
	Public Function Connect() As Boolean
		If _socket Is Nothing Then Return False
		Try
			Dim ip As IPEndPoint
			Log("Resolving", _server)
			' An unknown host makes GetHostEntry throw SocketException, which ends as a False
			' return below.
			Dim hostEntry As IPHostEntry = Dns.GetHostEntry(_server)
			If hostEntry Is Nothing OrElse hostEntry.AddressList Is Nothing OrElse hostEntry.AddressList.Length = 0 Then
				Log("Could not resolve")
				Return False
			End If
			' Falls back to the first IPv4 address (or the first address if there is none) when none
			' is a non-loopback IPv4 address, which the IPv4-only socket needs.
			Dim dnsAddr As IPAddress = hostEntry.AddressList(0)
			For i As Integer = 0 To hostEntry.AddressList.Length - 1
				Dim address As IPAddress = hostEntry.AddressList(i)
				If Not IPAddress.IsLoopback(address) Then
					If address.AddressFamily = AddressFamily.InterNetwork Then
						dnsAddr = address
						Exit For
					End If
				ElseIf address.AddressFamily = AddressFamily.InterNetwork AndAlso dnsAddr.AddressFamily <> AddressFamily.InterNetwork Then
					dnsAddr = address
				End If
			Next i
    		Log(_server, "resolved", dnsAddr)
			ip = New IPEndPoint(dnsAddr, _port)
			Log("connecting", _server, _port)
			_socket.Connect(ip)
			Log("connected")
		Catch ex As SocketException
			Log("SocketException", ex.ErrorCode)
			Log(ex)
			Return False
		Catch ex As Exception
			Log("Exception", Nothing)
			Log(ex)
			Throw
		End Try
		Return True
    End Function
    ''' <summary>
    ''' Gets the result number of a reply received from the server.
    ''' </summary>
    ''' <returns>The reply number, or zero if the reply could not be read.</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Function ReadReply() As Integer
		' Cleared so ProtocolMessage holds only text from this reply.
		_protocolMessage = String.Empty
		_protocolReply = ReadLine()
        ' A missing or too-short reply gives 0, the same value SendCommand returns for a null
        ' command.
        If _protocolReply = Nothing OrElse _protocolReply.Length < 3 Then
            _protocolNumber = 0
        Else
            ' Takes the three-digit code at the start, e.g. "220 Ready" gives 220. If those
            ' characters are not digits, Integer.Parse throws FormatException to the caller.
            _protocolNumber = Integer.Parse(_protocolReply.Substring(0, 3), Globalization.CultureInfo.InvariantCulture)
        End If
        Log("REPLY#", _protocolNumber)
		Return _protocolNumber
    End Function
    ''' <summary>
    ''' Gets a complete reply message (single or multiline), ending with "CR LF".
    ''' </summary>
    ''' <returns>The reply message.</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Function ReadLine() As String
		Try
            If _socket Is Nothing OrElse Not _socket.Connected Then
                Log("Reading on closed socket!")
                _protocolMessage = String.Empty
                ' Caught by the general handler below, logged and rethrown to the caller.
                Throw New AppException("Reading on invalid socket!")
            End If
            Do
                ' Buffer is zero-filled before each read
                Array.Clear(_buffer, 0, 512)
                ' A read that fills the whole buffer may leave more data waiting, so the loop
                ' reads again; it also reads again until the data received ends with a line feed.
                _byteCount = _socket.Receive(_buffer, _buffer.Length, SocketFlags.None)
                _protocolMessage += _encoding.GetString(_buffer, 0, _byteCount)
            Loop While _byteCount >= _buffer.Length OrElse (_byteCount > 0 AndAlso Not _protocolMessage.EndsWith(ControlChars.Lf.ToString(), StringComparison.Ordinal))
            Log("REPLY", _protocolMessage, "(", _byteCount, "bytes)")

            ' Protocol messages on reply can be multi-line. Read all lines
            Dim split() As String = _protocolMessage.Split(New Char() {ControlChars.Lf})
            Dim lastLine As String
            ' _protocolMessage contains at least last line received, plus terminal "CR LF" 
            If _protocolMessage.Length > 2 Then lastLine = split(split.Length - 2) Else lastLine = split(0)
            If lastLine Is Nothing OrElse lastLine.Length < 3 Then
                Log("Unexpected data", lastLine)
                Return lastLine
            End If
            ' Continue reading if last line read doesn't begin with 3 digits followed by a space
            If Not lastLine.Substring(3, 1).Equals(" ") Then
                Log("Continue reading next line")
                _protocolMessage = String.Empty
                Return ReadLine()
            End If
            Return lastLine
        Catch ex As SocketException
            ' Socket errors become made-up replies instead of exceptions: 10060 gives "998" and
            ' every other code gives "999". ReadReply then parses these like any server reply.
            Select Case ex.ErrorCode
                Case 10054
                    Log("Connection forcibly closed", ex.ErrorCode)
                Case 10060
                    Log("Connection timeout", ex.ErrorCode)
                    Return "998 Timeout on socket"
                Case Else
                    Log("Unknown SocketException", ex.ErrorCode)
                    Log(ex)
            End Select
            Return "999 SocketException occurred"
        Catch ex As Exception
            Log("Exception")
            Log(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends the specified data to a remote device.
    ''' </summary>
    ''' <param name="bytes">The buffer containing the data to be sent</param>
    ''' <param name="count">The number of bytes to be sent.</param>
    ''' <returns> Zero on error, or the number of bytes actually sent</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Function SendData(bytes() As Byte, count As Integer) As Integer
        Try
            ' Send may deliver fewer bytes than count; both numbers are logged and the caller must
            ' compare them.
            Dim sent As Integer = _socket.Send(bytes, count, SocketFlags.None)
            Log("Send data: ", sent, "bytes sent", count, "needed sending")
            Return sent
        Catch ex As SocketException
            Log("SocketException", ex.ErrorCode)
            Log(ex)
            ' A return of zero covers both an error and nothing sent.
            Return 0
        Catch ex As Exception
            Log("Exception")
            Log(ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sends the specified string to a remote device.
    ''' </summary>
    ''' <param name="data">The string data to be sent</param>
    ''' <returns> Zero on error, or the number of characters actually sent</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Function SendData(data As String) As Integer
        If data Is Nothing Then Return 0
        ' ISO-8859-1 uses one byte per character, so the byte count returned equals the character
        ' count.
        Dim bytes() As Byte = _encoding.GetBytes(data)
        Return SendData(bytes, bytes.Length)
    End Function
    ''' <summary>
    ''' Sends a command to the server and reads the reply code returned.
    ''' </summary>
    ''' <param name="command">The command to send.</param>
    ''' <returns> The reply number from the server.</returns>
    ''' <exception cref="SocketException">There was an error accessing the socket.</exception>
    Public Function SendCommand(command As String) As Integer
        If command Is Nothing Then Return 0
        Try
            ' Only the log entry is masked; the full command with the password is still sent.
            If command.StartsWith("PASS ") Then
                Log("COMMAND", "{PASS ********}")
            Else
                Log("COMMAND", "{" & command & "}")
            End If
            ' Every command ends with CR LF before encoding.
            command += ControlChars.CrLf
            Dim bytes() As Byte = _encoding.GetBytes(command)
            _socket.Send(bytes, bytes.Length, SocketFlags.None)
            Return ReadReply()
        Catch ex As SocketException
            Log("SocketException", ex.ErrorCode)
            Log(ex)
            ' 999 matches the code ReadLine returns for socket errors, so callers check a single
            ' value.
            Return 999
        Catch ex As Exception
            Log("Exception")
            Log(ex)
            Throw
        End Try
    End Function

    Private Sub Log(info As String, ParamArray parameters() As Object)
        If _logger IsNot Nothing Then _logger.Log("P", info, parameters)
    End Sub
    Private Sub Log(ex As Exception)
        If _logger IsNot Nothing Then _logger.Log(ex)
    End Sub

    Public ReadOnly Property ProtocolReply As String
        Get
            Return _protocolReply
        End Get
    End Property
    Public ReadOnly Property ProtocolMessage As String
        Get
            Return _protocolMessage
        End Get
    End Property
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
