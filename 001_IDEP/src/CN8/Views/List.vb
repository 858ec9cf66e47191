' Windows Forms view that lists CN8 codes in a read-only grid, with a code entry field and a
' description box, all driven by a CN8Actor. OnSetupForm measures the fixed column widths once.
' OnUpdateView rebuilds the grid columns and rebinds the actor's DataView whenever the actor's
' display mode changes, and grdList_SizeChanged then gives the remaining width to the Description
' column. Digits typed into the field or the grid go through CheckAndFindCode, which asks the
' actor to go to that code, while grid selection changes copy the selected row back into the
' fields. The _typing and _setFromOutside flags stop these two paths from setting each other off.
Namespace CN8.Views

Public Class List

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub New(ByVal theActor As CN8Actor, ByVal viewForm As Windows.Forms.Form)

        MyBase.New(theActor, viewForm)
        Me.InitializeComponent()
        Me.RestoreMode = ViewX.RestoreKind.SizeAndLocation

        _actor = theActor
        txtDescription.ScrollBars = Windows.Forms.ScrollBars.Both
        ' The eight-digit mask matches the eight-character limit enforced in grdList_KeyPress and
        ' the field width measured in OnUpdateView.
        txtCn8Code.Mask = "99999999"

        GroupTop.Visible = True

        ' The button is 2x2 pixels, placed left of the group's edge and out of the tab order, so
        ' it is hardly visible, but the ampersand in its text still gives it an access key that
        ' raises Click and runs HandleSelectAndReturn.
        Dim btnSelect As New Windows.Forms.Button
        btnSelect.Text = "&Sieso"
        btnSelect.Tag = "$"
        btnSelect.Top = 0
        btnSelect.Left = -10
        btnSelect.Height = 2
        btnSelect.Width = 2
        btnSelect.TabStop = False
        GroupButtons.Controls.Add(btnSelect)
        AddHandler btnSelect.Click, AddressOf HandleSelectAndReturn

    End Sub

#Region " Default View data "

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)
        ' In standalone mode the form becomes a maximized window that cannot be closed, minimized
        ' or restored from its title bar, the button group is hidden, and no saved size or
        ' location is restored.
        If Browser.Instance.Standalone Then
            Me.RestoreMode = ViewX.RestoreKind.None
            GroupButtons.Visible = False
            Me.Icon = Nothing    '!!! doesn't seem to work
            Me.ControlBox = False
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.WindowState = Windows.Forms.FormWindowState.Maximized
        End If

    End Sub

    Protected Overrides Sub OnSetupForm()

        Try

            '....calculate string width
            Dim g As Drawing.Graphics = Me.CreateGraphics

            ' Each fixed width is the larger of its widest cell text and its localised header
            ' caption, plus 8 pixels of padding; for example, content 52 and header 70 give 78.
            _footNoteRefWidth = g.MeasureString("(1)", Me.grdList.Font).ToSize.Width + 8
            _newOrChangedWidth = IDEP.Views.Utility.CacheWidth(_actor.NewOrChanged, g, Me.grdList.Font) + 8
            _qualifierWidth = IDEP.Views.Utility.CacheWidth(CN8Actor.Qualifiers, g, grdList.Font) + 8
            ' The caption is looked up under "FitCN8" first and falls back to the "CN8" caption
            ' when no translation exists.
            Dim hdrText As String = Localisation.ResourceManager.GetCaption("SUqualifier", "FitCN8")
            If Localisation.ResourceManager.NoTranslation(hdrText) Then
                hdrText = Localisation.ResourceManager.GetCaption("SUqualifier", "CN8")
            End If
            Dim hdrWidth As Integer = g.MeasureString(hdrText, Me.grdList.HeaderFont).ToSize.Width + 8
            _qualifierWidth = Math.Max(_qualifierWidth, hdrWidth)
            hdrText = Localisation.ResourceManager.GetCaption("FootNoteRef", "FitCN8")
            If Localisation.ResourceManager.NoTranslation(hdrText) Then
                hdrText = Localisation.ResourceManager.GetCaption("FootNoteRef", "CN8")
            End If
            hdrWidth = g.MeasureString(hdrText, Me.grdList.HeaderFont).ToSize.Width + 8
            _footNoteRefWidth = Math.Max(_footNoteRefWidth, hdrWidth)
            hdrText = Localisation.ResourceManager.GetCaption("IsNewOrChanged", "FitCN8")
            If Localisation.ResourceManager.NoTranslation(hdrText) Then
                hdrText = Localisation.ResourceManager.GetCaption("IsNewOrChanged", "CN8")
            End If
            hdrWidth = g.MeasureString(hdrText, Me.grdList.HeaderFont).ToSize.Width + 8
            _newOrChangedWidth = Math.Max(_newOrChangedWidth, hdrWidth)

            g.Dispose()

        Catch e As Exception

            ' Every exception is reported, but only critical ones are rethrown, wrapped in an
            ' AppException; others leave the view running with whatever widths were already set.
            EH.Handler.Report(e)

            If EH.Handler.IsCritical(e) Then
                Throw New EH.AppException(e)
            End If

        End Try

    End Sub

    Protected Overrides Sub OnUpdateView()

        Try

            ' Columns are rebuilt only when the actor's display mode differs from the one last
            ' applied, so repeated updates in the same mode do nothing.
            If _actor.DisplayMode.Equals(_displayMode) Then Exit Sub
            _viewMode = _actor.ViewMode
            _displayMode = _actor.DisplayMode

            'create the new column styles
            Dim colStyles As Gui.Grid.ColumnStyles = _actor.ColumnStyles
            '...tell the grid which column styles to use
            Me.grdList.UseColumnStyles(colStyles)

            Dim width As Integer
            Dim g As Drawing.Graphics = Me.CreateGraphics
            'code, width depends on language, need to know string length
            width = g.MeasureString(colStyles.Column("CN8Code").HeaderText, Me.grdList.HeaderFont).ToSize.Width
            ' The code column fits the wider of its header and a sample formatted code, plus 16; a
            ' 60-pixel header and a 75-pixel sample give 91.
            width = Math.Max(g.MeasureString("9999 99 99", Me.grdList.Font).ToSize.Width, width)
            colStyles.Column("CN8Code").Width = width + 16

            width = g.MeasureString(Me.txtCn8Code.Text, Me.Font).ToSize.Width
            Me.txtCn8Code.CaptionWidth = width + 5
            Me.txtCn8Code.FieldWidth = g.MeasureString("99999999", Me.Font).ToSize.Width + 5
            g.Dispose()

            ' The footnote and new-or-changed widths are applied only in Official mode, which
            ' matches the subtraction in grdList_SizeChanged.
            colStyles.Column("SUqualifier").Width = _qualifierWidth
            If _viewMode = ViewMode.Official Then
                colStyles.Column("FootNoteRef").Width = _footNoteRefWidth
                colStyles.Column("IsNewOrChanged").Width = _newOrChangedWidth
            End If

            ' Called directly so the Description column takes up the space left once the other
            ' widths are known.
            Me.grdList_SizeChanged(Nothing, Nothing)

            'get the data view from the actor
            Dim dv As DataView = _actor.DataSource
            If Not dv Is Nothing Then
                'and ensure user can't change it
                dv.AllowEdit = False
                dv.AllowDelete = False
                dv.AllowNew = False
            End If
            ' The old binding is cleared before sorting is turned off and the new view is bound;
            ' sorting is also turned off on the first table style after binding.
            Me.grdList.DataSource = Nothing
            Me.grdList.AllowSorting = False
            Me.grdList.DataSource = dv
            Me.grdList.TableStyles(0).AllowSorting = False

        Catch e As Exception

            EH.Handler.Report(e)

            If EH.Handler.IsCritical(e) Then
                Throw New EH.AppException(e)
            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Width fields are filled by OnSetupForm, and _viewMode and _displayMode record what
    ''' OnUpdateView last applied.
    ''' </summary>
    Private _actor As CN8Actor
    Private _viewMode As ViewMode
    Private _displayMode As String

    Private _qualifierWidth, _newOrChangedWidth, _footNoteRefWidth As Integer

    ''' <summary>
    ''' _setFromOutside is true while code sets the field, so txtCn8Code_TextChanged ignores it;
    ''' _typing is true while a manual edit triggers a search, so grdList_SelectionChanged leaves
    ''' the field alone; _shift tracks a held Shift key for Shift+F6.
    ''' </summary>
    Private _setFromOutside As Boolean
    Private _typing, _shift As Boolean

    Public Property Cn8Code() As String
        Get
            Cn8Code = Me.txtCn8Code.Value
        End Get
        Set(ByVal v As String)
            Me.txtCn8Code.Value = v
        End Set
    End Property

    Public ReadOnly Property Grid() As Gui.Grid.ListGrid
        Get
            Grid = grdList
        End Get
    End Property

    Private Sub grdList_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles grdList.SizeChanged

        'if Style hasn't been fully set, ignore this event
        If grdList.TableStyles.Count = 0 Then Exit Sub

        'Select width of final column to make the grid full width
        Dim w As Integer = Me.ClientWidth _
         - (Me.grdList.Column("CN8Code").Width + Me._qualifierWidth _
           + Me.grdList.RowHeaderWidth _
           + Windows.Forms.SystemInformation.VerticalScrollBarWidth + 6)
        If _viewMode = ViewMode.Official Then
            w -= _footNoteRefWidth + _newOrChangedWidth
        End If
        Me.grdList.Column("Description").Width = w

    End Sub

    Private Sub grdList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles grdList.DoubleClick

        Try

            If Not grdList.HasSelection Then Exit Sub
            '...trigger the default action
            _actor.TriggerEvent(grdList.CurrentRow, ActorX.EventType.DefaultAction)

        Catch ex As Exception

            EH.Handler.Report(ex)

            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If

        End Try

    End Sub

    Private Sub grdList_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles grdList.SelectionChanged

        Try

            'update our own display whatever else happens
            Dim selectedRow As Data.DataRow = Gui.Grid.ListGrid.GetRow(sender)
            If Not selectedRow Is Nothing Then
                ' Column 1 of the row fills the description box and column 0, normalised, fills
                ' the code field.
                txtDescription.Text = selectedRow.Item(1).ToString
                'Set the CN8 code display only if selection comes from outside
                If Me._typing = False Then
                    Me._setFromOutside = True
                    txtCn8Code.Value = Browser.NormaliseCn8Code(selectedRow.Item(0).ToString)
                    Me._setFromOutside = False
                End If
            End If
            'Tell actor selection has changed to allow update for siblings/children
            _actor.TriggerEvent(sender, ActorX.EventType.SelectionChanged)

        Catch ex As Exception

            EH.Handler.Report(ex)

            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If

        End Try

    End Sub

    Private Sub ListForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Closed

        Me.grdList.DataSource = Nothing

    End Sub

    Private Sub grdList_KeyPress(ByVal sender As Object, ByVal e As Windows.Forms.KeyPressEventArgs) _
        Handles grdList.KeyPress

        Dim s As String = Nothing
        ' Digits are added up to eight characters and backspace removes the last one; other keys
        ' give no new value and are ignored. For example, "8471" followed by 3 searches for
        ' "84713".
        If e.KeyChar >= "0"c AndAlso e.KeyChar <= "9"c Then
            If (txtCn8Code.Value.Length < 8) Then
                s = txtCn8Code.Value & e.KeyChar
            End If
        ElseIf e.KeyChar = Microsoft.VisualBasic.Chr(8) Then
            If txtCn8Code.Value.Length > 0 Then
                s = txtCn8Code.Value.Substring(0, txtCn8Code.Value.Length - 1)
            End If
        End If
        If s Is Nothing Then Return
        CheckAndFindCode(s)
        'Modified to display keypresses in CN8 code (new behaviour)
        '... display the new code
        Me._setFromOutside = True
        txtCn8Code.Value = s
        Me._setFromOutside = False

    End Sub

    Private Sub grdList_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
     Handles grdList.KeyUp

        Select Case e.KeyData
            ' Left arrow calls DownHierarchy and right arrow calls UpHierarchy on the actor,
            ' passing this view.
            Case Windows.Forms.Keys.Left
                'Move to parent
                _actor.DownHierarchy(Me)
            Case Windows.Forms.Keys.Right
                'Move to first child
                _actor.UpHierarchy(Me)
        End Select

    End Sub

    Private Sub txtCn8Code_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles txtCn8Code.TextChanged

        If Me._setFromOutside = True Then Return    'Don't react to programatic setting only reaction to manual typing
        Me._typing = True
        CheckAndFindCode(txtCn8Code.Value)
        Me._typing = False

    End Sub

    Private Function CheckAndFindCode(ByVal value As String) As Boolean

        ' An empty value counts as valid but does not move the grid; any non-digit returns False
        ' without navigating.
        If value Is Nothing OrElse value.Length = 0 Then Return True 'Ok, empty field
        For i As Integer = 0 To value.Length - 1
            If Not Char.IsDigit(value, i) Then
                Return False 'value invalid if any characters are non-digits
            End If
        Next
        'Seems to be OK, go to this code in the list
        _actor.GotoCode(value)
        Return True

    End Function

    Private Sub HandleSelectAndReturn(ByVal sender As Object, ByVal e As System.EventArgs)

        _actor.SelectAndQuit(Nothing)

    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As Windows.Forms.KeyEventArgs)

        ' Shift+F6 shows the introductory texts and is marked handled without reaching the base
        ' class; F8 clears the code field and then falls through to the base class, as plain F6
        ' does.
        Select Case e.KeyCode
            Case Windows.Forms.Keys.ShiftKey
                Me._shift = True
                Return
            Case Windows.Forms.Keys.F6
                If Me._shift Then
                    Me._shift = False
                    Me._actor.ShowTexts(TextKind.Introductory)
                    e.Handled = True
                    Return
                End If
            Case Windows.Forms.Keys.F8
                Me.txtCn8Code.Value = Nothing
        End Select
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As Windows.Forms.KeyEventArgs)

        ' Releasing Shift clears the flag, so a later F6 on its own is not treated as Shift+F6.
        If e.KeyCode = Windows.Forms.Keys.ShiftKey Then
            Me._shift = False
        End If
        MyBase.OnKeyUp(e)
    End Sub

    Protected Overrides Sub ShowHelpTopic(ByVal topic As String, ByVal bookmark As String)

        Dim helpTopic As String = topic
        ' Hierarchical mode takes priority, then minimal sequence mode, then the view mode; other
        ' view modes keep the topic passed in.
        If _actor.HierarchicalMode Then
            helpTopic = "HierarchicalSearch"
        ElseIf _actor.MinimalSequenceMode Then
            helpTopic = "MinimalSequence"
        Else
            Select Case _actor.ViewMode
                Case ViewMode.SelfExplanatory
                    helpTopic = "SelfExplanatory"
                Case ViewMode.Official
                    helpTopic = "Official"
            End Select
        End If
        ' If the chosen topic does not exist, help falls back to the topic the caller asked for.
        If HelpSupport.Utility.TopicExists(helpTopic) Then
            MyBase.ShowHelpTopic(helpTopic, bookmark)
        Else
            MyBase.ShowHelpTopic(topic, bookmark)
        End If

    End Sub

End Class

End Namespace
