' Writes statistical declarations as an indented ISO-8859-1 XML file with an INSTAT root, driven
' by the IGenerator call sequence. DataPort must be set first. InterchangePrologue then opens the
' writer and the Envelope. Each declaration runs MessagePrologue, StartProcessingLines, one
' ProcessLine per row, EndProcessingLines and MessageEpilogue. InterchangeEpilogue closes the
' document. When TPD mode is active, it also copies the file into a new temporary file with the
' party block spliced in where a placeholder comment was left. Whether an optional element is
' written depends both on its value and on the Boolean that indexing _data by a field name
' returns.
#Region " Imports "

Imports IDEP.Types
Imports System.Globalization
Imports Jalvedor.Database
Imports IDEP.Fields
Imports IDEP.Context
Imports IDEP.CacheObjects
Imports Caching
Imports System.IO
Imports System.Text

#End Region

Namespace IDEP.Output.Edi
  Public NotInheritable Class XmlGenerator
    Implements IGenerator

#Region " Declarations "

    ''' <summary>
    ''' Output path, chosen in the constructor. When TPD mode is active, InterchangeEpilogue
    ''' repoints it at the spliced copy. Dispose deletes whatever file it names at that moment.
    ''' </summary>
    Private _file As String
    ''' <summary>
    ''' Supplies header, party, count and timestamp values. Indexing it with a field name gives the
    ''' Boolean that gates each optional element.
    ''' </summary>
    Private _data As DataPort
    ''' <summary>
    ''' Open only from InterchangePrologue until InterchangeEpilogue closes it, and briefly again
    ''' during the TPD splice. Every write helper assumes it is set.
    ''' </summary>
    Private _writer As System.Xml.XmlTextWriter
    Private ReadOnly _version As String
    ''' <summary>
    ''' One-shot attribute for the next string element: the next element that is actually written
    ''' carries it, and only then is the name cleared. If that value is empty, nothing is written
    ''' and the attribute stays pending, so callers clear it themselves afterwards.
    ''' </summary>
    Private _attributeName As String
    Private _attributeValue As String
    ''' <summary>
    ''' Row source for ProcessLine, read by fixed column index. It is valid only between
    ''' StartProcessingLines and EndProcessingLines.
    ''' </summary>
    Private _reader As PritalorDataReader
    Private Const XML_EL_SERVICE_CODE As String = "ServiceCode"
    ''' <summary>
    ''' Used only to derive the schema location. ChangeExtension turns it into "instat62.xsd".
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

    Private Const XML_EL_DECLARATION_IMPORTED As String = "Imported"
    Private Const XML_EL_DECLARATION_IMPORTNAME As String = "ImportName"
    Private Const XML_EL_DECLARATION_GENERALCOMMENT As String = "GeneralComment"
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

#End Region

#Region " Construction "
    Public Sub New()
      ' The writer created in InterchangePrologue writes to this path.
      _file = FileSystem.Utility.GetTempFileName("xml")

      Dim info As New SystemSupport.VersionInfo
      ' Semicolon-separated identification string. It is used both in the leading XML comment and
      ' in the softwareUsed element.
      _version = "SW=IDEP.NET;" & info.Version & ";" _
        & OverallContext.Release & ";" & OverallContext.Version & ";" _
        & SystemSupport.VersionInfo.OSVersion
    End Sub
#End Region

#Region " Helper functions "

    ''' <summary>
    ''' Drops the references, closes a writer left open by an interrupted run and deletes the
    ''' current output file. Callers must therefore consume FileName before disposing.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        _reader = Nothing
        _data = Nothing

        If Not (_writer Is Nothing) Then
          _writer.Close()
          _writer = Nothing
        End If

        FileSystem.Utility.DeleteFile(_file)
      End If
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Skips DBNull values and fields disabled in _data, and formats the rest with
    ''' Utility.DecimalToString.
    ''' </summary>
    Private Sub WriteDecimal(ByVal elementName As String, ByVal o As Object, ByVal fieldName As String)
      If Not (o Is Convert.DBNull) AndAlso _data(fieldName) Then
        WriteElement(elementName, Utility.DecimalToString(o))
      End If
    End Sub

    ''' <summary>
    ''' Same test and formatting as WriteDecimal, with no scaling.
    ''' </summary>
    Private Sub WriteDecimalEx(ByVal elementName As String, ByVal o As Object, ByVal fieldName As String)
      If Not (o Is Convert.DBNull) AndAlso _data(fieldName) Then
        WriteElement(elementName, Utility.DecimalToString(o))
      End If
    End Sub

    ''' <summary>
    ''' Divides before formatting. With divisor 1, a value of 1500 is written unchanged. The CDec
    ''' call requires the non-null value to be numeric.
    ''' </summary>
    Private Sub WriteDecimalEx(ByVal elementName As String, ByVal o As Object, ByVal fieldName As String, ByVal divisor As Decimal)
      If Not (o Is Convert.DBNull) AndAlso _data(fieldName) Then
        WriteElement(elementName, Utility.DecimalToString(CDec(o) / divisor))
      End If
    End Sub


    ''' <summary>
    ''' Gates a single value on DBNull and the field flag. For OriginCountry on a dispatch flow from
    ''' year 2019 on, the element is written even when the flag is off.
    ''' </summary>
    Private Sub WriteElement(ByVal elementName As String, ByVal o As Object, ByVal fieldName As String)
      If Not (o Is Convert.DBNull) Then
        If fieldName = "OriginCountry" _
          AndAlso _data.HeaderContext.Year >= 2019 _
          AndAlso _data.HeaderContext.ReturnFlow = ReturnFlow.Dispatch Then
          WriteElement(elementName, o.ToString())
        ElseIf _data(fieldName) Then
          WriteElement(elementName, o.ToString)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Integer values always produce an element, zero included, formatted with the invariant
    ''' culture.
    ''' </summary>
    Private Sub WriteElement(ByVal elementName As String, ByVal value As Integer)
      _writer.WriteStartElement(elementName)
      _writer.WriteString(value.ToString(CultureInfo.InvariantCulture))
      _writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Skips null and empty values. A value containing any MUK_CHARS character goes out as a CDATA
    ''' section rather than escaped text, so "Smith &amp; Sons" appears literally inside CDATA. Like
    ''' the plain overload, it consumes a pending attribute.
    ''' </summary>
    Private Sub WriteElement_UserInput(ByVal elementName As String, ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then
        _writer.WriteStartElement(elementName)

        If _attributeName IsNot Nothing Then
          _writer.WriteAttributeString(_attributeName, _attributeValue)
        End If

        If value.IndexOfAny(MUK_CHARS) >= 0 Then
          _writer.WriteCData(value)
        Else
          _writer.WriteString(value)
        End If

        _writer.WriteEndElement()
        _attributeName = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Skips null and empty values. WriteString escapes markup characters, and any pending
    ''' attribute is attached and then cleared.
    ''' </summary>
    Private Sub WriteElement(ByVal elementName As String, ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then
        _writer.WriteStartElement(elementName)

        If _attributeName IsNot Nothing Then
          _writer.WriteAttributeString(_attributeName, _attributeValue)
        End If

        _writer.WriteString(value)
        _writer.WriteEndElement()
        _attributeName = Nothing
      End If
    End Sub

#End Region

#Region " IGenerator implementation "
    ''' <summary>
    ''' Leaves INSTAT and Envelope open, because declarations are written inside the envelope until
    ''' InterchangeEpilogue closes them. Returns True whenever it does not throw.
    ''' </summary>
    Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue
      _writer = New Xml.XmlTextWriter(_file, Encoding.GetEncoding("ISO-8859-1"))
      _writer.Formatting = Xml.Formatting.Indented

      ' Declares the document standalone.
      _writer.WriteStartDocument(True)
      _writer.WriteComment(String.Format(CultureInfo.InvariantCulture, "Generated by {0} on {1:dd/MM/yyyy HH:mm:ss}", _version, DateTime.Now))
      _writer.WriteStartElement(XML_INSTAT)
      ' Declares the xsi prefix needed by the noNamespaceSchemaLocation attribute on the next
      ' line.
      _writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
      _writer.WriteAttributeString("xsi", "noNamespaceSchemaLocation", Nothing, System.IO.Path.ChangeExtension(XML_DTD, ".xsd"))

      _writer.WriteStartElement(XML_EL_ENVELOPE)
      WriteElement(XML_EL_ENVELOPEID, _data.InterchangeId)

      ' Date/Time
      _writer.WriteStartElement(XML_EL_DATETIME)
      _writer.WriteStartElement(XML_EL_DATE)
      ' Invariant formatting pads the date to a four-digit year and two-digit month and day joined
      ' by hyphens. The time below is zero-padded hours, minutes and seconds joined by colons.
      _writer.WriteString(String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:00}-{2:00}", _data.Timestamp.Year, _data.Timestamp.Month, _data.Timestamp.Day))
      _writer.WriteEndElement()

      _writer.WriteStartElement(XML_EL_TIME)
      _writer.WriteString(String.Format(CultureInfo.InvariantCulture, "{0:00}:{1:00}:{2:00}", _data.Timestamp.Hour, _data.Timestamp.Minute, _data.Timestamp.Second))
      _writer.WriteEndElement()
      _writer.WriteEndElement()

      ' In TPD mode only a marker comment is written here. InterchangeEpilogue replaces the line
      ' containing it with the rendered parties.
      If OverallContext.TpdActive Then
        _writer.WriteComment(PARTIES_PLACEHOLDER)
      Else
        WriteParties()
      End If

      WriteElement(XML_EL_AUTHENTICATION, OverallContext.AuthenticationCode)
      WriteElement(XML_EL_APPLICATIONREFERENCE, OverallContext.ApplicationReference)
      WriteElement(XML_EL_SOFTWAREUSED, _version)
      ' Only here is _divisor assigned. It is reset to 1 for every category except ProdCom, which
      ' keeps the current value.
      If _data.HeaderContext.ReturnCategory <> ReturnCategory.ProdCom Then
        _divisor = 1
      End If
      Return True
    End Function

    ''' <summary>
    ''' The first WriteEndElement closes Envelope, and WriteEndDocument closes INSTAT. The main file
    ''' is therefore complete and closed before any splicing reads it.
    ''' </summary>
    Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue
      WriteElement(XML_EL_NUMBEROFDECLARATIONS, _data.MessageCount)

      _writer.WriteEndElement()
      _writer.WriteEndDocument()
      _writer.Close()
      _writer = Nothing

      If OverallContext.TpdActive Then
        ' The parties are rendered into a second temporary file and the main file is copied line
        ' by line into a third one. The first line containing the marker is replaced by the party
        ' lines.
        Dim tpdFile As String = FileSystem.Utility.GetTempFileName("xml")
        Dim partiesFile As String = FileSystem.Utility.GetTempFileName("xml")
        Dim tpdReader As StreamReader = Nothing
        Dim partiesReader As StreamReader = Nothing
        Dim tpdWriter As StreamWriter = Nothing
        Dim placeholderFound As Boolean

        Try
          Dim fileEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")
          _writer = New Xml.XmlTextWriter(partiesFile, fileEncoding)
          _writer.Formatting = Xml.Formatting.Indented
          ' The two wrapper levels give the writer a root. They also indent Party elements to the
          ' same depth they have under INSTAT and Envelope, so the copied lines line up.
          _writer.WriteStartElement("DUMMY-INSTAT")
          _writer.WriteStartElement("DUMMY-ENVELOPE")
          WriteParties()
          _writer.WriteEndElement()
          _writer.WriteEndElement()
          _writer.Close()
          _writer = Nothing

          tpdReader = New StreamReader(_file, fileEncoding)
          partiesReader = New StreamReader(partiesFile, fileEncoding)
          tpdWriter = New StreamWriter(tpdFile, False, fileEncoding)

          Dim line As String = tpdReader.ReadLine
          While Not (line Is Nothing)
            ' The marker comment is indented inside Envelope, so its index is positive. The flag
            ' ensures only the first matching line is replaced.
            If Not placeholderFound AndAlso line.IndexOf(PARTIES_PLACEHOLDER, StringComparison.Ordinal) > 0 Then
              Dim partyLine As String = partiesReader.ReadLine

              While Not (partyLine Is Nothing)
                ' Drops the wrapper start and end tag lines and keeps everything between them.
                If partyLine.IndexOf("DUMMY", StringComparison.Ordinal) = -1 Then
                  tpdWriter.WriteLine(partyLine)
                End If

                partyLine = partiesReader.ReadLine
              End While

              placeholderFound = True
            Else
              tpdWriter.WriteLine(line)
            End If

            line = tpdReader.ReadLine
          End While

          Return True
        Catch ex As Exception
          ' Errors are reported, and critical ones rethrown. Otherwise the method returns False
          ' while the Finally block still runs.
          EH.Handler.Report(ex)
          If EH.Handler.IsCritical(ex) Then
            Throw
          End If
          Return False
        Finally
          ' Readers and the writer are closed before the deletes below so the files are no longer
          ' held open.
          If Not (tpdReader Is Nothing) Then
            tpdReader.Close()
            tpdReader = Nothing
          End If
          If Not (partiesReader Is Nothing) Then
            partiesReader.Close()
            partiesReader = Nothing
          End If
          If Not (tpdWriter Is Nothing) Then
            tpdWriter.Close()
            tpdWriter = Nothing
          End If
          If Not (_writer Is Nothing) Then
            _writer.Close()
            _writer = Nothing
          End If
          ' Runs on success and failure alike: the original and parties files are removed and
          ' FileName moves to the copy, which may be incomplete after an error.
          FileSystem.Utility.DeleteFile(_file)
          FileSystem.Utility.DeleteFile(partiesFile)
          _file = tpdFile
        End Try
      End If

      Return True
    End Function

    ''' <summary>
    ''' Writes the sender as TPD or PSI depending on TPD mode, then the recipient as collecting
    ''' centre. Every entry of Psis that differs from Sender follows as a PSI party.
    ''' </summary>
    Private Sub WriteParties()
      If OverallContext.TpdActive Then
        _writer.WriteComment("Declarant TPD")
        WriteParty(_data.Sender, PartyKind.Tpd, XML_AV_PARTYROLE_SENDER)
      Else
        _writer.WriteComment("Declarant PSI")
        WriteParty(_data.Sender, PartyKind.Psi, XML_AV_PARTYROLE_SENDER)
      End If

      _writer.WriteComment("Collecting Centre")
      WriteParty(_data.Recipient, PartyKind.CollectingCentre, XML_AV_PARTYROLE_RECEIVER)

      Dim psiCommentWritten As Boolean
      For Each psi As String In _data.Psis
        If psi <> _data.Sender Then
          ' The "PSIs" comment appears once, before the first extra PSI, and not at all when every
          ' entry equals Sender.
          If Not psiCommentWritten Then
            _writer.WriteComment("PSIs")
          End If
          psiCommentWritten = True
          WriteParty(psi, PartyKind.Psi, XML_AV_PARTYROLE_PSI)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Loads the party details for the given kind and id, maps the kind to its partyType code and
    ''' writes one Party element. Empty detail values are skipped by the helpers.
    ''' </summary>
    Private Sub WriteParty(ByVal id As String, ByVal partyType As PartyKind, ByVal partyRole As String)
      Dim partyInfo As New Party(partyType, id)

      Dim typeValue As String
      Select Case partyType
        Case PartyKind.CollectingCentre
          typeValue = XML_AV_PARTYTYPE_CC

        Case PartyKind.Tpd
          typeValue = XML_AV_PARTYTYPE_TDP

        Case PartyKind.Psi
          typeValue = XML_AV_PARTYTYPE_PSI

        Case Else
          typeValue = Nothing
      End Select

      _writer.WriteStartElement(XML_EL_PARTY)
      _writer.WriteAttributeString(XML_AT_PARTYTYPE, typeValue)
      _writer.WriteAttributeString(XML_AT_PARTYROLE, partyRole)
      WriteElement(XML_EL_PARTYID, id)
      WriteElement(XML_EL_PARTYNAME, partyInfo.Name)
      WriteElement(XML_EL_INTERCHANGEAGREEMENTID, partyInfo.AgreementId)
      WriteElement(XML_EL_PASSWORD, partyInfo.Password)

      ' Most address values go through the CDATA-aware helper. Street number and fax use plain
      ' escaping, and the phone number is first reformatted by LanguageContext.FormatDialPrefix.
      If partyInfo.AddressAvailable Then
        _writer.WriteStartElement(XML_EL_ADDRESS)
        WriteElement_UserInput(XML_EL_STREETNAME, partyInfo.StreetName)
        WriteElement(XML_EL_STREETNUMBER, partyInfo.StreetNumber)
        WriteElement_UserInput(XML_EL_POSTALCODE, partyInfo.Postcode)
        WriteElement_UserInput(XML_EL_CITYNAME, partyInfo.City)
        WriteElement_UserInput(XML_EL_COUNTRYNAME, partyInfo.Country)
        WriteElement_UserInput(XML_EL_PHONENUMBER, LanguageContext.FormatDialPrefix(partyInfo.Phone))
        WriteElement(XML_EL_FAXNUMBER, partyInfo.Fax)
        WriteElement_UserInput(XML_EL_E_MAIL, partyInfo.Email)
        _writer.WriteEndElement()
      End If

      ' A ContactPerson element is opened whenever the value is not Nothing. An empty string
      ' therefore yields an empty ContactPerson element, because the inner helper skips it.
      If partyInfo.ContactPerson IsNot Nothing Then
        _writer.WriteStartElement(XML_EL_CONTACTPERSON)
        WriteElement_UserInput(XML_EL_CONTACTPERSONNAME, partyInfo.ContactPerson)
        _writer.WriteEndElement()
      End If

      _writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Opens the Declaration element, which stays open while ProcessLine writes Item elements and
    ''' is closed by MessageEpilogue.
    ''' </summary>
    Public Function MessagePrologue() As Boolean Implements IGenerator.MessagePrologue
      If _data.HeaderContext.IsImported Then
        If String.IsNullOrEmpty(_data.HeaderContext.ImportName) Then
          _writer.WriteComment("Declaration was imported")
        Else
          ' CleanMuk removes hyphens among other characters. XmlTextWriter rejects a comment
          ' containing a double hyphen or ending in one, so an unfiltered import name could make
          ' this call throw.
          _writer.WriteComment("Declaration was imported using format " & CleanMuk(_data.HeaderContext.ImportName))
        End If
      End If

      _writer.WriteStartElement(XML_EL_DECLARATION)

      WriteElement(XML_EL_DECLARATIONID, _data.MessageNumber)

      ' The sign of m selects the form: positive is a month, zero a whole year and negative a
      ' quarter. For m = 7 the output is "YYYY-07", for m = 0 "YYYY", and for m = -3 "YYYYQ3".
      Dim m As Integer = Types.TypeConverter.MonthOfPeriod(_data.HeaderContext.ReturnPeriod)
      ' For DK a quarter is written with a hyphen instead of Q, so m = -3 gives "YYYY-3". Zero
      ' takes the month branch and gives "YYYY-00".
      If OverallContext.MemberState = Culture.EU.MemberState.DK Then
        If m >= 0 Then
          WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:00}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), m))
        Else
          WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:0}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), -m))
        End If
      ElseIf m = 0 Then
        WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, "{0:0000}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod)))
      ElseIf m < 0 Then
        WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, "{0:0000}Q{1}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), -m))
      Else
        WriteElement(XML_EL_REFERENCEPERIOD, String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:00}", Types.TypeConverter.YearOfPeriod(_data.HeaderContext.ReturnPeriod), m))
      End If
      WriteElement(XML_EL_PSIID, _data.Psi)

      _writer.WriteStartElement(XML_EL_FUNCTION)

      Dim tmp As String
      ' Maps the return type to a one-letter function code, with "?" for any type not listed.
      Select Case _data.HeaderContext.ReturnType
        Case ReturnType.Change
          tmp = "M"

        Case ReturnType.Delete
          tmp = "D"

        Case ReturnType.Normal
          tmp = "O"

        Case ReturnType.Null
          tmp = "N"

        Case ReturnType.Replace
          tmp = "R"

        Case Else
          tmp = "?"
      End Select

      WriteElement(XML_EL_FUNCTIONCODE, tmp)
      ' A previous declaration id is written for Change, Delete, Replace and any unlisted type,
      ' but not for Normal or Null.
      If _data.HeaderContext.ReturnType <> ReturnType.Normal AndAlso _data.HeaderContext.ReturnType <> ReturnType.Null Then
        WriteElement(XML_EL_PREVIOUSDECLARATIONID, _data.ReferenceNumber)
      End If

      _writer.WriteEndElement()

      ' The return category's character code is the key into the year's category cache, and that
      ' entry's Extra value becomes the declaration type code.
      Dim rc As CacheItem = _data.HeaderContext.YearInfo.CcReturnCategory.Item(Convert.ToChar(_data.HeaderContext.ReturnCategory).ToString(CultureInfo.InvariantCulture))
      WriteElement(XML_EL_DECLARATIONTYPECODE, rc.Extra)
      WriteElement(XML_EL_FLOWCODE, Types.TypeConverter.ToString(_data.HeaderContext.ReturnFlow))

      If _data.HeaderContext.ValuesInEuro Then
        WriteElement(XML_EL_CURRENCYCODE, "EUR")
      Else
        WriteElement(XML_EL_CURRENCYCODE, OverallContext.LocalCurrencyCode)
      End If

      Dim isFirst As Boolean = _data.HeaderContext.IsFirstReturn
      Dim isLast As Boolean = _data.HeaderContext.IsLastReturn
      ' When both flags are set, "F" wins.
      If isFirst OrElse isLast Then
        If isFirst Then
          WriteElement(XML_EL_FIRSTLAST, "F")
        Else
          WriteElement(XML_EL_FIRSTLAST, "L")
        End If
      End If

      ' Null and Delete declarations carry no totals. Net mass is written unscaled, while the two
      ' money totals are divided by _divisor.
      If _data.HeaderContext.ReturnType <> ReturnType.Null _
        AndAlso _data.HeaderContext.ReturnType <> ReturnType.Delete Then
        WriteDecimalEx(XML_EL_TOTALNETMASS, _data.HeaderContext.NetMassTotal, "NetMassTotal")
        WriteDecimalEx(XML_EL_TOTALINVOICEDAMOUNT, _data.HeaderContext.InvoiceTotal, "InvoiceTotal", _divisor)
        WriteDecimalEx(XML_EL_TOTALSTATISTICALVALUE, _data.HeaderContext.StatisticalTotal, "StatisticalTotal", _divisor)
      End If

      Return True
    End Function

    ''' <summary>
    ''' One set serves two purposes. In WriteElement_UserInput it triggers CDATA output, and in
    ''' CleanMuk these characters are replaced.
    ''' </summary>
    Private ReadOnly MUK_CHARS() As Char = """<>`'[]&-".ToCharArray
    ''' <summary>
    ''' Replaces each listed character with a space, so "A&amp;B-C" becomes "A B C". Null or empty
    ''' input is returned unchanged.
    ''' </summary>
    Private Function CleanMuk(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then
        Return value
      End If

      For Each c As Char In MUK_CHARS
        If value.IndexOf(c) >= 0 Then
          value = value.Replace(c, " ")
        End If
      Next

      Return value
    End Function

    ''' <summary>
    ''' Writes the line count and closes Declaration. The detailed line count appears only when
    ''' aggregation is used and the declaration is not an LU ETS return.
    ''' </summary>
    Public Function MessageEpilogue() As Boolean Implements IGenerator.MessageEpilogue
      WriteElement(XML_EL_TOTALNUMBERLINES, _data.LineCount)
      If (OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse _data.HeaderContext.ReturnCategory <> ReturnCategory.ETS) _
      AndAlso _data.HeaderContext.YearContext.UseAggregation Then
        WriteElement(XML_EL_TOTALNUMBERDETAILEDLINES, _data.HeaderContext.LineCount)
      End If

      ' Only LU and SE get the Imported flag. An empty import name is skipped by WriteElement, so
      ' only "true" appears.
      If OverallContext.MemberState = Culture.EU.MemberState.LU OrElse _
        OverallContext.MemberState = Culture.EU.MemberState.SE Then
        If _data.HeaderContext.IsImported Then
          WriteElement(XML_EL_DECLARATION_IMPORTED, "true")
          WriteElement(XML_EL_DECLARATION_IMPORTNAME, CleanMuk(_data.HeaderContext.ImportName))
        Else
          WriteElement(XML_EL_DECLARATION_IMPORTED, "false")
        End If
      End If

      _writer.WriteEndElement()
      Return True
    End Function

    ''' <summary>
    ''' The reader is stored for ProcessLine. EndProcessingLines releases it.
    ''' </summary>
    Public Sub StartProcessingLines(ByVal reader As PritalorDataReader) Implements IGenerator.StartProcessingLines
      _reader = reader
    End Sub

    Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
      _reader = Nothing
    End Sub

    ''' <summary>
    ''' Scales invoice and statistical values in totals and domestic line amounts. Net mass,
    ''' quantity, consignments and the foreign amount are never divided.
    ''' </summary>
    Private _divisor As Decimal = 1

    ''' <summary>
    ''' Writes one Item per reader row in a fixed element order. Each optional part needs a
    ''' non-empty or non-DBNull column and its field flag in _data.
    ''' </summary>
    Public Function ProcessLine() As Boolean Implements IGenerator.ProcessLine
      _writer.WriteStartElement(XML_EL_ITEM)
      ' The item number comes from _data.LineCount, so the caller must advance that count between
      ' rows.
      WriteElement(XML_EL_ITEMNUMBER, _data.LineCount)

      Dim cn8 As String = _reader.GetString(19)
      Dim ad As String = _reader.GetString(20)
      ' The element name "CN8Code" doubles as the field flag key.
      Dim hasCN8 As Boolean = cn8.Length > 0 AndAlso _data(XML_EL_CN8CODE)
      Dim hasAdditionalCode As Boolean = ad.Length > 0 AndAlso _data("AdditionalCode")

      Dim hasServiceCode As Boolean

      Dim rc As ReturnCategory = _data.HeaderContext.ReturnCategory
      ' ETS and ProdCom may carry a service code. Only for ETS does a written code switch the
      ' money elements to income and expenditure.
      If rc = ReturnCategory.ETS OrElse rc = ReturnCategory.ProdCom Then
        If _data(XML_EL_SERVICE_CODE) Then
          Dim serviceCode As String = _reader.GetString(36)
          If serviceCode.Length > 0 Then
            WriteElement(XML_EL_SERVICE_CODE, serviceCode)
            hasServiceCode = (rc = ReturnCategory.ETS)
          End If
        End If
      End If

      If hasCN8 OrElse hasAdditionalCode Then
        _writer.WriteStartElement(XML_EL_CN8)

        If hasCN8 Then
          Dim suCode As String
          ' If the CN8 code is not cached, or its unit qualifier is "ZZZ", no SUCode element is
          ' written.
          Dim item As CacheItem = _data.HeaderContext.YearContext.CcCN8GoodsCodes.Item(cn8)
          If item Is Nothing Then
            suCode = "ZZZ"
          Else
            suCode = CType(item.Obj, Cn8CodeCacheObject).UnitQualifier
          End If
          WriteElement(XML_EL_CN8CODE, cn8)
          If suCode <> "ZZZ" Then
            WriteElement(XML_EL_SUCODE, suCode)
          End If
        End If

        If hasAdditionalCode Then
          WriteElement(XML_EL_ADDITIONALGOODSCODE, ad)
        End If

        _writer.WriteEndElement()
      End If

      WriteElement(XML_EL_GOODSDESCRIPTION, _reader.Item(21), "GoodsDescription")
      Dim cur As Object = _reader.Item(7)
      WriteElement(XML_EL_MSCONSDESTCODE, cur, "PartnerCountry")
      Dim c As String = _reader.GetString(8)
      If Not String.IsNullOrEmpty(c) Then
        ' Only the first two characters of the origin value are written.
        WriteElement(XML_EL_COUNTRYOFORIGINCODE, c.Substring(0, 2), "OriginCountry")
      End If
      WriteDecimalEx(XML_EL_NETMASS, _reader.Item(24), "NetMass")
      WriteDecimalEx(XML_EL_QUANTITYINSU, _reader.Item(23), "SupplementaryUnits")

      ' Column 26 holds a currency code. Its presence adds a foreign invoiced amount, and for LU
      ' service lines it also tags income and expenditure.
      Dim sent As String = _reader.GetString(26)
      If hasServiceCode Then
        If OverallContext.MemberState = Culture.EU.MemberState.LU _
          AndAlso sent.Length <> 0 Then
          _attributeName = XML_AT_CURRENCYCODE
          _attributeValue = sent
        End If
        WriteDecimal(XML_EL_INCOME, _reader.Item(28), "InvoiceValue")
        ' Cleared here as well as inside the helper. If the value is DBNull or disabled, the
        ' helper never clears it, and the attribute would land on a later element.
        _attributeName = Nothing
      Else
        WriteDecimalEx(XML_EL_INVOICEDAMOUNT, _reader.Item(28), "InvoiceValue", _divisor)
      End If

      ' A second invoicedAmount carries the foreign-currency value from column 27 with a
      ' currencyCode attribute. A service line with currency code "USD" thus gets income plus
      ' invoicedAmount currencyCode="USD".
      If sent.Length <> 0 Then
        _attributeName = XML_AT_CURRENCYCODE
        _attributeValue = sent
        WriteDecimalEx(XML_EL_INVOICEDAMOUNT, _reader.Item(27), "InvoiceValueForeign")
        _attributeName = Nothing
      End If

      If hasServiceCode Then
        If OverallContext.MemberState = Culture.EU.MemberState.LU _
         AndAlso sent.Length <> 0 Then
          _attributeName = XML_AT_CURRENCYCODE
          _attributeValue = sent
        End If

        WriteDecimal(XML_EL_EXPENDITURE, _reader.Item(30), "StatisticalValue")
        _attributeName = Nothing
      Else
        WriteDecimalEx(XML_EL_STATISTICALVALUE, _reader.Item(30), "StatisticalValue", _divisor)
      End If

      WriteElement(XML_EL_INVOICENUMBER, _reader.Item(4), "DeclarantReference")

      Dim oTaxNumber As Object = _reader.Item(6)
      WriteElement(XML_EL_PARTNERID, oTaxNumber, "PartnerVAT")
      WriteElement(XML_EL_STATISTICALPROCEDURECODE, _reader.Item(5), "Procedure")

      Dim trA As String = _reader.GetString(9)
      Dim trB As String = _reader.GetString(10)
      ' The NatureOfTransaction wrapper is written only when at least one of its two codes
      ' survives the checks.
      Dim hasTrf As Boolean = trA.Length > 0 AndAlso _data("TransactionCodeA")
      Dim hasTrb As Boolean = trB.Length > 0 AndAlso _data("TransactionCodeB")
      If hasTrf OrElse hasTrb Then
        _writer.WriteStartElement(XML_NATUREOFTRANSACTION_START)
        If hasTrf Then
          WriteElement(XML_EL_NATUREOFTRANSACTIONACODE, trA)
        End If

        If hasTrb Then
          WriteElement(XML_EL_NATUREOFTRANSACTIONBCODE, trB)
        End If
        _writer.WriteEndElement()
      End If

      WriteElement(XML_EL_MODEOFTRANSPORTCODE, _reader.Item(11), "TransportMode")
      WriteElement(XML_EL_PORTAIRPORTINLANDPORTCODE, _reader.Item(12), "Port")
      WriteElement(XML_EL_REGIONCODE, _reader.Item(13), "Region")

      ' The delivery parts come from columns 14, 16, 17 and 15, and the DeliveryTerms wrapper
      ' appears only if at least one is present.
      Dim tc As String = _reader.GetString(14)
      Dim lc As String = _reader.GetString(16)
      Dim ld As String = _reader.GetString(17)
      Dim dt As String = _reader.GetString(15)
      Dim hasToc As Boolean = tc.Length > 0 AndAlso _data(XML_EL_DELIVERYTERMS)
      Dim hasLc As Boolean = lc.Length > 0 AndAlso _data("LocationId")
      Dim hasLd As Boolean = ld.Length > 0 AndAlso _data("LocationDescription")
      Dim hasDt As Boolean = dt.Length > 0 AndAlso _data("DeliveryFreeText")
      If hasToc OrElse hasLc OrElse hasLd OrElse hasDt Then
        _writer.WriteStartElement(XML_EL_DELIVERYTERMS)
        If hasToc Then
          WriteElement(XML_EL_TODCODE, tc)
        End If

        If hasLc Then
          WriteElement(XML_EL_LOCATIONCODE, lc)
        End If

        If hasLd Then
          WriteElement(XML_EL_TODPLACE, ld)
        End If

        If hasDt Then
          WriteElement(XML_EL_TODDETAILS, dt)
        End If
        _writer.WriteEndElement()
      End If

      WriteDecimal(XML_EL_NUMBEROFCONSIGNMENTS, _reader.Item(31), "NumberOfConsignments")
      ' Closes the Item opened at the start of this method.
      _writer.WriteEndElement()
      Return True
    End Function
#End Region

#Region " IGenerator properties "
    ''' <summary>
    ''' Must be set before InterchangePrologue, because every generator method reads it.
    ''' </summary>
    Public Property DataPort As DataPort Implements IGenerator.DataPort
      Get
        Return _data
      End Get
      Set(value As DataPort)
        _data = value
      End Set
    End Property
#End Region

#Region " Raw output "
    ''' <summary>
    ''' Inserts caller-supplied XML verbatim, without escaping, inside an optional wrapper. Null or
    ''' empty input returns True and writes nothing. Critical errors are rethrown, and others are
    ''' logged and return False.
    ''' </summary>
    Public Function WriteRaw(ByVal rawXml As String, ByVal wrapperElementName As String) As Boolean
      If String.IsNullOrEmpty(rawXml) Then
        Return True
      End If

      Try
        If Not String.IsNullOrEmpty(wrapperElementName) Then
          _writer.WriteStartElement(wrapperElementName)
        End If
        _writer.WriteWhitespace(vbCrLf)
        _writer.WriteRaw(rawXml)
        _writer.WriteWhitespace(vbCrLf)
        ' Sets indented formatting again after the raw block.
        _writer.Formatting = Xml.Formatting.Indented

        If Not String.IsNullOrEmpty(wrapperElementName) Then
          _writer.WriteEndElement()
        End If

        Return True
      Catch ex As Exception
        If EH.Handler.IsCritical(ex) Then
          Throw
        End If
        EH.Handler.Log(ex)
        Return False
      End Try
    End Function
#End Region

#Region "IGenerator Member"
    ''' <summary>
    ''' Written as a comment in TPD mode and searched for by InterchangeEpilogue. The text must not
    ''' otherwise appear in output lines before the marker, or the parties would be spliced there
    ''' instead.
    ''' </summary>
    Private Const PARTIES_PLACEHOLDER As String = "=##=PARTIES-HERE=##="
#End Region
#Region " File name "
    ''' <summary>
    ''' After a TPD-mode InterchangeEpilogue, this names the spliced copy rather than the file the
    ''' constructor chose.
    ''' </summary>
    Public ReadOnly Property FileName As String Implements IGenerator.FileName
      Get
        Return _file
      End Get
    End Property

#End Region

  End Class
End Namespace
