' Runs the official statistical output: a dialog collects the return range and medium, then EDI
' data is generated and sent to a collecting centre. Perform shows the dialog, adjusts the medium
' for some member states and holds the "OfficialOutput" lock while OfficialOutput runs.
' OfficialOutput picks and checks the recipient and required settings, builds one Edi.Driver (plus
' a VIES driver for DK with ETS), and hands the generated file to an OutputFile overload. The
' single-driver OutputFile renames, compresses, encrypts and sends the file through an
' IOutputTarget, then logs and reports. The two-driver overload runs it twice without reporting,
' combining the two results.
Imports System.Net
Imports IDEP.Types
Imports EH = IDEP.ErrorHandling
Imports Enc = IDEP.Encryption
Imports Lcs = IDEP.Localisation
Imports Act = IDEP.Actors
Imports ActorX = IDEP.ManagedWindows.ManagedUserControls.Actors
Imports CacheObjects = IDEP.CacheObjects
Imports Cfg = IDEP.Configuration
Imports Culture = IDEP.Culture
Imports Context = IDEP.Context
Imports Types = IDEP.Types

Namespace IDEP.Output
  ''' <summary>
  ''' One instance serves one run. The fields carry state between Perform, OfficialOutput, the
  ''' OutputFile overloads and ShowEdiLog, so these methods must run in that order on the same
  ''' instance.
  ''' </summary>
  Public Class Official
    Implements IOutput

    Private _fromNumber As Integer
    Private _toNumber As Integer
    ''' <summary>
    ''' Set by Perform to "*" when all PSIs are chosen, or to the current PSI id otherwise;
    ''' ShowEdiLog reads it to build the log header.
    ''' </summary>
    Private _psi As String
    Private _email As String
    Private _subject As String
    ''' <summary>
    ''' _body and _subject keep the last e-mail texts built by the single-driver OutputFile, so
    ''' ShowEdiLog can fill the $BODY$ and $SUBJECT$ placeholders of a mailto link.
    ''' </summary>
    Private _body As String
    Private _useSelection As Boolean
    Private _dialog As Views.OfficialOutput
    Private _ediSettings As FieldSets.EdiSettingsRecord
    ''' <summary>
    ''' _outputMnemonic, _outputInfo and _outputFilename hold the last non-VIES target result; the
    ''' two-driver OutputFile reads them after the first pass.
    ''' </summary>
    Private _outputMnemonic As String
    Private _outputInfo As String
    Private _outputFilename As String
    ''' <summary>
    ''' The VIES pass has its own info and file name, so the combined report can name both files.
    ''' </summary>
    Private _viesInfo As String
    Private _viesFilename As String
    ''' <summary>
    ''' Set from the output target after each send; once set, the two-driver OutputFile skips the
    ''' VIES pass, the logging and the result messages.
    ''' </summary>
    Private _aborted As Boolean

    ''' <summary>
    ''' Loads the EDI settings record right away so the dialog and the later output steps share one
    ''' evaluated copy of the settings.
    ''' </summary>
    Public Sub New(ByVal fromNumber As Integer, ByVal toNumber As Integer, ByVal useSelection As Boolean)
      _fromNumber = fromNumber
      _toNumber = toNumber
      _ediSettings = New FieldSets.EdiSettingsRecord()
      _useSelection = useSelection
      _ediSettings.LoadDataRow(Nothing)
      _ediSettings.EvaluateAll(True)
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Releases the dialog and the settings record; each is set to Nothing, so a second call does
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If (Not _dialog Is Nothing) Then
          _dialog.Dispose()
          _dialog = Nothing
        End If
        If (Not _ediSettings Is Nothing) Then
          _ediSettings.Dispose()
          _ediSettings = Nothing
        End If
      End If
    End Sub

    Public Sub Dispose() Implements IOutput.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Returns False when there is no PSI, when the lock can't be taken, when the dialog is
    ''' cancelled or when output fails.
    ''' </summary>
    Public Function Perform() As Boolean Implements IOutput.Perform

      If Not Context.PsiContext.IsPresent Then
        Lcs.Message.ShowInformation("NoInformation", Lcs.ResourceManager.GetCaption("OfficialOutput"))
        Return False
      End If

      ' Once the lock is taken, the Finally block below releases it on every path out of the Try,
      ' including cancel and errors.
      If Not Operations.Support.AcquireLock("OfficialOutput") Then
        Return False
      End If

      _dialog = New Views.OfficialOutput(_fromNumber, _toNumber, _ediSettings, _useSelection)
      Dim dr As DialogResult = _dialog.ShowDialog(Main.MainWindow)

      Try
        If dr = DialogResult.Cancel Then
          Return False
        End If

        ' With all PSIs the range is zeroed; ShowEdiLog treats a from+to sum of 0 as "no range"
        ' and leaves it out of the header.
        If _dialog.AllPsis Then
          _psi = "*"
          _fromNumber = 0
          _toNumber = 0
        Else
          _psi = Context.PsiContext.CurrentId
          _fromNumber = _dialog.FromReturn
          _toNumber = _dialog.ToReturn
        End If
        Dim recipient As String = Nothing
        Dim media As OutputBitmap = _dialog.Media
        ' For BE the two dialog choices are remapped to OneGate: Post becomes OneGateDirect and
        ' Internet becomes OneGateManual. Later steps see only the remapped value.
        If Context.OverallContext.MemberState = Culture.EU.MemberState.BE Then
          Select Case media
            Case OutputBitmap.Post
              media = OutputBitmap.OneGateDirect
            Case OutputBitmap.Internet
              media = OutputBitmap.OneGateManual
          End Select
        End If
        ' The automatic e-mail choice from the dialog is written back to the settings and
        ' re-evaluated, except for SE and AT or when the field is missing.
        If Context.OverallContext.MemberState <> Culture.EU.MemberState.SE AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.AT AndAlso _ediSettings.AutoEmail IsNot Nothing Then
          _ediSettings.AutoEmail.Value = _dialog.AutomaticEmail
          _ediSettings.SaveDataRow(Nothing)
          _ediSettings.EvaluateAll(True)
        End If
        ' For PT only one return is sent, so the end of the range is pinned to its start; for
        ' example, a range of 3 to 7 becomes 3 to 3.
        If Context.OverallContext.MemberState = Culture.EU.MemberState.PT Then
          _toNumber = _fromNumber
        End If

        ' Recipient starts as Nothing; OfficialOutput works out the collecting centre itself.
        Dim result As Boolean = OfficialOutput(_dialog.AllPsis, _fromNumber, _toNumber, recipient, media)

        ' After a successful run, an open EDI log list is refreshed so the new session shows up.
        If result AndAlso Main.MainWindow IsNot Nothing Then
          Dim actor As ActorX.ListActor = Main.MainWindow.FindActor(GetType(Act.EdiLogListActor))
          If actor IsNot Nothing Then
            actor.RefreshList(True)
          End If
        End If

        Return result
      Catch ex As Exception
        ' When the error isn't critical, it is only reported and the function ends with its
        ' default value, False.
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
      Finally
        FileSystem.LockManager.ReleaseLock("OfficialOutput")
      End Try
    End Function

    ''' <summary>
    ''' Checks the recipient, the medium settings and the context settings, then generates and sends
    ''' the output. Any failed check shows a warning and returns False before a driver is made.
    ''' </summary>
    Private Function OfficialOutput(ByVal allPsis As Boolean, ByVal fromReturn As Integer, ByVal toReturn As Integer, ByVal recipient As String, ByVal media As OutputBitmap) As Boolean
      Dim result As Boolean

      ' When exactly one collecting centre is configured, it always wins, whatever recipient was
      ' passed in.
      If Context.OverallContext.CcCollectionCentres.Count = 1 Then
        recipient = Context.OverallContext.CcCollectionCentres.GetByIndex(0).Key
      End If

      ' Under TPD the stored TPD recipient is used, but a single-PSI run may take the PSI's own
      ' recipient when both the allow and the use flags are set. Without TPD, the current PSI's
      ' recipient is used.
      If recipient Is Nothing Then
        If Context.OverallContext.TpdActive Then
          recipient = Context.OverallContext.LocalSetting("TpdRecipient")
          If Not allPsis AndAlso Context.OverallContext.AllowUsePsiRecipient AndAlso Context.OverallContext.UsePsiRecipient Then
            recipient = Context.PsiContext.Current.Recipient
          End If
        Else
          recipient = Context.PsiContext.Current.Recipient
        End If
      End If

      If recipient Is Nothing OrElse recipient.Length = 0 Then
        Lcs.Message.ShowWarning("NoCollectingCentre")
        Return False
      End If

      ' The recipient must be a key of the collecting-centre cache. For example, with two centres
      ' and TPD off, the PSI's recipient must match one of those two keys.
      If Not Context.OverallContext.CcCollectionCentres.Contains(recipient) Then
        Lcs.Message.ShowWarning("InvalidCollectingCentre", recipient)
        Return False
      End If

      ' Computed for every medium; it is checked here only for the SMTP and MAPI methods, and
      ' ShowEdiLog and the VIES pass use it later.
      _email = _ediSettings.ComputeEmailAddress(recipient)

      Select Case media
        Case OutputBitmap.Ftp
          If _ediSettings.FtpServer Is Nothing OrElse _ediSettings.FtpServer.Value Is Nothing OrElse _ediSettings.FtpServer.Value.Length = 0 Then
            Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("Server", "EdiSettings"))
            Return False
          End If
        Case OutputBitmap.Email
          Select Case _ediSettings.EmailMethod
            Case OutputBitmap.InetEmail, OutputBitmap.MapiEmail
              If _email Is Nothing OrElse _email.Length = 0 Then
                Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("EmailAddress", "EdiSettings"))
                Return False
              End If
          End Select
        ' Internet and Post both need a contact e-mail, taken from the TPD settings or from the
        ' current PSI.
        Case OutputBitmap.Internet, OutputBitmap.Post
          Dim contactEmail As String
          If Context.OverallContext.TpdActive Then
            contactEmail = Context.OverallContext.LocalSetting("TpdContactEmail")
          Else
            contactEmail = Context.PsiContext.Current.ContactEmail
          End If
          If contactEmail Is Nothing OrElse contactEmail.Length = 0 Then
            Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("ContactEmail", "PSIDetails"))
            Return False
          End If
        Case OutputBitmap.OneGateDirect
          ' validation FAC 2074 Xml 29-09-2010 moved to Start() of Class Settings
      End Select

      ' A missing agreement id blocks output only when sending it is enabled and the member state
      ' is neither FI nor BE.
      If Context.OverallContext.SendAgreementId AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.FI AndAlso Context.OverallContext.MemberState <> Culture.EU.MemberState.BE AndAlso Context.OverallContext.AgreementId Is Nothing Then
        Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("AgreementId"))
        Return False
      End If

      ' A reverse routing address is required unless routing use is set to No.
      If Context.OverallContext.ReverseRoutingAddress.Length = 0 AndAlso Context.OverallContext.RoutingAddressUse <> Types.ReverseRouted.No Then
        Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("ReverseRoutingAddress"))
        Return False
      End If

      If Context.OverallContext.SendRecipientReference AndAlso Context.OverallContext.RecipientReference Is Nothing Then
        Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("RecipientReference"))
        Return False
      End If

      ' The authentication code is checked only for AT when sending it is enabled.
      If Context.OverallContext.MemberState = Culture.EU.MemberState.AT AndAlso Context.OverallContext.SendAuthentication AndAlso Context.OverallContext.AuthenticationCode Is Nothing Then
        Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("AuthenticationCode"))
        Return False
      End If

      Dim ediDriver As Edi.Driver = Nothing
      Dim viesDriver As Edi.Driver = Nothing
      Try
        ' The context picks XML or EDIFACT; the second argument tells the driver whether the
        ' medium is one of the two OneGate kinds.
        If Context.OverallContext.XmlOutput Then
          ediDriver = New Edi.Driver(Edi.Driver.OutputKind.Xml, media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual)
        Else
          ediDriver = New Edi.Driver(Edi.Driver.OutputKind.Edifact, media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual)
        End If

        ' The mail server is passed to the driver only for the internet e-mail method.
        If _ediSettings IsNot Nothing AndAlso _ediSettings.EmailServer IsNot Nothing AndAlso _ediSettings.EmailMethod = OutputBitmap.InetEmail Then
          ediDriver.MailServerAddress = _ediSettings.EmailServer.Value
        End If

        ' Configure must run before Generate. Generate's result only says whether generation
        ' worked; whether anything was produced is read from MessageCount afterwards.
        ediDriver.Configure(allPsis, fromReturn, toReturn, recipient, Main.ProgressBar)
        result = ediDriver.Generate()
        Dim viesResult As Boolean = True
        ' DK with ETS also builds a VIES file for the fixed "SKAT" centre over the same range.
        ' viesResult stays True when that pass doesn't run.
        If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
          viesDriver = New Edi.Driver(Edi.Driver.OutputKind.Vies, False)
          viesDriver.Configure(allPsis, fromReturn, toReturn, "SKAT", Main.ProgressBar)
          viesResult = viesDriver.Generate()
        End If
        ' The combined path fails if either driver failed, and reports "NoOutput" only when both
        ' the EDI messages and the VIES lines are empty. One empty part still lets the other be
        ' sent.
        If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
          ' customized output (separate OFFICIAL + VIES)
          If Not result OrElse Not viesResult Then
            Lcs.Message.ShowWarning("ErrorAction", Lcs.ResourceManager.GetCaption("OfficialOutput"), ediDriver.ErrorMessage)
            result = False
          ElseIf ediDriver.MessageCount = 0 AndAlso viesDriver.Data.TotalLineCount = 0 Then
            Lcs.Message.ShowWarning("NoOutput", Lcs.ResourceManager.GetCaption("OfficialOutput"))
            result = False
          Else
            If OutputFile(ediDriver, viesDriver, media) Then
              result = True
            Else
              result = False
            End If
          End If
        Else
          ' legacy output
          If Not result Then
            ' result is already False here; only the driver's error message is shown.
            Lcs.Message.ShowWarning("ErrorAction", Lcs.ResourceManager.GetCaption("OfficialOutput"), ediDriver.ErrorMessage)
          ElseIf ediDriver.MessageCount = 0 Then
            Lcs.Message.ShowWarning("NoOutput", Lcs.ResourceManager.GetCaption("OfficialOutput"))
            result = False
          Else
            ' Legacy output passes conclude = True, so the single-driver OutputFile does its own
            ' logging and user messages.
            If OutputFile(ediDriver, media, False, True) Then
              result = True
            Else
              result = False
            End If
          End If
        End If

      Catch ex As Exception
        result = False
        EH.Handler.Report(ex, allPsis, fromReturn, toReturn, recipient, media)
        If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, allPsis, fromReturn, toReturn, recipient, media)
      Finally
        ' Both drivers are disposed on every path, including early failures and reported
        ' exceptions.
        If ediDriver IsNot Nothing Then
          ediDriver.Dispose()
          ediDriver = Nothing
        End If
        If viesDriver IsNot Nothing Then
          viesDriver.Dispose()
          viesDriver = Nothing
        End If
      End Try

      Return result

    End Function

    ''' <summary>
    ''' Builds the four header values for the EDI log window: 0 is the PSI and range line, 1 is the
    ''' file name, 2 is a link and 3 is the medium caption.
    ''' </summary>
    Private Sub ShowEdiLog(ByVal data As DataView, ByVal filename As String, ByVal media As OutputBitmap, ByVal mnemonic As String)
      Dim args(3) As String
      Dim psiHeader As String
      ' "*" marks an all-PSI run; the header then names the TPD declarant and organisation, or the
      ' current PSI when TPD is off.
      If _psi = "*" Then 'allPSIs = true
        If Context.OverallContext.TpdActive Then
          psiHeader = Formatters.FormatPsi(Context.OverallContext.LocalSetting("TpdDeclarant")) & " (" & Context.OverallContext.LocalSetting("TpdOrganisation") & ") "
        Else
          psiHeader = Formatters.FormatPsi(Context.PsiContext.CurrentId)
          If Not Context.PsiContext.Current Is Nothing Then
            psiHeader &= " (" & Context.PsiContext.Current.Name & ") "
          End If
        End If
      Else
        psiHeader = Formatters.FormatPsi(_psi) & " (" & Context.PsiContext.Current.Name & ") "
      End If
      ' Perform zeroes both numbers for all-PSI runs, so a zero sum means no range; for example,
      ' from 3 and to 7 gives a header with "From: 3  To: 7".
      If _fromNumber + _toNumber = 0 Then
        args(0) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1}", Lcs.ResourceManager.GetCaption("Psi"), psiHeader)
        args(3) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1}", Lcs.ResourceManager.GetCaption("Media"), Lcs.ResourceManager.GetCaption(mnemonic, "EdiLog"))
      Else
        args(0) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1}  {2}: {3}  {4}: {5}", Lcs.ResourceManager.GetCaption("Psi"), psiHeader, Lcs.ResourceManager.GetCaption("From"), _fromNumber, Lcs.ResourceManager.GetCaption("To"), _toNumber)
        args(3) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1}", Lcs.ResourceManager.GetCaption("Media"), Lcs.ResourceManager.GetCaption(mnemonic, "EdiLog"))
      End If
      ' OneGateDirect has no local file to show, so the file-name slot stays empty.
      If media <> OutputBitmap.OneGateDirect Then
        args(1) = filename
      End If
      args(2) = Nothing

      If media = OutputBitmap.Email Then
        Dim targetUri As Uri = Context.OverallContext.Url
        ' Without a configured URL, or always for FR, the link is a mailto built from the
        ' recipient address instead of the context URL.
        If targetUri Is Nothing OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
          'FAC 2123, to avoid showing by default outlook
          If _email IsNot Nothing AndAlso _email.Length <> 0 Then
            Try
              ' An address without the "mailto:" prefix (checked case-insensitively) gets it added
              ' so that Uri accepts it.
              If _email.ToLower(System.Globalization.CultureInfo.InvariantCulture).StartsWith("mailto:") Then
                targetUri = New Uri(_email)
              Else
                targetUri = New Uri("mailto:" & _email)
              End If
              args(2) = targetUri.AbsoluteUri
            Catch ex As Exception
              EH.Handler.Report(ex, _email)
              If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, media)
            End Try
          End If
        Else
          'for DST output show the knowledge center
          If targetUri.Scheme = Uri.UriSchemeHttp OrElse targetUri.Scheme = Uri.UriSchemeHttps OrElse targetUri.Scheme = Uri.UriSchemeMailto Then
            args(2) = targetUri.AbsoluteUri
          End If
        End If
        ' Any mailto link, from the context or just built, has its $BODY$ and $SUBJECT$
        ' placeholders filled; missing texts become "no-body" and "no-subject". A failure keeps
        ' the earlier link in args(2).
        If targetUri IsNot Nothing AndAlso targetUri.Scheme = Uri.UriSchemeMailto Then
          Dim result As String = targetUri.ToString
          Try
            If _body Is Nothing Then
              result = result.Replace("$BODY$", "no-body")
            Else
              result = result.Replace("$BODY$", _body)
            End If
            If _subject Is Nothing Then
              result = result.Replace("$SUBJECT$", "no-subject")
            Else
              result = result.Replace("$SUBJECT$", _subject)
            End If
            Dim newUri As New Uri(result)
            args(2) = newUri.AbsoluteUri
          Catch ex As Exception
            EH.Handler.Report(ex, result)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, media)
          End Try
        End If
      Else
        ' For Internet and the OneGate kinds, the context URL is shown when one exists; other
        ' media show no link.
        Select Case media
          Case OutputBitmap.Internet, OutputBitmap.OneGateDirect, OutputBitmap.OneGateManual
            If Context.OverallContext.Url IsNot Nothing Then
              args(2) = Context.OverallContext.Url.AbsoluteUri
            End If
        End Select
      End If
      Act.EdiLogListActor.ShowLog(data, Main.MainWindow, True, args, media)
    End Sub

    ''' <summary>
    ''' Sends the EDI file and the VIES file with conclude = False, then does the logging and the
    ''' user messages once for both. An abort in the first pass skips the VIES pass.
    ''' </summary>
    Private Function OutputFile(ByVal ediDriver As Edi.Driver, ByVal viesDriver As Edi.Driver, ByVal media As OutputBitmap) As Boolean
      Dim fileName As String = Nothing
      Dim infoMessage As String = Nothing
      Dim ediMnemonic As String = Nothing
      _aborted = False
      Dim result As Boolean = True
      ' Uses the fields set by the single-driver overload, so they are copied before the VIES pass
      ' runs it again.
      If ediDriver.MessageCount <> 0 Then
        result = OutputFile(ediDriver, media, False, False)
        fileName = _outputFilename
        infoMessage = _outputInfo
        ediMnemonic = _outputMnemonic
      End If
      ' The VIES file always goes through the plain Email medium, whatever was chosen for the EDI
      ' file.
      Dim viesMedia As OutputBitmap = OutputBitmap.Email
      If Not _aborted Then
        If result AndAlso viesDriver.Data.TotalLineCount <> 0 Then
          result = OutputFile(viesDriver, viesMedia, True, False)
          ' File names are joined as "a, b"; for example, when both files are sent, the message
          ' lists the EDI file name, then the VIES file name.
          If fileName Is Nothing Then
            fileName = _viesFilename
          Else
            fileName &= ", " & _viesFilename
          End If
          If infoMessage Is Nothing Then
            infoMessage = _viesInfo
          Else
            ' The VIES info is added only when it differs from the EDI info, ignoring case, so an
            ' identical target isn't named twice.
            If String.Compare(_outputInfo, _viesInfo, StringComparison.OrdinalIgnoreCase) <> 0 Then
              infoMessage &= "," & _viesInfo
            End If
          End If
        End If
      End If
      ' Sessions are logged and committed only when the whole run succeeded; each logger commits
      ' with the medium it actually used.
      If result AndAlso Not _aborted Then
        If ediDriver.MessageCount <> 0 Then
          ediDriver.Logger.LogSession(ediMnemonic, result, _outputFilename, _outputInfo)
          ediDriver.Logger.Commit(result, media)
        End If
        If viesDriver.Data.TotalLineCount <> 0 Then
          viesDriver.Logger.LogSession(_outputMnemonic, result, _viesFilename, _viesInfo)
          viesDriver.Logger.Commit(result, viesMedia)
        End If
      End If

      Dim mnemonic As String, caption As String
      Dim args As String = Nothing
      ' The message key is the medium name plus "OK" or "NOK", for example "EmailOK"; when no such
      ' message exists, a generic caption shows the EdiLog text instead.
      If result Then
        mnemonic = media.ToString & "OK"
        caption = "OperationComplete"
      Else
        mnemonic = media.ToString & "NOK"
        caption = "ErrorAction"
      End If
      If Not Lcs.ResourceManager.MessageExists(mnemonic) Then
        args = Lcs.ResourceManager.GetCaption(mnemonic, "EdiLog")
        If args Is Nothing Then args = String.Empty
        mnemonic = caption
      End If
      If _aborted Then
        Lcs.Message.ShowWarning("OperationAborted", Lcs.ResourceManager.GetCaption("OfficialOutput"))
      Else
        If result Then
          ' The VIES log entries are merged into the EDI logger so one log window shows both
          ' sessions.
          ediDriver.Logger.Merge(viesDriver.Logger)
          Lcs.Message.ShowInformation(mnemonic, args, fileName, infoMessage)
          ShowEdiLog(ediDriver.Logger.DataView, fileName, media, _outputMnemonic)
        Else
          Lcs.Message.ShowWarning(mnemonic, args, fileName, infoMessage)
        End If
      End If
      Return result
    End Function

    ''' <summary>
    ''' Turns a generated driver file into the final file and sends it through the target chosen by
    ''' medium. With conclude it also logs the session and shows the outcome; without it, it only
    ''' records the result in fields.
    ''' </summary>
    Private Function OutputFile(ByVal ediDriver As Edi.Driver, ByVal media As OutputBitmap, ByVal viesMode As Boolean, ByVal conclude As Boolean) As Boolean

      Dim gateOutput As OneGateOutput = Nothing
      Dim isMapi As Boolean = False

      Dim extension As String ' file extension
      ' XML and OneGate output use ".xml"; EDIFACT uses ".EDI", or ".CSV" for PT. VIES mode
      ' overrides this with ".dat" below.
      If Context.OverallContext.XmlOutput OrElse media = OutputBitmap.OneGateDirect OrElse media = OutputBitmap.OneGateManual Then
        extension = ".xml"
      Else
        extension = ".EDI"
        If Context.OverallContext.MemberState = Culture.EU.MemberState.PT Then
          extension = ".CSV"
        End If
      End If

      ' The driver must have written its file; otherwise nothing is sent and False is returned.
      Dim diskFileName As String = ediDriver.FileName
      If Not System.IO.File.Exists(diskFileName) Then
        Return False
      End If

      Dim processedDiskFileName As String = Nothing
      Dim outputTarget As IOutputTarget = Nothing

      ' The context settings are bit masks of media; for example, a compression mask holding Ftp
      ' and Email gives True for Ftp and False for Post, because And-ing keeps the medium's bit
      ' only when it is set.
      Dim useCompression As Boolean = (Context.OverallContext.UseCompression And media) = media
      Dim useEncryption As Boolean = (Context.OverallContext.UseEncryption And media) = media
      ' The user's compression setting can switch off compression that the context allows.
      If useCompression AndAlso Not _ediSettings.Compression Is Nothing AndAlso Not _ediSettings.Compression.Value Then
        useCompression = False
      End If
      If viesMode Then
        extension = ".dat"
        useCompression = False
        useEncryption = False
        ' The VIES file goes to the "SKAT" centre's contact e-mail, with a fixed placeholder
        ' address when that centre isn't cached.
        Dim collectionCentre As Caching.CacheItem = Context.OverallContext.CcCollectionCentres.Item("SKAT")
        If collectionCentre Is Nothing Then
          _email = "unknown@unknown"
        Else
          _email = DirectCast(collectionCentre.Obj, CacheObjects.CollectingCentreObject).ContactEmail
        End If
      End If

      Try
        ' The placeholders define the date, time, three-digit day of year (day 5 gives "005") and
        ' sender, for the file name and e-mail templates read from these settings.
        Dim xs As Cfg.XmlSettings = _ediSettings.InetSettings
        xs.DefineSubstitution("%D", String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:ddMMyyyy}", ediDriver.Data.Timestamp))
        xs.DefineSubstitution("%T", String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:HHmmss}", ediDriver.Data.Timestamp))
        xs.DefineSubstitution("%J", String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:000}", ediDriver.Data.Timestamp.DayOfYear))
        xs.DefineSubstitution("%V", ediDriver.Data.Sender)

        Dim remoteFileName As String = Nothing
        Dim mnemonic As String = media.ToString
        Dim description As String = Nothing
        Dim edi As String
        ' Prefix for the FTP and Telecom file names: "ED" for FR, "EDI" elsewhere and "SKAT_" in
        ' VIES mode.
        If Context.OverallContext.MemberState = Culture.EU.MemberState.FR Then
          edi = "ED"
        Else
          edi = "EDI"
        End If
        If viesMode Then
          edi = "SKAT_"
        End If
        Select Case media
          Case OutputBitmap.Diskette
            description = Lcs.ResourceManager.GetCaption("OfficialOnDiskette")
            ' The diskette name is the timestamp's year and month, the interchange number padded
            ' to two digits, "00", and the configured extension.
            remoteFileName = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:yyMM}{1:00}00.{2}", ediDriver.Data.Timestamp, Context.OverallContext.LastInterchangeNumber, Context.OverallContext.DisketteOutputExtension)
            outputTarget = New DiskOutput(True)
            DirectCast(outputTarget, DiskOutput).Label = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1:yyMMddHHss}", ediDriver.Data.Sender, ediDriver.Data.Timestamp)
          Case OutputBitmap.Internet
            description = Lcs.ResourceManager.GetCaption("OfficialByInternet")
            remoteFileName = ediDriver.Data.Sender & "_" & ediDriver.Data.InterchangeId & extension
            mnemonic = "OfficialByInternet"
            outputTarget = New DiskOutput(False, True)
          Case OutputBitmap.Post
            remoteFileName = ediDriver.Data.Sender & "_" & ediDriver.Data.InterchangeId & extension
            ' %F and %B start as the generated name; a configured attachment name replaces it, and
            ' both placeholders are redefined so templates read later see the final name.
            xs.DefineSubstitution("%F", remoteFileName)
            xs.DefineSubstitution("%B", System.IO.Path.GetFileNameWithoutExtension(remoteFileName))
            Dim attachment As String = xs.GetString("Email", "Attachment")
            If Not attachment Is Nothing Then
              remoteFileName = attachment
              xs.DefineSubstitution("%F", remoteFileName)
              xs.DefineSubstitution("%B", System.IO.Path.GetFileNameWithoutExtension(remoteFileName))
            End If
            mnemonic = "Post"
            outputTarget = New HttpOutput
            ' Credentials from the context take priority over those in the EDI settings.
            With DirectCast(outputTarget, HttpOutput)
              If Context.OverallContext.TpdActive Then
                .Email = Context.OverallContext.LocalSetting("TpdContactEmail")
              Else
                .Email = Context.PsiContext.Current.ContactEmail
              End If
              .RemoteFileName = remoteFileName
              .Url = Context.OverallContext.PostUrl
              If Not Context.OverallContext.PostUrlUserName Is Nothing Then
                .UserName = Context.OverallContext.PostUrlUserName
              Else
                .UserName = _ediSettings.PostUserName.Value
              End If
              If Not Context.OverallContext.PostUrlPassword Is Nothing Then
                .Password = Context.OverallContext.PostUrlPassword
              Else
                .Password = _ediSettings.PostPassword.Value
              End If
              .Logging = _ediSettings.PostLogging.Value
            End With
          Case OutputBitmap.Email
            remoteFileName = ediDriver.Data.Sender & "_" & ediDriver.Data.InterchangeId & extension
            ' For DK with ETS the two attachments are told apart by a "SKAT_" or "DST_" prefix on
            ' sender_interchange.
            If Context.OverallContext.EtsEnabled AndAlso Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
              If viesMode Then 'vies-file
                remoteFileName = "SKAT_" & remoteFileName
              Else
                remoteFileName = "DST_" & remoteFileName
              End If
            End If
            xs.DefineSubstitution("%F", remoteFileName)
            xs.DefineSubstitution("%B", System.IO.Path.GetFileNameWithoutExtension(remoteFileName))
            Dim attachment As String = xs.GetString("Email", "Attachment")
            If Not attachment Is Nothing Then
              remoteFileName = attachment
              xs.DefineSubstitution("%F", remoteFileName)
              xs.DefineSubstitution("%B", System.IO.Path.GetFileNameWithoutExtension(remoteFileName))
            End If
            ' From here on, media is the configured e-mail method, so the later file handling, the
            ' logging and the message keys use that method rather than Email. VIES mode is forced
            ' back to plain Email, which writes to disk.
            media = _ediSettings.EmailMethod

            If viesMode Then
              media = OutputBitmap.Email
            End If

            Select Case media
              Case OutputBitmap.Email
                mnemonic = "NAEmail"
                outputTarget = New DiskOutput(False)
              Case OutputBitmap.MapiEmail
                mnemonic = "Mapi"
                outputTarget = New EmailOutput(False)
              Case OutputBitmap.InetEmail
                mnemonic = "Smtp"
                outputTarget = New EmailOutput(True)
                isMapi = True
              Case Else
                ' Any other e-mail method isn't usable; the message's "|" marks become line
                ' breaks.
                Lcs.Message.Show(Lcs.ResourceManager.GetCaption("EmailNotConfigured").Replace("|", vbCrLf), Nothing, MessageBoxIcon.Exclamation, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, Nothing, Nothing)
                Return False
            End Select
            Dim username As String = Context.OverallContext.User.Id
            Dim organisation As String
            Dim contactPerson As String
            Dim contactEmail As String
            If Context.OverallContext.TpdActive Then
              organisation = Context.OverallContext.LocalSetting("TpdOrganisation")
              contactPerson = Context.OverallContext.LocalSetting("TpdContactPerson")
              contactEmail = Context.OverallContext.LocalSetting("TpdContactEmail")
            Else
              organisation = Context.PsiContext.Current.Name
              contactPerson = Context.PsiContext.Current.ContactPerson
              contactEmail = Context.PsiContext.Current.ContactEmail
            End If
            ' %U and %N both get the user id; %P and %C get the contact person and organisation
            ' from TPD or the current PSI.
            xs.DefineSubstitution("%U", Context.OverallContext.User.Id)
            xs.DefineSubstitution("%N", username)
            xs.DefineSubstitution("%P", contactPerson)
            xs.DefineSubstitution("%C", organisation)
            If Context.OverallContext.MessageEnabled Then
              xs.DefineSubstitution("%M", _ediSettings.Message.Value)
            Else
              xs.DefineSubstitution("%M", String.Empty)
            End If
            Dim body As String = xs.GetString("Email", "Body")
            Dim subject As String = xs.GetString("Email", "Subject")
            If viesMode Then
              ' In VIES mode a non-empty SKAT_Subject template replaces the normal subject.
              Dim sSubject As String = xs.GetString("Email", "SKAT_Subject")
              If Not String.IsNullOrEmpty(sSubject) Then subject = sSubject
            End If

            ' Stored before the optional user subject is added below, so ShowEdiLog's mailto link
            ' uses the template subject only.
            _body = body
            _subject = subject

            ' Only the MAPI and SMTP targets need sender details; each value falls back step by
            ' step to the PSI or TPD data and finally to text built from the sender id.
            If media <> OutputBitmap.Email Then
              Dim fromEmail As String = _ediSettings.FromEmail.Value
              If fromEmail Is Nothing OrElse fromEmail.Length = 0 Then
                fromEmail = contactEmail
              End If
              If fromEmail Is Nothing OrElse fromEmail.Length = 0 Then
                fromEmail = ediDriver.Data.Sender & "@edi-sender.example"
              End If
              Dim displayName As String = _ediSettings.DisplayName.Value
              If displayName Is Nothing OrElse displayName.Length = 0 Then
                displayName = contactPerson
              End If
              If displayName Is Nothing OrElse displayName.Length = 0 Then
                displayName = ediDriver.Data.Sender & "-" & organisation
              End If
              ' The user's subject is appended when enabled; Trim removes the space left when it
              ' is empty.
              If Context.OverallContext.SubjectEnabled Then
                subject = (subject & " " & _ediSettings.Subject.Value).Trim
              End If
              With DirectCast(outputTarget, EmailOutput)
                .ToEmail = _email
                .FromEmail = fromEmail
                .DisplayName = displayName
                .Organisation = organisation
                .Attachment = remoteFileName

                .Logging = _ediSettings.EmailLogging.Value
                .Server = _ediSettings.EmailServer.Value
                .Port = Convert.ToInt32(_ediSettings.EmailPortNumber.Value)
                If _ediSettings.Authentication.Value Then
                  .UserName = _ediSettings.EmailUserName.Value
                  .Password = _ediSettings.EmailPassword.Value
                End If

                .Subject = subject
                .Body = body
              End With
            End If
          Case OutputBitmap.Ftp
            ' The name is the prefix, "00", the next interchange number padded to two digits and
            ' ".103"; for example, last interchange 4 gives "EDI0005.103", and 123 gives
            ' "EDI00124.103".
            remoteFileName = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}00{1:00}.103", edi, Context.OverallContext.LastInterchangeNumber + 1)
            xs.DefineSubstitution("%F", remoteFileName)
            xs.DefineSubstitution("%B", System.IO.Path.GetFileNameWithoutExtension(remoteFileName))
            Dim ftpBatch As Boolean
            If Not _ediSettings.FtpBatch Is Nothing Then
              ftpBatch = _ediSettings.FtpBatch.Value
            End If
            ' AT always uses FTP batch mode unless the environment variable is "yes", in any case.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.AT AndAlso Not "yes".Equals(Environment.GetEnvironmentVariable("IDEP_NO_FORCE_FTP_BATCH"), StringComparison.OrdinalIgnoreCase) Then
              ftpBatch = True
            End If
            outputTarget = New FtpOutput(ftpBatch)
            With DirectCast(outputTarget, FtpOutput)
              .Server = _ediSettings.FtpServer.Value
              .Port = Convert.ToInt32(_ediSettings.FtpPortNumber.Value)
              .UserName = _ediSettings.FtpUserName.Value
              .Password = _ediSettings.FtpPassword.Value
              .Directory = xs.GetString("Ftp", "Directory") 'CR-1009 : Germany Specific - Implement the option to modify the directory in settings (not available yet)
              .RemoteFileName = xs.GetString("Ftp", "Filename")
              .Logging = _ediSettings.FtpLogging.Value
            End With
          Case OutputBitmap.Telecom
            remoteFileName = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}00{1:00}.103", edi, Context.OverallContext.LastInterchangeNumber + 1)
            outputTarget = New TelecomOutput
          Case OutputBitmap.OneGateManual, OutputBitmap.OneGateDirect
            ' OneGate sends the driver's file list as it is, so the disk file isn't renamed and
            ' gets deleted in Finally.
            processedDiskFileName = diskFileName
            gateOutput = New OneGateOutput
            outputTarget = gateOutput
            With gateOutput
              .FileList = ediDriver.FileList
              If media = OutputBitmap.OneGateDirect Then
                .Logging = True
                .Url = Context.OverallContext.PostUrl
                ' Overall context credentials are used for an all-PSI TPD run or when the PSI has
                ' neither an agreement id nor a recipient; otherwise the PSI's own values are
                ' used. Recipient and RecipientReference serve as certificate location and
                ' password.
                If (_dialog.AllPsis AndAlso Context.OverallContext.TpdActive) OrElse (Context.PsiContext.Current.AgreementId = String.Empty AndAlso Context.PsiContext.Current.Recipient = String.Empty) Then
                  .UserName = Context.OverallContext.AgreementId
                  .Password = Context.OverallContext.AuthenticationCode
                  .CertLocation = Context.OverallContext.Recipient
                  .CertPassword = Context.OverallContext.RecipientReference
                Else
                  .UserName = Context.PsiContext.Current.AgreementId
                  .Password = Context.PsiContext.Current.AuthenticationCode
                  .CertLocation = Context.PsiContext.Current.Recipient
                  .CertPassword = Context.PsiContext.Current.RecipientReference
                End If
                ' A login name or a certificate is needed, and then a password or a certificate
                ' password.
                If .UserName = String.Empty AndAlso .CertLocation = String.Empty Then
                  Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("AgreementId", "Missing"))
                  Return False
                End If
                If .Password = String.Empty AndAlso .CertPassword = String.Empty Then
                  Lcs.Message.ShowWarning("ValueMissing", Lcs.ResourceManager.GetCaption("AuthenticationCode", "Missing"))
                  Return False
                End If
              End If
            End With

        End Select

        Select Case media
          Case OutputBitmap.OneGateManual, OutputBitmap.OneGateDirect
            ' Nothing
          Case Else
            ' The driver file is renamed to the remote name in its own folder with the output
            ' extension; for example, "EDI0005.103" becomes "EDI0005.EDI" and a VIES
            ' "SKAT_…_x.EDI" name ends in ".dat".
            processedDiskFileName = System.IO.Path.ChangeExtension(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(diskFileName), remoteFileName), extension)
            ' Any leftover file of that name is removed first so the rename can succeed.
            FileSystem.Utility.DeleteFile(processedDiskFileName)
            If Not FileSystem.Utility.Rename(diskFileName, processedDiskFileName) Then
              Lcs.Message.ShowWarning("CantCreateFile", processedDiskFileName)
              Return False
            End If
            ' Failed compression or encryption lets the user carry on with the file as it is;
            ' declining returns False.
            If useCompression Then
              If Not Compression.Utility.Compress(processedDiskFileName) Then
                If Not Lcs.Message.Confirm("CompressFail", remoteFileName) Then Return False
              End If
            End If
            If useEncryption Then
              ' The encryption parameters are filled field by field: a dated log file, the key id,
              ' the member state's public ring and the version summary.
              Dim ei As Enc.EncryptInfo = Nothing
              Dim logFile As String = String.Format(Globalization.CultureInfo.InvariantCulture, "Encrypt_{0:ddMMyyyy}.txt", Date.Now)
              ei.LogFile = Deployment.Deploy("LogDirectory", logFile)
              ei.RecipientId = Context.OverallContext.KeyId
              ei.PubRing = Deployment.MemberStateFile(Context.OverallContext.PubRing)
              ei.Comments = SystemSupport.VersionInfo.Summary
              ei.Dll = Deployment.Deploy("encrypt.dll")
              If Not Enc.Utility.Encrypt(processedDiskFileName, ei) Then
                If Not Lcs.Message.Confirm("EncryptFail", remoteFileName, ei.Result) Then Return False
              End If
            End If
        End Select

        ' The target sends the file; for MAPI and SMTP the mnemonic may be replaced by the mail
        ' method the target reports.
        Dim result As Boolean = outputTarget.Output(processedDiskFileName)
        If isMapi Then
          Dim mailOutput As EmailOutput = TryCast(outputTarget, EmailOutput)
          If Not mailOutput Is Nothing AndAlso Not String.IsNullOrEmpty(mailOutput.MailMethod) Then
            mnemonic = mailOutput.MailMethod
          End If
        End If
        ' These fields feed the two-driver overload; VIES mode keeps its info and file name apart
        ' so the first pass's values survive.
        _outputMnemonic = mnemonic
        _aborted = outputTarget.Aborted
        If viesMode Then
          _viesInfo = outputTarget.Info
          _viesFilename = outputTarget.FileName
        Else
          _outputInfo = outputTarget.Info
          _outputFilename = outputTarget.FileName
        End If

        'For telecom part of the output is done by the OPOSSUM
        'DEX-CAC-1129
        If Not conclude Then Return result

        '   The difference between output with failures and all-in-error
        '   should still be in the log, as it can give a clue if the error
        '   in the PSI was that of sending the output for some returns
        '   whilst others had acknowledgement problems (but the same behaviour
        '   is expected from all of them, as they were sent at different times).

        Dim psiErrors As String = String.Empty
        ' Only runs with conclude set. A session is logged unless the user aborted; for
        ' OneGateDirect, the keys of file-list entries marked "$PSIERR$" are collected,
        ' space-separated, into psiErrors.
        If Not outputTarget.Aborted Then
          ediDriver.Logger.LogSession(mnemonic, result, outputTarget.FileName, outputTarget.Info)
          If media = OutputBitmap.OneGateDirect Then
            ediDriver.Logger.FileList = gateOutput.FileList
            For Each kvp As KeyValuePair(Of String, String) In ediDriver.Logger.FileList
              If "$PSIERR$".Equals(kvp.Value, StringComparison.Ordinal) Then
                psiErrors &= " " & kvp.Key
              End If
            Next
          End If
          ediDriver.Logger.Commit(result, media)
        End If
        Dim args As String = Nothing
        Dim actualMnemonic As String
        Dim caption As String
        ' Success with PSI errors becomes "PARTLY". Failure maps OneGate HTTP 407 to "PROXYERROR"
        ' and 500 to "USERERROR"; other targets get "PSIERR" when errors were collected, else
        ' "NOK".
        If result Then
          If psiErrors = String.Empty Then
            actualMnemonic = media.ToString & "OK"
          Else
            actualMnemonic = media.ToString & "PARTLY"
          End If
          caption = "OperationComplete"
        Else
          If Not gateOutput Is Nothing Then
            Select Case gateOutput.ResponseCode
              Case HttpStatusCode.ProxyAuthenticationRequired
                actualMnemonic = media.ToString & "PROXYERROR"
              Case HttpStatusCode.InternalServerError
                actualMnemonic = media.ToString & "USERERROR"
              Case Else
                actualMnemonic = media.ToString & "NOK"
            End Select
          Else
            If psiErrors = String.Empty Then
              actualMnemonic = media.ToString & "NOK"
            Else
              actualMnemonic = media.ToString & "PSIERR"
            End If
          End If
          caption = "ErrorAction"
        End If
        ' When no message exists for the key, its EdiLog caption is passed as an argument to the
        ' generic success or error message.
        If Not Lcs.ResourceManager.MessageExists(actualMnemonic) Then
          args = Lcs.ResourceManager.GetCaption(actualMnemonic, "EdiLog")
          actualMnemonic = caption
        End If
        If args Is Nothing Then args = String.Empty
        If result Then
          ' Post reports the contact address used by the HTTP target; the other media report the
          ' collected PSI errors.
          If media = OutputBitmap.Post Then
            Dim emailAddress As String = DirectCast(outputTarget, HttpOutput).Email
            Lcs.Message.ShowInformation(actualMnemonic, args, outputTarget.FileName, outputTarget.Info, emailAddress)
          Else
            Lcs.Message.ShowInformation(actualMnemonic, args, outputTarget.FileName, outputTarget.Info, psiErrors)
          End If
          ' For PT with disk e-mail output, Explorer opens with the file selected; a relative name
          ' is resolved against the telecom output path.
          If Context.OverallContext.MemberState = Culture.EU.MemberState.PT AndAlso "NAEmail".Equals(mnemonic) Then
            Dim path As String = outputTarget.FileName
            If Not System.IO.Path.IsPathRooted(path) Then path = System.IO.Path.Combine(FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath")), path)
            If System.IO.File.Exists(path) Then
              Try
                System.Diagnostics.Process.Start("explorer", " /select," & path)
              Catch ex As Exception
                EH.Handler.Report(ex, outputTarget.FileName)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, path)
              End Try
            End If
          End If
          ShowEdiLog(ediDriver.Logger.DataView, outputTarget.FileName, media, mnemonic)
        Else
          If outputTarget.Aborted Then
            Lcs.Message.ShowWarning("OperationAborted", description)
          Else
            ' With no PSI errors, the OneGate error, status code and web details are shown
            ' instead.
            If media = OutputBitmap.OneGateDirect AndAlso psiErrors = String.Empty AndAlso Not gateOutput Is Nothing Then
              psiErrors = gateOutput.LastError & ": " & gateOutput.ResponseCode.ToString & " " & gateOutput.WebExceptionVerbose
            End If
            If gateOutput IsNot Nothing Then
              Select Case gateOutput.LastError
                ' Folder and file errors get their own message that points at the output path.
                Case "CantCreateDirectory", "CantCreateFile"
                  Lcs.Message.ShowWarning(gateOutput.LastError, Context.OverallContext.LocalSetting("TelecomOutputPath") & " => OneGate", Lcs.ResourceManager.GetCaption("CheckOutputPath"))
                Case Else
                  Lcs.Message.ShowWarning(actualMnemonic, args, outputTarget.FileName, outputTarget.Info, psiErrors)
              End Select
            Else
              Lcs.Message.ShowWarning(actualMnemonic, args, outputTarget.FileName, outputTarget.Info, psiErrors)
            End If
          End If
        End If
        Return result

      Catch ex As Exception
        ' When the error isn't critical, it is reported and the output counts as failed.
        EH.Handler.Report(ex, media)
        If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, media)
        Return False
      Finally
        If Not outputTarget Is Nothing Then
          outputTarget.Dispose()
          outputTarget = Nothing
        End If
        gateOutput = Nothing
        ' The renamed, or for OneGate the original, disk file is removed after sending, whether it
        ' succeeded or not.
        FileSystem.Utility.DeleteFile(processedDiskFileName)
      End Try

    End Function

  End Class
End Namespace
