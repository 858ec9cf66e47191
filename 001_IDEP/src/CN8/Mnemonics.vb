Option Strict On
Option Explicit On
Option Infer Off
Imports IDEP

Namespace CN8
''' <summary>
''' Keys shared by the browser and its views. Browser.vb passes some of these values as literal
''' strings, so a value must not change unless those literals change with it.
''' </summary>
Public NotInheritable Class Mnemonics


    'Reporting only
    Public Const Cn8YearNotFound As String = "Cn8YearNotFound"
    Public Const InstallChapters As String = "InstallChapters"

    'Context
    Public Const CN8Context As String = "CN8"

    'Cache keys
    Public Const NewOrChanged As String = "NewOrChangedCache"

    'Menu items
    Public Const SelectChapters As String = "SelectChapters"
    Public Const Keywords As String = "Keywords"
    Public Const Texts As String = "Texts"
    Public Const Export As String = "ExportCN8"

    'Other Captions
    Public Const SynonymDisclaim As String = "SynonymDisclaim"

    'Bitmap resource strings
    Public Const MarkerChanged As String = "C"
    Public Const MarkerNew As String = "N"

    Public Const OfficialMode As String = "OfficialMode"
    Public Const SelfExplanatoryMode As String = "SelfExplanatoryMode"

    Public Const IntroText As String = "IntroText"
    Public Const ChapterText As String = "ChapterTexts"
    Public Const FootnoteText As String = "FootNoteRef"

    Public Const ToggleYear As String = "ToggleYear"
    Public Const Language As String = "Language"
    Public Const HierarchicalSearch As String = "HierarchicalSearch"
    Public Const MinimalHierarchy As String = "MinimalHierarchy"
    Public Const ToggleView As String = "ToggleView"
    Public Const DownHierarchy As String = "DownHierarchy"
    Public Const UpHierarchy As String = "UpHierarchy"

    'CN8 Mode specific command of CN8Ribbon
    Public Const ExportSelectedText As String = "ExportSelText"
    Public Const SelectAndQuit As String = "SelectAndQuit"

    'Data Source and Field names, NOT captions
    Public Const CN8Code As String = "CN8Code"
    Public Const Description As String = "Description"
    Public Const UnitQualifier As String = "UnitQualifier"
    Public Const IsNewOrChanged As String = "IsNewOrChanged"
    'Pseudo-data used with External Import table to relate
    'recoreds type "M" and  "L" in the "Records" table.
    Public Const CN8 As String = "CN8"

    ''' <summary>
    ''' The private constructor keeps this class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
