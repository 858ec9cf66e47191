' Turns raw codes, such as database field values, into return type, category and flow enums, and
' turns those enums back into one-character strings. Each Object overload maps Nothing and DBNull
' to Unknown and otherwise passes the value's string form to the matching String overload. The
' period helpers read the year and month out of a period string, and QuarterOfPeriod builds on
' MonthOfPeriod.
Namespace IDEP.Types
  Public NotInheritable Class TypeConverter
    ''' <summary>
    ''' Matches digit codes exactly, so "2", an empty string and Nothing all give Unknown.
    ''' </summary>
    Public Shared Function ToReturnType(ByVal value As String) As ReturnType
      Select Case value
        Case "0"
          Return ReturnType.Null
        Case "1"
          Return ReturnType.Normal
        Case "3"
          Return ReturnType.Delete
        Case "4"
          Return ReturnType.Change
        Case "5"
          Return ReturnType.Replace
        Case Else
          Return ReturnType.Unknown
      End Select
    End Function


    ''' <summary>
    ''' An integer 3, for example, is turned into "3" and so maps to Delete.
    ''' </summary>
    Public Shared Function ToReturnType(ByVal value As Object) As ReturnType
      If value Is Nothing OrElse value Is DBNull.Value Then
        Return ReturnType.Unknown
      Else
        Return ToReturnType(value.ToString())
      End If
    End Function

    ''' <summary>
    ''' Digit codes match exactly and letter codes match in either case, so "f" and "F" both give
    ''' Fiscal.
    ''' </summary>
    Public Shared Function ToReturnCategory(ByVal value As String) As ReturnCategory
      Select Case value
        Case "0"
          Return ReturnCategory.Null
        Case "1"
          Return ReturnCategory.Simplified
        Case "2"
          Return ReturnCategory.Detailed
        Case "3"
          Return ReturnCategory.VeryDetailed
        Case "F", "f"
          Return ReturnCategory.Fiscal
        Case "E", "e"
          Return ReturnCategory.ETS
        Case "P", "p"
          Return ReturnCategory.ProdCom
        Case "C", "c"
          Return ReturnCategory.Combined
        Case Else
          Return ReturnCategory.Unknown
      End Select
    End Function

    Public Shared Function ToReturnCategory(ByVal value As Object) As ReturnCategory
      If value Is Nothing OrElse value Is DBNull.Value Then
        Return ReturnCategory.Unknown
      Else
        Return ToReturnCategory(value.ToString())
      End If
    End Function

    ''' <summary>
    ''' Accepts A or D in either case, and anything else, including Nothing, gives Unknown.
    ''' </summary>
    Public Shared Function ToFlow(ByVal value As String) As ReturnFlow
      Select Case value
        Case "A", "a"
          Return ReturnFlow.Arrival
        Case "D", "d"
          Return ReturnFlow.Dispatch
        Case Else
          Return ReturnFlow.Unknown
      End Select
    End Function

    Public Shared Function ToFlow(ByVal value As Object) As ReturnFlow
      If value Is Nothing OrElse value Is DBNull.Value Then
        Return ReturnFlow.Unknown
      Else
        Return ToFlow(value.ToString())
      End If
    End Function


    ''' <summary>
    ''' Builds the string from the enum's integer value read as a character code, not from the
    ''' Select mappings above.
    ''' </summary>
    Public Shared Function ToString(ByVal value As ReturnCategory) As String
      Return Convert.ToChar(CInt(value))
    End Function


    Public Shared Function ToString(ByVal value As ReturnType) As String
      Return Convert.ToChar(CInt(value))
    End Function

    Public Shared Function ToString(ByVal value As ReturnFlow) As String
      ' A flow of zero has no character form here and is written as a dash.
      If value = 0 Then Return "-"
      Return Convert.ToChar(CInt(value))
    End Function

    ''' <summary>
    ''' Reads the first four characters as an invariant-culture integer, so "202403" gives 2024,
    ''' while "24" or a non-numeric prefix gives 0.
    ''' </summary>
    Public Shared Function YearOfPeriod(ByVal period As String) As Integer
      If period Is Nothing OrElse period.Length < 4 Then Return 0
      Try
        Return Convert.ToInt32(period.Substring(0, 4), System.Globalization.CultureInfo.InvariantCulture)
      Catch ex As FormatException
        Return 0
      Catch ex As OverflowException
        Return Integer.MaxValue
      Catch ex As Exception
        ' Other failures are reported along with the period and rethrown only when judged
        ' critical; otherwise 0 is returned.
        EH.Handler.Report(ex, period)
        If EH.Handler.IsCritical(ex) Then Throw
        Return 0
      End Try
    End Function

    ''' <summary>
    ''' A month of -1 to -4 marks a quarter, so "2024-3" gives month -3, which is negated to quarter
    ''' 3; normal months and bad periods give Quarter.No.
    ''' </summary>
    Public Shared Function QuarterOfPeriod(ByVal period As String) As Quarter
      Dim m As Integer = MonthOfPeriod(period)
      If -4 <= m AndAlso m <= -1 Then Return CType(-m, Quarter)
      Return Types.Quarter.No
    End Function

    ''' <summary>
    ''' Reads only periods of exactly six characters, taking the fifth and sixth, so "202407" gives
    ''' 7 and "2024-2" gives -2, the negative form that QuarterOfPeriod relies on.
    ''' </summary>
    Public Shared Function MonthOfPeriod(ByVal period As String) As Integer
      If period Is Nothing OrElse period.Length <> 6 Then Return 0
      Try
        Return Convert.ToInt32(period.Substring(4, 2), System.Globalization.CultureInfo.InvariantCulture)
      Catch ex As FormatException
        Return 0
      Catch ex As OverflowException
        Return Integer.MaxValue
      Catch ex As Exception
        EH.Handler.Report(ex, period)
        If EH.Handler.IsCritical(ex) Then Throw
        Return 0
      End Try
    End Function

    Private Sub New()
    End Sub

  End Class

End Namespace
