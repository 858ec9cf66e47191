Imports MdacFix

' MdacFix's jobs run through its own window and Core, on the fixture folder tests/data/mdac (small
' assemblies whose version information carries the internal names and versions the rules judge).
Public Class CheckAndFixTests
  Implements IDisposable

  ''' <summary>
  ''' Each test instance gets its own log file under a fresh GUID name, so tests never read another
  ''' run's output.
  ''' </summary>
  Private ReadOnly _log As String = Path.Combine(Path.GetTempPath(), "MdacFixTest_" & Guid.NewGuid().ToString("N") & ".txt")
  ''' <summary>
  ''' The tests read the regsvr32 command lines from the file this variable names.
  ''' </summary>
  Private ReadOnly _stubLog As String = Environment.GetEnvironmentVariable("STUB_LOG")
  ''' <summary>
  ''' Saved so Dispose can undo the working-directory change the first test makes.
  ''' </summary>
  Private ReadOnly _cwd As String = Environment.CurrentDirectory

  Public Sub New()
    MdacFix.EH.Handler.Instance.LogFile = _log
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    MdacFix.EH.Handler.Instance.LogFile = Nothing
    Environment.CurrentDirectory = _cwd
  End Sub

  ''' <summary>
  ''' CallerFilePath supplies this source's path; two GetDirectoryName steps turn
  ''' tests/MdacFix/CheckAndFixTests.vb into tests, giving tests/data/name.
  ''' </summary>
  Private Shared Function DataFolder(ByVal name As String, <Runtime.CompilerServices.CallerFilePath> Optional ByVal source As String = Nothing) As String
    Return Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(source)), "data", name)
  End Function

  Private Function RunWindow(ByVal folder As String, ByVal fix As Boolean) As String
    ' Set before the window is built, so the checks that open it already see the folder.
    Core.OverrideDirectory = folder
    Using window As New MdacFix.Gui()
      window.Show()
      ' Find searches child controls recursively; indexing (0) throws if no btnFix exists.
      If fix Then DirectCast(window.Controls.Find("btnFix", True)(0), Button).PerformClick()
      window.Close()
    End Using
    Return File.ReadAllText(_log)
  End Function

  <Fact>
  Public Sub CheckJudgesEachFileAndFixRegistersOnlyTheGoodOnes()
    ' The log must echo this version, and writing it needs write access to HKLM.
    Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\DataAccess").SetValue("FullInstallVer", "2.81.1117.0")
    Dim folder As String = DataFolder("mdac")
    ' Windows reports major version 6 for Vista through 8.1.
    Dim vista As Boolean = Environment.OSVersion.Version.Major = 6

    ' Given relative, as in ./start.sh mdacfix tests/data/mdac.
    Environment.CurrentDirectory = Path.GetDirectoryName(folder)
    ' "mdac" resolves against tests/data, so logged paths match Path.Combine(folder, ...).
    Dim log As String = RunWindow("mdac", True)

    Assert.Contains("USING USER SUPPLIED DIRECTORY", log)
    Assert.Contains("FullInstallVer = 2.81.1117.0", log)
    Assert.Contains("MISSING FILE: " & Path.Combine(folder, "System\msadc\msadce.dll"), log)
    ' 6.x passes the Vista rules only, 2.81 the older rules only; 2.50 fails both.
    Dim good As String = If(vista, "msado15.dll", "msjro.dll")
    Dim bad As String = If(vista, "msjro.dll", "msado15.dll")
    Assert.Contains("FIXING: " & Path.Combine(folder, "System\ado\" & good), log)
    Assert.DoesNotContain("FIXING: " & Path.Combine(folder, "System\ado\" & bad), log)
    ' oledb32.dll must never reach regsvr32.
    Assert.DoesNotContain("oledb32.dll", File.ReadAllText(_stubLog))
    Assert.Contains("INCORRECT VERSION!", log)
    Assert.Contains("REGISTER OK", log)
    Assert.Contains("regsvr32 " & Path.Combine(folder, "System\ado\" & good), File.ReadAllText(_stubLog))
  End Sub

  <Fact>
  Public Sub FixWithNothingThatPassedRegistersNothing()
    ' A new empty folder makes every expected file missing, so Fix has nothing to register.
    Dim empty As String = Path.Combine(Path.GetTempPath(), "mdac_empty_" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(empty)

    Dim log As String = RunWindow(empty, True)

    Assert.Contains("MISSING FILE: ", log)
    Assert.Contains("NO FILES FOUND THAT CAN BE REPAIRED", log)
  End Sub

End Class
