' Declares plain enumerations: event kinds and an entry mode under ActorX, and under CN8 the value
' sets for types, field positions, text kinds and view modes.
Namespace ActorX
    Public Enum EventType
        Unknown
        DefaultAction
        SelectionChanged
    End Enum

    Public Enum Mode
        Consult
        Add
        Modify
    End Enum
End Namespace

Namespace CN8
    Public Enum Cn8Type
        Unknown = 0
        Official = 1
        SelfExplanatory = 2
        Text = 4
        ''' <summary>
        ''' Full equals Official, SelfExplanatory and Text combined (1+2+4 = 7); 39 adds 32 to those
        ''' bits and 103 adds 64 more.
        ''' </summary>
        Full = 7
        Chapters = 8
        SelectedChapters = 16
        AllOfOneLanguage = 39
        AllOfAllLanguages = 103
    End Enum

    Public Enum FieldMap
        Code = 0
        Description = 1
        Selected = 2
        NewOrChanged = 6
        OfficialQualifier = 8
        SelfExplanatoryQualifier = 5
    End Enum

    Public Enum TextKind
        Unknown
        Introductory
        Footnote
        Chapter
    End Enum

    Public Enum ViewMode
        Unknown
        SelfExplanatory
        Official
        Keywords
        Texts
    End Enum
End Namespace
