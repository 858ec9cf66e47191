' Writes a fixed-width ASCII listing of partner amounts into a temp .dat file. Each record is
' padded to 80 characters, and no line breaks separate the records. InterchangePrologue writes a
' 00 header with Sender and a 01 record. StartProcessingLines computes the period end date once.
' ProcessLine writes a 02 record for each line that has a partner prefix and adds its goods and
' services amounts to a running total. InterchangeEpilogue writes the 10 trailer with DataPort's
' TotalLineCount and the rounded total, then closes the file.
Imports FileSystem.Utility
Imports System.Globalization
Imports IDEP.Types
Imports Strings.Utility
Imports IDEP.Output.Utility
Imports System.IO
Imports System.Text
Imports IDEP.Context

Namespace IDEP.Output.Edi

    Public Class ViesTextGenerator
        Implements IGenerator


        Private _file As String = FileSystem.Utility.GetTempFileName("dat")
        Private _viesWriter As StreamWriter
        Private _buf As StringBuilder
        ''' <summary>
        ''' Sum of the goods and services amounts over the written 02 records. Nothing shown resets
        ''' it, so one instance covers one interchange.
        ''' </summary>
        Private _total As Decimal
        Private _data As DataPort
        ''' <summary>
        ''' End-of-period date as yymmdd; it is computed once in StartProcessingLines and reused in
        ''' every record.
        ''' </summary>
        Private _toPeriod As String
        Private _reader As Jalvedor.Database.PritalorDataReader

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _reader = Nothing
                _data = Nothing
                If Not _viesWriter Is Nothing Then
                    _viesWriter.Close()
                    _viesWriter = Nothing
                End If
                DeleteFile(_file)
            End If
        End Sub

        Public Sub Dispose() Implements IGenerator.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub AddInfo(ByVal value As String)
            If Not value Is Nothing Then
                _buf.Append(value)
            End If
        End Sub

        Private Sub WriteRecord()
            ' Pads to 80 characters but does not truncate, so a longer buffer produces a longer
            ' record.
            _viesWriter.Write(_buf.ToString.PadRight(80, " "c))
            _buf.Length = 0
        End Sub

        Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue

            _viesWriter = New StreamWriter(_file, False, Encoding.ASCII)
            _buf = New StringBuilder(1024)

            AddInfo("00")
            AddInfo(_data.Sender)
            ' The trailing spaces are part of the fixed-width header text.
            AddInfo("LISTE    ")

            WriteRecord()

            AddInfo("01")
            AddInfo("00001")

            WriteRecord()

            Return True

        End Function

        Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue

            AddInfo("10")
            ' The line count is zero-padded to 9 digits; for example, 42 becomes 000000042.
            Dim s As String = _data.TotalLineCount.ToString(CultureInfo.InvariantCulture).PadLeft(9, "0"c)
            AddInfo(s)
            ' Decimal.Round rounds half to even, so 12.5 gives 12 and 13.5 gives 14; the result is
            ' then zero-padded to 15 digits.
            s = Decimal.Round(_total, 0).ToString(CultureInfo.InvariantCulture).PadLeft(15, "0"c)
            AddInfo(s)
            AddInfo("+")
            WriteRecord()

            _viesWriter.Close()
            _viesWriter = Nothing

            Return True

        End Function

        Public Function MessagePrologue() As Boolean Implements IGenerator.MessagePrologue
            'Nothing to do

            Return True

        End Function

        Public Function MessageEpilogue() As Boolean Implements IGenerator.MessageEpilogue
            'Nothing to do

            Return True

        End Function

        Public Sub StartProcessingLines(ByVal reader As Jalvedor.Database.PritalorDataReader) Implements IGenerator.StartProcessingLines
            _reader = reader
            Dim p As String = _data.HeaderContext.ReturnPeriod
            Dim y As Integer = TypeConverter.YearOfPeriod(p)
            Dim m As Integer = TypeConverter.MonthOfPeriod(p)
            ' A negative month is read as a quarter and mapped to its last month; for example, -2
            ' becomes 6.
            If m < 0 Then m = -3 * m
            ' Two-digit year, month and the last day of that month. Year 2024 with month -1 gives
            ' 240331, and February 2024 gives 240229. DaysInMonth throws unless the month ends up
            ' between 1 and 12.
            _toPeriod = String.Format(CultureInfo.InvariantCulture, "{0:00}{1:00}{2:00}", y - 2000, m, DateTime.DaysInMonth(y, m))
        End Sub

        Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
            _reader = Nothing
        End Sub

        Private Function ProcessLine() As Boolean Implements IGenerator.ProcessLine

            ' The first two characters of this column are the country prefix, and the rest is the
            ' VAT number used below.
            Dim pae As String = _reader.Item(6).ToString 'prefix, aka partner type
            'Empty prefix for national returns, no VAT number processing
            If pae.Length = 0 Then Return True
            'Prefix for Greece change to GR for VIES (was EL for DETPRO)
            Dim regionCode As String = Left(pae, 2)
            If regionCode = "EL" Then regionCode = "GR"
            'Line type, hardcoded 02 for all data lines
            AddInfo("02")
            'PartnerAdministration number, left aligned 10 chars, space filler
            Dim s As String = _reader.Item(4).ToString
            ' Kept to exactly 10 characters, padded on the right with spaces.
            s = Left(s, 10).PadRight(10, " "c)
            AddInfo(s)
            'Period, yymmdd
            AddInfo(_toPeriod)
            'DECLARANT ID
            AddInfo(_data.Psi)
            'PartnerCountry, 2 chars
            AddInfo(regionCode)
            'vatnumber 12 chars
            pae = pae.Substring(2)
            ' pae now holds the text after the two-character prefix, cut or padded to 12.
            ' Substring(2) throws if the column had only one character.
            pae = Left(pae, 12).PadRight(12, " "c)
            AddInfo(pae)
            'amount goods
            Dim amountGoods As String = String.Empty
            Dim amountSvc As String = String.Empty
            ' DBNull leaves the amount empty, which becomes fifteen zeros. Other amounts are
            ' formatted by DecimalToString and parsed back with the invariant culture, so the
            ' total adds up exactly the digits that are printed.
            If _reader.Item(28) IsNot Convert.DBNull Then
                amountGoods = DecimalToString(_reader.Item(28))
                Dim val As Decimal = Convert.ToDecimal(amountGoods, CultureInfo.InvariantCulture)
                _total += val
            End If
            If _reader.Item(30) IsNot Convert.DBNull Then
                amountSvc = DecimalToString(_reader.Item(30))
                Dim val As Decimal = Convert.ToDecimal(amountSvc, CultureInfo.InvariantCulture)
                _total += val
            End If
            ' Zero-padded on the left to 15 characters; for example, 1234 becomes 000000000001234.
            amountGoods = amountGoods.PadLeft(15, "0"c)
            AddInfo(amountGoods)
            'Sign, 1 char
            AddInfo("+")
            'Correction, 1 char
            AddInfo("0")
            'amount services
            amountSvc = amountSvc.PadLeft(15, "0"c)
            AddInfo(amountSvc)
            'Sign, 1 char
            AddInfo("+")
            ' Written once for each line with a non-empty prefix; lines without a prefix returned
            ' earlier and write nothing.
            WriteRecord()

            Return True

        End Function

        Public Property DataPort() As DataPort Implements IGenerator.DataPort
            Get
                Return Me._data
            End Get
            Set(ByVal value As DataPort)
                Me._data = value
            End Set
        End Property

        Public ReadOnly Property FileName() As String Implements IGenerator.FileName
            Get
                Return _file
            End Get
        End Property

    End Class

End Namespace
