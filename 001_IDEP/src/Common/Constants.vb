Option Explicit On 
Option Strict On
Namespace Common

    ''' <summary>
    ''' Holds only shared constants. It is NotInheritable and has a Private constructor, so it can
    ''' be neither created nor derived from, and members are read as Constants.Name.
    ''' </summary>
    Public NotInheritable Class Constants

#Region " Public constants "

        ''' <summary>
        ''' Each partner VAT constant is 14 characters long, and the three differ only in their
        ''' second letter, so code telling them apart has to compare the whole string rather than
        ''' its length or first character.
        ''' </summary>
        Public Const UNKNOWN_PARTNERVAT As String = "QV999999999999"

        Public Const PRIVATE_PARTNERVAT As String = "QN999999999999"
        Public Const UNREGIS_PARTNERVAT As String = "QT999999999999"
        ''' <summary>
        ''' KeyEnter and Cr are the same character. One names a key press, the other a character in
        ''' text.
        ''' </summary>
        Public Const KeyBack As Char = ControlChars.Back
        Public Const KeyEnter As Char = ControlChars.Cr
        Public Const Cr As Char = ControlChars.Cr
        ''' <summary>
        ''' Cr, Lf and Tab are single Char values, so they compare directly with one character taken
        ''' from a string or a key event; joining Cr and Lf gives the same text as CrLf.
        ''' </summary>
        Public Const Lf As Char = ControlChars.Lf
        ''' <summary>
        ''' Equals CInt(True) in Visual Basic, so boolean columns compared as numbers use the same
        ''' value.
        ''' </summary>
        Public Const SqlTrue As String = "-1"
        ''' <summary>
        ''' Kept as a string, like SqlTrue, so it can be joined straight into SQL text; CInt(False)
        ''' gives 0, which matches this value.
        ''' </summary>
        Public Const SqlFalse As String = "0"
        ''' <summary>
        ''' Padded with spaces so it can be joined between SELECT and FROM without extra spacing.
        ''' </summary>
        Public Const SqlAllRecords As String = " * "
        ''' <summary>
        ''' Unlike the Char constants around it, CrLf is a two-character String, so it suits string
        ''' joins and splits but cannot be compared with a single Char.
        ''' </summary>
        Public Const CrLf As String = ControlChars.CrLf
        Public Const Tab As Char = ControlChars.Tab

#End Region

        ''' <summary>
        ''' Private and empty, so no instance of Constants can be made.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Short codes used in place of full table and column names. Table codes are mostly two
    ''' letters. Column codes are single letters reused across tables, so a column code only has
    ''' meaning together with its table.
    ''' </summary>
    Public NotInheritable Class ShortNames

#Region " AI - Configuration settings "

#End Region

#Region " AP - Dataset configuration "

#Region " AP01 - CN8GoodsCodes "

        ''' <summary>
        ''' A two-letter table code followed by its column letters. Within this group the eleven
        ''' column letters are all distinct, so once the table "CG" is known, each letter names one
        ''' column.
        ''' </summary>
        Public Const shtCN8GoodsCodes As String = "CG"
        Public Const shtCN8Code As String = "C"
        Public Const shtUnitQualifier As String = "Q"
        Public Const shtCodeIsNew As String = "N"
        Public Const shtCodeIsChanged As String = "I"
        Public Const shtCodeRequiresNetMass As String = "R"
        ''' <summary>
        ''' The Min and Max columns pair off by consecutive letters: U and V for unit value, W and X
        ''' for net mass, Y and Z for unit net mass.
        ''' </summary>
        Public Const shtMinUnitValue As String = "U"
        Public Const shtMaxUnitValue As String = "V"
        Public Const shtMinNetMassValue As String = "W"
        Public Const shtMaxNetMassValue As String = "X"
        Public Const shtMinUnitNetMass As String = "Y"
        Public Const shtMaxUnitNetMass As String = "Z"

#End Region

#Region " AP03 - FieldRequirements "

        ''' <summary>
        ''' These column codes repeat letters used by other tables. For example, "C" is also
        ''' shtCN8Code and shtCountryCode, so a query using shtReturnCategory must also name the
        ''' "FR" table to mean this column.
        ''' </summary>
        Public Const shtFieldRequirements As String = "FR"
        Public Const shtReturnCategory As String = "C"
        Public Const shtFieldName As String = "F"
        Public Const shtDescription As String = "D"
        Public Const shtFieldRequirement As String = "R"

#End Region

#Region " AP04 - ThresholdValues "

        Public Const shtThresholdValues As String = "TV"
        ''' <summary>
        ''' The arrival and dispatch thresholds are columns "A" and "D" of table "TV".
        ''' shtUseStatisticalValue reuses "U", the same letter as shtMinUnitValue in "CG".
        ''' </summary>
        Public Const shtThresholdArrival As String = "A"
        Public Const shtThresholdDispatch As String = "D"
        Public Const shtUseStatisticalValue As String = "U"

#End Region

#Region " AP05 - ImportDefinitions "

        ''' <summary>
        ''' Several letters here do not match the first letter of their name, such as "Y" for
        ''' ImportType, "J" for Declarant and "O" for ReturnFlowFormat, so the letter cannot be
        ''' guessed from the column name and must be looked up here.
        ''' </summary>
        Public Const shtImportDefinitions As String = "ID"
        Public Const shtImportName As String = "N"
        Public Const shtImportType As String = "Y"
        Public Const shtIsTemplate As String = "I"
        Public Const shtContainsPsiGC As String = "C"
        Public Const shtFileType As String = "F"
        Public Const shtTableName As String = "T"
        Public Const shtPathName As String = "P"
        Public Const shtDeclarant As String = "J"
        Public Const shtDelimiter As String = "L"
        Public Const shtReplaceCorrectDuplicates As String = "R"
        Public Const shtReturnFlowFormat As String = "O"
        Public Const shtReturnPeriod As String = "A"
        Public Const shtReturnPeriodFormat As String = "B"
        Public Const shtRowsToSkip As String = "S"
        Public Const shtModelName As String = "M"

#End Region

#Region " AP06 - ImportFields "

        ''' <summary>
        ''' Only FieldOrder and FieldLength have constants in this group. The table code "IF" is
        ''' distinct from "ID", even though both full names start with Import.
        ''' </summary>
        Public Const shtImportFields As String = "IF"
        Public Const shtFieldOrder As String = "O"
        Public Const shtFieldLength As String = "L"

#End Region

#Region " AP07 - UnitQualifiers "

        Public Const shtUnitQualifiers As String = "UQ"
        Public Const shtSupplementaryUnit As String = "S"

#End Region

#Region " AP08 - FieldLengths "

        ''' <summary>
        ''' shtMaxValue is "M", a letter that also stands for shtMonth, shtMnemonic and shtModelName
        ''' in other tables.
        ''' </summary>
        Public Const shtFieldLengths As String = "FL"
        Public Const shtMaxValue As String = "M"

#End Region

#Region " AP09 - Chapter98Codes "

        ''' <summary>
        ''' The group holds a start column "S" and an end column "E" for CN8 codes. The table code
        ''' "CN" differs from "CG", used for CN8GoodsCodes.
        ''' </summary>
        Public Const shtChapter98Codes As String = "CN"
        Public Const shtCN8CodeStart As String = "S"
        Public Const shtCN8CodeEnd As String = "E"

#End Region

#Region " AP10 - MsSettings "

        Public Const shtMsSettings As String = "MS"
        Public Const shtSettingName As String = "N"
        Public Const shtSettingValue As String = "V"

#End Region

#Region " AP11 - Deadlines "

        Public Const shtDeadlines As String = "DL"
        Public Const shtMonth As String = "M"
        Public Const shtDeadlineDate As String = "D"

#End Region

#Region " AP12 - CollectionCentres "

        ''' <summary>
        ''' These letters follow no fixed rule from the names: ContactPhone is "H", OtherEmail "X"
        ''' and Flags "G".
        ''' </summary>
        Public Const shtCollectionCentres As String = "CC"
        Public Const shtRecipient As String = "R"
        Public Const shtRoutingAddress As String = "A"
        Public Const shtOrganisation As String = "O"
        Public Const shtStreetAddress As String = "S"
        Public Const shtPostcode As String = "C"
        Public Const shtPostalDistrict As String = "D"
        Public Const shtContactPerson As String = "P"
        Public Const shtContactPhone As String = "H"
        Public Const shtContactEmail As String = "E"
        Public Const shtContactFax As String = "F"
        Public Const shtOtherEmail As String = "X"
        Public Const shtFlags As String = "G"
        Public Const shtIdepCode As String = "I"
        Public Const shtCnaCode As String = "C"

#End Region

#Region " AP15 - ReturnTypes "

        ''' <summary>
        ''' Both codes in this group are two letters, the same width as table codes, and the group
        ''' has no single-letter column constants. CreateAbbreviations maps ReturnType to "RT" and
        ''' ReturnFlow to "RF".
        ''' </summary>
        Public Const shtReturnType As String = "RT"
        Public Const shtReturnFlow As String = "RF"

#End Region

#Region " AP16 - AdditionalGoodsCodes "

        Public Const shtAdditionalGoodsCodes As String = "AG"
        Public Const shtAdditionalCode As String = "A"
        Public Const shtGoodsDescription As String = "G"

#End Region

#Region " AP17 - CountryCodes "

        ''' <summary>
        ''' CountryCodes is table "CY" with column "C". Most groups just below follow the same shape
        ''' of one two-letter table code and one column letter.
        ''' </summary>
        Public Const shtCountryCodes As String = "CY"
        Public Const shtCountryCode As String = "C"

#End Region

#Region " AP18 - ModesOfTransport "

        Public Const shtModesOfTransport As String = "MT"
        Public Const shtTransportMode As String = "T"

#End Region

#Region " AP19 - NationalPorts "

        Public Const shtNationalPorts As String = "NP"
        Public Const shtPort As String = "P"

#End Region

#Region " AP20 - NationalRegions "

        Public Const shtNationalRegions As String = "NR"
        Public Const shtRegion As String = "R"

#End Region

#Region " AP21 - PartnerCountries "

        ''' <summary>
        ''' This group, like ToolTips, HelpTexts, WorldCurrencies and BopCountries, defines only a
        ''' table code and no column letters of its own.
        ''' </summary>
        Public Const shtPartnerCountries As String = "PC"

#End Region

#Region " AP22 - RelatedLocations "

        Public Const shtRelatedLocations As String = "RL"
        Public Const shtLocationId As String = "L"

#End Region

#Region " AP23 - StatisticalProcedures "

        Public Const shtStatisticalProcedures As String = "SP"
        Public Const shtProcedure As String = "P"

#End Region

#Region " AP24 - TermsOfDelivery "

        Public Const shtTermsOfDelivery As String = "TD"
        Public Const shtDeliveryTerms As String = "T"

#End Region

#Region " AP25 - TransactionA "

        Public Const shtTransactionA As String = "TA"
        Public Const shtTransactionCodeA As String = "T"

#End Region

#Region " AP26 - TransactionAB "

        ''' <summary>
        ''' The table code "AB" and column "B" are separate from TransactionA's "TA" and "T". The
        ''' keys "TransactionA" and "TransactionAB" in CreateAbbreviations stay distinct because
        ''' they differ in more than case.
        ''' </summary>
        Public Const shtTransactionAB As String = "AB"
        Public Const shtTransactionCodeB As String = "B"

#End Region

#Region " AP27 - Captions "

        Public Const shtCaptions As String = "CP"
        Public Const shtMnemonic As String = "M"
        Public Const shtGuiContext As String = "C"
        Public Const shtGuiText As String = "T"
        Public Const shtIsWeb As String = "W"

#End Region

#Region " AP28 - ToolTips "

        Public Const shtToolTips As String = "TT"

#End Region

#Region " AP29 - Messages "

        Public Const shtMessages As String = "MS"
        Public Const shtMsgNumber As String = "N"

#End Region

#Region " AP30 - HelpTexts "

        Public Const shtHelpTexts As String = "HT"

#End Region

#Region " AP31 - ExchangeRates "

        ''' <summary>
        ''' The exchange rate columns are "C" for the currency code and "E" for the rate, the same
        ''' letters as shtCN8Code and shtCN8CodeEnd in other tables.
        ''' </summary>
        Public Const shtExchangeRates As String = "ER"
        Public Const shtCurrencyCode As String = "C"
        Public Const shtExchangeRate As String = "E"

#End Region

#Region " AP32 - WorldCurrencies "

        Public Const shtWorldCurrencies As String = "WC"

#End Region

#Region " AP35 - Transposition "

        ''' <summary>
        ''' Unlike the other groups, these use full names, and CreateAbbreviations has no entries
        ''' for them.
        ''' </summary>
        Public Const shtTransposition As String = "Transposition"
        Public Const shtOldCode As String = "OldCode"
        Public Const shtNewCode As String = "NewCode"

#End Region

#Region " AP36 - DepartmentMapping "

        ''' <summary>
        ''' shtCollectingCentre is the column letter "C", while shtCollectionCentres is the table
        ''' code "CC". The two names are close, but one is a column and the other a table.
        ''' </summary>
        Public Const shtDepartmentMapping As String = "DM"
        Public Const shtDepartment As String = "D"
        Public Const shtCollectingCentre As String = "C"

#End Region

#Region " AP40 - ServiceCodes "

        ''' <summary>
        ''' shtServiceCodes and shtServiceCode differ only by a trailing letter, yet one is the
        ''' table code "SC" and the other the column "S". CountryCodes and CountryCode show the same
        ''' pattern with "CY" and "C".
        ''' </summary>
        Public Const shtServiceCodes As String = "SC"
        Public Const shtServiceCode As String = "S"

#End Region

#Region " AP41 - BopCountries "

        Public Const shtBopCountries As String = "BC"

#End Region

#End Region

#Region " Abbreviations "

        ''' <summary>
        ''' Private, so ShortNames is used only through its constants and the shared
        ''' CreateAbbreviations.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Maps full table and column names to their short codes. A new dictionary is built on
        ''' every call, so callers may change their copy freely. Looking up a name with no entry
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function CreateAbbreviations() As System.Collections.Specialized.StringDictionary
            ' StringDictionary stores each key in lower case. Enumerating Keys therefore yields
            ' "cn8goodscodes" rather than "CN8GoodsCodes", while a lookup such as
            ' dic("CN8GOODSCODES") still returns "CG".
            Dim dicAbbreviations As New System.Collections.Specialized.StringDictionary
            ' StringDictionary keys are case-insensitive and Add throws on a repeated key. Each
            ' full name may therefore appear only once regardless of case; "DeadLines" here would
            ' collide with a later "Deadlines".
            dicAbbreviations.Add("AdditionalCode", "A")
            dicAbbreviations.Add("AdditionalGoodsCodes", shtAdditionalGoodsCodes)
            ' Column letters written out here must stay equal to the matching ShortNames
            ' constants. Only most table names use the constants directly.
            dicAbbreviations.Add("CN8Code", "C")
            ' CN8CodeStart and CN8CodeEnd belong to the "CN" table; "S" and "E" match
            ' shtCN8CodeStart and shtCN8CodeEnd.
            dicAbbreviations.Add("CN8CodeEnd", "E")
            dicAbbreviations.Add("CN8CodeStart", "S")
            dicAbbreviations.Add("CN8GoodsCodes", shtCN8GoodsCodes)
            dicAbbreviations.Add("Captions", shtCaptions)
            dicAbbreviations.Add("Chapter98Codes", shtChapter98Codes)
            dicAbbreviations.Add("CnaCode", "C")
            dicAbbreviations.Add("CodeIsChanged", "I")
            dicAbbreviations.Add("CodeIsNew", "N")
            dicAbbreviations.Add("CodeRequiresNetMass", "R")
            dicAbbreviations.Add("CollectionCentres", shtCollectionCentres)
            dicAbbreviations.Add("ContactEmail", "E")
            dicAbbreviations.Add("ContactFax", "F")
            dicAbbreviations.Add("ContactPerson", "P")
            dicAbbreviations.Add("ContactPhone", "H")
            dicAbbreviations.Add("ContainsPsiGC", "C")
            dicAbbreviations.Add("CountryCode", "C")
            dicAbbreviations.Add("CountryCodes", shtCountryCodes)
            ' Key case here and in PostCode differs from the matching constant names, but lookup
            ' ignores case, so "DeadlineDate" and "Postcode" find these entries.
            dicAbbreviations.Add("DeadLineDate", "D")
            dicAbbreviations.Add("DeadLines", shtDeadlines)
            dicAbbreviations.Add("Delimiter", "L")
            dicAbbreviations.Add("DeliveryTerms", "T")
            dicAbbreviations.Add("Description", "D")
            dicAbbreviations.Add("FieldLength", "L")
            dicAbbreviations.Add("FieldLengths", shtFieldLengths)
            dicAbbreviations.Add("FieldName", "F")
            dicAbbreviations.Add("FieldOrder", "O")
            dicAbbreviations.Add("FieldRequirement", "R")
            dicAbbreviations.Add("FieldRequirements", shtFieldRequirements)
            dicAbbreviations.Add("FileType", "F")
            dicAbbreviations.Add("GoodsDescription", "G")
            dicAbbreviations.Add("GuiContext", "C")
            dicAbbreviations.Add("GuiText", "T")
            dicAbbreviations.Add("HelpTexts", shtHelpTexts)
            dicAbbreviations.Add("IdepCode", "I")
            dicAbbreviations.Add("ImportDefinitions", shtImportDefinitions)
            dicAbbreviations.Add("ImportFields", shtImportFields)
            dicAbbreviations.Add("ImportName", "N")
            dicAbbreviations.Add("ImportType", "Y")
            dicAbbreviations.Add("IsTemplate", "I")
            dicAbbreviations.Add("LocationId", "L")
            dicAbbreviations.Add("MaxNetMassValue", "X")
            dicAbbreviations.Add("MaxUnitNetMass", "Z")
            dicAbbreviations.Add("MaxUnitValue", "V")
            dicAbbreviations.Add("MaxValue", "M")
            ' Messages and MsSettings both map to "MS", the value of shtMessages and of
            ' shtMsSettings.
            dicAbbreviations.Add("Messages", "MS")
            dicAbbreviations.Add("MsgNumber", "N")
            dicAbbreviations.Add("MinNetMassValue", "W")
            dicAbbreviations.Add("MinUnitNetMass", "Y")
            dicAbbreviations.Add("MinUnitValue", "U")

            ' Mnemonic, Month and MaxValue all map to "M". Turning this dictionary round from code
            ' to name would merge them, so only the name-to-code direction gives a single answer.
            dicAbbreviations.Add("Mnemonic", "M")
            dicAbbreviations.Add("ModesOfTransport", shtModesOfTransport)
            dicAbbreviations.Add("Month", "M")
            dicAbbreviations.Add("MsSettings", "MS")
            dicAbbreviations.Add("NationalPorts", shtNationalPorts)
            dicAbbreviations.Add("NationalRegions", shtNationalRegions)
            dicAbbreviations.Add("Organisation", "O")
            dicAbbreviations.Add("OtherEmail", "X")
            ' From here on the entries drift from alphabetical order, as Flags and the currency
            ' entries show. Insertion order has no effect on lookups.
            dicAbbreviations.Add("Flags", "G")
            dicAbbreviations.Add("PartnerCountries", shtPartnerCountries)
            dicAbbreviations.Add("PathName", "P")
            dicAbbreviations.Add("Port", "P")
            dicAbbreviations.Add("PostCode", "C")
            dicAbbreviations.Add("PostalDistrict", "D")
            dicAbbreviations.Add("Procedure", "P")
            dicAbbreviations.Add("Recipient", "R")
            dicAbbreviations.Add("Region", "R")
            dicAbbreviations.Add("RelatedLocations", shtRelatedLocations)
            dicAbbreviations.Add("ReturnCategory", "C")
            ' ReturnFlow and ReturnType are the only entries without a Codes-style plural name
            ' that map to a two-letter code, matching the width of the table codes.
            dicAbbreviations.Add("ReturnFlow", shtReturnFlow)
            dicAbbreviations.Add("ReturnFlowFormat", "O")
            dicAbbreviations.Add("ReturnPeriodFormat", "B")
            dicAbbreviations.Add("ReturnType", shtReturnType)
            dicAbbreviations.Add("RoutingAddress", "A")
            dicAbbreviations.Add("RowsToSkip", "S")
            dicAbbreviations.Add("SettingName", "N")
            dicAbbreviations.Add("SettingValue", "V")
            dicAbbreviations.Add("StatisticalProcedures", shtStatisticalProcedures)
            dicAbbreviations.Add("StreetAddress", "S")
            dicAbbreviations.Add("SupplementaryUnit", "S")
            dicAbbreviations.Add("TableName", "T")
            dicAbbreviations.Add("TermsOfDelivery", shtTermsOfDelivery)
            dicAbbreviations.Add("ThresholdArrival", "A")
            dicAbbreviations.Add("ThresholdDispatch", "D")
            dicAbbreviations.Add("ThresholdValues", shtThresholdValues)
            dicAbbreviations.Add("ToolTips", shtToolTips)
            dicAbbreviations.Add("TransactionA", shtTransactionA)
            dicAbbreviations.Add("TransactionAB", shtTransactionAB)
            dicAbbreviations.Add("TransactionCodeA", "T")
            dicAbbreviations.Add("TransactionCodeB", "B")
            dicAbbreviations.Add("TransportMode", "T")
            dicAbbreviations.Add("UnitQualifier", "Q")
            dicAbbreviations.Add("UnitQualifiers", shtUnitQualifiers)
            dicAbbreviations.Add("UseStatisticalValue", "U")
            ' The last seven entries cover the tables from ExchangeRates onward. Their letters
            ' match shtCurrencyCode, shtExchangeRate and shtServiceCode.
            dicAbbreviations.Add("ExchangeRates", shtExchangeRates)
            dicAbbreviations.Add("CurrencyCode", "C")
            dicAbbreviations.Add("ExchangeRate", "E")
            dicAbbreviations.Add("WorldCurrencies", shtWorldCurrencies)
            dicAbbreviations.Add("ServiceCodes", shtServiceCodes)
            dicAbbreviations.Add("ServiceCode", "S")
            dicAbbreviations.Add("BopCountries", shtBopCountries)
            ' The caller gets a newly filled dictionary. Each further call repeats every Add and
            ' returns a separate instance.
            Return dicAbbreviations
        End Function

#End Region

    End Class

End Namespace
