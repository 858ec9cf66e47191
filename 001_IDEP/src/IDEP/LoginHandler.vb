Namespace IDEP

    ''' <summary>
    ''' Checks a user id and password against the users file (Users.xml in the base folder),
    ''' which is read once, when the handler is made. Without that file the only user is the
    ''' built-in IDEP user, a super user without password. User ids and passwords are compared
    ''' without regard to case (the login form upper-cases what is typed).
    ''' </summary>
    Public Class LoginHandler
        Implements IDisposable

        ''' <summary>
        ''' The states from Correct on let the user in.
        ''' </summary>
        Public Enum State
            IncorrectUser
            IncorrectPassword
            ''' <summary>
            ''' Shorter than the user's password: still being typed.
            ''' </summary>
            PasswordTooShort
            PasswordHasLeadingApostrophe
            Correct
            CorrectNoPasswordRequired
        End Enum

        Private _users As Schemas.Users
        Private _superUser As Boolean
        Private _consultOnly As Boolean

        Public Sub New()
            _users = New Schemas.Users
            _users.Locale = Globalization.CultureInfo.InvariantCulture
            Dim file As String = Deployment.Deploy(Deployment.UsersInfo)
            If IO.File.Exists(file) Then
                ' Shared reading, as the users list may hold the file open.
                Using stream As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    _users.ReadXml(stream)
                End Using
            Else
                _users.Users.AddUsersRow(Context.User.Idep, Encryption.Utility.EncryptPassword(String.Empty), Context.User.Idep, String.Empty, String.Empty, String.Empty, True, False)
            End If
        End Sub

        ''' <summary>
        ''' The rights of the user last found correct.
        ''' </summary>
        Public ReadOnly Property SuperUser() As Boolean
            Get
                Return _superUser
            End Get
        End Property

        Public ReadOnly Property ConsultOnly() As Boolean
            Get
                Return _consultOnly
            End Get
        End Property

        Public Function UserPassIsCorrect(ByVal user As String, ByVal password As String) As State
            If user Is Nothing OrElse user.Length = 0 Then Return State.IncorrectUser
            If password Is Nothing Then password = String.Empty

            Dim found As Schemas.Users.UsersRow = Nothing
            For Each row As Schemas.Users.UsersRow In _users.Users
                If String.Compare(row.User, user.Trim(), True, Globalization.CultureInfo.InvariantCulture) = 0 Then
                    found = row
                    Exit For
                End If
            Next
            If found Is Nothing Then Return State.IncorrectUser

            Dim stored As String = Encryption.Utility.DecryptPassword(found.Password)
            Dim result As State
            If stored Is Nothing OrElse stored.Length = 0 Then
                result = State.CorrectNoPasswordRequired
            ElseIf password.StartsWith("'") Then
                result = State.PasswordHasLeadingApostrophe
            ElseIf String.Compare(stored, password, True, Globalization.CultureInfo.InvariantCulture) = 0 Then
                result = State.Correct
            ElseIf password.Length < stored.Length Then
                result = State.PasswordTooShort
            Else
                result = State.IncorrectPassword
            End If

            If result >= State.Correct Then
                _superUser = found.SuperUser
                _consultOnly = found.ConsultOnly
            End If
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _users IsNot Nothing Then
                _users.Dispose()
                _users = Nothing
            End If
        End Sub

    End Class

End Namespace
