' Holds proxy settings that cannot change after construction: an optional proxy address parsed
' into a Uri, plus credential strings, all exposed through read-only properties.
Namespace Inet
    
    Public Structure ProxyConfiguration

        Private _address As Uri
        Private _userName As String
        Private _password As String
        Private _domain As String

        Public Sub New(ByVal address As String, ByVal userName As String, ByVal password As String, ByVal domain As String)
            ' A null or empty address leaves Address as Nothing, and so does a malformed one after
            ' it goes to EH.Handler.Log, so callers must check Address before use.
            If (Not address Is Nothing AndAlso address.Length > 0) Then
                Try
                    Me._address = New Uri(address)
                Catch e As UriFormatException
                    EH.Handler.Log(e, address)
                Catch e As Exception
                    EH.Handler.Report(e, address)
                    ' Other exceptions are rethrown only when IsCritical returns true; otherwise
                    ' construction goes on without an address.
                    If EH.Handler.IsCritical(e) Then Throw
                End Try
            Else
                Me._address = Nothing
            End If
            ' Credentials are stored as given, even when the address is missing or failed to
            ' parse.
            Me._userName = userName
            Me._password = password
            Me._domain = domain
        End Sub

        Public ReadOnly Property Address() As Uri
            Get
                Return Me._address
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                Return Me._userName
            End Get
        End Property

        Public ReadOnly Property Password() As String
            Get
                Return Me._password
            End Get
        End Property

        Public ReadOnly Property Domain() As String
            Get
                Return Me._domain
            End Get
        End Property

    End Structure

End Namespace
