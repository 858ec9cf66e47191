' Holds the per-interchange state that the EDI generators read: envelope identifiers, sender and
' recipient, the declarant value in Psi, and the HeaderContext of the declaration being written.
' LineCount tracks the lines of the current message, while TotalLineCount accumulates across
' messages. Reset zeroes only the per-message count, so the running total keeps growing for the
' whole interchange. The default IsSent indexer forwards a field name to the header context's
' ThresholdCategory, so a generator can ask whether a field is reported without reaching into the
' context itself.
Imports IDEP.Context
Imports IDEP.Types

Namespace IDEP.Output.Edi

    Public Class DataPort

#Region " Infrastructural variables "

        '=========================================
        ' Variables
        '=========================================

        Private _interchangeId As String

        Private _timestamp As Date

        Private _recipient As String

        Private _sender As String

        Private _messageNumber As String

        Private _documentId As String

        Private _referenceNumber As String

        Private _errorMessage As String

        ''' <summary>
        ''' Per-message line count; it changes only through the LineCount setter or through Reset.
        ''' </summary>
        Private _lineCount As Integer

        ''' <summary>
        ''' Running total across messages. Only the difference applied in the LineCount setter moves
        ''' it, and Reset does not, so it keeps what earlier messages contributed.
        ''' </summary>
        Private _totalLineCount As Int32

        Private _messageCount As Integer

#End Region

        Private _psi As String

        ''' <summary>
        ''' Starts as a fresh context, so IsSent and the generators have an object to read before a
        ''' caller assigns one.
        ''' </summary>
        Private _headerContext As HeaderContext = New HeaderContext

        ''' <summary>
        ''' Exposed read-only: callers cannot replace the list, but they can add or remove items
        ''' through Psis.
        ''' </summary>
        Private ReadOnly _psis As New ArrayList

        Private _IsIntrastat As Boolean

        ''' <summary>
        ''' Writes the field directly and bypasses the LineCount setter, so TotalLineCount is left
        ''' as it was. For example, after a message of 5 lines, Reset followed by LineCount = 3
        ''' takes the total from 5 to 8.
        ''' </summary>
        Public Sub Reset()
            _lineCount = 0
        End Sub

        Public ReadOnly Property TotalLineCount() As Int32
            Get
                Return _totalLineCount
            End Get
        End Property

        Public Property MessageCount() As Int32
            Get
                Return Me._messageCount
            End Get
            Set(ByVal value As Integer)
                Me._messageCount = value
            End Set
        End Property

        Public Property InterchangeId() As String
            Get
                Return _interchangeId
            End Get
            Set(ByVal value As String)
                _interchangeId = value
            End Set
        End Property

        Public Property Timestamp() As Date
            Get
                Return _timestamp
            End Get
            Set(ByVal value As Date)
                _timestamp = value
            End Set
        End Property

        Public Property Recipient() As String
            Get
                Return _recipient
            End Get
            Set(ByVal value As String)
                _recipient = value
            End Set
        End Property

        Public Property Sender() As String
            Get
                Return _sender
            End Get
            Set(ByVal value As String)
                _sender = value
            End Set
        End Property

        Public Property MessageNumber() As String
            Get
                Return _messageNumber
            End Get
            Set(ByVal value As String)
                _messageNumber = value
            End Set
        End Property

        Public Property DocumentId() As String
            Get
                Return _documentId
            End Get
            Set(ByVal value As String)
                _documentId = value
            End Set
        End Property

        Public Property ReferenceNumber() As String
            Get
                Return _referenceNumber
            End Get
            Set(ByVal value As String)
                _referenceNumber = value
            End Set
        End Property

        Public Property ErrorMessage() As String
            Get
                Return _errorMessage
            End Get
            Set(ByVal value As String)
                _errorMessage = value
            End Set
        End Property

        Public Property LineCount() As Integer
            Get
                Return _lineCount
            End Get
            Set(value As Integer)
                ' Adds the change rather than the new value, so repeated assignments within one
                ' message count each line once. Setting 3 and then 5 raises the total by 5, not 8,
                ' and lowering a value subtracts the difference.
                _totalLineCount += (value - _lineCount)
                _lineCount = value
            End Set
        End Property

        Public Property Psi() As String
            Get
                Return _psi
            End Get
            Set(ByVal value As String)
                _psi = value
            End Set
        End Property

        Public ReadOnly Property Psis() As ArrayList
            Get
                Return _psis
            End Get
        End Property

        ''' <summary>
        ''' Default indexer, so a call such as dataPort("StatisticalValue") works. HeaderContext and
        ''' its ThresholdCategory must both be non-null, because the call dereferences each of them.
        ''' </summary>
        Default Public ReadOnly Property IsSent(ByVal fieldName As String) As Boolean
            Get
                Return _headerContext.ThresholdCategory.IsSent(fieldName)
            End Get
        End Property

        Public ReadOnly Property IsIntrastat() As Boolean
            Get
                Return _IsIntrastat
            End Get
        End Property

        ''' <summary>
        ''' IsSent reads this field on every call, so replacing the context also changes the answers
        ''' the indexer gives.
        ''' </summary>
        Public Property HeaderContext() As HeaderContext
            Get
                Return _headerContext
            End Get
            Set(ByVal value As HeaderContext)
                _headerContext = value
            End Set
        End Property

    End Class

End Namespace
