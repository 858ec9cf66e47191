Namespace IDEP.Import.Schemas

    ''' <summary>
    ''' The log of an import (ImportLog.xml): information entries, a summary per return and the
    ''' errors per line.
    ''' </summary>
    Public Class ImportLog
        Inherits DataSet

        ''' <summary>
        ''' Created with the dataset and never replaced, so the three table properties always return
        ''' the same instances that ImportLogger fills row by row.
        ''' </summary>
        Private ReadOnly _information As New InformationDataTable
        Private ReadOnly _summaryLog As New SummaryLogDataTable
        Private ReadOnly _detailsLog As New DetailsLogDataTable

        ''' <summary>
        ''' DataSetName becomes the root element name when the dataset is written as XML. The tables
        ''' go in the order Information, SummaryLog, DetailsLog. A DataTable can belong to only one
        ''' DataSet, so these tables cannot be added to another one.
        ''' </summary>
        Public Sub New()
            DataSetName = "ImportLog"
            Tables.Add(_information)
            Tables.Add(_summaryLog)
            Tables.Add(_detailsLog)
        End Sub

        Public ReadOnly Property Information() As InformationDataTable
            Get
                Return _information
            End Get
        End Property

        Public ReadOnly Property SummaryLog() As SummaryLogDataTable
            Get
                Return _summaryLog
            End Get
        End Property

        Public ReadOnly Property DetailsLog() As DetailsLogDataTable
            Get
                Return _detailsLog
            End Get
        End Property

        Public Class InformationDataTable
            Inherits Jalvedor.Database.TypedTable(Of InformationRow)

            Public Sub New()
                ' The arguments after the table name pair each column name with its type.
                ' ImportLogger.SetInformation looks a name up before adding and rewrites
                ' Description on a match, so each InfoName such as "StartImport" or "EndImport"
                ' ends up in one row.
                MyBase.New("Information", "InfoName", GetType(String), "Description", GetType(String))
                SetKey("InfoName")
            End Sub

            ''' <summary>
            ''' The row is not yet in the table: ImportLogger sets its fields and then adds it
            ''' through Rows.Add.
            ''' </summary>
            Public Function NewInformationRow() As InformationRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' Values go in column order: infoName, then description.
            ''' </summary>
            Public Function AddInformationRow(ByVal infoName As String, ByVal description As String) As InformationRow
                Return AddTypedRow(infoName, description)
            End Function

            ''' <summary>
            ''' SetInformation treats a Nothing result as a new name and adds a row for it.
            ''' </summary>
            Public Function FindByInfoName(ByVal infoName As String) As InformationRow
                Return FindTyped(infoName)
            End Function

        End Class

        Public Class InformationRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' Being Friend, this can only be called from this assembly; the DataRowBuilder comes
            ''' from the table when it makes a row.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Each property reads and writes by column name, so the strings here must match the
            ''' names given in the table's constructor.
            ''' </summary>
            Public Property InfoName() As String
                Get
                    Return GetValue(Of String)("InfoName")
                End Get
                Set(ByVal value As String)
                    SetValue("InfoName", value)
                End Set
            End Property

            Public Property Description() As String
                Get
                    Return GetValue(Of String)("Description")
                End Get
                Set(ByVal value As String)
                    SetValue("Description", value)
                End Set
            End Property

        End Class

        Public Class SummaryLogDataTable
            Inherits Jalvedor.Database.TypedTable(Of SummaryLogRow)

            Public Sub New()
                ' No key is set on this table. ImportLogger.FindSummary scans the rows for a
                ' matching Declarant and ReturnNumber, which keeps one row per declarant and
                ' return.
                MyBase.New("SummaryLog", "Declarant", GetType(String), "ReturnNumber", GetType(Integer), "ReturnPeriod", GetType(String), "ReturnFlow", GetType(String), "LineCount", GetType(Integer), "ErrorCount", GetType(Integer))
            End Sub

            Public Function NewSummaryLogRow() As SummaryLogRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' Arguments follow column order, with period before flow, while
            ''' ImportLogger.SwitchHeader takes flow before period.
            ''' </summary>
            Public Function AddSummaryLogRow(ByVal declarant As String, ByVal returnNumber As Integer, ByVal returnPeriod As String, ByVal returnFlow As String, ByVal lineCount As Integer, ByVal errorCount As Integer) As SummaryLogRow
                Return AddTypedRow(declarant, returnNumber, returnPeriod, returnFlow, lineCount, errorCount)
            End Function

        End Class

        Public Class SummaryLogRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Set from the psi passed to SwitchHeader, or from UpdateHeader when no return was
            ''' current.
            ''' </summary>
            Public Property Declarant() As String
                Get
                    Return GetValue(Of String)("Declarant")
                End Get
                Set(ByVal value As String)
                    SetValue("Declarant", value)
                End Set
            End Property

            Public Property ReturnNumber() As Integer
                Get
                    Return GetValue(Of Integer)("ReturnNumber")
                End Get
                Set(ByVal value As Integer)
                    SetValue("ReturnNumber", value)
                End Set
            End Property

            Public Property ReturnPeriod() As String
                Get
                    Return GetValue(Of String)("ReturnPeriod")
                End Get
                Set(ByVal value As String)
                    SetValue("ReturnPeriod", value)
                End Set
            End Property

            Public Property ReturnFlow() As String
                Get
                    Return GetValue(Of String)("ReturnFlow")
                End Get
                Set(ByVal value As String)
                    SetValue("ReturnFlow", value)
                End Set
            End Property

            Public Property LineCount() As Integer
                Get
                    Return GetValue(Of Integer)("LineCount")
                End Get
                Set(ByVal value As Integer)
                    SetValue("LineCount", value)
                End Set
            End Property

            ''' <summary>
            ''' Raised by one for each error logged while this row is current; warnings leave it
            ''' unchanged.
            ''' </summary>
            Public Property ErrorCount() As Integer
                Get
                    Return GetValue(Of Integer)("ErrorCount")
                End Get
                Set(ByVal value As Integer)
                    SetValue("ErrorCount", value)
                End Set
            End Property

        End Class

        Public Class DetailsLogDataTable
            Inherits Jalvedor.Database.TypedTable(Of DetailsLogRow)

            Public Sub New()
                ' LineNumber is the line within the return and is 0 for errors logged through
                ' AnyError. ImportLineNumber holds the record number in the source. ReturnNumber
                ' is 0 when no return was current.
                MyBase.New("DetailsLog", "Declarant", GetType(String), "ReturnNumber", GetType(Integer), "LineNumber", GetType(Integer), "ImportLineNumber", GetType(Integer), "ErrorField", GetType(String), "ErrorValue", GetType(String), "Reference", GetType(String))
            End Sub

            Public Function NewDetailsLogRow() As DetailsLogRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' Arguments follow column order.
            ''' </summary>
            Public Function AddDetailsLogRow(ByVal declarant As String, ByVal returnNumber As Integer, ByVal lineNumber As Integer, ByVal importLineNumber As Integer, ByVal errorField As String, ByVal errorValue As String, ByVal reference As String) As DetailsLogRow
                Return AddTypedRow(declarant, returnNumber, lineNumber, importLineNumber, errorField, errorValue, reference)
            End Function

        End Class

        Public Class DetailsLogRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property Declarant() As String
                Get
                    Return GetValue(Of String)("Declarant")
                End Get
                Set(ByVal value As String)
                    SetValue("Declarant", value)
                End Set
            End Property

            Public Property ReturnNumber() As Integer
                Get
                    Return GetValue(Of Integer)("ReturnNumber")
                End Get
                Set(ByVal value As Integer)
                    SetValue("ReturnNumber", value)
                End Set
            End Property

            Public Property LineNumber() As Integer
                Get
                    Return GetValue(Of Integer)("LineNumber")
                End Get
                Set(ByVal value As Integer)
                    SetValue("LineNumber", value)
                End Set
            End Property

            Public Property ImportLineNumber() As Integer
                Get
                    Return GetValue(Of Integer)("ImportLineNumber")
                End Get
                Set(ByVal value As Integer)
                    SetValue("ImportLineNumber", value)
                End Set
            End Property

            ''' <summary>
            ''' ErrorField and ErrorValue hold text that ImportLogger has already turned into a
            ''' caption when it started with "~". They are empty rather than Nothing when no text
            ''' was given.
            ''' </summary>
            Public Property ErrorField() As String
                Get
                    Return GetValue(Of String)("ErrorField")
                End Get
                Set(ByVal value As String)
                    SetValue("ErrorField", value)
                End Set
            End Property

            Public Property ErrorValue() As String
                Get
                    Return GetValue(Of String)("ErrorValue")
                End Get
                Set(ByVal value As String)
                    SetValue("ErrorValue", value)
                End Set
            End Property

            ''' <summary>
            ''' Empty when the logger was given no reference; AnyError always passes an empty one.
            ''' </summary>
            Public Property Reference() As String
                Get
                    Return GetValue(Of String)("Reference")
                End Get
                Set(ByVal value As String)
                    SetValue("Reference", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
