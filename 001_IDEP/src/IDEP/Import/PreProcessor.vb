' Turns a Belgian XML declaration into a tab-separated text file, so that later steps can import
' it with the database mapping. HandleXmlImport acts only on template imports for Belgium whose
' import name contains "XML". It calls ConvertXmlFile to write the text file to a temporary path,
' then points the import definition at that file. ConvertXmlFile keeps the Administration sender,
' the report date and the flow across records, and writes one row per line element.
' ToLocalNumberFormat rewrites the three numeric columns from invariant into local number format.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace IDEP.Import

    Public NotInheritable Class PreProcessor

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Handle the incoming XML file.
        ''' </summary>
        Public Shared Function HandleXmlImport(importDefinition As CacheObjects.ImportDefinitionCacheObject) As Boolean

            ' A missing definition counts as success, so the caller goes on with nothing changed.
            If importDefinition Is Nothing Then Return True

            ' Imports that are not templates go through untouched and keep their original path.
            If Not importDefinition.IsTemplate Then Return True

            ' only for Belgium and only for XML import
            If Context.OverallContext.MemberState <> Culture.EU.MemberState.BE OrElse Not importDefinition.ImportName.ToUpperInvariant.Contains("XML") Then
                Return True
            End If

            ' retrieve the path of incoming file
            Dim inFileName As String = importDefinition.PathName

            ' The converted output goes to a new temporary file with a "txt" extension. The
            ' incoming XML file is left in place.
            Dim outFileName As String = FileSystem.Utility.GetTempFileName("txt")

            ' On a failed conversion PathName keeps the XML path and the caller gets False.
            If Not ConvertXmlFile(inFileName, outFileName) Then Return False

            ' assign the new file
            importDefinition.PathName = outFileName

            ' done
            Return True

        End Function

        ''' <summary>
        ''' Convert the incoming XML file to TEXT file. The mapping in the database format will be applied downstream.
        ''' Note: no validation
        ''' </summary>
        Private Shared Function ConvertXmlFile(inName As String, outName As String) As Boolean

            ' The writer is declared outside the Try so that Finally can dispose it on both
            ' success and failure.
            Dim destination As StreamWriter = Nothing
            ' errorPath records how far the conversion got, and the Catch block reports it. Values
            ' -7 to -1 mark the stages. From 0 up it counts the records written in the current
            ' report.
            Dim errorPath As Integer = -7
            Dim declaration As XmlDocument = Nothing

            Try
                ' load the document
                declaration = New XmlDocument
                ' With no resolver, Load does not fetch external DTDs or entities that the
                ' document refers to.
                declaration.XmlResolver = Nothing
                declaration.Load(inName)
                errorPath = -6

                ' the destination file
                destination = New StreamWriter(outName, False, System.Text.Encoding.Default)
                ' The header row has fourteen tab-separated column names. The record rows written
                ' below use the same fourteen columns in the same order, so a change to one must
                ' be matched in the other.
                destination.Write("sipId") ' invoiceId
                destination.Write(ControlChars.Tab & "period")
                destination.Write(ControlChars.Tab & "flow")
                destination.Write(ControlChars.Tab & "partnerCountry")
                destination.Write(ControlChars.Tab & "transaction")
                destination.Write(ControlChars.Tab & "region")
                destination.Write(ControlChars.Tab & "cn8Code")
                destination.Write(ControlChars.Tab & "netmass")
                destination.Write(ControlChars.Tab & "units")
                destination.Write(ControlChars.Tab & "invoiceValue")
                destination.Write(ControlChars.Tab & "transportMode")
                destination.Write(ControlChars.Tab & "deliveryTerms")
                destination.Write(ControlChars.Tab & "originCountry")
                destination.Write(ControlChars.Tab & "partnervat")
                destination.WriteLine()
                errorPath = -5

                ' loop the children of the document
                Dim country As String = String.Empty
                Dim period As String = String.Empty
                Dim flow As String = String.Empty

                For Each node As System.Xml.XmlNode In declaration.ChildNodes

                    Dim declarationReport As XmlElement = TryCast(node, XmlElement)
                    ' Only top-level elements named exactly "DeclarationReport" are processed.
                    ' Matching is case-sensitive.
                    If declarationReport Is Nothing OrElse Not "DeclarationReport".Equals(declarationReport.Name) Then Continue For
                    errorPath = -4

                    For Each childNode As System.Xml.XmlNode In declarationReport.ChildNodes
                        ' check
                        Dim element As XmlElement = TryCast(childNode, XmlElement)

                        ' administration data
                        If element IsNot Nothing AndAlso "Administration".Equals(element.Name) Then
                            errorPath = -3
                            For Each adminNode As System.Xml.XmlNode In element.ChildNodes
                                ' check
                                Dim adminElement As XmlElement = TryCast(adminNode, XmlElement)
                                ' initially we had the country from the declarationId tag
                                If adminElement IsNot Nothing AndAlso adminElement.Name = "From" AndAlso adminElement.FirstChild IsNot Nothing AndAlso adminElement.FirstChild.Value IsNot Nothing Then
                                    ' The text of the From element becomes the first column of
                                    ' every following row.
                                    country = adminElement.FirstChild.Value.Trim
                                    If Not country.StartsWith("BE", StringComparison.OrdinalIgnoreCase) Then
                                        ' A value without the BE prefix is prefixed and loses its
                                        ' dots, so "0123.456.789" becomes "BE0123456789". A value
                                        ' that already starts with BE keeps its dots.
                                        country = "BE" & country.Replace(".", String.Empty).Trim
                                    End If
                                End If
                            Next
                        End If
                        errorPath = -2

                        ' year and month data
                        If element IsNot Nothing AndAlso element.Name = "Report" Then
                            errorPath = -1
                            ' The date attribute is copied as it stands. A missing attribute gives
                            ' an empty string.
                            period = element.GetAttribute("date")
                            ' get the first child
                            Dim arrivalNode As XmlElement = CType(element.FirstChild, System.Xml.XmlElement)
                            ' A Report with no children produces no rows. The loop then moves on
                            ' to the next child of DeclarationReport.
                            If arrivalNode Is Nothing Then Continue For

                            errorPath = 0
                            For Each singleLine As XmlElement In arrivalNode.ChildNodes
                                errorPath += 1

                                ' These per-row fields are reset for each line, so a property the
                                ' line lacks leaves its column empty. flow is different because it
                                ' is declared outside this loop.
                                Dim star As String = String.Empty
                                Dim tonot As String = String.Empty
                                Dim control As String = String.Empty
                                Dim stato As String = String.Empty
                                Dim massn As String = String.Empty
                                Dim masst As String = String.Empty
                                Dim unite As String = String.Empty
                                Dim exter As String = String.Empty
                                Dim partnerVat As String = String.Empty
                                Dim exsvc As String = String.Empty
                                Dim exsoo As String = String.Empty

                                ' read the properties of the line
                                For Each child As XmlElement In singleLine.ChildNodes

                                    Dim tmp As String = String.Empty
                                    ' tmp holds the trimmed text of the property's first child, or
                                    ' an empty string when the property has no text.
                                    If child.FirstChild IsNot Nothing AndAlso child.FirstChild.Value IsNot Nothing Then tmp = child.FirstChild.Value.Trim

                                    ' Values of prop that match no case are ignored. If a prop
                                    ' occurs twice, the later value wins.
                                    Select Case child.GetAttribute("prop")

                                        Case "EXTRF" ' flow
                                            ' A value of "19" is written as "A" and any other
                                            ' value as "D". Because flow is not reset, a line
                                            ' without EXTRF keeps the previous line's flow.
                                            flow = If(tmp = "19", "A", "D")
                                        Case "EXCNT" ' partner country
                                            star = tmp
                                        Case "EXTTA" ' transaction nature
                                            tonot = tmp
                                        Case "EXREG" ' region
                                            control = tmp
                                        Case "EXTGO" ' cn8 code
                                            stato = tmp
                                        Case "EXWEIGHT" ' net mass
                                            massn = tmp
                                        Case "EXUNITS" ' units
                                            masst = tmp
                                        Case "EXTXVAL" ' invoice value
                                            unite = tmp
                                        Case "EXTPC" ' transport mode
                                            exsvc = tmp
                                        Case "EXDELTRM" ' delivery terms
                                            exsoo = tmp
                                        Case "EXCNTORI" ' origin country
                                            exter = tmp
                                        Case "PARTNERID" ' partnervat
                                            ' Dots and spaces are removed, so "BE 0123.456.789"
                                            ' becomes "BE0123456789".
                                            partnerVat = tmp.Replace(".", String.Empty).Replace(" ", String.Empty).Trim

                                    End Select

                                Next

                                ' setup the text version of the record
                                destination.Write(country)
                                destination.Write(ControlChars.Tab & period)
                                destination.Write(ControlChars.Tab & flow)
                                destination.Write(ControlChars.Tab & star)
                                destination.Write(ControlChars.Tab & tonot)
                                destination.Write(ControlChars.Tab & control)
                                destination.Write(ControlChars.Tab & stato)
                                ' Only net mass, units and invoice value go through number
                                ' conversion. The other columns are written as read.
                                destination.Write(ControlChars.Tab & ToLocalNumberFormat(massn))
                                destination.Write(ControlChars.Tab & ToLocalNumberFormat(masst))
                                destination.Write(ControlChars.Tab & ToLocalNumberFormat(unite))
                                destination.Write(ControlChars.Tab & exsvc)
                                destination.Write(ControlChars.Tab & exsoo)
                                destination.Write(ControlChars.Tab & exter)
                                destination.Write(ControlChars.Tab & partnerVat)
                                destination.WriteLine()
                            Next

                        End If

                    Next

                Next

                ' close
                destination.Close()

                ' done
                Return True

            Catch ex As Exception
                ' The report includes the stage value and both file paths, so a failure can be
                ' traced to the file and the step.
                EH.Handler.Report(ex, errorPath & Space(1) & inName & Space(1) & outName)
                ' Critical exceptions cannot be ignored 
                If EH.Handler.IsCritical(ex) Then
                    ' Critical exceptions are re-thrown instead of being turned into a False
                    ' result.
                    Throw
                Else
                    ' False makes HandleXmlImport keep the original path and report failure.
                    Return False
                End If
            Finally
                If destination IsNot Nothing Then
                    ' Disposing in Finally releases the output file handle even when an exception
                    ' stops the writing partway through.
                    destination.Dispose()
                    destination = Nothing
                End If
                If declaration IsNot Nothing Then
                    declaration = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Convert to local number format.
        ''' </summary>
        ''' <param name="invariantValue">Value to convert.</param>
        ''' <returns></returns>
        Private Shared Function ToLocalNumberFormat(invariantValue As String) As String
            Try
                ' Don't convert anything if we didn't get any data
                If [String].IsNullOrEmpty(invariantValue) Then Return invariantValue

                Dim number As Decimal
                ' Parsing uses the invariant culture. For example, "1,234.50" is read as 1234.50,
                ' and "1E3" is read as 1000.
                If Decimal.TryParse(invariantValue,
                                    System.Globalization.NumberStyles.AllowLeadingWhite Or
                                    System.Globalization.NumberStyles.AllowTrailingWhite Or
                                    System.Globalization.NumberStyles.AllowLeadingSign Or
                                    System.Globalization.NumberStyles.AllowTrailingSign Or
                                    System.Globalization.NumberStyles.AllowDecimalPoint Or
                                    System.Globalization.NumberStyles.AllowThousands Or
                                    System.Globalization.NumberStyles.AllowExponent,
                                    System.Globalization.CultureInfo.InvariantCulture, number) Then
                    ' The decimal is formatted with the general format of the local culture, which
                    ' has no group separators. For a culture whose decimal separator is a comma,
                    ' 1234.50 becomes "1234,50".
                    Return System.Convert.ToString(number, Culture.Settings.LocalCulture)
                Else
                    ' Text that is not a number is passed on unchanged rather than failing the
                    ' row.
                    Return invariantValue
                End If
            Catch ex As Exception
                ' A conversion error is only logged. Unless the error is critical, the original
                ' text is kept so the row is still written.
                EH.Handler.Log(ex, invariantValue)
                ' Critical exceptions cannot be ignored 
                If EH.Handler.IsCritical(ex) Then
                    Throw
                Else
                    Return invariantValue
                End If
            End Try
        End Function


    End Class

End Namespace
