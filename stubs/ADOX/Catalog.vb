' Stand-in for the ADOX interop assembly (ADO Extensions), over SQLite: Catalog.Create makes a new
' (empty SQLite) .mdb file, and appending a Table to Catalog.Tables creates it with CREATE TABLE
' through the ADODB stand-in, with the column types the schema file uses.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace ADOX

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBSTR = 8
        adBoolean = 11
        adVariant = 12
        adDecimal = 14
        adTinyInt = 16
        adBigInt = 20
        adGUID = 72
        adChar = 129
        adWChar = 130
        adNumeric = 131
        adDBDate = 133
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Enum ColumnAttributesEnum
        adColFixed = 1
        adColNullable = 2
    End Enum

    Public Interface _Catalog
        Property ActiveConnection As Object
        ReadOnly Property Tables As Tables
        Function Create(ByVal ConnectString As String) As Object
    End Interface

    Public Class Catalog
        Implements _Catalog

        Private ReadOnly _tables As Tables

        Public Sub New()
            _tables = New Tables(Me)
        End Sub

        Public Property ActiveConnection() As Object Implements _Catalog.ActiveConnection

        Public ReadOnly Property Tables() As Tables Implements _Catalog.Tables
            Get
                Return _tables
            End Get
        End Property

        ''' <summary>Makes the file (an empty file is an empty SQLite database) and gives its open connection.</summary>
        Public Function Create(ByVal ConnectString As String) As Object Implements _Catalog.Create
            Dim m As Match = Regex.Match(ConnectString, "Data Source\s*=\s*""?(?<v>[^"";]*)", RegexOptions.IgnoreCase)
            Dim file As String = m.Groups("v").Value.Trim()
            If Path.DirectorySeparatorChar = "/"c Then file = file.Replace("\"c, "/"c)
            ' An existing file makes this stub throw an IOException; ADOX refuses an existing
            ' database too, but with a COMException from the provider.
            If System.IO.File.Exists(file) Then Throw New IOException("Database already exists: " & file)
            System.IO.File.Create(file).Dispose()
            Dim connection As New ADODB.Connection()
            connection.Open(ConnectString)
            ActiveConnection = connection
            Return connection
        End Function
    End Class

    Public Class Tables
        Private ReadOnly _catalog As Catalog
        Private ReadOnly _items As New List(Of Table)

        Friend Sub New(ByVal catalog As Catalog)
            _catalog = catalog
        End Sub

        ''' <summary>Creates the table in the catalog's file.</summary>
        Public Sub Append(ByVal Item As Object)
            Dim table As Table = CType(Item, Table)
            Dim parts As New List(Of String)
            For Each column As Column In table.Columns.Items
                parts.Add(ColumnSql(table, column))
            Next
            For Each index As Index In table.Indexes.Items
                If index.PrimaryKey AndAlso Not IsAutoIncrement(table, index) Then
                    parts.Add("PRIMARY KEY ([" & String.Join("], [", index.Columns.Names().ToArray()) & "])")
                End If
            Next
            ' ActiveConnection must hold an ADODB.Connection here, while ADOX also accepts a
            ' connection string; index names, indexes that are not a primary key and column
            ' Attributes are never read, whereas ADOX creates the appended indexes with the table.
            CType(_catalog.ActiveConnection, ADODB.Connection).Execute("CREATE TABLE [" & table.Name & "] (" & String.Join(", ", parts.ToArray()) & ")")
            _items.Add(table)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Table
            Get
                ' An unknown name gives Nothing here, where an ADOX collection throws; the list
                ' holds only tables appended through this object, not those already in the
                ' database.
                If TypeOf Index Is String Then Return _items.Find(Function(t As Table) String.Equals(t.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(Convert.ToInt32(Index, CultureInfo.InvariantCulture))
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Private Shared Function IsAutoIncrement(ByVal table As Table, ByVal index As Index) As Boolean
            Dim names As List(Of String) = index.Columns.Names()
            Return names.Count = 1 AndAlso AutoIncrement(table.Columns(names(0)))
        End Function

        Private Shared Function AutoIncrement(ByVal column As Column) As Boolean
            Dim value As Object = column.Properties("AutoIncrement").Value
            Return value IsNot Nothing AndAlso CBool(value)
        End Function

        ''' <summary>One column as the schema file writes it (Jet type names SQLite maps to the same .NET types).</summary>
        Private Shared Function ColumnSql(ByVal table As Table, ByVal column As Column) As String
            Dim name As String = "[" & column.Name & "]"
            If AutoIncrement(column) Then Return name & " INTEGER PRIMARY KEY AUTOINCREMENT"
            Select Case column.Type
                Case DataTypeEnum.adVarWChar, DataTypeEnum.adVarChar, DataTypeEnum.adWChar, DataTypeEnum.adChar
                    Return name & " TEXT(" & If(column.DefinedSize > 0, column.DefinedSize, 255).ToString(CultureInfo.InvariantCulture) & ") COLLATE NOCASE"
                Case DataTypeEnum.adLongVarWChar, DataTypeEnum.adLongVarChar
                    Return name & " LONGTEXT COLLATE NOCASE"
                Case DataTypeEnum.adInteger
                    Return name & " INT"
                Case DataTypeEnum.adSmallInt
                    Return name & " SMALLINT"
                Case DataTypeEnum.adCurrency
                    Return name & " CURRENCY"
                Case DataTypeEnum.adNumeric, DataTypeEnum.adDecimal
                    Return name & " DECIMAL(" & If(column.Precision > 0, column.Precision, 18).ToString(CultureInfo.InvariantCulture) & "," & column.NumericScale.ToString(CultureInfo.InvariantCulture) & ")"
                Case DataTypeEnum.adDouble
                    Return name & " DOUBLE"
                Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTimeStamp
                    Return name & " DATETIME"
                Case DataTypeEnum.adBoolean
                    Return name & " YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0"
                Case Else
                    Return name & " TEXT(255) COLLATE NOCASE"
            End Select
        End Function
    End Class

    Public Interface _Table
        Property Name As String
        Property ParentCatalog As Catalog
        ReadOnly Property Columns As Columns
        ReadOnly Property Indexes As Indexes
    End Interface

    Public Class Table
        Implements _Table

        Private ReadOnly _columns As New Columns()
        Private ReadOnly _indexes As New Indexes()

        Public Property Name() As String = "" Implements _Table.Name
        Public Property ParentCatalog() As Catalog Implements _Table.ParentCatalog

        Public ReadOnly Property Columns() As Columns Implements _Table.Columns
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Indexes() As Indexes Implements _Table.Indexes
            Get
                Return _indexes
            End Get
        End Property
    End Class

    Public Class Columns
        Friend ReadOnly Items As New List(Of Column)

        ''' <summary>Item is a Column, or a column name that takes Type and DefinedSize.</summary>
        Public Sub Append(ByVal Item As Object, Optional ByVal Type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional ByVal DefinedSize As Integer = 0)
            Dim column As Column = TryCast(Item, Column)
            If column Is Nothing Then column = New Column() With {.Name = CStr(Item), .Type = Type, .DefinedSize = DefinedSize}
            Items.Add(column)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Column
            Get
                ' An unknown name gives Nothing here, where ADOX throws.
                If TypeOf Index Is String Then Return Items.Find(Function(c As Column) String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return Items(Convert.ToInt32(Index, CultureInfo.InvariantCulture))
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Friend Function Names() As List(Of String)
            Return Items.ConvertAll(Function(c As Column) c.Name)
        End Function
    End Class

    Public Interface _Column
        Property Name As String
        Property Type As DataTypeEnum
        Property DefinedSize As Integer
        Property Attributes As ColumnAttributesEnum
        Property Precision As Integer
        Property NumericScale As Byte
        ReadOnly Property Properties As Properties
    End Interface

    Public Class Column
        Implements _Column

        Private ReadOnly _properties As New Properties()

        Public Property Name() As String = "" Implements _Column.Name
        Public Property Type() As DataTypeEnum = DataTypeEnum.adVarWChar Implements _Column.Type
        Public Property DefinedSize() As Integer Implements _Column.DefinedSize
        Public Property Attributes() As ColumnAttributesEnum Implements _Column.Attributes
        Public Property Precision() As Integer Implements _Column.Precision
        Public Property NumericScale() As Byte Implements _Column.NumericScale

        Public ReadOnly Property Properties() As Properties Implements _Column.Properties
            Get
                Return _properties
            End Get
        End Property
    End Class

    Public Interface _Index
        Property Name As String
        Property PrimaryKey As Boolean
        Property Unique As Boolean
        ReadOnly Property Columns As Columns
    End Interface

    Public Class Index
        Implements _Index

        Private ReadOnly _columns As New Columns()

        Public Property Name() As String = "" Implements _Index.Name
        Public Property PrimaryKey() As Boolean Implements _Index.PrimaryKey
        Public Property Unique() As Boolean Implements _Index.Unique

        Public ReadOnly Property Columns() As Columns Implements _Index.Columns
            Get
                Return _columns
            End Get
        End Property
    End Class

    Public Class Indexes
        Friend ReadOnly Items As New List(Of Index)

        Public Sub Append(ByVal Item As Object, Optional ByVal Columns As Object = Nothing)
            ' Columns is ignored and Item must be an Index object, whereas ADOX also takes an
            ' index name together with its columns.
            Items.Add(CType(Item, Index))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    Public Class [Property]
        Public Property Name() As String
        Public Property Value() As Object
    End Class

    ''' <summary>Provider properties by name; a name not yet seen is added.</summary>
    Public Class Properties
        Private ReadOnly _items As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' ADOX throws for a name the provider does not define, and a column's provider properties
        ''' such as AutoIncrement exist there only once ParentCatalog is set; this stub needs
        ''' neither.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
            Get
                Dim name As String = CStr(Index)
                If Not _items.ContainsKey(name) Then _items(name) = New [Property]() With {.Name = name}
                Return _items(name)
            End Get
        End Property
    End Class

End Namespace
