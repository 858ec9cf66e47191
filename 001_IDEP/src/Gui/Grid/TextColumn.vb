Namespace Gui.Grid

    ''' <summary>
    ''' A grid column that draws each cell itself: the field value through the lookup function,
    ''' the format or plain text, a check box for YesNo columns, and the row colour of its
    ''' ColumnStyles. The same text serves searching, sizing and printing.
    ''' </summary>
    Public Class TextColumn
        Inherits DataGridTextBoxColumn

        ''' <summary>
        ''' Source of the per-column width sample (MaxValue) used when measuring, and of the per-row
        ''' text colour (RowColour) used when painting.
        ''' </summary>
        Private ReadOnly _owner As ColumnStyles
        Private ReadOnly _type As ColumnType
        Private ReadOnly _lookup As LookupFunction
        Private ReadOnly _centred As Boolean
        ''' <summary>
        ''' Consulted only by Commit while an edit box is open; when Nothing, every change is
        ''' committed without a check.
        ''' </summary>
        Private _validator As CellValidator
        Private _printWidth As Integer

        ''' <summary>
        ''' Added after the measured text width is rounded up, so text does not touch the cell
        ''' edges.
        ''' </summary>
        Private Const CellPadding As Integer = 8

        Friend Sub New(ByVal owner As ColumnStyles, ByVal name As String, ByVal headerText As String, _
            ByVal type As ColumnType, ByVal format As String, ByVal lookup As LookupFunction, ByVal centred As Boolean)
            MyBase.New()
            _owner = owner
            _type = type
            _lookup = lookup
            _centred = centred
            ' FieldValue reads the row through this name, so an empty or absent name gives cells
            ' empty text.
            MappingName = name
            Me.HeaderText = headerText
            NullText = String.Empty
            ' Format is set only when one is given; FormatValue applies it to IFormattable values
            ' only.
            If Not format Is Nothing Then Me.Format = format
            ' FormatValue formats with the same LocalCulture, so the base column and the painted
            ' and printed text use one culture.
            FormatInfo = Culture.Settings.LocalCulture
            ' Lookup and YesNo columns show something other than the field, so they are not edited.
            Me.ReadOnly = (Not lookup Is Nothing) OrElse type = ColumnType.YesNo
        End Sub

        Friend Property Validator() As CellValidator
            Get
                Return _validator
            End Get
            Set(ByVal value As CellValidator)
                _validator = value
            End Set
        End Property

        ''' <summary>Center for a centred column while ColumnStyles.Centering is on, else Alignment.</summary>
        Public ReadOnly Property RealAlignment() As HorizontalAlignment
            Get
                ' Centering is read through the ColumnStyles type, not the owner, so switching it
                ' changes every centred column at its next paint.
                If _centred AndAlso ColumnStyles.Centering Then Return HorizontalAlignment.Center
                Return Alignment
            End Get
        End Property

        ''' <summary>Width in pixels the column needs to print every row; set by PrepareForPrinting.</summary>
        Public Property PrintWidth() As Integer
            Get
                Return _printWidth
            End Get
            Set(ByVal value As Integer)
                _printWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Measures the header and the text of every row of the grid's view, so PrintWidth holds
        ''' the widest. A column without a mapping prints with width 0.
        ''' </summary>
        Public Sub PrepareForPrinting()
            If String.IsNullOrEmpty(MappingName) Then
                _printWidth = 0
                Return
            End If
            ' A 1x1 bitmap gives a Graphics to measure with, without a screen; Integer.MaxValue
            ' lets every row of the view be measured when no MaxValue sample exists.
            Using bitmap As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bitmap)
                _printWidth = MeasureWidth(g, Integer.MaxValue)
            End Using
        End Sub

        ''' <summary>The text shown in this column for the row at that position of the grid's view.</summary>
        Public Function GetPrintValueAtRow(ByVal row As Integer) As Object
            Dim view As DataView = GridView()
            ' Rows outside the view, and a grid that is not a ListGrid, give empty text instead of
            ' an exception.
            If view Is Nothing OrElse row < 0 OrElse row >= view.Count Then Return String.Empty
            Return GetText(view(row))
        End Function

        ''' <summary>The shown text of this column for one row: lookup, YesNo caption, format or plain.</summary>
        Friend Function GetText(ByVal rowView As DataRowView) As String
            Dim value As Object = FieldValue(rowView)
            ' The lookup receives the raw value, Nothing and DBNull included, so it decides what a
            ' null shows; a Nothing result becomes empty text.
            If Not _lookup Is Nothing Then
                Dim text As String = _lookup(value)
                If text Is Nothing Then Return String.Empty
                Return text
            End If
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            ' The conversion uses the invariant culture: a field holding 1 becomes True and shows
            ' the Yes caption.
            If _type = ColumnType.YesNo Then Return Localisation.Constants.YesNo(Convert.ToBoolean(value, Globalization.CultureInfo.InvariantCulture))
            Return FormatValue(value)
        End Function

        ''' <summary>The width (header, MaxValue sample or the first rows) plus padding.</summary>
        Friend Function MeasureWidth(ByVal g As Graphics, ByVal maxRows As Integer) As Integer
            Dim grid As DataGrid = Nothing
            If Not Me.DataGridTableStyle Is Nothing Then grid = Me.DataGridTableStyle.DataGrid
            Dim font As Font = Control.DefaultFont
            Dim headerFont As Font = Control.DefaultFont
            If Not grid Is Nothing Then
                font = grid.Font
                headerFont = grid.HeaderFont
            End If
            Dim width As Single = g.MeasureString(HeaderText, headerFont).Width
            ' A sample from MaxValue replaces scanning the rows; a YesNo column without one gets
            ' at least 16 pixels for its check box; otherwise the first maxRows rows of the view
            ' are measured.
            Dim sample As String = _owner.MaxValue(MappingName)
            If Not sample Is Nothing Then
                width = Math.Max(width, g.MeasureString(sample, font).Width)
            ElseIf _type = ColumnType.YesNo Then
                width = Math.Max(width, 16)
            Else
                Dim view As DataView = GridView()
                If Not view Is Nothing Then
                    ' With an empty view the loop runs 0 To -1 and does nothing, so the header
                    ' alone sets the width; with maxRows 50 and 1000 rows, rows 0 to 49 are
                    ' measured.
                    For i As Integer = 0 To Math.Min(view.Count, maxRows) - 1
                        width = Math.Max(width, g.MeasureString(GetText(view(i)), font).Width)
                    Next
                End If
            End If
            ' For example, a widest text of 41.3 pixels becomes 42 + 8 = 50.
            Return CInt(Math.Ceiling(width)) + CellPadding
        End Function

        Private Function FormatValue(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            ' Format affects IFormattable values only: a Decimal 1234.5 with "N2" is written in
            ' the local culture's style, while a String ignores Format.
            If Not String.IsNullOrEmpty(Format) AndAlso TypeOf value Is IFormattable Then
                Return CType(value, IFormattable).ToString(Format, Culture.Settings.LocalCulture)
            End If
            Return Convert.ToString(value, Culture.Settings.LocalCulture)
        End Function

        Private Function FieldValue(ByVal rowView As DataRowView) As Object
            If rowView Is Nothing OrElse String.IsNullOrEmpty(MappingName) Then Return Nothing
            ' A field missing from the row's table yields Nothing, so a style for an absent column
            ' paints empty rather than throwing.
            If Not rowView.Row.Table.Columns.Contains(MappingName) Then Return Nothing
            Return rowView(MappingName)
        End Function

        Private Function GridView() As DataView
            If Me.DataGridTableStyle Is Nothing Then Return Nothing
            ' Only a ListGrid exposes DataView; under any other grid, printing and measuring find
            ' no rows.
            Dim grid As ListGrid = TryCast(Me.DataGridTableStyle.DataGrid, ListGrid)
            If grid Is Nothing Then Return Nothing
            Return grid.DataView
        End Function

        Protected Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, _
            ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
            ' The background is filled before the early returns, so rows out of range or not
            ' DataRowViews still get a cleared cell.
            g.FillRectangle(backBrush, bounds)
            If source Is Nothing OrElse rowNum < 0 OrElse rowNum >= source.Count Then Return
            Dim rowView As DataRowView = TryCast(source.List(rowNum), DataRowView)
            If rowView Is Nothing Then Return
            Dim grid As DataGrid = Nothing
            If Not Me.DataGridTableStyle Is Nothing Then grid = Me.DataGridTableStyle.DataGrid

            If _type = ColumnType.YesNo Then
                Dim value As Object = FieldValue(rowView)
                Dim state As ButtonState = ButtonState.Flat
                ' A null field draws an inactive box, True a checked one, False a plain flat one.
                If value Is Nothing OrElse IsDBNull(value) Then
                    state = state Or ButtonState.Inactive
                ElseIf Convert.ToBoolean(value, Globalization.CultureInfo.InvariantCulture) Then
                    state = state Or ButtonState.Checked
                End If
                ' At most 13 pixels, smaller on short rows, and centred: in a 100x20 cell the box
                ' starts 43 pixels right and 3 down.
                Dim size As Integer = Math.Min(13, bounds.Height - 2)
                If size > 0 Then
                    ControlPaint.DrawCheckBox(g, bounds.X + (bounds.Width - size) \ 2, bounds.Y + (bounds.Height - size) \ 2, size, size, state)
                End If
                ' YesNo cells draw no text and ignore the row colour.
                Return
            End If

            Dim colour As Color = _owner.RowColour(rowView.Row)
            Dim brush As Brush = foreBrush
            ' A row colour replaces the foreground only on unselected rows, so selected rows keep
            ' the grid's selection colours; an empty colour leaves foreBrush.
            If Not colour.IsEmpty AndAlso (grid Is Nothing OrElse Not grid.IsSelected(rowNum)) Then brush = New SolidBrush(colour)
            Try
                Dim font As Font = Control.DefaultFont
                If Not grid Is Nothing Then font = grid.Font
                Using layout As New StringFormat()
                    Select Case RealAlignment
                        Case HorizontalAlignment.Center
                            layout.Alignment = StringAlignment.Center
                        Case HorizontalAlignment.Right
                            layout.Alignment = StringAlignment.Far
                        Case Else
                            layout.Alignment = StringAlignment.Near
                    End Select
                    layout.Trimming = StringTrimming.EllipsisCharacter
                    ' The text is inset 2 pixels from the left, top and right, and is cut with an
                    ' ellipsis when too long.
                    Dim area As New RectangleF(bounds.X + 2, bounds.Y + 2, bounds.Width - 4, bounds.Height - 2)
                    g.DrawString(GetText(rowView), font, brush, area, layout)
                End Using
            Finally
                ' Only a brush made here is disposed; foreBrush belongs to the caller.
                If Not brush Is foreBrush Then brush.Dispose()
            End Try
        End Sub

        ''' <summary>Read-only cells get no edit box, so a click only moves the current row.</summary>
        Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, _
            ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
            ' Either the caller's flag or the column's own ReadOnly, set for lookup and YesNo
            ' columns, prevents the edit box.
            If [readOnly] OrElse Me.ReadOnly Then Return
            MyBase.Edit(source, rowNum, bounds, [readOnly], displayText, cellIsVisible)
        End Sub

        ''' <summary>
        ''' A changed cell is first offered to the validator; when it refuses, the edit stays open
        ''' and nothing is written.
        ''' </summary>
        Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
            ' Without a visible edit box there is no typed text to check, so the base Commit runs
            ' at once.
            If Not _validator Is Nothing AndAlso TextBox.Visible Then
                Dim original As Object = GetColumnValueAtRow(dataSource, rowNum)
                Dim current As String = TextBox.Text
                ' Text compared with the value as FormatValue shows it skips the validator when
                ' nothing changed: 3.5 with "N2" shows "3.50", and leaving "3.50" does not call
                ' it.
                If current <> FormatValue(original) Then
                    ' The validator gets the column's index among its table style's columns, along
                    ' with the row number.
                    Dim columnNumber As Integer = Me.DataGridTableStyle.GridColumnStyles.IndexOf(Me)
                    If Not _validator(current, original, rowNum, columnNumber) Then Return False
                End If
            End If
            Return MyBase.Commit(dataSource, rowNum)
        End Function

    End Class

End Namespace
