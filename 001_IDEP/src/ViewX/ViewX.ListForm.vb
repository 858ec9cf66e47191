' Grid form that lists rows read-only, either from a ListActor's first table or from a DataView it
' is given. With an actor, it applies the actor's column styles and hands the grid's GetSelection
' to the actor. It also forwards double-clicks and selection changes to the actor as DefaultAction
' and SelectionChanged events. The view-only constructor swaps the find box for a Print button.
' The find box selects matching rows as the user types, and on Load the form widens to fit the
' auto-sized columns.
Imports System.ComponentModel
Imports EH.Handler
Imports IDEP.Actors
Imports ActorX
Imports Gui.Controls
Imports Gui.Grid
Imports Printing

Namespace ViewX

    Public Class ListForm

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Does nothing on an empty view; otherwise it selects the last row, so 10 rows select
        ''' index 9.
        ''' </summary>
        Public Overridable Sub MoveLast()
            If grdList.DataView.Count > 0 Then
                grdList.ForceSelect(grdList.DataView.Count - 1)
            End If
        End Sub

        ''' <summary>
        ''' Shared setup for both data constructors; the parameterless designer constructor calls
        ''' InitializeComponent itself.
        ''' </summary>
        Private Sub Configure()
            InitializeComponent()
            RestoreMode = RestoreKind.SizeAndLocation
            SetImage()
        End Sub

        ''' <summary>
        ''' Read-only list over a given view, built without an actor; a Nothing view leaves the grid
        ''' with styles but no data source.
        ''' </summary>
        Public Sub New(ByVal contextName As String, ByVal view As DataView, ByVal styles As ColumnStyles)
            MyBase.New()
            Configure()
            AssignContextName(contextName)
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            ConsultOnly = True
            Dim index As Integer = GroupButtons.Controls.GetChildIndex(txtFind)
            'remove find text area and its label
            GroupButtons.Controls.Remove(txtFind)

            'replace the find textbox with a button to print the grid list
            btnPrint = New FlatButton()
            btnPrint.Text = "Print"
            btnPrint.Name = "btnPrint"
            btnPrint.SetImage(MenuHandling.MenuHandler.GetImage(MenuHandling.ImageIndex.Print))
            ' The button takes over the find box's tab order, child index and horizontal place,
            ' and lines up vertically with the OK button.
            btnPrint.TabIndex = txtFind.TabIndex
            btnPrint.Top = OkButton.Top
            btnPrint.Left = txtFind.Left
            AddHandler btnPrint.Click, AddressOf Print_Click
            GroupButtons.Controls.Add(btnPrint)
            GroupButtons.Controls.SetChildIndex(btnPrint, index)

            grdList.UseColumnStyles(styles)

            If view Is Nothing Then Return

            ' Edit, delete and add are switched off on the view itself, so the restriction also
            ' holds for anything else bound to it.
            view.AllowEdit = False
            view.AllowDelete = False
            view.AllowNew = False

            grdList.DataSource = view
        End Sub

        ''' <summary>
        ''' Actor-driven list: binds to the default view of the actor's first table and registers
        ''' the grid's GetSelection with the actor, which is how ListActor reads the selected rows.
        ''' </summary>
        Public Sub New(ByVal actor As ListActor, ByVal viewForm As Form)
            MyBase.New(actor, viewForm)
            Configure()
            _listActor = actor

            If _listActor Is Nothing Then Return

            grdList.UseColumnStyles(_listActor.ColumnStyles)

            Dim defaultView As DataView = _
                _listActor.DataSet.Tables(0).DefaultView
            defaultView.AllowEdit = False
            defaultView.AllowDelete = False
            defaultView.AllowNew = False

            grdList.DataSource = defaultView
            _listActor.SelectionGetter = AddressOf grdList.GetSelection

        End Sub

        <Browsable(False)> Public Property FindEnabled() As Boolean
            Get
                Return txtFind.Visible
            End Get
            Set(ByVal Value As Boolean)
                txtFind.Visible = value
            End Set
        End Property

        Public ReadOnly Property Grid() As Gui.Grid.ListGrid
            Get
                Return grdList
            End Get
        End Property

        Public Sub RefreshList()
            ' Passes the grid as sender, which is not a Boolean, so the actor reloads without
            ' restoring a position and raises a selection-changed notice.
            _listActor.RefreshList(grdList)
        End Sub

        Private btnPrint As FlatButton

        Private _listActor As ActorX.ListActor

        Private Sub grdList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.DoubleClick
            ' Only acts when a row is selected, so a double-click on empty space opens nothing.
            If grdList.HasSelection AndAlso Not Actor Is Nothing Then _
                Actor.TriggerEvent(sender, EventType.DefaultAction)
        End Sub

        Private Sub grdList_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdList.SelectionChanged
            If Not Actor Is Nothing Then _
                Actor.TriggerEvent(sender, EventType.SelectionChanged)
        End Sub

        ''' <summary>
        ''' Unhooks the print button and unbinds the grid so the closed form holds no handler or
        ''' data binding.
        ''' </summary>
        Private Sub ListForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
            If Not btnPrint Is Nothing Then RemoveHandler btnPrint.Click, AddressOf Print_Click
            grdList.DataSource = Nothing
        End Sub

        Public Overridable Sub FindAndSelect(ByVal value As String)
            grdList.FindAndSelect(value)
        End Sub

        ''' <summary>
        ''' Searches on every keystroke; focus goes back to the box so typing continues after a row
        ''' is selected.
        ''' </summary>
        Private Sub txtFind_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFind.TextChanged
            FindAndSelect(txtFind.Value)
            ActiveControl = txtFind
            txtFind.Focus()
        End Sub

        Private Sub ListForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If DesignMode Then Return
            ' Sizes the client area to the total column width plus the row header and a vertical
            ' scroll bar, then tells the actor the view has loaded.
            ClientWidth = grdList.AutoSizeColumns() + grdList.RowHeaderWidth + SystemInformation.VerticalScrollBarWidth + 6
            If Not Actor Is Nothing Then Actor.InternalUpdate(UpdateState.Loaded)
        End Sub

        Private Sub ListForm_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
            If Me.FindEnabled Then
                ' The caption is shown only while the box still ends left of ButtonAreaSpace;
                ' otherwise it is hidden to save room.
                If txtFind.Left + txtFind.DisplayWidth < ButtonAreaSpace Then
                    txtFind.ShowCaption = True
                Else
                    txtFind.ShowCaption = False
                End If
            End If
        End Sub

        Protected Overridable Sub OnPrintList()
            ' Prints with the grid's first table style, not the actor's cached styles.
            Dim printer As New DataGridPrinter(grdList.DataView, grdList.TableStyles(0).GridColumnStyles, Me)
            printer.Print(Text)
        End Sub

        Private Sub Print_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            OnPrintList()
        End Sub

    End Class

End Namespace
