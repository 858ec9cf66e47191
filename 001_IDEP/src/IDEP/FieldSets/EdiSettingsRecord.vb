
' Holds the delivery settings for e-mail, FTP, proxy and post as validated fields in one influence
' group. It loads them from per-user settings, takes its defaults from the member state's
' inet.xml, and saves them back with every password encrypted. SetupFields creates only the fields
' of the channels enabled in the overall context, and AssignInfluenceLists links each mode toggle
' to the fields it affects. The nested validators then recompute each field's mandatory state and
' preset values from AutoEmail, SMTP, MAPI, authentication and the three provider options. The
' constructor must run SetupFields before AssignInfluenceLists. OnLoadDataRow and Upgrade both
' apply the Restore*Defaults methods before reading stored values, and Upgrade ends by calling
' OnSaveDataRow, which writes the registry values into the user settings.
Namespace IDEP.FieldSets
Public Class EdiSettingsRecord
   Inherits Validation.InfluenceGroup

#Region "ADD new properties for MS and GMAIL settings"
   ''' <summary>
   ''' Read-only auto-properties: SetupFields assigns them through their _Office365, _Outlook and
   ''' _Gmail backing fields, and they stay Nothing unless official output by e-mail is enabled.
   ''' </summary>
   Public ReadOnly Property Office365 As Validation.BooleanField
   Public ReadOnly Property Outlook As Validation.BooleanField
   Public ReadOnly Property Gmail As Validation.BooleanField

   ''' <summary>True when one of the Office365, Outlook or Gmail options is selected.</summary>
   Public ReadOnly Property Trio As Boolean
      Get
         ' Each flag is null-checked because the three fields exist only when e-mail output is
         ' official; with none created the result is False rather than an exception.
         Return (Me._Office365 IsNot Nothing AndAlso Me._Office365.Value) OrElse _
          (Me._Outlook IsNot Nothing AndAlso Me._Outlook.Value) OrElse _
          (Me._Gmail IsNot Nothing AndAlso Me._Gmail.Value)
      End Get
   End Property

   ''' <summary>
   ''' All three provider presets share the same port. valPortNumber and RestoreEmailDefaults copy
   ''' the matching one into the e-mail port field when its flag is on.
   ''' </summary>
   Public Const Office365Port As Integer = 587
   Public Const OutlookPort As Integer = 587
   Public Const GmailPort As Integer = 587

   'https://support.microsoft.com/en-us/office/pop-imap-and-smtp-settings-for-outlook-com-d088b986-291d-42b8-9564-9c414e2aa040
   Public Const Office365Server As String = "smtp.office365.com"
   ''' <summary>
   ''' Host names that valServer and RestoreEmailDefaults write into the server field; both test
   ''' Office365, then Outlook, then Gmail, so the first flag that is on wins.
   ''' </summary>
   Public Const OutlookServer As String = "smtp-mail.outlook.com"
   Public Const GmailServer As String = "smtp.gmail.com"

   ''' <summary>
   ''' Fallback values returned by the three access-link properties when the localisation resources
   ''' have no entry.
   ''' </summary>
   Private _OFFICE365_ACCESS_PASSWORD_LINK As String = "https://www.office.com"
   Private _OUTLOOK_ACCESS_PASSWORD_LINK As String = "https://account.live.com/proofs/AppPassword"
   Private _GMAIL_ACCESS_PASSWORD_LINK As String = "https://myaccount.google.com/apppasswords"


   Public ReadOnly Property Office365AccessLink As String
      Get
         ' The lookup skips the resource manager's own fallback, so Nothing means no entry and the
         ' built-in value is returned; an empty string found in the resources is returned as it
         ' is, because only Nothing triggers the fallback.
         Dim value = Localisation.ResourceManager.GetCaptionWithoutFallback("Office365AccessLink", "Link")
         If value Is Nothing Then
            Return ( _OFFICE365_ACCESS_PASSWORD_LINK)
         End If
         Return (value)
      End Get
   End Property

   Public ReadOnly Property OutlookAccessLink As String
      Get
         ' Same lookup and fallback rule as Office365AccessLink, keyed by OutlookAccessLink.
         Dim value = Localisation.ResourceManager.GetCaptionWithoutFallback("OutlookAccessLink", "Link")
         If value Is Nothing Then
            Return ( _OUTLOOK_ACCESS_PASSWORD_LINK)
         End If
         Return (value)
      End Get
   End Property

   Public ReadOnly Property GmailAccessLink As String
      Get
         ' Same lookup and fallback rule, keyed by GmailAccessLink.
         Dim value = Localisation.ResourceManager.GetCaptionWithoutFallback("GmailAccessLink", "Link")
         If value Is Nothing Then
            Return ( _GMAIL_ACCESS_PASSWORD_LINK)
         End If
         Return (value)
      End Get
   End Property
#End Region

#Region "Ctor"
   ''' <summary>
   ''' The fields must exist before AssignInfluenceLists wires them together. The two settings
   ''' stores are created last: SetupFields doesn't read them, but OnLoadDataRow,
   ''' RestoreEmailDefaults, RestoreFtpDefaults and ComputeEmailAddress all depend on them.
   ''' </summary>
   Public Sub New()
      MyBase.New("EdiSettings")
      Me.SetupFields()
      Me.AssignInfluenceLists()
      ' _settings holds the per-user values under the EdiSettings section; _inetSettings reads the
      ' member state's inet.xml, which supplies defaults and the fallback contact address.
      _settings = New Configuration.UserSettings("EdiSettings", True, False)
      _inetSettings = New Configuration.XmlSettings("Inet", Deployment.MemberStateFile("inet.xml"))
   End Sub
#End Region

#Region "Properties (static)"
   ''' <summary>Returns S = SMTP, 3 = MS OFFICE365, O = OUTLOOK, G = GMAIL, X = unknown selection, Q = error.</summary>
   Public Shared ReadOnly Property OutputMethod As Char
      Get
         ' A new settings reader is opened on each call, so the result reflects what was last
         ' saved, not unsaved edits held by an instance. Flags are tested in a fixed order: with
         ' Smtp and GMAIL both stored as true the result is S.
         Try
            Dim SettingsUpdate = New Configuration.UserSettings("EdiSettings", True, False)
            If SettingsUpdate.GetBoolean("Smtp") Then Return ("S"c)
            If SettingsUpdate.GetBoolean("OFFICE365") Then Return ("3"c)
            If SettingsUpdate.GetBoolean("OUTLOOK") Then Return ("O"c)
            If SettingsUpdate.GetBoolean("GMAIL") Then Return ("G"c)
            Return ("X"c)
         Catch ex As Exception
            ' Non-critical failures are logged and reported as Q instead of propagating; critical
            ' ones are logged and then rethrown.
            EH.Handler.Log(ex)
            If EH.Handler.IsCritical(ex) Then
               Throw
            End If
            Return ("Q"c)
         End Try
      End Get
   End Property
#End Region

   ''' <summary>
   ''' Adds nothing to the base disposal; the settings readers aren't released here.
   ''' </summary>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      MyBase.Dispose(disposing)
   End Sub

#Region "OnLoadDataRow, OnSaveDataRow"
   ''' <summary>Fetches the current settings (See C0 Inet.vb).</summary>
   Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
      ' Each section is loaded only for a channel enabled in the overall context, the same flags
      ' under which SetupFields created that channel's fields; touching them otherwise would
      ' dereference Nothing.
      If IDEP.Context.OverallContext.OfficialByEmail Then
         'inet.config user settings
         Me._autoEmail.Value = _settings.GetBoolean("AutoEmail", IDEP.Context.OverallContext.DefaultAutoEmail)
         ' AutoEmail is read first and the defaults are applied before the stored values, so each
         ' later read that takes the current value as fallback keeps the default when its key is
         ' absent. The provider branch of RestoreEmailDefaults sees the provider flags as they
         ' stand before the reads further down.
         Me.RestoreEmailDefaults(False)         'set default for blank fields

         ' DisplayName, EmailUserName, EmailLogging and Authentication are read without a fallback
         ' argument, so whatever the reader returns replaces the value RestoreEmailDefaults set.
         Me._displayName.Value = _settings.GetString("DisplayName")
         ' Passwords are stored encrypted: they are decrypted here and encrypted again by
         ' OnSaveDataRow.
         Me._emailPassword.Value = Encryption.Utility.DecryptPassword(_settings.GetString("EmailPassword"))
         ' The current port, either the inet.xml value or 25 as set by RestoreEmailDefaults, is
         ' converted to Integer to serve as the fallback.
         Me._emailPortNumber.Value = _settings.GetInteger("EmailPortNumber", Convert.ToInt32(Me._emailPortNumber.Value, Globalization.CultureInfo.InvariantCulture))
         Me._emailServer.Value = _settings.GetString("EmailServer", Me._emailServer.Value)
         Me._emailUserName.Value = _settings.GetString("EmailUserName")
         Me._fromEmail.Value = _settings.GetString("FromEmail", Me._fromEmail.Value)
         ' Compression, Mapi, Message and Subject may not exist, depending on context flags and on
         ' the registry check in SetupFields, hence the checks.
         If (Me._compression IsNot Nothing) Then
            Me._compression.Value = _settings.GetBoolean("Compression", Me._compression.Value)
         End If
         Me._emailLogging.Value = _settings.GetBoolean("EmailLogging")
         If (Me._mapi IsNot Nothing) Then
            Me._mapi.Value = _settings.GetBoolean("Mapi", Me._mapi.Value)
         End If
         Me._smtp.Value = _settings.GetBoolean("Smtp", Me._smtp.Value)

         'GMAIL etc
         Me._Office365.Value = _settings.GetBoolean("OFFICE365", Me._Office365.Value)
         Me._Outlook.Value = _settings.GetBoolean("OUTLOOK", Me._Outlook.Value)
         Me._Gmail.Value = _settings.GetBoolean("GMAIL", Me._Gmail.Value)

         Me._authentication.Value = _settings.GetBoolean("Authentication")
         If (Me._message IsNot Nothing) Then
            Me._message.Value = _settings.GetString("Message")
         End If
         If (Me._subject IsNot Nothing) Then
            Me._subject.Value = _settings.GetString("Subject")
         End If
      End If

      ' FTP server and port come only from inet.xml through RestoreFtpDefaults; the password, user
      ' name, logging and batch choice are then overridden from the user settings.
      If IDEP.Context.OverallContext.OfficialByFtp Then
         Me.RestoreFtpDefaults()   'set default for blank fields
         Me._ftpPassword.Value = Encryption.Utility.DecryptPassword(_settings.GetString("FtpPassword", Me._ftpPassword.Value))
         Me._ftpUserName.Value = _settings.GetString("FtpUserName", Me._ftpUserName.Value)
         Me._ftpLogging.Value = _settings.GetBoolean("FtpLogging")

         If (Me._ftpBatch IsNot Nothing) Then
            Me._ftpBatch.Value = _settings.GetBoolean("FtpBatch")
         End If
      End If

      'Proxy settings (personalised).
      Dim proxySettings As Inet.ProxyConfiguration = IDEP.Settings.Preferences.ProxyConfiguration
      ' Proxy values come from the personal preferences rather than _settings and are loaded
      ' whatever channels are active; the address is copied only when one is set.
      If (proxySettings.Address IsNot Nothing) Then
         Me._proxyAddress.Value = proxySettings.Address.ToString()
      End If
      Me._proxyUsername.Value = proxySettings.UserName
      Me._proxyPassword.Value = proxySettings.Password
      Me._proxyDomain.Value = proxySettings.Domain

      ' Post logging defaults to on when no value is stored, unlike e-mail and FTP logging.
      If IDEP.Context.OverallContext.OfficialByPost Then
         Me._postUsername.Value = _settings.GetString("PostUserName", Me._postUsername.Value)
         Me._postPassword.Value = Encryption.Utility.DecryptPassword(_settings.GetString("PostPassword", Me._postPassword.Value))
         Me._postLogging.Value = _settings.GetBoolean("PostLogging", True)

         ' For member state SE: when the context supplies a post URL user name, both credential
         ' fields are hidden; otherwise a blank user name or password is filled with a fixed
         ' value.
         If IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
            If IDEP.Context.OverallContext.PostUrlUserName <> String.Empty Then
               Me._postUsername.Visible = False
            ElseIf Me._postUsername.Value Is Nothing OrElse Me._postUsername.Value.Length = 0 Then
               Me._postUsername.Value = "IDEP"
            End If

            If IDEP.Context.OverallContext.PostUrlUserName <> String.Empty Then
               Me._postPassword.Visible = False
            ElseIf Me._postPassword.Value Is Nothing OrElse Me._postPassword.Value.Length = 0 Then
               Me._postPassword.Value = "IDEP"
            End If
         End If
      End If
      ' Marks the freshly loaded values as unchanged, so loading alone doesn't count as an edit.
      Me.HasChanges = False

      Return True

   End Function

   ''' <summary>
   ''' Returns True at once when the whole group validates; otherwise only one channel's fields are
   ''' checked. Errors confined to proxy or post fields, or to the channel not asked for, still give
   ''' True. With email True but e-mail output not official, nothing is checked and the result is
   ''' True.
   ''' </summary>
   Public Function FieldsAreValid(ByVal email As Boolean) As Boolean
      If Me.IsValid Then Return True
      If email Then
         If IDEP.Context.OverallContext.OfficialByEmail Then
            If Not Me._displayName.IsValid Then Return False
            If Not Me._emailPassword.IsValid Then Return False
            If Not Me._emailPortNumber.IsValid Then Return False
            If Not Me._emailServer.IsValid Then Return False
            If Not Me._emailUserName.IsValid Then Return False
            If Not Me._fromEmail.IsValid Then Return False
            If (Me._message IsNot Nothing) AndAlso (Not Me._message.IsValid) Then Return False
            If (Me._subject IsNot Nothing) AndAlso (Not Me._subject.IsValid) Then Return False
         End If

      ElseIf IDEP.Context.OverallContext.OfficialByFtp Then
         ' FTP server and port are disabled for editing but still checked, because their inet.xml
         ' values can be blank or invalid.
         If Not Me._ftpPassword.IsValid Then Return False
         If Not Me._ftpPortNumber.IsValid Then Return False
         If Not Me._ftpServer.IsValid Then Return False
         If Not Me._ftpUserName.IsValid Then Return False

      End If
      Return True
   End Function

   ''' <summary>Sets the new settings (See C0 Inet.vb). EdiSetup.SaveEdiSettings</summary>
   Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
      ' Mirrors OnLoadDataRow key for key, so renaming a key here means renaming it there too. The
      ' row argument is never read, which lets Upgrade call this with Nothing.
      If IDEP.Context.OverallContext.OfficialByEmail Then
         'inet.xml settings
         _settings.Save("DisplayName", Me._displayName.Value)
         ' Only the encrypted form of each password reaches the settings store.
         _settings.Save("EmailPassword", Encryption.Utility.EncryptPassword(Me._emailPassword.Value))
         _settings.Save("EmailPortNumber", Me._emailPortNumber.Value)
         _settings.Save("EmailServer", Me._emailServer.Value)
         _settings.Save("EmailUserName", Me._emailUserName.Value)
         _settings.Save("FromEmail", Me._fromEmail.Value)
         If (Me._compression IsNot Nothing) Then
            _settings.Save("Compression", Me._compression.Value)
         End If
         If (Me._message IsNot Nothing) Then
            _settings.Save("Message", Me._message.Value)
         End If
         If (Me._subject IsNot Nothing) Then
            _settings.Save("Subject", Me._subject.Value)
         End If
         _settings.Save("EmailLogging", Me._emailLogging.Value)
         _settings.Save("AutoEmail", Me._autoEmail.Value)    'Enable or disable Email.

         ' When the MAPI option doesn't exist, Mapi is stored as False; a later load then reads
         ' False instead of keeping the field's current value.
         _settings.Save("Mapi", ((Me._mapi IsNot Nothing) AndAlso Me._mapi.Value))
         _settings.Save("Smtp", Me._smtp.Value)
         _settings.Save("OFFICE365", Me._Office365.Value)
         _settings.Save("OUTLOOK", Me._Outlook.Value)
         _settings.Save("GMAIL", Me._Gmail.Value)

         _settings.Save("Authentication", Me._authentication.Value)
      End If

      ' FTP server and port aren't saved; RestoreFtpDefaults always takes them from inet.xml.
      If IDEP.Context.OverallContext.OfficialByFtp Then
         _settings.Save("FtpPassword", Encryption.Utility.EncryptPassword(Me._ftpPassword.Value))
         _settings.Save("FtpUserName", Me._ftpUserName.Value)
         _settings.Save("FtpLogging", Me._ftpLogging.Value)
         If (Me._ftpBatch IsNot Nothing) Then
            _settings.Save("FtpBatch", Me._ftpBatch.Value)
         End If
      End If

      'Proxy settings.
      IDEP.Settings.Preferences.ProxyConfiguration = New Inet.ProxyConfiguration(Me._proxyAddress.Value, _
       Me._proxyUsername.Value, Me._proxyPassword.Value, Me._proxyDomain.Value)

      ' The proxy configuration above is written on every save, whatever channels are active. Post
      ' settings follow the same rule of encrypting the password before storing it.
      If IDEP.Context.OverallContext.OfficialByPost Then
         _settings.Save("PostUserName", Me._postUsername.Value)
         _settings.Save("PostPassword", Encryption.Utility.EncryptPassword(Me._postPassword.Value))
         _settings.Save("PostLogging", Me._postLogging.Value)
      End If
      ' Resetting HasChanges after writing lets callers tell unsaved edits from the saved state.
      Me.HasChanges = False
      Return True
   End Function
#End Region

#Region "Setup fields and influences"
   ''' <summary>Sets domain masks and enities</summary>
   Private Sub SetupFields()

      ' MAPI counts as available when either the Mapi or the MAPIX value under the messaging
      ' subsystem key reads exactly "1"; only then is the MAPI option created, so _mapi can be
      ' Nothing even with e-mail enabled.
      If IDEP.Context.OverallContext.OfficialByEmail Then
         Dim EmailUsesMapi As Boolean = "1".Equals(Configuration.RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Microsoft\Windows Messaging Subsystem", "Mapi"))
         If Not EmailUsesMapi Then
            EmailUsesMapi = "1".Equals(Configuration.RegistryUtility.GetStringFromLocalMachine("SOFTWARE\Microsoft\Windows Messaging Subsystem", "MAPIX"))
         End If
         ' Default value of the mail clients key, exposed unchanged through MailClient.
         Me._mailClient = Configuration.RegistryUtility.GetDefaultValueFromLocalMachine("SOFTWARE\Clients\Mail")
         Me._displayName = New Validation.TextField("DisplayName", Me)
         Me._emailAddress = New Validation.TextField("EmailAddress", Me)
         Me._emailPassword = New Validation.TextField("EmailPassword", Me)
         Me._emailPortNumber = New Validation.NumberField("EmailPortNumber", Me)
         Me._emailServer = New Validation.TextField("EmailServer", Me)
         Me._emailUserName = New Validation.TextField("EmailUserName", Me)
         Me._fromEmail = New Validation.TextField("FromEmail", Me)
         If IDEP.Context.OverallContext.MessageEnabled Then
            Me._message = New Validation.TextField("Message", Me)
         End If
         If IDEP.Context.OverallContext.SubjectEnabled Then
            Me._subject = New Validation.TextField("Subject", Me)
         End If

         ' Each validator reads this group back through field.InfluenceGroup, so the mandatory
         ' state and values of these fields follow the delivery choice whenever they are
         ' evaluated.
         Me._emailAddress.Validator = New valAutoEmail
         Me._fromEmail.Validator = New valSMTP

         Me._emailServer.Validator = New valServer

         Me._emailPortNumber.Validator = New valPortNumber
         ' Five characters hold any port number up to 65535.
         Me._emailPortNumber.MaxLength = 5

         ' User name and password share one validator, so they become mandatory together.
         Me._emailUserName.Validator = New valAuthentication
         Me._emailPassword.Validator = New valAuthentication
         Me._emailPassword.Mask = "*"
         Me._emailPassword.MaxLength = 100

         Me._autoEmail = New Validation.BooleanField("AutoEmail", Me)

         If EmailUsesMapi Then
            Me._mapi = New Validation.BooleanField("MAPI", Me)
         End If
         ' SMTP and the three provider options are separate flags. EmailMethod, OutputMethod and
         ' the validators each test them in a fixed order, so when several are on, the first in
         ' that order decides.
         Me._smtp = New Validation.BooleanField("SMTP", Me)

         'GMAIL etc. boolean fields
         Me._Office365 = New Validation.BooleanField("OFFICE365", Me)
         Me._Outlook = New Validation.BooleanField("OUTLOOK", Me)
         Me._Gmail = New Validation.BooleanField("GMAIL", Me)

         Me._authentication = New Validation.BooleanField("Authentication", Me)

         Me._authentication.Validator = New valAuthenticationOption

         Me._emailLogging = New Validation.BooleanField("EmailLogging", Me)

         ' Compression is offered only when the UseCompression bitmap has the Email bit; a value
         ' combining Email with other bits passes, one without Email doesn't.
         If (IDEP.Context.OverallContext.UseCompression And IDEP.Types.OutputBitmap.Email) = IDEP.Types.OutputBitmap.Email Then
            Me._compression = New Validation.BooleanField("Compression", Me)
         End If
      End If

      If IDEP.Context.OverallContext.OfficialByFtp Then
         Me._ftpPassword = New Validation.TextField("FtpPassword", Me)
         Me._ftpPortNumber = New Validation.NumberField("FtpPortNumber", Me)
         Me._ftpServer = New Validation.TextField("FtpServer", Me)
         Me._ftpUserName = New Validation.TextField("FtpUserName", Me)

         ' Server and port can't be edited by the user; RestoreFtpDefaults fills them from
         ' inet.xml.
         Me._ftpServer.Enabled = False
         Me._ftpPortNumber.Enabled = False

         Me._ftpPassword.Mask = "*"    'Mandatory moved to evaluate()
         Me._ftpPassword.MaxLength = 24
         Me._ftpServer.Mandatory = True
         Me._ftpPortNumber.Mandatory = True
         Me._ftpPortNumber.MaxLength = 5
         Me._ftpPortNumber.Validator = New valPortNumber
         Me._ftpLogging = New Validation.BooleanField("FtpLogging", Me)
         ' The batch option exists only when FTP.bat is present in the deployment folder, so
         ' _ftpBatch may be Nothing even with FTP enabled.
         If System.IO.File.Exists(Deployment.Deploy("FTP.bat")) Then
            Me._ftpBatch = New Validation.BooleanField("UseFTPBAT", Me)
         End If
      End If
      ' Proxy fields are created in every configuration, unlike the channel fields above.
      Me._proxyAddress = New Validation.TextField("ProxyAddress", Me)
      Me._proxyAddress.Validator = New valProxyAddress
      Me._proxyUsername = New Validation.TextField("ProxyUsername", Me)
      Me._proxyPassword = New Validation.TextField("ProxyPassword", Me)
      Me._proxyPassword.Mask = "*"
      Me._proxyPassword.MaxLength = 24
      Me._proxyDomain = New Validation.TextField("ProxyDomain", Me)

      'TPD
      If IDEP.Context.OverallContext.OfficialByPost Then
         ' Post credentials are masked like the other passwords and limited to 24 characters.
         Me._postUsername = New Validation.TextField("PostUsername", Me)
         Me._postPassword = New Validation.TextField("PostPassword", Me)
         Me._postPassword.Mask = "*"
         Me._postPassword.MaxLength = 24
         Me._postLogging = New Validation.BooleanField("PostLogging", Me)
      End If

   End Sub
#End Region

#Region "Influences"
   Private Sub AssignInfluenceLists()
      ' Each call registers the listed fields as influenced by the first one. The validators check
      ' IsInfluencedBy against these lists before copying a preset or restoring an original value,
      ' so a field left out of a list is never changed by that toggle.
      Validation.Utility.AssignInfluenceList(Me._autoEmail, New Validation.AnyField() _
       {Me._emailAddress, Me._emailUserName, Me._fromEmail, Me._emailServer, Me._emailPortNumber, Me._mapi, _
       Me._smtp, Me._Office365, Me._Outlook, Me._Gmail, Me._authentication, Me._compression})

      ' SMTP, MAPI and each provider option influence the same four fields: authentication,
      ' sender, server and port.
      Validation.Utility.AssignInfluenceList(Me._mapi, New Validation.AnyField() {Me._authentication, Me._fromEmail, Me._emailServer, Me._emailPortNumber})
      Validation.Utility.AssignInfluenceList(Me._smtp, New Validation.AnyField() {Me._authentication, Me._fromEmail, Me._emailServer, Me._emailPortNumber})

      'GMAIL etc - advanced influences (server + port settings for Office365, Outlook, GMAIL)
      Validation.Utility.AssignInfluenceList(Me._Office365, New Validation.AnyField() {Me._authentication, Me._fromEmail, Me._emailServer, Me._emailPortNumber})
      Validation.Utility.AssignInfluenceList(Me._Outlook, New Validation.AnyField() {Me._authentication, Me._fromEmail, Me._emailServer, Me._emailPortNumber})
      Validation.Utility.AssignInfluenceList(Me._Gmail, New Validation.AnyField() {Me._authentication, Me._fromEmail, Me._emailServer, Me._emailPortNumber})


      ' Authentication drives only the credential fields, which valAuthentication makes mandatory.
      Validation.Utility.AssignInfluenceList(Me._authentication, New Validation.AnyField() {Me._emailUserName, Me._emailPassword})
   End Sub

   ''' <summary>Returns the contact email address of the collecting centre of the given recipient.</summary>
   Public Function ComputeEmailAddress(ByVal recipient As String) As String
      ' Fallback order for the recipient: the given one, then the TPD recipient when TPD is
      ' active (the current PSI's with UsePsiRecipient) or else the current PSI's, then the first
      ' collecting centre. For the address: that centre's contact e-mail,
      ' then Email/Address from inet.xml.
      If (recipient Is Nothing) OrElse (recipient.Length = 0) Then
         ' Example: with TPD active, a TpdRecipient setting of A, both UsePsiRecipient flags on
         ' and a current PSI recipient of B, the recipient becomes B; with either flag off it
         ' stays A.
         Dim psiRecipient As String = Nothing
         If IDEP.Context.PsiContext.IsPresent Then psiRecipient = IDEP.Context.PsiContext.Current.Recipient
         If IDEP.Context.OverallContext.TpdActive Then
            recipient = IDEP.Context.OverallContext.LocalSetting("TpdRecipient")
            If IDEP.Context.OverallContext.AllowUsePsiRecipient AndAlso IDEP.Context.OverallContext.UsePsiRecipient AndAlso Not String.IsNullOrEmpty(psiRecipient) Then
               recipient = psiRecipient
            End If
         Else
            recipient = psiRecipient
         End If
      End If
      ' If it is still empty after those fallbacks, for instance with no PSI and TPD inactive, the
      ' first collecting centre in the cache is used.
      If (recipient Is Nothing) OrElse (recipient.Length = 0) Then
         recipient = IDEP.Context.OverallContext.CcCollectionCentres.GetByIndex(0).Key
      End If
      Dim address As String = Nothing
      If (recipient IsNot Nothing) Then
         ' An unknown recipient yields no cache item, so the address falls through to inet.xml.
         Dim item As Caching.CacheItem = IDEP.Context.OverallContext.CcCollectionCentres.Item(recipient)
         If (item IsNot Nothing) Then
            address = CType(item.Obj, CacheObjects.CollectingCentreObject).ContactEmail
         End If
      End If
      If (address Is Nothing) OrElse (address.Length = 0) Then
         ' This final fallback reads Address from the Email section of inet.xml.
         address = Me._inetSettings.GetString("Email", "Address")
      End If
      Return address
   End Function

   ''' <summary>
   ''' Resets the e-mail fields to deployment defaults. interactive only decides whether MAPI is
   ''' switched on: a reset with True keeps the current MAPI choice, while OnLoadDataRow and Upgrade
   ''' pass False and select it.
   ''' </summary>
   Public Sub RestoreEmailDefaults(ByVal interactive As Boolean)
      If (Me._compression IsNot Nothing) Then
         Me._compression.Value = True
      End If
      Me._emailAddress.Value = Me.ComputeEmailAddress(Nothing)
      Dim server As String = Me._inetSettings.GetString("Email", "Server")

      ' A blank server in inet.xml leaves the current server value unchanged.
      If (server IsNot Nothing) AndAlso (server.Length > 0) Then
         Me._emailServer.Value = server
      End If

      Dim port As Integer = Me._inetSettings.GetInteger("Email", "Port")
      ' A missing or non-positive port falls back to 25: Port 0 gives 25, Port 2525 gives 2525.
      If port > 0 Then
         Me._emailPortNumber.Value = port
      Else
         Me._emailPortNumber.Value = 25D
      End If
      Dim from As String = Nothing
      ' The sender defaults to the TPD contact e-mail when TPD is active, otherwise to the current
      ' PSI's contact; an empty result leaves FromEmail as it was.
      If IDEP.Context.OverallContext.TpdActive Then
         from = IDEP.Context.OverallContext.LocalSetting("TpdContactEmail")
      ElseIf IDEP.Context.PsiContext.IsPresent Then
         from = IDEP.Context.PsiContext.Current.ContactEmail
      End If
      If (from IsNot Nothing) AndAlso (from.Length > 0) Then
         Me._fromEmail.Value = from
      End If
      ' Authentication and logging are switched off here; a provider option below switches
      ' authentication back on.
      Me._authentication.Value = False
      Me._emailLogging.Value = False
      If (Me._mapi IsNot Nothing) AndAlso (Not interactive) Then
         Me._mapi.Value = True
      End If

      'GMAIL etc.
      If (Me._Office365.Value) Then
         ' A provider preset overrides the server and port taken from inet.xml, with Office365
         ' checked first, then Outlook, then Gmail.
         Me._emailPortNumber.Value = Office365Port
         Me._emailServer.Value = Office365Server
         Me._authentication.Value = True
      ElseIf (Me._Outlook.Value) Then
         Me._emailPortNumber.Value = OutlookPort
         Me._emailServer.Value = OutlookServer
         Me._authentication.Value = True
      ElseIf (Me._Gmail.Value) Then
         Me._emailPortNumber.Value = GmailPort
         Me._emailServer.Value = GmailServer
         Me._authentication.Value = True
      End If


   End Sub

   ''' <summary>
   ''' Takes every FTP value from the Ftp section of inet.xml and decrypts the password there. The
   ''' port falls back to 21 when it is missing or non-positive, and logging and the batch option
   ''' are reset to off.
   ''' </summary>
   Private Sub RestoreFtpDefaults()
      Me._ftpUserName.Value = Me._inetSettings.GetString("Ftp", "Username")
      Me._ftpPassword.Value = Encryption.Utility.DecryptPassword(Me._inetSettings.GetString("Ftp", "Password"))
      Me._ftpServer.Value = Me._inetSettings.GetString("Ftp", "Server")
      Dim port As Integer = Me._inetSettings.GetInteger("Ftp", "Port")
      If port > 0 Then
         Me._ftpPortNumber.Value = port
      Else
         Me._ftpPortNumber.Value = 21D
      End If
      Me._ftpLogging.Value = False
      If (Me._ftpBatch IsNot Nothing) Then
         Me._ftpBatch.Value = False
      End If
   End Sub
#End Region

#Region "Email/ftp/postal box settings"
   ''' <summary>Uses XmlSettings for OVERVIEW, Inet.vb uses SettingsSettings for USERinstances</summary>
   Public ReadOnly Property InetSettings As Configuration.XmlSettings
      Get
         ' Returns the inet.xml reader created in the constructor, the same instance that supplies
         ' the defaults.
         Return Me._inetSettings
      End Get
   End Property

   ''' <summary>
   ''' False when e-mail isn't an official channel and True when AutoEmail is off. Otherwise SMTP
   ''' needs a valid server, port and sender, a provider option needs only server and port, and
   ''' authentication adds the credentials. Example: Gmail on, authentication on and an empty
   ''' password give False.
   ''' </summary>
   Public ReadOnly Property EmailIsConfigured As Boolean
      Get
         If Not IDEP.Context.OverallContext.OfficialByEmail Then Return (False)
         If Not Me._autoEmail.Value Then Return (True)
         If Me._smtp.Value Then
            If Not Me._emailServer.IsValid Then Return False
            If Not Me._emailPortNumber.IsValid Then Return False
            If Not Me._fromEmail.IsValid Then Return False

         ElseIf Me.Trio Then      'cf. Office365 , Outlook, Gmail
            If Not Me._emailServer.IsValid Then Return False
            If Not Me._emailPortNumber.IsValid Then Return False

         End If
         ' Applies to every method, MAPI included, whenever authentication is on.
         If Me._authentication.Value Then
            If Not Me._emailUserName.IsValid Then Return False
            If Not Me._emailPassword.IsValid Then Return False
         End If
         Return (True)
      End Get
   End Property

   ''' <summary>
   ''' All four FTP fields must validate; the server and port can fail here even though the user
   ''' can't edit them.
   ''' </summary>
   Public ReadOnly Property FtpIsConfigured As Boolean
      Get
         If Not IDEP.Context.OverallContext.OfficialByFtp Then Return (False)
         If Not Me._ftpServer.IsValid Then Return (False)
         If Not Me._ftpPortNumber.IsValid Then Return (False)
         If Not Me._ftpUserName.IsValid Then Return (False)
         If Not Me._ftpPassword.IsValid Then Return (False)
         Return (True)
      End Get
   End Property

   ''' <summary>
   ''' Returns Nothing when e-mail isn't official, because _emailAddress is never created then.
   ''' </summary>
   Public ReadOnly Property OfficialEmailAddress As String
      Get
         If IDEP.Context.OverallContext.OfficialByEmail Then
            Return (Me._emailAddress.Value)
         End If
         Return Nothing
      End Get
   End Property
#End Region

#Region "Validation: property overview"
   ''' <summary>Printing back a message to the end-user to inform him/her about the collecting centre email address of the concerned caseNo.</summary>
   Public ReadOnly Property EmailAddress As Validation.TextField
      Get
         Return Me._emailAddress
      End Get
   End Property

   Public ReadOnly Property DisplayName As Validation.TextField
      Get
         Return Me._displayName
      End Get
   End Property

   Public ReadOnly Property EmailPassword As Validation.TextField
      Get
         Return Me._emailPassword
      End Get
   End Property

   Public ReadOnly Property EmailPortNumber As Validation.NumberField
      Get
         Return Me._emailPortNumber
      End Get
   End Property

   Public ReadOnly Property EmailServer As Validation.TextField
      Get
         Return Me._emailServer
      End Get
   End Property

   Public ReadOnly Property EmailUserName As Validation.TextField
      Get
         Return Me._emailUserName
      End Get
   End Property

   Public ReadOnly Property FromEmail As Validation.TextField
      Get
         Return Me._fromEmail
      End Get
   End Property

   Public ReadOnly Property FtpPassword As Validation.TextField
      Get
         Return Me._ftpPassword
      End Get
   End Property

   Public ReadOnly Property FtpPortNumber As Validation.NumberField
      Get
         Return Me._ftpPortNumber
      End Get
   End Property

   Public ReadOnly Property FtpServer As Validation.TextField
      Get
         Return Me._ftpServer
      End Get
   End Property

   Public ReadOnly Property FtpUserName As Validation.TextField
      Get
         Return Me._ftpUserName
      End Get
   End Property

   Public ReadOnly Property Message As Validation.TextField
      Get
         ' Nothing unless MessageEnabled was set when the fields were created.
         Return Me._message
      End Get
   End Property

   Public ReadOnly Property Subject As Validation.TextField
      Get
         ' Nothing unless SubjectEnabled was set when the fields were created.
         Return Me._subject
      End Get
   End Property

   Public ReadOnly Property AutoEmail As Validation.BooleanField
      Get
         Return Me._autoEmail
      End Get
   End Property

   Public ReadOnly Property Mapi As Validation.BooleanField
      Get
         ' Nothing when MAPI wasn't detected in the registry, so callers must check before reading
         ' Value.
         Return Me._mapi
      End Get
   End Property

   Public ReadOnly Property Smtp As Validation.BooleanField
      Get
         Return Me._smtp
      End Get
   End Property

   Public ReadOnly Property Authentication As Validation.BooleanField
      Get
         Return Me._authentication
      End Get
   End Property

   Public ReadOnly Property EmailLogging As Validation.BooleanField
      Get
         Return Me._emailLogging
      End Get
   End Property

   Public ReadOnly Property Compression As Validation.BooleanField
      Get
         ' Nothing unless the compression bitmap includes e-mail.
         Return Me._compression
      End Get
   End Property
   Public ReadOnly Property FtpLogging As Validation.BooleanField
      Get
         Return Me._ftpLogging
      End Get
   End Property
   Public ReadOnly Property FtpBatch As Validation.BooleanField
      Get
         ' Nothing unless FTP.bat was present when the fields were created.
         Return Me._ftpBatch
      End Get
   End Property

   ''' <summary>Is stored in the local registry string.</summary>
   Public ReadOnly Property MailClient As String
      Get
         ' Nothing unless e-mail output is official, since SetupFields reads the registry only
         ' then.
         Return Me._mailClient
      End Get
   End Property

   ''' <summary>
   ''' A missing AutoEmail field means e-mail isn't official and gives None. SMTP and the provider
   ''' options outrank MAPI, so with both SMTP and MAPI on the result is InetEmail.
   ''' </summary>
   Public ReadOnly Property EmailMethod As IDEP.Types.OutputBitmap
      Get
         If _autoEmail Is Nothing Then Return (IDEP.Types.OutputBitmap.None)
         If Not Me._autoEmail.Value Then Return IDEP.Types.OutputBitmap.Email

         'GMAIL etc.
         If (Me._smtp.Value OrElse Me._Office365.Value OrElse Me._Outlook.Value OrElse Me._Gmail.Value) Then
            Return IDEP.Types.OutputBitmap.InetEmail
         End If

         If (Me._mapi IsNot Nothing) AndAlso (Me._mapi.Value) Then Return IDEP.Types.OutputBitmap.MapiEmail
         Return IDEP.Types.OutputBitmap.None
      End Get
   End Property

   Public ReadOnly Property ProxyAddress As Validation.TextField
      Get
         Return Me._proxyAddress
      End Get
   End Property

   Public ReadOnly Property ProxyUserName As Validation.TextField
      Get
         Return Me._proxyUsername
      End Get
   End Property

   Public ReadOnly Property ProxyPassword As Validation.TextField
      Get
         Return Me._proxyPassword
      End Get
   End Property

   Public ReadOnly Property ProxyDomain As Validation.TextField
      Get
         Return Me._proxyDomain
      End Get
   End Property

   'TpdSection
   Public ReadOnly Property PostUserName As Validation.TextField
      Get
         ' The three post properties return Nothing unless post output is official.
         Return (Me._postUsername)
      End Get
   End Property

   Public ReadOnly Property PostPassword As Validation.TextField
      Get
         Return (Me._postPassword)
      End Get
   End Property

   Public ReadOnly Property PostLogging As Validation.BooleanField
      Get
         Return (Me._postLogging)
      End Get
   End Property
#End Region
#Region "Custom validation"
   ''' <summary>
   ''' Used for the computed recipient address: it is required whenever AutoEmail is on and always
   ''' disabled, because ComputeEmailAddress fills it.
   ''' </summary>
   Private Class valAutoEmail
      Inherits Validation.TextValidator
      Public Sub New()
         ' Nothing to do here.
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
         If field Is Nothing Then Return
         Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)
         field.Mandatory = EdiSettings._autoEmail.Value    'make AutoEmail mandatory if value = true
         If field.Name = "EmailAddress" Then
            field.Enabled = False
         End If
         MyBase.Evaluate(field)    'no private validation; calls only the base validation
      End Sub
   End Class

   ''' <summary>
   ''' Credentials become mandatory when AutoEmail is on and either authentication is chosen or a
   ''' provider option is on. For example, AutoEmail on, authentication off and Outlook on make them
   ''' mandatory.
   ''' </summary>
   Private Class valAuthentication
      Inherits Validation.TextValidator
      Public Sub New()
         ' Nothing to do here.
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
         If field Is Nothing Then Return
         Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)
         field.Mandatory = EdiSettings._autoEmail.Value AndAlso (EdiSettings._authentication.Value OrElse EdiSettings.Trio)
         MyBase.Evaluate(field)
      End Sub
   End Class

   ''' <summary>
   ''' Any provider option forces authentication on. SMTP or MAPI restore the field's original
   ''' value, which undoes a forced True after switching back. The cast assumes a BooleanField,
   ''' which holds for _authentication, the only field given this validator.
   ''' </summary>
   Private Class valAuthenticationOption
      Inherits Validation.EnumValidator
      Public Sub New()
         ' Nothing to do here.
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.EnumField)
         If field Is Nothing Then Return

         Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)

         If EdiSettings.Trio Then
            CType(field, Validation.BooleanField).Value = True
         ElseIf field.IsInfluencedBy(EdiSettings._smtp) AndAlso EdiSettings._smtp.Value Then
            field.RestoreOriginalValue()
         ElseIf field.IsInfluencedBy(EdiSettings._mapi) AndAlso EdiSettings._mapi.Value Then
            field.RestoreOriginalValue()
         End If
         MyBase.Evaluate(field)
      End Sub
   End Class

   ''' <summary>
   ''' Assigned to FromEmail: the sender is mandatory only for SMTP with AutoEmail on, not for the
   ''' provider options. After the base check, a mandatory sender must also pass the e-mail format
   ''' test, and a failing value is also flagged as empty.
   ''' </summary>
   Private Class valSMTP
      Inherits Validation.TextValidator
      Public Sub New()
         ' Nothing to do here.
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
         If field Is Nothing Then Return
         Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)
         field.Mandatory = EdiSettings._autoEmail.Value AndAlso EdiSettings._smtp.Value
         MyBase.Evaluate(field)
         If field Is EdiSettings._fromEmail AndAlso field.Mandatory Then
            field.IsValid = Strings.Utility.IsValidEmail(field.Value)
            field.IsEmpty = Not field.IsValid
         End If
      End Sub
   End Class

   ''' <summary>
   ''' A provider option overwrites the server with its preset, while SMTP or MAPI restore the
   ''' original value, bringing back the user's server after a provider was chosen. The order is
   ''' Office365, Outlook, Gmail, SMTP, then MAPI.
   ''' </summary>
   Private Class valServer
      Inherits Validation.TextValidator
      Public Sub New()
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

         If (field IsNot Nothing) Then

            Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)
            ' The field is mandatory with AutoEmail on and either SMTP or a provider option; MAPI
            ' alone leaves it optional.
            field.Mandatory = (EdiSettings._autoEmail.Value AndAlso (EdiSettings._smtp.Value OrElse EdiSettings.Trio))
            If field.IsInfluencedBy(EdiSettings._Office365) AndAlso _
               EdiSettings._Office365.Value Then
               field.Value = FieldSets.EdiSettingsRecord.Office365Server
            ElseIf field.IsInfluencedBy(EdiSettings._Outlook) AndAlso EdiSettings._Outlook.Value Then
               field.Value = FieldSets.EdiSettingsRecord.OutlookServer
            ElseIf field.IsInfluencedBy(EdiSettings._Gmail) AndAlso EdiSettings._Gmail.Value Then
               field.Value = FieldSets.EdiSettingsRecord.GmailServer
            ElseIf field.IsInfluencedBy(EdiSettings._smtp) AndAlso EdiSettings._smtp.Value Then
               field.RestoreOriginalValue()
            ElseIf field.IsInfluencedBy(EdiSettings._mapi) AndAlso EdiSettings._mapi.Value Then
               field.RestoreOriginalValue()
            End If
            MyBase.Evaluate(field)
         End If

      End Sub

   End Class

   ''' <summary>
   ''' Shared by the e-mail and FTP ports. The FTP port is always mandatory and never rewritten,
   ''' while the e-mail port follows the same preset and restore order as valServer. Base validation
   ''' runs for both.
   ''' </summary>
   Private Class valPortNumber
      Inherits Validation.NumberValidator
      Public Sub New()

      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.NumberField)
         If field Is Nothing Then Return
         If field.Name = "FtpPortNumber" Then
            field.Mandatory = True
         Else
            Dim EdiSettings As FieldSets.EdiSettingsRecord = CType(field.InfluenceGroup, FieldSets.EdiSettingsRecord)
            field.Mandatory = (EdiSettings._autoEmail.Value AndAlso (EdiSettings._smtp.Value OrElse EdiSettings.Trio))

            If field.IsInfluencedBy(EdiSettings._Office365) AndAlso _
               EdiSettings._Office365.Value Then
               field.Value = FieldSets.EdiSettingsRecord.Office365Port
            ElseIf field.IsInfluencedBy(EdiSettings._Outlook) AndAlso EdiSettings._Outlook.Value Then
               field.Value = FieldSets.EdiSettingsRecord.OutlookPort
            ElseIf field.IsInfluencedBy(EdiSettings._Gmail) AndAlso EdiSettings.Gmail.Value Then
               field.Value = FieldSets.EdiSettingsRecord.GmailPort
            ElseIf field.IsInfluencedBy(EdiSettings._smtp) AndAlso EdiSettings._smtp.Value Then
               field.RestoreOriginalValue()
            ElseIf field.IsInfluencedBy(EdiSettings._mapi) AndAlso EdiSettings._mapi.Value Then
               field.RestoreOriginalValue()
            End If
         End If
         MyBase.Evaluate(field)
      End Sub
   End Class

   Private Class valProxyAddress
      Inherits Validation.TextValidator
      Public Sub New()
         ' Nothing to do here.
      End Sub

      Public Overrides Sub Evaluate(ByVal field As Validation.TextField)
         If field Is Nothing Then Return
         field.IsValid = True
         MyBase.Evaluate(field)
         Dim address As String = field.Value
         If (String.IsNullOrEmpty(address)) Then Return
         If address.IndexOf("://") > 0 Then
            Try
               Dim host As New Uri(address)
               Select Case host.Scheme
                  Case Uri.UriSchemeHttp, Uri.UriSchemeHttps
                     field.IsValid = True
                  Case Else
                     field.IsValid = False
               End Select
            Catch ex As UriFormatException
               field.IsValid = False

            Catch ex As Exception
               ' Any other exception is reported together with the address, rethrown when
               ' critical, and otherwise also marks the field invalid.
               EH.Handler.Report(ex, address)
               If EH.Handler.IsCritical(ex) Then
                  Throw
               End If
               field.IsValid = False
            End Try
         Else
            field.IsValid = False
         End If
      End Sub

   End Class
#End Region

   ''' <summary>
   ''' _settings is the per-user store for every channel setting; _inetSettings holds the inet.xml
   ''' defaults and is also exposed through InetSettings.
   ''' </summary>
   Private _settings As Configuration.UserSettings
   Private _inetSettings As Configuration.XmlSettings

   ''' <summary>
   ''' E-mail fields are Nothing unless e-mail output is official; _message, _subject and
   ''' _compression also depend on context flags.
   ''' </summary>
   Private _displayName As Validation.TextField
   Private _emailAddress As Validation.TextField
   Private _emailPassword As Validation.TextField
   Private _emailPortNumber As Validation.NumberField
   Private _emailServer As Validation.TextField
   Private _emailUserName As Validation.TextField
   Private _fromEmail As Validation.TextField
   Private _message As Validation.TextField
   Private _subject As Validation.TextField
   Private _emailLogging As Validation.BooleanField
   Private _compression As Validation.BooleanField

   ''' <summary>
   ''' _mapi exists only when MAPI was detected; the other three exist whenever e-mail output is
   ''' official.
   ''' </summary>
   Private _autoEmail As Validation.BooleanField
   Private _mapi As Validation.BooleanField
   Private _smtp As Validation.BooleanField
   Private _authentication As Validation.BooleanField

   'ftp fields
   Private _ftpPassword As Validation.TextField
   ''' <summary>
   ''' FTP fields exist only when FTP output is official, and _ftpBatch also needs FTP.bat.
   ''' </summary>
   Private _ftpPortNumber As Validation.NumberField
   Private _ftpServer As Validation.TextField
   Private _ftpUserName As Validation.TextField
   Private _ftpLogging As Validation.BooleanField
   Private _ftpBatch As Validation.BooleanField

   Private _mailClient As String

   'Proxy settings fields.
   Private _proxyAddress As Validation.TextField
   ''' <summary>
   ''' Proxy fields always exist and are persisted through the preferences' proxy configuration, not
   ''' through _settings.
   ''' </summary>
   Private _proxyUsername As Validation.TextField
   Private _proxyPassword As Validation.TextField
   Private _proxyDomain As Validation.TextField

   'TpdSection
   Private _postUsername As Validation.TextField
   ''' <summary>
   ''' Post fields exist only when post output is official.
   ''' </summary>
   Private _postPassword As Validation.TextField
   Private _postLogging As Validation.BooleanField

#Region "Upgrade"

   ''' <summary>
   ''' Builds the key from the section and the member state: section Email in member state SE reads
   ''' the key ending in IDEP\Email SE. The default also goes to GetSetting, and a Nothing result
   ''' returns it. Only a value named exactly Password (ordinal comparison) is decoded: its text
   ''' becomes bytes in the system default encoding, which are Base64-encoded and wrapped in double
   ''' brackets for DecryptPassword.
   ''' </summary>
   Private Shared Function GetRegistryString(ByVal key As String, ByVal name As String, _
    ByVal defaultValue As String) As String

      key = "Software\VB and VBA Program Settings\IDEP\" & key & " " & _
       IDEP.Context.OverallContext.MemberState.ToString()
      Dim result As Object = Configuration.RegistryUtility.GetSetting(key, name, defaultValue)
      If (result Is Nothing) Then
         Return defaultValue
      ElseIf String.CompareOrdinal(name, "Password") = 0 Then
         Dim data As Byte() = System.Text.Encoding.Default.GetBytes(result.ToString())
         Return Encryption.Utility.DecryptPassword("[[" & Convert.ToBase64String(data) & "]]")
      End If
      Return result.ToString()

   End Function

   ''' <summary>
   ''' The result is compared exactly with the strings On and True, so a stored "on" or "1" gives
   ''' False.
   ''' </summary>
   Private Shared Function GetRegistryBoolean(ByVal key As String, ByVal name As String, _
    ByVal defaultValue As Boolean) As Boolean

      key = "Software\VB and VBA Program Settings\IDEP\" & key & " " & _
       IDEP.Context.OverallContext.MemberState.ToString()
      Dim result As Object = Configuration.RegistryUtility.GetSetting(key, name, defaultValue)
      If (result Is Nothing) Then
         Return defaultValue
      End If
      Return "On".Equals(result) OrElse "True".Equals(result)

   End Function

   ''' <summary>
   ''' Converted with the invariant culture; a non-numeric stored value makes Convert.ToInt32 throw.
   ''' </summary>
   Private Shared Function GetRegistryInteger(ByVal key As String, ByVal name As String, _
    ByVal defaultValue As Integer) As Integer

      key = "Software\VB and VBA Program Settings\IDEP\" & key & " " & _
       IDEP.Context.OverallContext.MemberState.ToString()
      Dim result As Object = Configuration.RegistryUtility.GetSetting(key, name, defaultValue)
      If (result Is Nothing) Then
         Return defaultValue
      End If
      Return Convert.ToInt32(result, Globalization.CultureInfo.InvariantCulture)

   End Function

   ''' <summary>
   ''' Copies registry settings into the fields and persists them by calling OnSaveDataRow, whose
   ''' result is returned. It follows OnLoadDataRow's order: AutoEmail first, then the defaults,
   ''' then each stored value with the current value as fallback.
   ''' </summary>
   Public Function Upgrade() As Boolean

      If IDEP.Context.OverallContext.OfficialByEmail Then
         Me._autoEmail.Value = GetRegistryBoolean("Email", "AutoEmail", Context.OverallContext.DefaultAutoEmail)
         Me.RestoreEmailDefaults(False)         'set default for blank fields
         Me._displayName.Value = GetRegistryString("Email", "DisplayName", Me._displayName.Value)
         Me._emailPassword.Value = GetRegistryString("Email", "Password", Me._emailPassword.Value)
         Me._emailPortNumber.Value = GetRegistryInteger("Email", "PortNumber", Convert.ToInt32(Me._emailPortNumber.Value, Globalization.CultureInfo.InvariantCulture))
         Me._emailServer.Value = GetRegistryString("Email", "Server", Me._emailServer.Value)
         Me._emailUserName.Value = GetRegistryString("Email", "Username", Me._emailUserName.Value)
         Me._fromEmail.Value = GetRegistryString("Email", "From", Me._fromEmail.Value)
         If (Me._compression IsNot Nothing) Then
            Me._compression.Value = GetRegistryBoolean("Email", "Compress", Me._compression.Value)
         End If
         Me._emailLogging.Value = GetRegistryBoolean("Email", "Logging", Me._emailLogging.Value)

         ' Without a MAPI option, SMTP is switched on directly. Otherwise MailSystem turns exactly
         ' one method on, and a missing or unrecognised value leaves the flags as
         ' RestoreEmailDefaults set them.
         If (Me._mapi Is Nothing) Then
            Me._smtp.Value = True
         Else
            Select Case GetRegistryString("Email", "MailSystem", Nothing)
               Case "SMTP"
                  Me._mapi.Value = False

                  Me._smtp.Value = True
                  Me._Office365.Value = False
                  Me._Outlook.Value = False
                  Me._Gmail.Value = False
               Case "OFFICE365"
                  Me._mapi.Value = False

                  Me._smtp.Value = False
                  Me._Office365.Value = True
                  Me._Outlook.Value = False
                  Me._Gmail.Value = False
               Case "OUTLOOK"
                  Me._mapi.Value = False

                  Me._smtp.Value = False
                  Me._Office365.Value = False
                  Me._Outlook.Value = True
                  Me._Gmail.Value = False
               Case "GMAIL"
                  Me._mapi.Value = False

                  Me._smtp.Value = False
                  Me._Office365.Value = False
                  Me._Outlook.Value = False
                  Me._Gmail.Value = True
               Case "MAPI"
                  Me._mapi.Value = True

                  Me._smtp.Value = False
                  Me._Office365.Value = False
                  Me._Outlook.Value = False
                  Me._Gmail.Value = False
            End Select
         End If
         Me._authentication.Value = GetRegistryBoolean("Email", "Authentication", Me._authentication.Value)
         If (Me._message IsNot Nothing) Then
            Me._message.Value = GetRegistryString("Email", "Message", Me._message.Value)
         End If
         If (Me._subject IsNot Nothing) Then
            Me._subject.Value = GetRegistryString("Email", "Subject", Me._subject.Value)
         End If
      End If

      ' The FTP upgrade reads only password, user name and logging; the batch option keeps the
      ' False set by RestoreFtpDefaults.
      If IDEP.Context.OverallContext.OfficialByFtp Then
         Me.RestoreFtpDefaults()   'set default for blank fields
         Me._ftpPassword.Value = GetRegistryString("FTP", "Password", Me._ftpPassword.Value)
         Me._ftpUserName.Value = GetRegistryString("FTP", "UserName", Me._ftpUserName.Value)
         Me._ftpLogging.Value = GetRegistryBoolean("FTP", "Logging", Me._ftpLogging.Value)
      End If

      ' Nothing is accepted here because OnSaveDataRow never reads its row.
      Return (Me.OnSaveDataRow(Nothing))

   End Function
#End Region

End Class
End Namespace
