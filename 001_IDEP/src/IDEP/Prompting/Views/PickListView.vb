' Shows a cache as a pick-list grid and hands back the key of the row the user picks. The caller
' sets Cache and headers (UseHeaders, plus UseColumns when there are not exactly two headers), and
' can set Value, before the view is updated. OnUpdateView then builds the DataView and column
' styles, preselects the row matching Value, re-sorts, and sizes the form. The find box drives
' incremental search. OK or a double-click writes the first column of the current row back to
' Value, or Nothing with Cancel when no valid row is current.
Imports VX = ViewX.ManagedForm
Imports System.Globalization.CultureInfo


Namespace IDEP.Prompting.Views
    Partial Public Class PickListView
        Inherits VX

#Region "Fields and Properties"
        ''' <summary>
        ''' Target number of visible rows for automatic sizing. OnUpdateView resets it to 6 for
        ''' ServiceCodes and to 12 otherwise.
        ''' </summary>
        Private DefaultShowRows As Integer = 12
        Private _dataView As DataView
        Private _columnStyles As Gui.Grid.ColumnStyles
        Private _value As String
        Private _cache As Caching.Cache
        Private _headers() As String
        Private _autoSize As Boolean = True
        Private _columnHeaders() As Caching.CacheColumn
#End Region

        Public Sub New()
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Caps the form at 75% of the working area, so a 1920x1040 area gives at most 1440x780.
        ''' The minimum width is 336 pixels plus six horizontal spacings plus the window frame,
        ''' measured as Width minus ClientWidth.
        ''' </summary>
        Public Sub New(ByVal contextName As String, ByVal showOnly As Boolean)
            Me.New()
            Me.AssignContextName(contextName)
            Me.ConsultOnly() = showOnly

            ' Set the size constraints. Max size is 75% of the working screen area
            Dim MaxWidth As Integer = (Windows.Forms.SystemInformation.WorkingArea.Width * 75) \ 100
            Dim MaxHeight As Integer = (Windows.Forms.SystemInformation.WorkingArea.Height * 75) \ 100
            Me.MaximumSize = New System.Drawing.Size(MaxWidth, MaxHeight)
            Dim frame As Integer = Me.Width - Me.ClientWidth
            Me.MinimumSize = New System.Drawing.Size(336 + 6 * Gui.LayoutManager.HorizontalSpacing + frame, MinimumSize.Height)

            Me.SetIcon(MenuHandling.ImageIndex.PickList)
            Me.ActiveControl = Me.txtFind
            Me.txtFind.TabIndex = 0
            Me.GroupTop.TabIndex = 0
            Me.PanelContents.TabIndex = 1
            Me.SetImage()
        End Sub

        Protected ReadOnly Property Grid() As Gui.Grid.ListGrid
            Get
                Return Me.grdList
            End Get
        End Property


        Protected Property AutomaticSize() As Boolean
            Get
                Return _autoSize
            End Get
            Set(ByVal Value As Boolean)
                _autoSize = Value
            End Set
        End Property
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal Value As String)
                _value = Value
            End Set
        End Property

        Public Property Cache() As Caching.Cache
            Get
                Return _cache
            End Get
            Set(ByVal Value As Caching.Cache)
                _cache = Value
            End Set
        End Property

        ''' <summary>
        ''' The headers name the grid columns and drive styling and sorting, so they must be set
        ''' before OnUpdateView runs.
        ''' </summary>
        Public Sub UseHeaders(ByVal ParamArray headers() As String)
            _headers = headers
        End Sub

        Public Sub UseColumns(ByVal ParamArray columns() As Caching.CacheColumn)
            _columnHeaders = columns
        End Sub

        ''' <summary>
        ''' Setting Nothing shows the find box. Any other text hides the find box and shows this
        ''' label in its place.
        ''' </summary>
        Public Property Info() As String
            Get
                Return Me.lblInfo.Text
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    Me.txtFind.Visible = True
                    Me.lblInfo.Visible = False
                Else
                    Me.txtFind.Visible = False
                    Me.lblInfo.Visible = True
                    Me.lblInfo.Location = txtFind.Location
                    Me.lblInfo.Text = Value
                End If

            End Set
        End Property



        ''' <summary>
        ''' Order matters here: the data view and styles are built first, then the value is located,
        ''' then the list is re-sorted with the saved selection restored, and only then are columns
        ''' sized.
        ''' </summary>
        Protected Overrides Sub OnUpdateView()
            Me.btnPrint.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
            Gui.LayoutManager.Position(Me.btnPrint, Me.GroupButtons, Gui.LayoutManager.AttachPosition.Left)

            grdList.SingleSelectionMode() = True
            If (Not _cache Is Nothing) Then
                ' With exactly two headers the view always takes the Key and Description columns.
                ' Otherwise the columns given to UseColumns are paired with the headers.
                If _headers.Length = 2 Then
                    _dataView = Caching.CacheManager.GetDataView(_cache, New Caching.CacheColumn() {Caching.CacheColumn.Key, _
                      Caching.CacheColumn.Description}, _headers)
                Else
                    _dataView = Caching.CacheManager.GetDataView(_cache, _columnHeaders, _headers)
                End If
                ' Leaving here means no data source is bound and no sizing or title change
                ' happens.
                If _dataView Is Nothing Then Exit Sub 'no rights available
                _columnStyles = New Gui.Grid.ColumnStyles(_cache.Name, ContextName)
                ' Pipe-delimited so each name can be matched between its separators.
                _columnStyles.CenterColumns = "|AdditionalCode|CN8Code|CountryCode|CurrencyCode|DeadLine|Declarant|DeliveryTerms|IsApproved|IsCorrect|IsSent|" & _
                "LineCount|LocationID|PartnerCountry|Procedure|Region|ReturnFlow|ReturnNumber|ReturnPeriod|" & _
                "ReturnType|SendDate|SupplementaryUnit|TransactionCodeA|TransactionCodeB|TransportMode|"

                Dim i As Integer
                For i = 0 To _headers.Length - 1
                    If _headers(i) Is Nothing Then Continue For

                    Select Case _headers(i)
                        Case "SendDate"
                            _columnStyles.AddL(_headers(i), New Gui.Grid.LookupFunction(AddressOf Formatters.FormatDateTime))
                        Case "Declarant"
                            _columnStyles.AddL(_headers(i), New Gui.Grid.LookupFunction(AddressOf Formatters.FormatPsi))
                        Case "EtsFlow"
                            _columnStyles.AddL(_headers(i), New Gui.Grid.LookupFunction(AddressOf Formatters.FormatEtsFlow))
                        Case "GoodsDescription"
                            _columnStyles.AddL(_headers(i), New Gui.Grid.LookupFunction(AddressOf Formatters.LookupGoodsCodeDescription))
                        Case Else
                            _columnStyles.Add(_headers(i), Gui.Grid.ColumnType.Text)
                    End Select
                    ' An empty header is skipped because IndexOf with an empty string returns 0
                    ' and would match.
                    If _headers(i).Length > 0 Then
                        If rightAligment.IndexOf(_headers(i)) >= 0 Then _columnStyles.Column(_headers(i)).Alignment = Windows.Forms.HorizontalAlignment.Right
                    End If
                Next
            End If
            ' Service code rows get double height and half the row count, so the form holds fewer
            ' but taller rows.
            If Me.ContextName = "ServiceCodes" Then
                grdList.PreferredRowHeight = grdList.PreferredRowHeight * 2
                Me.DefaultShowRows = 6
                _columnStyles.MaxValue(Me._headers(1)) = "#%#Auxiliary sea transport services (incl. warehouse, shipping and transit services, harbour and canal X" 'is max possible value
            Else
                Me.DefaultShowRows = 12
            End If
            grdList.UseColumnStyles(_columnStyles)
            grdList.DataSource = _dataView

            ' The initial value is matched against the column the grid is sorted on. Return caches
            ' turn the value into a return number and sort on ReturnNumber. Country code caches
            ' use TotalName when present, else Description. Other caches use the first table
            ' column. SaveSelection keeps the match so it survives the re-sort below. A value that
            ' cannot convert to an integer throws, and the error is reported.
            Try
                If _value <> String.Empty Then
                    If _cache.Name.IndexOf("Return") >= 0 Then 'ReturnPeriod, ReturnType for persistent pick list
                        _value = Formatters.FormatReturnNumber(Convert.ToInt32(_value, InvariantCulture))
                        grdList.SortField = "ReturnNumber"
                    ElseIf _cache.Name.EndsWith("CountryCodes", StringComparison.OrdinalIgnoreCase) Then
                        If _dataView.Table.Columns.Contains("TotalName") Then
                            grdList.SortField = "TotalName"
                        Else
                            grdList.SortField = "Description"
                        End If
                    Else
                        grdList.SortField = _dataView.Table.Columns(0).ColumnName
                    End If
                    grdList.FindExact(_value)
                    grdList.SaveSelection()
                Else
                    grdList.ForceSelect(0)
                End If
            Catch ex As Exception
                EH.Handler.Report(ex, _value)
                ' The error is always reported, but it is rethrown only when critical. Otherwise
                ' the list opens without a preselection.
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, _value)
            End Try
            'L'affichage par défaut de la liste se fait en alphabétique sur la première colonne au moins qu'il existe une autre
            'colonne alphabétique qui composera la liste en trié. La colonne pas défaut dans la liste triée est alors TotalName.
            'Si le tri trié en défaut sur TotalName refonctionne, c'est parce que la liste était vide et donc value = string.empty.
            'C'est donc que nous avions déjà select la colonne par défaut. Donc, nous la resorterons par défaut en ordre alphabétique. 
            If grdList.SortField <> "TotalName" Then
                ' Sorts on the first non-empty header and restores the selection saved earlier.
                For Each f As String In _headers
                    If f Is Nothing OrElse f.Length = 0 Then Continue For
                    grdList.SortField = f
                    grdList.RestoreSelection()
                    Exit For
                Next
            End If
            ' Currencies are located by the CurrencyCode column rather than the sort column.
            If _cache IsNot Nothing AndAlso _cache.Name = "WorldCurrencies" Then
                If _value <> String.Empty Then
                    grdList.FindAndSelect(_value, True, "CurrencyCode")
                Else
                    grdList.ForceSelect(0)
                End If
            End If

            ' AutoSize the Form to comfortably fit 12 rows of data capacity. Otherwise, AutoSize to fit it.
            If _autoSize Then
                ' One row height is added to the visible rows, plus 4 pixels. For example, 12 rows
                ' at 18 pixels gives 13 × 18 + 4 = 238. The width adds the row header and a
                ' vertical scroll bar to the summed column widths.
                Dim LongestHeight As Integer = (DefaultShowRows + 1) * grdList.RowHeight + 4
                Me.SetSize(grdList.AutoSizeColumns() + grdList.RowHeaderWidth + Windows.Forms.SystemInformation.VerticalScrollBarWidth + 6, _
                  LongestHeight)
            Else
                grdList.AutoSizeColumns()
            End If

            ' The title gains the localised "Select" prefix only when choosing is allowed.
            If ConsultOnly = False Then
                Me.Text = Localisation.ResourceManager.GetCaption("Select", "Literal") + ": " + Me.Text
            End If
        End Sub

        Private Sub grdList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.DoubleClick
            'select data and close
            If grdList.HasSelection Then
                Me.OnOkClick()
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Prints the same DataView with the grid's column styles, so the printout follows the
        ''' grid's columns.
        ''' </summary>
        Protected Overridable Sub Print()
            ' Simple print, asking what to print
            Dim printer As Printing.DataGridPrinter = New Printing.DataGridPrinter(_dataView, Me._columnStyles.TableStyle.GridColumnStyles, Me)
            printer.Print(Me.Text)
        End Sub

        Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
            Me.Print()
        End Sub

        ''' <summary>
        ''' CurrentRowIndex indexes the DataView because the view is the grid's data source, so sort
        ''' order is respected.
        ''' </summary>
        Protected ReadOnly Property SelectedRow() As DataRow
            Get
                Return Me._dataView.Item(Me.grdList.CurrentRowIndex).Row
            End Get
        End Property

        ''' <summary>
        ''' An out-of-range index, including -1 for no current row, clears Value and cancels.
        ''' Otherwise Value becomes the row's first column, which is the key when two headers were
        ''' used.
        ''' </summary>
        Protected Overrides Sub OnOkClick()
            If (Me.grdList.CurrentRowIndex < 0 Or Me.grdList.CurrentRowIndex >= _dataView.Count) Then
                _value = Nothing
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                _value = _dataView.Item(grdList.CurrentRowIndex).Row.Item(0).ToString
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If

        End Sub

        Protected Overrides Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)
            MyBase.ShowHelpTopic("Select" & topic, bookmark)
        End Sub

        ''' <summary>
        ''' Every keystroke searches again. Focus is forced back to the find box so typing can
        ''' continue after the grid selection moves.
        ''' </summary>
        Private Sub txtFind_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFind.TextChanged
            grdList.FindAndSelect(txtFind.Value)
            Me.ActiveControl = Me.txtFind
            Me.txtFind.Focus()
        End Sub

        Private Const rightAligment As String = "|Factor|ExchangeRate|"
    End Class
End Namespace
