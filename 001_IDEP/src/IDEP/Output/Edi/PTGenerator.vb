' Writes the declaration lines as semicolon-separated ASCII text in a temp .txt file, beginning
' with a header row of sixteen column names. InterchangePrologue opens the writer and writes the
' header. StartProcessingLines captures the reader and the DataPort's header context. ProcessLine
' builds each record in a shared StringBuilder and flushes it as one line, and InterchangeEpilogue
' closes the file. The message prologue and epilogue do nothing, so all messages end up in one
' flat list.
Imports FileSystem.Utility
Imports Strings.Utility
Imports IDEP.Output.Utility
Imports System.IO
Imports System.Text
Imports IDEP.Context
Imports IDEP.Types

Namespace IDEP.Output.Edi

    Public Class PTGenerator
        Implements IGenerator


        ''' <summary>
        ''' The temp path is chosen at construction, so FileName is set before any output is
        ''' written.
        ''' </summary>
        Private _file As String = FileSystem.Utility.GetTempFileName(".txt")
        Private _writer As StreamWriter
        Private _buf As StringBuilder

        Private _data As DataPort
        Private _reader As Jalvedor.Database.PritalorDataReader
        Private _headerContext As HeaderContext

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _reader = Nothing
                _headerContext = Nothing
                _data = Nothing
                If Not _writer Is Nothing Then
                    _writer.Close()
                    _writer = Nothing
                End If
                DeleteFile(_file)
            End If
        End Sub

        Public Sub Dispose() Implements IGenerator.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Each value is followed by a semicolon, so a record ends with a trailing separator;
        ''' Nothing gives an empty field.
        ''' </summary>
        Private Sub AddInfo(ByVal value As String)
            If Not value Is Nothing Then
                _buf.Append(value)
            End If
            _buf.Append(";"c)
        End Sub

        ''' <summary>
        ''' Nothing and DBNull give an empty field. A positive cellSize goes through Left with that
        ''' size, a negative one through Right with the size negated, and zero appends the whole
        ''' text. Semicolons inside a value become spaces so that a field never splits.
        ''' </summary>
        Private Sub AddInfo(ByVal value As Object, ByVal cellSize As Int32)
            If Not value Is Nothing AndAlso Not Convert.IsDBNull(value) Then
                If cellSize > 0 Then
                    _buf.Append(Left(value.ToString.Replace(";", " "), cellSize))
                ElseIf cellSize < 0 Then
                    _buf.Append(Right(value.ToString.Replace(";", " "), -cellSize))
                Else
                    _buf.Append(value.ToString.Replace(";", " "))
                End If
            End If
            _buf.Append(";"c)
        End Sub

        ''' <summary>
        ''' Writes the buffer as one line and clears it for the next record.
        ''' </summary>
        Private Sub WriteRecord()
            _writer.WriteLine(_buf.ToString)
            _buf.Length = 0
        End Sub

        Public Function InterchangePrologue() As Boolean Implements IGenerator.InterchangePrologue

            ' Overwrites any existing file (append is False). With ASCII encoding, non-ASCII
            ' characters are written as question marks.
            _writer = New StreamWriter(_file, False, Encoding.ASCII)
            _buf = New StringBuilder(1024)

            AddInfo("FLUXO")
            AddInfo("PERIODO")
            AddInfo("NIF")
            AddInfo("REF")
            AddInfo("NC")
            AddInfo("PAIS")
            AddInfo("PORIGEM")
            AddInfo("REGIAO")
            AddInfo("CODENT")
            AddInfo("NATTRA")
            AddInfo("MODTRA")
            AddInfo("AERPOR")
            AddInfo("MASSA")
            AddInfo("UNSUP")
            AddInfo("VALFAC")
            AddInfo("VALEST")

            WriteRecord()

            Return True

        End Function

        Public Function InterchangeEpilogue() As Boolean Implements IGenerator.InterchangeEpilogue

            _writer.Close()
            _writer = Nothing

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
            ' Caches the header context once, so DataPort must be assigned before this call.
            _headerContext = _data.HeaderContext
        End Sub

        Public Sub EndProcessingLines() Implements IGenerator.EndProcessingLines
            _reader = Nothing
        End Sub

        ''' <summary>
        ''' Private, so it can be called only through the IGenerator interface.
        ''' </summary>
        Private Function ProcessLine() As Boolean Implements IGenerator.ProcessLine

            'flow
            If _headerContext.ReturnFlow = ReturnFlow.Arrival Then
                AddInfo("INTRA-CH", 8)
            Else
                AddInfo("INTRA-EX", 8)
            End If
            'periodo
            AddInfo(_headerContext.ReturnPeriod, 6)
            'NIF (declarant)
            AddInfo(_data.Psi, 9)
            'ref
            AddInfo(_reader.Item(4), 30)
            'nc
            AddInfo(_reader.Item(19), 9)
            'pais
            AddInfo(_reader.Item(7), 9)
            'porigem
            AddInfo(_reader.Item(8), 2)
            'regiao
            AddInfo(_reader.Item(13), 2)
            'codent
            AddInfo(_reader.Item(14), 3)
            'nattra
            AddInfo(_reader.Item(9) & _reader.Item(10), 2)
            'modtra
            AddInfo(_reader.Item(11), 2)
            'aerpor
            AddInfo(_reader.Item(12), 3)
            'massa
            AddInfo(DecimalToStringThreeDecimals(_reader.Item(24)), 0)
            'unsup
            AddInfo(DecimalToString(_reader.Item(23)), 0)
            'valfac
            AddInfo(DecimalToString(_reader.Item(28)), 0)
            'valestat
            If _data.IsSent("StatisticalValue") Then
                ' The statistical value is written only when the threshold category marks it as
                ' sent; otherwise a literal 0 takes its place.
                AddInfo(_reader.Item(30), 17)
            Else : AddInfo("0", 9)
            End If

            'cnpj destino - only in DT+EX
            If _headerContext.ReturnFlow = ReturnFlow.Dispatch Then
                ' Column 6 is written only for dispatch. Arrivals get an empty field so that the
                ' record keeps the same number of separators.
                AddInfo(_reader.Item(6), 17)
            Else
                AddInfo(Nothing)
            End If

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
