' Builds one XML interchange file in a temporary file, driven by calls made through IGenerator.
' InterchangePrologue opens the writer and writes the root and envelope header. Each declaration
' is then written by MessagePrologue, by ProcessLine once per row of the reader supplied through
' StartProcessingLines, and by MessageEpilogue. InterchangeEpilogue closes the document. The
' DataPort must be set before any of these calls, because every method reads it and its Boolean
' indexer decides which fields are enabled. When TPD mode is active, the parties are first left as
' a placeholder comment and are spliced into a rewritten copy of the file at the end, which
' changes the path that FileName returns.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace IDEP.Output.Edi

    ''' <summary>
    ''' Generates an XML message.
    ''' </summary>
    Public NotInheritable Class XmlGenerator
        Implements IGenerator

#Region "Construction"

        ''' <summary>
        ''' Constructor initializes the generator.
        ''' </summary>
        Public Sub New()
            ' The temporary path is reserved at construction, so FileName is valid before anything
            ' is written; Dispose later deletes whatever file _file names at that time.
            _file = FileSystem.Utility.GetTempFileName("xml")

            Dim v As New SystemSupport.VersionInfo()
            ' The semicolon-separated software identification is built once and used twice: in the
            ' generated-by comment and in the softwareUsed element of the envelope.
            _version = "SW=IDEP.NET;" & v.Version & ";" & Context.OverallContext.Release & ";" & Context.OverallContext.Version & ";" & SystemSupport.VersionInfo.OSVersion()
        End Sub

        ''' <summary>
        ''' Finalizes the generator, uses the IDisposable pattern to implement the finalizer.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            ' Resources are released only on the explicit Dispose path; when disposing is False,
            ' nothing is released.
            If disposing Then
                _reader = Nothing
                _data = Nothing
                ' The writer is still open here only if InterchangeEpilogue never completed; it
                ' must be closed before the delete below, or the file could still be held open.
                If Not _writer Is Nothing Then
                    _writer.Close()
                    _writer = Nothing
                End If
                ' After a successful TPD merge, _file points at the merged output, so this deletes
                ' the final result; callers must copy or consume FileName before disposing.
                FileSystem.Utility.DeleteFile(_file)
            End If
        End Sub

        ''' <summary>
        ''' Finalizes the generator.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Tells the runtime not to run a finalizer for this object, since clean-up has already
            ' been done.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Utility Functions"

        ''' <summary>
        ''' Writes a decimal field only when the value is not DBNull and the DataPort reports the
        ''' field as enabled. The value goes through DecimalToString and then the string
        ''' WriteElement, which also skips an empty result and consumes any pending attribute.
        ''' </summary>
        Private Sub WriteDecimal(ByVal elementName As String, ByVal o As Object, _
            ByVal fieldName As String)
            If o Is DBNull.Value Then Return
            If Not _data(fieldName) Then Return 'Field disabled for current period
            WriteElement(elementName, Utility.DecimalToString(o))
        End Sub

        ''' <summary>
        ''' Same filtering and formatting as WriteDecimal, without scaling; used for net mass,
        ''' supplementary units and the foreign-currency amount.
        ''' </summary>
        Private Sub WriteDecimalEx(ByVal elementName As String, ByVal o As Object, _
            ByVal fieldName As String)
            If o Is DBNull.Value Then Return
            If Not _data(fieldName) Then Return 'Field disabled for current period
            WriteElement(elementName, Utility.DecimalToString(o))
        End Sub

        ''' <summary>
        ''' Scaling overload: the value is converted with CDec and divided before formatting. For
        ''' example, 2500 with a divisor of 1 stays 2500, and with a divisor of 1000 becomes 2.5. A
        ''' divisor of zero raises DivideByZeroException.
        ''' </summary>
        Private Sub WriteDecimalEx(ByVal elementName As String, ByVal o As Object, _
            ByVal fieldName As String, ByVal divisor As Decimal)
            If o Is DBNull.Value Then Return
            If Not _data(fieldName) Then Return 'Field disabled for current period
            WriteElement(elementName, Utility.DecimalToString(CDec(o) / divisor))
        End Sub

        ''' <summary>
        ''' Generic field writer that applies the same DBNull and enabled-field checks, except for
        ''' OriginCountry: for dispatch returns from the year threshold in the code onward, that
        ''' field is written even when the DataPort marks it disabled.
        ''' </summary>
        Private Sub WriteElement(ByVal elementName As String, ByVal o As Object, _
            ByVal fieldName As String)
            If o Is DBNull.Value Then Return

            If fieldName = "OriginCountry" Then
                If _data.HeaderContext.Year >= 2019 AndAlso _data.HeaderContext.ReturnFlow = IDEP.Types.ReturnFlow.Dispatch Then
                    WriteElement(elementName, o.ToString())
                    Return
                End If
            End If

            If Not _data(fieldName) Then Return 'Field disabled for current period
            ' The value is turned into text with ToString; an empty result is dropped by the
            ' string overload, so no empty element is produced.
            WriteElement(elementName, o.ToString())
        End Sub

        ''' <summary>
        ''' The Integer overload always writes the element, including for zero. It uses invariant
        ''' culture so digits never get culture-specific formatting. It neither writes nor clears
        ''' the pending attribute.
        ''' </summary>
        Private Sub WriteElement(ByVal elementName As String, ByVal value As Integer)
            _writer.WriteStartElement(elementName)
            _writer.WriteString(value.ToString(CultureInfo.InvariantCulture))
            _writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Used for free-text party details. If the text contains any character in MUK_CHARS, it is
        ''' written as a CDATA section instead of being escaped as text; for example, a street name
        ''' containing &amp; becomes CDATA. The pending one-shot attribute, if any, is attached to
        ''' this element.
        ''' </summary>
        Private Sub WriteElement_UserInput(ByVal elementName As String, ByVal value As String)
            If String.IsNullOrEmpty(value) Then Return

            _writer.WriteStartElement(elementName)
            If Not _attributeName Is Nothing Then
                _writer.WriteAttributeString(_attributeName, _attributeValue)
            End If
            If (value.IndexOfAny(MUK_CHARS) >= 0) Then
                _writer.WriteCData(value)
            Else
                _writer.WriteString(value)
            End If
            _writer.WriteEndElement()
            ' Clearing the attribute here makes it apply to exactly one element. This line is not
            ' reached when the value is empty.
            _attributeName = Nothing
        End Sub

        ''' <summary>
        ''' When the value is null or empty, nothing is written and _attributeName is left set. That
        ''' is why callers that set a currency attribute clear it themselves right after the call.
        ''' </summary>
        Private Sub WriteElement(ByVal elementName As String, ByVal value As String)
            If String.IsNullOrEmpty(value) Then Return

            _writer.WriteStartElement(elementName)
            If Not _attributeName Is Nothing Then
                _writer.WriteAttributeString(_attributeName, _attributeValue)
            End If
            _writer.WriteString(value)
            _writer.WriteEndElement()
            _attributeName = Nothing
        End Sub

#End Region

#Region "IInterchangeGenerator Members"

        ''' <summary>
        '''  Begins the interchange.
        ''' </summary>
        ''' <returns></returns>
        Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue
            'Create the writer
            Const encoding As String = "ISO-8859-1"
            ' The writer targets the temporary file with ISO-8859-1 encoding; the TPD merge in
            ' InterchangeEpilogue must read and write with the same encoding.
            _writer = New XmlTextWriter(_file, System.Text.Encoding.GetEncoding(encoding))
            ' Indentation puts each element and comment on its own line; the line-by-line
            ' placeholder replacement in InterchangeEpilogue depends on this.
            _writer.Formatting = Formatting.Indented

            'Write declaration
            _writer.WriteStartDocument(True)

            'Write version and date info as comment
            _writer.WriteComment(String.Format( _
                CultureInfo.InvariantCulture, _
                "Generated by {0} on {1:dd/MM/yyyy HH:mm:ss}", _
                _version, DateTime.Now))

            ' The root element stays open until WriteEndDocument in InterchangeEpilogue closes it.
            _writer.WriteStartElement(XML_INSTAT) 'Top element

            'Write version-independent schema attributes
            _writer.WriteAttributeString("xmlns", "xsi", Nothing, _
                 "http://www.w3.org/2001/XMLSchema-instance")
            ' The schema location is the DTD constant with its extension swapped, so the .dtd name
            ' becomes the same name ending in .xsd.
            _writer.WriteAttributeString("xsi", "noNamespaceSchemaLocation", Nothing, _
                System.IO.Path.ChangeExtension(XML_DTD, ".xsd"))

            'Write envelope
            _writer.WriteStartElement(XML_EL_ENVELOPE)
            WriteElement(XML_EL_ENVELOPEID, _data.InterchangeId)

            'Write message timestamp
            _writer.WriteStartElement(XML_EL_DATETIME)
            _writer.WriteStartElement(XML_EL_DATE)
            ' The date is formatted by hand with zero padding to four, two and two digits, so the
            ' output does not depend on the current culture.
            _writer.WriteString(String.Format( _
                CultureInfo.InvariantCulture, _
                "{0:0000}-{1:00}-{2:00}", _
                _data.Timestamp.Year, _
                _data.Timestamp.Month, _
                _data.Timestamp.Day))
            _writer.WriteEndElement()
            _writer.WriteStartElement(XML_EL_TIME)
            ' The time uses the same invariant, zero-padded pattern, with hours on the 24-hour
            ' clock taken from the DataPort timestamp.
            _writer.WriteString(String.Format( _
                CultureInfo.InvariantCulture, _
                "{0:00}:{1:00}:{2:00}", _
                _data.Timestamp.Hour, _
                _data.Timestamp.Minute, _
                _data.Timestamp.Second))
            _writer.WriteEndElement()
            _writer.WriteEndElement()

            ' In TPD mode only a marker comment is written here; InterchangeEpilogue later
            ' replaces the line that holds it with the generated party elements.
            If Context.OverallContext.TpdActive Then
                'Add placeholder for parties to be written later
                _writer.WriteComment(PARTIES_PLACEHOLDER)
            Else
                'Write parties
                WriteParties()
            End If

            'Write authentication
            WriteElement(XML_EL_AUTHENTICATION, Context.OverallContext.AuthenticationCode)

            'Write application reference
            WriteElement(XML_EL_APPLICATIONREFERENCE, Context.OverallContext.ApplicationReference)

            'Write software version
            WriteElement(XML_EL_SOFTWAREUSED, _version)

            ' Only non-ProdCom categories reset the divisor, so amounts and statistical values are
            ' written undivided for them.
            If _data.HeaderContext.ReturnCategory <> Types.ReturnCategory.ProdCom Then _divisor = 1

            ' This method has no failure path of its own; exceptions from the writer or the
            ' DataPort propagate to the caller.
            Return True
        End Function

        ''' <summary>
        ''' Ends the interchange.
        ''' </summary>
        ''' <returns></returns>
        Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue
            'Write total number of declarations
            WriteElement(XML_EL_NUMBEROFDECLARATIONS, _data.MessageCount)

            'Write close tag for envelope
            _writer.WriteEndElement()
            ' WriteEndDocument closes every element still open, here the INSTAT root, after the
            ' explicit close of the envelope above.
            _writer.WriteEndDocument()
            ' The file must be fully flushed and closed before the merge below reopens it for
            ' reading.
            _writer.Close()
            _writer = Nothing

            'If only one receiver: merge file with pre-built PSIs/TDPs
            If Context.OverallContext.TpdActive Then
                ' Merge files
                Dim outputName As String = FileSystem.Utility.GetTempFileName("xml")
                ' The parties are rendered into a second temporary file, and the spliced result
                ' goes to a third (outputName).
                Dim insertName As String = FileSystem.Utility.GetTempFileName("xml")
                ' Ensures that only the first line containing the placeholder is replaced; any
                ' later matching line is copied as it is.
                Dim copied As Boolean
                Dim outputFile As StreamReader = Nothing
                Dim insertFile As StreamReader = Nothing
                Dim mergedFile As StreamWriter = Nothing

                Try
                    Dim encoding As System.Text.Encoding
                    encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

                    ' Generate file with PSIs and TDP in insert name
                    _writer = New XmlTextWriter(insertName, encoding)
                    _writer.Formatting = Formatting.Indented
                    ' The two wrapper elements nest the parties at the same depth as inside INSTAT
                    ' and Envelope, so the indentation of the copied lines matches the main file.
                    ' The wrapper lines are removed during the copy because they contain DUMMY.
                    _writer.WriteStartElement("DUMMY-INSTAT")
                    _writer.WriteStartElement("DUMMY-ENVELOPE")
                    WriteParties()
                    _writer.WriteEndElement()
                    _writer.WriteEndElement()
                    _writer.Close()
                    _writer = Nothing

                    ' Copy output file to merged file until PARTIES_PLACEHOLDER
                    outputFile = New StreamReader(_file, encoding)
                    insertFile = New StreamReader(insertName, encoding)
                    mergedFile = New StreamWriter(outputName, False, encoding)

                    Dim line As String = outputFile.ReadLine()
                    ' Each line of the finished file is copied unchanged except the placeholder
                    ' comment. With indentation that comment never starts at column zero, which is
                    ' why the test is index greater than zero.
                    While Not line Is Nothing
                        ' Don't copy comment from outputfile
                        If Not copied AndAlso (line.IndexOf(PARTIES_PLACEHOLDER, StringComparison.Ordinal) > 0) Then
                            'Replace the PlaceHolder and its lines with the Lines from inputfile
                            Dim placeHolder As String = insertFile.ReadLine
                            ' All lines of the party file are inserted except those containing the
                            ' text DUMMY, which removes the wrapper start and end tags; the
                            ' placeholder line itself is not copied.
                            While Not placeHolder Is Nothing
                                If placeHolder.IndexOf("DUMMY", StringComparison.Ordinal) = -1 Then
                                    mergedFile.WriteLine(placeHolder)
                                End If
                                placeHolder = insertFile.ReadLine
                            End While
                            copied = True
                        Else
                            mergedFile.WriteLine(line)
                        End If
                        line = outputFile.ReadLine()
                    End While

                    ' Returning from inside Try still runs the Finally block, so the streams are
                    ' closed and the files swapped before the caller sees True.
                    Return True
                Catch ex As Exception
                    EH.Handler.Report(ex)
                    ' Depending on IsCritical, the exception is either rethrown or turned into a
                    ' False result after being reported.
                    If EH.Handler.IsCritical(ex) Then
                        Throw
                    Else
                        Return False
                    End If
                Finally
                    If Not outputFile Is Nothing Then
                        outputFile.Close()
                        outputFile = Nothing
                    End If
                    If Not insertFile Is Nothing Then
                        insertFile.Close()
                        insertFile = Nothing
                    End If
                    If Not mergedFile Is Nothing Then
                        mergedFile.Close()
                        mergedFile = Nothing
                    End If
                    If Not _writer Is Nothing Then
                        _writer.Close()
                        _writer = Nothing
                    End If
                    ' Clean-up always deletes the original and the party file and switches _file
                    ' to the merged output, even when the merge failed part way.
                    FileSystem.Utility.DeleteFile(_file)
                    FileSystem.Utility.DeleteFile(insertName)
                    _file = outputName
                End Try
            End If

            ' Without TPD mode, the closed temporary file is already the final output.
            Return True
        End Function

        ''' <summary>
        ''' Writes the parties for the interchange.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub WriteParties()
            'Write sender
            If Context.OverallContext.TpdActive Then
                ' The sender is written as TPD or PSI depending on the same flag that chose the
                ' placeholder path, so the placeholder file and the direct path produce the same
                ' party kinds.
                _writer.WriteComment("Declarant TPD")
                WriteParty(_data.Sender, PartyKind.Tpd, XML_AV_PARTYROLE_SENDER)
            Else
                _writer.WriteComment("Declarant PSI")
                WriteParty(_data.Sender, PartyKind.Psi, XML_AV_PARTYROLE_SENDER)
            End If

            'Write recipient
            _writer.WriteComment("Collecting Centre")
            ' The collecting centre always follows the sender as the receiver party.
            WriteParty(_data.Recipient, PartyKind.CollectingCentre, XML_AV_PARTYROLE_RECEIVER)

            'Write all PSIs - ignore those that were already written
            Dim doComment As Boolean
            Dim psi As String
            ' Each PSI other than the sender is written with role PSI, and the PSIs comment is
            ' emitted once before the first one. A sender that also appears in the list is not
            ' written twice.
            For Each psi In _data.Psis
                If psi <> _data.Sender Then
                    If Not doComment Then
                        _writer.WriteComment("PSIs")
                    End If
                    doComment = True
                    WriteParty(psi, PartyKind.Psi, XML_AV_PARTYROLE_PSI)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Write a party element.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <param name="partyType"></param>
        ''' <param name="partyRole"></param>
        ''' <remarks></remarks>
        Private Sub WriteParty(ByVal id As String, ByVal partyType As PartyKind, _
            ByVal partyRole As String)
            'Get the party details
            Dim party As New Party(partyType, id)

            'Get the value for the partyType attribute
            Dim type As String
            ' Kinds outside these three leave the partyType attribute value as Nothing.
            Select Case partyType
                Case PartyKind.CollectingCentre
                    type = XML_AV_PARTYTYPE_CC
                Case PartyKind.Tpd
                    type = XML_AV_PARTYTYPE_TDP
                Case PartyKind.Psi
                    type = XML_AV_PARTYTYPE_PSI
                Case Else
                    type = Nothing
            End Select

            'Write core data
            _writer.WriteStartElement(XML_EL_PARTY)
            _writer.WriteAttributeString(XML_AT_PARTYTYPE, type)
            _writer.WriteAttributeString(XML_AT_PARTYROLE, partyRole)
            ' Identity and credential elements go through the plain string writer, so null or
            ' empty values produce no element at all.
            WriteElement(XML_EL_PARTYID, id)
            WriteElement(XML_EL_PARTYNAME, party.Name)
            WriteElement(XML_EL_INTERCHANGEAGREEMENTID, party.AgreementId)
            WriteElement(XML_EL_PASSWORD, party.Password)

            'Write address
            If party.AddressAvailable Then
                _writer.WriteStartElement(XML_EL_ADDRESS)
                ' Address lines that may hold free text use the CDATA-capable writer; street
                ' number and fax use the plain writer.
                WriteElement_UserInput(XML_EL_STREETNAME, party.StreetName)
                WriteElement(XML_EL_STREETNUMBER, party.StreetNumber)
                WriteElement_UserInput(XML_EL_POSTALCODE, party.Postcode)
                WriteElement_UserInput(XML_EL_CITYNAME, party.City)
                WriteElement_UserInput(XML_EL_COUNTRYNAME, party.Country)
                ' The phone number is passed through FormatDialPrefix before being written, so the
                ' raw party value is never written directly.
                WriteElement_UserInput(XML_EL_PHONENUMBER, Context.LanguageContext.FormatDialPrefix(party.Phone))
                WriteElement(XML_EL_FAXNUMBER, party.Fax)
                WriteElement_UserInput(XML_EL_E_MAIL, party.Email)
                _writer.WriteEndElement()
            End If

            'Write contact
            If Not party.ContactPerson Is Nothing Then
                _writer.WriteStartElement(XML_EL_CONTACTPERSON)
                WriteElement_UserInput(XML_EL_CONTACTPERSONNAME, party.ContactPerson)
                _writer.WriteEndElement()
            End If

            'Write end of party element
            _writer.WriteEndElement()
        End Sub

        ' remove unwanted chars
        Private Function CleanMuk(ByVal value As String) As String
            ' Replaces every character in MUK_CHARS with a space; for example, an import name like
            ' CSV-v2 becomes CSV v2. This matters for comments, because XmlTextWriter rejects
            ' comment text containing a double hyphen or ending in a hyphen, and the hyphen is one
            ' of the replaced characters.
            If String.IsNullOrEmpty(value) Then Return value
            For Each c As Char In MUK_CHARS
                If (value.IndexOf(c) >= 0) Then
                    value = value.Replace(c, " ")
                End If
            Next
            Return value
        End Function

        ''' <summary>
        ''' Begins the messsage.
        ''' </summary>
        ''' <returns></returns>
        Public Function MessagePrologue() As Boolean Implements IGenerator.MessagePrologue

            ' The import note is written as a comment just before the Declaration element, with
            ' the import name cleaned so the comment text is accepted.
            If _data.HeaderContext.IsImported Then
                If (String.IsNullOrEmpty(_data.HeaderContext.ImportName)) Then
                    _writer.WriteComment("Declaration was imported")
                Else
                    _writer.WriteComment("Declaration was imported using format " & CleanMuk(_data.HeaderContext.ImportName))
                End If
            End If

            'Write declaration tag
            _writer.WriteStartElement(XML_EL_DECLARATION)

            'Write message number
            WriteElement(XML_EL_DECLARATIONID, _data.MessageNumber)

            'Write return period
            Dim m As Integer = Types.TypeConverter.MonthOfPeriod(_data.HeaderContext.ReturnPeriod)
            ' Periods are encoded as a positive month, a negative quarter or zero for a whole
            ' year. For Denmark, month 3 of year 123 gives 0123-03, and quarter 2 (m = -2) gives
            ' 0123-2. Elsewhere, the same inputs give 0123-03 and 0123Q2, and m = 0 gives just
            ' 0123.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.DK Then
                ' Denmark requires months and quarters
                If (m >= 0) Then
                    WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, _
                        "{0:0000}-{1:00}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), m))
                Else
                    WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, _
                        "{0:0000}-{1:0}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), -m))
                End If
            Else
                If (m = 0) Then
                    WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, _
                        "{0:0000}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod)))
                Else
                    If (m < 0) Then
                        WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, _
                            "{0:0000}Q{1}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), -m))
                    Else
                        WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, _
                            "{0:0000}-{1:00}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), m))
                    End If
                End If
            End If

            'Write secondary party
            WriteElement(XML_EL_PSIID, _data.Psi)

            'Write return type
            _writer.WriteStartElement(XML_EL_FUNCTION)
            Dim rt As String
            ' Each return type maps to a one-letter function code; any unmapped value is written
            ' as a question mark instead of failing.
            Select Case _data.HeaderContext.ReturnType
                Case Types.ReturnType.Change
                    rt = "M"
                Case Types.ReturnType.Delete
                    rt = "D"
                Case Types.ReturnType.Normal
                    rt = "O"
                Case Types.ReturnType.Null
                    rt = "N"
                Case Types.ReturnType.Replace
                    rt = "R"
                Case Else
                    rt = "?"
            End Select
            WriteElement(XML_EL_FUNCTIONCODE, rt)
            ' The previous declaration reference is written for every return type other than
            ' Normal and Null, so corrections, deletions and replacements point back to the
            ' earlier declaration.
            If _data.HeaderContext.ReturnType <> Types.ReturnType.Normal AndAlso _
                _data.HeaderContext.ReturnType <> Types.ReturnType.Null Then
                WriteElement(XML_EL_PREVIOUSDECLARATIONID, _data.ReferenceNumber)
            End If
            _writer.WriteEndElement()

            'Write declaration type
            Dim rc As Caching.CacheItem
            ' The ReturnCategory enum value is used as a character code and turned into a
            ' one-character string key for the year's category cache; the Extra value of that
            ' cache item becomes the declaration type code.
            rc = _data.HeaderContext.YearInfo.CcReturnCategory( _
                Convert.ToChar(CInt(_data.HeaderContext.ReturnCategory)).ToString(CultureInfo.InvariantCulture))
            WriteElement(XML_EL_DECLARATIONTYPECODE, rc.Extra)

            'Write flow
            WriteElement(XML_EL_FLOWCODE, Types.TypeConverter.ToString(_data.HeaderContext.ReturnFlow))

            'Write currency
            If _data.HeaderContext.ValuesInEuro Then
                ' The element name comes from the attribute-name constant, which holds the same
                ' text as the element constant.
                WriteElement(XML_AT_CURRENCYCODE, "EUR")
            Else
                WriteElement(XML_AT_CURRENCYCODE, Context.OverallContext.LocalCurrencyCode)
            End If

            'First/last
            Dim f As Boolean = _data.HeaderContext.IsFirstReturn
            Dim e As Boolean = _data.HeaderContext.IsLastReturn
            ' When a return is both first and last, only F is written, because the first-return
            ' check is done first.
            If f OrElse e Then
                If f Then
                    WriteElement(XML_EL_FIRSTLAST, "F")
                Else
                    WriteElement(XML_EL_FIRSTLAST, "L")
                End If
            End If

            'Write totals (except in NULL and DELETE returns)
            If (_data.HeaderContext.ReturnType <> Types.ReturnType.Null AndAlso _
                _data.HeaderContext.ReturnType <> Types.ReturnType.Delete) Then
                ' Totals are left out of Null and Delete returns. Net mass is never divided, while
                ' the two money totals are divided by _divisor.
                WriteDecimalEx(XML_EL_TOTALNETMASS, _data.HeaderContext.NetMassTotal, "NetMassTotal")
                WriteDecimalEx(XML_EL_TOTALINVOICEDAMOUNT, _data.HeaderContext.InvoiceTotal, "InvoiceTotal", _divisor)
                WriteDecimalEx(XML_EL_TOTALSTATISTICALVALUE, _data.HeaderContext.StatisticalTotal, "StatisticalTotal", _divisor)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Ends the messsage.
        ''' </summary>
        ''' <returns></returns>
        Public Function MessageEpilogue() As Boolean Implements IGenerator.MessageEpilogue
            'Write total number of lines
            WriteElement(XML_EL_TOTALNUMBERLINES, _data.LineCount)
            'Write number of detailed lines in cases of aggregation (previously ItemCount)
            If Not (Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso _
                _data.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS) AndAlso _
                _data.HeaderContext.YearContext.UseAggregation Then
                ' The detailed-line count is written only when aggregation is in use, and never
                ' for Luxembourg ETS returns.
                WriteElement(XML_EL_TOTALNUMBERDETAILEDLINES, _data.HeaderContext.LineCount)
            End If

            ' For Luxembourg and Sweden an explicit Imported flag is always written; the import
            ' name is added only for imported declarations.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.LU OrElse _
                Context.OverallContext.MemberState = Culture.EU.MemberState.SE Then
                'Imported format. Name in example is 'ImportName'
                If _data.HeaderContext.IsImported Then
                    WriteElement(XML_EL_DECLARATION_IMPORTED, "true")
                    WriteElement(XML_EL_DECLARATION_IMPORTNAME, CleanMuk(_data.HeaderContext.ImportName))
                Else
                    WriteElement(XML_EL_DECLARATION_IMPORTED, "false")
                End If
            End If

            'Close tag for message element
            _writer.WriteEndElement()
            Return True
        End Function

        ''' <summary>
        ''' Reading of lines has started.
        ''' </summary>
        ''' <param name="reader"></param>
        Public Sub StartProcessingLines(ByVal reader As Jalvedor.Database.PritalorDataReader) _
            Implements IGenerator.StartProcessingLines
            ' ProcessLine reads every column from this reader, so it may only be called between
            ' StartProcessingLines and EndProcessingLines.
            _reader = reader
        End Sub

        ''' <summary>
        ''' Reading of lines has ended.
        ''' </summary>
        Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
            _reader = Nothing
        End Sub

        ''' <summary>
        ''' Processes one line (called by GenerateMessage, not used separately).
        ''' </summary>
        ''' <returns></returns>
        Public Function ProcessLine() As Boolean Implements IGenerator.ProcessLine
            'Write start tag of line and line number
            _writer.WriteStartElement(XML_EL_ITEM)
            WriteElement(XML_EL_ITEMNUMBER, _data.LineCount)

            ' Peek at the Goods Codes
            Dim cn8code As String = _reader.GetString(19)
            ' Columns are read by fixed ordinal (19 and 20 here, and others further down); the
            ' reader's column order must match these positions exactly.
            Dim additCode As String = _reader.GetString(20)
            ' A goods code is used only when it is non-empty and the DataPort enables the matching
            ' field; the CN8 flag is looked up under the element name constant itself.
            Dim useCn8 As Boolean = cn8code.Length > 0 AndAlso _data(XML_EL_CN8CODE)
            Dim useAddit As Boolean = additCode.Length > 0 AndAlso _data("AdditionalCode")

            Dim flipSigns As Boolean

            ' flipSigns is set only for ETS returns whose service code is enabled and non-empty.
            ' It switches the amounts below to income and expenditure elements written without the
            ' divisor.
            Select Case _data.HeaderContext.ReturnCategory
                Case Types.ReturnCategory.ETS, Types.ReturnCategory.ProdCom
                    ' Write services code for the ProdCom and TPcat flows
                    If _data(XML_EL_SERVICE_CODE) Then
                        Dim y As String = _reader.GetString(36)
                        If y.Length > 0 Then
                            WriteElement(XML_EL_SERVICE_CODE, y)
                            flipSigns = _data.HeaderContext.ReturnCategory = Types.ReturnCategory.ETS
                        End If
                    End If
            End Select
            ' Write Goods Codes
            If useCn8 OrElse useAddit Then
                _writer.WriteStartElement(XML_EL_CN8)
                If useCn8 Then
                    Dim item As Caching.CacheItem = _data.HeaderContext.YearContext.CcCN8GoodsCodes(cn8code)
                    Dim unitQualifier As String
                    ' A CN8 code missing from the cache is treated like the ZZZ qualifier, so no
                    ' supplementary-unit code is written for it.
                    If item Is Nothing Then
                        unitQualifier = "ZZZ"
                    Else
                        unitQualifier = CType(item.Obj, IDEP.CacheObjects.Cn8CodeCacheObject).UnitQualifier
                    End If
                    WriteElement(XML_EL_CN8CODE, cn8code)
                    If unitQualifier <> "ZZZ" Then
                        WriteElement(XML_EL_SUCODE, unitQualifier)
                    End If
                End If
                If useAddit Then
                    WriteElement(XML_EL_ADDITIONALGOODSCODE, additCode)
                End If
                ' The CN8 group element is opened only when at least one of its two children will
                ' be written, which avoids an empty group.
                _writer.WriteEndElement()
            End If

            'Write goods description
            WriteElement(XML_EL_GOODSDESCRIPTION, _reader.Item(21), "GoodsDescription")

            'Write destination member state
            Dim pscode As Object = _reader.Item(7)
            ' Partner country goes through the enabled-field check under the name PartnerCountry.
            WriteElement(XML_EL_MSCONSDESTCODE, pscode, "PartnerCountry")

            'Write origin country
            Dim originCountry As String = _reader.GetString(8)
            ' Only the first two characters of the origin country are written, so the stored value
            ' must hold at least two characters. This field also gets the dispatch exception in
            ' the generic writer.
            If Not String.IsNullOrEmpty(originCountry) Then
                WriteElement(XML_EL_COUNTRYOFORIGINCODE, originCountry.Substring(0, 2), "OriginCountry")
            End If

            'Write net mass
            WriteDecimalEx(XML_EL_NETMASS, _reader.Item(24), "NetMass")

            'Write quantity in SU
            WriteDecimalEx(XML_EL_QUANTITYINSU, _reader.Item(23), "SupplementaryUnits")

            'Write invoice value

            Dim currency As String = _reader.GetString(26)
            If flipSigns Then
                ' A non-zero currency length converts to True, so a Luxembourg line with a
                ' currency gets a currencyCode attribute on the income element.
                If Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso currency.Length Then
                    _attributeName = "currencyCode"
                    _attributeValue = currency
                End If
                WriteDecimal(XML_EL_INCOME, _reader.Item(28), "InvoiceValue")
                ' WriteDecimal can return early without consuming the attribute, so it is cleared
                ' here to keep it off later elements.
                _attributeName = Nothing
            Else
                WriteDecimalEx(XML_EL_INVOICEDAMOUNT, _reader.Item(28), "InvoiceValue", _divisor)
            End If
            ' When a foreign currency is present, a second invoicedAmount element carries the
            ' foreign-currency value with a currencyCode attribute, and it is never divided.
            If currency.Length Then
                _attributeName = "currencyCode"
                _attributeValue = currency
                WriteDecimalEx(XML_EL_INVOICEDAMOUNT, _reader.Item(27), "InvoiceValueForeign")
                _attributeName = Nothing
            End If

            If flipSigns Then
                If Context.OverallContext.MemberState = Culture.EU.MemberState.LU AndAlso currency.Length Then
                    _attributeName = "currencyCode"
                    _attributeValue = currency
                End If
                ' Same attribute handling as for income, applied to the statistical value written
                ' as expenditure.
                WriteDecimal(XML_EL_EXPENDITURE, _reader.Item(30), "StatisticalValue")
                _attributeName = Nothing
            Else
                WriteDecimalEx(XML_EL_STATISTICALVALUE, _reader.Item(30), "StatisticalValue", _divisor)
            End If

            'Write invoice number
            WriteElement(XML_EL_INVOICENUMBER, _reader.Item(4), "DeclarantReference")

            'Write partner ID
            Dim partnerid As Object = _reader.Item(6)
            WriteElement(XML_EL_PARTNERID, partnerid, "PartnerVAT")

            'Write statistical procedure
            WriteElement(XML_EL_STATISTICALPROCEDURECODE, _reader.Item(5), "Procedure")

            ' Write Nature of Transactions
            Dim natureOfTransactionACode As String = _reader.GetString(9)
            Dim natureOfTransactionBCode As String = _reader.GetString(10)
            ' Each transaction code needs both a value and its enabled flag; the group element is
            ' written only when at least one code qualifies.
            Dim useCodeA As Boolean = natureOfTransactionACode.Length > 0 AndAlso _data("TransactionCodeA")
            Dim useCodeB As Boolean = natureOfTransactionBCode.Length > 0 AndAlso _data("TransactionCodeB")

            If useCodeA OrElse useCodeB Then
                _writer.WriteStartElement(XML_NATUREOFTRANSACTION_START)
                If useCodeA Then
                    WriteElement(XML_EL_NATUREOFTRANSACTIONACODE, natureOfTransactionACode)
                End If
                If useCodeB Then
                    WriteElement(XML_EL_NATUREOFTRANSACTIONBCODE, natureOfTransactionBCode)
                End If
                _writer.WriteEndElement()
            End If

            'Write mode of transport
            WriteElement(XML_EL_MODEOFTRANSPORTCODE, _reader.Item(11), "TransportMode")

            'Write port
            WriteElement(XML_EL_PORTAIRPORTINLANDPORTCODE, _reader.Item(12), "Port")

            'Write region
            WriteElement(XML_EL_REGIONCODE, _reader.Item(13), "Region")

            'Write delivery terms code
            Dim todCode As String = _reader.GetString(14)
            Dim locationId As String = _reader.GetString(16)
            Dim locationDescription As String = _reader.GetString(17)
            Dim freeText As String = _reader.GetString(15)

            ' The delivery-terms group combines up to four optional parts, each needing a
            ' non-empty value and its own enabled flag. The terms code is checked under the group
            ' element's name.
            Dim useTODCode As Boolean = todCode.Length > 0 AndAlso _data(XML_EL_DELIVERYTERMS)
            Dim useLocationId As Boolean = locationId.Length > 0 AndAlso _data("LocationId")
            Dim useLocationDescription As Boolean = locationDescription.Length > 0 AndAlso _data("LocationDescription")
            Dim useFreeText As Boolean = freeText.Length > 0 AndAlso _data("DeliveryFreeText")

            If useTODCode OrElse useLocationId OrElse useLocationDescription OrElse useFreeText Then
                _writer.WriteStartElement(XML_EL_DELIVERYTERMS)
                If useTODCode Then
                    WriteElement(XML_EL_TODCODE, todCode)
                End If
                If useLocationId Then
                    WriteElement(XML_EL_LOCATIONCODE, locationId)
                End If
                If useLocationDescription Then
                    WriteElement(XML_EL_TODPLACE, locationDescription)
                End If
                If useFreeText Then
                    WriteElement(XML_EL_TODDETAILS, freeText)
                End If
                _writer.WriteEndElement()
            End If


            'Write number of consignments
            WriteDecimal(XML_EL_NUMBEROFCONSIGNMENTS, _reader.Item(31), "NumberOfConsignments")

            'Close tag for the item
            _writer.WriteEndElement()
            ' The Item element is closed after all optional groups, so each row produces exactly
            ' one Item element.
            Return True
        End Function

        ''' <summary>
        ''' The value to divide all amounts and statistical values with
        ''' </summary>
        Private _divisor As Decimal = 1

#End Region

#Region "IGenerator Members"

        ''' <summary>
        ''' The shared source of header data, counts and parties for every method. Its Boolean
        ''' indexer, keyed by field name, says whether a field may be written for the current
        ''' period.
        ''' </summary>
        Private _data As DataPort
        Public Property DataPort() As DataPort Implements IGenerator.DataPort
            Get
                Return _data
            End Get
            Set(ByVal Value As DataPort)
                _data = Value
            End Set
        End Property

        ''' <summary>
        ''' May be used in InterchangePrologue in case of a prebuild header section in Xml format.
        ''' Includes the wrapper element if specified.
        ''' Does not reindent the raw xml being written, but the whitespace added after it by this method.
        ''' </summary>
        Public Function WriteRaw(ByVal rawXml As String, ByVal wrapperElementName As String) As Boolean _
            Implements IGenerator.WriteRaw
            ' Empty raw content is treated as success and writes nothing, not even the wrapper
            ' element.
            If String.IsNullOrEmpty(rawXml) Then
                Return True
            End If
            Try
                If Not String.IsNullOrEmpty(wrapperElementName) Then
                    _writer.WriteStartElement(wrapperElementName)
                End If
                ' Line breaks around the raw XML keep it on its own lines; the writer does not
                ' reindent the raw text itself.
                _writer.WriteWhitespace(vbCrLf)
                _writer.WriteRaw(rawXml)
                _writer.WriteWhitespace(vbCrLf)
                ' Formatting is set to Indented again so that the whitespace and elements written
                ' after the raw block are indented.
                _writer.Formatting = Formatting.Indented
                If Not String.IsNullOrEmpty(wrapperElementName) Then
                    _writer.WriteEndElement()
                End If
                Return True
            Catch ex As Exception
                ' Critical exceptions are rethrown; any others are logged and turned into a False
                ' result.
                If EH.Handler.IsCritical(ex) Then
                    Throw
                Else
                    EH.Handler.Log(ex)
                    Return False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Starts as the temporary file from construction and is replaced by the merged file after
        ''' a TPD merge; Dispose deletes whichever path it holds.
        ''' </summary>
        Private _file As String
        Private _writer As XmlTextWriter
        Private ReadOnly _version As String
        ''' <summary>
        ''' A one-shot attribute name that the next non-empty string element picks up; both writers
        ''' clear it after use.
        ''' </summary>
        Private _attributeName As String
        Private _attributeValue As String
        ''' <summary>
        ''' Set only between StartProcessingLines and EndProcessingLines; ProcessLine uses it
        ''' without a null check.
        ''' </summary>
        Private _reader As Jalvedor.Database.PritalorDataReader

        ''' <summary>
        ''' Returns the path of the file being built, or, after a TPD merge, the path of the merged
        ''' file.
        ''' </summary>
        Public ReadOnly Property FileName() As String Implements IGenerator.FileName
            Get
                Return _file
            End Get
        End Property

#End Region

#Region "XML Constants"

        Private Const XML_EL_SERVICE_CODE As String = "ServiceCode"
        ''' <summary>
        ''' Only this name's base with a .xsd extension reaches the output, as the schema location.
        ''' </summary>
        Private Const XML_DTD As String = "instat62.dtd"
        Private Const XML_INSTAT As String = "INSTAT"
        Private Const XML_EL_ENVELOPE As String = "Envelope"
        Private Const XML_EL_ENVELOPEID As String = "envelopeId"
        Private Const XML_EL_DATETIME As String = "DateTime"
        Private Const XML_EL_PARTY As String = "Party"
        Private Const XML_EL_AUTHENTICATION As String = "authentication"
        Private Const XML_EL_APPLICATIONREFERENCE As String = "applicationReference"
        Private Const XML_EL_SOFTWAREUSED As String = "softwareUsed"
        Private Const XML_EL_DECLARATION As String = "Declaration"
        Private Const XML_EL_NUMBEROFDECLARATIONS As String = "numberOfDeclarations"
        Private Const XML_EL_DATE As String = "date"
        Private Const XML_EL_TIME As String = "time"
        Private Const XML_AT_PARTYTYPE As String = "partyType"
        Private Const XML_AV_PARTYTYPE_PSI As String = "PSI"
        Private Const XML_AV_PARTYTYPE_TDP As String = "TDP"
        Private Const XML_AV_PARTYTYPE_CC As String = "CC"
        Private Const XML_AT_PARTYROLE As String = "partyRole"
        Private Const XML_AV_PARTYROLE_SENDER As String = "sender"
        Private Const XML_AV_PARTYROLE_RECEIVER As String = "receiver"
        Private Const XML_AV_PARTYROLE_PSI As String = "PSI"
        Private Const XML_EL_PARTYID As String = "partyId"
        Private Const XML_EL_PARTYNAME As String = "partyName"
        Private Const XML_EL_INTERCHANGEAGREEMENTID As String = "interchangeAgreementId"
        Private Const XML_EL_PASSWORD As String = "password"
        Private Const XML_EL_ADDRESS As String = "Address"
        Private Const XML_EL_CONTACTPERSON As String = "ContactPerson"
        Private Const XML_EL_STREETNAME As String = "streetName"
        Private Const XML_EL_STREETNUMBER As String = "streetNumber"
        Private Const XML_EL_POSTALCODE As String = "postalCode"
        Private Const XML_EL_CITYNAME As String = "cityName"
        Private Const XML_EL_COUNTRYNAME As String = "countryName"
        Private Const XML_EL_PHONENUMBER As String = "phoneNumber"
        Private Const XML_EL_FAXNUMBER As String = "faxNumber"
        Private Const XML_EL_E_MAIL As String = "e-mail"
        Private Const XML_EL_URL As String = "URL"
        Private Const XML_EL_CONTACTPERSONNAME As String = "contactPersonName"
        Private Const XML_EL_DECLARATIONID As String = "declarationId"
        Private Const XML_EL_REFERENCEPERIOD As String = "referencePeriod"
        Private Const XML_EL_PSIID As String = "PSIId"
        Private Const XML_EL_FUNCTION As String = "Function"
        Private Const XML_EL_DECLARATIONTYPECODE As String = "declarationTypeCode"
        Private Const XML_EL_FLOWCODE As String = "flowCode"
        Private Const XML_EL_CURRENCYCODE As String = "currencyCode"
        Private Const XML_EL_FIRSTLAST As String = "firstLast"
        Private Const XML_EL_TOTALNETMASS As String = "totalNetMass"
        Private Const XML_EL_TOTALINVOICEDAMOUNT As String = "totalInvoicedAmount"
        Private Const XML_EL_TOTALSTATISTICALVALUE As String = "totalStatisticalValue"
        Private Const XML_EL_ITEM As String = "Item"
        Private Const XML_EL_TOTALNUMBERLINES As String = "totalNumberLines"
        Private Const XML_EL_TOTALNUMBERDETAILEDLINES As String = "totalNumberDetailedLines"
        'Imported format. Name in example is 'ImportName'
        Private Const XML_EL_DECLARATION_IMPORTED As String = "Imported"
        Private Const XML_EL_DECLARATION_IMPORTNAME As String = "ImportName"
        'Declaration level Free text comment
        Private Const XML_EL_DECLARATION_GENERALCOMMENT As String = "GeneralComment" 'Not needed any more
        Private Const XML_EL_FUNCTIONCODE As String = "functionCode"
        Private Const XML_EL_PREVIOUSDECLARATIONID As String = "previousDeclarationId"
        Private Const XML_EL_ITEMNUMBER As String = "itemNumber"
        Private Const XML_EL_CN8 As String = "CN8"
        Private Const XML_EL_GOODSDESCRIPTION As String = "goodsDescription"
        Private Const XML_EL_MSCONSDESTCODE As String = "MSConsDestCode"
        Private Const XML_EL_COUNTRYOFORIGINCODE As String = "countryOfOriginCode"
        Private Const XML_EL_NETMASS As String = "netMass"
        Private Const XML_EL_QUANTITYINSU As String = "quantityInSU"
        Private Const XML_EL_INVOICEDAMOUNT As String = "invoicedAmount"
        Private Const XML_EL_STATISTICALVALUE As String = "statisticalValue"
        Private Const XML_EL_INCOME As String = "income"
        Private Const XML_EL_EXPENDITURE As String = "expenditure"
        Private Const XML_EL_INVOICENUMBER As String = "invoiceNumber"
        Private Const XML_EL_PARTNERID As String = "partnerId"
        Private Const XML_EL_STATISTICALPROCEDURECODE As String = "statisticalProcedureCode"
        Private Const XML_EL_NATUREOFTRANSACTION As String = "NatureOfTransaction"
        Private Const XML_EL_MODEOFTRANSPORTCODE As String = "modeOfTransportCode"
        Private Const XML_EL_REGIONCODE As String = "regionCode"
        Private Const XML_EL_PORTAIRPORTINLANDPORTCODE As String = "portAirportInlandportCode"
        Private Const XML_EL_DELIVERYTERMS As String = "DeliveryTerms"
        Private Const XML_EL_NUMBEROFCONSIGNMENTS As String = "numberOfConsignments"
        Private Const XML_EL_CN8CODE As String = "CN8Code"
        Private Const XML_EL_SUCODE As String = "SUCode"
        Private Const XML_EL_ADDITIONALGOODSCODE As String = "additionalGoodsCode"
        Private Const XML_AT_CURRENCYCODE As String = "currencyCode"

        Private Const XML_NATUREOFTRANSACTION_START As String = "NatureOfTransaction"
        Private Const XML_NATUREOFTRANSACTION_END As String = "NatureOfTransaction"
        Private Const XML_EL_NATUREOFTRANSACTIONACODE As String = "natureOfTransactionACode"
        Private Const XML_EL_NATUREOFTRANSACTIONBCODE As String = "natureOfTransactionBCode"

        Private Const XML_EL_TODCODE As String = "TODCode"
        Private Const XML_EL_LOCATIONCODE As String = "locationCode"
        Private Const XML_EL_TODPLACE As String = "TODPlace"
        Private Const XML_EL_TODDETAILS As String = "TODDetails"

        ' Used in the above
        Private ReadOnly MUK_CHARS() As Char = """<>`'[]&-".ToCharArray

#End Region

#Region "dirty handling"

        ''' <summary>
        ''' The first output line containing this text is replaced by the party lines, so the same
        ''' text must not appear in any earlier comment or value.
        ''' </summary>
        Private Const PARTIES_PLACEHOLDER As String = "=##=PARTIES-HERE=##="

#End Region

    End Class

End Namespace
