Namespace IDEP.Schemas

    ''' <summary>
    ''' The downloaded exchange rates (Rates.xml): table bd with a rate per currency and period, and
    ''' Properties with the date of the last change.
    ''' </summary>
    Public Class Rates
        Inherits DataSet

        ''' <summary>
        ''' Both tables are created with the data set and added to Tables in the constructor, bd
        ''' first, then Properties.
        ''' </summary>
        Private ReadOnly _bd As New RatesDataTable
        Private ReadOnly _properties As New PropertiesDataTable

        Public Sub New()
            ' DataSet uses DataSetName as the root element name of its XML.
            DataSetName = "Rates"
            Tables.Add(_bd)
            Tables.Add(_properties)
        End Sub

        ''' <summary>
        ''' bd is both the property name and the table name given to the table constructor, and
        ''' DataSet names each row's XML element after its table.
        ''' </summary>
        Public ReadOnly Property bd() As RatesDataTable
            Get
                Return _bd
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertiesDataTable
            Get
                Return _properties
            End Get
        End Property

        Public Class RatesDataTable
            Inherits Jalvedor.Database.TypedTable(Of RatesRow)

            Public Sub New()
                ' After the table name come column name and type pairs: the currency code as
                ' String, the return period as Date and the rate as Decimal.
                MyBase.New("bd", "CurrencyCode", GetType(String), "ReturnPeriod", GetType(Date), "ExchangeRate", GetType(Decimal))
                ' The key pairs currency with period. FindByCurrencyCodeReturnPeriod passes its
                ' two values in this same order, currency first.
                SetKey("CurrencyCode", "ReturnPeriod")
            End Sub

            Public Function NewRatesRow() As RatesRow
                Return NewTypedRow()
            End Function

            Public Function AddRatesRow(ByVal currencyCode As String, ByVal returnPeriod As Date, ByVal exchangeRate As Decimal) As RatesRow
                ' Values follow the column order of the constructor: currency, period, rate.
                Return AddTypedRow(currencyCode, returnPeriod, exchangeRate)
            End Function

            Public Function FindByCurrencyCodeReturnPeriod(ByVal currencyCode As String, ByVal returnPeriod As Date) As RatesRow
                ' Both parts of the key are needed, and FindTyped gets them in the order given to
                ' SetKey.
                Return FindTyped(currencyCode, returnPeriod)
            End Function

        End Class

        Public Class RatesRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' The constructor is Friend, so rows come from the table's NewRatesRow or AddRatesRow.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property CurrencyCode() As String
                Get
                    Return GetValue(Of String)("CurrencyCode")
                End Get
                Set(ByVal value As String)
                    SetValue("CurrencyCode", value)
                End Set
            End Property

            ''' <summary>
            ''' The period is stored as a full Date, so a lookup by FindByCurrencyCodeReturnPeriod
            ''' matches only when it passes the same Date value the row holds.
            ''' </summary>
            Public Property ReturnPeriod() As Date
                Get
                    Return GetValue(Of Date)("ReturnPeriod")
                End Get
                Set(ByVal value As Date)
                    SetValue("ReturnPeriod", value)
                End Set
            End Property

            ''' <summary>
            ''' The rate is a Decimal, so it keeps its decimal digits without binary floating-point
            ''' rounding.
            ''' </summary>
            Public Property ExchangeRate() As Decimal
                Get
                    Return GetValue(Of Decimal)("ExchangeRate")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("ExchangeRate", value)
                End Set
            End Property

        End Class

        Public Class PropertiesDataTable
            Inherits Jalvedor.Database.TypedTable(Of PropertiesRow)

            Public Sub New()
                ' This table has the single ChangeDate column and no key, and nothing in this
                ' class limits it to one row.
                MyBase.New("Properties", "ChangeDate", GetType(Date))
            End Sub

            Public Function NewPropertiesRow() As PropertiesRow
                Return NewTypedRow()
            End Function

            Public Function AddPropertiesRow(ByVal changeDate As Date) As PropertiesRow
                Return AddTypedRow(changeDate)
            End Function

        End Class

        Public Class PropertiesRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Reads and writes the ChangeDate column by name through GetValue and SetValue, so the
            ''' string must match the column name in the table constructor.
            ''' </summary>
            Public Property ChangeDate() As Date
                Get
                    Return GetValue(Of Date)("ChangeDate")
                End Get
                Set(ByVal value As Date)
                    SetValue("ChangeDate", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
