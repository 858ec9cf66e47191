Namespace IDEP.Schemas

    ''' <summary>
    ''' The users of the program (Users.xml).
    ''' </summary>
    Public Class Users
        Inherits DataSet

        ''' <summary>
        ''' The set's only table, added to Tables in the constructor and returned by the Users
        ''' property.
        ''' </summary>
        Private ReadOnly _users As New UsersDataTable

        Public Sub New()
            DataSetName = "Users"
            Tables.Add(_users)
        End Sub

        ''' <summary>
        ''' Returns the table instance created with the set, so every caller works on the same
        ''' table.
        ''' </summary>
        Public ReadOnly Property Users() As UsersDataTable
            Get
                Return _users
            End Get
        End Property

        ''' <summary>
        ''' Column names of the Users table.
        ''' </summary>
        Public NotInheritable Class Columns
            ''' <summary>
            ''' Equal to the key column's name as declared in UsersDataTable, so code that names the
            ''' column through this constant matches SetKey("User").
            ''' </summary>
            Public Const User As String = "User"
        End Class

        Public Class UsersDataTable
            Inherits Jalvedor.Database.TypedTable(Of UsersRow)

            Public Sub New()
                ' Name and type pairs, eight columns. Every one is a String except the last two,
                ' SuperUser and ConsultOnly, which are Boolean.
                MyBase.New("Users", "User", GetType(String), "Password", GetType(String), "UserName", GetType(String), "Contact", GetType(String), "Department", GetType(String), "Function", GetType(String), "SuperUser", GetType(Boolean), "ConsultOnly", GetType(Boolean))
                ' User alone is the key column, and FindByUser looks a row up by this one value.
                SetKey("User")
            End Sub

            Public Function NewUsersRow() As UsersRow
                Return NewTypedRow()
            End Function

            Public Function AddUsersRow(ByVal theUser As String, ByVal password As String, ByVal userName As String, ByVal contact As String, ByVal department As String, ByVal theFunction As String, ByVal superUser As Boolean, ByVal consultOnly As Boolean) As UsersRow
                ' The arguments keep the column order of the constructor, User first and
                ' ConsultOnly last. A parameter cannot be named Function without brackets, since
                ' it is a Visual Basic keyword.
                Return AddTypedRow(theUser, password, userName, contact, department, theFunction, superUser, consultOnly)
            End Function

            Public Function FindByUser(ByVal theUser As String) As UsersRow
                Return FindTyped(theUser)
            End Function

        End Class

        Public Class UsersRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' Rows are built through the table, which passes the DataRowBuilder. Friend keeps
            ''' other assemblies from calling this constructor.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Each property maps to the column of the same name by string, through the base's
            ''' GetValue and SetValue. User holds the key value.
            ''' </summary>
            Public Property User() As String
                Get
                    Return GetValue(Of String)("User")
                End Get
                Set(ByVal value As String)
                    SetValue("User", value)
                End Set
            End Property

            Public Property Password() As String
                Get
                    Return GetValue(Of String)("Password")
                End Get
                Set(ByVal value As String)
                    SetValue("Password", value)
                End Set
            End Property

            Public Property UserName() As String
                Get
                    Return GetValue(Of String)("UserName")
                End Get
                Set(ByVal value As String)
                    SetValue("UserName", value)
                End Set
            End Property

            Public Property Contact() As String
                Get
                    Return GetValue(Of String)("Contact")
                End Get
                Set(ByVal value As String)
                    SetValue("Contact", value)
                End Set
            End Property

            Public Property Department() As String
                Get
                    Return GetValue(Of String)("Department")
                End Get
                Set(ByVal value As String)
                    SetValue("Department", value)
                End Set
            End Property

            ''' <summary>
            ''' Brackets let the property use the keyword Function as its name. Its column is the
            ''' plain string "Function".
            ''' </summary>
            Public Property [Function]() As String
                Get
                    Return GetValue(Of String)("Function")
                End Get
                Set(ByVal value As String)
                    SetValue("Function", value)
                End Set
            End Property

            ''' <summary>
            ''' SuperUser and ConsultOnly are the two Boolean columns, read with GetValue(Of
            ''' Boolean) to match their declared type.
            ''' </summary>
            Public Property SuperUser() As Boolean
                Get
                    Return GetValue(Of Boolean)("SuperUser")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("SuperUser", value)
                End Set
            End Property

            Public Property ConsultOnly() As Boolean
                Get
                    Return GetValue(Of Boolean)("ConsultOnly")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("ConsultOnly", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
