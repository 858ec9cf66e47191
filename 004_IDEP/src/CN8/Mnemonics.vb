' Groups string keys as public constants in one holder class, so callers share a single spelling
' for each key instead of repeating literals.
Namespace CN8
Public NotInheritable Class Mnemonics
    ''' <summary>
    ''' The private constructor, together with NotInheritable, leaves the class with no instances or
    ''' subclasses, so its members are reached only through the type name.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Const Cn8YearNotFound = "Cn8YearNotFound"

    Public Const InstallChapters = "InstallChapters"

    Public Const CN8Context = "CN8"
    Public Const NewOrChanged = "NewOrChangedCache"
    Public Const SelectChapters = "SelectChapters"
    Public Const Keywords = "Keywords"
    Public Const Texts = "Texts"
    Public Const Export = "ExportCN8"
    Public Const SynonymDisclaim = "SynonymDisclaim"

    ''' <summary>
    ''' Single-character values, unlike the word-length keys elsewhere in the class.
    ''' </summary>
    Public Const MarkerChanged = "C"
    Public Const MarkerNew = "N"

    Public Const OfficialMode = "OfficialMode"
    Public Const SelfExplanatoryMode = "SelfExplanatoryMode"

    Public Const IntroText = "IntroText"
    Public Const ChapterText = "ChapterTexts"
    ''' <summary>
    ''' The value here is FootNoteRef, and ChapterText holds the plural ChapterTexts, so a value
    ''' can't be inferred from its constant's name.
    ''' </summary>
    Public Const FootnoteText = "FootNoteRef"
    Public Const ToggleYear = "ToggleYear"
    Public Const Language = "Language"
    Public Const HierarchicalSearch = "HierarchicalSearch"
    Public Const MinimalHierarchy = "MinimalHierarchy"
    Public Const ToggleView = "ToggleView"
    Public Const DownHierarchy = "DownHierarchy"
    Public Const UpHierarchy = "UpHierarchy"
    Public Const ExportSelectedText = "ExportSelText"
    Public Const SelectAndQuit = "SelectAndQuit"

    Public Const CN8Code = "CN8Code"

    Public Const Description = "Description"

    Public Const UnitQualifier = "UnitQualifier"
    Public Const IsNewOrChanged = "IsNewOrChanged"
    ''' <summary>
    ''' This holds the same value as CN8Context, so comparing the string alone can't tell the two
    ''' apart.
    ''' </summary>
    Public Const CN8 = "CN8"

End Class

End Namespace
