Imports IDEP.Context

Namespace Idep

  ''' <summary>
  ''' The licence registration of FR, PT and BE. The VAT and licence component
  ''' (bin/VatCheck.ell) can't load, so the start warns that the package must be registered, the
  ''' Registration dialog never gets a valid registration code, and the online registration and
  ''' payment checks are refused: the proxy preference points them at the local stand-in (the upgrade
  ''' site .ci/run serves on 127.0.0.1:8083, which refuses them).
  ''' </summary>
  Public Class RegistrationTests

    ''' <summary>Leaves only member state ms in the base folder (BE comes from Variants/BE).</summary>
    Private Shared Sub OnlyMemberState(ByVal s As Session, ByVal ms As String)
      If ms = "BE" Then s.Overlay("BE")
      For Each other As String In {"DK", "SE", "PT", "BE"}
        If other <> ms AndAlso Directory.Exists(Path.Combine(s.BaseFolder, other)) Then Directory.Delete(Path.Combine(s.BaseFolder, other), True)
      Next
    End Sub

    <Theory>
    <InlineData("PT")>
    <InlineData("BE")>
    Public Sub RegistrationStaysRefused(ByVal ms As String)
      Using s As New Session()
        OnlyMemberState(s, ms)
        Dim seen As New List(Of String)
        s.OnDialog(Of Global.IDEP.Screens.Register)(
          Sub(f)
            Session.FindControl(Of Button)(f, "btnGenerateProductCode").PerformClick()
            seen.Add(Session.FindControl(Of Control)(f, "btnRegister").Visible & "|" & Session.FindControl(Of Control)(f, "fldUnlockCode").Visible)
            Session.FindControl(Of Button)(f, "btnCancel").PerformClick()
          End Sub)
        s.Run(Sub()
                Assert.True(OverallContext.RegistrationRequired())
                Assert.Contains(s.Messages, Function(m) m.Contains("Must register"))
                s.Menu("Registration")
                ' Without the component no registration code (product, machine id, checksum) is
                ' valid: neither online registration nor an unlock code is offered.
                Assert.Equal({"False|False"}, seen)
                Assert.Equal(If(ms = "BE", 2015, 2012), OverallContext.MaxRegistrationYear)

                Global.IDEP.Settings.Preferences.ProxyConfiguration = New Inet.ProxyConfiguration("http://127.0.0.1:8083", Nothing, Nothing, Nothing)
                Try
                  Assert.Equal(OverallContext.PaymentStatus.Unknown, OverallContext.GetPaymentStatus())
                  Assert.Null(Global.IDEP.Screens.Register.CallPritalorServer(Global.IDEP.Screens.Register.REGISTER_PAGE & Global.IDEP.Screens.Register.CODE_ARG & "B000-0000-0000-0000-0000"))
                Finally
                  ' The process keeps registry values it has read; later sessions must go direct.
                  Global.IDEP.Settings.Preferences.ProxyConfiguration = New Inet.ProxyConfiguration("", "", "", "")
                End Try
              End Sub)
        Assert.True(s.LoggedIn)
      End Using
    End Sub

  End Class

End Namespace
