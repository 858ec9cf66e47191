' Binds one row of the Users table to a set of validated fields. OnLoadDataRow copies the row into
' the fields, decrypting the password and reading the default PSI from a local setting keyed by
' user id. OnSaveDataRow writes the fields back the same way, encrypting the password. Loading
' also decides which fields stay editable, based on the current user's rights. The nested valUser
' validator relies on the table and original id captured during loading, so a row must be loaded
' before the id is validated.
Namespace IDEP.FieldSets

Public Class UserRecord
        Inherits Validation.InfluenceGroup

#Region " Declarations "

        '--- Fields ---

        Private _user As Validation.TextField
        Private _password As Validation.TextField
        Private _userName As Validation.TextField
        Private _contact As Validation.TextField
        Private _department As Validation.TextField
        Private _userFunction As Validation.TextField
        Private _superUser As Validation.BooleanField
        Private _isConsultOnly As Validation.BooleanField
        Private _defaultPsi As Validation.EnumField

#End Region

        ''' <summary>
        ''' The table the loaded row belongs to. It is captured in OnLoadDataRow so that valUser can
        ''' look up other users by id.
        ''' </summary>
        Private _userTable As Schemas.Users.UsersDataTable
        ''' <summary>
        ''' The id as it was when the row was loaded. It stays Nothing for a row with a null User
        ''' column.
        ''' </summary>
        Private _originalUser As String

#Region " Constructor & Destructor "

        ''' <summary>
        ''' Registers under the Constants.User group name, then builds the fields and the
        ''' default-PSI pick list. The fields exist only after SetupFields has run.
        ''' </summary>
        Public Sub New()

            ' Create base class
            MyBase.New(Constants.User)

            ' Create UI elements
            SetupFields()

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            Try
                ' Clears and releases the pick list built in SetupFields only when disposing
                ' managed state. The base Dispose runs in Finally, so it still happens if clearing
                ' throws.
                If disposing AndAlso (_defaultPsi IsNot Nothing) AndAlso (_defaultPsi.PickList IsNot Nothing) Then
                    _defaultPsi.PickList.Clear()
                    _defaultPsi.PickList = Nothing
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try

        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property User() As Validation.TextField
            Get
                Return _user
            End Get
        End Property

        Public ReadOnly Property Password() As Validation.TextField
            Get
                Return _password
            End Get
        End Property

        Public ReadOnly Property UserName() As Validation.TextField
            Get
                Return _userName
            End Get
        End Property

        Public ReadOnly Property Contact() As Validation.TextField
            Get
                Return _contact
            End Get
        End Property

        Public ReadOnly Property Department() As Validation.TextField
            Get
                Return _department
            End Get
        End Property

        Public ReadOnly Property UserFunction() As Validation.TextField
            Get
                Return _userFunction
            End Get
        End Property

        Public ReadOnly Property SuperUser() As Validation.BooleanField
            Get
                Return _superUser
            End Get
        End Property

        Public ReadOnly Property IsConsultOnly() As Validation.BooleanField
            Get
                Return _isConsultOnly
            End Get
        End Property

        Public ReadOnly Property DefaultPsi() As Validation.EnumField
            Get
                Return _defaultPsi
            End Get
        End Property

#End Region

        Protected Overrides Function OnLoadDataRow(ByVal row As System.Data.DataRow) As Boolean

            Dim r As Schemas.Users.UsersRow = CType(row, Schemas.Users.UsersRow)
            _userTable = CType(r.Table, Schemas.Users.UsersDataTable)

            ' A null User column marks a new user. It starts as a super user who is not
            ' consult-only, and every other field keeps its initial value.
            If row.IsNull(Schemas.Users.Columns.User) Then
                _superUser.Value = True
                _isConsultOnly.Value = False
            Else
                _user.Value = r.User
                _originalUser = _user.Value
                ' The stored password is encrypted. It is decrypted here and encrypted again in
                ' OnSaveDataRow.
                _password.Value = Encryption.Utility.DecryptPassword(r.Password)
                _userName.Value = r.UserName
                _contact.Value = r.Contact
                _department.Value = r.Department
                _userFunction.Value = r.Function
                _superUser.Value = r.SuperUser
                _isConsultOnly.Value = r.ConsultOnly
                ' On the record of Context.User.Idep the id and both rights flags stay locked.
                If _user.Value = Context.User.Idep Then
                    _user.Enabled = False
                    _superUser.Enabled = False
                    _isConsultOnly.Enabled = False
                End If
                ' The default PSI is not kept in the row. It comes from a local setting named
                ' "DefPSI_" plus the id, so user ABC reads DefPSI_ABC.
                _defaultPsi.Value = Context.OverallContext.LocalSetting("DefPSI_" + _user.Value)
            End If

            ' A current user who may edit but is not a super user can change only their own
            ' record, and even then not the id or the rights flags. Any other record opens
            ' read-only through ConsultOnly.
            If Not Context.OverallContext.User.IsSuperUser AndAlso Context.OverallContext.User.EditAllowed Then
                If Context.OverallContext.User.Id = _user.Value Then
                    _user.Enabled = False
                    _superUser.Enabled = False
                    _isConsultOnly.Enabled = False
                Else
                    ConsultOnly = True
                End If
            End If

            Return True

        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As System.Data.DataRow) As Boolean

            Dim r As Schemas.Users.UsersRow = CType(row, Schemas.Users.UsersRow)

            r.User = _user.Value
            r.User = _user.Value
            r.Password = Encryption.Utility.EncryptPassword(_password.Value)
            r.UserName = _userName.Value
            r.Contact = _contact.Value
            r.Department = _department.Value
            r.Function = _userFunction.Value
            r.SuperUser = _superUser.Value
            r.ConsultOnly = _isConsultOnly.Value
            ' Written under the current id. After a rename from ABC to XYZ, the value goes to
            ' DefPSI_XYZ and DefPSI_ABC is left as it was.
            Context.OverallContext.LocalSetting("DefPSI_" + _user.Value) = _defaultPsi.Value

            Return True

        End Function

#Region " Validate Methods "

        ''' <summary>
        ''' Runs the base text checks first and adds a uniqueness rule only for a value that passes
        ''' them. An id that differs from the loaded one and already exists in the table is marked
        ''' invalid. An unchanged id skips the lookup, so a record does not collide with itself.
        ''' </summary>
        Private Class valUser
            Inherits Validation.TextValidator
            Public Overrides Sub Evaluate(ByVal field As Validation.TextField)

                MyBase.Evaluate(field)
                With field
                    Dim record As UserRecord = CType(field.InfluenceGroup, UserRecord)
                    If .IsValid AndAlso .Value <> record._originalUser AndAlso record._userTable.FindByUser(.Value) IsNot Nothing Then
                        .IsValid = False
                    End If
                End With

            End Sub
        End Class

#End Region

#Region " Private Methods "

        Private Sub SetupFields()

            ' User
            _user = New Validation.TextField("User", New valUser, Me)
            ' The id and password are limited to 8 characters and the descriptive fields to 35.
            ' The password is shown masked with '*'.
            _user.MaxLength = 8
            _user.Mandatory = True
            _password = New Validation.TextField("Password", Me)
            _password.Mask = "*"
            _password.MaxLength = 8
            _userName = New Validation.TextField("UserName", Me)
            _userName.MaxLength = 35
            _contact = New Validation.TextField("Contact", Me)
            _contact.MaxLength = 35
            _department = New Validation.TextField("Department", Me)
            _department.MaxLength = 35
            _userFunction = New Validation.TextField("Function", Me)
            _userFunction.MaxLength = 35
            _superUser = New Validation.BooleanField("SuperUser", Me, Localisation.Constants.Yes, Localisation.Constants.No)
            _isConsultOnly = New Validation.BooleanField("ConsultOnly", Me, Localisation.Constants.Yes, Localisation.Constants.No)
            _defaultPsi = New Validation.EnumField("DefaultPsi", Me)

            ' Populate pick list for default PSI
            Dim pickList As New Caching.Cache("PickDeclarants")
            For Each declarant As Caching.CacheItem In Context.OverallContext.CcDeclarants
                pickList.Add(declarant.Key, declarant.Description, Formatters.FormatPsi(declarant.Key))
            Next
            _defaultPsi.PickList = pickList

        End Sub

#End Region

    End Class

End Namespace
