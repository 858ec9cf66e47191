Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Caching
Imports IDEP.CacheObjects
Imports IDEP.Context
Imports IDEP.Types
Imports Jalvedor.Database

Namespace IDEP.Output.Edi

    ''' <summary>
    ''' Writes one interchange as an EDIFACT file: the statistical declaration as a CUSDEC-style
    ''' message per return, with the data XmlGenerator writes as XML. Syntax: UNA service string
    ''' ":+.? '", then UNB, per return UNH ... UNT, and UNZ. Separators are + (elements) and :
    ''' (components), ' ends a segment and ? releases a separator inside a value.
    '''
    ''' Message layout (XML element in brackets):
    '''   UNH  message reference (the running message count) and CUSDEC:version:release:UN:association
    '''   BGM  declarationTypeCode, declarationId, message function (the return type code)
    '''   DTM+320  referencePeriod: 610 CCYYMM, 608 CCYYQ (quarter) or 602 CCYY (year)
    '''   GIS  flowCode (:FLW), firstLast (:FLI), threshold category (:TCA), nil (:NIL), imported (:IMP)
    '''   RFF+ACW  previousDeclarationId
    '''   NAD+MS/MR/DT (+CTA/COM)  sender, collecting centre and declarant (Party)
    '''   CUX+2  currencyCode
    '''   MEA+WT+AAA+KGM, MOA+39, MOA+123  totalNetMass, totalInvoicedAmount, totalStatisticalValue
    '''   UNS+D, then per line:
    '''     CST  itemNumber, CN8Code:122, additionalGoodsCode:130, ServiceCode:SRV
    '''     FTX+AAA  goodsDescription
    '''     LOC+35 / 27 / ZRG / ZPT  MSConsDestCode, countryOfOriginCode, regionCode, port
    '''     MEA+WT+AAA+KGM, MEA+CT+AAE+SUCode  netMass, quantityInSU
    '''     MOA+38 / 123 (income / expenditure for ETS: MOA+ZIN / ZEX), foreign amount MOA+38::currency
    '''     RFF+IV, RFF+VA  invoiceNumber, partnerId
    '''     GIS :SPC :NTA :NTB  statisticalProcedureCode, natureOfTransaction A and B
    '''     TDT+1  modeOfTransportCode
    '''     TOD, LOC+1  TODCode and TODDetails, locationCode and TODPlace
    '''     QTY+ZNC  numberOfConsignments
    '''   UNS+S, CNT+5 totalNumberLines, CNT+ZDL totalNumberDetailedLines, ImportName as FTX+IMP
    '''   UNT  segment count and message reference
    ''' UNZ carries the number of messages and the interchange reference.
    ''' </summary>
    Public NotInheritable Class EdifactGenerator
        Implements IGenerator

#Region " Declarations "

        Private Const MESSAGE_TYPE As String = "CUSDEC"
        Private Const DEFAULT_VERSION As String = "D"
        Private Const DEFAULT_RELEASE As String = "95B"
        Private Const CONTROLLING_AGENCY As String = "UN"
        Private Const DEFAULT_SYNTAX As String = "UNOC"

        Private _file As String
        Private _data As DataPort
        Private _writer As StreamWriter
        Private _reader As PritalorDataReader
        Private _syntax As String
        Private _segmentCount As Integer
        Private _messageReference As String
        Private _mailServerAddress As String

#End Region

#Region " Construction and disposal "

        Public Sub New()
            _file = FileSystem.Utility.GetTempFileName("edi")
        End Sub

        ''' <summary>
        ''' Deletes the output file, so FileName must be copied or read before Dispose.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _reader = Nothing
                _data = Nothing
                If _writer IsNot Nothing Then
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

#End Region

#Region " Properties "

        ''' <summary>
        ''' The SMTP server of an e-mail sending. Without a configured reverse routing address it
        ''' becomes the sender's address for reverse routing in UNB.
        ''' </summary>
        Public Property MailServerAddress() As String
            Get
                Return _mailServerAddress
            End Get
            Set(ByVal value As String)
                _mailServerAddress = value
            End Set
        End Property

        Public Property DataPort() As DataPort Implements IGenerator.DataPort
            Get
                Return _data
            End Get
            Set(ByVal value As DataPort)
                _data = value
            End Set
        End Property

        Public ReadOnly Property FileName() As String Implements IGenerator.FileName
            Get
                Return _file
            End Get
        End Property

#End Region

#Region " Syntax helpers "

        ''' <summary>
        ''' Escapes the separators with the release character and folds line breaks to spaces. The
        ''' level A character set (UNOA) only has upper case.
        ''' </summary>
        Private Function Escape(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim sb As New StringBuilder(value.Length + 8)
            For Each c As Char In value
                Select Case c
                    Case "?"c, "+"c, ":"c, "'"c
                        sb.Append("?"c)
                        sb.Append(c)
                    Case ControlChars.Cr, ControlChars.Lf, ControlChars.Tab
                        sb.Append(" "c)
                    Case Else
                        sb.Append(c)
                End Select
            Next
            If _syntax = "UNOA" Then Return sb.ToString().ToUpperInvariant()
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' One data element from its components (values, not yet escaped); trailing empty
        ''' components are left out.
        ''' </summary>
        Private Function Composite(ByVal ParamArray components() As String) As String
            Dim last As Integer = components.Length - 1
            While last >= 0 AndAlso String.IsNullOrEmpty(components(last))
                last -= 1
            End While
            Dim sb As New StringBuilder
            For i As Integer = 0 To last
                If i > 0 Then sb.Append(":"c)
                sb.Append(Escape(components(i)))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Writes a segment from its tag and already built data elements; trailing empty elements
        ''' are left out.
        ''' </summary>
        Private Sub WriteSegment(ByVal tag As String, ByVal ParamArray elements() As String)
            Dim last As Integer = elements.Length - 1
            While last >= 0 AndAlso String.IsNullOrEmpty(elements(last))
                last -= 1
            End While
            Dim sb As New StringBuilder(tag)
            For i As Integer = 0 To last
                sb.Append("+"c)
                sb.Append(elements(i))
            Next
            sb.Append("'"c)
            _writer.Write(sb.ToString())
            _segmentCount += 1
        End Sub

        Private Shared Function IsEmpty(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse Convert.IsDBNull(value) OrElse value.ToString().Length = 0
        End Function

        Private Function Amount(ByVal value As Object) As String
            Return Utility.DecimalToString(value)
        End Function

        Private Shared Function ToEncoding(ByVal syntax As String) As Encoding
            Select Case syntax
                Case "UNOC" : Return Encoding.GetEncoding("ISO-8859-1")
                Case "UNOD" : Return Encoding.GetEncoding("ISO-8859-2")
                Case "UNOE" : Return Encoding.GetEncoding("ISO-8859-5")
                Case "UNOF" : Return Encoding.GetEncoding("ISO-8859-7")
                Case "UNOW" : Return New UTF8Encoding(False)
                Case Else : Return Encoding.ASCII
            End Select
        End Function

#End Region

#Region " Interchange "

        Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue
            ' EdifactSyntax is "UNOC" or "UNOC:3"; the version is 4 when years have a century.
            Dim syntaxSetting As String = OverallContext.EdifactSyntax
            If String.IsNullOrEmpty(syntaxSetting) Then syntaxSetting = DEFAULT_SYNTAX
            Dim syntaxVersion As String = If(OverallContext.YearWithCentury, "4", "3")
            If syntaxSetting.IndexOf(":"c) > 0 Then
                syntaxVersion = Strings.Utility.AfterFirst(syntaxSetting, ":")
                syntaxSetting = Strings.Utility.BeforeFirst(syntaxSetting, ":")
            End If
            _syntax = syntaxSetting.ToUpperInvariant()

            _writer = New StreamWriter(_file, False, ToEncoding(_syntax))
            _writer.Write("UNA:+.? '")

            Dim reverseRouting As String = Nothing
            If OverallContext.RoutingAddressUse <> RoutingAddressUse.None Then reverseRouting = OverallContext.ReverseRoutingAddress
            If String.IsNullOrEmpty(reverseRouting) Then reverseRouting = _mailServerAddress
            Dim routing As String = New Party(PartyKind.CollectingCentre, _data.Recipient).RoutingAddress

            Dim dateFormat As String = If(syntaxVersion = "4", "yyyyMMdd", "yyMMdd")

            ' S005 holds the recipient's reference, or else the authentication code, as password.
            Dim password As String = Nothing
            If OverallContext.SendRecipientReference Then
                password = OverallContext.RecipientReference
            ElseIf OverallContext.SendAuthentication Then
                password = OverallContext.AuthenticationCode
            End If
            Dim applicationReference As String = Nothing
            If OverallContext.SendApplicationReference Then applicationReference = OverallContext.ApplicationReference
            Dim agreementId As String = Nothing
            If OverallContext.SendAgreementId Then agreementId = OverallContext.AgreementId

            WriteSegment("UNB", _
                Composite(_syntax, syntaxVersion), _
                Composite(_data.Sender, Nothing, reverseRouting), _
                Composite(_data.Recipient, Nothing, routing), _
                Composite(_data.Timestamp.ToString(dateFormat, CultureInfo.InvariantCulture), _data.Timestamp.ToString("HHmm", CultureInfo.InvariantCulture)), _
                Composite(_data.InterchangeId), _
                Composite(password), _
                Composite(applicationReference), _
                Nothing, _
                Nothing, _
                Composite(agreementId))
            Return True
        End Function

        Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue
            WriteSegment("UNZ", _
                _data.MessageCount.ToString(CultureInfo.InvariantCulture), _
                Composite(_data.InterchangeId))
            _writer.Close()
            _writer = Nothing
            Return True
        End Function

#End Region

#Region " Message "

        Public Function MessagePrologue() As Boolean Implements IGenerator.MessagePrologue
            Dim header As HeaderContext = _data.HeaderContext
            _segmentCount = 0
            _messageReference = _data.MessageCount.ToString(CultureInfo.InvariantCulture)

            ' EdifactDirectory is the version ("D") or version and release ("D:95B").
            Dim version As String = OverallContext.EdifactDirectory
            Dim release As String = DEFAULT_RELEASE
            If String.IsNullOrEmpty(version) Then version = DEFAULT_VERSION
            If version.IndexOf(":"c) > 0 Then
                release = Strings.Utility.AfterFirst(version, ":")
                version = Strings.Utility.BeforeFirst(version, ":")
            End If
            WriteSegment("UNH", Composite(_messageReference), _
                Composite(MESSAGE_TYPE, version, release, CONTROLLING_AGENCY, OverallContext.AssociationAssignedCode))

            ' The cache key is the single character whose code is the ReturnCategory value.
            Dim rc As CacheItem = header.YearInfo.CcReturnCategory.Item(Convert.ToChar(header.ReturnCategory).ToString(CultureInfo.InvariantCulture))
            Dim declarationType As String = Nothing
            If rc IsNot Nothing Then declarationType = rc.Extra
            WriteSegment("BGM", Composite(declarationType), Composite(_data.MessageNumber), Composite(TypeConverter.ToString(header.ReturnType)))

            ' The month value encodes the period kind: 0 a whole year, negative a quarter, positive
            ' a month.
            Dim year As Integer = TypeConverter.YearOfPeriod(header.ReturnPeriod)
            Dim m As Integer = TypeConverter.MonthOfPeriod(header.ReturnPeriod)
            If m = 0 Then
                WriteSegment("DTM", Composite("320", year.ToString("0000", CultureInfo.InvariantCulture), "602"))
            ElseIf m < 0 Then
                WriteSegment("DTM", Composite("320", year.ToString("0000", CultureInfo.InvariantCulture) & (-m).ToString(CultureInfo.InvariantCulture), "608"))
            Else
                WriteSegment("DTM", Composite("320", String.Format(CultureInfo.InvariantCulture, "{0:0000}{1:00}", year, m), "610"))
            End If

            WriteSegment("GIS", Composite(TypeConverter.ToString(header.ReturnFlow), "FLW"))
            If OverallContext.SendFirstLastIndicator AndAlso (header.IsFirstReturn OrElse header.IsLastReturn) Then
                ' A return that is both first and last is marked first.
                WriteSegment("GIS", Composite(If(header.IsFirstReturn, "F", "L"), "FLI"))
            End If
            If OverallContext.SendThresholdCategory Then
                WriteSegment("GIS", Composite(TypeConverter.ToString(header.ReturnCategory), "TCA"))
            End If
            If OverallContext.SendNilIndicator AndAlso header.ReturnType = ReturnType.Null Then
                WriteSegment("GIS", Composite("N", "NIL"))
            End If

            ' Change, delete and replace returns cite the declaration they refer to.
            If header.ReturnType <> ReturnType.Normal AndAlso header.ReturnType <> ReturnType.Null Then
                WriteSegment("RFF", Composite("ACW", _data.ReferenceNumber))
            End If

            WriteParty("MS", _data.Sender, If(OverallContext.TpdActive, PartyKind.Tpd, PartyKind.Psi))
            WriteParty("MR", _data.Recipient, PartyKind.CollectingCentre)
            If _data.Psi <> _data.Sender Then WriteParty("DT", _data.Psi, PartyKind.Psi)

            If header.ValuesInEuro Then
                WriteSegment("CUX", Composite("2", "EUR"))
            Else
                WriteSegment("CUX", Composite("2", OverallContext.LocalCurrencyCode))
            End If

            ' Null and delete returns carry no totals.
            If header.ReturnType <> ReturnType.Null AndAlso header.ReturnType <> ReturnType.Delete Then
                If _data("NetMassTotal") Then WriteSegment("MEA", "WT", "AAA", Composite("KGM", Amount(header.NetMassTotal)))
                If _data("InvoiceTotal") Then WriteSegment("MOA", Composite("39", Amount(header.InvoiceTotal)))
                If _data("StatisticalTotal") Then WriteSegment("MOA", Composite("123", Amount(header.StatisticalTotal)))
            End If

            WriteSegment("UNS", "D")
            Return True
        End Function

        ''' <summary>
        ''' NAD with identification and name; street, city and post code when known; CTA and COM
        ''' for the contact person, phone, fax and e-mail.
        ''' </summary>
        Private Sub WriteParty(ByVal role As String, ByVal id As String, ByVal kind As PartyKind)
            Dim info As New Party(kind, id)
            WriteSegment("NAD", role, Composite(id), Nothing, Composite(info.Name), Composite(info.StreetName), _
                Composite(info.City), Nothing, Composite(info.Postcode), Composite(info.Country))
            If info.ContactPerson IsNot Nothing OrElse info.Phone IsNot Nothing OrElse info.Fax IsNot Nothing OrElse info.Email IsNot Nothing Then
                WriteSegment("CTA", "IC", Composite(Nothing, info.ContactPerson))
                If info.Phone IsNot Nothing Then WriteSegment("COM", Composite(LanguageContext.FormatDialPrefix(info.Phone), "TE"))
                If info.Fax IsNot Nothing Then WriteSegment("COM", Composite(info.Fax, "FX"))
                If info.Email IsNot Nothing Then WriteSegment("COM", Composite(info.Email, "EM"))
            End If
        End Sub

        Public Function MessageEpilogue() As Boolean Implements IGenerator.MessageEpilogue
            Dim header As HeaderContext = _data.HeaderContext
            WriteSegment("UNS", "S")
            WriteSegment("CNT", Composite("5", _data.LineCount.ToString(CultureInfo.InvariantCulture)))
            ' Detailed line counts only with aggregation; Luxembourg ETS returns never get them.
            If (OverallContext.MemberState <> Culture.EU.MemberState.LU OrElse header.ReturnCategory <> ReturnCategory.ETS) _
              AndAlso header.YearContext.UseAggregation Then
                WriteSegment("CNT", Composite("ZDL", header.LineCount.ToString(CultureInfo.InvariantCulture)))
            End If
            ' Only LU and SE declarations carry the imported flag and import name.
            If OverallContext.MemberState = Culture.EU.MemberState.LU OrElse _
              OverallContext.MemberState = Culture.EU.MemberState.SE Then
                WriteSegment("GIS", Composite(If(header.IsImported, "1", "0"), "IMP"))
                If header.IsImported AndAlso Not String.IsNullOrEmpty(header.ImportName) Then
                    WriteSegment("FTX", "IMP", Nothing, Nothing, Composite(header.ImportName))
                End If
            End If
            ' UNT counts itself as well.
            WriteSegment("UNT", (_segmentCount + 1).ToString(CultureInfo.InvariantCulture), Composite(_messageReference))
            Return True
        End Function

        Public Sub StartProcessingLines(ByVal reader As PritalorDataReader) Implements IGenerator.StartProcessingLines
            _reader = reader
        End Sub

        Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
            _reader = Nothing
        End Sub

        ''' <summary>
        ''' Reads the row by the same column ordinals as XmlGenerator.ProcessLine and sends a field
        ''' only when the threshold category sends it.
        ''' </summary>
        Public Function ProcessLine() As Boolean Implements IGenerator.ProcessLine
            Dim header As HeaderContext = _data.HeaderContext
            Dim cn8 As String = _reader.GetString(19)
            Dim additionalCode As String = _reader.GetString(20)
            Dim hasCN8 As Boolean = cn8.Length > 0 AndAlso _data("CN8Code")
            If Not hasCN8 Then cn8 = Nothing
            If Not (additionalCode.Length > 0 AndAlso _data("AdditionalCode")) Then additionalCode = Nothing

            Dim serviceCode As String = Nothing
            Dim hasServiceCode As Boolean
            Dim rc As ReturnCategory = header.ReturnCategory
            If (rc = ReturnCategory.ETS OrElse rc = ReturnCategory.ProdCom) AndAlso _data("ServiceCode") Then
                serviceCode = _reader.GetString(36)
                If serviceCode.Length = 0 Then
                    serviceCode = Nothing
                Else
                    ' Only ETS switches the values to income and expenditure.
                    hasServiceCode = (rc = ReturnCategory.ETS)
                End If
            End If

            WriteSegment("CST", _data.LineCount.ToString(CultureInfo.InvariantCulture), _
                If(cn8 Is Nothing, Nothing, Composite(cn8, "122")), _
                If(additionalCode Is Nothing, Nothing, Composite(additionalCode, "130")), _
                If(serviceCode Is Nothing, Nothing, Composite(serviceCode, "SRV")))

            If Not IsEmpty(_reader.Item(21)) AndAlso _data("GoodsDescription") Then
                WriteSegment("FTX", "AAA", Nothing, Nothing, TextComponents(_reader.Item(21).ToString()))
            End If

            If Not IsEmpty(_reader.Item(7)) AndAlso _data("PartnerCountry") Then
                WriteSegment("LOC", "35", Composite(_reader.Item(7).ToString()))
            End If
            Dim origin As String = _reader.GetString(8)
            ' Origin goes out on dispatches from 2019 even when the category does not send it.
            If Not String.IsNullOrEmpty(origin) AndAlso (_data("OriginCountry") OrElse _
                (header.Year >= 2019 AndAlso header.ReturnFlow = ReturnFlow.Dispatch)) Then
                WriteSegment("LOC", "27", Composite(Strings.Utility.Left(origin, 2)))
            End If
            If Not IsEmpty(_reader.Item(13)) AndAlso _data("Region") Then
                WriteSegment("LOC", "ZRG", Composite(_reader.Item(13).ToString()))
            End If
            If Not IsEmpty(_reader.Item(12)) AndAlso _data("Port") Then
                WriteSegment("LOC", "ZPT", Composite(_reader.Item(12).ToString()))
            End If

            If Not Convert.IsDBNull(_reader.Item(24)) AndAlso _data("NetMass") Then
                WriteSegment("MEA", "WT", "AAA", Composite("KGM", Amount(_reader.Item(24))))
            End If
            If Not Convert.IsDBNull(_reader.Item(23)) AndAlso _data("SupplementaryUnits") Then
                Dim suCode As String = Nothing
                If hasCN8 Then
                    Dim item As CacheItem = header.YearContext.CcCN8GoodsCodes.Item(cn8)
                    If item IsNot Nothing Then suCode = CType(item.Obj, Cn8CodeCacheObject).UnitQualifier
                End If
                ' "ZZZ" is the qualifier of a code without supplementary units.
                If suCode = "ZZZ" Then suCode = Nothing
                WriteSegment("MEA", "CT", "AAE", Composite(suCode, Amount(_reader.Item(23))))
            End If

            Dim currency As String = _reader.GetString(26)
            If Not Convert.IsDBNull(_reader.Item(28)) AndAlso _data("InvoiceValue") Then
                WriteSegment("MOA", Composite(If(hasServiceCode, "ZIN", "38"), Amount(_reader.Item(28))))
            End If
            ' The foreign-currency amount is a second invoiced amount carrying its currency.
            If currency.Length <> 0 AndAlso Not Convert.IsDBNull(_reader.Item(27)) AndAlso _data("InvoiceValueForeign") Then
                WriteSegment("MOA", Composite("38", Amount(_reader.Item(27)), currency))
            End If
            If Not Convert.IsDBNull(_reader.Item(30)) AndAlso _data("StatisticalValue") Then
                WriteSegment("MOA", Composite(If(hasServiceCode, "ZEX", "123"), Amount(_reader.Item(30))))
            End If

            If Not IsEmpty(_reader.Item(4)) AndAlso _data("DeclarantReference") Then
                WriteSegment("RFF", Composite("IV", _reader.Item(4).ToString()))
            End If
            If Not IsEmpty(_reader.Item(6)) AndAlso _data("PartnerVAT") Then
                WriteSegment("RFF", Composite("VA", _reader.Item(6).ToString()))
            End If
            If Not IsEmpty(_reader.Item(5)) AndAlso _data("Procedure") Then
                WriteSegment("GIS", Composite(_reader.Item(5).ToString(), "SPC"))
            End If
            Dim trA As String = _reader.GetString(9)
            Dim trB As String = _reader.GetString(10)
            If trA.Length > 0 AndAlso _data("TransactionCodeA") Then WriteSegment("GIS", Composite(trA, "NTA"))
            If trB.Length > 0 AndAlso _data("TransactionCodeB") Then WriteSegment("GIS", Composite(trB, "NTB"))

            If Not IsEmpty(_reader.Item(11)) AndAlso _data("TransportMode") Then
                WriteSegment("TDT", "1", Nothing, Composite(_reader.Item(11).ToString()))
            End If

            Dim todCode As String = _reader.GetString(14)
            Dim todDetails As String = _reader.GetString(15)
            Dim locationCode As String = _reader.GetString(16)
            Dim todPlace As String = _reader.GetString(17)
            If Not _data("DeliveryTerms") Then todCode = String.Empty
            If Not _data("DeliveryFreeText") Then todDetails = String.Empty
            If Not _data("LocationId") Then locationCode = String.Empty
            If Not _data("LocationDescription") Then todPlace = String.Empty
            If todCode.Length > 0 OrElse todDetails.Length > 0 Then
                WriteSegment("TOD", Nothing, Nothing, Composite(todCode, Nothing, Nothing, todDetails))
            End If
            If locationCode.Length > 0 OrElse todPlace.Length > 0 Then
                WriteSegment("LOC", "1", Composite(locationCode, Nothing, Nothing, todPlace))
            End If

            If Not Convert.IsDBNull(_reader.Item(31)) AndAlso _data("NumberOfConsignments") Then
                WriteSegment("QTY", Composite("ZNC", Amount(_reader.Item(31))))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Free text in up to five components of at most 512 characters.
        ''' </summary>
        Private Function TextComponents(ByVal text As String) As String
            Dim parts As New List(Of String)
            Dim position As Integer = 0
            While position < text.Length AndAlso parts.Count < 5
                Dim length As Integer = Math.Min(512, text.Length - position)
                parts.Add(text.Substring(position, length))
                position += length
            End While
            Return Composite(parts.ToArray())
        End Function

#End Region

    End Class

End Namespace
