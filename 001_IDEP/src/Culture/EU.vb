Option Explicit On
Option Strict On

Namespace Culture
''' <summary>
''' Enumerates EU member states and also languages
''' </summary>
Public NotInheritable Class EU
  ''' <summary>
  ''' The numeric value of each member is an index into _memberStateInfo, _memberStates and
  ''' _nativeMemberStateNames, and it is also the number stored in the database. Keep the order and
  ''' add new states only at the end. Undefined is 0.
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
    XI
  End Enum

  ''' <summary>
  ''' Holds the currency code and EMU flag for one state. _memberStateInfo has one entry per
  ''' MemberState, in enum order.
  ''' </summary>
  Private Class MemberStateInfo
    Private _CurrencyCode As String
    Private _IsEmuMember As Boolean

    Public Sub New(ByVal name As String, ByVal currencyCode As String, ByVal isEmuMember As Boolean)
      _CurrencyCode = currencyCode
      _IsEmuMember = isEmuMember
    End Sub

    Public ReadOnly Property CurrencyCode() As String
      Get
        Return _CurrencyCode
      End Get
    End Property

    Public ReadOnly Property IsEmuMember() As Boolean
      Get
        Return _IsEmuMember
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Array of key properties for a country
  ''' </summary>
  ''' <remarks>The Native names are not obviously stored here because they cannot be used by the standard (Windows) controls on the screen</remarks>
  Private Shared ReadOnly _memberStateInfo() As MemberStateInfo = {New MemberStateInfo("undefined", Nothing, False), New MemberStateInfo("Austria", "ATS", True), New MemberStateInfo("Belgium", "BEF", True), New MemberStateInfo("Cyprus", "CYP", True), New MemberStateInfo("CzechRepublic", "CZK", False), New MemberStateInfo("Denmark", "DKK", False), New MemberStateInfo("Estonia", "EEK", True), New MemberStateInfo("Finland", "FIM", True), New MemberStateInfo("France", "FRF", True), New MemberStateInfo("Germany", "DEM", True), New MemberStateInfo("Greece", "GRD", True), New MemberStateInfo("Hungary", "HUF", False), New MemberStateInfo("Ireland", "IEP", True), New MemberStateInfo("Italy", "LIT", True), New MemberStateInfo("Latvia", "EUR", True), New MemberStateInfo("Lithuania", "EUR", True), New MemberStateInfo("Luxembourg", "LUF", True), New MemberStateInfo("Malta", "MTL", True), New MemberStateInfo("Netherlands", "NLG", True), New MemberStateInfo("Poland", "PLN", False), New MemberStateInfo("Portugal", "ESC", True), New MemberStateInfo("Slovakia", "SKK", True), New MemberStateInfo("Slovenia", "SIT", True), New MemberStateInfo("Spain", "ESP", True), New MemberStateInfo("Sweden", "SEK", False), New MemberStateInfo("UnitedKingdom", "GBP", False), New MemberStateInfo("EuropeanUnion", "EUR", True), New MemberStateInfo("SanMarino", "EUR", True), New MemberStateInfo("Bulgaria", "BGN", False), New MemberStateInfo("Romania", "RON", False), New MemberStateInfo("Croatia", "HRK", False), New MemberStateInfo("Northern Ireland", "GBP", False)}

  ''' <summary>
  ''' The numeric value of each member is an index into _languages and _nativeLanguageNames, and it
  ''' is also the number stored in the database. Keep the order and add new languages only at the
  ''' end.
  ''' </summary>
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
  ''' Array of the country ISO 2-letter language codes
  ''' </summary>
  ''' <remarks>The Native native names are stored here because they can be used by the programmer.</remarks>
  Private Shared ReadOnly _languages() As String = {"undefined", "CS", "DA", "NL", "EN", _
                        "ET", "FI", "FR", "DE", "EL", _
                        "HU", "IT", "LV", "LT", "LU", _
                        "MT", "PL", "PT", "SK", "SL", _
                        "ES", "SV", "TR", "EU"}

  ''' <summary>
  ''' The leading "&amp;" makes the next letter the access key when the text is shown in a Windows
  ''' Forms control. There must be one entry per Language member, 24 in all.
  ''' </summary>
  Private Shared ReadOnly _nativeLanguageNames() As String = {"undefined", "&Czech", "&Dansk", "&Nederlands", "&English", _
                        "&Estonain", "&Suomi", "&Français", "&Deutsch", "&Greek", _
                        "&Hungarian", "&Italiano", "&Latvian", "&Lithuanian", "&Lëtzeburgesch", _
                        "&Maltese", "&Polish", "&Português", "&Slovakian", "&Slovenian", _
                        "&Español", "&Svenska", "&Turkish", "&European"}

  ''' <summary>
  ''' Array of the country ISO codes of the EU member states
  ''' </summary>
  ''' <remarks>The Native native names are stored here because they can be used by the programmer.</remarks>
  Private Shared ReadOnly _memberStates() As String = {"undefined ", "AT", "BE", "CY", "CZ", "DK", "EE", "FI", _
                "FR", "DE", "GR", "HU", "IE", "IT", "LV", "LT", _
                "LU", "MT", "NL", "PL", "PT", "SK", "SI", "ES", _
                "SE", "GB", "EU", "SM", "BG", "RO", "HR", "XI"}

  ''' <summary>
  ''' There must be one entry per MemberState member, 32 in all, in the same order as _memberStates.
  ''' </summary>
  Private Shared ReadOnly _nativeMemberStateNames() As String = { _
              "undefined ", "&Österreich", "&België/Belgique", "&Cyprus", "&Czech_Republik", _
              "&Danmark", "&Estonia", "&Suomi", "&France", _
              "&Deutschland", "&Ellada", "&Hungary", "&Ireland", _
              "&Italia", "&Latvia", "&Lithuania", "&Luxembourg", _
              "&Malta", "&Nederland", "&Poland", "&Portugal", _
              "&Slovakia", "&Slovenia", "&España", "&Sverige", _
              "&United Kingdom", "&Europe", "&San Marino", "&България", "&România", "&Hrvatska", "&Northern Ireland"}

  Private Sub New()
    ' Illegal to instantiate this class.
  End Sub

  Public Shared ReadOnly Property LanguageCount() As Integer
    Get
      Return _languages.Length
    End Get
  End Property

  ''' <summary>
  ''' Index runs from 0 to LanguageCount - 1, and index 0 gives "undefined". Any other index throws
  ''' IndexOutOfRangeException.
  ''' </summary>
  Public Shared ReadOnly Property LanguageCode(ByVal index As Integer) As String
    Get
      Return _languages(index)
    End Get
  End Property

  ''' <summary>
  ''' Undefined gives Nothing. For example, DE (9) gives "DEM". There is no range check, so a value
  ''' outside the enum throws IndexOutOfRangeException.
  ''' </summary>
  Public Shared Function CurrencyCode(ByVal memberStateEnum As MemberState) As String
    Return _memberStateInfo(CInt(memberStateEnum)).CurrencyCode
  End Function

  Public Shared Function IsEmuMember(ByVal memberStateEnum As MemberState) As Boolean
    Return _memberStateInfo(CInt(memberStateEnum)).IsEmuMember
  End Function

  ''' <summary>
  ''' Convert member state enumeration to a member state code (string)
  ''' </summary>
  ''' <returns>Member state code</returns>
  ''' <remarks>This uses the Enum.GetName method</remarks>
  Public Shared Function ConvertMemberState(ByVal memberStateEnum As MemberState) As String
    ' Undefined gives "Undefined". A number that is not defined in the enum gives Nothing.
    Return [Enum].GetName(GetType(EU.MemberState), memberStateEnum)
  End Function

  ''' <summary>
  ''' Convert member state number to a member state code (string).
  ''' </summary>
  ''' <returns>The member state code (String) corresponding to the integer (Integer)</returns>
  ''' <remarks>This exists because the field in the database used for the member state is numeric. See ConvertMemberState for more comments.</remarks>
  Public Shared Function ConvertMemberState(ByVal memberStateNumber As Integer) As String
    ' The cast does not check the range. For example, 99 gives Nothing instead of throwing.
    Return ConvertMemberState(CType(memberStateNumber, EU.MemberState))
  End Function

  ''' <summary>
  ''' Convert member state code (string) to the member state enumeration
  ''' </summary>
  ''' <returns>The Member state enumeration corresponding to the Member state Code</returns>
  Public Shared Function ConvertMemberState(ByVal memberStateCode As String) As MemberState
    If memberStateCode IsNot Nothing Then
      ' Only two-letter codes are looked up, so the "undefined " entry can never match. Nothing,
      ' an empty string or a longer code gives Undefined. The match ignores case, so "de" gives
      ' DE.
      If memberStateCode.Length() = 2 Then
        Dim memberStates_Length As Integer = _memberStates.Length() - 1

        For n As Integer = 0 To memberStates_Length
          If String.Compare(_memberStates(n), memberStateCode, StringComparison.OrdinalIgnoreCase) = 0 Then
            ' The array position becomes the enum value, so _memberStates must stay in enum order.
            Return CType(n, EU.MemberState)
          End If
        Next n
      End If
    End If

    Return MemberState.Undefined
  End Function

  ''' <summary>
  ''' Convert language enumeration to a language code (string)
  ''' </summary>
  ''' <returns>language code</returns>
  ''' <remarks>Returns Nothing for a value that is not defined in the enumeration</remarks>
  Public Shared Function ConvertLanguage(ByVal languageEnum As EU.Language) As String
    ' This check keeps the array index in range. Undefined itself is defined and gives
    ' "undefined".
    If System.Enum.IsDefined(languageEnum.GetType(), languageEnum) = False Then
      Return Nothing
    Else
      Return _languages(CInt(languageEnum))
    End If
  End Function

  ''' <summary>
  ''' Convert language number to a language code (string), because the language number is stored in the database field as an integer.
  ''' </summary>
  ''' <remarks>Calls ConvertLanguage(CType(languageNumber, EU.Language)) to convert the number to a language enumeration before calling itself to convert the enumeration to a code.</remarks>
  Public Shared Function ConvertLanguage(ByVal languageNumber As Integer) As String
    Return EU.ConvertLanguage(CType(languageNumber, EU.Language))
  End Function

  ''' <summary>
  ''' Convert language code (string) to the language enumeration
  ''' </summary>
  Public Shared Function ConvertLanguage(ByVal languageCode As String) As EU.Language
    If languageCode IsNot Nothing Then
      ' As with member states, only two-letter codes are compared and case is ignored. "undefined"
      ' is never matched.
      If languageCode.Length() = 2 Then
        Dim languages_Length As Integer = _languages.Length() - 1

        For n As Integer = 0 To languages_Length
          If String.Compare(_languages(n), languageCode, StringComparison.OrdinalIgnoreCase) = 0 Then
            Return CType(n, EU.Language)
          End If
        Next n
      End If
    End If

    Return EU.Language.Undefined
  End Function

  ''' <summary>
  ''' There is no range check. Undefined gives "undefined ", and a value outside the enum throws
  ''' IndexOutOfRangeException.
  ''' </summary>
  Public Shared Function NativeMemberStateName(ByVal memberStateEnum As EU.MemberState) As String
    ' The parameter name refers to the EU enumeration type within the EU class
    Return _nativeMemberStateNames(CInt(memberStateEnum))
  End Function

  Public Shared Function NativeLanguageName(ByVal languageEnum As EU.Language) As String
    ' The parameter name refers to the EU enumeration type within the EU class
    Return _nativeLanguageNames(CInt(languageEnum))
  End Function
End Class
End Namespace
