' Shows the lines of one return in a paged list, with a header box that summarises the return and
' a scroll bar that picks which chunk of lines the adapter loads. The constructor takes the
' adapter and dataset from the actor, hooks grid selection and sets up the pager. The adapter's
' ChunksChanged event reconfigures the pager, and moving the pager refills the shared dataset from
' the chosen chunk and then updates the actor. FindAndSelect and MoveLast move the pager to the
' right chunk before selecting in the grid, while the Load handler lays out the header labels.
Namespace IDEP.Views
Partial Public Class LineList : Inherits ViewX.ListForm

    ''' <summary>
    ''' Declared WithEvents so that ConfigurePager runs on ChunksChanged. It stays Nothing when the
    ''' actor's adapter is of another type, and then the paging paths are skipped.
    ''' </summary>
    Private WithEvents _adapter As ReturnLinesAdapter
    Private _dataSet As DataSet

    ''' <summary>
    ''' Set only by a Ctrl+A selection in the grid. It is cleared by any other selection, a page
    ''' change, a search or a move to another chunk, and the pager is tinted while it is set.
    ''' </summary>
    Private _allSelected As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal actor As ActorX.ListActor, ByVal viewForm As Form)
        MyBase.New(actor, viewForm)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' With no actor, no selection handler is attached and the pager is left as designed.
        If Not actor Is Nothing Then
            If TypeOf actor.Adapter Is ReturnLinesAdapter Then
                _adapter = CType(actor.Adapter, ReturnLinesAdapter)
                _dataSet = actor.DataSet
            End If
            ' Attached even when the adapter is not a ReturnLinesAdapter; in that case
            ' ConfigurePager simply hides the pager.
            AddHandler Me.Grid.SelectionChanged, AddressOf Me.SelectionChanged
            ConfigurePager()
        End If

    End Sub

    Protected Overrides Sub OnUpdateView()
        Dim header As Context.HeaderContext
        header = CType(Actor, Actors.LineListActor).HeaderContext

        lblReturnPeriod.TextValue = Formatters.FormatReturnPeriod(header.ReturnPeriod)
        ' ETS returns have no flow, so the flow label is hidden for them.
        If header.ReturnCategory = Types.ReturnCategory.ETS Then
            lblReturnFlow.Visible = False
        Else
            lblReturnFlow.Visible = True
            lblReturnFlow.TextValue = Formatters.FormatReturnFlow(header.ReturnFlow)
        End If
        lblReturnType.TextValue = Formatters.FormatReturnType(header.ReturnType)
        ' The category's underlying integer value is treated as a character code before it is
        ' formatted together with the year.
        lblReturnCategory.TextValue = Formatters.FormatReturnCategory(Convert.ToChar(CInt(header.ReturnCategory)), header.Year)

        ' A sent return shows its send date in place of the approved and correct labels.
        If header.IsSent Then
            lblIsSent.Visible = True
            lblIsSent.TextValue = String.Format(Culture.Settings.LocalCulture, "{0:dd/MM/yyyy HH:mm}", header.SendDate)
            lblIsApproved.Visible = False
            lblIsCorrect.Visible = False
        Else
            lblIsSent.Visible = False
            lblIsApproved.Visible = True
            lblIsCorrect.Visible = True
            If header.IsApproved Then
                lblIsApproved.TextValue = Localisation.Constants.Yes
            Else
                lblIsApproved.TextValue = Localisation.Constants.No
            End If
        End If

        If header.ValuesInEuro Then
            lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption("EUR")
        Else
            lblCurrencyCode.Text = Localisation.ResourceManager.GetCaption(Context.OverallContext.LocalCurrencyCode)
        End If

    End Sub

    ''' <summary>
    ''' The value lives only in the label text. The getter compares that text with the localised
    ''' Yes, so any other text reads as False.
    ''' </summary>
    Public Property IsCorrect() As Boolean
        Get
            Return lblIsCorrect.TextValue = Localisation.Constants.Yes
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                lblIsCorrect.TextValue = Localisation.Constants.Yes
            Else
                lblIsCorrect.TextValue = Localisation.Constants.No
            End If
        End Set
    End Property

    Public Property AllSelected() As Boolean
        Get
            Return _allSelected
        End Get
        Set(ByVal Value As Boolean)
            _allSelected = Value
        End Set
    End Property

    Private Sub SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not e Is Nothing Then
            ' Any non-null args are cast to SelectionEventArgs, and an Info of "ctrl-a" marks a
            ' select-all.
            If CType(e, Gui.Grid.SelectionEventArgs).Info = "ctrl-a" Then
                scrlPages.BackColor = Gui.Colours.BackgroundColor(Gui.Colours.ColorIndex.Invalid)
                _allSelected = True
                Exit Sub
            End If
        End If
        scrlPages.BackColor = System.Windows.Forms.Control.DefaultBackColor
        _allSelected = False
    End Sub

    Public Overrides Sub IncrementUsers()
        MyBase.IncrementUsers()
        ' The pager is usable only when there are no users and more than one page. For example,
        ' Users = 1 disables it whatever the page count.
        scrlPages.Enabled = (Me.Users = 0) And (scrlPages.Maximum > 1)
    End Sub

    Public Overrides Sub DecrementUsers()
        MyBase.DecrementUsers()
        scrlPages.Enabled = (Me.Users = 0) And (scrlPages.Maximum > 1)
    End Sub

    Public Overrides Sub FindAndSelect(ByVal value As String)
        Dim lineNumber As Integer
        Dim lineIndex As Integer
        Dim parsed As Double

        _allSelected = False
        ' A plain grid search is enough when there is no adapter, only one chunk, or the pager is
        ' disabled.
        If (_adapter Is Nothing) OrElse (_adapter.Chunks <= 1) OrElse (Not scrlPages.Enabled) Then
            Me.Grid.FindAndSelect(value)
        ElseIf (Me.Grid.SortField.Length = 0) OrElse (Me.Grid.SortField.IndexOf("LineNumber") >= 0) Then
            ' Non-numeric text or text outside the Int32 range leaves lineNumber at 0, so nothing
            ' is selected.
            If Double.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, parsed) AndAlso parsed >= Integer.MinValue AndAlso parsed <= Integer.MaxValue Then
                lineNumber = Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture)
            End If
            If lineNumber > 0 Then
                lineIndex = _adapter.GotoLine(lineNumber)
                ' Under a descending sort the row index is mirrored within the chunk: with
                ' ChunkSize 100, index 3 becomes row 96. On the first chunk page, the grid search
                ' by text is used instead, and -1 skips the forced selection.
                If Me.Grid.SortField.IndexOf("DESC") >= 0 Then
                    If _adapter.CurrentChunkPage = 1 Then
                        scrlPages.Value = 1
                        Call Me.Grid.FindAndSelect(lineNumber.ToString(Globalization.CultureInfo.InvariantCulture))
                        lineIndex = -1
                    Else
                        lineIndex = _adapter.ChunkSize - lineIndex - 1
                    End If
                End If
                If lineIndex >= 0 Then
                    ' Setting the pager value raises ValueChanged, which loads the chunk before
                    ' the row is forced into selection.
                    scrlPages.Value = _adapter.CurrentChunkPage
                    Me.Grid.ForceSelect(lineIndex)
                End If
            End If
        Else
            Call Me.Grid.FindAndSelect(value)
        End If
    End Sub

    Public Overrides Sub MoveLast()
        If Not _adapter Is Nothing Then
            ' The last chunk is loaded first only if another chunk is current. CurrentChunkPage is
            ' assigned again so the adapter matches the pager even when the change handler did
            ' nothing because the pager was disabled.
            If _adapter.CurrentChunkPage <> _adapter.Chunks Then
                scrlPages.Value = scrlPages.Maximum
                _adapter.CurrentChunkPage = scrlPages.Value
                _allSelected = False
            End If
        End If
        MyBase.MoveLast()
    End Sub

    ''' <summary>
    ''' Also called once from the constructor, before any ChunksChanged event.
    ''' </summary>
    Private Sub ConfigurePager() Handles _adapter.ChunksChanged
        If Not _adapter Is Nothing Then
            With scrlPages
                .Minimum = 1
                If _adapter.Chunks > 1 Then
                    .Visible = True
                    .Maximum = _adapter.Chunks
                    ' If the current page lies past the new maximum, it is clamped, and the
                    ' resulting ValueChanged loads that page.
                    If _adapter.CurrentChunkPage > .Maximum Then
                        .Value = .Maximum
                    ' When the value is unchanged, no ValueChanged event fires, so an empty
                    ' dataset is refilled by calling the handler directly.
                    ElseIf .Value = _adapter.CurrentChunkPage Then
                        If _dataSet.Tables(0).Rows.Count = 0 Then
                            scrlPages_ValueChanged(Nothing, Nothing)
                        End If
                    Else
                        .Value = _adapter.CurrentChunkPage
                    End If
                    .Enabled = True
                Else
                    ' With a single chunk, the pager is hidden and its range collapsed to 1.
                    .Enabled = False
                    .Visible = False
                    .Maximum = 1
                End If
            End With
        Else
            scrlPages.Visible = False
        End If
        ' Pager visibility may have changed, so the header box is resized.
        AdjustTopBox()
    End Sub

    Private Sub scrlPages_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles scrlPages.ValueChanged
        ' Ignored while disabled, so changes to Maximum or Value made during that time never
        ' trigger a refill.
        If scrlPages.Enabled Then
            Me.Cursor = Cursors.WaitCursor
            _allSelected = False
            _adapter.CurrentChunkPage = scrlPages.Value
            ' The shared dataset is cleared and then filled with the selected chunk, and the actor
            ' update makes the views show it.
            _dataSet.Clear()
            _adapter.Fill(_dataSet)
            If Not Actor Is Nothing Then Actor.Update()
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub LineList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim layoutGraphics As System.Drawing.Graphics

        lblCurrencyCode.Visible = False

        lblReturnPeriod.AddColon()
        lblReturnFlow.AddColon()
        lblReturnType.AddColon()
        lblReturnCategory.AddColon()
        lblIsApproved.AddColon()
        lblIsCorrect.AddColon()
        lblIsSent.AddColon()

        ' Used only to measure label text, and disposed at the end of the handler.
        layoutGraphics = CreateGraphics()

        Gui.LayoutManager.Spacing = Gui.LayoutManager.SpacingMode.Tight

        lblReturnPeriod.MatchWidths(lblReturnFlow, layoutGraphics)
        Gui.LayoutManager.Position(lblReturnPeriod, GroupTop, Gui.LayoutManager.AttachPosition.TopLeft)
        Gui.LayoutManager.Position(lblReturnFlow, lblReturnPeriod, Gui.LayoutManager.AttachPosition.Below)

        lblReturnType.MatchWidths(lblReturnCategory, layoutGraphics)
        Gui.LayoutManager.Position(lblReturnType, lblReturnPeriod, Gui.LayoutManager.AttachPosition.Right)
        Gui.LayoutManager.Position(lblReturnCategory, lblReturnType, Gui.LayoutManager.AttachPosition.Below)

        lblIsApproved.MatchWidths(lblIsCorrect, layoutGraphics)
        Gui.LayoutManager.Position(lblIsApproved, lblReturnType, Gui.LayoutManager.AttachPosition.Right)
        Gui.LayoutManager.Position(lblIsCorrect, lblIsApproved, Gui.LayoutManager.AttachPosition.Below)

        lblIsSent.ShrinkToFit(layoutGraphics)
        Gui.LayoutManager.Position(lblIsSent, lblReturnType, Gui.LayoutManager.AttachPosition.Right)

        ' The category label is removed altogether when its text counts as not applicable.
        If Localisation.ResourceManager.NotApplicable(lblReturnCategory.Text) Then
            lblReturnCategory.Parent.Controls.Remove(lblReturnCategory)
        End If

        ' The currency code sits on the correct row at the right edge of the header box; the
        ' Layout handler keeps its top in step.
        lblCurrencyCode.Top = lblIsCorrect.Top
        lblCurrencyCode.Left = GroupTop.Width - lblCurrencyCode.Width - Gui.LayoutManager.HorizontalMargin(GroupTop) - 1


        Gui.LayoutManager.Position(scrlPages, lblIsCorrect, Gui.LayoutManager.AttachPosition.Below)

        scrlPages.Left = GroupTop.Width - scrlPages.Width - Gui.LayoutManager.HorizontalMargin(GroupTop) - 1

        AdjustTopBox()

        With lblIsCorrect
            .Width += 20
        End With

        layoutGraphics.Dispose()
    End Sub

    Private Sub AdjustTopBox()
        If scrlPages.Visible Then
            ' The header box ends a margin below whichever is lowest: the pager when visible,
            ' otherwise the correct label.
            GroupTop.Height = scrlPages.Top + scrlPages.Height + Gui.LayoutManager.VerticalMargin(GroupTop)
        Else
            GroupTop.Height = lblIsCorrect.Top + lblIsCorrect.Height + Gui.LayoutManager.VerticalMargin(GroupTop)
        End If
    End Sub

    Private Sub LineList_Layout(sender As Object, e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        lblCurrencyCode.Top = lblIsCorrect.Top
    End Sub

End Class
End Namespace
