Namespace IDEP.Schemas

    ''' <summary>
    ''' The rows of a printed report, one per grouping value and return.
    ''' </summary>
    Public Class ReportDataSet
        Inherits DataSet

        ''' <summary>
        ''' The set's only table, created with the set and added to Tables in the constructor; the
        ''' Report property hands out this same instance.
        ''' </summary>
        Private ReadOnly _report As New ReportDataTable

        ''' <summary>
        ''' Naming the set and adding the table here means every new ReportDataSet starts with the
        ''' Report table and no other table.
        ''' </summary>
        Public Sub New()
            DataSetName = "ReportDataSet"
            Tables.Add(_report)
        End Sub

        Public ReadOnly Property Report() As ReportDataTable
            Get
                Return _report
            End Get
        End Property

        ''' <summary>
        ''' A typed table over the generic base: it fixes the table name and the columns, and each
        ''' method passes the base's row creation, adding or lookup through as a ReportRow.
        ''' </summary>
        Public Class ReportDataTable
            Inherits Jalvedor.Database.TypedTable(Of ReportRow)

            Public Sub New()
                ' After the table name the arguments come in name and type pairs, ten columns in
                ' all. The names are the same strings the ReportRow properties read and write, so
                ' renaming a column means changing both.
                MyBase.New("Report", "Value", GetType(String), "ReturnNumber", GetType(Integer), "ReturnPeriod", GetType(String), "InvoiceValue", GetType(Decimal), "StatisticalValue", GetType(Decimal), "NetMass", GetType(Decimal), "SupplementaryUnits", GetType(Decimal), "Price1", GetType(Decimal), "Price2", GetType(Decimal), "UnitQualifier", GetType(String))
                ' Value and ReturnNumber together are the key columns, one grouping value with one
                ' return. FindByValueReturnNumber looks rows up by these two in this order.
                SetKey("Value", "ReturnNumber")
            End Sub

            Public Function NewReportRow() As ReportRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' The parameters follow the column order declared in the constructor, from Value to
            ''' UnitQualifier. A new column has to go into both lists at the same position.
            ''' </summary>
            Public Function AddReportRow(ByVal theValue As String, ByVal returnNumber As Integer, ByVal returnPeriod As String, ByVal invoiceValue As Decimal, ByVal statisticalValue As Decimal, ByVal netMass As Decimal, ByVal supplementaryUnits As Decimal, ByVal price1 As Decimal, ByVal price2 As Decimal, ByVal unitQualifier As String) As ReportRow
                Return AddTypedRow(theValue, returnNumber, returnPeriod, invoiceValue, statisticalValue, netMass, supplementaryUnits, price1, price2, unitQualifier)
            End Function

            Public Function FindByValueReturnNumber(ByVal theValue As String, ByVal returnNumber As Integer) As ReportRow
                ' The key values are given in the order SetKey names them: the grouping value
                ' first, then the return number.
                Return FindTyped(theValue, returnNumber)
            End Function

        End Class

        Public Class ReportRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' Friend keeps row construction inside the assembly. Rows come from the table, and
            ''' System.Data hands the DataRowBuilder to a row's constructor when the table creates
            ''' it.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Each property reads and writes its column by the name string given in the table's
            ''' constructor, through the base's typed GetValue and SetValue. Value is the first half
            ''' of the key.
            ''' </summary>
            Public Property Value() As String
                Get
                    Return GetValue(Of String)("Value")
                End Get
                Set(ByVal value As String)
                    SetValue("Value", value)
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

            ''' <summary>
            ''' InvoiceValue, StatisticalValue, NetMass, SupplementaryUnits, Price1 and Price2 are
            ''' declared Decimal, which matches the GetValue(Of Decimal) reads.
            ''' </summary>
            Public Property InvoiceValue() As Decimal
                Get
                    Return GetValue(Of Decimal)("InvoiceValue")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("InvoiceValue", value)
                End Set
            End Property

            Public Property StatisticalValue() As Decimal
                Get
                    Return GetValue(Of Decimal)("StatisticalValue")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("StatisticalValue", value)
                End Set
            End Property

            Public Property NetMass() As Decimal
                Get
                    Return GetValue(Of Decimal)("NetMass")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("NetMass", value)
                End Set
            End Property

            Public Property SupplementaryUnits() As Decimal
                Get
                    Return GetValue(Of Decimal)("SupplementaryUnits")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("SupplementaryUnits", value)
                End Set
            End Property

            Public Property Price1() As Decimal
                Get
                    Return GetValue(Of Decimal)("Price1")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("Price1", value)
                End Set
            End Property

            Public Property Price2() As Decimal
                Get
                    Return GetValue(Of Decimal)("Price2")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("Price2", value)
                End Set
            End Property

            Public Property UnitQualifier() As String
                Get
                    Return GetValue(Of String)("UnitQualifier")
                End Get
                Set(ByVal value As String)
                    SetValue("UnitQualifier", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
