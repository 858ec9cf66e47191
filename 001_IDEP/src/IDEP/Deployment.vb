' Maps symbolic mnemonics to file and directory paths built from a base directory, a member-state
' subdirectory and a language subdirectory. Initialise should run first to set member state and
' language. Until then both are Undefined, so member-state and language paths fall back to the
' base directory. Deploy is the central switch, and the MemberStateFile, LanguageFile and
' directory helpers compose its results with Path.Combine. All state is held in Shared fields, so
' a later Initialise or BaseDirectory change alters every path returned afterwards, including
' through the Instance object used via FileSystem.IDeployment.
Imports System.Globalization
Imports System.IO

Namespace IDEP
Public Class Deployment
    Implements FileSystem.IDeployment

#Region "Deployment name constants"

	''' <summary>
	''' These constants are the mnemonics accepted by Deploy. Some values are also used directly as
	''' file or subdirectory names, such as ExtraInfo, RestoreIP, FtpBatch, Templates and Euterm.
	''' </summary>
	Public Const Local As String = "Local"
	Public Const ExtraInfo As String = "ExtraInfo.txt"
	Public Const Psi As String = "Psi"
	Public Const Refly As String = "Refly"
	Public Const MS As String = "MS"
	Public Const Gui As String = "Gui"
    Public Const WorldCurrencies As String = "WorldCurrencies"
    Public Const Transposition As String = "Trans"
    Public Const Topics As String = "Topics"

	Public Const Help As String = "Help"
	Public Const Templates As String = "Templates"

    Public Const LogFile As String = "LogFile"

    Public Const LogDirectory As String = "LogDirectory"

    Public Const InetLog As String = "Inet.txt"
    Public Const ImportLog As String = "ImportLog"
    Public Const DownloadLog As String = "DownloadLog"
    Public Const MaintenanceLog As String = "MaintenanceLog"

    Public Const BackupMarker As String = "BackupMarker"
    Public Const RestoreIP As String = "Restore_IP.txt"

    Public Const Euterm As String = "Euterm"
    Public Const EutermScript As String = "EutermScript"

    Public Const EmptyDatabase As String = "EmptyDatabase"

    Public Const UsersInfo As String = "UsersInfo"
    Public Const OldUsersInfo As String = "OldUsersInfo"

    Public Const Rates As String = "Rates"
    Public Const DepartmentMapping As String = "CISD"

    Public Const IdepIni As String = "Idep.ini"

    Public Const ConfigDir As String = "Config"
    Public Const CnaViews As String = "Cna_Views.eml"

    Public Const FtpBatch As String = "FTP.bat"

    Public Const Traverse As String = "Traverse"
#End Region

#Region "Member level variables."

	''' <summary>
	''' Created on the first read of Instance. It holds no state of its own, because every field is
	''' Shared.
	''' </summary>
	Private Shared _singleton As Deployment
	Private Shared _language As Culture.EU.Language = Culture.EU.Language.Undefined
	Private Shared _memberState As Culture.EU.MemberState = Culture.EU.MemberState.Undefined
	''' <summary>
	''' Captured from the process current directory when the type is first initialised, and replaced
	''' only through the BaseDirectory setter.
	''' </summary>
	Private Shared _baseDirectory As String = Environment.CurrentDirectory
	Private Const _applicationName As String = "IDEP"
    ''' <summary>
    ''' Stays zero until Initialise finds language subdirectories, and also stays zero if it finds
    ''' none.
    ''' </summary>
    Private Shared _languageCount As Integer
#End Region

	''' <summary>
	''' Private, so Instance is the only place that creates an object.
	''' </summary>
	Private Sub New()
	End Sub

	Public Shared ReadOnly Property Instance() As Deployment
		Get
			If (_singleton Is Nothing) Then
				_singleton = New Deployment()
			End If
			Return _singleton
		End Get
	End Property

	''' <summary>
	''' Language and member state are stored before counting, so the directory functions used below
	''' already see the new member state.
	''' </summary>
	Public Shared Sub Initialise(ByVal memberState As Culture.EU.MemberState, ByVal language As Culture.EU.Language)
		_language = language
		_memberState = memberState
		Try
			'Determine number of languages for member state, which will be needed in some places for matching
			_languageCount = 0
			Dim memberStateDirectory As String
			' Prefers the "_new" member-state directory when it exists. For member-state code X,
			' base\X_new is counted instead of base\X.
			If Directory.Exists(NewMemberStateDirectory) Then
				memberStateDirectory = NewMemberStateDirectory()
			Else
				memberStateDirectory = Deployment.MemberStateDirectory()
			End If
			If (Directory.Exists(memberStateDirectory)) Then
				' The wildcard ?? restricts the scan to subdirectories whose names are at most two
				' characters long.
				Dim subdirectories() As String = Directory.GetDirectories(memberStateDirectory, "??")
				For Each Subdirectory As String In subdirectories
					' A subdirectory counts once if it holds either Gui.xml or its zipped form,
					' even when both are present.
					If File.Exists(Path.Combine(Subdirectory, "Gui.xml")) OrElse File.Exists(Path.Combine(Subdirectory, "Gui.xml.zip")) Then
                        _languageCount = _languageCount + 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' Critical errors propagate. Any other error is logged, leaving language and member
            ' state set and the count at whatever was reached.
            If EH.Handler.IsCritical(ex) Then
                Throw
            End If
            EH.Handler.Log(ex)
        End Try
    End Sub

    Public Shared ReadOnly Property LanguageCount() As Integer
        Get
            Return _languageCount
        End Get
    End Property

	Public Shared ReadOnly Property Language() As Culture.EU.Language
		Get
			Return _language
		End Get
	End Property

	Public Shared ReadOnly Property MemberState() As Culture.EU.MemberState
		Get
			Return _memberState
		End Get
	End Property

	''' <summary>
	''' The setter also moves the process current directory, so bare relative results from Deploy
	''' such as Users.xml resolve against the base directory.
	''' </summary>
	Public Shared Property BaseDirectory() As String
		Get
			Return _baseDirectory
		End Get
		Set(ByVal value As String)
			Try
				_baseDirectory = value
				' The comparison is case-sensitive, so paths differing only by letter case still
				' cause the current directory to be set.
				If String.Compare(Environment.CurrentDirectory, _baseDirectory, False, CultureInfo.InvariantCulture) <> 0 Then
					Environment.CurrentDirectory = _baseDirectory
				End If
			Catch ex As Exception
				' By this point _baseDirectory already holds the new value even though the current
				' directory did not change. Non-critical failures are swallowed after reporting,
				' and critical ones are rethrown wrapped.
				EH.Handler.Report(ex, value)
				If Not EH.Handler.IsCritical(ex) Then
					Return
				End If
				Throw New EH.AppException(ex, value)
			End Try
		End Set
	End Property
	''' <summary>
	''' Returns the base directory while member state is Undefined, otherwise base\&lt;converted
	''' member-state code&gt;.
	''' </summary>
	Public Shared Function MemberStateDirectory() As String
		If _memberState = Culture.EU.MemberState.Undefined Then
			Return _baseDirectory
		Else
			Return Path.Combine(_baseDirectory, Culture.EU.ConvertMemberState(_memberState))
		End If
	End Function

	''' <summary>
	''' Unlike MemberStateDirectory, this and NewMemberStateDirectory do not check for Undefined and
	''' always append the suffix to the converted code.
	''' </summary>
	Public Shared Function OldMemberStateDirectory() As String
		Return Path.Combine(_baseDirectory, Culture.EU.ConvertMemberState(_memberState) + "_old")
	End Function

	Public Shared Function NewMemberStateDirectory() As String
		Return Path.Combine(_baseDirectory, Culture.EU.ConvertMemberState(_memberState) + "_new")
	End Function

	''' <summary>
	''' Falls back to the member-state directory when no language is set.
	''' </summary>
	Private Shared Function LanguageDirectory() As String
		If _language = Culture.EU.Language.Undefined Then
			Return MemberStateDirectory()
		Else
			Return Path.Combine(MemberStateDirectory(), Culture.EU.ConvertLanguage(_language))
		End If
	End Function

	''' <summary>
	''' Converts the given code to the Language enum and back, so the directory name is whatever
	''' ConvertLanguage yields for that enum value.
	''' </summary>
	Private Shared Function LanguageDirectory(ByVal languageCode As String) As String
		Dim LanguageCode2 As Culture.EU.Language = Culture.EU.ConvertLanguage(languageCode)
		Return Path.Combine(MemberStateDirectory(), Culture.EU.ConvertLanguage(LanguageCode2))
	End Function

	''' <summary>
	''' The interface members forward to the shared Deploy. The one-argument form passes an empty
	''' setting, which Deploy treats as no setting.
	''' </summary>
	Private Function GetDeployment(ByVal mnemonic As String, ByVal setting As String) As String Implements FileSystem.IDeployment.Deploy
		Return Deployment.Deploy(mnemonic, setting)
	End Function

	Private Function GetDeployment(ByVal mnemonic As String) As String Implements FileSystem.IDeployment.Deploy
		Return Deployment.Deploy(mnemonic, String.Empty)
	End Function

	''' <summary>
	''' The integer is formatted invariantly, so 3 becomes the setting "3".
	''' </summary>
	Public Overloads Shared Function Deploy(ByVal mnemonic As String, ByVal setting As Integer) As String
		Return Deploy(mnemonic, setting.ToString(CultureInfo.InvariantCulture))
	End Function

	Public Overloads Shared Function Deploy(ByVal mnemonic As String) As String
		Return Deploy(mnemonic, String.Empty)
	End Function

	Public Overloads Shared Function Deploy(ByVal mnemonic As String, ByVal setting As String) As String
		' Empty and Nothing are treated alike, so every later branch only needs the Is Nothing
		' test.
		If setting = String.Empty Then setting = Nothing
		Select Case mnemonic
			Case Gui, Topics, WorldCurrencies
				If setting Is Nothing Then
					' ChangeExtension appends .xml because these mnemonics have no extension. Gui
					' with no setting gives <language dir>\Gui.xml, and with a language code it
					' uses that language's directory instead.
					Return Path.ChangeExtension(LanguageFile(mnemonic), "xml")
				Else
                    Return Path.ChangeExtension(Path.Combine(LanguageDirectory(setting), mnemonic), "xml")
                End If

			Case Local
				Return MemberStateFile("local.mdb")

			Case ExtraInfo
				Return MemberStateFile(ExtraInfo)

			Case MaintenanceLog
				Return MemberStateFile("Maintenance.xml")

			Case BackupMarker
				Return MemberStateFile("BackupMarker.inf")

			Case RestoreIP
				Return MemberStateFile(RestoreIP)

			Case Psi
				If setting Is Nothing Then
					' Without a setting the template database Templates\psi.mdb is returned. A
					' setting of "2" gives psi\2.mdb.
					Return MemberStateFile(Templates, "psi.mdb")
				Else
					Return MemberStateFile("psi", setting + ".mdb")
				End If

			Case Refly
				If setting Is Nothing Then
					Return LanguageFile("refly.xml")
				Else
					Return LanguageFile("refly_" + setting + ".xml")
				End If

			Case MS
				If setting Is Nothing Then
					Return MemberStateFile("ms.xml")
				Else
					Return MemberStateFile("ms_" + setting + ".xml")
				End If

			Case Transposition
                ' Concatenating Nothing yields an empty string, so without a setting the name is
                ' Trans_.xml.
                Return MemberStateFile("Trans_" + setting + ".xml")

            Case Templates
				Return MemberStateFile("Templates.xml")

            Case LogDirectory
                If setting Is Nothing Then
                    Return MemberStateSubDirectory("log")
                Else
                    ' With a setting this returns a file path inside the log directory rather than
                    ' a directory.
                    Return Path.Combine(Path.Combine(MemberStateDirectory, "log"), setting)
                End If

            Case InetLog
                ' Re-enters Deploy with the log-directory mnemonic, giving <member-state
                ' dir>\log\Inet.txt.
                Return Deploy(LogDirectory, mnemonic)

            Case LogFile
                ' Without a member state a single IDEP_log.txt sits in the base directory.
                ' Otherwise the log subdirectory gets one file per day, named by day, month and
                ' four-digit year.
                If (_memberState = Culture.EU.MemberState.Undefined) Then
                    Return MemberStateFile(_applicationName + "_log.txt")
                Else
                    Return MemberStateFile("log", _applicationName + "_" + DateTime.Now.ToString("ddMMyyyy", CultureInfo.InvariantCulture) + ".txt")
                End If

            Case Help 'Windows help
                If setting Is Nothing Then
                    ' Tries three help files in order: member state plus language, then language
                    ' only, then the default. The last is returned without checking that it
                    ' exists.
                    Dim MS_AND_LANGUAGE_FILE As String = LanguageFile(Path.ChangeExtension(Culture.EU.ConvertMemberState(_memberState) + "_" + Culture.EU.ConvertLanguage(_language) + "_IDEP", ".chm"))
                    If (File.Exists(MS_AND_LANGUAGE_FILE)) Then Return MS_AND_LANGUAGE_FILE

                    Dim LANGUAGE_FILE As String = LanguageFile(Path.ChangeExtension(Culture.EU.ConvertLanguage(_language) + "_IDEP", ".chm"))
                    If (File.Exists(LANGUAGE_FILE)) Then Return LANGUAGE_FILE

                    Dim DEFAULT_FILE As String = LanguageFile(Path.ChangeExtension(_applicationName, ".chm"))
                    Return DEFAULT_FILE
                Else
                    Return LanguageFile(setting + ".chm")
                End If

            Case ImportLog
                Return MemberStateFile("log", "ImportLog.xml")

            Case DownloadLog
                Return MemberStateFile("log", "DownloadLog.txt")

            Case UsersInfo
                ' UsersInfo and OldUsersInfo return bare relative names, which depend on the
                ' current directory kept in step by BaseDirectory.
                Return "Users.xml"

            Case Euterm
                Return MemberStateFile(Euterm, "Euterm.exe")

            Case EutermScript
                If setting Is Nothing Then
                    Return MemberStateFile(Euterm, "Script.gn")
                Else
                    Return MemberStateFile(Euterm, "Script." + setting)
                End If

            Case OldUsersInfo
                Return "idep.mdb"

            Case IdepIni
                Return MemberStateFile("setup", "idep.ini")

            Case Rates
                Return MemberStateFile("Rates.xml")

            Case DepartmentMapping
                Return MemberStateFile("cisd.xml")

            Case EmptyDatabase
                Return MemberStateFile(Templates, "empty.mdb")

            Case FtpBatch
                Return MemberStateFile(FtpBatch)

            Case Traverse
                ' Uses the enum member name via ToString, not ConvertMemberState, and places the
                ' file in the base directory rather than the member-state directory.
                Return Path.Combine(_baseDirectory, mnemonic & "_" & _memberState.ToString & ".txt")

            Case Else
                Try
                    ' Unknown mnemonics ending in .exe, .dll or .ell map to base\bin. Any other
                    ' extension, or none, yields Nothing.
                    Select Case Path.GetExtension(mnemonic).ToLower(CultureInfo.InvariantCulture)
                        Case ".exe", ".dll", ".ell"
                            Return Path.Combine(Path.Combine(_baseDirectory, "bin"), mnemonic)
                        Case Else
                            Return Nothing
                    End Select
                Catch ex As ArgumentException
                    EH.Handler.Ignore(ex)
                    Return mnemonic
                Catch ex As Exception
                    ' Other failures are reported and yield Nothing unless critical, in which case
                    ' they are rethrown wrapped.
                    EH.Handler.Report(ex)
                    If Not EH.Handler.IsCritical(ex) Then
                        Return Nothing
                    End If
                    Throw New EH.AppException(ex)
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Loads the image from the images subdirectory of the current member-state directory.
    ''' </summary>
    Public Shared Function Image(ByVal name As String) As Image
        Return Resource.Utility.ImageFromFile(MemberStateFile("images", name))
    End Function

    Private Shared Function MemberStateSubDirectory(ByVal subdirectory As String) As String
        Return Path.Combine(MemberStateDirectory, subdirectory)
    End Function

    ''' <summary>
    ''' Both MemberStateFile overloads resolve against the member-state directory, which is the base
    ''' directory while member state is Undefined.
    ''' </summary>
    Public Shared Function MemberStateFile(ByVal subdirectory As String, ByVal [file] As String) As String
        Return Path.Combine(MemberStateSubDirectory(subdirectory), [file])
    End Function

    Public Shared Function MemberStateFile(ByVal [file] As String) As String
        Return Path.Combine(MemberStateDirectory, [file])
    End Function

    ''' <summary>
    ''' Resolves against the current language directory, or the member-state directory when no
    ''' language is set.
    ''' </summary>
    Public Shared Function LanguageFile(ByVal [file] As String) As String
        Return Path.Combine(LanguageDirectory, [file])
    End Function
End Class
End Namespace
