Imports Jalvedor.Database


Namespace IDEP.CacheObjects

    ''' <summary>
    ''' One currency row: code, description, rate and timestamp.
    ''' </summary>
    Public Class ExchangeRateCacheObject
        Private _currencyCode As String

        Public ReadOnly Property CurrencyCode() As String
            Get
                Return Me._currencyCode
            End Get
        End Property

        Private _description As String

        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

        Private _exchangeRate As Decimal

        Public ReadOnly Property ExchangeRate() As Decimal
            Get
                Return Me._exchangeRate
            End Get
        End Property

        Private _timestamp As Integer
        Public ReadOnly Property Timestamp() As Integer
            Get
                Return Me._timestamp
            End Get
        End Property

        '''<summary>
        '''Generate a new ExchangeRateCacheObject
        '''</summary>
        Public Shared Function CreateExchangeRateCacheObject(ByVal reader As PritalorDataReader) As Object
            Return New ExchangeRateCacheObject(reader)
        End Function

        Private Sub New(ByVal myReader As PritalorDataReader)
            ' Non-critical errors are reported and swallowed, leaving whichever fields were set
            ' before the failure. Critical ones are rethrown wrapped in AppException.
            Try
                Me._currencyCode = myReader.GetString(0)
                Me._description = myReader.GetString(1)

                'we test for 2 possible types here, first a null, then double,
                'if we add  other tests for decimals by using the myReader[] index, though this will
                'return an object, not just the results of a test as it has overloaded operators
                Dim o As Object = myReader(2)
                ' A missing or null rate is stored as zero.
                If o Is Nothing OrElse o Is Convert.DBNull Then
                    Me._exchangeRate = Decimal.Zero
                Else
                    If TypeOf o Is Double Then
                        ' DB2 driver on the server returns a Double column as a System.Double 
                        ' the JET driver does it differently
                        Me._exchangeRate = Convert.ToDecimal(myReader.GetDouble(2))
                    ElseIf TypeOf o Is Decimal Then
                        Me._exchangeRate = myReader.GetDecimal(2)
                    Else
                        ' Any other column type also gives a zero rate.
                        Me._exchangeRate = Decimal.Zero
                    End If
                End If

                Me._timestamp = myReader.GetInt32(3)
            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            End Try
        End Sub

    End Class
End Namespace
