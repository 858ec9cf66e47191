' Holds one return row for a pick or search list. Four public factories all call one private
' constructor, each passing its own FactoryNumber. That number decides which column layout is read
' and which pick values are produced. The reference layout has period at 2 and flow at 3, while
' the copy, draft and output layouts have type at 2, flow at 3 and period at 4. Fields that a
' layout does not read keep their defaults: False, 0, Nothing or DateTime.MinValue.
Imports Caching
Imports Jalvedor.Database
Imports System.Globalization

Namespace IDEP.CacheObjects
    ''' <summary>
    ''' An item that will hold values that make regular use of
    ''' This one is really to do with the locally stored hashtable of values
    ''' for session information
    ''' </summary>
    Public Class ReturnsCacheObject
        Implements ICacheObject

#Region " Internal enumeration classes "
        ''' <summary>
        ''' Chosen once by the factory that creates the instance. It selects the column layout in
        ''' the constructor and the shape of GetPickValues.
        ''' </summary>
        Private Enum FactoryNumber
            ReferenceReturn = 0
            CopyReturn
            OutputReturn
            DraftReturn
        End Enum
#End Region

#Region " Constructors / factory methods "
        ''' <summary>
        ''' Each factory fixes the layout, so a reader must come from a query whose columns match
        ''' the factory it is passed to.
        ''' </summary>
        Public Shared Function ReferenceReturnFactory(ByVal reader As PritalorDataReader) As Object
            Return New ReturnsCacheObject(reader, ReturnsCacheObject.FactoryNumber.ReferenceReturn)
        End Function

        Public Shared Function CopyReturnFactory(ByVal reader As PritalorDataReader) As Object
            Return New ReturnsCacheObject(reader, ReturnsCacheObject.FactoryNumber.CopyReturn)
        End Function

        Public Shared Function OutputReturnFactory(ByVal reader As PritalorDataReader) As Object
            Return New ReturnsCacheObject(reader, ReturnsCacheObject.FactoryNumber.OutputReturn)
        End Function

        Public Shared Function DraftReturnFactory(ByVal reader As PritalorDataReader) As Object
            Return New ReturnsCacheObject(reader, ReturnsCacheObject.FactoryNumber.DraftReturn)
        End Function

        ''' <summary>
        ''' The id is stored before any column is read, so GetPickValues can later reproduce the
        ''' same layout choice.
        ''' </summary>
        Private Sub New(ByVal myReader As PritalorDataReader, ByVal factoryId As ReturnsCacheObject.FactoryNumber)
            Me._factoryId = factoryId
            With myReader
                Select Case factoryId
                    ' Reads 13 columns, 0 to 12. This is the only layout that fills category, euro
                    ' flag, totals and aggregated line count.
                    Case FactoryNumber.ReferenceReturn 'pickReturn and searchReturnNumber use same query (returnNumber only).
                        Me._returnNumber = .GetInt32(0)
                        Me._formattedNumber = .GetString(1)
                        Me._returnPeriod = .GetString(2)
                        Me._returnFlow = .GetString(3)
                        Me._returnCategory = .GetString(4)
                        Me._valuesInEuro = .GetBoolean(5)
                        Me._unitsTotal = .GetDecimal(6)
                        Me._netMassTotal = .GetDecimal(7)
                        Me._invoiceTotal = .GetDecimal(8)
                        Me._statisticalTotal = .GetDecimal(9)
                        Me._lineCount = .GetInt32(10)
                        Me._aggregatedLineCount = .GetInt32(11)
                        Me._returnType = .GetString(12)
                    ' Copy and draft share one 10-column layout that adds status flags, send date
                    ' and line count, but no totals.
                    Case FactoryNumber.CopyReturn, FactoryNumber.DraftReturn
                        Me._returnNumber = .GetInt32(0)
                        Me._formattedNumber = .GetString(1)
                        Me._returnType = .GetString(2)
                        Me._returnFlow = .GetString(3)
                        Me._returnPeriod = .GetString(4)
                        Me._isCorrect = .GetBoolean(5)
                        Me._isApproved = .GetBoolean(6)
                        Me._isSent = .GetBoolean(7)
                        ' Column 8 is read with GetDateTime into a non-nullable DateTime.
                        Me._sendDate = .GetDateTime(8)
                        Me._lineCount = .GetInt32(9)
                    ' Reads only number, formatted number, type, flow and period; every other
                    ' field keeps its default.
                    Case FactoryNumber.OutputReturn
                        Me._returnNumber = .GetInt32(0)
                        Me._formattedNumber = .GetString(1)
                        Me._returnType = .GetString(2)
                        Me._returnFlow = .GetString(3)
                        Me._returnPeriod = .GetString(4)
                End Select
            End With
        End Sub
#End Region

#Region " Properties "
        Private _returnNumber As Int32
        Public ReadOnly Property ReturnNumber() As Int32
            Get
                Return Me._returnNumber
            End Get
        End Property

        Private _formattedNumber As String
        Public ReadOnly Property FormattedNumber() As String
            Get
                Return Me._formattedNumber
            End Get
        End Property

        Private _returnPeriod As String
        Public ReadOnly Property ReturnPeriod() As String
            Get
                Return Me._returnPeriod
            End Get
        End Property

        Private _returnFlow As String
        Public ReadOnly Property ReturnFlow() As String
            Get
                Return Me._returnFlow
            End Get
        End Property

        Private _returnCategory As String
        Public ReadOnly Property ReturnCategory() As String
            Get
                Return Me._returnCategory
            End Get
        End Property

        Private _valuesInEuro As Boolean
        Public ReadOnly Property ValuesInEuro() As Boolean
            Get
                Return Me._valuesInEuro
            End Get
        End Property

        Private _unitsTotal As Decimal
        Public ReadOnly Property UnitsTotal() As Decimal
            Get
                Return Me._unitsTotal
            End Get
        End Property

        Private _netMassTotal As Decimal
        Public ReadOnly Property NetMassTotal() As Decimal
            Get
                Return Me._netMassTotal
            End Get
        End Property

        Private _invoiceTotal As Decimal
        Public ReadOnly Property InvoiceTotal() As Decimal
            Get
                Return Me._invoiceTotal
            End Get
        End Property

        Private _statisticalTotal As Decimal
        Public ReadOnly Property StatisticalTotal() As Decimal
            Get
                Return Me._statisticalTotal
            End Get
        End Property

        Private _lineCount As Int32
        Public ReadOnly Property LineCount() As Int32
            Get
                Return Me._lineCount
            End Get
        End Property

        Private _aggregatedLineCount As Int32
        Public ReadOnly Property AggregatedLineCount() As Int32
            Get
                Return Me._aggregatedLineCount
            End Get
        End Property

        ''' <summary>
        ''' Only the copy and draft layouts set this and the next three fields; for other layouts
        ''' they stay False or DateTime.MinValue.
        ''' </summary>
        Private _isCorrect As Boolean
        ''' <summary>
        ''' The return is correct (enables approval).
        ''' </summary>
        Public ReadOnly Property IsCorrect() As Boolean
            Get
                Return Me._isCorrect
            End Get
        End Property

        Private _isApproved As Boolean
        ''' <summary>
        ''' The content of the Return has been approved (disables editing).
        ''' </summary>
        Public ReadOnly Property IsApproved() As Boolean
            Get
                Return Me._isApproved
            End Get
        End Property

        Private _isSent As Boolean
        ''' <summary>
        ''' The return has been sent.
        ''' </summary>
        Public ReadOnly Property IsSent() As Boolean
            Get
                Return Me._isSent
            End Get
        End Property

        Private _sendDate As DateTime
        ''' <summary>
        ''' The date the return was sent.
        ''' </summary>
        Public ReadOnly Property SendDate() As DateTime
            Get
                Return Me._sendDate
            End Get
        End Property

        ''' <summary>
        ''' Set only by the constructor and never changed afterwards.
        ''' </summary>
        Private _factoryId As FactoryNumber
        ''' <summary>
        ''' Read by every layout, but from column 12 in the reference layout and column 2 in the
        ''' others.
        ''' </summary>
        Private _returnType As String

#End Region

#Region " ICacheObject "
        Public Function GetPickValues() As String() Implements ICacheObject.GetPickValues
            ' Branches on the same id as the constructor, so each case only uses fields that its
            ' layout actually filled.
            Select Case Me._factoryId
                Case FactoryNumber.ReferenceReturn
                    ' Five entries. Type and flow codes are turned into display text through
                    ' OverallContext lookups, and the period goes through
                    ' Formatters.FormatReturnPeriod. The totals and counts read for this layout
                    ' are not included.
                    Return New String() {Me._returnNumber.ToString(CultureInfo.InvariantCulture), Me._formattedNumber, _
                        Context.OverallContext.LookupReturnType(Me._returnType), Context.OverallContext.LookupReturnFlow(Me._returnFlow), Formatters.FormatReturnPeriod(Me._returnPeriod)}
                Case FactoryNumber.CopyReturn, FactoryNumber.DraftReturn
                    ' Ten entries: the same first five, then three localised yes/no flags, the
                    ' send date and the line count. In the date pattern, "/" and ":" are replaced
                    ' by the local culture's separators, giving a two-digit day and month, a
                    ' four-digit year and 24-hour time.
                    Return New String() {Me._returnNumber.ToString(CultureInfo.InvariantCulture), Me._formattedNumber, _
                        Context.OverallContext.LookupReturnType(Me._returnType), Context.OverallContext.LookupReturnFlow(Me._returnFlow), Formatters.FormatReturnPeriod(Me._returnPeriod), _
                        Localisation.Constants.YesNo(Me._isCorrect), Localisation.Constants.YesNo(Me._isApproved), Localisation.Constants.YesNo(Me._isSent), Me._sendDate.ToString("dd/MM/yyyy HH:mm", Culture.Settings.LocalCulture), Me._lineCount.ToString(CultureInfo.InvariantCulture)}
                ' Same five entries as the reference layout, built only from the fields the output
                ' layout reads.
                Case FactoryNumber.OutputReturn
                    Return New String() {Me._returnNumber.ToString(CultureInfo.InvariantCulture), Me._formattedNumber, _
                        Context.OverallContext.LookupReturnType(Me._returnType), Context.OverallContext.LookupReturnFlow(Me._returnFlow), Formatters.FormatReturnPeriod(Me._returnPeriod)}
            End Select
            ' Reached only if the id holds a value outside the enum's four members, which none of
            ' the four factories pass.
            Return Nothing
        End Function
#End Region

    End Class
End Namespace
