Option Explicit On
Option Strict On
Imports System.Configuration
Imports System.Environment
Imports Gui.Controls
Imports EntryControls
Imports Validation
Imports Strings
Imports IDEP.Context
Imports IDEP.VatCheck

Namespace IDEP.Screens

Public Class Register
    Inherits System.Windows.Forms.Form

#Region "internal fields"

#Region "options-constants"
    Private Const PRODUCTCODELENGTH As Integer = 14
    ''' <summary>
    ''' A registration code is product code (14) + "-" + usid (4) + "-" + erts (4). That puts the
    ''' usid at offset 15 and the erts at offset 20, which is why Substring(15, 4) and Substring(20,
    ''' 4) are used throughout.
    ''' </summary>
    Private Const REGISTRATIONCODELENGTH As Integer = 24
    ''' <summary>
    ''' This matches the unlock mask "HHHH-HHHH": 8 hex digits and one dash.
    ''' </summary>
    Private Const UNLOCKCODELENGTH As Integer = 9
#End Region 'options-constants

    '''The text in this label is not translated because it will always only be displayed
    '''in English.
    Private Const JALVEDOR_TEXT As String = "Example Shop order Page"
    Private Const JALVEDOR_ORDER_LINK As String = "https://vendor.example/registration/ordernow.aspx"
    Public Const REGISTER_PAGE As String = "https://vendor.example/registration/register.aspx"
    Public Const UNREGISTER_PAGE As String = "https://vendor.example/registration/unregister.aspx"
    Public Const CODE_ARG As String = "?Code="
    Public Const LANG_ARG As String = "&Lang="
    Public Const REG_ARG As String = "?rc="

    Private _url As Uri
#End Region 'internal fields

#Region "exposed properties"

    Public Shared Function RegistrationInfo() As [String]
        '''<remarks>Spaces (%20) and dots (%2e) in the info-field contained in the URL at which is
        '''registered cause problems with the redirection within IIS. Hence replacing them by
        '''underscores is essential!</remarks>
        Return "&Info=NET2_" + SystemSupport.VersionInfo.OSVersionShort().Replace(".", "_").Replace(" ", "_")
    End Function

    Public Property Url() As Uri
        Get
            Return _url
        End Get
        Set(ByVal Value As Uri)
            _url = Value
            If _url Is Nothing Then
                lnkCnaUrl.Visible = False
            Else
                lnkCnaUrl.Visible = True
                ' The link data is the URL string, and it covers the whole label text at the
                ' moment of setting.
                lnkCnaUrl.Links.Add(0, lnkCnaUrl.Text.Length, _url.ToString)
                _toolTip.SetToolTip(lnkCnaUrl, _url.ToString)
            End If
        End Set
    End Property

    Public Property CloseButtonText() As String
        Get
            Return Me.btnCancel.Text
        End Get
        Set(ByVal value As String)
            Me.btnCancel.Text = value
        End Set
    End Property

#End Region  'exposed properties

#Region "form-event code"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Sub Register_Load()"
    Private Sub Register_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosing

        ' The form can close before Load has created the group.
        If _fields Is Nothing Then Exit Sub

        Select Case _fields.State
            Case RegisterFields.RegistrationState.RegistrationCodeGiven
                'Store the productcode, even if still unregistered. (the user may have bought it)
                '  Store it unconditionally because we need it for computing unlock codes in ConnectWizard to their IDEP
                SaveRegistrySetting("ProductCode", _fields.ProductCode.Value, OverallContext.MemberState.ToString)

                'Store the registrationcode, even if still unregistered. (the user may have bought it, Jalvedor may have this registrationcode)
                '  Store it unconditionally because we need it for computing unlock codes in ConnectWizard to their IDEP
                SaveRegistrySetting("Usid", _fields.RegistrationCode.Value.Substring(15, 4), OverallContext.MemberState.ToString)
                SaveRegistrySetting("Erts", _fields.RegistrationCode.Value.Substring(20, 4), OverallContext.MemberState.ToString)

            Case RegisterFields.RegistrationState.Registered
                'Store the registration-year for easy and fast access
                OverallContext.MaxRegistrationYear = _fields.RegistrationYear
        End Select
    End Sub   'Register_Closing


    Private Sub Register_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lnkCnaUrl.Text = Localisation.ResourceManager.GetCaption("URLText", "Registration")
            Try
                ' The label text is set first because the setter makes the link span the whole
                ' current text.
                Me.Url = New Uri(Localisation.ResourceManager.GetCaption("URL", "Registration"))
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                ' intentionally ignored, might be a badly formatted URL-string
                EH.Handler.Ignore(ex)
            End Try
            fldUnlockCode.Text = Localisation.ResourceManager.GetCaption("UnlockCode", "Register")
            btnRegister.Text = Localisation.ResourceManager.GetCaption("RegisterOnline", "Register")
            btnUnregister.Text = Localisation.ResourceManager.GetCaption("Unregister", "Register")
            btnCancel.Text = Localisation.ResourceManager.GetCaption("Close", "Register")
            btnGenerateProductCode.Text = Localisation.ResourceManager.GetCaption("GenerateProductCode", "Register")
            fldProductCode.Text = Localisation.ResourceManager.GetCaption("ProductCode", "Register")
            fldRegistrationCode.Text = Localisation.ResourceManager.GetCaption("RegistrationCode", "Register")
            fldUnlockCode.Text = Localisation.ResourceManager.GetCaption("UnlockCode", "Register")
        Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then Throw
            EH.Handler.Log(ex)
        End Try

        lnkBuyIdepProductCode.Text = JALVEDOR_TEXT
        lnkBuyIdepProductCode.Links.Clear()
        ' This link must exist before EvaluateAll runs below, because _fields_Evaluated adjusts
        ' Links(0).
        lnkBuyIdepProductCode.Links.Add(0, lnkBuyIdepProductCode.Text.Length, JALVEDOR_ORDER_LINK)
        _toolTip.SetToolTip(lnkBuyIdepProductCode, JALVEDOR_ORDER_LINK)

        ' LoadDataRow ignores the row and fills the fields from the registry through
        ' OnLoadDataRow.
        _fields = New RegisterFields
        _fields.LoadDataRow(Nothing)

        With _fields
            '  Associate the fields with the entry controls
            ConnectControl(.ProductCode, Me.fldProductCode)
            ConnectControl(.RegistrationCode, Me.fldRegistrationCode)
            Me.fldRegistrationCode.Selectable = True
            ConnectControl(.UnlockCode, Me.fldUnlockCode)
            fldProductCode.CharacterCasing = CharacterCasing.Upper

            '  Evaluate the fields to ensure the screen gets initialized
            .EvaluateAll(True)
        End With

    End Sub    'Register_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

#End Region  'Sub Register_Load()

#End Region  'form-event code

#Region "control-event code"

    Private Sub btnGenerateProductCode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGenerateProductCode.Click
        ' A code is generated only while there is no valid registration code, so an existing one
        ' is never overwritten.
        If Not _fields.RegistrationCode.IsValid Then
            Dim secondsSince2002 As Long
            Dim memberStateProductCodeBuddy As String
            Dim generatedProductCode As String

            Dim localTime As DateTime = DateTime.Now
            Dim timeSinceStartIDEP2002 As TimeSpan = localTime.Subtract(New DateTime(2002, 1, 1, 0, 0, 0))
            ' TotalSeconds * 10000 counts in tenths of a millisecond, so 1.5 s gives 15000. The
            ' modulus is 0xFFFFFFFFFFF, so the result never needs more than 11 hex digits, which
            ' the PadLeft(11) below relies on.
            secondsSince2002 = CType(timeSinceStartIDEP2002.TotalSeconds * 10000, Long) Mod 17592186044415L

            'add zero to the buddy when the member state is unknown, only the buddy-digit of the productcode is important
            memberStateProductCodeBuddy = "0"
            Select Case OverallContext.MemberState
                Case Culture.EU.MemberState.BE : memberStateProductCodeBuddy = "B"
                Case Culture.EU.MemberState.FR : memberStateProductCodeBuddy = "F"
            End Select
            generatedProductCode = memberStateProductCodeBuddy & Convert.ToString(secondsSince2002, 16).ToUpper(System.Globalization.CultureInfo.InvariantCulture).PadLeft(11, "0"c)
            ' The buddy letter plus 11 hex digits make 12 characters, cut into three groups of 4.
            ' For example "B" & "0000012ABCD" becomes "B000-0012-ABCD", which is 14 characters and
            ' matches PRODUCTCODELENGTH and the product code mask.
            generatedProductCode = generatedProductCode.Substring(0, 4) & "-" & generatedProductCode.Substring(4, 4) & "-" & generatedProductCode.Substring(8, 4)

            _fields.ProductCode.Value = generatedProductCode

            _fields.EvaluateAll(False)
        End If
    End Sub

#Region "Sub lnkBuyIdepLicence_LinkClicked(..) Handles lnkBuyIdepProductCode.LinkClicked"
    Private Sub lnkBuyIdepLicence_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkBuyIdepProductCode.LinkClicked

        ' The clicked link is marked visited before any checks, so it shows as visited even if no
        ' browser is opened.
        lnkBuyIdepProductCode.Links.Item(lnkBuyIdepProductCode.Links.IndexOf(e.Link)).Visited = True

        Dim s As String = CStr(e.Link.LinkData)
        If s IsNot Nothing And (s.StartsWith("www") Or s.IndexOf("://") > 0) Then
            ' The order page opens only with a valid registration code, appended as ?rc= together
            ' with the language.
            If _fields.RegistrationCode.IsValid Then
                s = s & REG_ARG & _fields.RegistrationCode.Value & LANG_ARG & Culture.EU.ConvertLanguage(Deployment.Language)
                SystemSupport.Utility.Open(s)
            End If
        End If
    End Sub     'lnkBuyIdepLicence_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
#End Region   'Sub lnkBuyIdepLicence_LinkClicked(..) Handles lnkBuyIdepProductCode.LinkClicked

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

        Dim returnMessage As String

#Region "redetermine registrationcode with the computer's usid and secure it with a valid erts"
        ' Skip if asked not to do the heavy Windows search for disks
        If Not "True".Equals(ConfigurationManager.AppSettings("SkipSysDiskCheck"), StringComparison.OrdinalIgnoreCase) AndAlso Not _fields.RegistrationCode.Value Is Nothing AndAlso _fields.RegistrationCode.Value.Length = _fields.RegistrationCode.MaxLength Then
            Dim usidFromDatabase As String = _fields.RegistrationCode.Value.Substring(15, 4)
            Dim usidFromWindows As String = ComputeUSID()

            If Not usidFromWindows.Equals(usidFromDatabase, StringComparison.OrdinalIgnoreCase) Then
                Dim erts As String = GetRegistrySetting("ERTS", OverallContext.MemberState.ToString)
                ' A stored erts is reused only when it passes CheckSumOk together with the current
                ' product code and usid. Otherwise a new one is computed and persisted, so later
                ' evaluations find the same value.
                If erts = String.Empty OrElse Not CheckSumOk(_fields.ProductCode.Value & "-" & usidFromWindows & "-" & erts) Then
                    erts = ComputeERTS(_fields.ProductCode.Value, usidFromWindows)
                    SaveRegistrySetting("ERTS", erts, OverallContext.MemberState.ToString)
                End If
                ' Use this data to call register
                _fields.RegistrationCode.Value = _fields.ProductCode.Value & "-" & usidFromWindows & "-" & erts
            End If
        End If
#End Region ' redetermine registrationcode with the computer's usid and secure it with a valid erts

        returnMessage = CallPritalorServer(REGISTER_PAGE & CODE_ARG & _fields.RegistrationCode.Value & LANG_ARG & Culture.EU.ConvertLanguage(Deployment.Language) & RegistrationInfo())
        ' CallPritalorServer returns Nothing on failure, and VB's = treats Nothing as equal to
        ' String.Empty, so this check also catches a failed call.
        If returnMessage = String.Empty Then
            Localisation.Message.ShowInformation("NoInterNetTryInBrowser", Me.Url)
            Return
        End If

        ' The reply is expected to contain "PDV spRegister returned {status|payload}". Without
        ' that marker the result is empty and nothing is shown, but the fields are still
        ' re-evaluated.
        returnMessage = BeforeFirst(AfterFirst(returnMessage, "PDV spRegister returned {"), "}")
        If returnMessage <> String.Empty Then
            Dim status As String = BeforeFirst(returnMessage, "|")
            If (status = "Success") Then
                _fields.UnlockCode.Value = "" ' first reset the screen
                _fields.UnlockCode.Value = AfterFirst(returnMessage, "|")
            ElseIf (status = "UnknownProductCode") Then
                ' the register page will take the user to the Jalvedor-site where he can buy a valid code for a reasonable price
                Localisation.Message.ShowInformation("PayForProductFirst", _fields.ProductCode.Value)
            ElseIf (status = "RegisteredOtherMachine") Then
                Localisation.Message.ShowInformation("RegisteredOtherMachine", _fields.ProductCode.Value)
                _fields.UnlockCode.Value = ""
            Else
                Localisation.Message.ShowInformation("RegistrationServerError", status, _fields.ProductCode.Value)
            End If
        End If
        _fields.EvaluateAll(False)
    End Sub    'btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

    Public Shared Function CallPritalorServer(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then
            Return Nothing
        End If

        Dim parsedUrl As Uri = New Uri(url)
        Dim upgrMgr As Maintenance.UpgradeManager = Nothing
        Try
            Dim success As Boolean = False
            Dim attempts As Int32 = 0
            ' Try at most two times
            While Not success AndAlso attempts < 2
                ' Assume that you don't get a http proxy via the anonymous connection.
                upgrMgr = New Maintenance.UpgradeManager(parsedUrl, True)
                Dim result As String = String.Empty
                success = upgrMgr.GetFileData(url, result)
                If success Then
                    Return result
                End If
                Threading.Thread.Sleep(1000)
                attempts += 1
                upgrMgr.Dispose()
            End While
            Return Nothing
        Catch ex As System.Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
            Return Nothing
        Finally
            ' The manager still held when the loop returns or throws is disposed here.
            If upgrMgr IsNot Nothing Then
                upgrMgr.Dispose()
            End If
        End Try
    End Function

#End Region  'control-event code

#Region "Function _fields_Evaluated(ByVal isValid As Boolean)"
    Private Sub _fields_Evaluated(ByVal isValid As Boolean) Handles _fields.Evaluated
        Dim s As String = Nothing
        Dim linkText As String = "???"

        Me.btnGenerateProductCode.Visible = False
        Me.lnkBuyIdepProductCode.Visible = False

        With _fields

            Select Case .State
                Case RegisterFields.RegistrationState.Blank
                    Dim unregisterCode As String

                    linkText = Localisation.ResourceManager.GetCaption("BuyProductCode", "Register")
                    s = Localisation.Message.GetMessage("InfoBlank")

                    Me.btnRegister.Visible = False
                    Me.btnUnregister.Visible = False
                    Me.btnGenerateProductCode.Visible = True
                    Me.btnGenerateProductCode.BringToFront()


                    ' A deinstall code left by an unregister whose confirmation is still missing
                    ' is shown here, with "#" turned into a line break.
                    unregisterCode = GetRegistrySetting("DeInstallcode", OverallContext.MemberState.ToString)
                    If unregisterCode <> String.Empty Then
                        Me.UnregisterNotification.Text = Localisation.Message.GetMessage("NoInterNetDeInstall", UNREGISTER_PAGE, unregisterCode).Replace("#", vbCrLf)
                        Me.UnregisterNotification.Visible = True
                    End If

                Case RegisterFields.RegistrationState.RegistrationCodeGiven
                    linkText = Localisation.ResourceManager.GetCaption("BuyProductCode", "Register")

                    Dim registerText As String = Localisation.ResourceManager.GetCaption("RegisterOnline", "Register")
                    btnRegister.Text = registerText
                    s = Localisation.Message.GetMessage("InfoBuyIdepProductCode", linkText, JALVEDOR_ORDER_LINK, registerText)

                    Me.btnRegister.Visible = True
                    Me.btnUnregister.Visible = False
                    Me.lnkBuyIdepProductCode.Visible = True
                    Me.lnkBuyIdepProductCode.BringToFront()

                Case RegisterFields.RegistrationState.Registered
                    linkText = Localisation.ResourceManager.GetCaption("RenewIdepProductCode", "Register")
                    ' The renewal wording is used only while the registration year is below
                    ' MaxYear.
                    If _fields.RegistrationYear < OverallContext.MaxYear Then
                        s = Localisation.Message.GetMessage("InfoRegistered", _fields.RegistrationYear, linkText, JALVEDOR_ORDER_LINK)
                    Else
                        s = Localisation.Message.GetMessage("InfoRegisteredNoRenew", _fields.RegistrationYear, linkText, JALVEDOR_ORDER_LINK)
                    End If
                    ' Each sentence of the invoice status gets its own line.
                    s &= "\line\line " & OverallContext.InvoiceStatusMessage.Replace(". ", ".\line ")
                    SaveRegistration(.RegistrationCode.Value, .RegistrationYear, .UnlockCode.Value, OverallContext.MemberState.ToString)

                    Me.btnRegister.Visible = True
                    Me.btnUnregister.Visible = True
                    Me.lnkBuyIdepProductCode.Visible = True
                    Me.lnkBuyIdepProductCode.BringToFront()

                Case RegisterFields.RegistrationState.Expired
                    linkText = Localisation.ResourceManager.GetCaption("RenewIdepProductCode", "Register")
                    s = Localisation.Message.GetMessage("InfoExpired", _fields.RegistrationYear, linkText, JALVEDOR_ORDER_LINK)
                    Me.btnRegister.Visible = True
                    Me.btnUnregister.Visible = True
                    Me.lnkBuyIdepProductCode.Visible = True
                    Me.lnkBuyIdepProductCode.BringToFront()

            End Select

            Instruction.Clear()
            ' Colour table entry 1 is red, so message text can switch to it with \cf1. Each pass
            ' replaces pairs of CRLF, and the passes are repeated to collapse longer runs. "\n"
            ' and "\t" are the literal two-character sequences, since VB strings have no escapes.
            Instruction.Rtf = "{\rtf1\ansi {\colortbl;\red255\green0\blue0;}" & s.Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf, "\line ").Replace("|", "\line ").Replace("#", "\line ").Replace("\n", "\line ").Replace("\t", vbTab) & " }"

            Dim canRegisterText As String = String.Empty
            If Me.btnRegister.Visible Then
                canRegisterText = Localisation.ResourceManager.GetCaption("CanRegister", "Register")
            End If
            If Me.btnUnregister.Visible Then
                ' The "#" becomes a line break in the RTF conversion below.
                canRegisterText &= "#" & Localisation.ResourceManager.GetCaption("CanDeRegister", "Register")
            End If
            If Not String.IsNullOrEmpty(canRegisterText) Then
                Me.CanRegister.Visible = True
                Me.CanRegister.Rtf = "{\rtf1\ansi {\colortbl;\red255\green0\blue0;}" & canRegisterText.Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf & vbCrLf, "\line ").Replace(vbCrLf, "\line ").Replace("|", "\line ").Replace("#", "\line ").Replace("\n", "\line ").Replace("\t", vbTab) & " }"
            End If
        End With

        lnkBuyIdepProductCode.Text = linkText
        ' Links(0) is the link added in Load, and its length must follow the new text or only part
        ' of the label would be clickable.
        lnkBuyIdepProductCode.Links(0).Length = linkText.Length
    End Sub   'Function _fields_Evaluated(ByVal isValid As Boolean) Handles _fields.Evaluated
#End Region 'Function _fields_Evaluated(ByVal isValid As Boolean) Handles _fields.Evaluated

#Region "Function btnUnregister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUnregister.Click()"
    Private Sub btnUnregister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUnregister.Click
        Dim productCode As String = GetRegistrySetting("ProductCode", OverallContext.MemberState.ToString)
        Dim erts As String = GetRegistrySetting("Erts", OverallContext.MemberState.ToString)
        Dim DACcode As String = GetRegistrySetting("DeInstallcode", OverallContext.MemberState.ToString)
        Dim returnMessage As String

        ' This applies only when both registered values are missing and a deinstall code remains,
        ' meaning local data was already cleared. The code is shown again instead of computing a
        ' new one.
        If productCode Is Nothing AndAlso erts Is Nothing AndAlso DACcode IsNot Nothing Then
            Localisation.Message.ShowInformation("UnloadedConfirmServer", DACcode)
            Return
        End If

        If Not Localisation.Message.Confirm("OkToUnregister") Then Return

        ' The deinstall code is computed and saved before the registered values are deleted,
        ' because it needs them. It stays stored until the server confirms success, so Blank state
        ' can still show it for manual use.
        DACcode = ComputeDeInstallCode(productCode, erts)
        SaveRegistrySetting("DeInstallcode", DACcode, OverallContext.MemberState.ToString)
        ' clear registered values
        DeleteRegistrySetting("ProductCode", OverallContext.MemberState.ToString)
        DeleteRegistrySetting("Erts", OverallContext.MemberState.ToString)
        DeleteRegistrySetting("Usid", OverallContext.MemberState.ToString)
        DeleteRegistrySetting("RegistrationYear", OverallContext.MemberState.ToString)
        DeleteRegistrySetting("Special", OverallContext.MemberState.ToString)

        returnMessage = CallPritalorServer(UNREGISTER_PAGE & CODE_ARG & DACcode & RegistrationInfo())
        If returnMessage = String.Empty Then
            Localisation.Message.ShowInformation("NoInterNetDeInstall", UNREGISTER_PAGE, DACcode)
        Else
            ' The unregister reply is expected to contain "PDV spUnRegister returned
            ' {status|param}". An empty reply or a missing marker is treated like no connection.
            returnMessage = BeforeFirst(AfterFirst(returnMessage, "PDV spUnRegister returned {"), "}")
            If returnMessage = String.Empty Then
                Localisation.Message.ShowInformation("NoInterNetDeInstall", UNREGISTER_PAGE, DACcode)
            Else
                Dim status As String = BeforeFirst(returnMessage, "|")
                Dim param As String = AfterFirst(returnMessage, "|")
                If status = "Success" Then
                    Localisation.Message.ShowInformation("CodeUnregistered", productCode)
                    DeleteRegistrySetting("DeInstallcode", OverallContext.MemberState.ToString)
                ElseIf status = "NoMatchingProductCodeUsidPair" Then
                    ' special status: the usid's do not match. So this DAC is invalid.
                    ' This should not occur when all links are followed, apparently incorrect or incomplete information is being passed...
                    Localisation.Message.ShowInformation("NoMatchingProductCodeUsidPair", param)
                ElseIf status = "IllegalDic" Then
                    ' The principal cause for this problem is that IIS is (probably incorrectly) configured
                    ' to redirect the URL given to Register to one with a lower case 'r'.
                    Localisation.Message.ShowInformation("IllegalDic", DACcode)
                    _fields.UnlockCode.Value = ""
                Else
                    Localisation.Message.ShowInformation("RegistrationServerError", status, DACcode)
                End If
            End If
        End If
        ' The local registration is already gone at this point, so the screen is cleared whatever
        ' the server answered.
        _fields.Reset()
        _fields.ProductCode.Value = Nothing
        _fields.RegistrationCode.Value = Nothing
        _fields.UnlockCode.Value = Nothing
        _fields.EvaluateAll(False)
    End Sub
#End Region 'Function btnUnregister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUnregister.Click()

#Region "Function Instruction_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles Instruction.LinkClicked"
    Private Sub Instruction_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles Instruction.LinkClicked
        Try
            SystemSupport.Utility.Open(e.LinkText)
        Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then Throw
            EH.Handler.Log(ex)
        End Try
    End Sub
#End Region 'Function Instruction_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles Instruction.LinkClicked

#Region "Function lnkCnaUrl_LinkClicked(..) Handles lnkCnaUrl.LinkClicked"
    Private Sub lnkCnaUrl_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCnaUrl.LinkClicked
        Try
            ' Only http and https addresses are passed to the shell.
            If _url IsNot Nothing AndAlso (_url.Scheme = Uri.UriSchemeHttp Or _url.Scheme = Uri.UriSchemeHttps) Then
                SystemSupport.Utility.Open(_url.ToString)
            End If
        Catch ex As Exception
            If EH.Handler.IsCritical(ex) Then Throw
            EH.Handler.Log(ex)
        End Try
    End Sub     'lnkCnaUrl_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
#End Region   'Function lnkCnaUrl_LinkClicked(..) Handles lnkCnaUrl.LinkClicked

#Region "class RegisterFields"
    Private Class RegisterFields
        Inherits InfluenceGroup

#Region "Enum RegistrationState"
        ' This enum will be exposed to calling code.
        Public Enum RegistrationState
            Blank
            RegistrationCodeGiven
            Registered
            Expired
            Unregistering
        End Enum
#End Region  ' Enum RegistrationState

#Region "class valProductCode"
        Private Class valProductCode
            Inherits TextValidator

            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                Dim _fields As RegisterFields = CType([field].InfluenceGroup, RegisterFields)

                [field].Mandatory = True
                '  Take the productcode from the registrationcode if the field
                '  rwinRegistrationCode contains a validated value.
                If [field].InfluencedBy Is _fields.RegistrationCode AndAlso _
                   _fields.RegistrationCode.Value IsNot Nothing AndAlso _
                   _fields.RegistrationCode.Value.Length > PRODUCTCODELENGTH AndAlso _
                   _fields.RegistrationCode.Value.Substring(0, PRODUCTCODELENGTH) <> [field].Value Then
                    ' The registration code's first 14 characters are copied here only when they
                    ' differ from the current value. This guard stops the product code and
                    ' registration code from re-triggering each other endlessly through their
                    ' influence lists.
                    [field].Value = _fields.RegistrationCode.Value.Substring(0, PRODUCTCODELENGTH)
                End If

                MyBase.Evaluate([field])

                '  Make the field invalid in case it doesn't start with F, A or B
                If Not [field].IsEmpty AndAlso [field].IsValid AndAlso _
                   Not [field].Value.StartsWith("F") AndAlso _
                   Not [field].Value.StartsWith("A") AndAlso _
                   Not [field].Value.StartsWith("B") Then
                    ' A value that passes the mask is still rejected unless it starts with F, A or
                    ' B.
                    [field].IsValid = False
                End If

            End Sub

        End Class
#End Region  ' class valProductCode

#Region "class valRegistrationCode"
        Private Class valRegistrationCode
            Inherits TextValidator

            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                [field].Mandatory = True
                ' By default, an empty or a correct value is okay
                MyBase.Evaluate([field])

                Dim _fields As RegisterFields = CType([field].InfluenceGroup, RegisterFields)

                If [field].InfluencedBy Is [field] Then
                    ' A partly typed code counts as empty rather than invalid, so no error shows
                    ' while typing.
                    If [field].Value Is Nothing OrElse [field].Value.Length < [field].MaxLength Then
                        [field].IsEmpty = True
                    ElseIf CheckSumOk([field].Value) Then
                        [field].IsValid = True
                        Dim erts As String = [field].Value.Substring(20, 4)
                        ' the next information must be remembered with as only goal that it can be computed again to check the ERTS 
                        ' but also because one can be sitting behind a connection with a fluctuating external ip (if no fixed ip caching)
                        SaveRegistrySetting("ERTS", erts, OverallContext.MemberState.ToString)
                    Else
                        [field].IsValid = False
                    End If
                Else
                    If _fields.ProductCode.IsValid Then
                        Dim usid As String = ComputeUSID()
                        Dim erts As String = GetRegistrySetting("ERTS", OverallContext.MemberState.ToString)
                        If erts = String.Empty OrElse Not CheckSumOk(_fields.ProductCode.Value & "-" & usid & "-" & erts) Then
                            erts = ComputeERTS(_fields.ProductCode.Value, usid)
                            SaveRegistrySetting("ERTS", erts, OverallContext.MemberState.ToString)
                        End If
                        ' When the product code changes, the registration code is rebuilt from it,
                        ' this machine's usid and a checksum-valid erts. An empty product code
                        ' clears the registration code, and an invalid one leaves it as it is.
                        [field].Value = _fields.ProductCode.Value & "-" & usid & "-" & erts
                    ElseIf _fields.ProductCode.IsEmpty Then
                        [field].Value = ""
                    End If
                End If

                ' The value may have changed above, so it is validated again.
                MyBase.Evaluate([field])
            End Sub

        End Class
#End Region    ' class valRegistrationCode

#Region "class ValUnlockCode"
        Private Class ValUnlockCode
            Inherits TextValidator

            '  To have a linear time growth as time passes and hence register penetration in net is higher and higher ..
            Dim _sleepTimer As Integer = 0

            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                MyBase.Evaluate([field])
                Dim _fields As RegisterFields = CType([field].InfluenceGroup, RegisterFields)

                Try
                    [field].Mandatory = True
                    If _fields.RegistrationCode.IsValid Then
                        [field].Visible = True
                        ' By default, an empty or a correct value is okay
                        MyBase.Evaluate([field])

                        '  Test the unlockcode ..
                        If [field].IsValid Then
                            ' The product code is the first 14 characters and the erts is at
                            ' offset 20. CheckUnlockCode returns the registration year, and
                            ' anything not above zero counts as a rejected code.
                            Dim registrationYear As Integer = CheckUnlockCode(_fields.RegistrationCode.Value.Substring(0, PRODUCTCODELENGTH), _fields.RegistrationCode.Value.Substring(20, 4), [field].Value)
                            [field].IsValid = registrationYear > 0
                            If [field].IsValid Then
                                _fields._registrationYear = registrationYear
                                _sleepTimer = 0
                                ' A successful unlock means any pending deinstall code from an
                                ' earlier unregister is no longer shown.
                                DeleteRegistrySetting("DeInstallcode", OverallContext.MemberState.ToString)
                            Else
                                ' Each failed unlock check blocks the calling thread longer: 0 s,
                                ' then 1 s, 2 s, and so on, capped at 30 s. The counter lives in
                                ' this validator instance and resets only after a successful
                                ' check.
                                System.Threading.Thread.Sleep(_sleepTimer * 1000)
                                _sleepTimer += 1
                                _sleepTimer = Math.Min(30, _sleepTimer)
                            End If
                        End If
                    Else
                        ' Without a valid registration code the unlock code is cleared and hidden,
                        ' which keeps the state at RegistrationCodeGiven or Blank.
                        [field].Value = ""
                        [field].Visible = False
                        [field].IsValid = False
                    End If
                Catch ex As System.Exception
                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then
                        Throw New EH.AppException(ex)
                    End If
                End Try
            End Sub

        End Class
#End Region   '  Class ValUnlockCode

#Region "Fields (data and interface)"
        Private _state As RegistrationState
        Private _productCode As TextField
        Private _registrationCode As TextField
        Private _unlockCode As TextField
        Private _registrationYear As Integer
#End Region  ' Fields (data and interface)

#Region "Properties implementing the interface"
        Public ReadOnly Property State() As RegistrationState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property ProductCode() As TextField
            Get
                Return _productCode
            End Get
        End Property

        Public ReadOnly Property RegistrationCode() As TextField
            Get
                Return _registrationCode
            End Get
        End Property

        Public ReadOnly Property UnlockCode() As TextField
            Get
                Return _unlockCode
            End Get
        End Property

        Public ReadOnly Property RegistrationYear() As Integer
            Get
                Return _registrationYear
            End Get
        End Property
#End Region  ' Properties implementing the interface

#Region "Sub New()"
        Public Sub New()
            MyBase.New("RegisterFields")
            SetupFields()
        End Sub
#End Region  ' Sub New()

#Region "Overrides Function OnLoadDataRow(...)"
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
            Dim productCode As String = Nothing
            Dim usid As String = Nothing
            Dim erts As String = Nothing
            Dim unlockCode As String = Nothing
            Dim error_code As Integer

            error_code = GetScreenColor(productCode, usid, erts, unlockCode, OverallContext.MemberState.ToString)
            If error_code <= -20 Then
                Return True
            End If

            '  Pick up the values retrieved and display them
            _productCode.Value = productCode
            ' GetScreenColor's result selects how much is filled in. At -20 or below nothing is
            ' filled. Above -20 but at -14 or below, only the product code is filled. Up to 0, the
            ' registration code is added as well. A positive value is the registration year, and
            ' the unlock code is also filled.
            If error_code <= -14 Then
                Return True
            End If
            ' The registration code is rebuilt here from its three stored parts in the 14+4+4
            ' layout.
            _registrationCode.Value = productCode & "-" & usid & "-" & erts
            If error_code <= 0 Then
                Return True
            End If
            _unlockCode.Value = unlockCode
            _registrationYear = error_code

            Return True
        End Function   'OnLoadDataRow(ByVal row As DataRow) As Boolean
#End Region  ' Overrides Function OnLoadDataRow(...)

#Region "Overrides Function OnSaveDataRow(...)"
        ''' <summary>
        ''' No value is returned, so the function yields False, the Boolean default.
        ''' </summary>
        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
            ' Reuse the code of the registration window itself by just closing it
        End Function
#End Region  ' Overrides Function OnSaveDataRow(...)

#Region "Private methods"
#Region "Sub SetupFields()"
        ''' Invoked by the constructor and initializes the data and control fields.
        Private Sub SetupFields()
            _state = RegistrationState.Blank

            _productCode = New TextField("ProductCode", New valProductCode, Me)
            '  Set field properties according to company or engineer
            _productCode.Mask = "HHHH-HHHH-HHHH"
            _productCode.Mandatory = True

            _registrationCode = New TextField("RegistrationCode", New valRegistrationCode, Me)
            '  Set field properties according to company or engineer
            _registrationCode.Mask = "HHHH-HHHH-HHHH-HHHH-HHHH"
            _registrationCode.Mandatory = True
            ' The registration code is derived, not typed, and Load keeps it selectable so it can
            ' still be copied.
            _registrationCode.Enabled = False

            _unlockCode = New TextField("UnlockCode", New ValUnlockCode, Me)
            '  Set field properties according to company or engineer
            _unlockCode.Mask = "HHHH-HHHH"
            _unlockCode.Mandatory = True

            AssignInfluenceLists()
        End Sub  'SetupFields ()
#End Region    'Sub SetupFields()

#Region "Sub AssignInfluenceLists()"
        ''' <remarks>Assigns the "InfluencedBy"-field to those fields which must 
        ''' know that some field's status has changed.</remarks>
        Private Sub AssignInfluenceLists()

            ' The product code and registration code influence each other, and the registration
            ' code also drives the unlock code.
            AssignInfluenceList(_productCode, _registrationCode)
            AssignInfluenceList(_registrationCode, _unlockCode, _productCode)
        End Sub
#End Region 'Sub AssignInfluenceLists()   

#Region "Private Sub RegisterFields_Evaluated(...) Handles Me.Evaluated()"
        ''' <summary>Restore the values of the group's property _state after the screen's data verification
        ''' has finished.</summary>
        Private Sub RegisterFields_Evaluated(ByVal isValid As Boolean) Handles Me.Evaluated
            ' This handler only ever yields Blank, RegistrationCodeGiven or Registered. It needs a
            ' valid registration code first, then a valid unlock code.
            If RegistrationCode.IsValid = False Then
                _state = RegistrationState.Blank
            ElseIf _unlockCode.IsValid = False Then
                _state = RegistrationState.RegistrationCodeGiven
            Else
                _state = RegistrationState.Registered
            End If
        End Sub
#End Region    'Private Sub RegisterFields_Evaluated(...) Handles Me.Evaluated()

#End Region  ' Private methods

    End Class  '   private Class RegisterFields
#End Region '  class RegisterFields


#Region "Fields and Properties"
    '  To manage the fields in this form, as a group and individually
    Private WithEvents _fields As RegisterFields
#End Region  ' Fields and Properties

End Class    ' Public Class Register
End Namespace
