' Builds a read-only snapshot of a declarant's settings from one row of a PritalorDataReader. Only
' the shared factory can create instances, by calling the private reader constructor. That
' constructor reads fixed column ordinals, so the query feeding it must return its columns in
' exactly that order. While loading, it decrypts the authentication code and converts the two
' category columns to ReturnCategory values. The factory returns the new instance typed as Object.
Imports Jalvedor.Database
Imports IDEP.Types

Namespace IDEP.CacheObjects

    ''' <summary>
    ''' An item that will hold values that make regular use of
    ''' This one is really to do with the locally stored hashtable of values
    ''' for session information
    ''' </summary>
    Public Class DeclarantsCacheObject

        ''' <summary>
        ''' These fields are assigned once, in the reader constructor, and no member changes them
        ''' afterwards.
        ''' </summary>
        Private _declarant As String
        Private _organisation As String
        Private _streetAddress As String
        Private _postcode As String
        Private _postalDistrict As String
        Private _contactPerson As String
        Private _contactPhone As String
        Private _contactFax As String
        Private _contactEmail As String
        Private _recipient As String
        Private _recipientReference As String
        Private _agreementId As String
        Private _authenticationCode As String
        Private _categoryArrival As ReturnCategory
        Private _categoryDispatch As ReturnCategory
        Private _viesEnabled As Boolean
        Private _etsEnabled As Boolean
        Private _checked As Boolean
        'deprecated
        Private _defaultNationalRegion As String
        ''' <summary>
        ''' Kept as Long even though the reader supplies it as a decimal column; the conversion
        ''' happens in the constructor.
        ''' </summary>
        Private _lastReturnNumber As Long
        Private _quarterlyDeclarations As Boolean
        ''' <summary>
        ''' The two totals are copied as decimals with no rounding or conversion.
        ''' </summary>
        Private _totalArrival As Decimal
        Private _totalDispatch As Decimal

        Public ReadOnly Property Declarant() As String
            Get
                Return Me._declarant
            End Get
        End Property

        Public ReadOnly Property Organisation() As String
            Get
                Return Me._organisation
            End Get
        End Property

        Public ReadOnly Property StreetAddress() As String
            Get
                Return Me._streetAddress
            End Get
        End Property

        Public ReadOnly Property Postcode() As String
            Get
                Return Me._postcode
            End Get
        End Property

        Public ReadOnly Property PostalDistrict() As String
            Get
                Return Me._postalDistrict
            End Get
        End Property

        Public ReadOnly Property ContactPerson() As String
            Get
                Return Me._contactPerson
            End Get
        End Property

        Public ReadOnly Property ContactPhone() As String
            Get
                Return Me._contactPhone
            End Get
        End Property

        Public ReadOnly Property ContactFax() As String
            Get
                Return Me._contactFax
            End Get
        End Property

        Public ReadOnly Property ContactEmail() As String
            Get
                Return Me._contactEmail
            End Get
        End Property

        Public ReadOnly Property Recipient() As String
            Get
                Return Me._recipient
            End Get
        End Property

        Public ReadOnly Property RecipientReference() As String
            Get
                Return Me._recipientReference
            End Get
        End Property

        Public ReadOnly Property AgreementId() As String
            Get
                Return Me._agreementId
            End Get
        End Property

        Public ReadOnly Property AuthenticationCode() As String
            Get
                Return Me._authenticationCode
            End Get
        End Property

        Public ReadOnly Property CategoryArrival() As ReturnCategory
            Get
                Return Me._categoryArrival
            End Get
        End Property

        Public ReadOnly Property CategoryDispatch() As ReturnCategory
            Get
                Return Me._categoryDispatch
            End Get
        End Property

        Public ReadOnly Property ViesEnabled() As Boolean
            Get
                Return Me._viesEnabled
            End Get
        End Property

        Public ReadOnly Property EtsEnabled() As Boolean
            Get
                Return Me._etsEnabled
            End Get
        End Property

        Public ReadOnly Property Checked() As Boolean
            Get
                Return Me._checked
            End Get
        End Property

        ''' <summary>
        ''' Not used.
        ''' </summary>
        Public ReadOnly Property DefaultNationalRegion() As String
            Get
                Return Me._defaultNationalRegion
            End Get
        End Property

        Public ReadOnly Property LastReturnNumber() As Long
            Get
                Return Me._lastReturnNumber
            End Get
        End Property

        ''' <summary>
        ''' No longer used
        ''' </summary>
        Public ReadOnly Property QuarterlyDeclarations() As Boolean
            Get
                Return Me._quarterlyDeclarations
            End Get
        End Property

        Public ReadOnly Property TotalArrival() As Decimal
            Get
                Return Me._totalArrival
            End Get
        End Property

        Public ReadOnly Property TotalDispatch() As Decimal
            Get
                Return Me._totalDispatch
            End Get
        End Property

        '''<summary>
        '''Generate a new DeclarantsCacheObject
        '''</summary>
        Public Shared Function CreateDeclarantsCacheObject(ByVal reader As PritalorDataReader) As Object
            ' Wraps the private constructor so callers pass a positioned reader and receive the
            ' instance typed as Object.
            Return New DeclarantsCacheObject(reader)
        End Function

        ''' <summary>
        ''' Keeping the parameterless constructor private means an instance can only come from a
        ''' reader row.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row. Each ordinal below is tied to the
        ''' query's column order, so adding or moving a column in the query shifts every later
        ''' field.
        ''' </summary>
        Private Sub New(ByVal myReader As PritalorDataReader)
            With myReader
                Me._declarant = .GetString(0)
                Me._organisation = .GetString(1)
                Me._streetAddress = .GetString(2)
                Me._postcode = .GetString(3)
                Me._postalDistrict = .GetString(4)
                Me._contactPerson = .GetString(5)
                Me._contactPhone = .GetString(6)
                Me._contactFax = .GetString(7)
                Me._contactEmail = .GetString(8)
                Me._recipient = .GetString(9)
                Me._recipientReference = .GetString(10)
                Me._agreementId = .GetString(11)
                ' Column 12 is passed through Encryption.Utility.DecryptPassword, so
                ' AuthenticationCode exposes the decrypted result rather than the stored text.
                Me._authenticationCode = Encryption.Utility.DecryptPassword(.GetString(12))
                ' Both category columns are stored as text and turned into ReturnCategory values
                ' by TypeConverter at load time.
                Me._categoryArrival = TypeConverter.ToReturnCategory(.GetString(13))
                Me._categoryDispatch = TypeConverter.ToReturnCategory(.GetString(14))
                Me._checked = .GetBoolean(15)
                Me._defaultNationalRegion = .GetString(16)
                ' CLng rounds to the nearest whole number with ties going to the even value, so
                ' 12.5 becomes 12 and 13.5 becomes 14 rather than being truncated.
                Me._lastReturnNumber = CLng(.GetDecimal(17))
                Me._quarterlyDeclarations = .GetBoolean(18)
                Me._totalArrival = .GetDecimal(19)
                Me._totalDispatch = .GetDecimal(20)
                ' Ordinal 21 is never read; the flags come from columns 22 and 23. The query
                ' therefore still needs some column at position 21 to keep these ordinals aligned.
                Me._viesEnabled = .GetBoolean(22)
                Me._etsEnabled = .GetBoolean(23)
            End With
        End Sub

    End Class
End Namespace
