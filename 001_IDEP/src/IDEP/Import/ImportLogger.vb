Imports System.Globalization

Namespace IDEP.Import

    ''' <summary>
    ''' Keeps the log of one import in an ImportLog dataset: the Information rows (ImportType,
    ''' ImportName, PathName, Table, StartImport, EndImport), a SummaryLog row per declarant and
    ''' return, and a DetailsLog row per error or warning. Writing the dataset to a file is left
    ''' to the caller. A value or field that starts with "~" is a caption mnemonic
    ''' ("~ImportInterrupted") and is logged as its caption.
    ''' </summary>
    Public Class ImportLogger
        Implements IDisposable

        Private Const TimeFormat As String = "{0:dd/MM/yyyy HH:mm:ss}"

        Private _logData As Schemas.ImportLog
        Private _errorsReported As Boolean
        ''' <summary>
        ''' The summary row of the return being imported, and the line number it started from.
        ''' </summary>
        Private _current As Schemas.ImportLog.SummaryLogRow
        Private _firstLine As Integer

        Public Sub New(ByVal definition As CacheObjects.ImportDefinitionCacheObject, ByVal pathName As String)
            _logData = New Schemas.ImportLog
            _logData.Locale = CultureInfo.InvariantCulture
            SetInformation("ImportType", definition.ImportType.ToString())
            SetInformation("ImportName", definition.ImportName)
            SetInformation("PathName", pathName)
            If definition.TableName IsNot Nothing AndAlso definition.TableName.Length <> 0 Then
                SetInformation("Table", definition.TableName)
            End If
            SetInformation("StartImport", String.Format(CultureInfo.InvariantCulture, TimeFormat, DateTime.Now))
        End Sub

        Public ReadOnly Property LogData() As Schemas.ImportLog
            Get
                Return _logData
            End Get
        End Property

        ''' <summary>
        ''' True once an error (not a warning) has been logged.
        ''' </summary>
        Public ReadOnly Property ErrorsReported() As Boolean
            Get
                Return _errorsReported
            End Get
        End Property

        ''' <summary>
        ''' Makes the return the current one, adding its summary row the first time.
        ''' lineNumber is the return's line count at this moment; lines counted for it earlier
        ''' in this import are already part of that number.
        ''' </summary>
        Public Sub SwitchHeader(ByVal returnNumber As Integer, ByVal psi As String, ByVal flow As String, ByVal period As String, ByVal lineNumber As Integer)
            _current = FindSummary(psi, returnNumber)
            If _current Is Nothing Then
                _current = _logData.SummaryLog.NewSummaryLogRow()
                _current.Declarant = psi
                _current.ReturnNumber = returnNumber
                _current.ReturnFlow = flow
                _current.ReturnPeriod = period
                _current.LineCount = 0
                _current.ErrorCount = 0
                _logData.SummaryLog.Rows.Add(_current)
            End If
            _firstLine = lineNumber - _current.LineCount
        End Sub

        ''' <summary>
        ''' Sets the number of lines imported into the current return, from the line number
        ''' reached. Without a current return, one is started for psi and returnNumber.
        ''' </summary>
        Public Sub UpdateHeader(ByVal psi As String, ByVal returnNumber As Integer, ByVal lineNumber As Integer)
            If _current Is Nothing Then SwitchHeader(returnNumber, psi, String.Empty, String.Empty, 0)
            _current.LineCount = Math.Max(0, lineNumber - _firstLine)
        End Sub

        Public Sub AnyError(ByVal field As String, ByVal value As String, ByVal recordNumber As Integer)
            AnyError(field, value, recordNumber, String.Empty)
        End Sub

        ''' <summary>
        ''' An error outside a line; info, when given, is the declarant it concerns. A record refused
        ''' for its declarant (one not known) is filed and counted under no declaration.
        ''' </summary>
        Public Sub AnyError(ByVal field As String, ByVal value As String, ByVal recordNumber As Integer, ByVal info As String)
            Dim current As Schemas.ImportLog.SummaryLogRow = _current
            If field = "Declarant" Then _current = Nothing
            Dim psi As String = info
            If psi Is Nothing OrElse psi.Length = 0 Then psi = CurrentPsi()
            AddDetail(psi, field, value, recordNumber, 0, String.Empty)
            CountError()
            _current = current
        End Sub

        Public Sub LineError(ByVal field As String, ByVal value As String, ByVal recordNumber As Integer, ByVal lineNumber As Integer, ByVal reference As String)
            AddDetail(CurrentPsi(), field, value, recordNumber, lineNumber, reference)
            CountError()
        End Sub

        ''' <summary>
        ''' Logged like an error, but it counts as none.
        ''' </summary>
        Public Sub LineWarning(ByVal field As String, ByVal value As String, ByVal recordNumber As Integer, ByVal lineNumber As Integer, ByVal reference As String)
            AddDetail(CurrentPsi(), field, value, recordNumber, lineNumber, reference)
        End Sub

        Public Sub EndImport()
            SetInformation("EndImport", String.Format(CultureInfo.InvariantCulture, TimeFormat, DateTime.Now))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' LogData stays usable: the log window shows it after the import is over.
            _current = Nothing
        End Sub

        Private Sub SetInformation(ByVal name As String, ByVal description As String)
            Dim row As Schemas.ImportLog.InformationRow = _logData.Information.FindByInfoName(name)
            If row Is Nothing Then
                row = _logData.Information.NewInformationRow()
                row.InfoName = name
                row.Description = If(description, String.Empty)
                _logData.Information.Rows.Add(row)
            Else
                row.Description = If(description, String.Empty)
            End If
        End Sub

        Private Function FindSummary(ByVal psi As String, ByVal returnNumber As Integer) As Schemas.ImportLog.SummaryLogRow
            For Each row As Schemas.ImportLog.SummaryLogRow In _logData.SummaryLog.Rows
                If row.Declarant = psi AndAlso row.ReturnNumber = returnNumber Then Return row
            Next
            Return Nothing
        End Function

        Private Function CurrentPsi() As String
            If _current Is Nothing Then Return String.Empty
            Return _current.Declarant
        End Function

        Private Sub CountError()
            _errorsReported = True
            If _current IsNot Nothing Then _current.ErrorCount += 1
        End Sub

        Private Sub AddDetail(ByVal psi As String, ByVal field As String, ByVal value As String, ByVal recordNumber As Integer, ByVal lineNumber As Integer, ByVal reference As String)
            Dim row As Schemas.ImportLog.DetailsLogRow = _logData.DetailsLog.NewDetailsLogRow()
            row.Declarant = psi
            row.ReturnNumber = If(_current Is Nothing, 0, _current.ReturnNumber)
            row.LineNumber = lineNumber
            row.ImportLineNumber = recordNumber
            row.ErrorField = Caption(field)
            row.ErrorValue = Caption(value)
            row.Reference = If(reference, String.Empty)
            _logData.DetailsLog.Rows.Add(row)
        End Sub

        Private Shared Function Caption(ByVal text As String) As String
            If text Is Nothing Then Return String.Empty
            If text.StartsWith("~") Then Return Localisation.ResourceManager.GetCaption(text.Substring(1))
            Return text
        End Function

    End Class

End Namespace
