Namespace IDEP.Schemas

    ''' <summary>
    ''' The grid column settings per return category (Cna_Views and the user view files), table bf.
    ''' </summary>
    Public Class ViewSettings
        Inherits DataSet

        ''' <summary>
        ''' The set's only table, called bf both as the table name and as the property name.
        ''' </summary>
        Private ReadOnly _bf As New ViewSettingsDataTable

        Public Sub New()
            DataSetName = "ViewSettings"
            Tables.Add(_bf)
        End Sub

        ''' <summary>
        ''' Lowercase, to match the table name bf.
        ''' </summary>
        Public ReadOnly Property bf() As ViewSettingsDataTable
            Get
                Return _bf
            End Get
        End Property

        Public Class ViewSettingsDataTable
            Inherits Jalvedor.Database.TypedTable(Of ViewSettingsRow)

            Public Sub New()
                ' Name and type pairs, six columns: Category and Field are strings, Order is an
                ' Integer, and the last three are Boolean.
                MyBase.New("bf", "Category", GetType(String), "Field", GetType(String), "Order", GetType(Integer), "Mandatory", GetType(Boolean), "Center", GetType(Boolean), "Used", GetType(Boolean))
                ' Category and Field together are the key columns, so a row is picked out by the
                ' category and field pair. FindByCategoryField takes the two values in this order.
                SetKey("Category", "Field")
            End Sub

            Public Function NewViewSettingsRow() As ViewSettingsRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' The parameters follow the constructor's column order, and theOrder goes into the
            ''' Order column.
            ''' </summary>
            Public Function AddViewSettingsRow(ByVal category As String, ByVal field As String, ByVal theOrder As Integer, ByVal mandatory As Boolean, ByVal center As Boolean, ByVal used As Boolean) As ViewSettingsRow
                Return AddTypedRow(category, field, theOrder, mandatory, center, used)
            End Function

            Public Function FindByCategoryField(ByVal category As String, ByVal field As String) As ViewSettingsRow
                ' Passes the pair to the base's FindTyped, category first, matching the key order.
                Return FindTyped(category, field)
            End Function

        End Class

        Public Class ViewSettingsRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' Created by the table through DataRowBuilder. Friend keeps construction inside the
            ''' assembly.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Each property reads and writes its column by name, the same string declared in the
            ''' constructor, through the base's typed GetValue and SetValue.
            ''' </summary>
            Public Property Category() As String
                Get
                    Return GetValue(Of String)("Category")
                End Get
                Set(ByVal value As String)
                    SetValue("Category", value)
                End Set
            End Property

            Public Property Field() As String
                Get
                    Return GetValue(Of String)("Field")
                End Get
                Set(ByVal value As String)
                    SetValue("Field", value)
                End Set
            End Property

            Public Property Order() As Integer
                Get
                    Return GetValue(Of Integer)("Order")
                End Get
                Set(ByVal value As Integer)
                    SetValue("Order", value)
                End Set
            End Property

            ''' <summary>
            ''' Mandatory, Center and Used are the three Boolean columns of the row, in declared
            ''' order.
            ''' </summary>
            Public Property Mandatory() As Boolean
                Get
                    Return GetValue(Of Boolean)("Mandatory")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("Mandatory", value)
                End Set
            End Property

            Public Property Center() As Boolean
                Get
                    Return GetValue(Of Boolean)("Center")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("Center", value)
                End Set
            End Property

            Public Property Used() As Boolean
                Get
                    Return GetValue(Of Boolean)("Used")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("Used", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
