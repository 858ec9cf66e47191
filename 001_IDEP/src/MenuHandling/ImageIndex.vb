' Numbers menu images by declaration order, from Undefined 0 to ImportExchangeRates 84, so each
' member's value is its place in the list.
Namespace MenuHandling

    Public Enum ImageIndex As Integer
        Undefined
        EditHeader
        Add
        Delete
        Modify
        Consult
        Approve
        ModifyHeader
        ViewHeader
        ErroneousLines
        Help
        Print
        OfficialOutput
        DraftOutput
        Unlock
        Disapprove
        ''' <summary>
        ''' Disapprove2 is a separate entry at 16, right after Disapprove at 15.
        ''' </summary>
        Disapprove2
        Import
        Overview
        Factor
        LineModels
        Formulas
        Partners
        GoodsCodes
        MinMaxRanges
        ChangePsi
        Psi
        ExchangeRates
        Dearchive
        AnalyseArchive
        Clear
        Copy
        Export
        ImportFields
        OpenArchive
        Refresh
        SaveModel
        Totals
        CN8
        Deadlines
        ApproveAll
        Tpd
        PsiCopy
        Snapshot
        Filter
        CloseAll
        Cascade
        TileVertical
        Idep
        PickPath
        UpHierarchy
        DownHierarchy
        Keywords
        ToggleView
        MinimalHierarchy
        HierarchicalSearch
        SelectAndQuit
        ToggleYear
        Texts
        ''' <summary>
        ''' ButtonUp to ButtonAllRight run consecutively from 59 to 64.
        ''' </summary>
        ButtonUp
        ButtonDown
        ButtonLeft
        ButtonRight
        ButtonAllLeft
        ButtonAllRight
        ArchiveAction
        Archive
        Download
        EuFlag
        LineList
        LineDetails
        Settings
        EdiLog
        PickList
        User
        Report
        AnyList
        UILanguage
        Pdf
        Xls
        ''' <summary>
        ''' The import entries at the end run from 80 to 84; a member inserted anywhere above them
        ''' shifts every later value by one.
        ''' </summary>
        MultiImport
        AddAndImport
        ImportPartnerVats
        ImportPSIGoodsCodes
        ImportExchangeRates
    End Enum

End Namespace
