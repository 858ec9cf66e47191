' Represents a user as an id plus a permission kind, from which superuser and edit rights are
' derived.
Namespace IDEP.Context
Public NotInheritable Class User
    Private _id As String
    Private _kind As Kind

    Public Const Idep As String = "IDEP"

    Private Sub New(ByVal id As String)
        _id = id
        If (String.Compare(_id, Idep, True, Globalization.CultureInfo.InvariantCulture) = 0) Then
            _kind = Kind.SuperUser
        End If
    End Sub

    Public Sub New(ByVal id As String, ByVal userKind As Kind)
        Me.New(id)
        ' This runs after the private constructor, so userKind replaces any kind set there.
        _kind = userKind
    End Sub

    Public Enum Kind
        NormalUser
        ReadOnlyUser
        SuperUser
    End Enum

    Public ReadOnly Property Id() As String
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property IsSuperUser() As Boolean
        Get
            Return (_kind = Kind.SuperUser)
        End Get
    End Property

    Public ReadOnly Property EditAllowed() As Boolean
        Get
            ' ReadOnlyUser is the only kind for which editing is refused.
            Return (_kind = Kind.SuperUser Or _kind = Kind.NormalUser)
        End Get
    End Property

End Class
End Namespace
