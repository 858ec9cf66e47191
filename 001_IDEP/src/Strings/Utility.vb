Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports EH

Namespace Strings
<SuppressMessage("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveConstructors")> _
Public NotInheritable Class Utility

    ''' <summary>
    ''' Only RestoreString reads this, and it needs the wrapped encoded form.
    ''' </summary>
    Private Const WW As String = "XXUExBQ0VIT0xERVI=XX"

    ''' <summary>
    ''' Slot {0} takes the restored value. Slot {1} puts the path between double quotes, so the path
    ''' must not contain a double quote. Slot {2} is the Mode.
    ''' </summary>
    Private Const TEMPLATE As String = _
        "Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
        "Jet OLEDB:Database Password={0};" & _
        "Data Source=""{1}"";" & _
        "Mode={2}"

    ''' <summary>
    ''' Unlike TEMPLATE, the provider is unquoted and slot {2} is the engine type.
    ''' </summary>
    Private Const TEMPLATE_JET As String = _
        "Provider=Microsoft.Jet.OLEDB.4.0;" & _
        "Jet OLEDB:Database Password={0};" & _
        "Data Source=""{1}"";" & _
        "Jet OLEDB:Engine Type={2}"

    'Shared String Formatter
    Private Shared _rangeFormat As New StringFormat( _
        StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap Or _
        StringFormatFlags.NoClip Or StringFormatFlags.DisplayFormatControl)

#Region "New (Private)"

    Private Sub New()
        'Do not allow instantiation
    End Sub

#End Region


#Region "String Manipulation Methods"

    'Helper function to return the substring before the first instance of
    'the supplied 'value', returning the complete string if not found.
    '"This is a searching for the first can you find in here".BeforeFirst("can")
    'would return "This is a searching for the first "
    '<param name="value">The string to search</param>
    '<param name="searchText">The search text</param>
    '<returns>The text up to, but not including, the first instance
    'of the search text</returns>
    Public Shared Function BeforeFirst(ByVal value As String, ByVal searchText As String) As String
        ' A Nothing searchText throws from IndexOf. An empty searchText matches at 0 and gives "".
        ' The comparison uses the current culture.
        If value Is Nothing Then Return Nothing
        Dim index As Integer = value.IndexOf(searchText)
        If index >= 0 Then
            Return value.Substring(0, index)
        Else
            Return value
        End If
    End Function

    'Helper function to return the substring after the first instance of
    'the supplied 'value'.
    '"This is a searching for the first searching for the last"._
    '     AfterFirst("searching for")
    'would return " the first searching for the last"
    '<param name="value">The string to search</param>
    '<param name="searchText">The search text</param>
    '<returns>The text following the first instance of the search text</returns>
    Public Shared Function AfterFirst(ByVal value As String, ByVal searchText As String) As String
        If value Is Nothing Then Return Nothing
        ' If searchText is not found this returns "", whereas BeforeFirst returns the whole value.
        ' An empty searchText returns the whole value.
        If searchText Is Nothing Then Return String.Empty
        Dim offset As Integer = value.IndexOf(searchText)
        If offset >= 0 Then
            Return value.Substring(offset + searchText.Length)
        Else
            Return String.Empty
        End If
    End Function
    'Helper function to return the substring after the first instance of
    'the supplied 'value'. Goes up to the first space after this value
    '"Never.mind did it work".AfterFirst("mind ")
    'would return "did"
    Public Shared Function AfterFirst(ByVal source As String, ByVal search As String, ByVal oneWordOnly As Boolean) As String
        If source Is Nothing Then Return Nothing
        If search Is Nothing Then Return String.Empty
        Dim pos As Integer = source.IndexOf(search)
        If pos < 0 Then Return ""
        Dim res As String = source.Substring(pos + search.Length)
        ' Only spaces separate words, after trimming. "Never.mind did it work" with "mind " gives
        ' "did it work", then "did".
        If oneWordOnly Then
            res = res.Trim
            pos = res.IndexOf(" ")
            If pos >= 0 Then
                res = res.Substring(0, pos)
            End If
        End If
        Return res
    End Function

    'Helper function to return the substring before the last instance of
    'the supplied 'value', or the original string if not found
    '"This is a searching for the first searching for the last"._
    '     BeforeLast("searching for")
    'would return "This is a searching for the first "
    '<param name="value">The string to search</param>
    '<param name="searchText">The search text</param>
    '<returns>The text up to, but not including, the last instance of the search text</returns>
    Public Shared Function BeforeLast(ByVal value As String, ByVal searchText As String) As String
        If value Is Nothing Then Return Nothing
        ' A Nothing searchText throws from LastIndexOf.
        Dim index As Integer = value.LastIndexOf(searchText)
        If index >= 0 Then
            Return value.Substring(0, index)
        Else
            Return value
        End If
    End Function

    'Helper function to return the substring after the last instance of
    'the supplied 'value'.
    '"This is a searching for the first searching for the last"._
    '     AfterLast("searching for")
    'would return " the last"
    'If the search text is not found, an empty string is returned
    '<param name="value">The string to search</param>
    '<param name="searchText">The search text</param>
    '<returns>The text following the last instance of the search text</returns>
    Public Shared Function AfterLast(ByVal value As String, ByVal searchText As String) As String
        If value Is Nothing Then Return Nothing
        If searchText Is Nothing Then Return String.Empty
        ' If searchText is not found this returns "", whereas BeforeLast returns the whole value.
        Dim offset As Integer = value.LastIndexOf(searchText)
        If offset >= 0 Then
            Return value.Substring(offset + searchText.Length)
        Else
            Return String.Empty
        End If
    End Function

    'Convert a String to an Enumeration value
    Public Shared Function StringToEnum(ByVal enumType As Type, ByVal value As String) As Object
        If value Is Nothing Then Return Nothing
        Try
            ' Parsing is case-sensitive, accepts comma-separated names, and accepts numeric
            ' strings even for undefined values: "99" gives 99 as the enum. Any failure, including
            ' a Nothing enumType, gives Nothing unless critical.
            Return System.Enum.Parse(enumType, value)
        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
            Return Nothing
        End Try
    End Function

    'Restore a value from its encoded form
    Private Shared Function RestoreString(ByVal value As String) As String
        ' Drops two characters from each end and Base64-decodes the rest as ASCII. Input under
        ' four characters or with invalid Base64 throws.
        Return System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(value.Substring(2, value.Length - 4)))
    End Function

    'Convert a plain full path file name to a connection string
    Public Shared Function ConstructJetConnectString( _
            ByVal databasePath As String) As String
        ' The engine-type slot always receives 5.
        Return String.Format(CultureInfo.InvariantCulture, _
            TEMPLATE_JET, RestoreString(WW), databasePath, 5)
    End Function
    'Convert a plain full path file name to a connection string
    Public Shared Function ConstructConnectString( _
        ByVal databasePath As String) As String
        Return ConstructConnectString(databasePath, False)
    End Function
    Public Shared Function ConstructConnectString( _
            ByVal databasePath As String, ByVal readOnlyAccess As Boolean) As String
        ' Read-only access opens with "Share Deny Write", otherwise "ReadWrite".
        If readOnlyAccess Then
            Return String.Format(CultureInfo.InvariantCulture, _
                TEMPLATE, RestoreString(WW), databasePath, "Share Deny Write")
        Else
            Return String.Format(CultureInfo.InvariantCulture, _
                TEMPLATE, RestoreString(WW), databasePath, "ReadWrite")
        End If
    End Function

    'Add the Sql Server password attributes to a file name
    <CLSCompliant(False)> _
    Public Shared Function AddSqlPassword(ByVal file As String) As String
        ' Appends without checking whether file already ends with ";" or already has a pwd.
        Return file & ";pwd=" & RestoreString(WW)
    End Function

    'Check that a single character has the ability to satisfy a 
    'specified mask character
    <CLSCompliant(False)> _
    Public Shared Function FitsTheMaskChar( _
        ByVal characterToTest As Char, ByVal maskCharacter As Char) As Boolean
        ' IsAlpha accepts only ASCII A–Z, while Char.IsDigit accepts any Unicode decimal digit.
        Select Case maskCharacter
            Case "L"c 'Require alpha
                Return IsAlpha(characterToTest)
            Case "A"c ' Require alphanumeric and period or hyphen(dash)
                Return Char.IsDigit(characterToTest) OrElse IsAlpha(characterToTest) OrElse characterToTest = "."c OrElse characterToTest = "-"c
            Case "!"c, "*"c, "X"c ' Require any character
                Return True
            Case "C"c ' Require input character that cannot be trailing
                Return True
            Case "N"c, "O"c ' Require alphanumeric
                Return Char.IsDigit(characterToTest) OrElse IsAlpha(characterToTest)
            Case "9"c ' Require numeric 
                Return Char.IsDigit(characterToTest)
            Case "H"c 'Hexadecimal characters
                Return Char.IsDigit(characterToTest) OrElse "ABCDEF".Contains(Char.ToUpperInvariant(characterToTest))
            Case Else ' Require literal string
                ' The mask character is upper-cased but the tested character is not, so mask "b"
                ' accepts only "B".
                Return characterToTest = Char.ToUpper(maskCharacter, CultureInfo.InvariantCulture)
        End Select
    End Function

    'Moved here to reduce the size of the outer method. Checks for a letter
    'from A to Z, ignoring case
    Private Shared Function IsAlpha(ByVal keyAscii As Char) As Boolean
        keyAscii = Char.ToUpper(keyAscii, CultureInfo.InvariantCulture)
        ' And evaluates both sides, which changes nothing here since both are plain comparisons.
        Return keyAscii >= "A"c And keyAscii <= "Z"c
    End Function
    'Check that the whole string has the ability to satisfy the specified mask
    'Mask Symbols:
    '.  and ~  Removed from the mask before checking
    'L         Can accept only alpha
    'A         Can accept alphanumeric, period or hyphen
    '! * X C   Any character may appear
    'N or O    Can accept alphanumeric
    '9         Can accept only numeric
    'H         Hexadecimal characters
    'Others    The literal character itself
    <CLSCompliant(False)> _
    Public Shared Function FitsTheMask(ByVal valueToTest As String, ByVal mask As String) As Boolean
        'Handle nulls
        If mask Is Nothing Then Return True
        If valueToTest Is Nothing Then Return False
        'Build the character buffers...
        Dim valueChars() As Char = valueToTest.ToCharArray
        ' Removing '.' and '~' shifts positions: mask "99.99" becomes "9999", so "1234" fits and
        ' "12.34" fails at the period.
        mask = mask.Replace(".", "") : mask = mask.Replace("~", "")
        Dim maskChars() As Char = mask.ToCharArray
        'Search the list
        For i As Integer = 0 To System.Math.Min(maskChars.Length, valueToTest.Length) - 1
            ' Only the shorter length is compared: "12" fits "9999", and "12345" fits "99".
            If Not FitsTheMaskChar(valueChars(i), maskChars(i)) Then Return False
        Next
        Return True 'Matches
    End Function

    'Evaluate an email address to see if it is likely to be a valid one
    'This function CANNOT ascertain if it is indeed a real email address
    'because the only way to do that would be to actually connect to the
    'end system and send a message
    Public Shared Function IsValidEmail(ByVal value As String) As Boolean
        If value Is Nothing OrElse value.Length = 0 Then Return False
        'This is not an easy function to derive - and is not 100% reliable
        'because some rarer and exotic formats are also allowed
        Return Regex.IsMatch(value, "^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$")
    End Function

    'Helper function to return the left part of a string or else the whole string
    Public Shared Function Left(ByVal value As String, ByVal length As Integer) As String
        ' A negative length reaches Substring and throws. Left("ABCDE", 2) gives "AB".
        If value Is Nothing OrElse length >= value.Length Then Return value
        If length = 0 Then Return String.Empty
        Return value.Substring(0, length)
    End Function

    'Helper function to return the right part of a string or else the whole string
    Public Shared Function Right(ByVal value As String, ByVal length As Integer) As String
        ' A negative length reaches Substring and throws. Right("ABCDE", 2) gives "DE".
        If value Is Nothing OrElse length >= value.Length Then Return value
        If length = 0 Then Return String.Empty
        Return value.Substring(value.Length - length)
    End Function

    'Method to return the number of pixels used by the supplied
    'font and string. The Graphics object MUST be supplied
    <CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1304:SpecifyCultureInfo", MessageId:="System.Convert.ToInt32(System.Object,System.IFormatProvider)")> _
    Public Shared Function TextWidth(ByVal value As String, ByVal font As Font, ByVal g As Graphics) As Integer
        Return Convert.ToInt32(g.MeasureString(value, font).Width + 0.5, CultureInfo.InvariantCulture)
    End Function

    'Return the max width of a string of text in float format
    'Used in column width building
    <CLSCompliant(False)> _
    Public Shared Function MeasureText(ByVal value As String, ByVal font As Font, ByVal g As Graphics) As Single
        ' Measures against width 1500 with flags unchanged, and rounds Right up: 123.2 gives 124.
        Return CSng(Math.Ceiling(MeasureText(value, font, g, 1500, CType(0, StringFormatFlags)).Right))
    End Function
    'A more sophisticated variant for use in more intricate problems
    'Measured STRING, FONT, GRAPHICS Object, VIRTUAL WIDTH, TOGGLE FLAGS [of format]
    'Returns the BOUNDS. RIGHT is the Width
    Public Shared Function MeasureText(ByVal value As String, ByVal font As Font, _
        ByVal g As Graphics, ByVal width As Integer, ByVal toggleFormat As StringFormatFlags) As RectangleF
        'Set default bounds
        Dim bounds As New RectangleF(0, 0, width, 9999I)
        ' With no Graphics or empty text this returns the layout rectangle itself (width by 9999),
        ' not a text size.
        If g Is Nothing Then Return bounds
        If value Is Nothing OrElse value.Length = 0 Then Return bounds
        'Set the measurable data
        Dim ranges() As CharacterRange = {New CharacterRange(0, value.Length)}
        ' _rangeFormat is shared and changed here, so calls must not overlap across threads.
        _rangeFormat.SetMeasurableCharacterRanges(ranges)
        'Toggle the required flags
        _rangeFormat.FormatFlags = _rangeFormat.FormatFlags Xor toggleFormat
        Dim regions() As Region = g.MeasureCharacterRanges(value, font, bounds, _rangeFormat)
        _rangeFormat.FormatFlags = _rangeFormat.FormatFlags Xor toggleFormat
        'Work out the bounds
        bounds = regions(0).GetBounds(g)
        For Each r As Region In regions
            r.Dispose()
        Next
        Return bounds
    End Function

#End Region

End Class
End Namespace
