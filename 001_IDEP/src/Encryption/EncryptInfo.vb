Namespace Encryption
    ''' <summary>
    ''' Being a Structure, this is copied whole on each assignment or ByVal pass, so setting a
    ''' property on a copy leaves the original's six strings unchanged; a fresh instance starts with
    ''' every field Nothing.
    ''' </summary>
    Public Structure EncryptInfo
        ''' <summary>
        ''' Each private field backs exactly one property below; no setter validates, so Nothing,
        ''' empty or any other string is stored as given.
        ''' </summary>
        Private _logFile As String
        Private _recipientId As String
        Private _pubRing As String
        Private _comments As String
        Private _dll As String
        Private _result As String

        Public Property LogFile() As String
            Get
                Return _logFile
            End Get
            Set(ByVal value As String)
                _logFile = value
            End Set
        End Property

        Public Property RecipientId() As String
            Get
                Return _recipientId
            End Get
            Set(ByVal value As String)
                _recipientId = value
            End Set
        End Property

        Public Property PubRing() As String
            Get
                Return _pubRing
            End Get
            Set(ByVal value As String)
                _pubRing = value
            End Set
        End Property

        Public Property Comments() As String
            Get
                Return _comments
            End Get
            Set(ByVal value As String)
                _comments = value
            End Set
        End Property

        Public Property Dll() As String
            Get
                Return _dll
            End Get
            Set(ByVal value As String)
                _dll = value
            End Set
        End Property

        ''' <summary>
        ''' As with the other properties, the getter returns whatever was last set on this copy, or
        ''' Nothing if never set.
        ''' </summary>
        Public Property Result() As String
            Get
                Return _result
            End Get
            Set(ByVal value As String)
                _result = value
            End Set
        End Property
    End Structure
End Namespace
