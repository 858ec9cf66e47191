' Abstract base for a details record that adds to InfluenceGroup a declarant reference, return and
' line numbers, header and PSI contexts, change audit data, an aggregation flag and a check
' result. The check result lives in an ErrorInfo structure held in a field. The CheckType
' properties and the default indexer read and write through that field. ForcedInvalid feeds the
' inherited HasChanges flag, and Dispose drops the context references before the base class
' disposes. Subclasses supply the record type and may override ClearPrivates.
Imports IDEP.Common.Constants
Imports IDEP.Common.Enums
Imports IDEP.Common.Interfaces
Imports IDEP.Common.Records
Imports Configuration
Imports Database
Imports IDEP.Context
Imports Validation


Namespace IDEP.FieldSets
    Public MustInherit Class DetailsRecord
        Inherits InfluenceGroup


        ''' <summary>
        ''' The contexts and the aggregated flag are fixed here, since none of them has a setter.
        ''' The new ErrorInfo starts with ErrorType Undefined and Values Nothing.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal headerContext As HeaderContext, ByVal psiContext As PsiContext, ByVal aggregated As Boolean)
            MyBase.New(name)
            _headerContext = headerContext
            _psiContext = psiContext
            _Aggregated = aggregated
            _additionalInfo = New ErrorInfo
        End Sub
        ''' <summary>
        ''' Left empty so that only subclasses holding private state need to override it.
        ''' </summary>
        Public Overridable Sub ClearPrivates()
            ' Do nothing
        End Sub
        Public MustOverride ReadOnly Property DetailsRecordType() As DetailsRecordType
        Private _declarantReference As TextField
        Public ReadOnly Property Ref() As String
            Get
                ' Returns Nothing while no reference field has been assigned, instead of failing
                ' on a missing field.
                Return If(_declarantReference Is Nothing, Nothing, _declarantReference.Value)
            End Get
        End Property
        Public Property DeclarantReference() As TextField
            Get
                Return _declarantReference
            End Get
            Protected Set(ByVal value As TextField)
                _declarantReference = value
            End Set
        End Property
        ''' <summary>
        ''' Clears the field's contents but keeps the same TextField instance, and does nothing when
        ''' no field has been assigned.
        ''' </summary>
        Public Sub ClearDeclarantReference()
            If _declarantReference IsNot Nothing Then
                _declarantReference.Clear()
            End If
        End Sub
        Private _ReturnNumber As Integer
        Public Property ReturnNumber() As Integer
            Get
                Return _ReturnNumber
            End Get
            Set(ByVal value As Integer)
                _ReturnNumber = value
            End Set
        End Property
        Private _LineNumber As Integer
        Public Property LineNumber() As Integer
            Get
                Return _LineNumber
            End Get
            Set(ByVal value As Integer)
                _LineNumber = value
            End Set
        End Property
        Private _headerContext As HeaderContext
        Public ReadOnly Property HeaderContext() As HeaderContext
            Get
                Return _headerContext
            End Get
        End Property
        Private _psiContext As PsiContext
        Public ReadOnly Property PsiContext() As PsiContext
            Get
                Return _psiContext
            End Get
        End Property
        Private _changeDate As DateTime
        Public Property ChangeDate() As DateTime
            Get
                Return _changeDate
            End Get
            Protected Set(ByVal value As DateTime)
                _changeDate = value
            End Set
        End Property
        Private _changeUser As String
        Public Property ChangeUser() As String
            Get
                Return _changeUser
            End Get
            Protected Set(ByVal value As String)
                _changeUser = value
            End Set
        End Property
        Private _Aggregated As Boolean
        Public ReadOnly Property Aggregated() As Boolean
            Get
                Return _Aggregated
            End Get
        End Property
        Private _aggregatedLineNumber As Integer
        Public Property AggregatedLineNumber() As Integer
            Get
                Return _aggregatedLineNumber
            End Get
            Protected Set(ByVal value As Integer)
                _aggregatedLineNumber = value
            End Set
        End Property
        ''' <summary>
        ''' ErrorInfo is a structure, so AdditionalInfo hands out a copy and changes made to that
        ''' copy are not stored. The setters below change the field itself, so they are the way to
        ''' update the check result.
        ''' </summary>
        Private _additionalInfo As ErrorInfo
        Public ReadOnly Property AdditionalInfo() As ErrorInfo
            Get
                Return _additionalInfo
            End Get
        End Property
        Public Property CheckTypeCode() As CheckType
            Get
                Return _additionalInfo.ErrorType
            End Get
            Set(ByVal value As CheckType)
                _additionalInfo.ErrorType = value
            End Set
        End Property
        ''' <summary>
        ''' As the default property, record(0) reads the first check value. It fails when Values was
        ''' never set or when index is outside the array.
        ''' </summary>
        Default Public ReadOnly Property CheckTypeValue(ByVal index As Integer) As Object
            Get
                Return _additionalInfo.Values(index)
            End Get
        End Property
        Public Property CheckTypeValues() As Object()
            Get
                Return _additionalInfo.Values
            End Get
            Set(ByVal value As Object())
                _additionalInfo.Values = value
            End Set
        End Property
        ''' <summary>
        ''' Only the type is reset, and Values keeps its earlier contents.
        ''' </summary>
        Public Sub ResetError()
            _additionalInfo.ErrorType = CheckType.Undefined
        End Sub
        Private _forcedInvalid As Boolean
        Public Property ForcedInvalid() As Boolean
            Get
                Return _forcedInvalid
            End Get
            Set(ByVal value As Boolean)
                ' HasChanges is only ever raised here, never cleared. For example, with HasChanges
                ' False and the flag False, setting True makes HasChanges True. Setting the same
                ' value again leaves HasChanges unchanged.
                If Not HasChanges Then
                    HasChanges = _forcedInvalid <> value
                End If
                _forcedInvalid = value
            End Set
        End Property
        ''' <summary>
        ''' Writes the field directly and bypasses the setter, so HasChanges is not touched.
        ''' </summary>
        Protected Sub ResetForcedInvalid()
            _forcedInvalid = False
        End Sub

        ''' <summary>
        ''' The context references are released only on managed disposal, and the base Dispose runs
        ''' last in both cases.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _headerContext = Nothing
                _psiContext = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Undefined is the zero value, so it is the default for a new ErrorInfo and the value
        ''' ResetError restores.
        ''' </summary>
        Public Enum CheckType
            Undefined
            MinUnitValue
            MaxUnitValue
            MinNetMassValue
            MaxNetMassValue
            MinUnitNetMass
            MaxUnitNetMass
            InvoiceVsStatistical
            NewTransactionCodes
            MaxValueExceeded
            Cn8ChapterNotLoaded
            Warning9945NoTA
            Warning9945CN8
            NegativeRequired
            PositiveRequired
            NotOftenUsedCountry
        End Enum
        Public Structure ErrorInfo
            Public Sub New(ByVal checkType As CheckType)
                ' Calling the parameterless constructor first zeroes every member, which leaves
                ' Values as Nothing.
                Me.New()
                Me.ErrorType = checkType
            End Sub
            Public Property ErrorType() As CheckType
            Public Property Values() As Object()
        End Structure
    End Class

End Namespace
