' Runs an external telecom program on a prepared file and judges the result from the log that the
' program writes. Output picks a language-specific script if one sits beside the executable, and
' otherwise falls back to the default script. It then starts the process and reads the log.
' FileName and Info return state that Output sets, so they only carry values after Output has run.
Imports System
Imports System.IO
Imports System.Text

Imports Files = FileSystem
Imports IO = FileSystem.Utility
Imports Msg = Localisation.Message
Imports Res = Localisation.ResourceManager

Namespace IDEP.Output

  Public Class TelecomOutput
    Implements IOutputTarget

#Region " Fields "

    '----------------------------------------------------------------------------------------------------
    '   Fields
    '----------------------------------------------------------------------------------------------------

    Private _aborted As Boolean
    ''' <summary>
    ''' Holds only the file-name part of the last file passed to Output, without its directory;
    ''' FileName returns it.
    ''' </summary>
    Private _fileStem As String
    ''' <summary>
    ''' Holds the first line of the log from the last run, or Nothing if no log has been read yet.
    ''' </summary>
    Private _info As String

#End Region

#Region " Constructor & Destructor "

    '----------------------------------------------------------------------------------------------------
    '   Constructor & Destructor
    '----------------------------------------------------------------------------------------------------

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

    ''' <summary>
    ''' Dispose(Boolean) does nothing here, so disposing only suppresses finalisation; a subclass
    ''' can override the protected overload to release its own resources.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(CType(Me, IDisposable))
    End Sub

#End Region

#Region " Methods "

    '----------------------------------------------------------------------------------------------------
    '   Methods
    '----------------------------------------------------------------------------------------------------

    Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output

      _fileStem = Path.GetFileName(fileName)

      Dim cultureOption As String = Culture.EU.ConvertLanguage(IDEP.Deployment.Language)
      Dim telecomOutputDeploy As String = IDEP.Deployment.Deploy("Euterm")
      ' The program's log is expected next to the executable, with the same name and a .log
      ' extension. It is deleted first so that a log left by an earlier run cannot be read as this
      ' run's result.
      Dim logDeploy As String = Path.ChangeExtension(telecomOutputDeploy, ".log")
      IO.DeleteFile(logDeploy)

      ' -- Look for foreign language script. ---------------------------------------------

      Dim scriptDeploy As String = Nothing
      Dim index As Integer
      ' Candidates are files in the executable's directory that match the EutermScript name with a
      ' wildcard. The two characters after the extension's dot are compared case-sensitively with
      ' the language code, so an extension .FR matches the code FR. If several files match, the
      ' last one listed wins.
      For Each candidateDeploy As String In Directory.GetFiles(Path.GetDirectoryName(telecomOutputDeploy), Path.GetFileName(IDEP.Deployment.Deploy("EutermScript", "*")))
        If String.Compare(Path.GetExtension(candidateDeploy).Substring(1, 2), cultureOption, False, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
          scriptDeploy = candidateDeploy
        End If
      Next
      ' When no script matches the language, the default EutermScript path is used instead.
      If scriptDeploy Is Nothing OrElse Not File.Exists(scriptDeploy) Then
        ' -- Take default script. ---------------------------------------------------------
        scriptDeploy = IDEP.Deployment.Deploy("EutermScript")
      End If

      If Not File.Exists(telecomOutputDeploy) Then
        Msg.ShowError("FileDoesNotExist", telecomOutputDeploy)
        Return False
      End If

      If Not File.Exists(scriptDeploy) Then
        Msg.ShowError("FileDoesNotExist", scriptDeploy)
        Return False
      End If

      ' The command line is the quoted data file, the quoted script and /L: followed by the
      ' language code. If the process cannot be started, Output returns False without reading any
      ' log.
      If Not SystemSupport.Utility.CreateProcess(telecomOutputDeploy, """" & fileName & """ """ & scriptDeploy & """  /L:" & cultureOption, index) Then
        Return False
      End If

      ' -- Read log. ---------------------------------------------------------------------

      If File.Exists(logDeploy) Then
        Dim reader As StreamReader = Nothing
        Dim info As String
        Try
          reader = New StreamReader(logDeploy, Encoding.Default)
          info = reader.ReadToEnd()
        Finally
          If reader IsNot Nothing Then
            reader.Close()
            reader = Nothing
          End If
        End Try
        ' Info keeps only the first line of the log, but success depends on SUCCESSFUL appearing
        ' anywhere in the whole log text.
        _info = Strings.Utility.BeforeFirst(info, Environment.NewLine)
        Return (info.IndexOf("SUCCESSFUL") >= 0)
      End If

      ' If no log exists after the run, the run counts as failed.
      Return False

    End Function

#End Region

#Region " Properties "

    '----------------------------------------------------------------------------------------------------
    '   Properties
    '----------------------------------------------------------------------------------------------------

    ReadOnly Property Aborted() As Boolean Implements IOutputTarget.Aborted
      Get
        Return _aborted
      End Get
    End Property

    ReadOnly Property FileName() As String Implements IOutputTarget.FileName
      Get
        Return _fileStem
      End Get
    End Property

    ReadOnly Property Info() As String Implements IOutputTarget.Info
      Get
        Return _info
      End Get
    End Property

#End Region


  End Class

End Namespace
