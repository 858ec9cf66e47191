Imports System.IO
Imports Configuration
Imports Culture
Imports Culture.EU
Imports EH
Imports Localisation
Imports IDEP.Settings
Imports IDEP.Context


Namespace IDEP.Output
''' -----------------------------------------------------------------------------
''' Project	 : Output
''' Class	 : HttpOutput
''' <summary>
''' Represents a file that will be send to a webserver through HTTP.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class HttpOutput
    Implements IOutputTarget

    '---- Private Member Variables -------------------------------------

    ' Aborted
    Private _aborted As Boolean

    ' Remote file
    Private _remoteFileName As String

    ' Logging
    Private _logging As Boolean

    ' Url
    Private _url As Uri

    ' Username
    Private _userName As String

    ' Password
    Private _password As String

    ' File to be sent.
    Private _fileToSend As String
    ' Name of sender
    Private _email As String

    ' Logger instance.
    Private _logger As Inet.Logger

    '---- Construction -------------------------------------------------
    Public Sub New()
        MyBase.New()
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
            Return False
        End If

        ' Set remote filename if needed.
        If _remoteFileName Is Nothing OrElse _remoteFileName.Length = 0 Then
            ' Only an empty remote name is replaced, and the result stays in the field for later
            ' calls, e.g. "C:\out\decl.xml" gives "decl.xml".
            _remoteFileName = Path.GetFileName(fileName)
        End If

        ' Create logger if needed
        If _logging Then
            _logger = New Inet.Logger()
            _logger.LogFile = (Path.Combine(Path.GetDirectoryName(Handler.Instance.LogFile), "inet.txt"))
        End If

        ' Set file
        _fileToSend = fileName
        Dim conn As Inet.Connector = Nothing
        Try
            ' Unlike the e-mail and FTP paths, this connector also performs the upload, so it is
            ' passed on to PostHttp.
            conn = New Inet.Connector(_logger, Preferences.ProxyConfiguration)
            If Not conn.Connect() Then
                Return False
            End If

            Return PostHttp(conn)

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
            ' This Finally deletes the local file on every outcome after the existence check,
            ' including a failed connect.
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

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     Send file over Http protocol.
    ''' </summary>
    ''' <returns><c>true</c> if file can be send successfully, otherwise 
    '''   <c>false</c>.</returns>
    ''' -------------------------------------------------------------------------
    Private Function PostHttp(ByVal conn As Inet.Connector) As Boolean

        Try
            ' The callback is stored on the connector and also passed to UploadFile as an
            ' argument.
            conn.ProgressCallback = New Inet.Progress(AddressOf Main.ProgressBar.ShowInterrupted)

            ' Show progressbar that progress is happening.
            Main.ProgressBar.Reset()
            ' A Url of Nothing throws here; the catch below reports it and returns False.
            Main.ProgressBar.Show(1, " => " & _url.ToString())

            ' Only the last argument differs: SE passes False, every other member state passes
            ' True.
            If OverallContext.MemberState = MemberState.SE Then
                Return conn.UploadFile(_url, _fileToSend, _userName, _password, conn.ProgressCallback, _email, _remoteFileName, False)
            Else
                Return conn.UploadFile(_url, _fileToSend, _userName, _password, conn.ProgressCallback, _email, _remoteFileName, True)
            End If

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
            ' Reset progressbar
            Main.ProgressBar.Reset()
        End Try

    End Function
    ' PostHttp()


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
    ''' Gets the remote file name.
    ''' </summary>
    Public ReadOnly Property FileName() As String _
    Implements IOutputTarget.FileName
        Get
            Return _remoteFileName
        End Get
    End Property

    '---- Info -------------------------------------------------

    ''' <summary>
    ''' Gets the information.
    ''' </summary>
    Public ReadOnly Property Info() As String _
    Implements IOutputTarget.Info
        Get
            ' Returns Nothing rather than throwing when no URL has been set.
            If _url Is Nothing Then
                Return Nothing
            Else
                Return _url.ToString()
            End If
        End Get
    End Property


    '---- Url --------------------------------------------------------

    ''' <summary>
    ''' Gets or sets the remote URL.
    ''' </summary>
    Public Property Url() As Uri
        Get
            Return _url
        End Get
        Set(ByVal Value As Uri)
            _url = Value
        End Set
    End Property

    '---- Email --------------------------------------------------------

    ''' <summary>
    ''' Gets or sets name of the sender.
    ''' </summary>
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            ' The value is passed to UploadFile as the sender's name.
            _email = Value
        End Set
    End Property

    '---- Remote FileName -------------------------------------------------

    ''' <summary>
    ''' Gets or sets the remote filename.
    ''' </summary>
    Public Property RemoteFileName() As String
        Get
            Return _remoteFileName
        End Get
        Set(ByVal Value As String)
            _remoteFileName = Value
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
' HttpOutput
End Namespace
