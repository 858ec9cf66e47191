' Reads configuration from four sources: localized messages in an embedded XML resource,
' process-wide values from the application config file, per-user values in the registry through
' RegistryUtility, and an XML settings file with text substitutions. Lookups end in a fallback
' (the mnemonic, a default, 0 or Nothing) instead of throwing, unless EH.Handler.IsCritical
' returns True for the exception. ApplicationSettings fills its shared fields only on the first
' access to Instance. Until then, its shared properties return field defaults. UserSettings turns
' its shared ApplicationName, SubKey and User into a registry path at construction, so set them
' before creating an instance.
Imports System.Globalization
Imports System.Reflection
Imports System.Configuration
Imports System.IO
Imports System.Diagnostics
Namespace Configuration
    ''' <summary>
    ''' Parses the embedded message table once per instance and answers lookups from it, using the
    ''' UI language fixed at construction.
    ''' </summary>
    Public Class ResourceSettings

#Region " Private constants "
        ''' <summary>
        ''' Must match the embedded resource name exactly; otherwise GetManifestResourceStream
        ''' returns Nothing and every lookup falls back to the mnemonic.
        ''' </summary>
        Private Const RES_NAME As String = "res.xml"
#End Region

#Region " Private fields "
        ''' <summary>
        ''' Stays Nothing when the resource is absent. If Load throws, it holds an empty document,
        ''' so SelectSingleNode finds nothing and GetMessage still returns the mnemonic.
        ''' </summary>
        Private _xmlDoc As System.Xml.XmlDocument
        ''' <summary>
        ''' Captured once, so a later change to CurrentUICulture does not affect this instance.
        ''' </summary>
        Private _language As String
#End Region

#Region " Constructors "

        Public Sub New()
            Dim inp As Stream = Nothing
            Try
                ' Determine the current UI language
                _language = DetermineLanguage()
                ' Load messages from the resource file
                inp = Assembly.GetExecutingAssembly.GetManifestResourceStream(RES_NAME)
                ' A missing resource is not treated as an error. The Finally block still runs on
                ' this early Return.
                If inp Is Nothing Then
                    Return
                End If
                _xmlDoc = New System.Xml.XmlDocument
                _xmlDoc.Load(inp)
            Catch ex As Exception
                ' Non-critical exceptions are swallowed so construction does not fail for them.
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                EH.Handler.Report(ex)
            Finally
                ' Closing here covers the normal path, the early Return and the exception paths
                ' alike.
                If Not inp Is Nothing Then
                    inp.Close()
                    inp = Nothing
                End If
            End Try
        End Sub

#End Region

#Region " Public properties "

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Builds the XPath Resources/&lt;mnemonic&gt;/&lt;language&gt;. For example, mnemonic
        ''' "Save" with language "FR" reads Resources/Save/FR. A mnemonic that is not a valid XPath
        ''' step (one containing a space, say) makes SelectSingleNode throw, and the Catch returns
        ''' the mnemonic.
        ''' </summary>
        Public Function GetMessage(ByVal mnemonic As String) As String
            If _xmlDoc Is Nothing Then
                Return mnemonic
            End If
            Try
                Dim node As System.Xml.XmlNode = _xmlDoc.SelectSingleNode("Resources/" & mnemonic & "/" & _language)
                If node Is Nothing Then
                    Return mnemonic
                End If
                Dim message As String = node.InnerText
                ' An empty element is treated like a missing one, so callers never receive a blank
                ' message.
                If message Is Nothing OrElse message.Length = 0 Then
                    Return mnemonic
                End If
                Return message
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                EH.Handler.Report(ex, mnemonic)
                Return mnemonic
            End Try
        End Function

#End Region

#Region " Private methods "

        ''' <summary>
        ''' Maps the UI culture to one of the supported message languages. A German culture such as
        ''' de-CH gives "de", uppercased to "DE". Japanese gives "ja", which falls to the English
        ''' branch. The invariant culture keeps the uppercasing independent of the current culture's
        ''' casing rules.
        ''' </summary>
        Private Shared Function DetermineLanguage() As String
            ' 1 - Determine UI language
            Select Case CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper(CultureInfo.InvariantCulture)
                Case "EN"
                    Return "EN"
                Case "FR"
                    Return "FR"
                Case "NL"
                    Return "NL"
                Case "DE"
                    Return "DE"
                Case "PT"
                    Return "PT"
                Case "SV"
                    Return "SV"
                Case "DA"
                    Return "DA"
                Case Else
                    ' where no exact match exists, fall back on English
                    Return "EN"
            End Select
        End Function

        ''' <summary>
        ''' Needs no instance, but reloads and parses the resource on every call. It returns
        ''' defaultValue instead of the mnemonic when no text is found, so GetMessage1("Save", "Save
        ''' file") yields "Save file" when the entry is missing.
        ''' </summary>
        Public Shared Function GetMessage1(ByVal mnemonic As String, ByVal defaultValue As String) As String
            Dim message As String = GetMessage1(mnemonic)
            If message Is Nothing OrElse message.Length = 0 Then
                Return defaultValue
            Else
                Return message
            End If
        End Function

        ''' <summary>
        ''' Every failure path returns Nothing, which lets the public overload substitute its
        ''' default.
        ''' </summary>
        Private Shared Function GetMessage1(ByVal mnemonic As String) As String
            Dim inp As Stream = Nothing
            Try
                ' The language is resolved per call, so this follows the UI culture at call time,
                ' unlike the instance GetMessage.
                Dim lng As String = DetermineLanguage()
                inp = Assembly.GetExecutingAssembly.GetManifestResourceStream(RES_NAME)
                If inp Is Nothing Then
                    Return Nothing
                End If
                Dim xmlDoc As Xml.XmlDocument = New System.Xml.XmlDocument
                xmlDoc.Load(inp)
                Dim node As System.Xml.XmlNode = xmlDoc.SelectSingleNode("Resources/" & mnemonic & "/" & lng)
                If node Is Nothing Then
                    Return Nothing
                End If
                Dim message As String = node.InnerText
                If message Is Nothing OrElse message.Length = 0 Then
                    Return Nothing
                End If
                Return message
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
                EH.Handler.Report(ex, mnemonic)
                Return Nothing
            Finally
                If Not inp Is Nothing Then
                    inp.Close()
                    inp = Nothing
                End If
            End Try
        End Function

#End Region

    End Class

    ''' <summary>
    ''' All settings live in shared fields. Initialise fills them when Instance first finds
    ''' _singleton empty.
    ''' </summary>
    Public NotInheritable Class ApplicationSettings

#Region " Private constants "

        ''' <summary>
        ''' Fallback used when the configured ChunkSize cannot be parsed. It matches the initial
        ''' value of _chunkSize.
        ''' </summary>
        Private Const DefaultChunkSize As Integer = 10000

#End Region

#Region " Private fields "

        Private Shared _debug As Boolean
        Private Shared _baseDirectory As String
        ''' <summary>
        ''' Zero means not configured, and CurrentYear then reports the current calendar year.
        ''' </summary>
        Private Shared _currentYear As Integer
        ''' <summary>
        ''' Writable through ChunkSize. A value set before the first Instance access is overwritten
        ''' if the config file supplies ChunkSize.
        ''' </summary>
        Private Shared _chunkSize As Integer = 10000
        Private Shared _additionalSettings As String

#End Region

#Region " Constructor "

        Private Shared _singleton As ApplicationSettings

        Private Sub New()
        End Sub

#End Region

#Region " Public properties "

        ''' <summary>
        ''' _singleton is assigned before Initialise runs. If Initialise throws, later calls still
        ''' return the instance without retrying. A critical exception escapes only from this first
        ''' call.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As ApplicationSettings
            Get
                If _singleton Is Nothing Then
                    Try
                        _singleton = New ApplicationSettings
                        Initialise()
                    Catch ae As ArgumentException
                        Trace.WriteLine(ae)
                    Catch ex As System.Exception
                        Trace.WriteLine(ex)
                        If EH.Handler.IsCritical(ex) Then Throw
                    End Try
                End If
                Return _singleton
            End Get
        End Property

        ''' <summary>
        ''' Reads appSettings on every call and does not depend on Initialise. Only the first
        ''' character counts: "Yes", "true", "1" and "ja" give True; "No", "0" and "false" give
        ''' False; a missing or empty value gives defaultValue.
        ''' </summary>
        Public Shared ReadOnly Property IsOn(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
            Get
                If String.IsNullOrEmpty(ConfigurationManager.AppSettings(name)) Then
                    Return defaultValue
                End If
                Select Case ConfigurationManager.AppSettings(name).Chars(0)
                    Case "1"c, "J"c, "T"c, "Y"c, "j"c, "t"c, "y"c
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        Public Shared Property ChunkSize() As Integer
            Get
                Return _chunkSize
            End Get
            Set(ByVal Value As Integer)
                _chunkSize = Value
            End Set
        End Property

        Public Shared ReadOnly Property Debug() As Boolean
            Get
                Return _debug
            End Get
        End Property

        ''' <summary>
        ''' An instance property, so it is read through Instance, which guarantees Initialise has
        ''' run.
        ''' </summary>
        Public ReadOnly Property BaseDirectory() As String
            Get
                Return _baseDirectory
            End Get
        End Property

        ''' <summary>
        ''' A configured CurrentYear overrides the clock, which fixes the year for repeatable runs;
        ''' otherwise today's year is returned.
        ''' </summary>
        Public Shared ReadOnly Property CurrentYear() As Integer
            Get
                If _currentYear = 0 Then
                    Return Date.Today.Year
                End If
                Return _currentYear
            End Get
        End Property

        Public Shared ReadOnly Property AdditionalSettings() As String
            Get
                Return _additionalSettings

            End Get
        End Property

#End Region

#Region " Public methods "

#End Region

#Region " Private methods "

        ''' <summary>
        ''' Path.GetFileName strips the directory, so for an assembly named Tool.dll this checks
        ''' Tool.dll.config relative to the current directory. Each setting has its own Try, so a
        ''' bad value resets only that field to its fallback.
        ''' </summary>
        Private Shared Sub Initialise()
            If File.Exists(Path.GetFileName(Assembly.GetExecutingAssembly.Location) & ".config") Then
                Try
                    If Not ConfigurationManager.AppSettings("Debug") Is Nothing Then
                        ' Boolean.Parse accepts True or False in any letter case. A value like "1"
                        ' throws, and _debug becomes False.
                        _debug = Boolean.Parse(ConfigurationManager.AppSettings("Debug"))
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    _debug = False
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
                Try
                    If Not ConfigurationManager.AppSettings("ChunkSize") Is Nothing Then
                        ' "5000" gives 5000. "5,000" throws under the default integer style and
                        ' resets the field to DefaultChunkSize.
                        _chunkSize = Integer.Parse(ConfigurationManager.AppSettings("ChunkSize"), CultureInfo.InvariantCulture)
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    _chunkSize = DefaultChunkSize
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
                Try
                    If Not ConfigurationManager.AppSettings("AdditionalSettings") Is Nothing Then
                        _additionalSettings = ConfigurationManager.AppSettings("AdditionalSettings")
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    _additionalSettings = Nothing
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
                Try
                    ' Keeps the TestData directory only if it exists. A missing key gives Nothing,
                    ' and Directory.Exists(Nothing) returns False.
                    _baseDirectory = ConfigurationManager.AppSettings("TestData")
                    If Not Directory.Exists(_baseDirectory) Then
                        _baseDirectory = Nothing
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    _baseDirectory = Nothing
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
                Try
                    If Not ConfigurationManager.AppSettings("CurrentYear") Is Nothing Then
                        _currentYear = Integer.Parse(ConfigurationManager.AppSettings("CurrentYear"), CultureInfo.InvariantCulture)
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    _currentYear = 0
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
            End If
            ' Runs whether or not the config file was found, so BaseDirectory is set once
            ' Initialise completes.
            If _baseDirectory Is Nothing Then
                _baseDirectory = Directory.GetCurrentDirectory
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Reads and writes one registry key per instance. Its path comes from the shared naming
    ''' properties at construction time.
    ''' </summary>
    Public Class UserSettings

#Region " Private fields "

        ''' <summary>
        ''' Built once in the constructor, so later changes to the shared properties do not move an
        ''' existing instance.
        ''' </summary>
        Private _rootKey As String
        Private _key As String
        ''' <summary>
        ''' Shared, so the "MS" default assigned in one constructor call persists for all later
        ''' instances.
        ''' </summary>
        Private Shared _subKey As String
        Private Shared _user As String
        Private Shared _applicationName As String

#End Region

#Region " Constructors "

        Public Sub New(ByVal key As String, ByVal msSpecific As Boolean, ByVal userSpecific As Boolean)
            ' Visual Basic does not treat the backslash as an escape, so each "\\" puts two
            ' backslash characters into the path. With ApplicationName "Editor", msSpecific set
            ' and no User, the path ends in Editor.NET\\MS\\Anonymous. A Nothing ApplicationName
            ' formats as an empty string.
            _rootKey = String.Format(CultureInfo.InvariantCulture, "SOFTWARE\\Jalvedor\\{0}.NET", _applicationName)
            If msSpecific Then
                If _subKey Is Nothing OrElse SubKey = String.Empty Then
                    _subKey = "MS"
                End If
                _rootKey &= "\\" & _subKey
            End If
            ' Like SubKey, a blank User is replaced with "Anonymous" in the shared field itself.
            If userSpecific Then
                If _user Is Nothing OrElse _user = String.Empty Then
                    _user = "Anonymous"
                End If
                _rootKey &= "\\" & _user
            End If
            _key = key
        End Sub

#End Region

#Region " Private properties "

        ''' <summary>
        ''' Every caller passes _rootKey, so the result is the root path, "\\" and _key. The first
        ''' branch applies only to an empty argument.
        ''' </summary>
        Private Function SectionName(ByVal name As String) As String
            If name Is Nothing OrElse name = String.Empty Then
                Return _key
            Else
                Return name & "\\" & _key
            End If
        End Function

#End Region

#Region " public properties "

        Public Shared Property ApplicationName() As String
            Get
                Return _applicationName
            End Get
            Set(ByVal Value As String)
                _applicationName = Value
            End Set
        End Property

        Public Shared Property SubKey() As String
            Get
                Return _subKey
            End Get
            Set(ByVal Value As String)
                _subKey = Value
            End Set
        End Property

        Public Shared Property User() As String
            Get
                Return _user
            End Get
            Set(ByVal Value As String)
                _user = Value
            End Set
        End Property

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Stores an empty string, which GetString then treats as missing and answers with its
        ''' default.
        ''' </summary>
        Public Sub Save(ByVal name As String)
            Save(name, String.Empty)
        End Sub

        ''' <summary>
        ''' Colours are stored as text. GetColor converts them back with StringToColour.
        ''' </summary>
        Public Sub Save(ByVal name As String, ByVal value As Color)
            Save(name, RegistryUtility.ColourToString(value))
        End Sub

        ''' <summary>
        ''' Writes to the same location, SectionName(_rootKey), that GetValue reads from.
        ''' </summary>
        Public Sub Save(ByVal name As String, ByVal value As Object)
            RegistryUtility.SaveSetting(SectionName(_rootKey), name, value)
        End Sub

        Public Function GetString(ByVal name As String) As String

            ' CStr(Nothing) selects the String overload of GetString.
            Return GetString(name, CStr(Nothing))
        End Function

        ''' <summary>
        ''' An empty stored string counts as absent, so defaultValue is returned.
        ''' </summary>
        Public Function GetString(ByVal name As String, ByVal defaultValue As String) As String
            Dim val As Object = GetValue(name, defaultValue)
            If val Is Nothing Then Return defaultValue
            If val.Equals(String.Empty) Then Return defaultValue
            Return val.ToString
        End Function

        Public Function GetInteger(ByVal name As String) As Integer
            Return GetInteger(name, 0)
        End Function

        ''' <summary>
        ''' A stored "42" gives 42. A stored "0" gives defaultValue, because zero is treated as
        ''' unset. "abc" makes Convert throw and yields defaultValue unless the exception is
        ''' critical.
        ''' </summary>
        Public Function GetInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
            Dim val As Object = GetValue(name, defaultValue)
            If val Is Nothing Then
                Return defaultValue
            ElseIf TypeOf val Is Integer Then
                Return CInt(val)
            ElseIf TypeOf val Is String Then
                Try
                    Dim x As Integer = Convert.ToInt32(val, CultureInfo.InvariantCulture)
                    If x = 0 Then Return defaultValue
                    Return x
                Catch ex As Exception
                    EH.Handler.Report(ex, name, defaultValue)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, name, defaultValue)
                    Return defaultValue
                End Try
            End If
        End Function

        Public Function GetBoolean(ByVal name As String) As Boolean
            Return GetBoolean(name, False)
        End Function

        ''' <summary>
        ''' Text is compared with Boolean.TrueString and Boolean.FalseString. Any other text, or any
        ''' other stored type, gives defaultValue.
        ''' </summary>
        Public Function GetBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
            Dim val As Object = GetValue(name, defaultValue)
            If val Is Nothing Then
                Return defaultValue
            ElseIf TypeOf val Is Boolean Then
                Return CBool(val)
            ElseIf TypeOf val Is String Then
                Dim x As String = val.ToString
                If x = Boolean.TrueString Then
                    Return True
                ElseIf x = Boolean.FalseString Then
                    Return False
                Else
                    Return defaultValue
                End If
            Else
                Return defaultValue
            End If
        End Function

        Public Function GetColor(ByVal name As String) As Color
            Return GetColor(name, Color.Empty)
        End Function

        ''' <summary>
        ''' A string that StringToColour turns into Color.Empty is treated as unreadable, and
        ''' defaultValue is returned.
        ''' </summary>
        Public Function GetColor(ByVal name As String, ByVal defaultValue As Color) As Color
            Dim val As Object = GetValue(name, defaultValue)
            If val Is Nothing Then
                Return defaultValue
            ElseIf TypeOf val Is Color Then
                Return CType(val, Color)
            ElseIf TypeOf val Is String Then
                Dim x As Color = RegistryUtility.StringToColour(val.ToString)
                If Color.Empty.Equals(x) Then
                    Return defaultValue
                Else
                    Return x
                End If
            Else
                Return defaultValue
            End If
        End Function

        Private Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
            Return RegistryUtility.GetSetting(SectionName(_rootKey), name, defaultValue)
        End Function

        Public Function GetValueNames() As String()
            Return RegistryUtility.GetValueNames(SectionName(_rootKey))
        End Function

        ''' <summary>
        ''' Passes the root path and the key separately rather than the combined SectionName path.
        ''' </summary>
        Public Sub Delete()
            RegistryUtility.Delete(_rootKey, _key)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Wraps one XML file loaded at construction. GetString reads
    ''' &lt;root&gt;/&lt;section&gt;/&lt;name&gt; and applies the registered substitutions to the
    ''' text.
    ''' </summary>
    Public Class XmlSettings

#Region " Private fields "

        Private _xmlDoc As System.Xml.XmlDocument
        Private _root As String
        ''' <summary>
        ''' Created only after a successful load. Until then, DefineSubstitution does nothing and
        ''' ApplySubstitutions returns text unchanged.
        ''' </summary>
        Private _substitutions As Hashtable

#End Region

#Region " Constructors "

        ''' <summary>
        ''' A missing file is not an error. _xmlDoc stays Nothing, and every GetString returns
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal root As String, ByVal fileName As String)
            Dim xmlDoc As StreamReader = Nothing
            If File.Exists(fileName) Then
                Try
                    ' The file is decoded with the system default encoding by the StreamReader.
                    ' Loading from a TextReader uses that decoding rather than the encoding named
                    ' in the XML declaration.
                    xmlDoc = New StreamReader(fileName, System.Text.Encoding.Default)
                    _xmlDoc = New System.Xml.XmlDocument
                    ' Prevents the document from resolving external resources it references while
                    ' loading.
                    _xmlDoc.XmlResolver = Nothing
                    _xmlDoc.Load(xmlDoc)
                    _substitutions = New Hashtable
                Catch ex As System.Xml.XmlException
                    EH.Handler.Report(ex, root, fileName)
                Catch ex As System.Exception
                    EH.Handler.Report(ex, root, fileName)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, root, fileName)
                Finally
                    If Not xmlDoc Is Nothing Then
                        xmlDoc.Close()
                        xmlDoc = Nothing
                    End If
                End Try
            End If
            _root = root
        End Sub

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Redefining a pattern replaces its value. A Nothing value becomes empty text, so the
        ''' pattern is deleted from results.
        ''' </summary>
        Public Sub DefineSubstitution(ByVal pattern As String, ByVal value As String)
            If _substitutions Is Nothing Then
                Exit Sub
            End If
            If pattern Is Nothing OrElse pattern.Length = 0 Then
                Exit Sub
            End If
            If value Is Nothing Then
                value = String.Empty
            End If
            If _substitutions.Contains(pattern) Then
                _substitutions.Remove(pattern)
            End If
            _substitutions.Add(pattern, value)
        End Sub

        ''' <summary>
        ''' Root "Settings", section "Paths" and name "Output" read Settings/Paths/Output. Section
        ''' or name text that is not valid XPath raises XPathException, which yields Nothing.
        ''' </summary>
        Public Function GetString(ByVal section As String, ByVal name As String) As String
            If _xmlDoc Is Nothing Then
                Return Nothing
            End If
            Try
                Dim node As System.Xml.XmlNode = _xmlDoc.SelectSingleNode(_root & "/" & section & "/" & name)
                If node Is Nothing Then
                    Return Nothing
                End If
                Return ApplySubstitutions(node.InnerText)
            Catch ex As System.Xml.XPath.XPathException
                EH.Handler.Report(ex, section, name)
                Return Nothing
            Catch ex As Exception
                EH.Handler.Report(ex, section, name)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, section, name)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Both a missing value and an unparsable value yield 0, so callers cannot tell them apart
        ''' from a stored 0.
        ''' </summary>
        Public Function GetInteger(ByVal section As String, ByVal name As String) As Integer
            Dim s As String = GetString(section, name)
            If s Is Nothing Then
                Return 0

            End If
            Try
                Return Convert.ToInt32(s, CultureInfo.InvariantCulture)
            Catch ex As Exception
                EH.Handler.Report(ex, section, name)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, section, name)
                Return 0
            End Try
        End Function

#End Region

#Region " Private methods "

        ''' <summary>
        ''' With pattern "%DIR%" mapped to "out", "%DIR%/a.txt" becomes "out/a.txt". Hashtable order
        ''' is unspecified, so if one replacement contains another pattern, the result depends on
        ''' enumeration order.
        ''' </summary>
        Private Function ApplySubstitutions(ByVal value As String) As String
            If value Is Nothing OrElse value = String.Empty Then
                Return value
            End If
            If _substitutions Is Nothing OrElse _substitutions.Count = 0 Then
                Return value
            End If
            ' The capacity is only a hint that leaves room for longer replacements; the builder
            ' grows if needed.
            Dim sb As New System.Text.StringBuilder(value.Length * 2)
            sb.Append(value)
            Dim e As IDictionaryEnumerator = _substitutions.GetEnumerator
            While e.MoveNext
                Dim pattern As DictionaryEntry = CType(e.Current, DictionaryEntry)
                sb.Replace(pattern.Key.ToString, pattern.Value.ToString)
            End While
            Return sb.ToString
        End Function

#End Region

    End Class
End Namespace
