Namespace Gui.Grid

    ''' <summary>
    ''' The columns of one grid table: a DataGridTableStyle whose columns are TextColumns. Column
    ''' captions are looked up by the column name (or a given mnemonic) in the context, which is the
    ''' table name unless another context is given.
    ''' </summary>
    Public Class ColumnStyles
        Implements IDisposable

        Private Shared _centering As Boolean

        Private ReadOnly _tableStyle As DataGridTableStyle
        Private ReadOnly _contextName As String
        Private _centerColumns As String = String.Empty
        Private ReadOnly _maxValues As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _conditions As New ArrayList()

        ''' <summary>A row whose field at Ordinal equals Value is drawn in Colour.</summary>
        Private Class ColourCondition
            Public Ordinal As Integer
            Public Value As Boolean
            Public Colour As Color
        End Class

        Public Sub New(ByVal tableName As String)
            Me.New(tableName, Nothing)
        End Sub

        Public Sub New(ByVal tableName As String, ByVal contextName As String)
            _tableStyle = New DataGridTableStyle()
            _tableStyle.MappingName = tableName
            If contextName Is Nothing OrElse contextName.Length = 0 Then
                _contextName = tableName
            Else
                _contextName = contextName
            End If
        End Sub

        ''' <summary>
        ''' When True, the columns named in CenterColumns at the time they were added are drawn
        ''' centred, whatever their Alignment.
        ''' </summary>
        Public Shared Property Centering() As Boolean
            Get
                Return _centering
            End Get
            Set(ByVal value As Boolean)
                _centering = value
            End Set
        End Property

        ''' <summary>
        ''' Column names between pipes, e.g. "|CN8Code|PartnerCountry|". Read by Add and AddL.
        ''' </summary>
        Public Property CenterColumns() As String
            Get
                Return _centerColumns
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _centerColumns = value
            End Set
        End Property

        Public ReadOnly Property TableStyle() As DataGridTableStyle
            Get
                Return _tableStyle
            End Get
        End Property

        ''' <summary>
        ''' A sample of the widest value of a column; AutoSizeColumns measures it instead of the
        ''' rows. Nothing when none was given.
        ''' </summary>
        Public Property MaxValue(ByVal columnName As String) As String
            Get
                If columnName Is Nothing Then Return Nothing
                Return CType(_maxValues(columnName), String)
            End Get
            Set(ByVal value As String)
                If columnName Is Nothing Then Return
                _maxValues(columnName) = value
            End Set
        End Property

        ''' <summary>Sets the validator of the column at that index, run when an edit is committed.</summary>
        Default Public WriteOnly Property Item(ByVal columnIndex As Integer) As CellValidator
            Set(ByVal value As CellValidator)
                CType(_tableStyle.GridColumnStyles(columnIndex), TextColumn).Validator = value
            End Set
        End Property

        Public Sub Add(ByVal name As String, ByVal type As ColumnType)
            AddColumn(name, name, type, Nothing, Nothing)
        End Sub

        Public Sub Add(ByVal name As String, ByVal type As ColumnType, ByVal format As String)
            AddColumn(name, name, type, format, Nothing)
        End Sub

        Public Sub Add(ByVal name As String, ByVal caption As String, ByVal type As ColumnType)
            AddColumn(name, caption, type, Nothing, Nothing)
        End Sub

        Public Sub Add(ByVal name As String, ByVal caption As String, ByVal type As ColumnType, ByVal format As String)
            AddColumn(name, caption, type, format, Nothing)
        End Sub

        ''' <summary>A read-only column showing lookup(value) for each field value.</summary>
        Public Sub AddL(ByVal name As String, ByVal lookup As LookupFunction)
            AddColumn(name, name, ColumnType.Text, Nothing, lookup)
        End Sub

        Public Sub AddL(ByVal name As String, ByVal caption As String, ByVal lookup As LookupFunction)
            AddColumn(name, caption, ColumnType.Text, Nothing, lookup)
        End Sub

        ''' <summary>The column mapped to that field name (case-insensitive), or Nothing.</summary>
        Public Function Column(ByVal name As String) As DataGridColumnStyle
            Return FindColumn(_tableStyle, name)
        End Function

        ''' <summary>
        ''' Rows whose field at columnIndex (the ordinal in the row) equals value are drawn with
        ''' text in color. Null fields never match.
        ''' </summary>
        Public Sub ColorCondition(ByVal columnIndex As Integer, ByVal value As Boolean, ByVal color As Color)
            Dim condition As New ColourCondition()
            condition.Ordinal = columnIndex
            condition.Value = value
            condition.Colour = color
            _conditions.Add(condition)
        End Sub

        ''' <summary>The text colour for a row, or Color.Empty when no condition matches.</summary>
        Friend Function RowColour(ByVal row As DataRow) As Color
            If row Is Nothing Then Return Color.Empty
            For Each condition As ColourCondition In _conditions
                If condition.Ordinal < 0 OrElse condition.Ordinal >= row.Table.Columns.Count Then Continue For
                Dim field As Object = row(condition.Ordinal)
                If field Is Nothing OrElse IsDBNull(field) Then Continue For
                If Convert.ToBoolean(field, Globalization.CultureInfo.InvariantCulture) = condition.Value Then Return condition.Colour
            Next
            Return Color.Empty
        End Function

        Friend Shared Function FindColumn(ByVal style As DataGridTableStyle, ByVal name As String) As DataGridColumnStyle
            If style Is Nothing OrElse name Is Nothing Then Return Nothing
            For Each columnStyle As DataGridColumnStyle In style.GridColumnStyles
                If String.Equals(columnStyle.MappingName, name, StringComparison.OrdinalIgnoreCase) Then Return columnStyle
            Next
            Return Nothing
        End Function

        Private Sub AddColumn(ByVal name As String, ByVal caption As String, ByVal type As ColumnType, ByVal format As String, ByVal lookup As LookupFunction)
            Dim centred As Boolean = _centerColumns.IndexOf("|" & name & "|", StringComparison.OrdinalIgnoreCase) >= 0
            Dim headerText As String = Localisation.ResourceManager.GetCaption(caption, _contextName)
            _tableStyle.GridColumnStyles.Add(New TextColumn(Me, name, headerText, type, format, lookup, centred))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _tableStyle.Dispose()
        End Sub

    End Class

End Namespace
