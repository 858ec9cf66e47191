Imports System.Globalization

Namespace Jalvedor

    ''' <summary>
    ''' The members of the main program; ToDecimal and the constructor are in the shared part
    ''' (002_Dynamic/src/Jalvedor/Alternative.vb).
    ''' </summary>
    Partial Public Class Alternative

        ''' <summary>
        ''' Integer time stamps count seconds from this moment; 0 stands for no date.
        ''' </summary>
        Private Shared ReadOnly _epoch As New Date(1970, 1, 1)

        ''' <summary>
        ''' Rounds half away from zero, so 2.5 gives 3 and 2.345 to 2 decimals gives 2.35 (and not
        ''' to the even digit, as Math.Round does by default).
        ''' </summary>
        Public Shared Function Round(ByVal value As Decimal) As Decimal
            Return Math.Round(value, 0, MidpointRounding.AwayFromZero)
        End Function

        Public Shared Function Round(ByVal value As Decimal, ByVal decimals As Integer) As Decimal
            If decimals < 0 Then decimals = 0
            If decimals > 28 Then decimals = 28
            Return Math.Round(value, decimals, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' The number culture of the program (Culture.Settings.LocalCulture once set, else the
        ''' current one).
        ''' </summary>
        Private Shared ReadOnly Property NumberCulture() As CultureInfo
            Get
                If Culture.Settings.LocalCulture IsNot Nothing Then Return Culture.Settings.LocalCulture
                Return CultureInfo.CurrentCulture
            End Get
        End Property

        ''' <summary>
        ''' Reads a number written in the program's culture, e.g. "1.234,5" in Danish; an empty or
        ''' unreadable value gives zero.
        ''' </summary>
        Public Shared Function ToCultureDecimal(ByVal value As String) As Decimal
            Dim result As Decimal
            If value Is Nothing OrElse Not Decimal.TryParse(value, NumberStyles.Number, NumberCulture, result) Then Return Decimal.Zero
            Return result
        End Function

        ''' <summary>
        ''' True for a value of a numeric type, and for a string that ToCultureDecimal can read.
        ''' Nothing, DBNull and empty strings are not numeric.
        ''' </summary>
        Public Shared Function IsNumeric(ByVal value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            If TypeOf value Is String OrElse TypeOf value Is Char Then
                Dim result As Decimal
                Return Decimal.TryParse(value.ToString(), NumberStyles.Number, NumberCulture, result)
            End If
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, _
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Reads a whole number written without culture marks ("42", " -7 "); anything else
        ''' gives zero.
        ''' </summary>
        Public Shared Function ToInt32(ByVal value As String) As Integer
            Dim result As Integer
            If value Is Nothing OrElse Not Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return 0
            Return result
        End Function

        ''' <summary>
        ''' The date of a time stamp made by DateTimeToInteger; 0 gives Date.MinValue.
        ''' </summary>
        Public Shared Function IntegerToDateTime(ByVal value As Integer) As Date
            If value = 0 Then Return Date.MinValue
            Return _epoch.AddSeconds(value)
        End Function

        ''' <summary>
        ''' A time stamp to the second, as seconds from 1 January 1970 (the date's own clock, no
        ''' time zone change); Date.MinValue gives 0.
        ''' </summary>
        Public Shared Function DateTimeToInteger(ByVal value As Date) As Integer
            If value = Date.MinValue Then Return 0
            Return CInt(Math.Floor((value - _epoch).TotalSeconds))
        End Function

    End Class

End Namespace
