Namespace CN8.Schemas

    ''' <summary>
    ''' The CN8 data of the browser (hand-written in the shape of a designer typed DataSet): official
    ''' and self-explanatory texts, keywords, chapter texts and footnotes. Its XML is written in short
    ''' names by XmlLoadSave and read back through Jalvedor.Xml.XmlProcessor.
    ''' </summary>
    Public Class Cn8Data
        Inherits DataSet

        ''' <summary>
        ''' Each table is created once with the DataSet and held read-only, so the property getters
        ''' below and the DataSet's Tables collection always give back the same instance for the
        ''' life of this object.
        ''' </summary>
        Private ReadOnly _officialText As New OfficialTextDataTable
        Private ReadOnly _selfExpText As New SelfExpTextDataTable
        Private ReadOnly _keywords As New KeywordsDataTable
        Private ReadOnly _texts As New TextsDataTable
        Private ReadOnly _footNoteCodes As New FootNoteCodesDataTable
        Private ReadOnly _footNoteLiterals As New FootNoteLiteralsDataTable

        Public Sub New()
            ' DataSetName is the name the DataSet reports and, with the standard DataSet XML
            ' methods, the name of the root element.
            DataSetName = "Cn8Data"
            ' Tables.Add registers each table under the name its own constructor gives it. The six
            ' names differ, which they must, since a second table of the same name in one DataSet
            ' throws DuplicateNameException. The order of these calls is the order of the tables
            ' in the Tables collection. No relation or constraint between the tables is added, so
            ' a shared column such as OffKey links rows only through the code that looks it up.
            Tables.Add(_officialText)
            Tables.Add(_selfExpText)
            Tables.Add(_keywords)
            Tables.Add(_texts)
            Tables.Add(_footNoteCodes)
            Tables.Add(_footNoteLiterals)
        End Sub

        Public ReadOnly Property OfficialText() As OfficialTextDataTable
            Get
                Return _officialText
            End Get
        End Property

        Public ReadOnly Property SelfExpText() As SelfExpTextDataTable
            Get
                Return _selfExpText
            End Get
        End Property

        Public ReadOnly Property Keywords() As KeywordsDataTable
            Get
                Return _keywords
            End Get
        End Property

        Public ReadOnly Property Texts() As TextsDataTable
            Get
                Return _texts
            End Get
        End Property

        Public ReadOnly Property FootNoteCodes() As FootNoteCodesDataTable
            Get
                Return _footNoteCodes
            End Get
        End Property

        Public ReadOnly Property FootNoteLiterals() As FootNoteLiteralsDataTable
            Get
                Return _footNoteLiterals
            End Get
        End Property

        ''' <summary>
        ''' Official texts. Unlike SelfExpText, Keywords, Texts and FootNoteLiterals, this table
        ''' calls no SetKey and offers no FindBy method, so its rows are reached by going through or
        ''' selecting from the rows.
        ''' </summary>
        Public Class OfficialTextDataTable
            Inherits Jalvedor.Database.TypedTable(Of OfficialTextRow)

            Public Sub New()
                ' The base constructor takes the table name followed by pairs of column name and
                ' column type. The rows' properties read and write these columns by the same
                ' literal names, so a column renamed here has to be renamed in OfficialTextRow as
                ' well.
                MyBase.New("OfficialText", "CN8Code", GetType(String), "Description", GetType(String), "Selected", GetType(Boolean), "FootNoteRef", GetType(String), "HierarchyLevel", GetType(Integer), "OffKey", GetType(Decimal), "IsNewOrChanged", GetType(String), "IsOther", GetType(Boolean), "SUqualifier", GetType(String))
            End Sub

            Public Function NewOfficialTextRow() As OfficialTextRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' The values are passed by position, so the parameter order must stay the order of the
            ''' column pairs in the constructor: CN8Code, Description, Selected, FootNoteRef,
            ''' HierarchyLevel, OffKey, IsNewOrChanged, IsOther, SUqualifier.
            ''' </summary>
            Public Function AddOfficialTextRow(ByVal cn8code As String, ByVal description As String, ByVal selected As Boolean, ByVal footNoteRef As String, ByVal hierarchyLevel As Integer, ByVal offKey As Decimal, ByVal isNewOrChanged As String, ByVal isOther As Boolean, ByVal suqualifier As String) As OfficialTextRow
                Return AddTypedRow(cn8code, description, selected, footNoteRef, hierarchyLevel, offKey, isNewOrChanged, isOther, suqualifier)
            End Function

        End Class

        ''' <summary>
        ''' Typed access to one OfficialText row. Every property goes through GetValue and SetValue
        ''' of the base with the column name as spelt in the table constructor, and with the type
        ''' declared there.
        ''' </summary>
        Public Class OfficialTextRow
            Inherits Jalvedor.Database.TypedRow

            ''' <summary>
            ''' A DataRowBuilder is only supplied while a DataTable builds a row, so rows of this
            ''' class come from NewOfficialTextRow or AddOfficialTextRow of the table, not from a
            ''' direct New elsewhere.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' OffKey is declared Decimal here, as in TextsDataTable and FootNoteCodesDataTable;
            ''' TextsDataTable.FindByOffKey takes the same type.
            ''' </summary>
            Public Property OffKey() As Decimal
                Get
                    Return GetValue(Of Decimal)("OffKey")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("OffKey", value)
                End Set
            End Property

            Public Property CN8Code() As String
                Get
                    Return GetValue(Of String)("CN8Code")
                End Get
                Set(ByVal value As String)
                    SetValue("CN8Code", value)
                End Set
            End Property

            Public Property Description() As String
                Get
                    Return GetValue(Of String)("Description")
                End Get
                Set(ByVal value As String)
                    SetValue("Description", value)
                End Set
            End Property

            Public Property FootNoteRef() As String
                Get
                    Return GetValue(Of String)("FootNoteRef")
                End Get
                Set(ByVal value As String)
                    SetValue("FootNoteRef", value)
                End Set
            End Property

            Public Property HierarchyLevel() As Integer
                Get
                    Return GetValue(Of Integer)("HierarchyLevel")
                End Get
                Set(ByVal value As Integer)
                    SetValue("HierarchyLevel", value)
                End Set
            End Property

            ''' <summary>
            ''' IsNewOrChanged is a String column, while Selected and IsOther are Boolean.
            ''' </summary>
            Public Property IsNewOrChanged() As String
                Get
                    Return GetValue(Of String)("IsNewOrChanged")
                End Get
                Set(ByVal value As String)
                    SetValue("IsNewOrChanged", value)
                End Set
            End Property

            Public Property Selected() As Boolean
                Get
                    Return GetValue(Of Boolean)("Selected")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("Selected", value)
                End Set
            End Property

            Public Property SUqualifier() As String
                Get
                    Return GetValue(Of String)("SUqualifier")
                End Get
                Set(ByVal value As String)
                    SetValue("SUqualifier", value)
                End Set
            End Property

            Public Property IsOther() As Boolean
                Get
                    Return GetValue(Of Boolean)("IsOther")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("IsOther", value)
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Self-explanatory texts: the OfficialText columns without OffKey, IsNewOrChanged and
        ''' IsOther, the remaining ones in the same order.
        ''' </summary>
        Public Class SelfExpTextDataTable
            Inherits Jalvedor.Database.TypedTable(Of SelfExpTextRow)

            Public Sub New()
                MyBase.New("SelfExpText", "CN8Code", GetType(String), "Description", GetType(String), "Selected", GetType(Boolean), "FootNoteRef", GetType(String), "HierarchyLevel", GetType(Integer), "SUqualifier", GetType(String))
                ' CN8Code is the column FindByCN8Code searches through FindTyped.
                SetKey("CN8Code")
            End Sub

            Public Function NewSelfExpTextRow() As SelfExpTextRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' Positional values in the constructor's column order: CN8Code, Description, Selected,
            ''' FootNoteRef, HierarchyLevel, SUqualifier.
            ''' </summary>
            Public Function AddSelfExpTextRow(ByVal cn8code As String, ByVal description As String, ByVal selected As Boolean, ByVal footNoteRef As String, ByVal hierarchyLevel As Integer, ByVal suqualifier As String) As SelfExpTextRow
                Return AddTypedRow(cn8code, description, selected, footNoteRef, hierarchyLevel, suqualifier)
            End Function

            Public Function FindByCN8Code(ByVal cn8code As String) As SelfExpTextRow
                Return FindTyped(cn8code)
            End Function

        End Class

        ''' <summary>
        ''' Typed access to one SelfExpText row; its property names and types match the columns set
        ''' up in SelfExpTextDataTable.
        ''' </summary>
        Public Class SelfExpTextRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property CN8Code() As String
                Get
                    Return GetValue(Of String)("CN8Code")
                End Get
                Set(ByVal value As String)
                    SetValue("CN8Code", value)
                End Set
            End Property

            Public Property Description() As String
                Get
                    Return GetValue(Of String)("Description")
                End Get
                Set(ByVal value As String)
                    SetValue("Description", value)
                End Set
            End Property

            Public Property FootNoteRef() As String
                Get
                    Return GetValue(Of String)("FootNoteRef")
                End Get
                Set(ByVal value As String)
                    SetValue("FootNoteRef", value)
                End Set
            End Property

            Public Property HierarchyLevel() As Integer
                Get
                    Return GetValue(Of Integer)("HierarchyLevel")
                End Get
                Set(ByVal value As Integer)
                    SetValue("HierarchyLevel", value)
                End Set
            End Property

            Public Property Selected() As Boolean
                Get
                    Return GetValue(Of Boolean)("Selected")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("Selected", value)
                End Set
            End Property

            Public Property SUqualifier() As String
                Get
                    Return GetValue(Of String)("SUqualifier")
                End Get
                Set(ByVal value As String)
                    SetValue("SUqualifier", value)
                End Set
            End Property

        End Class

        Public Class KeywordsDataTable
            Inherits Jalvedor.Database.TypedTable(Of KeywordsRow)

            Public Sub New()
                MyBase.New("Keywords", "KeyWord", GetType(String), "Description", GetType(String))
                ' KeyWord is the column FindByKeyWord searches.
                SetKey("KeyWord")
            End Sub

            Public Function NewKeywordsRow() As KeywordsRow
                Return NewTypedRow()
            End Function

            Public Function AddKeywordsRow(ByVal keyWord As String, ByVal description As String) As KeywordsRow
                Return AddTypedRow(keyWord, description)
            End Function

            Public Function FindByKeyWord(ByVal keyWord As String) As KeywordsRow
                Return FindTyped(keyWord)
            End Function

            ''' <summary>
            ''' Overload for a row already built and filled, such as one from NewKeywordsRow.
            ''' DataRowCollection.Add throws ArgumentException for a row that belongs to another
            ''' table or is already in this one.
            ''' </summary>
            Public Sub AddKeywordsRow(ByVal row As KeywordsRow)
                Rows.Add(row)
            End Sub

        End Class

        Public Class KeywordsRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property KeyWord() As String
                Get
                    Return GetValue(Of String)("KeyWord")
                End Get
                Set(ByVal value As String)
                    SetValue("KeyWord", value)
                End Set
            End Property

            Public Property Description() As String
                Get
                    Return GetValue(Of String)("Description")
                End Get
                Set(ByVal value As String)
                    SetValue("Description", value)
                End Set
            End Property

            ''' <summary>
            ''' The only null test in this schema, so callers can check Description for DBNull
            ''' before reading it through the property.
            ''' </summary>
            Public Function IsDescriptionNull() As Boolean
                Return IsNull("Description")
            End Function

        End Class

        ''' <summary>
        ''' Texts by OffKey, with a Text column beside the key.
        ''' </summary>
        Public Class TextsDataTable
            Inherits Jalvedor.Database.TypedTable(Of TextsRow)

            Public Sub New()
                MyBase.New("Texts", "OffKey", GetType(Decimal), "Text", GetType(String))
                ' OffKey is the column FindByOffKey searches. It takes a Decimal, the column's
                ' type, so a key held as another numeric type has to be converted at the call.
                SetKey("OffKey")
            End Sub

            Public Function NewTextsRow() As TextsRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' theText goes to the Text column, the second of the two column pairs.
            ''' </summary>
            Public Function AddTextsRow(ByVal offKey As Decimal, ByVal theText As String) As TextsRow
                Return AddTypedRow(offKey, theText)
            End Function

            Public Function FindByOffKey(ByVal offKey As Decimal) As TextsRow
                Return FindTyped(offKey)
            End Function

        End Class

        Public Class TextsRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property OffKey() As Decimal
                Get
                    Return GetValue(Of Decimal)("OffKey")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("OffKey", value)
                End Set
            End Property

            Public Property Text() As String
                Get
                    Return GetValue(Of String)("Text")
                End Get
                Set(ByVal value As String)
                    SetValue("Text", value)
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Pairs an OffKey with a RefLiteral. Like OfficialText it calls no SetKey and has no
        ''' FindBy method.
        ''' </summary>
        Public Class FootNoteCodesDataTable
            Inherits Jalvedor.Database.TypedTable(Of FootNoteCodesRow)

            Public Sub New()
                MyBase.New("FootNoteCodes", "OffKey", GetType(Decimal), "RefLiteral", GetType(String))
            End Sub

            Public Function NewFootNoteCodesRow() As FootNoteCodesRow
                Return NewTypedRow()
            End Function

            ''' <summary>
            ''' Positional values in column order: OffKey, then RefLiteral.
            ''' </summary>
            Public Function AddFootNoteCodesRow(ByVal offKey As Decimal, ByVal refLiteral As String) As FootNoteCodesRow
                Return AddTypedRow(offKey, refLiteral)
            End Function

        End Class

        Public Class FootNoteCodesRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property OffKey() As Decimal
                Get
                    Return GetValue(Of Decimal)("OffKey")
                End Get
                Set(ByVal value As Decimal)
                    SetValue("OffKey", value)
                End Set
            End Property

            Public Property RefLiteral() As String
                Get
                    Return GetValue(Of String)("RefLiteral")
                End Get
                Set(ByVal value As String)
                    SetValue("RefLiteral", value)
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Footnote literals: a String Key and its Text.
        ''' </summary>
        Public Class FootNoteLiteralsDataTable
            Inherits Jalvedor.Database.TypedTable(Of FootNoteLiteralsRow)

            Public Sub New()
                MyBase.New("FootNoteLiterals", "Key", GetType(String), "Text", GetType(String))
                ' Key is the column FindByKey searches.
                SetKey("Key")
            End Sub

            Public Function NewFootNoteLiteralsRow() As FootNoteLiteralsRow
                Return NewTypedRow()
            End Function

            Public Function AddFootNoteLiteralsRow(ByVal theKey As String, ByVal theText As String) As FootNoteLiteralsRow
                ' theKey and theText go to the Key and Text columns in that order.
                Return AddTypedRow(theKey, theText)
            End Function

            Public Function FindByKey(ByVal theKey As String) As FootNoteLiteralsRow
                Return FindTyped(theKey)
            End Function

        End Class

        ''' <summary>
        ''' Typed access to one FootNoteLiterals row; the Key and Text properties map to the columns
        ''' of those names.
        ''' </summary>
        Public Class FootNoteLiteralsRow
            Inherits Jalvedor.Database.TypedRow

            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Property Key() As String
                Get
                    Return GetValue(Of String)("Key")
                End Get
                Set(ByVal value As String)
                    SetValue("Key", value)
                End Set
            End Property

            Public Property Text() As String
                Get
                    Return GetValue(Of String)("Text")
                End Get
                Set(ByVal value As String)
                    SetValue("Text", value)
                End Set
            End Property

        End Class

    End Class

End Namespace
