Namespace CN8.Views
	''' <summary>
	''' Lets the user tick the CN8 chapters to install. SectionsAndChapters is the table of
	''' XmlLoadSave.LoadLangAndYearDependentChapterList (Key, Selected, Chapter, Description;
	''' section rows have an empty Chapter). Ticks are written back to the Selected column of the
	''' chapter rows; a section node ticks or clears all its chapters. OK needs one chapter.
	''' </summary>
	Partial Public Class SelectChapters
		Inherits ViewX.DetailsForm

		''' <summary>
		''' This is the caller's own table. Ticks are written into its Selected column, so the
		''' caller reads the choice from the same table afterwards.
		''' </summary>
		Private _table As DataTable
		''' <summary>
		''' Set while the code changes Checked itself, since each such change raises AfterCheck
		''' again.
		''' </summary>
		Private _updating As Boolean

		Public Sub New()
			MyBase.New()
			InitializeComponent()
			AssignContextName("SelectChapters")
			SetIcon(MenuHandling.ImageIndex.CN8)
		End Sub

		Public Property SectionsAndChapters() As DataTable
			Get
				Return _table
			End Get
			Set(ByVal value As DataTable)
				_table = value
				' Assigning a table rebuilds the whole tree from it.
				FillTree()
			End Set
		End Property

		Private Sub FillTree()
			_updating = True
			tvChapters.BeginUpdate()
			tvChapters.Nodes.Clear()
			If _table IsNot Nothing Then
				Dim section As TreeNode = Nothing
				' Rows are sorted by Key so each section row comes before its chapters. A chapter
				' met before any section is added at the root.
				For Each row As DataRow In _table.Select(String.Empty, "Key")
					Dim chapter As String = Convert.ToString(row("Chapter"))
					Dim description As String = Convert.ToString(row("Description"))
					If chapter.Length = 0 Then
						section = tvChapters.Nodes.Add(description)
					Else
						Dim node As New TreeNode(chapter & "  " & description)
						node.Tag = row
						node.Checked = Not row.IsNull("Selected") AndAlso CBool(row("Selected"))
						If section Is Nothing Then tvChapters.Nodes.Add(node) Else section.Nodes.Add(node)
					End If
				Next
				For Each node As TreeNode In tvChapters.Nodes
					' A section node is ticked only when every chapter under it is. A section
					' without chapters stays clear.
					If node.Tag Is Nothing Then node.Checked = AllChecked(node)
				Next
			End If
			tvChapters.EndUpdate()
			_updating = False
			UpdateOk()
		End Sub

		Private Shared Function AllChecked(ByVal section As TreeNode) As Boolean
			If section.Nodes.Count = 0 Then Return False
			For Each child As TreeNode In section.Nodes
				If Not child.Checked Then Return False
			Next
			Return True
		End Function

		Private Function SelectedCount() As Integer
			Dim count As Integer = 0
			If _table Is Nothing Then Return 0
			For Each row As DataRow In _table.Rows
				' This counts in the table, not in the tree. Section rows and DBNull Selected
				' values do not count.
				If Convert.ToString(row("Chapter")).Length <> 0 AndAlso Not row.IsNull("Selected") AndAlso CBool(row("Selected")) Then count += 1
			Next
			Return count
		End Function

		Private Sub UpdateOk()
			OkButton.Enabled = SelectedCount() > 0
		End Sub

		Protected Overrides Sub OnSetupForm()
			UpdateOk()
		End Sub

		Private Sub tvChapters_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvChapters.AfterCheck
			If _updating Then Return
			_updating = True
			Dim row As DataRow = TryCast(e.Node.Tag, DataRow)
			If row Is Nothing Then
				' A section: all its chapters follow.
				For Each child As TreeNode In e.Node.Nodes
					child.Checked = e.Node.Checked
					' Every child of a section node carries its DataRow as Tag, as FillTree builds
					' them.
					CType(child.Tag, DataRow)("Selected") = e.Node.Checked
				Next
			Else
				row("Selected") = e.Node.Checked
				' Clearing one chapter clears its section; ticking its last unticked chapter ticks
				' it.
				If e.Node.Parent IsNot Nothing Then e.Node.Parent.Checked = AllChecked(e.Node.Parent)
			End If
			_updating = False
			UpdateOk()
		End Sub

		Private Sub chkAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAll.CheckedChanged
			If _table Is Nothing Then Return
			For Each row As DataRow In _table.Rows
				' Section rows always get False. The tree is then rebuilt from the new values.
				row("Selected") = chkAll.Checked AndAlso Convert.ToString(row("Chapter")).Length <> 0
			Next
			FillTree()
		End Sub

	End Class
End Namespace
