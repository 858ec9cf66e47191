' Writes intrastat declarations as an indented ISO-8859-1 XML DeclarationReport in a temp file,
' driven through the IGenerator call sequence. The first MessagePrologue creates the file and
' writes the Administration header, so an interchange with no messages produces no file, and
' InterchangeEpilogue then does nothing. Each message opens a Report and a Data element whose
' codes come from the header context's flow, category and period. Between StartProcessingLines and
' EndProcessingLines, ProcessLine writes one Item of Dim properties per reader row.
' MessageEpilogue closes Data and Report, and InterchangeEpilogue closes the root.
Imports FileSystem.Utility
Imports System.Globalization
Imports IDEP.Types
Imports Strings.Utility
Imports IDEP.Output.Utility
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports IDEP.Context

Namespace IDEP.Output.Edi

    ''' <summary>
    ''' NotInheritable, so the private Dispose(Boolean) is reached only through the public Dispose.
    ''' </summary>
    Public NotInheritable Class OneGateGenerator
        Implements IGenerator


        ''' <summary>
        ''' Temp file path. It is assigned only when the header is first written, so it stays
        ''' Nothing until the first MessagePrologue of the first interchange.
        ''' </summary>
        Private _file As String
        Private _data As DataPort
        Private _writer As XmlTextWriter
        Private _reader As Jalvedor.Database.PritalorDataReader

        ''' <summary>
        ''' InterchangePrologue clears it, and MessagePrologue sets it before writing the header, so
        ''' the header is written once per interchange.
        ''' </summary>
        Private _somethingWritten As Boolean = False 'flag to see if we need to write the file header, and to check for empty file ...

        Private Const XML_DTD As String = "declarationReport - Domain SXX.xsd"
        Private Const XML_EL_DECLARATIONREPORT As String = "DeclarationReport"
        Private Const XML_EL_ADMINISTRATION As String = "Administration"
        Private Const XML_EL_FROM As String = "From"
        Private Const XML_EL_TO As String = "To"
        Private Const XML_EV_TO_NBB As String = "NBB"
        Private Const XML_EL_DOMAIN As String = "Domain"
        Private Const XML_EV_DOMAIN_SXX As String = "SXX"
        Private Const XML_AT_DECLARERTYPE As String = "declarerType"
        Private Const XML_AV_DECLARERTYPE_KBO As String = "KBO"
        Private Const XML_EL_RESPONSE As String = "Response"
        Private Const XML_EL_EMAIL As String = "Email"
        Private Const XML_EL_LANGUAGE As String = "Language"
        Private Const XML_EL_REPORT As String = "Report"
        Private Const XML_AT_ACTION As String = "action"
        Private Const XML_AV_ACTION_REPLACE As String = "replace"
        Private Const XML_AV_ACTION_APPEND As String = "append"
        Private Const XML_AV_ACTION_NIHIL As String = "nihil"
        Private Const XML_AT_DATE As String = "date"
        Private Const XML_AT_CODE As String = "code"
        ''' <summary>
        ''' Two slots: the flow code and the category letter. For example, a dispatch with the
        ''' VeryDetailed category gives EX29E.
        ''' </summary>
        Private Const XML_AV_CODE As String = "EX{0}{1}"
        Private Const XML_AV_CODE_FLOW_A As String = "19"
        Private Const XML_AV_CODE_FLOW_D As String = "29"
        Private Const XML_AV_CODE_THC_STD As String = "S"
        Private Const XML_AV_CODE_THC_EXT As String = "E"
        Private Const XML_EL_DATA As String = "Data"
        Private Const XML_AT_CLOSE As String = "close"
        Private Const XML_AV_CLOSE_TRUE As String = "true"
        Private Const XML_AV_CLOSE_FALSE As String = "false"
        Private Const XML_AT_FORM As String = "form"
        Private Const XML_AV_FORM As String = "EXF{0}{1}"
        Private Const XML_EL_ITEM As String = "Item"
        ''' <summary>
        ''' Only slot {1} is used, so the flow passed as {0} does not appear. A standard category
        ''' gives INTRASTAT_X_S, and the matching form below gives INTRASTAT_X_SF.
        ''' </summary>
        Private Const XML_AV_CODE_SIM As String = "INTRASTAT_X_{1}"
        Private Const XML_AV_FORM_SIM As String = "INTRASTAT_X_{1}F"
        Private Const XML_EL_DIM As String = "Dim"
        Private Const XML_AT_PROP As String = "prop"
        Private Const XML_AV_PROPTYPE_EXSEQCODE As String = "EXSEQCODE"
        Private Const XML_AV_PROPTYPE_EXTRF As String = "EXTRF"
        Private Const XML_AV_PROPTYPE_EXCNT As String = "EXCNT"
        Private Const XML_AV_PROPTYPE_EXTTA As String = "EXTTA"
        Private Const XML_AV_PROPTYPE_EXREG As String = "EXREG"
        Private Const XML_AV_PROPTYPE_EXTGO As String = "EXTGO"
        Private Const XML_AV_PROPTYPE_EXWEIGHT As String = "EXWEIGHT"
        Private Const XML_AV_PROPTYPE_EXUNITS As String = "EXUNITS"
        Private Const XML_AV_PROPTYPE_EXTXVAL As String = "EXTXVAL"
        Private Const XML_AV_PROPTYPE_EXTPC As String = "EXTPC"
        Private Const XML_AV_PROPTYPE_EXDELTRM As String = "EXDELTRM"
        Private Const XML_AV_PROPTYPE_EXCNTORI As String = "EXCNTORI"
        Private Const XML_AV_PROPTYPE_PARTNERID As String = "PARTNERID"

        ''' <summary>
        ''' CleanMuk replaces each of these characters with a space: double quote, the angle
        ''' brackets, backtick, apostrophe, the square brackets and ampersand.
        ''' </summary>
        Private ReadOnly MUK_CHARS() As Char = """<>`'[]&".ToCharArray()

        Public Property DataPort() As DataPort Implements IGenerator.DataPort
            Get
                Return Me._data
            End Get
            Set(ByVal value As DataPort)
                Me._data = value
            End Set
        End Property

        Public ReadOnly Property SomethingWritten() As Boolean
            Get
                Return _somethingWritten
            End Get
        End Property

        ''' <summary>
        ''' Drops the references and closes any open writer before calling DeleteFile, so the file
        ''' is no longer held open when it is removed. Any output still at FileName must be taken
        ''' before Dispose.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _reader = Nothing
                _data = Nothing
                If _writer IsNot Nothing Then
                    _writer.Close()
                    _writer = Nothing
                End If
                DeleteFile(_file)
            End If
        End Sub


        Public Sub Dispose() Implements IGenerator.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Only clears the flag. No file exists yet, and the cleared flag tells MessagePrologue
        ''' that the next message is the first of this interchange.
        ''' </summary>
        Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue
            'Nothing to do, this is done in MessagePrologue
            _somethingWritten = False
            Return True
        End Function

        ''' <summary>
        ''' Returns True on every path that completes; an exception from the writer or from the
        ''' lookups propagates to the caller.
        ''' </summary>
        Private Function CreateFileWriteHeader() As Boolean
            _file = GetTempFileName("xml")
            ' Creating the writer on the path creates the temp file at once, or overwrites it if
            ' it exists.
            _writer = New XmlTextWriter(_file, Encoding.GetEncoding("ISO-8859-1"))
            _writer.Formatting = Formatting.Indented
            _writer.WriteStartDocument(True)
            _writer.WriteComment(
                String.Format(
                    CultureInfo.InvariantCulture,
                    "Generated by IDEP {4} Metadata={0} Lang={1} ProductCode={2} on {3:dd/MM/yyyy HH:mm:ss}",
                    Context.OverallContext.Version,
                    Culture.EU.ConvertLanguage(Deployment.Language),
                    VatCheck.GetRegistrySetting("ProductCode", "BE"),
                    Date.Now,
                    SystemSupport.VersionInfo.FileVersion))
            'Adding root element DeclarationReport
            _writer.WriteStartElement(XML_EL_DECLARATIONREPORT)
            'Adding xml namespace
            _writer.WriteAttributeString("xmlns", "http://www.onegate.eu/2010-01-01")
            'Adding element Administration
            _writer.WriteStartElement(XML_EL_ADMINISTRATION)
            'Adding element From
            _writer.WriteStartElement(XML_EL_FROM)
            '.declarerType
            _writer.WriteAttributeString(XML_AT_DECLARERTYPE, XML_AV_DECLARERTYPE_KBO)
            ' Removes every occurrence of BE in Psi, not only a leading one; for example, BE0123
            ' becomes 0123. If Psi is Nothing at the first message, this call throws.
            _writer.WriteString(_data.Psi.Replace("BE", ""))
            _writer.WriteEndElement()
            'end From
            _writer.WriteElementString(XML_EL_TO, XML_EV_TO_NBB)
            _writer.WriteElementString(XML_EL_DOMAIN, XML_EV_DOMAIN_SXX)
            Dim email As String
            ' With TpdActive, the contact e-mail comes from a local setting. Otherwise it comes
            ' from the declarants cache keyed by Sender, where ?. yields Nothing when the cached
            ' object is Nothing. An empty result leaves out the Email element below.
            If OverallContext.TpdActive Then
                email = OverallContext.LocalSetting("TpdContactEmail")
            Else
                email = CType(OverallContext.CcDeclarants.Obj(_data.Sender), CacheObjects.DeclarantsCacheObject)?.ContactEmail
            End If
            'Adding element Response
            _writer.WriteStartElement(XML_EL_RESPONSE)
            'Adding element Email
            If Not String.IsNullOrEmpty(email) Then
                _writer.WriteElementString(XML_EL_EMAIL, email)
            End If
            'Adding element Language
            _writer.WriteElementString(XML_EL_LANGUAGE, Culture.EU.ConvertLanguage(Deployment.Language))
            'end Response
            _writer.WriteEndElement()
            'end Administration
            _writer.WriteEndElement()
            Return True
        End Function

        Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue
            ' No message was written, so there is no writer or file to finish.
            If Not _somethingWritten Then Return True
            ' The root is the only element still open here, because MessageEpilogue closed every
            ' Report and Data.
            _writer.WriteEndElement() 'end DeclarationReport
            _writer.WriteEndDocument()
            _writer.Close()
            _writer = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Null and empty values come back unchanged. Otherwise each MUK_CHARS character becomes a
        ''' space; for example, a&amp;b&lt;c becomes a b c.
        ''' </summary>
        Private Function CleanMuk(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            For Each c As Char In MUK_CHARS
                If value.IndexOf(c) >= 0 Then
                    value = value.Replace(c, " ")
                End If
            Next
            Return value
        End Function

        ''' <summary>
        ''' Any flow other than Arrival or Dispatch falls back to the arrival code 19.
        ''' </summary>
        Private Function GetNbbFlow() As String
            Select Case _data.HeaderContext.ReturnFlow
                Case ReturnFlow.Arrival
                    Return XML_AV_CODE_FLOW_A
                Case ReturnFlow.Dispatch
                    Return XML_AV_CODE_FLOW_D
                Case Else
                    Return XML_AV_CODE_FLOW_A
            End Select
        End Function

        ''' <summary>
        ''' Compares ReturnPeriod as a string. A period such as 201901 sorts after 2019 and
        ''' qualifies, while 201812 sorts before it ('1' &lt; '9' at the fourth character) and does
        ''' not.
        ''' </summary>
        Private Function SimStatApplicable() As Boolean
            Dim hcx As HeaderContext = _data.HeaderContext
            Return (hcx.ReturnPeriod >= "2019" AndAlso
                hcx.ReturnFlow = ReturnFlow.Dispatch)
        End Function

        Public Function MessagePrologue() As Boolean Implements IGenerator.MessagePrologue
            If Not _somethingWritten Then
                _somethingWritten = True
                'Add header the first time here, after we know the file is not empty
                If Not CreateFileWriteHeader() Then Return False
            End If

            ' Imported declarations get an XML comment, and the import name goes through CleanMuk
            ' first.
            If _data.HeaderContext.IsImported Then
                If String.IsNullOrEmpty(_data.HeaderContext.ImportName) Then
                    _writer.WriteComment("Declaration was imported")
                Else
                    _writer.WriteComment("Declaration was imported using format " & CleanMuk(_data.HeaderContext.ImportName))
                End If
            End If

            Dim hcx As HeaderContext = _data.HeaderContext
            'Adding element Report, twice a month we will add a new report element
            Dim thc As String
            ' Detailed and any unknown category map to S; only VeryDetailed maps to E.
            Select Case hcx.ReturnCategory
                Case ReturnCategory.Detailed
                    thc = XML_AV_CODE_THC_STD
                Case ReturnCategory.VeryDetailed
                    thc = XML_AV_CODE_THC_EXT
                Case Else
                    thc = XML_AV_CODE_THC_STD
            End Select
            Dim value As String
            ' Both checks give the same answer, so the code and the form always switch together
            ' between the INTRASTAT and EX patterns.
            If SimStatApplicable() Then
                value = String.Format(CultureInfo.InvariantCulture, XML_AV_CODE_SIM, GetNbbFlow, thc)
            Else
                value = String.Format(CultureInfo.InvariantCulture, XML_AV_CODE, GetNbbFlow, thc)
            End If
            Dim form As String
            If SimStatApplicable() Then
                form = String.Format(CultureInfo.InvariantCulture, XML_AV_FORM_SIM, GetNbbFlow, thc)
            Else
                form = String.Format(CultureInfo.InvariantCulture, XML_AV_FORM, GetNbbFlow, thc)
            End If
            ' Builds a yyyy-MM date; for example, year 2021 and month 3 give 2021-03.
            Dim hc_reportingperiod As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:00}",
                                                             TypeConverter.YearOfPeriod(hcx.ReturnPeriod),
                                                             TypeConverter.MonthOfPeriod(hcx.ReturnPeriod))
            _writer.WriteStartElement(XML_EL_REPORT)
            ' ReturnType Null writes nihil, Replace writes replace, and every other type writes
            ' append.
            If hcx.ReturnType = ReturnType.Null Then
                _writer.WriteAttributeString(XML_AT_ACTION, XML_AV_ACTION_NIHIL)
            ElseIf hcx.ReturnType = ReturnType.Replace Then
                _writer.WriteAttributeString(XML_AT_ACTION, XML_AV_ACTION_REPLACE)
            Else
                _writer.WriteAttributeString(XML_AT_ACTION, XML_AV_ACTION_APPEND)
            End If
            _writer.WriteAttributeString(XML_AT_DATE, hc_reportingperiod)
            _writer.WriteAttributeString(XML_AT_CODE, value)
            ' Data is left open with close=true. ProcessLine's Items go inside it, and
            ' MessageEpilogue must close Data and then Report, in that order.
            _writer.WriteStartElement(XML_EL_DATA)
            _writer.WriteAttributeString(XML_AT_CLOSE, XML_AV_CLOSE_TRUE)
            _writer.WriteAttributeString(XML_AT_FORM, form)
            Return True
        End Function

        Public Function MessageEpilogue() As Boolean Implements IGenerator.MessageEpilogue
            'end Data
            _writer.WriteEndElement()
            'end Report
            _writer.WriteEndElement()
            Return True
        End Function

        '=========================================
        ' StartProcessingLines
        '=========================================

        Public Sub StartProcessingLines(ByVal reader As Jalvedor.Database.PritalorDataReader) Implements IGenerator.StartProcessingLines
            ' ProcessLine reads the current row of this reader by ordinal, so the caller must
            ' advance the reader before each call.
            _reader = reader
        End Sub

        '=========================================
        ' EndProcessingLines
        '=========================================

        Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
            _reader = Nothing
        End Sub

        ''' <summary>
        ''' Writes one Dim element per property: the name as the prop attribute and the value as
        ''' text, which XmlTextWriter escapes.
        ''' </summary>
        Private Sub WriteProperty(ByVal propName As String, ByVal propValue As String)
            _writer.WriteStartElement(XML_EL_DIM)
            _writer.WriteAttributeString(XML_AT_PROP, propName)
            _writer.WriteString(propValue)
            _writer.WriteEndElement()
        End Sub

        ' Returns value as an XmlString
        '------------------------------
        Public Function ToXmlString(ByVal value As Object) As String
            ' DBNull becomes an empty string, and any other value goes through CleanMuk. A Nothing
            ' value throws on ToString.
            If value Is DBNull.Value Then
                Return String.Empty
            Else
                Return CleanMuk(value.ToString)
            End If
        End Function

        Public Function ProcessLine() As Boolean Implements IGenerator.ProcessLine
            ' Every field is read by a fixed column ordinal, so changing the column order of the
            ' query changes which data lands in each Dim.
            _writer.WriteStartElement(XML_EL_ITEM)
            'Write fields
            WriteProperty(XML_AV_PROPTYPE_EXTRF, GetNbbFlow())              'Flow (EU branch/flows)
            WriteProperty(XML_AV_PROPTYPE_EXCNT, _reader.GetString(7).ToUpperInvariant()) 'Destination/origin Country
            ' Two columns are joined into the transaction nature value.
            WriteProperty(XML_AV_PROPTYPE_EXTTA, _reader.GetString(9) & _reader.GetString(10)) 'Nature of transaction (transaction type, 2-digit code)
            WriteProperty(XML_AV_PROPTYPE_EXREG, _reader.GetString(13))     '2nd domain of origin/sending (Region of origin/destination)
            WriteProperty(XML_AV_PROPTYPE_EXTGO, _reader.GetString(19))     'Commodity codes (Product classification)
            Dim lValue As String = DecimalToStringTwoDecimals(_reader.GetValue(24))
            WriteProperty(XML_AV_PROPTYPE_EXWEIGHT, lValue)                 'Net mass in kg
            WriteProperty(XML_AV_PROPTYPE_EXUNITS, DecimalToStringTwoDecimals(_reader.GetValue(23))) 'Supplementary quantity units (Quantity in supplementary units)
            lValue = DecimalToString(_reader.GetValue(28))
            ' Only the exact text 0 is replaced by 1.
            If lValue = "0" Then lValue = "1"
            WriteProperty(XML_AV_PROPTYPE_EXTXVAL, lValue)                  'Value (Statistical Value)
            ' Only VeryDetailed adds the EXTPC and EXDELTRM dims; Detailed and other categories
            ' leave them out.
            If _data.HeaderContext.ReturnCategory = ReturnCategory.VeryDetailed Then
                'These fields only for detailed return
                WriteProperty(XML_AV_PROPTYPE_EXTPC, _reader.GetString(11)) 'Supplementary commodity code (Aprice)
                WriteProperty(XML_AV_PROPTYPE_EXDELTRM, _reader.GetString(14).ToUpperInvariant()) 'incoterm
            End If
            If SimStatApplicable() Then
                'EXCNTORI & PARTNERID are only for >=2019 !
                WriteProperty(XML_AV_PROPTYPE_EXCNTORI, _reader.GetString(8).ToUpperInvariant())
                WriteProperty(XML_AV_PROPTYPE_PARTNERID, _reader.GetString(6).ToUpperInvariant())
            End If
            'end Item
            _writer.WriteEndElement()

            Return True

        End Function

        Private Const PARTIES_PLACEHOLDER As String = "=##=PARTIES-HERE=##="

        ''' <summary>
        ''' Empty input writes nothing and returns True. The raw text is inserted as it is, without
        ''' escaping or checking, between line breaks and inside the wrapper element when one is
        ''' named. Critical exceptions are rethrown; others are logged and reported as False.
        ''' </summary>
        Public Function WriteRaw(ByVal rawXml As String, ByVal wrapperElementName As String) As Boolean
            If String.IsNullOrEmpty(rawXml) Then Return True
            Try
                If Not String.IsNullOrEmpty(wrapperElementName) Then
                    _writer.WriteStartElement(wrapperElementName)
                End If
                _writer.WriteWhitespace(vbCrLf)
                _writer.WriteRaw(rawXml)
                _writer.WriteWhitespace(vbCrLf)
                _writer.Formatting = Formatting.Indented
                If Not String.IsNullOrEmpty(wrapperElementName) Then
                    _writer.WriteEndElement()
                End If
                Return True
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                EH.Handler.Log(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stays Nothing until the first MessagePrologue creates the file.
        ''' </summary>
        Public ReadOnly Property FileName() As String Implements IGenerator.FileName
            Get
                Return _file
            End Get
        End Property

    End Class

End Namespace
