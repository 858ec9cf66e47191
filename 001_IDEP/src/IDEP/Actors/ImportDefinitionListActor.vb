' Lists the rows of the ImportDefinitions table ordered by ImportName and opens a detail view for
' one of them. The list reads from the overall context's connection, while the stored psi context
' is only handed on to each spawned ImportDefinitionActor. Adding, modifying and deleting are
' offered only when the list was built as editable. Deleting a definition also removes its
' ImportFields rows, and every save refreshes the overall caches.
Imports menus = MenuHandling


Namespace IDEP.Actors


	Public Class ImportDefinitionListActor
		Inherits ActorX.ListActor

		Private Const _TABLENAME As String = "ImportDefinitions"
		Private Const _ORDERFIELD As String = "ImportName"

		Public Const IdBase As String = _TABLENAME

		Private _psiContext As Context.PsiContext

		Public Sub New(ByVal editable As Boolean)

			MyBase.New(IdBase, "Psi", editable)
			_psiContext = Context.PsiContext.Current


			PromptFieldName = _ORDERFIELD
			IconImage = MenuHandling.ImageIndex.ImportFields

		End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' clean-up managed resources
		''' </summary>
		''' 
		'''<param name="disposing">
		''' <see cref="False"/> when called via the destructor  
		''' </param>
		'''-----------------------------------------------------------------------------
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			_psiContext = Nothing
			MyBase.Dispose(disposing)
		End Sub

		Protected Overrides Function ConfigureDataSource() As String
			' The list data comes from the overall context's connection, not from _psiContext.
			Connection = Context.OverallContext.Connection
			Return String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT * FROM {0} ORDER BY {1}", _
			  _TABLENAME, _ORDERFIELD)
		End Function

		''' <summary>
		''' Turns a raw ImportType cell into its localised caption, so a DBNull cell shows as empty
		''' text instead of being looked up.
		''' </summary>
		Private Function LookupImportType(ByVal o As Object) As String
			'TIR 699.
			If o Is Convert.DBNull Then
				Return String.Empty
			End If
			Return Localisation.ResourceManager.GetCaption(o.ToString, "ImportType")
		End Function

		''' <summary>
		''' Set the appropriate grid column styles  
		''' </summary>
		''' <returns></returns>
		''' <remarks>TIR721</remarks>
		Protected Overrides Function CreateColumnStyles() As Gui.Grid.ColumnStyles

			Dim result As New Gui.Grid.ColumnStyles(_TABLENAME)
			result.CenterColumns = "|FileType|Delimiter|"

			With result
				.AddL(_ORDERFIELD, AddressOf Formatters.LookupImportName)
				.AddL("ImportType", AddressOf LookupImportType)
				.Add("FileType", Gui.Grid.ColumnType.Text)
				.Add("PathName", Gui.Grid.ColumnType.Text)
				' This runs after FileType has been added, so Column can find that column and give
				' it the ExternalFormat caption as its header.
				.Column("FileType").HeaderText = Localisation.ResourceManager.GetCaption("ExternalFormat", Name)

			End With

			Return result
		End Function

		Protected Overrides Sub OnUpdate(ByVal state As ViewX.UpdateState)

			Select Case state
				Case ViewX.UpdateState.Title
					'view title is based on the actor name
					View.Text = Localisation.ResourceManager.GetCaption(Name, "Title")

			End Select
		End Sub

		Protected Overrides Sub OnInitialise()

			With Menu
				' Add, Modify and Delete are only added when editing is allowed, so a view-only
				' list offers Consult, Print and Refresh alone.
				If EditAllowed Then
					.Add("Add", AddressOf Add, MenuHandling.ImageIndex.Add)
					.Add("Modify", AddressOf Edit, MenuHandling.ImageIndex.Modify)
				End If
				.Add("Consult", AddressOf Consult, MenuHandling.ImageIndex.Consult)
				If EditAllowed Then
					.Separator()
					.Add("Delete", AddressOf DeleteFromList, MenuHandling.ImageIndex.Delete)
				End If
				.Separator()
				.Add("Print", AddressOf PrintList, MenuHandling.ImageIndex.Print, _
				 Shortcut.F2)
				.Add("Refresh", AddressOf RefreshList, MenuHandling.ImageIndex.Refresh, _
				 Shortcut.F12)

			End With
		End Sub

		Public Overrides Function Save() As Boolean

			Dim result As Boolean = MyBase.Save()

			' The caches are refreshed whether or not the base save succeeded.
			Context.OverallContext.RefreshCaches()

			Return result
		End Function

		''' <summary>
		''' </summary>
		''' <param name="showMode"></param>
		''' <returns>
		''' <see cref="True"/> if the details were shown successfully
		''' </returns>
		''' <remarks>
		''' <para>
		''' if the details do not exist, they are created for the chosen item and given 
		''' the same <paramref name="showMode"/>.
		''' </para>
		''' <para>
		''' if successfull, the detailsview is shown 
		''' </para>
		''' </remarks>
		''' 
		''' <history>
		'''     6/03/01    Created
		''' </history>
		Protected Overrides Function ShowDetails _
		(ByVal showMode As ActorX.Mode) As Boolean

			Dim sel As Gui.Grid.Selection = Nothing
			Dim id As String = Nothing

			If showMode <> ActorX.Mode.Add Then

				sel = GetSelection(Gui.Grid.SelectionKind.SingleRow)
				If sel Is Nothing Then Return False
				' Field 0 of the selected row, the ImportName, becomes the key for the detail
				' actor's id; in Add mode id stays Nothing.
				id = Rows.Utility.GetFields(sel.Row, 0)

			End If
			Dim actorId As String = ActorX.ActorBase.ComputeId(showMode, Actors.ImportDefinitionActor.IdBase, id)

			'set focus to form if already present
			If ViewX.Manager.FormExists(actorId) Then Return True

			' The adding flag is passed to the detail actor so that its record knows it is a new
			' definition.
			Dim adding As Boolean = showMode = ActorX.Mode.Add
			Dim importDefinitionActor As New ImportDefinitionActor(_psiContext, adding)


			' If spawning fails, the new actor is disposed here because no view will take
			' ownership of it.
			If Not SpawnActor(importDefinitionActor, showMode, actorId, sel) Then
				importDefinitionActor.Dispose()
				importDefinitionActor = Nothing

				Return False
			End If

			With New Views.ImportDefinitionDetails(importDefinitionActor, Me)
				.Show()
				Return True
			End With
		End Function

		Protected Overrides Function Delete(ByVal row As System.Data.DataRow) _
		As Boolean
			Try
				' A row is deleted only when column 1 is null or False; any True value there makes
				' Delete return False.
				If row.IsNull(1) OrElse Not CBool(row.Item(1)) Then
					'not system-supplied, so ok to delete			
					Dim sqlName As String = Rows.Utility.GetString(row, 0)

					' A missing or empty ImportName stops the delete before any row is removed.
					If sqlName Is Nothing OrElse sqlName.Length = 0 Then _
					Return False

					' The definition row goes first, then its field rows; a name such as O'Brien
					' becomes 'O''Brien' in the WHERE clause.
					If MyBase.Delete(row) Then
						Dim sql As String = String.Format(Globalization.CultureInfo.InvariantCulture, _
						  "DELETE {1} FROM ImportFields WHERE ImportName='{0}'", sqlName.Replace("'", "''"), _
						  " * ")

						Return Connection.ExecuteSimple(sql)
					Else
						Return False
					End If
				Else
					Return False
				End If
			Catch e As Exception
				' Errors are reported, and only critical ones are rethrown; otherwise the function
				' ends without a Return, so it yields False.
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)
				End If
			End Try
		End Function
	End Class
End Namespace
