Namespace Idep

  ' Start and log in: IDEP.exe starts on the shipped base folder and logs the user in
  ' through the login dialog (LoginHandler against Users.xml); the main window shows the user's
  ' rights in its status bar and offers official output to super users only.
  Public Class StartTests

    <Theory>
    <InlineData("ADMIN", "ADMIN", "ADMIN - Super user", True)>
    <InlineData("USER", "user", "USER - Modify", False)>
    <InlineData("CONSULT", "CONSULT", "CONSULT - Consult", False)>
    Public Sub UserLogsInWithItsRights(ByVal user As String, ByVal password As String, ByVal shown As String, ByVal official As Boolean)
      Using s As New Session()
        Dim panels As String() = Nothing
        Dim hasOfficial As Boolean
        Assert.Equal(1, s.Run(user, password, Sub()
                                                panels = Session.Controls(Of StatusBar)(s.Mdi)(0).Panels.Cast(Of StatusBarPanel)().Select(Function(p) p.Text).ToArray()
                                                hasOfficial = Session.FindMenu("OfficialOutput", s.Mdi.Menu) IsNot Nothing
                                              End Sub))
        Assert.True(s.LoggedIn)
        Assert.Contains(shown, panels)
        Assert.Equal(official, hasOfficial)
      End Using
    End Sub

    ''' <summary>
    ''' A session whose message loop ends without the main window closing (RunGui then disposes
    ''' it, with a window's actions menu still in its main menu) leaves the next session's main
    ''' menu whole: Main (File) with Official output.
    ''' </summary>
    <Fact>
    Public Sub NextSessionKeepsTheMainMenu()
      Using s As New Session()
        s.Run(Sub() Application.ExitThread())
        Dim hasOfficial As Boolean
        s.Run(Sub() hasOfficial = Session.FindMenu("OfficialOutput", s.Mdi.Menu) IsNot Nothing)
        Assert.True(hasOfficial)
      End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
      Using s As New Session()
        Assert.Equal(1, s.Run("ADMIN", "ADMIX", Sub() Assert.True(False, "logged in with a wrong password")))
        Assert.False(s.LoggedIn)
        Assert.Contains("Login|refused", s.Dialogs)
      End Using
    End Sub


    ' Start-up background work: OverallContext.Initialise downloads ExtraInfo.txt from the
    ' member state's site (ms.xml NET_URL, here a local listener) and the start-up thread shows
    ' its message in the user's language.
    <Fact>
    Public Sub StartShowsTheSitesStartupMessage()
      Using s As New Session(), site As New Net.HttpListener()
        Dim port As Integer = New Random().Next(20000, 40000)
        site.Prefixes.Add("http://127.0.0.1:" & port & "/")
        site.Start()
        Dim ms As String = Path.Combine(s.BaseFolder, "DK", "ms.xml")
        File.WriteAllText(ms, File.ReadAllText(ms).Replace("http://127.0.0.1:8083/install/DK/", "http://127.0.0.1:" & port & "/"))
        Dim serve As New Threading.Thread(
          Sub()
            Try
              While True
                Dim c As Net.HttpListenerContext = site.GetContext()
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes("STARTUP_MESSAGE_EN" & vbCrLf & "New CN8 codes from 1 January." & vbCrLf)
                If Not c.Request.Url.AbsolutePath.EndsWith("/ExtraInfo.txt") Then c.Response.StatusCode = 404 : body = New Byte() {}
                c.Response.OutputStream.Write(body, 0, body.Length)
                c.Response.Close()
              End While
            Catch ex As Exception
            End Try
          End Sub)
        serve.IsBackground = True
        serve.Start()
        s.Run(Sub() Assert.True(Session.FindMenu("Psis", s.Mdi.Menu).Enabled))
        Assert.Contains(s.Messages, Function(m) m.EndsWith("|New CN8 codes from 1 January."))
        Assert.True(File.Exists(Path.Combine(s.BaseFolder, "DK", "ExtraInfo.txt")))
      End Using
    End Sub

  End Class

End Namespace
