Imports System.Globalization
Imports System.IO
Imports EH
Imports Culture
Imports Configuration
Imports Localisation
Imports IDEP.Settings
Imports System.Net.Mail
Imports System.Net
Imports Inet

Namespace IDEP.Output
''' -----------------------------------------------------------------------------
''' Project	 : Output
''' Class	 : EmailOutput
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Represents a file that can be send as an e-mail attachment.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class EmailOutput
    Implements IOutputTarget


    '---- Private Member Variables -------------------------------------

    ' Aborted
    Private _aborted As Boolean

    ' Smtp
    Private _smtp As Boolean

    ' To email
    Private _toEmail As String

    ' From email
    Private _fromEmail As String

    ' Display name
    Private _displayName As String

    ' Organisation
    Private _organisation As String

    ' Attachment
    Private _attachment As String

    ' Logging
    Private _logging As Boolean

    ' Mail or proxy server
    Private _server As String

    ' Port
    Private _port As Integer

    ' Subject
    Private _subject As String

    ' Body
    Private _body As String

    ' Username
    Private _userName As String

    ' Password
    Private _password As String

    ' File to be sent.
    Private _fileToSend As String

    ' Logger instance.
    Private _logger As Logger

    '---- Construction -------------------------------------------------
    Public Sub New(ByVal smtp As Boolean)
        ' The flag picks the path in Output: True opens the proxy connector and sends through an
        ' SMTP server or a cloud mail account, False hands the mail to the local mail program over
        ' MAPI without any connector.
        _smtp = smtp
    End Sub
    ' New()

    '---- Public Methods -----------------------------------------------

#Region " IDisposable Members "

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Releases unmanaged and - optionally - managed resources
    ''' </summary>
    ''' <param name="disposing">
    '''   <c>true</c> to release both managed and unmanaged resources; 
    '''   <c>false</c> to release only unmanaged resources
    ''' </param>
    ''' -------------------------------------------------------------------------
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If disposing Then

            ' Cleanup
            If _logger IsNot Nothing Then
                ' Clearing the field after disposing makes a second Dispose call do nothing.
                _logger.Dispose()
                _logger = Nothing
            End If

        End If

    End Sub
    ' Dispose([disposing As Boolean])

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Dispose this type
    ''' </summary>
    ''' -------------------------------------------------------------------------
    Public Overloads Sub Dispose() _
    Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
    ' Dispose()

#End Region

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''   Output the given file
    ''' </summary>
    ''' <param name="fileName">Filename to output.</param>
    ''' -------------------------------------------------------------------------
    Public Function Output(ByVal fileName As String) As Boolean _
    Implements IOutputTarget.Output

        ' First check if the file exists
        If Not File.Exists(fileName) Then
            ' A missing file returns False before the Try, so nothing is logged and no delete is
            ' attempted.
            Return False
        End If

        ' Create logger if needed
        If _logging Then
            ' A new logger for each call, writing to inet.txt beside the handler's log file; the
            ' Finally below disposes it, so it lives for one send only.
            _logger = New Logger()
            _logger.LogFile = Path.Combine(Path.GetDirectoryName(Handler.Instance.LogFile), "inet.txt")
        End If

        ' Set file
        _fileToSend = fileName
        Dim conn As Connector = Nothing

        Try
            If _smtp Then
                conn = New Connector(_logger, Preferences.ProxyConfiguration)
                If Not conn.Connect() Then
                    Return False
                End If
                Return SendSmtpMail()
            Else
                Return SendMapiMail()
            End If
        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If
            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                ' Critical exceptions are wrapped and rethrown; every other failure is reported
                ' and becomes a False result.
                Throw New AppException(ex)
            End If
            Return False
        Finally
            ' This Finally runs on every exit after the file check, so the file given to Output is
            ' deleted whether the send succeeded, failed or threw. The send methods release the
            ' attachment in their own Finally blocks, which run before this one.
            If conn IsNot Nothing Then
                conn.Disconnect()
                conn = Nothing
            End If
            ' Cleanup
            If _logger IsNot Nothing Then
                _logger.Dispose()
                _logger = Nothing
            End If
            ' Delete file to send
            FileSystem.Utility.DeleteFile(_fileToSend)
        End Try
    End Function

    ''' <summary>
    ''' Forces TLS 1.2 for the whole process through ServicePointManager, so every later connection
    ''' in the process uses it too. False always stops the send. When the protocol cannot be set,
    ''' the registry flag is checked, and if it is not "1" the user gets one of two messages. If the
    ''' flag is already "1", False is returned with no message.
    ''' </summary>
    Private Function SetTLS() As Boolean
        Dim patchAchieved As Boolean
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            patchAchieved = True
        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If
            If Handler.IsCritical(ex) Then
                Throw
            End If
        End Try
        If patchAchieved Then
            Return True
        Else
            ' TLS Version 1.2 is not supported on XP. 
            ' You need to force it on as it's off by default for compatibility.
            ' Open Registry and add the following values:
            ' [HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\.NETFramework\v2.0.50727]
            ' "SystemDefaultTlsVersions"=dword:00000001
            Dim value As String = RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Microsoft\.NETFramework\v2.0.50727", "SystemDefaultTlsVersions")
            ' Equals on the literal tolerates a missing value, which then counts as not set.
            Dim tls2IsSet As Boolean = "1".Equals(value)
            If Not tls2IsSet Then
                ' Whether the .NET 4 key exists decides which of the two messages is logged and
                ' shown.
                If RegistryUtility.KeyExistsInLocalMachine("SOFTWARE\Microsoft\.NETFramework\v4.0.30319") Then
                    If _logger IsNot Nothing Then
                        _logger.Log("TLS", "TlsUseNet4")
                    End If
                    Handler.Log(Nothing, "TLS:TlsUseNet4")
                    Localisation.Message.ShowInformation("TlsUseNet4")
                Else
                    If _logger IsNot Nothing Then
                        _logger.Log("TLS", "TlsRegFixRequired")
                    End If
                    Handler.Log(Nothing, "TLS:TlsRegFixRequired")
                    Localisation.Message.ShowInformation("TlsRegFixRequired")
                End If
            End If
            Return False
        End If
    End Function

    ' Return False if TLS is not set. Function Sent as it originally was written for Outlook 2013
    Private Function Sent_OF_OL_GM() As Boolean

        ' Without TLS 1.2 no connection is attempted and the progress bar is never shown.
        If Not SetTLS() Then
            Return False
        End If

        ' Show progressbar that progress is happening.
        Main.ProgressBar.Reset()
        Main.ProgressBar.Show(1, " => " & _toEmail)

        Dim mail As MailMessage = Nothing
        Try

            Dim smtpClient As New System.Net.Mail.SmtpClient()
            smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
            smtpClient.Host = _server
            smtpClient.Port = _port

            ' The account user name is the login and also the sender address of the message, so it
            ' must be a full e-mail address or MailMessage throws. FromEmail, DisplayName and
            ' Organisation play no part on this path.
            Dim credentials As New System.Net.NetworkCredential(_userName, _password)
            ' Credentials must be assigned after UseDefaultCredentials, because setting
            ' UseDefaultCredentials replaces Credentials. Swapping these two lines would log on
            ' with the Windows account instead of the mail account.
            smtpClient.UseDefaultCredentials = True
            smtpClient.Credentials = credentials
            ' SmtpClient uses STARTTLS on the given port when EnableSsl is on, so the server must
            ' offer it on _port.
            smtpClient.EnableSsl = True

            ' Create a mailmessage
            mail = New MailMessage(_userName, _toEmail)

            ' Add attachment
            If Not String.IsNullOrEmpty(_fileToSend) Then
                ' An empty file path sends the mail without an attachment rather than failing.
                Dim attachData As New System.Net.Mail.Attachment(_fileToSend)
                mail.Attachments.Add(attachData)
            End If

            ' Set subject and body
            mail.Subject = _subject
            mail.Body = _body

            ' Send mail
            smtpClient.Send(mail)

            ' Send throws on any SMTP failure, so reaching this line means the server accepted the
            ' message.
            Return True
        Catch ex As Exception
            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                ' Here the exception is rethrown unwrapped and not written to _logger; Output's
                ' catch then logs it, reports it again and wraps it.
                Throw
            End If
            Return False
        Finally
            ' Release the attachment file
            If mail IsNot Nothing Then
                ' Disposing the message also releases the attachment's open file, which Output
                ' deletes once this method returns.
                mail.Dispose()
                mail = Nothing
            End If
            ' Reset progressbar
            Main.ProgressBar.Reset()
        End Try
    End Function

    ''' <summary>
    ''' Set on every SMTP-path send before any connection is made, so it shows the chosen branch
    ''' even when the send fails. It keeps its old value after a MAPI send and is Nothing before the
    ''' first send.
    ''' </summary>
    Private _mailMethod As String
    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Gets the mail method used for the last SMTP send.
    ''' </summary>
    ''' -------------------------------------------------------------------------
    Public ReadOnly Property MailMethod() As String
        Get
            Return _mailMethod
        End Get
    End Property

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Send email over SMTP protocol.
    ''' </summary>
    ''' <returns><c>true</c> if mail can be send successfully, otherwise 
    '''   <c>false</c>.</returns>
    ''' -------------------------------------------------------------------------
    Private Function SendSmtpMail() As Boolean

        Dim smtpClient As Inet.SmtpClient = Nothing
        ' The account type comes from the stored settings, not from this object's properties.
        Dim userSettings As New UserSettings("EdiSettings", True, False)
        Dim isOffice365 As Boolean = userSettings.GetBoolean("OFFICE365", False)
        Dim isOutlook As Boolean = userSettings.GetBoolean("OUTLOOK", False)
        Dim isGmail As Boolean = userSettings.GetBoolean("GMAIL", False)
        ' When several flags are set, Office 365 wins over Outlook and Outlook wins over Gmail.
        If isOffice365 OrElse isOutlook OrElse isGmail Then
            If isOffice365 Then
                _mailMethod = "OFFICE375"
            ElseIf isOutlook Then
                _mailMethod = "OUTLOOK"
            ElseIf isGmail Then
                _mailMethod = "GMAIL"
            End If

            If _logger IsNot Nothing Then
                _logger.Log("MAIL METHOD", _mailMethod)
            End If
            Handler.Log(Nothing, "MAIL METHOD = " & _mailMethod)

            Return Sent_OF_OL_GM()
        Else
            _mailMethod = "SMTP"
            If _logger IsNot Nothing Then
                _logger.Log("MAIL METHOD", _mailMethod)
            End If
            Handler.Log(Nothing, "MAIL METHOD = " & _mailMethod)

            Try
                smtpClient = New Inet.SmtpClient(_server, _port)
                smtpClient.Logger = _logger
                ' Progress reports from the client go to the shared progress bar, which the
                ' Finally resets.
                smtpClient.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)

                ' Start SMTP transaction by logging in
                Main.ProgressBar.Reset()
                Main.ProgressBar.Show(1, " => " & _toEmail)

                ' Each step runs only if the previous one returned True. Only a failed logon shows
                ' a message; later failures just return False.
                If (smtpClient.LogOn(_userName, _password)) Then
                    If (smtpClient.StartMessage(_toEmail, _fromEmail, _displayName, _organisation, _subject, _body)) Then
                        ' The local file is sent under the name held in Attachment, which is also
                        ' what FileName reports.
                        If (smtpClient.AddAttachment(_fileToSend, _attachment)) Then
                            Return smtpClient.EndMessage()
                        End If
                    End If
                Else
                    Localisation.Message.ShowWarning("LoginFail", _userName, _server)
                End If

                Return False
            Catch ex As Exception
                If _logger IsNot Nothing Then
                    _logger.LogException(ex)
                End If
                Handler.Report(ex)
                If Handler.IsCritical(ex) Then
                    Throw New AppException(ex)
                End If
                Return False
            Finally
                If smtpClient IsNot Nothing Then
                    smtpClient.Dispose()
                    smtpClient = Nothing
                End If

                ' Reset progressbar
                Main.ProgressBar.Reset()
            End Try
        End If
    End Function
    ' SendSmtpMail()

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Send email over MAPI protocol.
    ''' </summary>
    ''' <returns><c>true</c> if mail can be send successfully, otherwise
    '''   <c>false</c>.</returns>
    ''' -------------------------------------------------------------------------
    Private Function SendMapiMail() As Boolean

        Dim mapiClient As MapiClient = Nothing
        Try
            ' MAPI uses neither server nor port; the mail goes through the local mail program.
            mapiClient = New MapiClient()
            mapiClient.Logger = _logger

            If mapiClient.LogOn(Me._userName, Me._password) Then
                If mapiClient.StartMessage(_toEmail, _subject, _body) Then
                    If mapiClient.AddAttachment(_fileToSend, _attachment) Then
                        Return mapiClient.EndMessage()
                    End If
                End If
            End If
            Return False

        Catch ex As Exception
            If _logger IsNot Nothing Then
                _logger.LogException(ex)
            End If
            Handler.Report(ex)
            If Handler.IsCritical(ex) Then
                Throw New AppException(ex)
            End If
            Return False
        Finally
            If mapiClient IsNot Nothing Then
                mapiClient.Dispose()
                mapiClient = Nothing
            End If
        End Try

    End Function
    ' SendMapiMail()


    '~~~~~~~~ Public Properties ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

    '---- Aborted -------------------------------------------------

    ''' <summary>
    ''' Gets whether outputting is aborted.
    ''' </summary>
    Public ReadOnly Property Aborted() As Boolean _
    Implements IOutputTarget.Aborted
        Get
            Return _aborted
        End Get
    End Property

    '---- File -------------------------------------------------

    ''' <summary>
    ''' Gets the attachment.
    ''' </summary>
    Public ReadOnly Property FileName() As String _
    Implements IOutputTarget.FileName
        Get
            ' Reports the attachment name, not the local path passed to Output.
            Return _attachment
        End Get
    End Property

    '---- Info -------------------------------------------------

    ''' <summary>
    ''' Gets the information.
    ''' </summary>
    Public ReadOnly Property Info() As String _
    Implements IOutputTarget.Info
        Get
            ' Reports the recipient with any "mailto:" prefix already removed by ToEmail.
            Return _toEmail
        End Get
    End Property

    '---- To Email -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the recipient.
    ''' </summary>
    Public Property ToEmail() As String
        Get
            Return _toEmail
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                _toEmail = Value
            Else
                If Value.ToLower( _
                    CultureInfo.InvariantCulture) _
                    .StartsWith("mailto:") Then
                    _toEmail = Value.Substring(7)
                Else
                    _toEmail = Value
                End If
            End If
        End Set
    End Property


    '---- From Email -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the sender.
    ''' </summary>
    Public Property FromEmail() As String
        Get
            Return _fromEmail
        End Get
        Set(ByVal Value As String)
            _fromEmail = Value
        End Set
    End Property


    '---- DisplayName -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the sender's display name.
    ''' </summary>
    Public Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property


    '---- Organisation -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the sender's organisation.
    ''' </summary>
    Public Property Organisation() As String
        Get
            Return _organisation
        End Get
        Set(ByVal Value As String)
            _organisation = Value
        End Set
    End Property


    '---- Attachment -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the attachment.
    ''' </summary>
    Public Property Attachment() As String
        Get
            Return _attachment
        End Get
        Set(ByVal Value As String)
            _attachment = Value
        End Set
    End Property


    '---- Logging -------------------------------------------------

    ''' <summary>
    ''' Gets or sets whether logging is enabled.
    ''' </summary>
    Public Property Logging() As Boolean
        Get
            Return _logging
        End Get
        Set(ByVal Value As Boolean)
            _logging = Value
        End Set
    End Property

    '---- Server -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the server.
    ''' </summary>
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal Value As String)
            _server = Value
        End Set
    End Property


    '---- Port -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the port.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal Value As Integer)
            _port = Value
        End Set
    End Property

    '---- Subject -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the subject.
    ''' </summary>
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal Value As String)
            _subject = Value
        End Set
    End Property


    '---- Body -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the body.
    ''' </summary>
    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal Value As String)
            _body = Value
        End Set
    End Property


    '---- UserName -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the userName.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property


    '---- Password -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the password.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

End Class
' EmailOutput
End Namespace
