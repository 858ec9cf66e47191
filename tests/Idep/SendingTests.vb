Imports IDEP.Context

Namespace Idep

  ''' <summary>
  ''' The official message and its sending, run from the main window as the super user
  ''' does: File > Official output, the media chosen in its dialog. The collection centre's servers
  ''' are those .ci/run starts on 127.0.0.1 (IDEP_MAIL_DIR, IDEP_FTP_DIR, IDEP_POST_DIR).
  ''' </summary>
  Public Class SendingTests

    Private Const Psi As String = "12345678"

    ''' <summary>
    ''' The declarant 12345678 of member state ms and its approved declaration 1 (arrivals, one
    ''' line), as the program leaves them after entry and approval; the variant folder (if any) is
    ''' copied over the base folder first.
    ''' </summary>
    Private Shared Function Prepare(ByVal s As Session, ByVal ms As String, Optional ByVal overlay As String = Nothing) As String
      If overlay IsNot Nothing Then s.Overlay(overlay)
      ' The login offers every member-state folder; the one under test is the only one left.
      For Each other As String In New String() {"DK", "SE", "PT", "BE"}
        If other <> ms AndAlso Directory.Exists(Path.Combine(s.BaseFolder, other)) Then Directory.Delete(Path.Combine(s.BaseFolder, other), True)
      Next
      Dim folder As String = Path.Combine(s.BaseFolder, ms)
      ' local.mdb ships zipped: inflated here (the zip dropped) as the first start does, so the
      ' declarant's row can go in before the start.
      Dim zip As String = Path.Combine(folder, "local.mdb.zip")
      If File.Exists(zip) AndAlso Compression.Utility.Inflate(zip, folder) Then File.Delete(zip)
      AddDeclaration(folder, Psi, 1, 1)
      Return folder
    End Function

    ''' <summary>
    ''' The approved declaration number (arrivals in month of this year, one line) of the
    ''' declarant psi, which is added first when it is not there yet.
    ''' </summary>
    Private Shared Sub AddDeclaration(ByVal folder As String, ByVal psi As String, ByVal number As Integer, ByVal month As Integer)
      Dim database As String = Path.Combine(folder, "psi", psi & ".mdb")
      If Not File.Exists(database) Then
        Directory.CreateDirectory(Path.Combine(folder, "psi"))
        File.Copy(Path.Combine(folder, "Templates", "psi.mdb"), database)
        Session.Sql(Path.Combine(folder, "local.mdb"), "INSERT INTO Declarants (Declarant, Organisation, ContactPerson, ContactEmail, Recipient, CategoryArrival, CategoryDispatch, AgreementId, AuthenticationCode, SequenceNumber) VALUES ('" & psi & "', 'Sender Ltd', 'Jens', 'jens@127.0.0.1', '" & Path.GetFileName(folder) & "-CC', '2', '2', 'AG1', 'PW1', 1);")
      End If
      Dim period As String = Date.Today.Year & month.ToString("00")
      Session.Sql(database, "INSERT INTO ReturnHeaders (ReturnNumber, ReturnPeriod, ReturnFlow, ReturnType, ReturnCategory, IsCorrect, IsApproved, IsLocked, ApprovedStatus, LastItemNumber, LineCount, AggregatedLineCount, NetMassTotal, InvoiceTotal, StatisticalTotal, UnitsTotal) VALUES (" & number & ", '" & period & "', 'A', '1', '2', -1, -1, -1, 'A', 1, 1, 1, 100, 5000, 5000, 10);" & _
          "INSERT INTO ReturnLines (ReturnNumber, LineNumber, AggregatedLineNumber, IsValid, PartnerCountry, OriginCountry, TransactionCodeA, TransportMode, CN8Code, SupplementaryUnits, NetMass, InvoiceValue, StatisticalValue, GoodsDescription, PartnerVat) VALUES (" & number & ", 1, 1, -1, 'DE', 'DE', '1', '3', '01012100', 10, 100, 5000, 5000, 'Horses', 'DE123456789');" & _
          "INSERT INTO AggregatedLines SELECT * FROM ReturnLines WHERE ReturnNumber=" & number & ";")
    End Sub

    ''' <summary>File > Official output: the user picks the media (its option's name) and clicks OK.</summary>
    Private Shared Sub OfficialOutput(ByVal s As Session, ByVal media As String)
      s.OnDialog(Of Global.IDEP.Views.OfficialOutput)(
        Sub(d)
          Dim choice As RadioButton = Session.FindControl(Of RadioButton)(d, media)
          Assert.True(choice.Enabled, media & " is not offered")
          choice.Checked = True
          d.OkButton.PerformClick()
        End Sub)
      ' The log of what was just sent closes with its Close button (setting DialogResult alone
      ' does not close it).
      s.OnDialog(Of Global.IDEP.Views.SentMessages)(Sub(f) f.CancelButton.PerformClick())
      Try
        s.Menu("OfficialOutput")
      Catch ex As InvalidOperationException
        Throw New InvalidOperationException(ex.Message & ": " & String.Join(" / ", s.Dialogs.Concat(s.Messages)))
      End Try
    End Sub

    ''' <summary>Saved sending settings of the user (what System > EDI settings stores).</summary>
    Private Shared Sub EdiSetting(ByVal name As String, ByVal value As Object)
      Dim settings As New Configuration.UserSettings("EdiSettings", True, False)
      settings.Save(name, value)
    End Sub

    Private Shared Function IsSent(ByVal folder As String, Optional ByVal psi As String = Psi) As String
      Return Session.Sql(Path.Combine(folder, "psi", psi & ".mdb"), "SELECT group_concat(IsSent) FROM ReturnHeaders;")
    End Function

    Private Shared Function Newest(ByVal folder As String, ByVal pattern As String) As String
      If Not Directory.Exists(folder) Then Return Nothing
      Return Directory.GetFiles(folder, pattern, SearchOption.AllDirectories).OrderBy(Function(f) File.GetLastWriteTime(f)).LastOrDefault()
    End Function

    ''' <summary>
    ''' E-mail without Auto email: the message is left in OUT for the user's mail program,
    ''' logged and marked sent; the link of the window of sent messages opens (xdg-open) the
    ''' centre's web site (ms.xml URL) or, without one (Variants/DK-MAILTO), a mailto: link to the
    ''' centre's address.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, "http://127.0.0.1:8080/post")>
    <InlineData("DK-MAILTO", "mailto:intrastat@127.0.0.1")>
    Public Sub XmlMessageByPlainEmailIsWrittenLoggedAndMarkedSent(ByVal overlay As String, ByVal link As String)
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK", overlay)
        s.OnDialog(Of Global.IDEP.Views.SentMessages)(
          Sub(f)
            Dim label As LinkLabel = Session.FindControl(Of LinkLabel)(f, "lnkInfo2")
            label.GetType().GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(label, {New LinkLabelLinkClickedEventArgs(label.Links(0))})
            f.CancelButton.PerformClick()
          End Sub)
        s.Run(Sub() OfficialOutput(s, "optEmail"))
        Dim log As String = Environment.GetEnvironmentVariable("STUB_LOG")
        Assert.True(Session.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("xdg-open " & link & vbLf)), link)
        Dim sent As String = Newest(Path.Combine(s.BaseFolder, "OUT"), "*.xml")
        Assert.NotNull(sent)
        Dim xml As String = File.ReadAllText(sent)
        Assert.Contains("<PSIId>12345678</PSIId>", xml)
        Assert.Contains("<CN8Code>01012100</CN8Code>", xml)
        Assert.Equal("-1", IsSent(folder))
        Assert.Equal("NAEmail|-1|" & Path.GetFileName(sent), Session.Sql(Path.Combine(folder, "local.mdb"), "SELECT Mnemonic, IsCorrect, Filename FROM EdiLog;"))
      End Using
    End Sub

    ''' <summary>
    ''' A dispatch declaration (from 2019 the country of origin goes out for dispatches): each
    ''' item of the XML message holds its country of origin once.
    ''' </summary>
    <Fact>
    Public Sub DispatchItemHoldsItsCountryOfOriginOnce()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Session.Sql(Path.Combine(folder, "psi", Psi & ".mdb"), "UPDATE ReturnHeaders SET ReturnFlow='D';")
        s.Run(Sub() OfficialOutput(s, "optEmail"))
        Dim sent As String = Newest(Path.Combine(s.BaseFolder, "OUT"), "*.xml")
        Assert.True(sent IsNot Nothing, String.Join(" / ", s.Dialogs.Concat(s.Messages)))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(File.ReadAllText(sent), "<countryOfOriginCode>").Count)
      End Using
    End Sub

    ''' <summary>
    ''' FTP, also through the SFTP batch file FTP.bat, HTTP post, a dated folder for
    ''' upload by the user, telecom and diskette, SMTP e-mail: the message reaches the
    ''' server's folder (or the drive) and the log marks it correct.
    ''' </summary>
    <Theory>
    <InlineData("optFtp", "IDEP_FTP_DIR", False)>
    <InlineData("optFtp", "IDEP_FTP_DIR", True)>
    <InlineData("optFtp", "IDEP_FTP_DIR", True, "in box")>
    <InlineData("optPost", "IDEP_POST_DIR", False)>
    <InlineData("optInternet", Nothing, False)>
    <InlineData("optTelecom", Nothing, False)>
    <InlineData("optEmail", "IDEP_MAIL_DIR", False)>
    <InlineData("optDisk", "IDEP_DRIVE_A", False)>
    Public Sub EachMediaSendsToItsServer(ByVal media As String, ByVal server As String, ByVal ftpBatch As Boolean, Optional ByVal remoteFolder As String = Nothing)
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        ' A remote folder (inet.xml's Ftp Directory) whose name holds a space.
        If remoteFolder IsNot Nothing Then
          Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable(server), remoteFolder))
          File.WriteAllText(Path.Combine(folder, "inet.xml"), File.ReadAllText(Path.Combine(folder, "inet.xml")).Replace("</Ftp>", "<Directory>" & remoteFolder & "</Directory></Ftp>"))
        End If
        ' The diskette: a folder stands in for drive A: (IDEP_DRIVE_A).
        If media = "optDisk" Then Environment.SetEnvironmentVariable(server, Directory.CreateDirectory(Path.Combine(s.BaseFolder, "A")).FullName)
        Dim since As DateTime = DateTime.Now.AddSeconds(-1)
        s.Run(Sub()
                OverallContext.OfficialByPost = True
                EdiSetting("AutoEmail", media = "optEmail")
                EdiSetting("Smtp", True)
                EdiSetting("EmailLogging", True)
                EdiSetting("FtpBatch", ftpBatch)
                OfficialOutput(s, media)
              End Sub)
        Dim target As String
        If server IsNot Nothing Then
          target = Path.Combine(Environment.GetEnvironmentVariable(server), If(remoteFolder, ""))
        ElseIf media = "optTelecom" Then
          target = Path.Combine(folder, "Euterm", "sent")
        Else
          target = Path.Combine(s.BaseFolder, "OUT", Date.Today.ToString("yyyyMM"))
        End If
        Dim received As String = Newest(target, If(media = "optPost" OrElse media = "optDisk", "*.xml", "*"))
        Assert.NotNull(received)
        Assert.True(File.GetLastWriteTime(received) >= since, received)
        Assert.Contains(Psi, File.ReadAllText(received))
        Assert.Equal("-1", IsSent(folder))
        Assert.Equal("-1", Session.Sql(Path.Combine(folder, "local.mdb"), "SELECT IsCorrect FROM EdiLog;"))
        ' The result box names the media in words, not by a text key the language file lacks.
        Assert.DoesNotContain(s.Messages, Function(m) m.Contains(Localisation.ResourceManager.NoMatchIndicator))
      End Using
    End Sub

    ''' <summary>
    ''' SMTP e-mail: a line of the body that starts with a full stop arrives as written.
    ''' </summary>
    <Fact>
    Public Sub EmailBodyLineStartingWithAFullStopArrivesWhole()
      Dim subject As String = "Dots " & Guid.NewGuid().ToString("N")
      Using smtp As New Inet.SmtpClient("127.0.0.1", 2525)
        Assert.True(smtp.LogOn())
        Assert.True(smtp.StartMessage("intrastat@127.0.0.1", "jens@127.0.0.1", Nothing, Nothing, subject, "Attached." & vbCrLf & ".NET version" & vbCrLf))
        Assert.True(smtp.EndMessage())
      End Using
      Dim mail As String = Directory.GetFiles(Environment.GetEnvironmentVariable("IDEP_MAIL_DIR"), "*", SearchOption.AllDirectories).First(Function(f) File.ReadAllText(f).Contains(subject))
      Assert.Contains(vbLf & ".NET version" & vbLf, File.ReadAllText(mail))
    End Sub

    ''' <summary>
    ''' The text of a message file; BE's is compressed (zip) and then encrypted: the stand-in for
    ''' encrypt.dll wraps the zip between its header (ending in a blank line) and footer lines.
    ''' </summary>
    Private Shared Function Unwrap(ByVal file As String) As String
      Dim bytes As Byte() = IO.File.ReadAllBytes(file)
      Dim latin As String = Text.Encoding.GetEncoding("iso-8859-1").GetString(bytes)
      If Not latin.StartsWith("-----BEGIN") Then Return latin
      Dim start As Integer = latin.IndexOf(vbLf & vbLf) + 2
      Dim zip As String = file & ".zip"
      IO.File.WriteAllBytes(zip, bytes.Skip(start).Take(latin.LastIndexOf(vbLf & "-----END") - start).ToArray())
      Dim folder As String = file & ".d"
      Directory.CreateDirectory(folder)
      Assert.True(Compression.Utility.Inflate(zip, folder))
      Return IO.File.ReadAllText(Directory.GetFiles(folder)(0))
    End Function

    ''' <summary>
    ''' EDIFACT (BE, compressed and encrypted) and the CSV file (PT): the declaration's message in
    ''' the member state's format, left in the output folder for the user's mail program.
    ''' </summary>
    <Theory>
    <InlineData("BE", "BE", "*.EDI", "UNB+UNOC:3+")>
    <InlineData("PT", Nothing, "*.CSV", "INTRA-CH;202601;12345678;;01012100;DE;DE;")>
    Public Sub OtherFormats(ByVal ms As String, ByVal overlay As String, ByVal pattern As String, ByVal expected As String)
      Using s As New Session()
        Dim folder As String = Prepare(s, ms, overlay)
        s.Run(Sub() OfficialOutput(s, "optEmail"))
        Dim sent As String = Newest(Path.Combine(s.BaseFolder, "OUT"), pattern)
        Assert.NotNull(sent)
        Dim text As String = Unwrap(sent)
        Assert.Contains(expected.Replace("202601", Date.Today.Year & "01"), text)
        Assert.Contains(Psi, text)
        Assert.Equal("-1", IsSent(folder))
      End Using
    End Sub

    ''' <summary>
    ''' Where the declarant routes its own messages (ms.xml RoutingAddressUse P), the reverse routing
    ''' address saved in Administrative parameters is the sender's address in the EDIFACT UNB.
    ''' </summary>
    <Fact>
    Public Sub EdifactSenderIsTheRoutingAddressOfTheAdministrativeParameters()
      Using s As New Session()
        Dim folder As String = Prepare(s, "BE", "BE")
        Dim ms As String = Path.Combine(folder, "ms.xml")
        File.WriteAllText(ms, File.ReadAllText(ms).Replace("<MS N=""RoutingAddressUse"" V=""C""/>", "<MS N=""RoutingAddressUse"" V=""P""/>"))
        Session.Sql(Path.Combine(folder, "local.mdb"), "INSERT INTO LocalSettings (SettingName, SettingValue, SequenceNumber) VALUES ('ReverseRoutingAddress', 'SENDER01', 1);")
        s.Run(Sub() OfficialOutput(s, "optEmail"))
        Dim sent As String = Newest(Path.Combine(s.BaseFolder, "OUT"), "*.EDI")
        Assert.NotNull(sent)
        Assert.Contains("::SENDER01+", Unwrap(sent))
      End Using
    End Sub

    ''' <summary>
    ''' DK with ETS (the DK-ETS variant: ETS on, the fiscal return category): a fiscal return's
    ''' lines with a partner VAT number make the VIES list for SKAT, left by e-mail (plain file) in
    ''' the output folder; its records are what the VIES generator writes (header 00 with the
    ''' sender, line 02 with the period's last day, the declarant, the partner's country and number
    ''' and the goods and services amounts, total 10).
    ''' </summary>
    <Fact>
    Public Sub DkEtsWritesTheViesListForSkat()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK", "DK-ETS")
        Session.Sql(Path.Combine(folder, "psi", Psi & ".mdb"), "UPDATE ReturnHeaders SET ReturnCategory='F';")
        s.Run(Sub() OfficialOutput(s, "optEmail"))
        Dim sent As String = Newest(Path.Combine(s.BaseFolder, "OUT"), "SKAT_*.dat")
        Assert.NotNull(sent)
        Dim records As String() = Enumerable.Range(0, 4).Select(Function(i) File.ReadAllText(sent).Substring(i * 80, 80).TrimEnd()).ToArray()
        Assert.Equal("00" & Psi & "LISTE", records(0))
        Assert.Equal("0100001", records(1))
        Dim year As Integer = Date.Today.Year
        Assert.Equal("02" & New String(" "c, 10) & (year - 2000).ToString("00") & "0131" & Psi & "DE123456789   000000000005000+0000000000005000+", records(2))
        Assert.Equal("10000000001000000000010000+", records(3))
        Assert.Equal("-1", IsSent(folder))
      End Using
    End Sub

    ''' <summary>
    ''' BE sends by HTTP post through OneGate: the declaration's OneGate XML is kept in
    ''' the output folder and posted with the declarant's agreement id and authentication code to
    ''' the collection centre's site (ms.xml URL, the address the program uses with the setting
    ''' AdditionalSettings ScreenScrape); what arrives is the file the generator wrote.
    ''' </summary>
    <Fact>
    Public Sub BeSendsTheOneGateMessageByPost()
      Using s As New Session()
        Dim folder As String = Prepare(s, "BE", "BE")
        Dim since As DateTime = DateTime.Now.AddSeconds(-1)
        OneGateOutput(s)
        Dim kept As String = Newest(Path.Combine(s.BaseFolder, "OUT"), "OneGate_*_" & Psi & ".xml")
        Assert.NotNull(kept)
        Dim received As String = Path.Combine(Environment.GetEnvironmentVariable("IDEP_POST_DIR"), "received", Path.GetFileName(kept))
        Assert.True(File.Exists(received), String.Join(" / ", s.Dialogs.Concat(s.Messages)))
        Assert.True(File.GetLastWriteTime(received) >= since)
        Assert.Equal(File.ReadAllBytes(kept), File.ReadAllBytes(received))
        Assert.Contains("01012100", File.ReadAllText(received))
        Assert.Equal({"user=AG1", "password=PW1"}, File.ReadAllLines(received & ".fields"))
        Assert.Equal("-1", IsSent(folder))
        ' The log keeps the ticket the server answered (ticket * 100 + the message's number).
        Assert.True(CInt(Session.Sql(Path.Combine(folder, "local.mdb"), "SELECT MessageNumber FROM SentMessages;")) > 100)
      End Using
    End Sub

    ''' <summary>
    ''' Official output by post (BE: OneGate) with the setting AdditionalSettings ScreenScrape (in
    ''' IDEP.exe.config), which posts to the collection centre's site of ms.xml URL.
    ''' </summary>
    Private Shared Sub OneGateOutput(ByVal s As Session)
      Dim setting As Reflection.FieldInfo = GetType(Configuration.ApplicationSettings).GetField("_additionalSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
      s.Run(Sub()
              setting.SetValue(Nothing, "ScreenScrape")
              Try
                OfficialOutput(s, "optPost")
              Finally
                setting.SetValue(Nothing, Nothing)
              End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' When the OneGate site does not answer, the declaration is not marked as sent and the user
    ''' is told that the OneGate output failed.
    ''' </summary>
    <Fact>
    Public Sub OneGateWithoutAnswerIsNotMarkedSent()
      Using s As New Session()
        Dim folder As String = Prepare(s, "BE", "BE")
        Dim ms As String = Path.Combine(folder, "ms.xml")
        File.WriteAllText(ms, File.ReadAllText(ms).Replace("<MS N=""URL"" V=""http://127.0.0.1:8080/post""/>", "<MS N=""URL"" V=""http://127.0.0.1:9/post""/>"))
        OneGateOutput(s)
        Assert.Equal("0", IsSent(folder))
        Assert.Contains(s.Messages, Function(m) m.Contains("One gate direct not OK"))
      End Using
    End Sub

    ''' <summary>
    ''' The official message for a range of declarations and for all declarants (DK offers both): From 2 To 2
    ''' sends the declarant's declaration 2 alone; All declarants then sends what each declarant
    ''' still has to send, in one message.
    ''' </summary>
    <Fact>
    Public Sub RangeThenAllDeclarants()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        AddDeclaration(folder, Psi, 2, 2)
        AddDeclaration(folder, "87654321", 1, 1)
        Dim choose As Action(Of Global.IDEP.Views.OfficialOutput) = Nothing
        s.OnDialog(Of Global.IDEP.Views.OfficialOutput)(
          Sub(d)
            Session.FindControl(Of RadioButton)(d, "optEmail").Checked = True
            choose(d)
            d.OkButton.PerformClick()
          End Sub)
        s.OnDialog(Of Global.IDEP.Views.SentMessages)(Sub(f) f.CancelButton.PerformClick())
        Dim range, all, sentAfterRange As String
        s.Run(Sub()
                choose = Sub(d)
                           Dim first As Object = Session.FindControl(Of EntryControls.AnyEntry)(d, "pckFrom").Field : first.Value = "2"
                           Dim last As Object = Session.FindControl(Of EntryControls.AnyEntry)(d, "pckTo").Field : last.Value = "2"
                         End Sub
                s.Menu("OfficialOutput")
                range = File.ReadAllText(Newest(Path.Combine(s.BaseFolder, "OUT"), "*.xml"))
                sentAfterRange = IsSent(folder)
                choose = Sub(d) Session.FindControl(Of RadioButton)(d, "optAllPsis").Checked = True
                s.Menu("OfficialOutput")
                all = File.ReadAllText(Newest(Path.Combine(s.BaseFolder, "OUT"), "*.xml"))
              End Sub)
        Assert.Equal("0,-1", sentAfterRange)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(range, "<Declaration>").Count)
        Assert.Contains("<PSIId>" & Psi & "</PSIId>", range)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(all, "<Declaration>").Count)
        Assert.Contains("<PSIId>87654321</PSIId>", all)
        Assert.Equal("-1,-1", IsSent(folder))
        Assert.Equal("-1", IsSent(folder, "87654321"))
      End Using
    End Sub

    ''' <summary>
    ''' E-mail by MAPI: where Windows has a mail client (HKLM Windows Messaging Subsystem Mapi=1),
    ''' the EDI settings offer MAPI; the message goes as an attachment to the mail client (the
    ''' stand-in MAPI32 puts each attachment in MAPI_OUTBOX), addressed to the collection centre.
    ''' </summary>
    <Fact>
    Public Sub EmailByMapiHandsTheMessageToTheMailClient()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Dim outbox As String = Path.Combine(s.BaseFolder, "outbox")
        Directory.CreateDirectory(outbox)
        Const Subsystem As String = "SOFTWARE\Microsoft\Windows Messaging Subsystem"
        Environment.SetEnvironmentVariable("MAPI_OUTBOX", outbox)
        Try
          Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Subsystem).SetValue("Mapi", "1")
          s.Run(Sub()
                  EdiSetting("AutoEmail", True)
                  EdiSetting("Mapi", True)
                  OfficialOutput(s, "optEmail")
                End Sub)
        Finally
          Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Subsystem, False)
          Environment.SetEnvironmentVariable("MAPI_OUTBOX", Nothing)
        End Try
        Dim sent As String = Newest(outbox, "*.xml")
        Assert.True(sent IsNot Nothing, String.Join(" / ", s.Dialogs.Concat(s.Messages)))
        Assert.Contains("<PSIId>12345678</PSIId>", File.ReadAllText(sent))
        Assert.Equal("-1", IsSent(folder))
        Assert.Equal("Mapi|-1", Session.Sql(Path.Combine(folder, "local.mdb"), "SELECT Mnemonic, IsCorrect FROM EdiLog;"))
      End Using
    End Sub

    ''' <summary>
    ''' Main > Log lists the message just sent; its DeleteFiles command shows the files still
    ''' waiting in the output folder for the user's mail program, and deletes the ticked ones.
    ''' </summary>
    <Fact>
    Public Sub LogListsTheMessageAndDeleteFilesRemovesIt()
      Using s As New Session()
        Prepare(s, "DK")
        ' The collection centre names the attachment (%V the sender, %D the date, %T the time); the
        ' files waiting are found by that name (a name led by a declarant code counts only when
        ' the VAT component accepts the code, which it can't here).
        Dim inet As String = Path.Combine(s.BaseFolder, "DK", "inet.xml")
        File.WriteAllText(inet, File.ReadAllText(inet).Replace("</Email>", "<Attachment>IDEP_%V_%D%T.xml</Attachment></Email>"))
        Dim sent As String = Nothing
        Dim logged As Integer
        s.Run(Sub()
                OfficialOutput(s, "optEmail")
                sent = Newest(Path.Combine(s.BaseFolder, "OUT"), "*.xml")
                Assert.NotNull(sent)
                s.Menu("Log")
                Dim log As Global.IDEP.Actors.EdiLogListActor = s.ListActor(Of Global.IDEP.Actors.EdiLogListActor)()
                logged = log.DataSet.Tables(0).Rows.Count
                Assert.DoesNotContain(CType(log.View, ViewX.ListForm).Grid.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle)(), Function(c) c.HeaderText.StartsWith(Localisation.ResourceManager.NoMatchIndicator))
                s.OnDialog(Of Global.IDEP.Views.DeleteFiles)(
                  Sub(d)
                    Session.FindControl(Of CheckBox)(d, "chkAll").Checked = True
                    d.OkButton.PerformClick()
                  End Sub)
                Dim item As MenuHandling.MenuItem = MenuHandling.MenuHandler.FindMenuItem("DeleteFiles", log.View.ContextMenu)
                item.PerformClick()
                Application.DoEvents()
              End Sub)
        Assert.Equal(1, logged)
        Assert.True(s.Dialogs.Any(Function(d) d.StartsWith("DeleteFiles|")), String.Join(vbLf, s.Dialogs.Concat(s.Messages)))
        Assert.False(File.Exists(sent))
      End Using
    End Sub

    ''' <summary>
    ''' System > EDI settings, e-mail by SMTP to the server and port typed in; the next
    ''' official output by e-mail goes through that server.
    ''' </summary>
    <Fact>
    Public Sub EdiSettingsChooseTheSmtpServer()
      Using s As New Session()
        Dim folder As String = Prepare(s, "DK")
        Dim since As DateTime = DateTime.Now.AddSeconds(-1)
        s.Run(Sub()
                s.OnDialog(Of Global.IDEP.Views.EdiSettings)(
                  Sub(d)
                    Session.FindControl(Of CheckBox)(d, "chkAutoEmail").Checked = True
                    Session.FindControl(Of RadioButton)(d, "optSmtp").Checked = True
                    Session.FindControl(Of Control)(d, "fldEmailServer").Text = "127.0.0.1"
                    Session.FindControl(Of Control)(d, "fldEmailPortNumber").Text = "2525"
                    Session.FindControl(Of Control)(d, "fldFromEmail").Text = "jens@127.0.0.1"
                    Assert.True(d.OkButton.Enabled, "OK is disabled")
                    d.OkButton.PerformClick()
                  End Sub)
                s.Menu("EdiSettings")
                Assert.Equal("S"c, Global.IDEP.FieldSets.EdiSettingsRecord.OutputMethod)
                Assert.Equal("127.0.0.1", New Configuration.UserSettings("EdiSettings", True, False).GetString("EmailServer"))
                OfficialOutput(s, "optEmail")
              End Sub)
        Dim received As String = Newest(Environment.GetEnvironmentVariable("IDEP_MAIL_DIR"), "*")
        Assert.NotNull(received)
        Assert.True(File.GetLastWriteTime(received) >= since, received)
        Assert.Equal("-1", IsSent(folder))
      End Using
    End Sub

  End Class

End Namespace
