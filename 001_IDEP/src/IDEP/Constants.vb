' Holds the fixed string keys the program shares across modules. Constants gives object literals,
' such as class names and currency and qualifier codes, and the element names of the data sets.
' Mnemonics gives the keys passed to the localisation layer for messages, captions, dialog
' contexts and button names. Both classes hold only Const strings and have a private constructor,
' so they are never instantiated and each value is compiled into the code that uses it. Several
' members, within a class or across the two, share one string value, so a value alone does not
' tell which member produced it.
Namespace IDEP

    ''' <summary>
    ''' NotInheritable with a private constructor, so it can only be used as a holder of shared
    ''' names. Changing a value here changes the name that every referring module reads or writes,
    ''' so stored data and schema must change with it.
    ''' </summary>
    Public NotInheritable Class Constants

#Region " Object Literals "

        ''' <summary>
        ''' PsiClass holds the same "Psi" string as Mnemonics.Psi, so the two are equal when
        ''' compared by value.
        ''' </summary>
        Public Const PsiClass As String = "Psi"
        Public Const LocalClass As String = "Local"
        ''' <summary>
        ''' Mnemonics.EuroCurrencyCode holds the same "EUR" value. Changing one without the other
        ''' leaves two different euro codes in use.
        ''' </summary>
        Public Const Euro As String = "EUR"
        Public Const NoQualifier As String = "ZZZ"
    Public Const NegativeReqServiceCode As String = "?"

#End Region

#Region " Data Tag Constants "

        ' Define constants for data tags. These constants need to be the same as 
        ' the entity root names in the ImexDefinitions.xsd schema. Also so for 
        ' the constants below "Ret" up to and including "Detail"

#Region " FieldSets, generic "

        ''' <summary>
        ''' Generic set names: a header collection, a single header, and its lines. Like most groups
        ''' below, they follow a collection-then-row pattern of plural and singular names.
        ''' </summary>
        Public Const ReturnHeaders As String = "ReturnHeaders"
        Public Const ReturnHeader As String = "ReturnHeader"
        Public Const ReturnLines As String = "ReturnLines"

#End Region

#Region " Reference "

        ''' <summary>
        ''' AggregatedLines sits with the reference data, while its singular AggregatedLine is kept
        ''' in the Return region below. The two do not share a group.
        ''' </summary>
        Public Const AggregatedLines As String = "AggregatedLines"

        ''' <summary>
        ''' The string values differ from the member names: Partners is stored as "PsiPartners" and
        ''' Partner as "PartnerDetails". Any code or schema that matches by string must use these
        ''' values, not the member names.
        ''' </summary>
        Public Const Partners As String = "PsiPartners"
        Public Const Partner As String = "PartnerDetails"

        ''' <summary>
        ''' Unlike most pairs here, both values equal their member names.
        ''' </summary>
        Public Const ExchangeRates As String = "ExchangeRates"
        Public Const ExchangeRate As String = "ExchangeRate"

        ''' <summary>
        ''' GoodsCodes maps to "PsiGoodsCodes" and GoodsCode to "GoodsCodeDetails". The same
        ''' collection-and-details pattern is used for partners.
        ''' </summary>
        Public Const GoodsCodes As String = "PsiGoodsCodes"
        Public Const GoodsCode As String = "GoodsCodeDetails"

        ''' <summary>
        ''' Factors is stored as "NetMassFactors", while its row name Factor keeps the plain member
        ''' name.
        ''' </summary>
        Public Const Factors As String = "NetMassFactors"
        Public Const Factor As String = "Factor"

        ''' <summary>
        ''' Formulas is stored as "StatisticalFormulas", while its row name Formula keeps the plain
        ''' member name.
        ''' </summary>
        Public Const Formulas As String = "StatisticalFormulas"
        Public Const Formula As String = "Formula"

        Public Const MinMaxRanges As String = "MinMaxRanges"
        Public Const MinMaxRange As String = "MinMaxRange"

#End Region

#Region " Definitions "

        ''' <summary>
        ''' The collection keeps its member name, but the row is "ImportDefinitionDetails". This
        ''' matches the Details suffix used for partners and goods codes.
        ''' </summary>
        Public Const ImportDefinitions As String = "ImportDefinitions"
        Public Const ImportDefinition As String = "ImportDefinitionDetails"

        Public Const LineModels As String = "LineModels"
        Public Const LineModel As String = "LineModel"

        ''' <summary>
        ''' Psis maps to "Declarants" and Psi to "PSIDetails". The upper-case PSI in the row value
        ''' differs in case from the Psi prefix used elsewhere, so case-sensitive comparisons must
        ''' use this exact spelling.
        ''' </summary>
        Public Const Psis As String = "Declarants"
        Public Const Psi As String = "PSIDetails"

        ''' <summary>
        ''' A single name with no collection counterpart. Mnemonics.Tpd carries the same "TPD"
        ''' value.
        ''' </summary>
        Public Const Tpd As String = "TPD"

#End Region

#Region " Return (not FileSet) "

        ''' <summary>
        ''' Row names for return lines, kept apart from the generic FieldSets group. AggregatedLine
        ''' pairs with AggregatedLines in the Reference region.
        ''' </summary>
        Public Const AggregatedLine As String = "AggregatedLine"
        Public Const DetailLine As String = "DetailLine"

#End Region

#Region " Declaration/Return "

        ''' <summary>
        ''' Overviews and DeleteHeaders have no singular counterpart. Only Archives comes with a row
        ''' name.
        ''' </summary>
        Public Const Overviews As String = "Overviews"

        Public Const Archives As String = "Archives"
        Public Const ArchiveDetails As String = "ArchiveDetails"

        Public Const DeleteHeaders As String = "DeleteHeaders"

#End Region

#Region " Communication "

        ''' <summary>
        ''' Communication set names. Neither has a row counterpart in this class.
        ''' </summary>
        Public Const EdiLog As String = "EdiLog"
        Public Const SentMessages As String = "SentMessages"

#End Region

#Region " Settings "

        ''' <summary>
        ''' User is the group name that UserRecord passes to its base class. Renaming its value
        ''' renames that record's group.
        ''' </summary>
        Public Const Backups As String = "Backups"
        Public Const AdminParameters As String = "AdminParameters"
        Public Const Users As String = "Users"
        Public Const User As String = "User"

#End Region

#End Region


        ''' <summary>
        ''' A private constructor, so no instance of this constant holder can be created.
        ''' </summary>
        Private Sub New()
            ' Nothing
        End Sub

    End Class

    ''' <summary>
    ''' Holds the keys handed to Localisation for messages and captions; for example,
    ''' FillTableNameCache passes ErrorAction and ExternalName. Resource lookups see only the
    ''' values, never the member names, and several members share a value. Its constructor is
    ''' private, as in Constants.
    ''' </summary>
    Public NotInheritable Class Mnemonics

#Region " Literals "

        ' Except for the first mnemonics, these are not gotten from a client prior to validation

        ' Handle certificate selection
        Public Const SelectCert As String = "SelectCertificate"
        ''' <summary>
        ''' Certificate keys covering the validity check and password and location errors. Each
        ''' value equals its member name.
        ''' </summary>
        Public Const CertValidity As String = "CertValidity"
        Public Const UnableRetrieveCertValidity As String = "UnableRetrieveCertValidity"
        Public Const CertPasswordIncorrect As String = "CertPasswordIncorrect"
        Public Const EnterCertPassword As String = "EnterCertPassword"
        Public Const CertLocationIncorrect As String = "CertLocationIncorrect"

        ' Valid values behind 'Context', prefixed by '@'
        Public Const IdepContext As String = "IDEP"
        ''' <summary>
        ''' These context values carry no '@'. The dialog keys such as DialogAggregatedLines further
        ''' down include the '@' in the string itself.
        ''' </summary>
        Public Const AddLinesContext As String = "AddLines"
        Public Const TextTypeContext As String = "TextType"
        Public Const CurrencyContext As String = "Currency"
        Public Const QualifierContext As String = "UnitQualifier"
        Public Const EdiLogContext As String = "EdiLog"
        Public Const ImportTypeContext As String = "ImportType"
        Public Const SummaryContext As String = "Summary"
        Public Const ImportDefinitionContext As String = "ImportDefinition"
        Public Const ImportLogContext As String = "ImportLog"
        Public Const ContainsPsiGCContext As String = "ContainsPsiGC"
        ''' <summary>
        ''' Listed among the contexts, though its member name lacks the Context suffix used by its
        ''' neighbours.
        ''' </summary>
        Public Const ReturnsJustSent As String = "ReturnsJustSent"
        Public Const ImportDescriptionContext As String = "ImportDescription"
        Public Const DeleteFilesContext As String = "DeleteFiles"
        Public Const ReturnFlowContext As String = "ReturnFlow"
    Public Const EtsFlowContext As String = "EtsFlow"

        ' Confirmations
        Public Const ExitIdep As String = "ExitIdep"
        Public Const ExitAfterRestore As String = "ExitAfterRestore"
        Public Const ExitAfterDownload As String = "ExitAfterDownload"
        ''' <summary>
        ''' ConfirmApprove, ConfirmDisapprove and ConfirmUnlock hold the same values as the button
        ''' names Approve, Disapprove and Unlock below. A confirmation and its button therefore
        ''' resolve to one key.
        ''' </summary>
        Public Const ConfirmApprove As String = "Approve"
        Public Const ConfirmDisapprove As String = "DisApprove"
        Public Const ConfirmUnlock As String = "Unlock"
        ''' <summary>
        ''' Holds "ConfirmClose", the same value as ConfirmSave under Warnings, so both members
        ''' resolve to one resource entry.
        ''' </summary>
        Public Const ConfirmDuplicateReturn As String = "ConfirmClose"

        ' Warnings
        Public Const SamePeriodHeader As String = "HavePreviousDeclaration"
        ''' <summary>
        ''' SamePeriodHeader and UnsentPreviousHeader map to values unlike their member names
        ''' ("HavePreviousDeclaration", "NoPreviousDeclaration"). ViesPeriodWarning keeps its own
        ''' name.
        ''' </summary>
        Public Const ViesPeriodWarning As String = "ViesPeriodWarning"
        Public Const UnsentPreviousHeader As String = "NoPreviousDeclaration"
        Public Const ConfirmSave As String = "ConfirmClose"

        ' Informations
        Public Const SaveIncorrect As String = "SaveIncorrect"
        ''' <summary>
        ''' PeriodMismatch holds "PeriodYearNotFound", the same value as the PeriodYearNotFound
        ''' error below, so both show the same message.
        ''' </summary>
        Public Const PeriodMismatch As String = "PeriodYearNotFound"
        ''' <summary>
        ''' Stored as "ViewLines", a value unrelated to the member name.
        ''' </summary>
        Public Const PromptAggregatedOrDetailed As String = "ViewLines"
        Public Const NoInformation As String = "NoInformation"
        Public Const ValueAlreadyExists As String = "ValueAlreadyExists"
        Public Const CopyPsi As String = "CopyPsi"
        Public Const NotExclusive As String = "NotExclusive"
        Public Const ConfirmDiscardImport As String = "ConfirmDiscardImport"
        Public Const ZeroLineReturn As String = "ZeroLineReturn"
        Public Const NoLinesIsNullReturn As String = "NoLinesIsNullReturn"

        ' Errors
        Public Const ApproveInvalidHeader As String = "ApproveInvalidHeader"
        Public Const MaxThresholdExceeded As String = "MaxThresholdExceeded"
        Public Const SendEmail As String = "SendEmail"
        ''' <summary>
        ''' The value is spelled "DeadLine" with a capital L. Case-sensitive matches must use that
        ''' form.
        ''' </summary>
        Public Const Deadline As String = "DeadLine"
        Public Const PeriodYearNotFound As String = "PeriodYearNotFound"
        Public Const ModifyNullReturn As String = "ModifyNullReturn"
        Public Const ModifyReferenced As String = "ModifyReferenced"
        Public Const DeleteReferenced As String = "DeleteReferenced"
        Public Const FillInEmail As String = "FillInEmail"
        Public Const NoCollectingCentre As String = "NoCollectingCentre"
        Public Const InvalidCollectingCentre As String = "InvalidCollectingCentre"
        Public Const NoOutput As String = "NoOutput"
        Public Const DuplicateLine As String = "DuplicateLine"
        Public Const UpgradeFailed As String = "UpgradeFailed"
        ''' <summary>
        ''' PsiUpgradeFailed is stored as "WindowsUpgradeFailed". Searches in the resources must use
        ''' the value.
        ''' </summary>
        Public Const PsiUpgradeFailed As String = "WindowsUpgradeFailed"
        ''' <summary>
        ''' EdiFailure, CompressionFailure and EncryptionFailure map to the shorter values
        ''' "EdiFailed", "CompressFail" and "EncryptFail".
        ''' </summary>
        Public Const EdiFailure As String = "EdiFailed"
        Public Const CompressionFailure As String = "CompressFail"
        Public Const EncryptionFailure As String = "EncryptFail"
        Public Const TelecomBatchMissing As String = "TelecomBatchMissing"

        ' Disk
        Public Const NoDrives As String = "NoDrives"
        Public Const CannotWriteDisk As String = "CannotWriteDisk"
        Public Const NextDisk As String = "NextDisk"
        Public Const InsertNewFloppy As String = "InsertNewFloppy"
        Public Const InsertFloppy As String = "InsertFloppy"
        Public Const FormatFloppy As String = "FormatFloppy"
        Public Const OperationComplete As String = "OperationComplete"
        Public Const CantCreateDirectory As String = "CantCreateDirectory"

        ' Archive
        Public Const ValueMissing As String = "ValueMissing"
        Public Const PreArchiveReminder As String = "PreArchiveReminder"
        Public Const PostArchiveReminder As String = "PostArchiveReminder"
        Public Const ArchiveExists As String = "ArchiveExists"

        ' Report
        Public Const CantCreateFile As String = "CantCreateFile"
        Public Const StartOperation As String = "StartOperation"
        Public Const FileDoesNotExist As String = "FileDoesNotExist"
        Public Const FileExistsOverwrite As String = "FileExistsOverwrite"

        ' Settings
        Public Const InvalidBackup As String = "InvalidBackup"
        Public Const InvalidBackupVersion As String = "InvalidBackupVersion"

        ' General
        Public Const ErrorAction As String = "ErrorAction"
        ' Archive
        Public Const UnzipError As String = "UnzipError"
        ' Utilities.
        Public Const DraftWarning As String = "DraftWarning"
        Public Const UpgradeNetOverwrite As String = "UpgradeNetOverwrite"
        Public Const MaintenanceBusy As String = "MaintenanceBusy"
        ' Popup menus
        Public Const Psi As String = "Psi"
        Public Const AllOrCurrentPsi As String = "AllOrCurrentPsi"
        ''' <summary>
        ''' The value ends in an upper-case "OK", unlike the member name.
        ''' </summary>
        Public Const AreYouSureOk As String = "AreYouSureOK"
        Public Const NewTransactionCodes As String = "NewTransactionCodes"
        Public Const MaxValExceeded As String = "MaxValExceeded"
        Public Const NoDecimals As String = "NoDecimals"
        ''' <summary>
        ''' SafeMode is stored as "StartupProblem". A search by member name will not find the
        ''' resource.
        ''' </summary>
        Public Const SafeMode As String = "StartupProblem"
        ''' <summary>
        ''' The stored value is spelled "InteruptOperation". Any lookup or resource entry must match
        ''' that exact string.
        ''' </summary>
        Public Const InterruptOperation As String = "InteruptOperation"
        Public Const MoreThanOnePsiAllowed As String = "MoreThanOnePsiAllowed"
        Public Const CannotOpen As String = "CannotOpen"
        Public Const NoPermission As String = "NoPermission"
        Public Const FixDeclarantId As String = "FixDeclarantId"
        Public Const Cn8ChapterNotLoaded As String = "Cn8ChapterNotLoaded"
        Public Const TooManyLines As String = "TooManyLines"
        Public Const Exceeded1500 As String = "Exceeded1500"
        Public Const AddReturnWarning As String = "AddReturnWarning"
        ' Web Update
        Public Const RequestUpgrade As String = "RequestUpgrade"
        Public Const CantDownloadUpgrade As String = "CantDownloadUpgrade"
        Public Const CantDowngrade As String = "CantDowngrade"
        Public Const CouldNotConnect As String = "CouldNotConnect"
        Public Const PleaseDisconnect As String = "PleaseDisconnect"
        Public Const UpgradeCanceled As String = "UpgradeCanceled"
        Public Const NoUpgradeAvailable As String = "NoUpgradeAvailable"
        ''' <summary>
        ''' InvalidMsVersion is stored as "InvalidWinVersion".
        ''' </summary>
        Public Const InvalidMsVersion As String = "InvalidWinVersion"
        Public Const DownloadComplete As String = "DownloadComplete"
        Public Const DifferentSymbols As String = "DifferentSymbols"
        Public Const DownloadNewRatesOk As String = "DownloadNewRatesOk"
        Public Const NoNewRatesAvailable As String = "NoNewRatesAvailable"
        Public Const CodeOfLastYear As String = "CodeOfLastYear"
        Public Const OldCn8CodeReplaced As String = "OldCn8CodeReplaced"
        Public Const ReUsedCn8CodeReplaced As String = "ReUsedCn8CodeReplaced"
        Public Const OldCn8CodeReplacedByTheSame As String = "OldCn8CodeReplacedByTheSame"
        Public Const ReusedCode As String = "ReusedCode"
    Public Const ChangedQualifier As String = "ChangedQualifier"
    Public Const ImpFileOpenError As String = "ImpFileOpenError"
    Public Const IsDuplicateReturn As String = "IsDuplicateReturn"
        ' Message from another PC when upgrading.
        Public Const UpgradeAvailable As String = "UpgradeAvailable"
        Public Const InstallUpgrade As String = "InstallUpgrade"
        Public Const UpgradeBackup As String = "UpgradeBackup"
        Public Const MustBeAdmin As String = "MustBeAdmin"
        ' Message for muti psi automatic import.
        Public Const NoSimplifiedAllowed As String = "NoSimplifiedAllowed"
        Public Const ConfirmMapFields As String = "ConfirmMapFields"
        Public Const AlwaysSameImportFile As String = "AlwaysSameImportFile"
        ' IDEP news
        Public Const Announcement As String = "Announcement"
        'Email
        Public Const From As String = "From"
        ''' <summary>
        ''' The brackets let the reserved word To serve as a member name. They are not part of the
        ''' value, which is plain "To".
        ''' </summary>
        Public Const [To] As String = "To"
        Public Const Output As String = "Output"
        Public Const Log As String = "Log"
        Public Const MsgRefNumber As String = "MsgRefNumber"
        Public Const ChangeDate As String = "ChangeDate"
        ' ImportDefinitions
        Public Const ExternalFormat As String = "ExternalFormat"
        Public Const AggregatedLineNumber As String = "AggregatedLineNumber"
        Public Const Download As String = "Download"
        Public Const Destination As String = "Destination"
        Public Const Source As String = "Source"
        Public Const IsSent As String = "IsSent"
        Public Const Skipped As String = "Skipped"
        Public Const PsiGoodsCode As String = "PsiGoodsCode"
        Public Const ExternalName As String = "ExternalName"
        Public Const LineNumberFormat As String = "LineNumberFormat"

        ''' <summary>
        ''' Holds "Psis", whereas Constants.Psis holds "Declarants". The two members share a name
        ''' but not a value.
        ''' </summary>
        Public Const Psis As String = "Psis"
        Public Const ErroneousOnly As String = "ErroneousOnly"
        Public Const ReturnCategory As String = "ReturnCategory"
        Public Const Workstation As String = "Workstation"
        Public Const ReturnNumber As String = "ReturnNumber"
        Public Const Media As String = "Media"
        Public Const Totals As String = "Totals"
        ''' <summary>
        ''' Bracketed because Select is a Visual Basic keyword. The value is plain "Select".
        ''' </summary>
        Public Const [Select] As String = "Select"
        Public Const Incorrect As String = "Incorrect"

        ' Dialogs in field chooser.
        Public Const RetNumber As String = "RetNumber"
        Public Const RetLineNr As String = "RetLineNr"
        Public Const ImpLineNr As String = "ImpLineNr"
        Public Const PsiExtra1 As String = "PsiExtra1"
        Public Const PsiExtra2 As String = "PsiExtra2"
        Public Const HeaderTotalInfo As String = "HeaderTotalInfo"
        Public Const HeaderTotalInfo1 As String = "HeaderTotalInfo1"
        Public Const HeaderTotalInfo2 As String = "HeaderTotalInfo2"
        Public Const SpecialTotal As String = "SpecialTotal"
        ''' <summary>
        ''' The value ends in upper-case "CNA", unlike the member name.
        ''' </summary>
        Public Const SubmitToCna As String = "SubmitToCNA"

        ' Contol related
        Public Const Page As String = "Page"
        Public Const ReturnsSelection As String = "ReturnsSelection"
        Public Const MdacError As String = "MdacError"
        Public Const WrapperError As String = "WrapperError"
        Public Const FormulaError As String = "FormulaError"

        ' Skema Refresh related
        Public Const IncorrectSkemaFile As String = "IncorrectSkemaFile"
        ' Messages to the web interface. The message namespace will end with a "/"
        ' along with the message name.
        Public Const DialogAggregatedLines As String = "@AggregatedLines"
        ''' <summary>
        ''' This key and AllPsis and CurrentPsi carry the leading '@' in the value itself.
        ''' DiscardImport and the keys after it do not.
        ''' </summary>
        Public Const DialogDetailedLines As String = "@DetailedLines"
        Public Const AllPsis As String = "@AllPsis"
        Public Const CurrentPsi As String = "@CurrentPsi"
        Public Const DiscardImport As String = "DiscardImport"
        Public Const DatabaseSizeWarning As String = "DatabaseSizeWarning"
        Public Const ReplaceWithHigherThreshold As String = "ReplaceWithHigherThreshold"

        Public Const RevalidateLines As String = "RevalidateLines"

        ' Button Names
        Public Const ViewHeader As String = "ViewHeader"     ' The legal name of the view and modify declaration button.
        Public Const ModifyHeader As String = "ModifyHeader"
        ''' <summary>
        ''' Approve, Disapprove and Unlock hold the same strings as the Confirm members above.
        ''' Disapprove's value keeps the capital A of "DisApprove".
        ''' </summary>
        Public Const Approve As String = "Approve"
        Public Const ApproveAll As String = "ApproveAll"
        Public Const Disapprove As String = "DisApprove"
        Public Const OfficialOutput As String = "OfficialOutput"
        Public Const DraftOutput As String = "DraftOutput"
        Public Const Unlock As String = "Unlock"
        Public Const Import As String = "Import"
        Public Const Export As String = "Export"
        Public Const ErroneousLines As String = "ErroneousLines"
        Public Const Errors As String = "Errors"
        Public Const DetailedLines As String = "DetailedLines"
        Public Const TotalsByReference As String = "TotalsByReference"
        ' Formatting
        Public Const EuroCurrencyCode As String = "EUR"
    Public Const IsArchived As String = "IsArchived"
        ' Sort and Filter
        Public Const ClearFields As String = "Clear"
        Public Const Filter As String = "Filter"
        ''' <summary>
        ''' ChangePsi maps to "ChangePSI" and DeclarationOverview to "ListDeclarations". Both values
        ''' differ from their member names.
        ''' </summary>
        Public Const ChangePsi As String = "ChangePSI"
        Public Const DeclarationOverview As String = "ListDeclarations"
        ' Models
        Public Const SaveAsModel As String = "SaveAs"
        ''' <summary>
        ''' SaveAsModel and ApplyModel map to the short values "SaveAs" and "Model".
        ''' </summary>
        Public Const ApplyModel As String = "Model"
        ' Return lines
        Public Const CopyLine As String = "Copy"
        Public Const Preferences As String = "Preferences"
        Public Const MultiPsiImport As String = "MultiPsiImport"
        Public Const ImportInCurrentDeclaration As String = "ImportInCurrentDeclaration"
        Public Const ImportInNewDeclaration As String = "ImportInNewDeclaration"
        Public Const ImportPartnerVats As String = "ImportPartnerVats"
    Public Const ImportPSIGoodsCodes As String = "ImportPSIGoodsCodes"
        Public Const ImportExchangeRates As String = "ImportExchangeRates"
        Public Const MultipleOpenReturns As String = "MultipleOpenReturns"
        Public Const SelectDeclarationFirst As String = "SelectDeclarationFirst"
        ' Declaration Overview
        Public Const SaveAnyway As String = "LimSaveAsError"
        Public Const Overwrite As String = "Overwrite"
        ' Skema Free Variable
        Public Const VariablePrompt As String = "VariablePrompt"
        Public Const FreeVariable As String = "FreeVariable"
        ''' <summary>
        ''' VariableName is stored as "VariableD".
        ''' </summary>
        Public Const VariableName As String = "VariableD"

        ' User Defined filtering
        Public Const FilterSettings As String = "FilterSettings"
        Public Const NoFilter As String = "NoFilter"
        Public Const Constant As String = "Constant"

        ' Show info about a given psi
        Public Const PsiInformation As String = "PsiInformation"

        Public Const DefFlowFormat As String = "DefFlowFormat"
        Public Const DefPeriodFormat As String = "DefPeriodFormat"

        Public Const AboutUrl As String = "AboutUrl"
        Public Const AccessWeb As String = "AccessWeb"
        Public Const NotDeclarantRelated As String = "NotDeclarantRelated"
        ' Large Total Invoice Value
        Public Const SumTotalInvoice As String = "SumTotalInvoice"
        Public Const SumTotalStatistical As String = "SumTotalStatistical"

        ' Permissions
        Public Const SuperUser As String = "SuperUser"
        Public Const Editor As String = "Editor"
        ' Tpd
        Public Const Tpd As String = "TPD"

        Public Const SpecifyPath As String = "SpecifyPath"
        Public Const ImportDiscarded As String = "ImportDiscarded"

        'Communication
        Public Const AgreementId As String = "AgreementId"
        Public Const ReverseRoutingAddress As String = "ReverseRoutingAddress"
        Public Const RecipientReference As String = "RecipientReference"
        Public Const AuthenticationCode As String = "AuthenticationCode"
        Public Const Find As String = "Find"
        Public Const DisketteTransfer As String = "DisketteTransfer"
        Public Const OfficialOnDiskette As String = "OfficialOnDiskette"
        Public Const ChooseDrive As String = "ChooseDrive"
    Public Const ChooseAorB As String = "ChooseAorB"
        ''' <summary>
        ''' ChooseDownloadPackage is stored as "ChooseWinPackage".
        ''' </summary>
        Public Const ChooseDownloadPackage As String = "ChooseWinPackage"
        Public Const MapiEmail As String = "MapiEmail"
        ''' <summary>
        ''' SmtpEmail holds "InetEmail", while Smtp holds "Smtp". These are two separate keys
        ''' despite the shared word.
        ''' </summary>
        Public Const SmtpEmail As String = "InetEmail"
        Public Const Email As String = "Email"
        Public Const Telecom As String = "Telecom"
        Public Const Ftp As String = "Ftp"
        ''' <summary>
        ''' Disk maps to "Diskette" and NonAutomaticEmail to "NAEmail". Both values differ from
        ''' their member names.
        ''' </summary>
        Public Const Disk As String = "Diskette"
        Public Const NonAutomaticEmail As String = "NAEmail"
        Public Const Smtp As String = "Smtp"
        Public Const Mapi As String = "Mapi"
    Public Const Post As String = "Post"

        'Archives
        Public Const Archive As String = "Archive"
        Public Const DeArchive As String = "DeArchive"
        Public Const SelectArchive As String = "SelectArchive"
        Public Const AnalyseArchive As String = "AnalyseArchive"

        'backup
        Public Const Backup As String = "Backup"
        Public Const BackupFile As String = "BackupFile"
        Public Const RestoreFile As String = "RestoreFile"
        Public Const Restore As String = "Restore"
        ''' <summary>
        ''' SelectBackup is stored as "ChooseRestoreFile".
        ''' </summary>
        Public Const SelectBackup As String = "ChooseRestoreFile"
        Public Const Uncompress As String = "Uncompress"

        ' Main window
        Public Const CloseAll As String = "CloseAll"
        Public Const OpeningInProgress As String = "OpeningInProgress"

        ' Print/report
        Public Const Report As String = "Report"

        'Conversion
        Public Const UsePsiGoodsCode As String = "UsePsiGoodsCode"
        Public Const UpgradePsi As String = "UpgradePsi" 'Menu item to upgrade PSI or PSIC files

        'Compaction/Repair
        Public Const Compact As String = "Compact"
        Public Const Repair As String = "Repair"

        Public Const LineNumber As String = "LineNumber"
        ' Skema
        Public Const AddChapter As String = "AddChapter"
        Public Const Trans As String = "Trans"
        Public Const Keyword As String = "Keyword"
        ''' <summary>
        ''' Holds the same "DeleteFiles" value as DeleteFilesContext, so the Skema key and the
        ''' context resolve to one entry.
        ''' </summary>
        Public Const DeleteFiles As String = "DeleteFiles"
        Public Const FormulaComment As String = "FormulaComment"

        ' Field Format. To detect delimiter.
        Public Const Tab As String = "Tab"
        Public Const Fixed As String = "Fixed"
        Public Const Delimited As String = "Delimited"

        'Exit
        Public Const [Exit] As String = "Exit"

        Public Const RestoreWindow As String = "RestoreWindow"
        'Approve declaration warning
        Public Const Warning9945Cn8 As String = "Warning9945Cn8"
        Public Const Warning9945NoTA As String = "Warning9945NoTA"

        'Header locks
        Public Const HeaderLock As String = "Header"
        ' MDAC fix
        Public Const MdacFix As String = "MdacFix"

        Public Const NoNegativeAllowed As String = "NoNegativeAllowed"
        Public Const NegativeRequired As String = "NegativeRequired"

    ' Message for ets export
    Public Const NormalReturn As String = "NormalReturn"
    Public Const EtsExpenditureValue As String = "EtsExpenditureValue"
    Public Const EtsExpenditureValueForeign As String = "EtsExpenditureValueForeign"
    Public Const EtsIncomeValue As String = "EtsIncomeValue"
    Public Const EtsIncomeValueForeign As String = "EtsIncomeValueForeign"

    Public Const NoOffice2007Driver As String = "NoOffice2007Driver"
    Public Const ErrorOpenImportFile As String = "ErrorOpenImportFile"

    ' Message ETS summary
    Public Const EtsStockAValueForeign As String = "EtsStockAValueForeign"
    ''' <summary>
    ''' Each ETS summary key comes as a pair: a plain form and a form ending in Foreign.
    ''' </summary>
    Public Const EtsStockAValue As String = "EtsStockAValue"
    Public Const EtsStockDValueForeign As String = "EtsStockDValueForeign"
    Public Const EtsStockDValue As String = "EtsStockDValue"
    Public Const EtsTransAValueForeign As String = "EtsTransAValueForeign"
    Public Const EtsTransAValue As String = "EtsTransAValue"
    Public Const EtsTransDValueForeign As String = "EtsTransDValueForeign"
    Public Const EtsTransDValue As String = "EtsTransDValue"

    'Message FieldChooser
    Public Const UILanguage As String = "UILanguage"


#End Region

        ''' <summary>
        ''' A private constructor, so Mnemonics cannot be instantiated.
        ''' </summary>
        Private Sub New()
            ' Nothing
        End Sub

    End Class

End Namespace
