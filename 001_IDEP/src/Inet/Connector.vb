Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Globalization

Namespace Inet

    ''' <summary>
    ''' Downloads (http, https, ftp) and uploads (http POST) through the proxy of the settings.
    ''' Without a proxy address the connection is direct. Errors are logged and kept in
    ''' LastError, ResponseCode and WebExceptionVerbose; the methods then return False.
    ''' </summary>
    Public Class Connector
        Implements IDisposable

        Private _logger As Logging.ILogger
        Private _proxy As ProxyConfiguration
        Private _progressCallback As Progress
        Private _quickMode As Boolean
        Private _lastError As String = String.Empty
        Private _responseCode As HttpStatusCode
        Private _webExceptionVerbose As String = String.Empty
        ' The text of the last successful POST's answer.
        Private _answer As String

        ''' <summary>
        ''' Time allowed for an answer in quick mode (used during the start), in milliseconds.
        ''' </summary>
        Private Const QuickTimeout As Integer = 5000
        Private Const NormalTimeout As Integer = 4 * Constants.ReceiveTimeout

        Public Sub New(ByVal logger As Logging.ILogger, ByVal proxy As ProxyConfiguration)
            _logger = logger
            _proxy = proxy
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _progressCallback = Nothing
            _logger = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        Public Property ProgressCallback() As Progress
            Get
                Return _progressCallback
            End Get
            Set(ByVal value As Progress)
                _progressCallback = value
            End Set
        End Property

        ''' <summary>
        ''' Short time-outs, so that a missing server does not hold things up.
        ''' </summary>
        Public Property QuickMode() As Boolean
            Get
                Return _quickMode
            End Get
            Set(ByVal value As Boolean)
                _quickMode = value
            End Set
        End Property

        ''' <summary>
        ''' The message of the last error; empty when the last call went well.
        ''' </summary>
        Public ReadOnly Property LastError() As String
            Get
                Return _lastError
            End Get
        End Property

        Public ReadOnly Property ResponseCode() As HttpStatusCode
            Get
                Return _responseCode
            End Get
        End Property

        ''' <summary>
        ''' The status and the text the server sent with its last error answer.
        ''' </summary>
        Public ReadOnly Property WebExceptionVerbose() As String
            Get
                Return _webExceptionVerbose
            End Get
        End Property

        ''' <summary>
        ''' True when the machine has a working network connection.
        ''' </summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                Return NetworkInterface.GetIsNetworkAvailable()
            End Get
        End Property

        ''' <summary>
        ''' The system makes the connection itself, so this only tells whether there is one.
        ''' </summary>
        Public Function Connect() As Boolean
            Dim result As Boolean = Connected
            Log("Connect", result.ToString())
            Return result
        End Function

        ''' <summary>
        ''' Nothing was dialled, so there is nothing to hang up.
        ''' </summary>
        Public Function Disconnect() As Boolean
            Log("Disconnect", String.Empty)
            Return True
        End Function

        Public Function DownloadFile(ByVal url As String, ByVal localFile As String, ByVal overwrite As Boolean) As Boolean
            Dim address As Uri = Nothing
            If url Is Nothing OrElse Not Uri.TryCreate(url.Trim(), UriKind.Absolute, address) Then
                ClearError()
                _lastError = "Invalid address: " & url
                Log("DownloadFile", _lastError)
                Return False
            End If
            Return DownloadFile(address, localFile, overwrite)
        End Function

        ''' <summary>
        ''' Saves what the address gives in the local file. An existing file is replaced only
        ''' with overwrite. The progress callback can stop the download by returning True; the
        ''' partial file is then removed.
        ''' </summary>
        Public Function DownloadFile(ByVal url As Uri, ByVal localFile As String, ByVal overwrite As Boolean) As Boolean
            ClearError()
            Log("DownloadFile", url.ToString(), "=>", localFile)
            If File.Exists(localFile) AndAlso Not overwrite Then
                _lastError = "File exists: " & localFile
                Log("DownloadFile", _lastError)
                Return False
            End If
            Dim complete As Boolean
            Dim written As Boolean
            Try
                Dim request As WebRequest = CreateRequest(url)
                If TypeOf request Is FtpWebRequest Then request.Method = WebRequestMethods.Ftp.DownloadFile
                Using response As WebResponse = request.GetResponse()
                    If TypeOf response Is HttpWebResponse Then _responseCode = CType(response, HttpWebResponse).StatusCode
                    Dim size As Long = response.ContentLength
                    Using input As Stream = response.GetResponseStream(), output As New FileStream(localFile, FileMode.Create, FileAccess.Write)
                        written = True
                        complete = Copy(input, output, size, url.Host & " " & Path.GetFileName(url.LocalPath))
                    End Using
                End Using
                If Not complete Then
                    _lastError = "Interrupted"
                    Log("DownloadFile", _lastError)
                    File.Delete(localFile)
                    Return False
                End If
                Log("Done", localFile)
                Return True
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                Failed(ex)
                ' A file is only removed when this download had begun to write it.
                Try
                    If written AndAlso File.Exists(localFile) Then File.Delete(localFile)
                Catch inner As IOException
                    EH.Handler.Log(inner, localFile)
                End Try
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Posts the file as a form (multipart/form-data) with the fields user, password and
        ''' email and the file under the field file, named remoteName. With preAuthenticate the
        ''' user and password also go as HTTP basic authentication. True when the server
        ''' answers with a success status.
        ''' </summary>
        Public Function UploadFile(ByVal url As Uri, ByVal fileName As String, ByVal user As String, ByVal password As String, ByVal progress As Progress, ByVal email As String, ByVal remoteName As String, ByVal preAuthenticate As Boolean) As Boolean
            ClearError()
            If progress IsNot Nothing Then _progressCallback = progress
            If remoteName Is Nothing OrElse remoteName.Length = 0 Then remoteName = Path.GetFileName(fileName)
            Dim fields As New Specialized.NameValueCollection
            fields.Add("user", user)
            fields.Add("password", password)
            fields.Add("email", email)
            Dim files As New Dictionary(Of String, String)
            files.Add("file", fileName)
            Dim names As New Dictionary(Of String, String)
            names.Add("file", remoteName)
            Return Post(url, fields, files, names, user, password, preAuthenticate, Nothing)
        End Function

        ''' <summary>
        ''' Uploads the files (field name => local file) in one session: a form with the user
        ''' and password fields, keeping the cookies the server sets between the posts.
        ''' </summary>
        Public Function UploadSessionOneGate(ByVal url As Uri, ByVal files As Dictionary(Of String, String), ByVal user As String, ByVal password As String, ByVal progress As Progress) As Boolean
            ClearError()
            If progress IsNot Nothing Then _progressCallback = progress
            Dim fields As New Specialized.NameValueCollection
            fields.Add("user", user)
            fields.Add("password", password)
            Return PostEach(url, fields, files, False, user, password, New CookieContainer)
        End Function

        ''' <summary>
        ''' Uploads the files (field name => local file) to the application-to-application
        ''' address, authenticated with user and password (HTTP basic authentication).
        ''' </summary>
        Public Function UploadSessionOneGateA2A_password(ByVal url As Uri, ByVal files As Dictionary(Of String, String), ByVal user As String, ByVal password As String, ByVal progress As Progress) As Boolean
            ClearError()
            If progress IsNot Nothing Then _progressCallback = progress
            Return PostEach(url, New Specialized.NameValueCollection, files, True, user, password, Nothing)
        End Function

        ''' <summary>
        ''' Posts each declarant's file (key => local file). The entry then holds what the server
        ''' answered (the ticket of the declarant's file), or "$PSIERR$" when the server refused
        ''' that file. False when no file was taken, or at once when the server did not answer.
        ''' </summary>
        Private Function PostEach(ByVal url As Uri, ByVal fields As Specialized.NameValueCollection, ByVal files As Dictionary(Of String, String), ByVal preAuthenticate As Boolean, ByVal user As String, ByVal password As String, ByVal cookies As CookieContainer) As Boolean
            Dim accepted As Boolean
            For Each key As String In New List(Of String)(files.Keys)
                _responseCode = 0
                If PostOne(url, fields, New KeyValuePair(Of String, String)(key, files(key)), preAuthenticate, user, password, cookies) Then
                    files(key) = _answer
                    accepted = True
                ElseIf _responseCode = 0 Then
                    Return False
                Else
                    files(key) = "$PSIERR$"
                End If
            Next
            Return accepted
        End Function

        Private Function PostOne(ByVal url As Uri, ByVal fields As Specialized.NameValueCollection, ByVal entry As KeyValuePair(Of String, String), ByVal preAuthenticate As Boolean, ByVal user As String, ByVal password As String, ByVal cookies As CookieContainer) As Boolean
            Dim files As New Dictionary(Of String, String)
            files.Add(entry.Key, entry.Value)
            Dim names As New Dictionary(Of String, String)
            names.Add(entry.Key, Path.GetFileName(entry.Value))
            Return Post(url, fields, files, names, user, password, preAuthenticate, cookies)
        End Function

        Private Function Post(ByVal url As Uri, ByVal fields As Specialized.NameValueCollection, ByVal files As Dictionary(Of String, String), ByVal names As Dictionary(Of String, String), ByVal user As String, ByVal password As String, ByVal preAuthenticate As Boolean, ByVal cookies As CookieContainer) As Boolean
            Log("Post", url.ToString())
            Try
                Dim boundary As String = "----------" & DateTime.Now.Ticks.ToString("x", CultureInfo.InvariantCulture)
                Dim charSet As Encoding = Encoding.GetEncoding(Constants.CharSet)
                Dim body As New MemoryStream
                For Each key As String In fields.AllKeys
                    If fields(key) IsNot Nothing Then
                        Dim part As String = String.Format(CultureInfo.InvariantCulture, "--{0}{1}Content-Disposition: form-data; name=""{2}""{1}{1}{3}{1}", boundary, ControlChars.CrLf, key, fields(key))
                        Dim bytes As Byte() = charSet.GetBytes(part)
                        body.Write(bytes, 0, bytes.Length)
                    End If
                Next
                For Each entry As KeyValuePair(Of String, String) In files
                    Dim head As String = String.Format(CultureInfo.InvariantCulture, "--{0}{1}Content-Disposition: form-data; name=""{2}""; filename=""{3}""{1}Content-Type: application/octet-stream{1}{1}", boundary, ControlChars.CrLf, entry.Key, names(entry.Key))
                    Dim bytes As Byte() = charSet.GetBytes(head)
                    body.Write(bytes, 0, bytes.Length)
                    bytes = File.ReadAllBytes(entry.Value)
                    body.Write(bytes, 0, bytes.Length)
                    bytes = charSet.GetBytes(ControlChars.CrLf)
                    body.Write(bytes, 0, bytes.Length)
                Next
                Dim tail As Byte() = charSet.GetBytes("--" & boundary & "--" & ControlChars.CrLf)
                body.Write(tail, 0, tail.Length)

                Dim request As HttpWebRequest = CType(CreateRequest(url), HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "multipart/form-data; boundary=" & boundary
                request.ContentLength = body.Length
                request.AllowWriteStreamBuffering = False
                If cookies IsNot Nothing Then request.CookieContainer = cookies
                If preAuthenticate AndAlso user IsNot Nothing AndAlso user.Length > 0 Then
                    Dim token As String = Convert.ToBase64String(charSet.GetBytes(user & ":" & password))
                    request.Headers(HttpRequestHeader.Authorization) = "Basic " & token
                End If
                body.Position = 0
                Dim complete As Boolean
                Using output As Stream = request.GetRequestStream()
                    complete = Copy(body, output, body.Length, url.Host)
                End Using
                If Not complete Then
                    request.Abort()
                    _lastError = "Interrupted"
                    Log("Post", _lastError)
                    Return False
                End If
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    _responseCode = response.StatusCode
                    Using reader As New StreamReader(response.GetResponseStream())
                        _answer = reader.ReadToEnd().Trim()
                    End Using
                    Log("Answer", CInt(response.StatusCode).ToString(CultureInfo.InvariantCulture), response.StatusDescription, _answer)
                    Return CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) < 300
                End Using
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                Failed(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A request with the time-outs of the mode and the proxy of the settings.
        ''' </summary>
        Private Function CreateRequest(ByVal url As Uri) As WebRequest
            Dim request As WebRequest = WebRequest.Create(url)
            request.Timeout = If(_quickMode, QuickTimeout, NormalTimeout)
            If TypeOf request Is HttpWebRequest Then
                CType(request, HttpWebRequest).ReadWriteTimeout = If(_quickMode, QuickTimeout, NormalTimeout)
            End If
            If TypeOf request Is FtpWebRequest Then
                ' The user and password of "ftp://user:password@host/file".
                If url.UserInfo.Length > 0 Then
                    Dim info As String() = Uri.UnescapeDataString(url.UserInfo).Split(New Char() {":"c}, 2)
                    request.Credentials = New NetworkCredential(info(0), If(info.Length > 1, info(1), String.Empty))
                End If
                CType(request, FtpWebRequest).UseBinary = True
                request.Proxy = Nothing
            ElseIf _proxy.Address IsNot Nothing Then
                Dim proxy As New WebProxy(_proxy.Address, True)
                If _proxy.UserName IsNot Nothing AndAlso _proxy.UserName.Length > 0 Then
                    proxy.Credentials = New NetworkCredential(_proxy.UserName, _proxy.Password, _proxy.Domain)
                End If
                request.Proxy = proxy
            Else
                request.Proxy = Nothing
            End If
            Return request
        End Function

        ''' <summary>
        ''' Copies in blocks, telling the progress every few blocks. False when the progress
        ''' callback asked to stop.
        ''' </summary>
        Private Function Copy(ByVal input As Stream, ByVal output As Stream, ByVal size As Long, ByVal info As String) As Boolean
            Dim buffer(Constants.BlockSize) As Byte
            Dim total As Long
            Dim [step] As Integer
            Dim count As Integer = input.Read(buffer, 0, buffer.Length)
            While count > 0
                output.Write(buffer, 0, count)
                total += count
                If _progressCallback IsNot Nothing AndAlso [step] Mod Constants.ProgressStep = 0 Then
                    Dim percent As Integer = 0
                    If size > 0 Then percent = CInt(Math.Min(100, total * 100 \ size))
                    If _progressCallback(percent, info) Then Return False
                End If
                [step] += 1
                count = input.Read(buffer, 0, buffer.Length)
            End While
            If _progressCallback IsNot Nothing Then _progressCallback(100, info)
            Return True
        End Function

        Private Sub ClearError()
            _lastError = String.Empty
            _webExceptionVerbose = String.Empty
            _responseCode = 0
        End Sub

        Private Sub Failed(ByVal ex As Exception)
            _lastError = ex.Message
            Dim web As WebException = TryCast(ex, WebException)
            If web IsNot Nothing AndAlso web.Response IsNot Nothing Then
                Dim text As String = String.Empty
                Dim http As HttpWebResponse = TryCast(web.Response, HttpWebResponse)
                If http IsNot Nothing Then _responseCode = http.StatusCode
                Try
                    Using reader As New StreamReader(web.Response.GetResponseStream())
                        text = reader.ReadToEnd()
                    End Using
                Catch inner As Exception
                    If EH.Handler.IsCritical(inner) Then Throw
                End Try
                _webExceptionVerbose = web.Status.ToString() & " " & text
                web.Response.Close()
            ElseIf web IsNot Nothing Then
                _webExceptionVerbose = web.Status.ToString()
            End If
            If _logger IsNot Nothing Then
                _logger.Log(Constants.ConnectorLogPrefix, "Error", _lastError, _webExceptionVerbose)
                _logger.Log(ex)
            End If
        End Sub

        Private Sub Log(ByVal info As String, ByVal ParamArray parameters As Object())
            If _logger IsNot Nothing Then _logger.Log(Constants.ConnectorLogPrefix, info, parameters)
        End Sub

    End Class

End Namespace
