Namespace IDEP.Schemas

    ''' <summary>
    ''' The maintenance log of backups and restores (Maintenance.xml).
    ''' </summary>
    Public Class Maintenance
        Inherits DataSet

        ''' <summary>
        ''' The only table of the set. It is created with the data set and added to its Tables in
        ''' the constructor, so Backups always returns that same instance.
        ''' </summary>
        Private ReadOnly _backups As New BackupsDataTable

        Public Sub New()
            ' DataSet uses DataSetName as the root element name of its XML, so changing it changes
            ' the root element of the written file.
            DataSetName = "Maintenance"
            Tables.Add(_backups)
        End Sub

        Public ReadOnly Property Backups() As BackupsDataTable
            Get
                Return _backups
            End Get
        End Property

        Public Class BackupsDataTable
            Inherits Jalvedor.Database.TypedTable(Of BackupsRow)

            Public Sub New()
                ' After the table name, the arguments alternate between column name and column
                ' type. This order sets the column order that AddBackupsRow's values follow, and
                ' the names must match the strings the row properties pass to GetValue and
                ' SetValue. Unlike the rates table, no key is set here.
                MyBase.New("Backups", "TimeStamp", GetType(Date), "ActionCode", GetType(String), "FileName", GetType(String), "Version", GetType(String), "Declarant", GetType(String))
            End Sub

            Public Function NewBackupsRow() As BackupsRow
                Return NewTypedRow()
            End Function

            Public Function AddBackupsRow(ByVal timeStamp As Date, ByVal actionCode As String, ByVal fileName As String, ByVal version As String, ByVal declarant As String) As BackupsRow
                ' Values go in column order: time stamp, action code, file name, version,
                ' declarant. Four of them are strings, so swapping two of them still compiles but
                ' fills the wrong columns.
                Return AddTypedRow(timeStamp, actionCode, fileName, version, declarant)
            End Function

        End Class

        Public Class BackupsRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' The constructor is Friend, so rows are built through the table's NewBackupsRow or
            ''' AddBackupsRow rather than by code outside the assembly.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Each property reads and writes its column by name through GetValue and SetValue, so
            ''' renaming a column in the table constructor means renaming the string here too.
            ''' </summary>
            Public Property TimeStamp() As Date
                Get
                    Return GetValue(Of Date)("TimeStamp")
                End Get
                Set(ByVal value As Date)
                    SetValue("TimeStamp", value)
                End Set
            End Property

            Public Property ActionCode() As String
                Get
                    Return GetValue(Of String)("ActionCode")
                End Get
                Set(ByVal value As String)
                    SetValue("ActionCode", value)
                End Set
            End Property

            Public Property FileName() As String
                Get
                    Return GetValue(Of String)("FileName")
                End Get
                Set(ByVal value As String)
                    SetValue("FileName", value)
                End Set
            End Property

            Public Property Version() As String
                Get
                    Return GetValue(Of String)("Version")
                End Get
                Set(ByVal value As String)
                    SetValue("Version", value)
                End Set
            End Property

            Public Property Declarant() As String
                Get
                    Return GetValue(Of String)("Declarant")
                End Get
                Set(ByVal value As String)
                    SetValue("Declarant", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
