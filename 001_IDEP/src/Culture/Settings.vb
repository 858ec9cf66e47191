' Holds the application's number, date and currency formatting rules as shared constants and
' state. Initialise clones the current culture once and aligns its separators. DecimalDigit and
' GroupSeparator read from that copy, falling back to the live current culture until Initialise
' has run, and LocalCulture stays Nothing until then. CurrencyFormat builds custom numeric format
' strings from a digit count and the settable CurrencySymbol.
Option Explicit On
Option Strict On

Namespace Culture
Public NotInheritable Class Settings
  '* Local culture definition
  Private Shared _cultureInfo As System.Globalization.CultureInfo

  ' Constants
  Public Const EuroSign As Char = ChrW(&H20AC)
  ' €

  Public Const DateTimeFormat As String = "dd/MM/yyyy HH:mm"
  Public Const DateFormat As String = "dd/MM/yyyy"
  ''' <summary>
  ''' Wraps the date format in a {0:...} item for String.Format-style calls.
  ''' </summary>
  Public Const DateTimeFormatPattern As String = "{0:" & Settings.DateTimeFormat & "}"
  Public Const DateFormatPattern As String = "{0:" & Settings.DateFormat & "}"
  Public Const NumberFormat As String = "#,##0"
  Public Const PrintNumberFormat As String = "#0.##"
  Public Const PrintExchangeRateFormat As String = "#0.#####0"

  Private Shared _CurrencySymbol As String = Settings.EuroSign

  ' Methods
  Private Sub New()
    ' Illegal to instantiate this class.
  End Sub

  Public Shared Function Initialise() As Boolean
    ' Cloning only on the first call keeps earlier adjustments. The clone's NumberFormat is
    ' writable, while the current culture's may be read-only and throw on assignment.
    If _cultureInfo Is Nothing Then
      '* Create a deep copy of the current CultureInfo.
      _cultureInfo = CType(System.Globalization.CultureInfo.CurrentCulture.Clone(), System.Globalization.CultureInfo)
    End If

    With _cultureInfo.NumberFormat
      ' Returns True, with nothing changed, when the currency and number separators already agree
      ' and the decimal separator differs from the group separator.
      If .CurrencyDecimalSeparator = .NumberDecimalSeparator And _
        .CurrencyGroupSeparator = .NumberGroupSeparator And _
        .CurrencyDecimalSeparator <> .CurrencyGroupSeparator Then
        Return True
      End If

      '* If the decimal and group separators are the same (bad) we must change one
      '* or more of the separators
      If .CurrencyDecimalSeparator = .CurrencyGroupSeparator Then
        ' Example: decimal "," with group "," gives group "."; any other shared character gives
        ' group ",".
        If .CurrencyDecimalSeparator = "," Then
          .CurrencyGroupSeparator = "."
        Else
          .CurrencyGroupSeparator = ","
        End If
      End If

      ' The number separators are copied from the currency ones, so both formats print and parse
      ' alike.
      _cultureInfo.NumberFormat.NumberGroupSeparator = _cultureInfo.NumberFormat.CurrencyGroupSeparator
      _cultureInfo.NumberFormat.NumberDecimalSeparator = _cultureInfo.NumberFormat.CurrencyDecimalSeparator

      ' False tells the caller that separators had to be changed.
      Return False
    End With
  End Function

  Public Shared ReadOnly Property CurrencyFormat(ByVal digits As Integer, ByVal useCurrencyCode As Boolean) As String
    Get
      Dim formatString As String

      ' Example: digits 2 gives "#,##0.00"; zero or negative digits give NumberFormat "#,##0".
      If digits > 0 Then
        formatString = "#,##0." & New String("0"c, digits)
      Else
        formatString = NumberFormat
      End If

      ' A one-character symbol such as the default € goes before the number, and a longer code
      ' such as "EUR" goes after it. The single quotes make it a literal in the custom format,
      ' e.g. " '€' #,##0.00" or "#,##0.00 'EUR'".
      If useCurrencyCode = False OrElse _CurrencySymbol Is Nothing Then
        Return formatString
      ElseIf _CurrencySymbol.Length = 1 Then
        Return " '" & _CurrencySymbol & "' " & formatString
      Else
        Return formatString & " '" & _CurrencySymbol & "'"
      End If
    End Get
  End Property

  Public Shared Property CurrencySymbol() As String
    Get
      Return _CurrencySymbol
    End Get
    Set(ByVal value As String)
      _CurrencySymbol = value
    End Set
  End Property

  Public Shared ReadOnly Property DecimalDigit() As Char
    Get
      If _cultureInfo Is Nothing Then
        ' Before Initialise this reads the live current culture, so the result can differ from the
        ' value after Initialise adjusts the separators.
        Return CType(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, Char)
      Else
        Return CType(_cultureInfo.NumberFormat.CurrencyDecimalSeparator, Char)
      End If
    End Get
  End Property

  Public Shared ReadOnly Property GroupSeparator() As Char
    Get
      If _cultureInfo Is Nothing Then
        Return CType(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator, Char)
      Else
        Return CType(_cultureInfo.NumberFormat.CurrencyGroupSeparator, Char)
      End If
    End Get
  End Property

  Public Shared ReadOnly Property LocalCulture() As System.Globalization.CultureInfo
    Get
      Return _cultureInfo
    End Get
  End Property
End Class
End Namespace
