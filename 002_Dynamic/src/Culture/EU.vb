' Maps EU member states and languages between enum values, two-letter codes, currency codes and
' native display names. Every lookup indexes a group of parallel shared arrays by the enum's
' ordinal. MemberState must keep the same order as _memberStateInfo, _memberStates and
' _nativeMemberStateNames, and Language the same order as _languages and _nativeLanguageNames.
' Inserting or reordering an entry in one of them without the others silently shifts every later
' lookup. Index 0 in each array belongs to Undefined, and the private constructor leaves only the
' Shared members usable.
Option Explicit On

Namespace Culture

    Public NotInheritable Class EU

        ''' <summary>
        ''' Private so that no instance can be created; callers use only the Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Holds the currency code and euro-area flag for one state; there is one instance per
        ''' MemberState value, in enum order.
        ''' </summary>
        Private Class MemberStateInfo

            Public Sub New(name As String, currencyCode As String, isEmuMember As Boolean)
                _currencyCode = currencyCode
                _isEmuMember = isEmuMember
            End Sub

            Public ReadOnly Property CurrencyCode() As String
                Get
                    Return _currencyCode
                End Get
            End Property

            Public ReadOnly Property IsEmuMember() As Boolean
                Get
                    Return _isEmuMember
                End Get
            End Property

            Private ReadOnly _currencyCode As String
            Private ReadOnly _isEmuMember As Boolean
        End Class

        ''' <summary>
        ''' Ordinals are array indices: Undefined is 0, AT is 1, and so on up to HR at 30. That
        ''' gives 31 values, pairing one-to-one with the 31 entries of each member-state array.
        ''' </summary>
        Public Enum MemberState
            Undefined
            AT
            BE
            CY
            CZ
            DK
            EE
            FI
            FR
            DE
            GR
            HU
            IE
            IT
            LV
            LT
            LU
            MT
            NL
            PL
            PT
            SK
            SI
            ES
            SE
            GB
            EU
            SM
            BG
            RO
            HR
        End Enum

        ''' <summary>
        ''' Entry i describes MemberState value i; for example, index 9 is DE with code "DEM" and
        ''' the EMU flag set. The Undefined entry has no currency code, so CurrencyCode(Undefined)
        ''' returns Nothing.
        ''' </summary>
        Private Shared ReadOnly _memberStateInfo() As MemberStateInfo = { _
            New MemberStateInfo("undefined", Nothing, False), _
            New MemberStateInfo("Austria", "ATS", True), _
            New MemberStateInfo("Belgium", "BEF", True), _
            New MemberStateInfo("Cyprus", "CYP", True), _
            New MemberStateInfo("CzechRepublic", "CZK", False), _
            New MemberStateInfo("Denmark", "DKK", False), _
            New MemberStateInfo("Estonia", "EEK", True), _
            New MemberStateInfo("Finland", "FIM", True), _
            New MemberStateInfo("France", "FRF", True), _
            New MemberStateInfo("Germany", "DEM", True), _
            New MemberStateInfo("Greece", "GRD", True), _
            New MemberStateInfo("Hungary", "HUF", False), _
            New MemberStateInfo("Ireland", "IEP", True), _
            New MemberStateInfo("Italy", "LIT", True), _
            New MemberStateInfo("Latvia", "EUR", True), _
            New MemberStateInfo("Lithuania", "EUR", True), _
            New MemberStateInfo("Luxembourg", "LUF", True), _
            New MemberStateInfo("Malta", "MTL", True), _
            New MemberStateInfo("Netherlands", "NLG", True), _
            New MemberStateInfo("Poland", "PLN", False), _
            New MemberStateInfo("Portugal", "ESC", True), _
            New MemberStateInfo("Slovakia", "SKK", True), _
            New MemberStateInfo("Slovenia", "SIT", True), _
            New MemberStateInfo("Spain", "ESP", True), _
            New MemberStateInfo("Sweden", "SEK", False), _
            New MemberStateInfo("UnitedKingdom", "GBP", False), _
            New MemberStateInfo("EuropeanUnion", "EUR", True), _
            New MemberStateInfo("SanMarino", "EUR", True), _
            New MemberStateInfo("Bulgaria", "BGN", False), _
           New MemberStateInfo("Romania", "RON", False), _
           New MemberStateInfo("Croatia", "HRK", False)}

        ''' <summary>
        ''' Two-letter language codes indexed by Language ordinal: 24 entries matching the 24 enum
        ''' values. The index-0 placeholder is longer than two characters, so the string lookup can
        ''' never match it.
        ''' </summary>
        Private Shared ReadOnly _languages() As String = { _
             "undefined", "CS", "DA", "NL", "EN", "ET", "FI", "FR", "DE", "EL", "HU", "IT", "LV", "LT", "LU", "MT", _
             "PL", "PT", "SK", "SL", "ES", "SV", "TR", "EU"}

#Region "Resource keys"

        ''' <summary>
        ''' Display names parallel to _languages, each beginning with an ampersand that is returned
        ''' as part of the string.
        ''' </summary>
        Private Shared ReadOnly _nativeLanguageNames() As String = { _
             "undefined", "&Czech", "&Dansk", "&Nederlands", "&English", "&Estonain", "&Suomi", "&Français", "&Deutsch", "&Greek", "&Hungarian", "&Italiano", "&Latvian", "&Lithuanian", "&Lëtzeburgesch", "&Maltese", _
             "&Polish", "&Português", "&Slovakian", "&Slovenian", "&Español", "&Svenska", "&Turkish", "&European"}

        ''' <summary>
        ''' Two-letter codes parallel to MemberState, searched by ConvertMemberState(String). The
        ''' index-0 placeholder is not two characters long, so it is never matched.
        ''' </summary>
        Private Shared ReadOnly _memberStates() As String = { _
            "undefined ", "AT", "BE", "CY", "CZ", "DK", "EE", "FI", "FR", "DE", "GR", "HU", "IE", "IT", "LV", "LT", "LU", "MT", "NL", "PL", _
            "PT", "SK", "SI", "ES", "SE", "GB", "EU", "SM", "BG", "RO", "HR"}

        Private Shared ReadOnly _nativeMemberStateNames() As String = { _
            "undefined ", "&Österreich", "&België/Belgique", "&Cyprus", "&Czech_Republik", "&Danmark", "&Estonia", "&Suomi", "&France", "&Deutschland", "&Ellada", "&Hungary", "&Ireland", "&Italia", "&Latvia", "&Lithuania", "&Luxembourg", "&Malta", "&Nederland", "&Poland", _
           "&Portugal", "&Slovakia", "&Slovenia", "&España", "&Sverige", "&United Kingdom", "&Europe", "&San Marino", "&България", "&România", "&Hrvatska"}

#End Region

        Public Enum Language
            Undefined
            Czech
            Danish
            Dutch
            English
            Estonian
            Finnish
            French
            German
            Greek
            Hungarian
            Italian
            Latvian
            Lithuanian
            Luxembourgish
            Maltese
            Polish
            Portuguese
            Slovakian
            Slovenian
            Spanish
            Swedish
            Turkish
            European
        End Enum

        ''' <summary>
        ''' Counts the index-0 placeholder too, so valid indices for LanguageCode run from 0 to
        ''' LanguageCount - 1 and include that placeholder.
        ''' </summary>
        Public Shared ReadOnly Property LanguageCount() As Integer
            Get
                Return _languages.Length
            End Get
        End Property

        ''' <summary>
        ''' Raw array access with no range check: an index outside 0 to LanguageCount - 1 throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Shared ReadOnly Property LanguageCode(index As Integer) As String
            Get
                Return _languages(index)
            End Get
        End Property

        ''' <summary>
        ''' Indexes by ordinal without validation, so a value outside 0 to 30 throws
        ''' IndexOutOfRangeException; for example, SE (ordinal 24) yields "SEK".
        ''' </summary>
        Public Shared Function CurrencyCode(memberStateEnum As MemberState) As String
            Return _memberStateInfo(memberStateEnum).CurrencyCode
        End Function

        Public Shared Function IsEmuMember(memberStateEnum As MemberState) As Boolean
            Return _memberStateInfo(memberStateEnum).IsEmuMember
        End Function

        Public Shared Function ConvertMemberState(memberStateEnum As MemberState) As String
            ' Takes the enum's own member name rather than reading _memberStates; Enum.GetName
            ' returns Nothing for a number that has no named member.
            Return [Enum].GetName(GetType(MemberState), memberStateEnum)
        End Function

        Public Shared Function ConvertMemberState(memberStateNumber As Int32) As String
            ' The cast does not check the range: 9 gives "DE", while 99 reaches GetName and yields
            ' Nothing.
            Return ConvertMemberState(CType(memberStateNumber, MemberState))
        End Function

        Public Shared Function ConvertMemberState(memberStateCode As String) As MemberState
            ' Anything other than exactly two characters is rejected before the search, so inputs
            ' such as "DEU" or "" map to Undefined.
            If (memberStateCode Is Nothing) OrElse (memberStateCode.Length <> 2) Then Return MemberState.Undefined

            Dim n As Integer = _memberStates.Length - 1
            Dim i As Integer = 0
            While i <= n
                ' An ordinal, case-insensitive match returns the array position as the enum value;
                ' for example, "de" matches index 9 and yields MemberState.DE.
                If (String.Compare(_memberStates(i), memberStateCode, StringComparison.OrdinalIgnoreCase) = 0) Then Return CType(i, MemberState)
                i = i + 1
            End While
            Return MemberState.Undefined
        End Function

        Public Shared Function ConvertLanguage(languageEnum As Language) As String
            ' Guards the array access, so an undefined ordinal returns Nothing instead of
            ' throwing.
            If (Not [Enum].IsDefined(GetType(Language), languageEnum)) Then Return Nothing
            Return _languages(languageEnum)
        End Function

        Public Shared Function ConvertLanguage(languageNumber As Int32) As String
            Return ConvertLanguage(CType(languageNumber, Language))
        End Function

        Public Shared Function ConvertLanguage(languageCode As String) As Language
            If (languageCode Is Nothing) OrElse (languageCode.Length <> 2) Then Return Language.Undefined

            Dim n As Integer = _languages.Length - 1
            Dim i As Integer = 0
            While i <= n
                ' Same linear search as for member states: "de" matches index 8 and yields
                ' Language.German, while "EU" matches index 23 and yields Language.European.
                If (String.Compare(_languages(i), languageCode, StringComparison.OrdinalIgnoreCase) = 0) Then Return CType(i, Language)
                i = i + 1
            End While
            Return Language.Undefined
        End Function

        Public Shared Function NativeMemberStateName(memberStateEnum As MemberState) As String
            ' No range check: a value outside the 31 MemberState members throws
            ' IndexOutOfRangeException.
            Return _nativeMemberStateNames(memberStateEnum)
        End Function

        Public Shared Function NativeLanguageName(languageEnum As Language) As String
            ' No range check: a value outside the 24 Language members throws
            ' IndexOutOfRangeException.
            Return _nativeLanguageNames(languageEnum)
        End Function

    End Class

End Namespace
