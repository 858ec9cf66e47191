' Prints a paginated table through System.Drawing.Printing: a title line with page number, a boxed
' block of caption/value headers, a row of column captions, then one row of boxed cells per
' record, and it can save preview pages as GIF or TIFF files. Callers define columns with
' AddColumn and headers with AddHeader, set a GetData callback, then print. For each page,
' OnPrintPage calls PageInitialise and then asks GetData for record after record. The values the
' callback passes to AddData are buffered in _data and drawn by PrintRecord. The helpers share a
' drawing cursor (_x, _y) and the current page's event args in _e, so they only work inside
' OnPrintPage. The page start is drawn on the first record of each page, and a page ends when
' another record of _recordHeight no longer fits.
Option Explicit On
Option Strict On

Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.IO

Namespace Printing

    ''' <summary>
    ''' A PrintDocument whose state is reset per print run in OnBeginPrint and per page in
    ''' PageInitialise. The column PrintWidth values and _verticalStringFormat are not reset, so
    ''' they carry over across pages and runs.
    ''' </summary>
    Public Class MyPrintDocument
        Inherits PrintDocument

#Region " Constructors "

        ''' <summary>
        ''' Builds the pens, fonts and string formats that every page uses, and looks up the
        ''' localised title and progress message under contextName. If a non-critical exception
        ''' occurs, it is reported and the document is left usable but flagged as Broken. Critical
        ''' ones are rethrown wrapped.
        ''' </summary>
        Public Sub New(ByVal contextName As String)
            MyBase.New()
            Try
                _contextName = contextName
                _columns = New ArrayList
                _headers = New ArrayList
                _data = New ArrayList(50)

                _blackPen = New Pen(Color.Black, 0.75F)

                ' The document name combines a fixed prefix with the context's localised "Title"
                ' caption. The Title property is separate and is the text actually drawn on each
                ' page.
                DocumentName = "IDEP.NET" & " " & Localisation.ResourceManager.GetCaption(_contextName, "Title")

                _printingMessage = Localisation.ResourceManager.GetCaption("Printing", _contextName)

                Dim myFace As String
                ' SafePrinting is shared, but it is only read here and in PageInitialise. Fonts
                ' made here keep the face chosen at construction even if the flag changes later,
                ' while column widths measured later follow the flag's value at that time.
                If _safePrinting Then
                    myFace = "Courier New"
                Else
                    myFace = "Tahoma"
                End If
                ' Font slots follow FontIndex: 0 is normal body text, 1 is the smaller
                ' legend/header text, and 2 is bold text used for the title line.
                _font(0) = New Font(myFace, PrintFontSize, FontStyle.Regular, GraphicsUnit.Point, 0)
                _font(1) = New Font(myFace, LEGEND_POINT_SIZE, FontStyle.Regular, GraphicsUnit.Point, 0)
                _font(2) = New Font(myFace, PrintFontSize, FontStyle.Bold, GraphicsUnit.Point, 0)

                ' Column captions are drawn rotated with this format so that tall, narrow columns
                ' can hold long names. PrintPageStart may swap it for the centred horizontal
                ' format _format(1) once the captions fit.
                _verticalStringFormat = New StringFormat
                _verticalStringFormat.FormatFlags = StringFormatFlags.DirectionVertical
                _verticalStringFormat.Alignment = StringAlignment.Far
                _verticalStringFormat.LineAlignment = StringAlignment.Center

                ' PrintData indexes this array with a column's Positioning value, so each
                ' Positioning used must map to a slot that exists here. Slot 3 is used only for
                ' measuring wrapped cell text.
                _format(0) = New StringFormat
                _format(0).Alignment = StringAlignment.Near
                _format(2) = New StringFormat
                _format(2).Alignment = StringAlignment.Far
                _format(3) = New StringFormat
                _format(3).Alignment = StringAlignment.Near
                _format(3).FormatFlags = StringFormatFlags.NoClip
                _format(1) = New StringFormat
                _format(1).Alignment = StringAlignment.Center
                _format(1).LineAlignment = StringAlignment.Center
                ' On a Mono printer page the clip of text drawn in a box hides all of it: no clip.
                _format(0).FormatFlags = StringFormatFlags.NoClip
                _format(1).FormatFlags = StringFormatFlags.NoClip
                _format(2).FormatFlags = StringFormatFlags.NoClip


            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
                ' Callers can test Broken to skip printing a document whose setup failed.
                _broken = True
            End Try
        End Sub

#End Region

#Region " Enum "

        ''' <summary>
        ''' Indexes into _font. Values are kept equal to the array slots because Font reads
        ''' _font(CInt(_currentFont)).
        ''' </summary>
        Private Enum FontIndex
            Normal = 0
            Legend = 1
            PageNumber = 2
        End Enum

#End Region

        ''' <summary>
        ''' When set, OnEndPrint saves the preview pages to this path. An extension ending in "gif"
        ''' selects GIF; anything else selects TIFF.
        ''' </summary>
        Private _saveAsFileName As String
        Public Property SaveAsFileName() As String
            Get
                Return _saveAsFileName
            End Get
            Set(ByVal value As String)
                _saveAsFileName = value
            End Set
        End Property

#Region " Printing "

        ''' <summary>
        ''' Shared by all documents. When true, the monospaced face is used and every column width
        ''' is measured with "W" characters only.
        ''' </summary>
        Private Shared _safePrinting As Boolean
        Public Shared Property SafePrinting() As Boolean
            Get
                Return MyPrintDocument._safePrinting
            End Get
            Set(ByVal Value As Boolean)
                MyPrintDocument._safePrinting = Value
            End Set
        End Property

        ''' <summary>
        ''' Releases the GDI+ fonts, formats and pen, and drops the two callback delegates so the
        ''' document no longer holds their targets. The base disposal still runs if any release
        ''' throws.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing Then
                    Me._currentFont = FontIndex.Normal
                    For i As Integer = 0 To _font.Length - 1
                        If Not _font(i) Is Nothing Then
                            _font(i).Dispose()
                            _font(i) = Nothing
                        End If
                    Next

                    For i As Integer = 0 To _format.Length - 1
                        If Not _format(i) Is Nothing Then
                            _format(i).Dispose()
                            _format(i) = Nothing
                        End If
                    Next

                    If Not _verticalStringFormat Is Nothing Then
                        _verticalStringFormat.Dispose()
                        _verticalStringFormat = Nothing
                    End If

                    If Not _blackPen Is Nothing Then
                        _blackPen.Dispose()
                        _blackPen = Nothing
                    End If

                    _getData = Nothing
                    _progress = Nothing
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

#Region " Page vars "

        ''' <summary>
        ''' Three fonts, indexed by FontIndex. Which one Font returns depends on _currentFont, which
        ''' PrintPageStart switches between Legend and Normal.
        ''' </summary>
        Private _font(2) As Font
        Private _currentFont As FontIndex
        Private _contextName As String
        Private _titleFormat As String
        Private _columns As ArrayList
        Private _headers As ArrayList
        ''' <summary>
        ''' When set, column captions are not printed, and each page starts with only the title and
        ''' the header block.
        ''' </summary>
        Private _noColumns As Boolean
        ''' <summary>
        ''' True when the summed column widths exceed the page width. Captions are then replaced by
        ''' numbers with a separate legend, unless PrintPageStart finds that every caption fits its
        ''' column.
        ''' </summary>
        Private _numberedColumns As Boolean
        ''' <summary>
        ''' Vertical space reserved per record when deciding on a page break. It is the number of
        ''' printed lines a record wraps onto times the font height.
        ''' </summary>
        Private _recordHeight As Integer
        Private _getData As GetData
        Private _progress As ShowProgress
        Private _printingMessage As String

        Private _pageNumber As Integer
        ''' <summary>
        ''' Index passed to GetData. It persists across pages so the next page continues with the
        ''' next record.
        ''' </summary>
        Private _recordIndex As Integer
        ''' <summary>
        ''' False until the title, header block and captions have been drawn on the current page.
        ''' PrintRecord uses it to draw them before the first record.
        ''' </summary>
        Private _pageStarted As Boolean
        ''' <summary>
        ''' Values of the record being built through AddData, one per column in column order. The
        ''' buffer is cleared only when the record is printed.
        ''' </summary>
        Private _data As ArrayList
        Private _dataCount As Integer

        ''' <summary>
        ''' Set by ResetHeader to force a page break before the next record even if space remains.
        ''' </summary>
        Private _needNewPage As Boolean

        Private _bounds As Rectangle
        Private _wrapping As Boolean
        ''' <summary>
        ''' Event args of the page being printed. They are valid only while OnPrintPage runs, and
        ''' every drawing and measuring helper uses their Graphics.
        ''' </summary>
        Private _e As System.Drawing.Printing.PrintPageEventArgs
        ''' <summary>
        ''' Drawing cursor (_x, _y) and the page origin it returns to. Units are hundredths of an
        ''' inch.
        ''' </summary>
        Private _x, _y, _left, _top As Integer
        Private _pageWidth As Integer

        ''' <summary>
        ''' Width, in characters, used when AddColumn is given 0.
        ''' </summary>
        Private Const DEFAULT_WIDTH As Integer = 12
        Protected ReadOnly Property Bounds() As Rectangle
            Get
                Return _bounds
            End Get
        End Property

        Private _broken As Boolean
        Public ReadOnly Property Broken() As Boolean
            Get
                Return _broken
            End Get
        End Property

#End Region

#Region " Printing visual settings "

        Private Const TITLE_POINT_SIZE As Single = 7.8
        Public Const PrintFontSize As Single = 7.8
        Private Const NORMAL_POINT_SIZE As Single = 7.8
        Private Const LEGEND_POINT_SIZE As Single = 6.5
        ''' <summary>
        ''' The spacing constants are in page units (hundredths of an inch). HORIZONTAL_SPACING also
        ''' serves as the vertical gap above and below the boxed header and legend blocks.
        ''' </summary>
        Private Const VERTICAL_SPACING As Integer = 4
        Private Const HORIZONTAL_SPACING As Integer = 4
        Private Const PADDING As Integer = 1
        Private Const LEFT_ALIGNED_PADDING As Integer = 5

        Private ReadOnly BLACK_BRUSH As Brush = Brushes.Black
        Private _blackPen As Pen
        ''' <summary>
        ''' Generous layout area for measuring rotated captions, so the measured height gives the
        ''' caption's full length.
        ''' </summary>
        Private ReadOnly _defaultLayoutSize As New SizeF(1000.0F, 1000.0F)
        Private _verticalStringFormat As StringFormat
        Private _format(3) As StringFormat

        ''' <summary>
        ''' One caption/value pair for the header block at the top of each page.
        ''' </summary>
        Private Class Header
            Public Sub New(ByVal fieldName As String, ByVal contextName As String, ByVal value As String)
                MyBase.New()
                If Not fieldName Is Nothing Then
                    ' Field names starting with "anon-" print with no caption, only their value.
                    If fieldName.StartsWith("anon-") Then
                        _caption = String.Empty
                    ElseIf contextName Is Nothing Then
                        _caption = fieldName
                    Else
                        _caption = Localisation.ResourceManager.GetCaption(fieldName, contextName)
                    End If

                    ' The separator is added only to a non-empty caption, so anonymous headers get
                    ' no stray ": ".
                    If Not _caption Is Nothing AndAlso _caption.Length > 0 Then
                        _caption &= ": "
                    End If

                    If Not value Is Nothing Then
                        ' A trailing newline on the value is stripped. It marks a header that ends
                        ' its row of the header block instead of sharing the row with the next
                        ' header.
                        If value.EndsWith(System.Environment.NewLine) Then
                            _newLine = True
                            _value = value.Substring(0, value.Length - System.Environment.NewLine.Length)
                        Else
                            _value = value
                        End If
                    End If
                End If
            End Sub
            Private _caption As String
            Private _value As String
            Private _newLine As Boolean

            Public ReadOnly Property NewLine() As Boolean
                Get
                    Return _newLine
                End Get
            End Property
            Public ReadOnly Property Caption() As String
                Get
                    Return _caption
                End Get
            End Property
            ''' <summary>
            ''' Empty values are returned as Nothing, so PrintHeader skips headers whose value is
            ''' empty or Nothing.
            ''' </summary>
            Public ReadOnly Property Value() As String
                Get
                    If _value Is Nothing Then
                        Return Nothing
                    End If
                    If _value.Length = 0 Then
                        Return Nothing
                    End If
                    Return _value
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A table column. Width is a character count when positive and a fixed print width when
        ''' negative. PrintWidth is the measured width in page units, filled once by PageInitialise.
        ''' </summary>
        Private Class Column
            Public Sub New(ByVal fieldName As String, ByVal contextName As String, ByVal width As Integer, ByVal position As Positioning)
                MyBase.New()
                _fieldName = fieldName
                If contextName Is Nothing Then
                    _caption = fieldName
                Else
                    _caption = Localisation.ResourceManager.GetCaption(fieldName, contextName)
                End If

                _width = width
                ' Left-aligned columns get extra room because PrintData offsets their text. For
                ' example, width 12 becomes 13 characters, and width -40 becomes -45, which prints
                ' 47 units wide.
                If position = Positioning.Left Then
                    If _width < 0 Then
                        _width -= LEFT_ALIGNED_PADDING
                    Else
                        _width += PADDING
                    End If
                End If

                _position = position

            End Sub
            Private _width As Integer
            Private _position As Positioning
            Private _fieldName As String
            Private _caption As String
            Private _printWidth As Integer

            Public ReadOnly Property FieldName() As String
                Get
                    Return _fieldName
                End Get
            End Property

            Public Property PrintWidth() As Integer
                Get
                    Return _printWidth
                End Get
                Set(ByVal Value As Integer)
                    _printWidth = Value
                End Set
            End Property

            Public ReadOnly Property Width() As Integer
                Get
                    Return _width
                End Get
            End Property

            Public ReadOnly Property Caption() As String
                Get
                    Return _caption
                End Get
            End Property

            Public ReadOnly Property Alignment() As Positioning
                Get
                    Return _position
                End Get
            End Property
        End Class


        Public Property Title() As String
            Get
                Return _titleFormat
            End Get
            Set(ByVal value As String)
                ' The date and time are fixed when the title is set. The page number is left as a
                ' {0} placeholder, which PrintTitle fills on each page. For example, value "Stock"
                ' prints as "Stock", the date/time, then "- 3 -" on page 3. The getter returns
                ' this pattern, not the value assigned.
                Me._titleFormat = String.Format(Culture.Settings.LocalCulture, "{0}   {1:dd/MM/yyyy HH:mm}       - {{0}} -", value, DateTime.Now)
            End Set
        End Property

        Public Property Printer() As String
            Get
                Return PrinterSettings.PrinterName
            End Get
            Set(ByVal Value As String)
                PrinterSettings.PrinterName = value
            End Set
        End Property

        Public Property Landscape() As Boolean
            Get
                Return DefaultPageSettings.Landscape
            End Get
            Set(ByVal value As Boolean)
                DefaultPageSettings.Landscape = value
            End Set
        End Property

        Public Property GetData() As GetData
            Get
                Return _getData
            End Get
            Set(ByVal value As GetData)
                _getData = value
            End Set
        End Property

        Public Property ShowProgress() As ShowProgress
            Get
                Return _progress
            End Get
            Set(ByVal value As ShowProgress)
                _progress = value
            End Set
        End Property

        Public Property NoColumns() As Boolean
            Get
                Return _noColumns
            End Get
            Set(ByVal value As Boolean)
                _noColumns = value
            End Set
        End Property

        Private ReadOnly Property Font() As Font
            Get
                Return _font(CInt(_currentFont))
            End Get
        End Property

        ''' <summary>
        ''' Depends on _currentFont, so the same call returns different heights while PrintPageStart
        ''' draws legend text.
        ''' </summary>
        Private ReadOnly Property FontHeight() As Integer
            Get
                ' In hundredths of an inch, the unit pages are laid out in, whatever the page unit
                ' (points on Mono's printer, see PageInitialise).
                Return CInt(Font.GetHeight(100.0F))
            End Get
        End Property

        ''' <summary>
        ''' Returns a new list of the columns' field names in print order, so changes to it do not
        ''' affect the columns.
        ''' </summary>
        Protected ReadOnly Property Columns() As ArrayList
            Get
                Dim re As New ArrayList
                For Each co As Column In _columns
                    re.Add(co.FieldName)
                Next
                Return re
            End Get
        End Property

        ''' <summary>
        ''' Moves the cursor down one line of the current font, leaving a blank line.
        ''' </summary>
        Public Sub Separator()
            NewLine(0)
        End Sub

        ''' <summary>
        ''' Decimals and Doubles are turned into text now, with the print number and exchange-rate
        ''' formats of the local culture. Other values are kept as objects and converted with
        ''' ToString when drawn. Each call fills the next column of the current record.
        ''' </summary>
        Public Sub AddData(ByVal value As Object)
            If TypeOf value Is Decimal Then
                _data.Add(CType(value, Decimal).ToString(Culture.Settings.PrintNumberFormat, Culture.Settings.LocalCulture))
            ElseIf TypeOf value Is Double Then
                _data.Add(CType(value, Double).ToString(Culture.Settings.PrintExchangeRateFormat, Culture.Settings.LocalCulture))
            Else
                _data.Add(value)
            End If
            _dataCount += 1
        End Sub
        ''' <summary>
        ''' Adds a left-aligned column of the default width.
        ''' </summary>
        Public Sub AddColumn(ByVal caption As String)
            AddColumn(caption, 0, Positioning.Left)
        End Sub

        ''' <summary>
        ''' A Nothing field name adds no column. A width of 0 means DEFAULT_WIDTH characters. The
        ''' caption is looked up under the document's context.
        ''' </summary>
        Public Sub AddColumn(ByVal fieldName As String, ByVal width As Integer, ByVal alignment As Positioning)
            If Not fieldName Is Nothing Then
                If width = 0 Then
                    width = DEFAULT_WIDTH
                End If
                _columns.Add(New Column(fieldName, _contextName, width, alignment))
            End If
        End Sub

        ''' <summary>
        ''' Headers with no field name are ignored. They are printed at the top of every page until
        ''' ResetHeader clears them.
        ''' </summary>
        Public Sub AddHeader(ByVal fieldName As String, ByVal value As String)
            If fieldName Is Nothing OrElse fieldName.Length = 0 Then
                Exit Sub
            End If
            _headers.Add(New Header(fieldName, _contextName, value))
        End Sub

        ''' <summary>
        ''' Returns False when no progress callback is set. Otherwise it returns the callback's
        ''' answer, passing the localised printing message with the percentage.
        ''' </summary>
        Protected Function ReportProgress(ByVal percentage As Integer) As Boolean
            If _progress Is Nothing Then
                Return False
            Else
                Return _progress(percentage, _printingMessage)
            End If
        End Function

        ''' <summary>
        ''' Clears the header block. If a page is already under way, it also forces a page break so
        ''' the next page can start with new headers.
        ''' </summary>
        Protected Sub ResetHeader()
            _headers.Clear()
            If _pageStarted Then
                _needNewPage = True
            End If
        End Sub

        ''' <summary>
        ''' Resets the per-page state and measures the page. On first use it also fixes each
        ''' column's print width and derives whether captions must be numbered and how much height a
        ''' record needs.
        ''' </summary>
        Private Sub PageInitialise(ByVal e As PrintPageEventArgs)
            _currentFont = FontIndex.Normal
            _wrapping = False
            ' Anti-aliased text is used only when the visible clip covers the whole page width.
            If e.Graphics.VisibleClipBounds.Width >= e.PageBounds.Width Then
                e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            End If
            ' Mono's printer graphics (no clip) draw text in points whatever the page unit: in
            ' points scaled to hundredths of an inch text and lines land alike.
            If e.Graphics.VisibleClipBounds.Width <= 0 AndAlso e.Graphics.PageUnit <> GraphicsUnit.Point Then
                e.Graphics.PageUnit = GraphicsUnit.Point
                e.Graphics.ScaleTransform(0.72F, 0.72F)
            End If
            Dim size As Size = Utility.GetHardPageSize(e.Graphics, e.PageBounds)
            _bounds = New Rectangle(0, 0, size.Width, size.Height)
            _e = e
            _top = _bounds.Top
            _left = _bounds.Left
            _y = _top : _x = _left
            ' Keeps a 10-unit margin at the right and bottom edges of the hard page size.
            _bounds.Width -= 10
            _bounds.Height -= 10
            _pageWidth = _bounds.Width - _left

            Dim tWidth As Integer = 0
            For Each co As Column In _columns
                ' Width is measured only once per column, and PrintPageStart may widen it later,
                ' so it stays the same on every page.
                If co.PrintWidth = 0 Then
                    ' A negative Width is a fixed width. For example, -45 gives a print width of
                    ' 47.
                    If co.Width < 0 Then
                        co.PrintWidth = -co.Width + 2
                    ElseIf _safePrinting Then
                        ' In safe printing every character is reserved as a "W". Otherwise two
                        ' "W"s are followed by digit-width "0"s, so a 12-character column measures
                        ' "WW" plus ten "0"s. The extra 2 leaves room for the box lines.
                        co.PrintWidth = e.Graphics.MeasureString(New String("W"c, co.Width), _font(0)).ToSize().Width + 2
                    ElseIf co.Width <= 2 Then
                        co.PrintWidth = e.Graphics.MeasureString(New String("W"c, co.Width), _font(0)).ToSize().Width + 2
                    Else
                        co.PrintWidth = e.Graphics.MeasureString(New String("W"c, 2) & New String("0"c, co.Width - 2), _font(0)).ToSize().Width + 2
                    End If
                End If
                tWidth += co.PrintWidth
            Next

            _numberedColumns = (tWidth > _pageWidth)
            ' Number of printed lines a record wraps onto, times the line height. For example,
            ' columns totalling 1500 on a 1000-wide page need 2 lines, so with a 12-unit font a
            ' record reserves 24.
            _recordHeight = CInt(Math.Ceiling(CDbl(tWidth) / CDbl(_pageWidth))) * FontHeight
            _pageStarted = False
            _needNewPage = False
        End Sub

        ''' <summary>
        ''' Returns the cursor to the left margin. An h of 0 advances by one line of the current
        ''' font; any other h advances by exactly h, such as a row or caption height.
        ''' </summary>
        Private Sub NewLine(ByVal h As Integer)
            _x = _left
            If h = 0 Then
                _y += FontHeight
            Else
                _y += h
            End If
        End Sub

        ''' <summary>
        ''' True when an item of width w placed at the cursor would reach or pass the right edge, in
        ''' which case the caller starts a new line first.
        ''' </summary>
        Private Function NewLineNeeded(ByVal w As Integer) As Boolean
            Return (_x + w) >= _bounds.Right
        End Function
        ''' <summary>
        ''' True when a forced break is pending or when height h at the cursor would reach the
        ''' bottom edge. PrintLine passes 0 to check only that the cursor is still above the bottom.
        ''' </summary>
        Private Function NeedNewPage(ByVal h As Integer) As Boolean
            If _needNewPage Then
                Return True
            End If
            Return (_y + h) >= _bounds.Bottom
        End Function

        ''' <summary>
        ''' Measures text laid out in a box. Horizontally it uses width w and wraps without
        ''' clipping, giving the height a wrapped cell needs. Vertically it uses the caption format,
        ''' so Height gives the length of a rotated caption. Nothing measures as empty.
        ''' </summary>
        Private Function MeasureString(ByVal value As Object, ByVal vertical As Boolean, ByVal w As Integer) As Size
            If value Is Nothing Then
                Return Size.Empty
            End If
            If Not vertical Then
                Dim layoutArea As New SizeF(CSng(w), 1000.0F)
                Dim chars As Integer
                Dim lines As Integer
                Return _e.Graphics.MeasureString(value.ToString(), Font, layoutArea, _format(3), chars, lines).ToSize()
            Else
                Dim chars As Integer
                Dim lines As Integer
                Return _e.Graphics.MeasureString(value.ToString(), Font, _defaultLayoutSize, _verticalStringFormat, chars, lines).ToSize()
            End If
        End Function

        ''' <summary>
        ''' Single-line width of text in the current font. Nothing measures as 0.
        ''' </summary>
        Private Function MeasureString(ByVal value As String) As Integer
            If value Is Nothing Then
                Return 0
            End If
            Return _e.Graphics.MeasureString(value, Font).ToSize().Width
        End Function

        Private ReadOnly Property PrintColumn(ByVal index As Integer) As Column
            Get
                Return CType(_columns(index), Column)
            End Get
        End Property

        ''' <summary>
        ''' Advances the page count, fills the title pattern's placeholder with it, and draws the
        ''' result in bold. The cursor then moves down one and a half normal lines; for example, a
        ''' height of 12 gives 18.
        ''' </summary>
        Private Sub PrintTitle()
            _pageNumber += 1
            Dim t As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, _titleFormat, _pageNumber)
            _e.Graphics.DrawString(t, _font(FontIndex.PageNumber), BLACK_BRUSH, _x, _y)
            NewLine((FontHeight * 3) \ 2)
        End Sub

        ''' <summary>
        ''' Draws one header as caption and value, with all captions aligned to width w1 and values
        ''' to width w2. It wraps to a new line when the pair would not fit. A w2 of 0 marks a
        ''' header that ends its row.
        ''' </summary>
        Private Sub PrintHeader(ByVal h As Header, ByVal w1 As Integer, ByVal w2 As Integer)
            ' Comparing a string with Nothing using = is also true for an empty string, so headers
            ' without a value are not drawn at all.
            If h.Value = Nothing Then
                Exit Sub
            End If

            If NewLineNeeded(w1 + w2 + HORIZONTAL_SPACING) Then
                NewLine(0)
            End If
            _x += HORIZONTAL_SPACING
            _e.Graphics.DrawString(h.Caption, Font, BLACK_BRUSH, _x, _y)
            _x += w1
            _e.Graphics.DrawString(h.Value, Font, BLACK_BRUSH, _x, _y)
            _x += w2
            _x += HORIZONTAL_SPACING
            If w2 = 0 Then
                NewLine(0)
            End If
        End Sub

        ''' <summary>
        ''' Lets derived code draw free text lines. A True result means the page is full and nothing
        ''' was drawn, so the caller should stop and continue on another page.
        ''' </summary>
        Protected Function PrintLine(ByVal value As String) As Boolean
            If NeedNewPage(0) Then
                Return True
            End If

            _e.Graphics.DrawString(value, Font, BLACK_BRUSH, _x, _y)
            NewLine(0)
            Return False
        End Function

        ''' <summary>
        ''' Draws one "n: caption" entry of the numbered-column legend in a slot of width w. Slots
        ''' flow left to right and wrap when the next one would not fit.
        ''' </summary>
        Private Sub PrintColumnLegend(ByVal c As Column, ByVal index As Integer, ByVal w As Integer)
            If NewLineNeeded(w + HORIZONTAL_SPACING) Then
                NewLine(0)
            End If
            Dim caption As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}: {1}", index, c.Caption)
            _x += HORIZONTAL_SPACING
            _e.Graphics.DrawString(caption, Font, BLACK_BRUSH, _x, _y)
            _x += w
            _x += HORIZONTAL_SPACING
        End Sub

        ''' <summary>
        ''' Draws a caption box of width PrintWidth and height h. It wraps to a new row of height h
        ''' when the box would pass the right edge. The box shows the column's number when numbering
        ''' is on, otherwise its caption.
        ''' </summary>
        Private Sub PrintColumnHeader(ByVal c As Column, ByVal index As Integer, ByVal h As Integer)
            Dim w As Integer = c.PrintWidth
            If NewLineNeeded(w) Then
                NewLine(h)
            End If
            _e.Graphics.DrawRectangle(_blackPen, _x, _y, w, h)
            If _numberedColumns Then
                Dim layoutRectangle As New RectangleF(CSng(_x), CSng(_y), CSng(w), CSng(h))
                _e.Graphics.DrawString(index.ToString(System.Globalization.CultureInfo.InvariantCulture), Font, Brushes.Black, layoutRectangle, _format(1))
            Else
                Dim layoutRectangle As New RectangleF(CSng(_x), CSng(_y), CSng(w), CSng(h - 2))
                ' After PrintPageStart swaps in the horizontal centred format, the flag is clear
                ' and the caption is drawn directly. While the vertical flag is set, the rotated
                ' drawing below is used.
                If (_verticalStringFormat.FormatFlags And StringFormatFlags.DirectionVertical) = 0 Then
                    _e.Graphics.DrawString(c.Caption, Font, Brushes.Black, layoutRectangle, _verticalStringFormat)
                Else
                    ' Mono's GDI+ draws no vertical text in a box: the caption is drawn across the
                    ' box turned a quarter clockwise, aligned the same way and not clipped.
                    Dim state As Drawing2D.GraphicsState = _e.Graphics.Save()
                    ' The origin moves to the box's top-right corner and turns 90 degrees, so the
                    ' box's height becomes the text's width and its width becomes the text's
                    ' height.
                    _e.Graphics.TranslateTransform(layoutRectangle.Right, layoutRectangle.Top)
                    _e.Graphics.RotateTransform(90.0F)
                    Using across As New StringFormat(_verticalStringFormat)
                        across.FormatFlags = StringFormatFlags.NoClip
                        _e.Graphics.DrawString(c.Caption, Font, Brushes.Black, New RectangleF(0, 0, layoutRectangle.Height, layoutRectangle.Width), across)
                    End Using
                    _e.Graphics.Restore(state)
                End If
            End If
            _x += w
        End Sub

        ''' <summary>
        ''' Draws one cell box of the shared row height h and its text in the column's alignment.
        ''' Like the captions, a cell that would pass the right edge wraps to a new row of boxes.
        ''' </summary>
        Private Sub PrintData(ByVal c As Column, ByVal data As Object, ByVal h As Integer)
            Dim w As Integer = c.PrintWidth
            If NewLineNeeded(w) Then
                NewLine(h)
            End If
            _e.Graphics.DrawRectangle(_blackPen, _x, _y, w, h)
            If Not data Is Nothing Then
                Dim align As Positioning = c.Alignment
                Dim printArea As RectangleF
                ' Left-aligned text starts 5 units inside the box; other alignments start 1 unit
                ' inside.
                If align = Positioning.Left Then
                    printArea = New RectangleF(CSng(_x + HORIZONTAL_SPACING + 1), CSng(_y), CSng(w), CSng(h))
                Else
                    printArea = New RectangleF(CSng(_x + PADDING), CSng(_y), CSng(w), CSng(h))
                End If
                _e.Graphics.DrawString(data.ToString(), Font, Brushes.Black, printArea, _format(align))
            End If
            _x += w
        End Sub

        ''' <summary>
        ''' Draws the top of a page in this order: title, header block, then, when withList is set
        ''' and columns exist, either the numbered legend plus numbered captions or the full
        ''' captions. It finishes with the normal font active and the page marked as started.
        ''' </summary>
        Private Sub PrintPageStart(ByVal withList As Boolean)

            PrintTitle()

            ' Header and legend text use the smaller legend font. The normal font is restored
            ' before any record is drawn.
            _currentFont = FontIndex.Legend

            If _headers.Count > 0 Then
                Dim h1 As Integer = 0
                Dim h2 As Integer = 0
                Dim y1 As Integer = _y
                For Each hd As Header In _headers
                    ' h1 is the widest caption and h2 the widest value among headers that share
                    ' rows, so values line up in one column. Headers that end their row do not
                    ' widen that value column.
                    h1 = Math.Max(h1, MeasureString(hd.Caption))
                    If Not hd.NewLine Then
                        h2 = Math.Max(h2, MeasureString(hd.Value))
                    End If
                Next
                For Each hd As Header In _headers
                    If hd.NewLine Then
                        PrintHeader(hd, h1, 0)
                    Else
                        PrintHeader(hd, h1, h2)
                    End If
                Next
                NewLine(0)
                _y += HORIZONTAL_SPACING
                ' Frames the whole header block, from where it began to the spacing after its last
                ' line, across the page width.
                _e.Graphics.DrawRectangle(_blackPen, _left, y1, _pageWidth, _y - y1)
                _y += HORIZONTAL_SPACING
            End If

            If Not withList Then
                _currentFont = FontIndex.Normal
                _pageStarted = True
                Exit Sub
            End If
            ' Default caption height for numbered columns: one legend-font line plus 4. Unnumbered
            ' captions replace it with the measured rotated height.
            Dim h As Integer = FontHeight + 4
            If Not _noColumns AndAlso _columns.Count > 0 Then
                Dim y1 As Integer = _y

                Dim fits As Boolean = True
                For Each c As Column In _columns
                    If MeasureString(c.Caption) > c.PrintWidth Then
                        fits = False
                    End If
                Next

                ' When every caption fits its column across, captions are drawn horizontally and
                ' unnumbered even if the table wraps. The swap is not undone, so later pages keep
                ' the horizontal format.
                If fits Then
                    _numberedColumns = False
                    _verticalStringFormat = _format(1)
                End If

                Dim n As Integer = 0
                If _numberedColumns Then
                    Dim hh As Integer = 0
                    For Each co As Column In _columns
                        ' Each legend slot is sized for the longest caption with a two-digit
                        ' number prefix, so all slots are equal in width.
                        hh = Math.Max(hh, MeasureString("99: " & co.Caption))
                    Next
                    n = 0
                    For Each co As Column In _columns
                        n += 1
                        Dim w As Integer = MeasureString(n.ToString(System.Globalization.CultureInfo.InvariantCulture)) + 2
                        ' A column is widened if needed so that its number fits its caption box.
                        co.PrintWidth = Math.Max(co.PrintWidth, w)
                        PrintColumnLegend(co, n, hh)
                    Next
                    NewLine(0)

                    _y += HORIZONTAL_SPACING
                    _e.Graphics.DrawRectangle(_blackPen, _left, y1, _pageWidth, _y - y1)
                    _y += HORIZONTAL_SPACING

                Else
                    h = 0
                    For Each co As Column In _columns
                        ' Caption height is the longest caption measured with the caption format.
                        ' Wrapping of cell text is switched on only when some column uses Wrap
                        ' alignment.
                        h = Math.Max(h, MeasureString(co.Caption, True, co.PrintWidth).Height)
                        If co.Alignment = Positioning.Wrap Then
                            _wrapping = True
                        End If
                    Next
                    h += 4
                End If

                n = 0
                For Each co As Column In _columns
                    n += 1
                    PrintColumnHeader(co, n, h)
                Next
                NewLine(h)
            End If
            _currentFont = FontIndex.Normal
            _pageStarted = True
        End Sub

        ''' <summary>
        ''' Prints the buffered record, if any, drawing the page start first on the first record of
        ''' a page. Values are matched to columns by position, so a record must not hold more values
        ''' than there are columns. The buffer is emptied afterwards.
        ''' </summary>
        Private Sub PrintRecord()
            Dim c As Column
            If _data.Count = 0 Then
                Exit Sub
            End If
            If Not _pageStarted Then
                PrintPageStart(True)
            End If
            Dim h As Integer = FontHeight
            ' Wrap columns can make the row taller: every cell uses the height of the tallest
            ' wrapped value, with at least one font line.
            If _wrapping Then
                Dim i As Integer = 0
                For Each c In Me._columns
                    If c.Alignment = Positioning.Wrap Then
                        h = Math.Max(h, MeasureString(_data(i), False, c.PrintWidth).Height)
                    End If
                    i += 1
                Next
            End If
            Dim index As Integer = 0
            For Each value As Object In _data
                c = PrintColumn(index)
                PrintData(c, value, h)
                index += 1
            Next
            NewLine(h)
            _data.Clear()
            _dataCount = 0
        End Sub

        ''' <summary>
        ''' Restarts page numbering and the record index at 0 for each print run, so printing again
        ''' (for example after a preview) starts from the first record.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As PrintEventArgs)
            _pageStarted = False
            _pageNumber = 0
            _recordIndex = 0

            MyBase.OnBeginPrint(e)
        End Sub

        ''' <summary>
        ''' After the run, when a save path is set, copies each preview page image to the file or
        ''' files. Pages must therefore have been rendered by a PreviewPrintController. Exceptions
        ''' are reported, and only critical ones are rethrown.
        ''' </summary>
        Protected Overrides Sub OnEndPrint(ByVal e As PrintEventArgs)

            If Not _saveAsFileName Is Nothing Then
                Try
                    ' probeerseltje am BMP's naar GIF's of TIFF's te converteren...
                    Dim ppis As PreviewPageInfo() = CType(PrintController, PreviewPrintController).GetPreviewPageInfo()

                    Dim saveAsGif As Boolean = _saveAsFileName.EndsWith("gif", StringComparison.InvariantCultureIgnoreCase)

                    Dim m_encoder_object As Encoder = Encoder.SaveFlag
                    Dim m_eps As EncoderParameters = Nothing
                    Dim m_enc_info As ImageCodecInfo = Nothing
                    Dim m_mime_type As String = Nothing
                    If saveAsGif Then
                        m_mime_type = "image/gif"
                        m_eps = New EncoderParameters(1)
                        m_eps.Param(0) = New EncoderParameter(m_encoder_object, 9L)
                    Else
                        m_mime_type = "image/tiff"
                        m_eps = New EncoderParameters(2)
                        m_eps.Param(0) = New EncoderParameter(m_encoder_object, EncoderValue.MultiFrame)
                        m_eps.Param(1) = New EncoderParameter(Encoder.Compression, EncoderValue.CompressionLZW)
                    End If
                    ' Picks the installed encoder matching the chosen MIME type. Without one,
                    ' nothing is saved and this method returns before the base end-print handling
                    ' runs.
                    For Each enc_info As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
                        If enc_info.MimeType = m_mime_type Then
                            m_enc_info = enc_info
                            Exit For
                        End If
                    Next
                    If m_enc_info Is Nothing Then
                        Exit Sub
                    End If

                    ' GIF has no multi-page form here, so each page gets its own file. The first
                    ' uses the given name; later ones drop the extension and add a three-digit
                    ' page index. For example, report.gif, report001.gif, report002.gif.
                    If saveAsGif Then
                        Dim fname As String
                        For i As Integer = 0 To ppis.Length - 1
                            If i > 0 Then
                                fname = Path.ChangeExtension(_saveAsFileName, vbNullString) & i.ToString("000", System.Globalization.CultureInfo.InvariantCulture) & ".gif"
                            Else
                                fname = _saveAsFileName
                            End If
                            Dim gifBitmap As Bitmap = New Bitmap(ppis(i).Image)
                            gifBitmap.Save(fname, ImageFormat.Gif)
                            gifBitmap.Dispose()
                        Next
                    Else
                        Dim bitmap1 As Bitmap = Nothing
                        If ppis.Length > 0 Then

                            ' TIFF pages go into one multi-frame file. The first page opens it
                            ' with MultiFrame and LZW compression, each further page is appended
                            ' as a new page frame, and a final Flush closes the file.
                            bitmap1 = New Bitmap(ppis(0).Image)
                            Try
                            bitmap1.Save(_saveAsFileName, m_enc_info, m_eps)

                            m_eps.Param(0) = New EncoderParameter(m_encoder_object, EncoderValue.FrameDimensionPage)
                            For i As Integer = 1 To ppis.Length - 1
                                Dim bitmap2 As Bitmap = New Bitmap(ppis(i).Image)
                                bitmap1.SaveAdd(bitmap2, m_eps)
                                bitmap2.Dispose()
                            Next
                            m_eps.Param(0) = New EncoderParameter(m_encoder_object, EncoderValue.Flush)
                            bitmap1.SaveAdd(m_eps)

                            Finally
                            bitmap1.Dispose()
                            End Try

                            ' Cleared so that a later print run of this document does not write
                            ' the file again.
                            _saveAsFileName = Nothing
                        End If
                    End If

                Catch ex As Exception
                    EH.Handler.Report(ex)
                    If EH.Handler.IsCritical(ex) Then
                        Throw New EH.AppException(ex)
                    End If
                End Try

            End If

            MyBase.OnEndPrint(e)

            IDEP.Main.ClosePreviewDialogIfAllowed()
        End Sub

        ''' <summary>
        ''' Prints one page. Records are fetched from GetData by index and printed until the next
        ''' record's height would not fit, and the page is marked as having more pages while records
        ''' remain or one is still buffered. Without a callback, only the page start with captions
        ''' is printed, on a single page.
        ''' </summary>
        Protected Overrides Sub OnPrintPage(ByVal e As PrintPageEventArgs)
            MyBase.OnPrintPage(e)
            Try
                PageInitialise(e)

                If _getData Is Nothing Then
                    PrintPageStart(True)
                    e.HasMorePages = False
                    Exit Sub
                End If

                Dim more As Boolean

                '  This needs to go here as also printing from PreviewDlg sometimes resets _record!!!
                If _data.Count = 0 Then
                    ' A record left in the buffer by the previous page is printed first, before
                    ' the next one is fetched.
                    more = _getData(Me, _recordIndex)
                Else
                    more = True
                End If

                While more
                    PrintRecord()
                    _recordIndex += 1
                    more = _getData(Me, _recordIndex)
                    ' The record just fetched stays buffered when the page breaks, and the next
                    ' call prints it at the top of the new page.
                    If NeedNewPage(_recordHeight) Then
                        e.HasMorePages = more OrElse _data.Count > 0
                        Exit Sub
                    End If
                End While

                ' Prints whatever the last GetData call buffered while also returning False.
                PrintRecord()

                ' When no record was printed, the page still gets its title and header block,
                ' without a column list.
                If Not _pageStarted Then
                    PrintPageStart(False)
                End If
                e.HasMorePages = False

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            End Try
        End Sub

#End Region

#End Region

    End Class
End Namespace
